' Business object for a print document record: a name stored in the Field column of PrintFields,
' plus lazily created child lists of fields and lists. The Overrides region supplies the init,
' clear, load, save and delete hooks of ObjectBase, all working through its SqlCon connection and
' mID key. ValidateMe keeps mError and the valid flag in step with the name. Any change to a child
' list marks the object dirty, and saving or deleting also settles the children through
' AcceptChanges.
Imports PELLANOR, System.ComponentModel

<ALTALIOClassAttribute("ID,Name", "Name")> _
Public Class PrintDocument
    Inherits ObjectBase
    Implements System.ComponentModel.IDataErrorInfo

#Region "Constructors"

    Public Sub New()
        Init()
    End Sub
    ''' <summary>
    ''' Init runs first so that mSqlId is in place. With mSqlId holding PrintFieldID, ID 5 gives the
    ''' filter "PrintFieldID=5".
    ''' </summary>
    Public Sub New(ByVal ID As Integer)

        Init()
        Fetch(mSqlId & "=" & ID)

    End Sub

#End Region

#Region "Private & Friend vars"

    Private mFields As SmartList(Of PrintField)
    Private mLists As SmartList(Of PrintList)
    ''' <summary>
    ''' Backing value of Name, read from and written to the Field column.
    ''' </summary>
    Private mField As String
    ''' <summary>
    ''' Validation message, which is empty exactly when ValidateMe has found the object valid.
    ''' </summary>
    Private mError As String

#End Region

#Region "Properties"

    <ALTALIOAttribute(PELLANOR.PropertyType.MaxString, "", 100, "Navn")> _
    Public Property Name() As String
        Get
            Return mField
        End Get
        Set(ByVal value As String)
            ' Revalidation and notification happen only when ChangeProperty reports a changed
            ' value, so assigning the same name again raises nothing.
            If ChangeProperty(mField, value) Then
                ValidateMe()
                OnPropertyChange("Name")
            End If
        End Set
    End Property
    <ALTALIOAttribute(PELLANOR.PropertyType.List, "", 100, "Felter")> _
    Public ReadOnly Property Fields() As SmartList(Of PrintField)
        Get
            ' Created on first access with this object as owner. The ListChanged subscription is
            ' what marks the document dirty when its children change.
            If mFields Is Nothing Then
                mFields = New SmartList(Of PrintField)(Me)
                AddHandler mFields.ListChanged, AddressOf ListChanged
            End If
            Return mFields
        End Get
    End Property
    <ALTALIOAttribute(PELLANOR.PropertyType.List, "", 100, "Lister")> _
    Public ReadOnly Property Lists() As SmartList(Of PrintList)
        Get
            If mLists Is Nothing Then
                mLists = New SmartList(Of PrintList)(Me)
                AddHandler mLists.ListChanged, AddressOf ListChanged
            End If
            Return mLists
        End Get
    End Property

#End Region

