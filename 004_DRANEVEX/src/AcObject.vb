' Keeps one row of the AcObjects table as an editable business object: ObjectBase supplies the
' shared lifecycle, and this class overrides its fetch, save, delete, init and clear hooks with
' direct SqlClient calls. Assigning AcObjectNo first tries to load the row that has that number,
' so entering an existing number switches the object to that row instead of creating a duplicate.
' Each load and each property edit runs ValidateMe, which keeps the error text and the valid flag
' in step. Bound controls read that text through IDataErrorInfo.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports PELLANOR

<ALTALIOClassAttribute("AcObjectNo,Name", "Name")>
Public Class AcObject
    Inherits ObjectBase
    Implements IDataErrorInfo

#Region "Public Interface"

#Region "Properties"

    <ALTALIOAttribute(PropertyType.Key, "", 70, "Obj.Nr.")>
    Public Property AcObjectNo() As Integer
        Get
            Return mAcObjectNo
        End Get
        Set
            ' Reassigning the current number does nothing, so no lookup or event fires.
            If mAcObjectNo <> Value Then
                ' Looks the number up first: if a row has it, FetchMe replaces ID, number and name
                ' with that row and the setter ends there. For example, setting 12 while row 12
                ' exists loads row 12 as clean; only when no row matches does the code below run.
                If Not FetchMe(Nothing, "AcObjectNo=" & Value, True) Then
                    ' When creating is refused, the object is cleared and the unknown number is
                    ' not kept.
                    If DenyCreate Then
                        Me.Clear()
                        Return
                    End If

                    ' A loaded object is cleared before it takes a new number, because with its
                    ' non-zero mID SaveMe would update the previously loaded row instead of
                    ' inserting a new one.
                    If mID <> 0 Then Me.Clear()

                    ChangeProperty(mAcObjectNo, Value)
                    OnPropertyChange("AcObjectNo")
                    ValidateMe()
                End If
            End If
        End Set
    End Property
    Private mAcObjectNo As Integer

    <ALTALIOAttribute(PropertyType.Visible, "", 150, "Navn")>
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set
            If ChangeProperty(mName, Value) Then
                ValidateMe()
                OnPropertyChange("Name")
            End If
        End Set
    End Property
    Private mName As String

#End Region

#Region "Create/Delete/Save"
    Public Sub New()
        MyBase.New()
        Init()
    End Sub

    ''' <summary>
    ''' An ID of 0, or an ID with no matching row, gives a blank initialised object; a found row is
    ''' loaded clean instead.
    ''' </summary>
    Public Sub New(ID As Integer)
        MyBase.New()
        If ID = 0 OrElse (Not FetchMe(Nothing, "AcObjectID=" & ID, True)) Then
            Init()
        End If
    End Sub

    Public Sub New(Name As String)
        MyBase.New()
        Init()
        ' Goes through the Name setter so that validation and change notification run.
        Me.Name = Name
    End Sub

    ''' <summary>
    ''' Copies the three stored fields directly, bypassing the setters, so no lookup, validation or
    ''' property events run; the copy is marked valid with empty error text.
    ''' </summary>
    Public Sub New(Original As AcObject)
        mSqlId = "AcObjectID"

        mError = String.Empty
        mIsValid = True

        mID = Original.mID
        mName = Original.mName
        mAcObjectNo = Original.mAcObjectNo
    End Sub
#End Region

#End Region

#Region "Internals"

