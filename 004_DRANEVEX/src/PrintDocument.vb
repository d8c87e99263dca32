' Represents a named print document stored as a row of the PrintFields table, with the name in the
' Field column, plus child lists of fields and lists. The ObjectBase overrides load, save, clear
' and delete that row. The child lists are created on first access and report their changes back
' to the document through ListChanged. Validation has one rule, a non-empty name, and exposes its
' message through IDataErrorInfo.Error.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports PELLANOR

<ALTALIOClass("ID,Name", "Name")>
Public Class PrintDocument
    Inherits ObjectBase
    Implements System.ComponentModel.IDataErrorInfo


#Region "Declarations"
    ''' <summary>
    ''' Created lazily by Fields; while it is Nothing, fetch and save skip it.
    ''' </summary>
    Private mFields As SmartList(Of PrintField)
    Private mLists As SmartList(Of PrintList)

    ''' <summary>
    ''' Holds the document name, stored in the Field column.
    ''' </summary>
    Private mField As String
    ''' <summary>
    ''' Current validation message; empty when the document is valid.
    ''' </summary>
    Private mError As String

#End Region

#Region "Constructors"
    Public Sub New()
        Init()
    End Sub
    ''' <summary>
    ''' Builds a filter such as PrintFieldID=5 from mSqlId, which InitMe sets, so only that row is
    ''' loaded.
    ''' </summary>
    Public Sub New(ID As Integer)
        Init()
        Fetch(mSqlId & "=" & ID)
    End Sub

#End Region

#Region "Properties and Methods"

    <ALTALIO(PropertyType.Normal, "", 100, "Navn")>
    Public Property Name As String
        Get
            Return mField
        End Get
        Set(ByVal value As String)
            ' Re-validates and raises the change notification only when ChangeProperty reports
            ' that the value changed.
            If ChangeProperty(mField, value) Then
                ValidateMe()
                OnPropertyChange("Name")
            End If
        End Set
    End Property


    <ALTALIO(PropertyType.List, "", 100, "Felter")>
    Public ReadOnly Property Fields As SmartList(Of PrintField)
        Get
            ' On first access, the list is created with this document as its owner and its
            ' ListChanged is hooked.
            If mFields Is Nothing Then
                mFields = New SmartList(Of PrintField)(Me)
                AddHandler mFields.ListChanged, AddressOf ListChanged
            End If
            Return mFields
        End Get
    End Property

    <ALTALIO(PropertyType.List, "", 100, "Lister")>
    Public ReadOnly Property Lists As SmartList(Of PrintList)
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

    ''' <summary>
    ''' Resets to an empty, invalid document. The child lists are emptied but kept, so their event
    ''' handlers stay attached.
    ''' </summary>
    Protected Overrides Sub ClearMe()
        If mFields IsNot Nothing Then mFields.Clear()
        If mLists IsNot Nothing Then mLists.Clear()

        mField = String.Empty

        mError = "Du må angi et navn"
        SetIsValid(False)
    End Sub

    Protected Overrides Sub DeleteMe()
        ' Both child lists are marked deleted and accepted before the document row is deleted.
        mLists.MarkItemsDeleted()
        mLists.AcceptChanges()

        mFields.MarkItemsDeleted()
        mFields.AcceptChanges()

        Dim sqlCmd As SqlCommand = SqlCon.CreateCommand

        sqlCmd.Parameters.AddWithValue("PrintFieldID", mID)

        sqlCmd.CommandText = "Delete from PrintFields where PrintFieldID=@PrintFieldID"

        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Try
            sqlCmd.ExecuteNonQuery()
        Catch ex As SqlException
            ' SQL Server error 547 is a constraint conflict. It becomes a warning naming the
            ' document and the table taken from the error text; other errors are rethrown
            ' unchanged.
            If ex.Number = 547 Then Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mField, Database.GetTableNameFromError(ex.Message)))
            Throw
        Finally
            SqlCon.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Without a reader, builds its own PrintFields query. An empty filter loads only rows whose
    ''' PrintListID is null. The filter text is appended to the query as given.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlDataReader, Filter As String, CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim sqlCmd As SqlCommand = SqlCon.CreateCommand
            sqlCmd.CommandText = "Select PrintFieldID, Field from PrintFields"
            If Filter <> "" Then
                sqlCmd.CommandText &= " where " & Filter
            Else
                sqlCmd.CommandText &= " where PrintListID is null"
            End If
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            ' CloseConnection makes closing the reader also close the connection.
            SqlReader = sqlCmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        ' Reads one row. With CloseReader False the reader stays open, so a caller can read more
        ' rows from it. When there is no row, the reader is closed and False is returned.
        If SqlReader.Read Then
            mID = SqlReader(0)
            mField = SqlReader(1)

            If CloseReader Then SqlReader.Close()

            ' Only child lists that already exist are refilled.
            If mFields IsNot Nothing Then mFields.Fill(Me)
            If mLists IsNot Nothing Then mLists.Fill(Me)

            SetObjectState(IObjectBase.ObjectStateEnum.Unchanged)
            SetIsChanged(False)
            ValidateMe()
            OnIdChanged()
            OnPropertyChange(String.Empty)
            Return True
        Else
            SqlReader.Close()
            Return False
        End If
    End Function

    ''' <summary>
    ''' Sets the key column name used by the ID constructor, and starts the document as invalid
    ''' because the name is empty.
    ''' </summary>
    Protected Overrides Sub InitMe()
        mSqlId = "PrintFieldID"

        mField = String.Empty

        mError = "Du må angi et navn"
        mIsValid = False
    End Sub

    Protected Overrides Sub SaveMe()
        If IsValid Then
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
            SqlCmd.Parameters.AddWithValue("Field", mField)
            ' An ID of 0 means the row is new. The OUTPUT clause returns the generated
            ' PrintFieldID, which is stored and announced.
            If mID = 0 Then
                SqlCmd.CommandText = "Insert into PrintFields (Field) output inserted.PrintFieldID values (@Field)"
                ChangeProperty(mID, Convert.ToInt32(SqlCmd.ExecuteScalar()))
                OnPropertyChange("ID")
                OnIdChanged()
            Else
                SqlCmd.Parameters.AddWithValue("PrintFieldID", mID)
                SqlCmd.CommandText = "Update PrintFields set Field=@Field where PrintFieldID=@PrintFieldID"
                SqlCmd.ExecuteNonQuery()
            End If

            SqlCon.Close()

            ' The child lists are accepted only after the document row has been written and the
            ' connection closed.
            If mFields IsNot Nothing Then mFields.AcceptChanges()
            If mLists IsNot Nothing Then mLists.AcceptChanges()
        Else
            ' An invalid document is never written; the warning carries the current validation
            ' message.
            Throw New WarningException("Print dokumentet er ikke gyldig" & vbNewLine & mError)
        End If
    End Sub

#End Region

#Region "Events"
    ''' <summary>
    ''' Any change in either child list marks the document as changed through its children and
    ''' raises a general property change.
    ''' </summary>
    Private Sub ListChanged(sender As Object, e As System.ComponentModel.ListChangedEventArgs)
        SetObjectState(IObjectBase.ObjectStateEnum.ChildHasChanged)
        SetIsChanged(True)
        OnPropertyChange(String.Empty)
    End Sub

#End Region

#Region "Validate"
    Private Sub ValidateMe()
        mError = String.Empty
        ' A name of only spaces passes, because the value is not trimmed.
        If mField = String.Empty Then mError = "Du må angi et navn"

        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If

    End Sub

    Public ReadOnly Property [Error] As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' Returns an empty string for every column, so errors show only through Error.
    ''' </summary>
    Public ReadOnly Property Item(columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property
#End Region
End Class