#Region "Overrides"

    Protected Overrides Sub ClearMe()

        ' Only lists that have already been created are cleared. A cleared object stays invalid
        ' until a name is set.
        If mFields IsNot Nothing Then mFields.Clear()
        If mLists IsNot Nothing Then mLists.Clear()

        mField = String.Empty
        mError = "Du må angi et navn"
        SetIsValid(False)

    End Sub
    Protected Overrides Sub DeleteMe()

        ' Children are marked deleted and accepted before the row itself is removed.
        mLists.MarkItemsDeleted()
        mLists.AcceptChanges()
        mFields.MarkItemsDeleted()
        mFields.AcceptChanges()

        Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand

        SqlCmd.Parameters.AddWithValue("PrintFieldID", mID)
        SqlCmd.CommandText = "Delete from PrintFields where PrintFieldID=@PrintFieldID"

        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()

        Try
            SqlCmd.ExecuteNonQuery()
        Catch Ex As SqlClient.SqlException
            Select Case Ex.Number
                ' 547 is the SQL Server constraint-conflict error. It becomes a WarningException
                ' naming this document and the table parsed from the message, while other SQL
                ' errors are rethrown unchanged.
                Case 547
                    Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, _
                                                             mField, Database.GetTableNameFromError(Ex.Message)))
                Case Else
                    Throw
            End Select
        Finally
            SqlCon.Close()
        End Try

    End Sub
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean

        If SqlReader Is Nothing Then

            Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand

            SqlCmd.CommandText = "Select PrintFieldID, Field from PrintFields"
            ' A non-empty Filter is appended verbatim as the WHERE clause. Without one, only rows
            ' with no PrintListID are read, and only the first returned row is loaded.
            If Filter <> "" Then
                SqlCmd.CommandText &= " where " & Filter
            Else
                SqlCmd.CommandText &= " where PrintListID is null"
            End If

            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()

            ' CloseConnection ties the connection to the reader, so closing the reader also closes
            ' SqlCon.
            SqlReader = SqlCmd.ExecuteReader(CommandBehavior.CloseConnection)

        End If

        If SqlReader.Read Then

            mID = SqlReader(0)
            mField = SqlReader(1)

            ' When CloseReader is False, the reader stays open and positioned for the caller to
            ' read further rows.
            If CloseReader Then SqlReader.Close()

            If mFields IsNot Nothing Then mFields.Fill(Me)
            If mLists IsNot Nothing Then mLists.Fill(Me)

            'Objektet er "rent"
            SetObjectState(IObjectBase.ObjectStateEnum.IsUntouched)
            SetIsChanged(False)

            ValidateMe()
            OnIdChanged()
            OnPropertyChange(String.Empty)

            Return True

        Else

            ' With no row the reader is always closed and False is returned, leaving the current
            ' values unchanged.
            SqlReader.Close()

            Return False

        End If

    End Function
    Protected Overrides Sub InitMe()

        mSqlId = "PrintFieldID"
        mField = String.Empty
        mError = "Du må angi et navn"
        mIsValid = False

    End Sub
    Protected Overrides Sub SaveMe()

        If Me.IsValid Then

            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()

            Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand

            SqlCmd.Parameters.AddWithValue("Field", mField)

            ' An mID of 0 marks an unsaved document. The OUTPUT clause of the INSERT returns the
            ' new key, which becomes mID; PrintListID is not written.
            If mID = 0 Then

                SqlCmd.CommandText = "Insert into PrintFields (Field) output inserted.PrintFieldID values (@Field)"
                ChangeProperty(mID, Convert.ToInt32(SqlCmd.ExecuteScalar))
                OnPropertyChange("ID")
                OnIdChanged()

            Else
                SqlCmd.Parameters.AddWithValue("PrintFieldID", mID)
                SqlCmd.CommandText = "Update PrintFields set Field=@Field where PrintFieldID=@PrintFieldID"

                SqlCmd.ExecuteNonQuery()

            End If

            SqlCon.Close()

            'Fortell children at de er lagret
            If mFields IsNot Nothing Then mFields.AcceptChanges()
            If mLists IsNot Nothing Then mLists.AcceptChanges()
        Else
            ' Saving an invalid document throws, with the current validation message appended.
            Throw New WarningException("Print dokumentet er ikke gyldig" & vbCrLf & mError)
        End If


    End Sub

#End Region

#Region "Events"

    Private Sub ListChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ListChangedEventArgs)

        ' Any add, remove or item change in either child list marks the document dirty.
        SetObjectState(IObjectBase.ObjectStateEnum.IsDirty)
        SetIsChanged(True)
        OnPropertyChange(String.Empty)

    End Sub

#End Region

#Region "Methods and Functions"

    Private Sub ValidateMe()

        mError = String.Empty

        ' Only an empty name fails validation; a name made of spaces counts as valid.
        If mField = String.Empty Then
            mError = "Du må angi et navn"
        End If

        If mError = String.Empty Then SetIsValid(True) Else SetIsValid(False)

    End Sub

#End Region

#Region "IDataErrorInfo"

    Public ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property
    ''' <summary>
    ''' Every column returns an empty string, so bound controls show no per-property errors, only
    ''' the message from Error.
    ''' </summary>
    Public ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property

#End Region

End Class