#Region "Database Subs"
    Protected Overrides Sub ClearMe()
        mAcObjectNo = 0
        mName = String.Empty
    End Sub

    ''' <summary>
    ''' Deletes by ID. SQL Server error 547 is a foreign key conflict and becomes a WarningException
    ''' naming this object number and the referencing table; any other SqlException is rethrown
    ''' unchanged, and the connection is closed in every case.
    ''' </summary>
    Protected Overrides Sub DeleteMe()
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Dim SqlComm As SqlCommand = SqlCon.CreateCommand()
        SqlComm.Parameters.AddWithValue("AcObjectID", mID)
        SqlComm.CommandText = "Delete from AcObjects where AcObjectID=@AcObjectID"
        Try
            SqlComm.ExecuteNonQuery()
        Catch ex As SqlException
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mAcObjectNo, Database.GetTableNameFromError(ex.Message)))
            End If
            Throw
        Finally
            SqlCon.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Works in two modes. With no reader it builds its own query, appends Filter as the WHERE
    ''' clause when one is given, and opens a reader that closes the connection when the reader
    ''' closes. With a caller's reader it reads that reader's next row, which must have ID, number
    ''' and name in that column order. A CloseReader value of False leaves the reader open for
    ''' further rows.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlDataReader, Filter As String, CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim SqlComm As SqlCommand = SqlCon.CreateCommand
            SqlComm.CommandText = "Select AcObjectID, AcObjectNo, Name from AcObjects"
            If Filter <> "" Then SqlComm.CommandText &= " where " & Filter
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            SqlReader = SqlComm.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        If SqlReader.Read Then
            mID = SqlReader.GetInt32(0)
            mAcObjectNo = SqlReader.GetInt32(1)
            mName = SqlReader.GetString(2)

            If CloseReader Then SqlReader.Close()

            ' A fresh load is marked clean and unchanged, then validated, before listeners are
            ' told.
            SetObjectState(IObjectBase.ObjectStateEnum.Clean)
            SetIsChanged(False)
            ValidateMe()


            OnIdChanged()
            OnPropertyChange("")
            Return True
        Else
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overrides Sub InitMe()
        mSqlId = "AcObjectID"
        mName = String.Empty
    End Sub

    ''' <summary>
    ''' Only a valid object is written; otherwise a WarningException names its number.
    ''' </summary>
    Protected Overrides Sub SaveMe()
        If Me.IsValid Then
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            Dim SqlComm As SqlCommand = SqlCon.CreateCommand
            SqlComm.Parameters.AddWithValue("AcObjectNo", mAcObjectNo)
            SqlComm.Parameters.AddWithValue("Name", mName)
            If mID = 0 Then
                ' OUTPUT inserted.AcObjectID returns the new identity in the same round trip;
                ' ExecuteScalar reads it into mID, so the next save becomes an update.
                SqlComm.CommandText = "Insert into AcObjects (AcObjectNo, Name) output inserted.AcObjectID values (@AcObjectNo, @Name)"
                ChangeProperty(mID, Convert.ToInt32(SqlComm.ExecuteScalar))
                OnIdChanged()
                OnPropertyChange("ID")
            Else
                SqlComm.Parameters.AddWithValue("AcObjectID", mID)
                SqlComm.CommandText = "Update AcObjects set AcObjectNo=@AcObjectNo, Name=@name where AcObjectID=@AcObjectID"
                SqlComm.ExecuteNonQuery()
            End If
            SqlCon.Close()
        Else
            Throw New WarningException("Det er en feil med objekt " & mAcObjectNo)
        End If
    End Sub
#End Region

#Region "Validator Subs"
    ''' <summary>
    ''' Collects one message per failed rule and joins them with CRLF; for example, number 0 with a
    ''' blank name gives two lines. The Error notification fires only when the text actually
    ''' changes.
    ''' </summary>
    Protected Sub ValidateMe()
        Dim errors As New List(Of String)

        'Check Data
        If mAcObjectNo <= 0 Then
            errors.Add("Objecktnr må være et positivt tall")
        End If

        If mName = String.Empty Then
            errors.Add("Navn kan ikke være blankt")
        End If

        If errors.Count > 0 Then
            Dim newerror As String = Join(errors.ToArray, vbCrLf)
            If newerror <> mError Then
                mError = newerror
                OnPropertyChange("Error")
            End If
            SetIsValid(False)
        Else
            If mError <> String.Empty Then
                mError = String.Empty
                OnPropertyChange("Error")
            End If
            SetIsValid(True)
        End If
    End Sub

#Region "IDataErrorInfo Implementation"
    Public ReadOnly Property [Error]() As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property
    Private mError As String

    ''' <summary>
    ''' Reports no per-column errors: every column gets an empty string, and all messages come
    ''' through Error.
    ''' </summary>
    Public ReadOnly Property Item(columnName As String) As String Implements IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property

#End Region
#End Region

    ''' <summary>
    ''' The name is the display text.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return mName
    End Function
#End Region

End Class
