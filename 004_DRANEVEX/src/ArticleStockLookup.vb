' Maps a row of the ArticleStockLookups table, holding a name, phone, server and database, onto an
' editable object that loads, saves and deletes itself through the base class connection. The
' Server and Database properties are stored in the Svr and Db columns. Name, Server and Database
' must be non-blank before SaveMe will write, while Phone is optional and never checked. The ID
' constructor loads through FetchMe or falls back to Init, and every setter records its change
' through ChangeProperty.
Imports System.ComponentModel

<PELLANOR.ALTALIOClassAttribute("Name,Phone,Server,Database", "Name")>
Public Class ArticleStockLookup
    Inherits PELLANOR.ObjectBase
    Implements IDataErrorInfo

    Private mName As String
    Private mPhone As String
    Private mServer As String
    Private mDatabase As String
    ''' <summary>
    ''' Current validation message; IDataErrorInfo.Error returns it and SaveMe includes it when
    ''' refusing to save.
    ''' </summary>
    Private mError As String

    Public Sub New()
        MyBase.Init()
    End Sub
    Public Sub New(ByVal ID As Integer)
        ' Init runs only when ID is 0 or no row matches the filter.
        If ID = 0 OrElse FetchMe(Nothing, "ArticleStockLookupID=" & CStr(ID), True) = False Then
            MyBase.Init()
        End If
    End Sub

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.StringX, "", 100, "Navn")>
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal Value As String)
            If ChangeProperty(mName, Value) Then
                MyBase.OnPropertyChange("Name")
                ValidateMe()
            End If
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.StringX, "", 80, "Telefon")>
    Public Property Phone() As String
        Get
            Return mPhone
        End Get
        Set(value As String)
            If ChangeProperty(mPhone, value) Then
                ' Phone is part of no rule, so this setter does not revalidate.
                MyBase.OnPropertyChange("Phone")
            End If
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.StringX, "", 100, "Server")>
    Public Property Server() As String
        Get
            Return mServer
        End Get
        Set(ByVal Value As String)
            If ChangeProperty(mServer, Value) Then
                MyBase.OnPropertyChange("Server")
                ' Server is required, so each change reruns ValidateMe.
                ValidateMe()
            End If
        End Set
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.StringX, "", 100, "Database")>
    Public Property Database() As String
        Get
            Return mDatabase
        End Get
        Set(ByVal Value As String)
            If ChangeProperty(mDatabase, Value) Then
                MyBase.OnPropertyChange("Database")
                ValidateMe()
            End If
        End Set
    End Property

    Protected Overrides Sub DeleteMe()
        Dim cmd As SqlClient.SqlCommand = MyBase.SqlCon.CreateCommand
        cmd.Parameters.AddWithValue("ArticleStockLookupID", mID)
        cmd.CommandText = "Delete from ArticleStockLookups where ArticleStockLookupID=@ArticleStockLookupID"
        If MyBase.SqlCon.State = ConnectionState.Closed Then MyBase.SqlCon.Open()
        Try
            cmd.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            If ex.Number = 547 Then
                ' Error number 547 becomes the localized foreign-key warning naming this lookup
                ' and the table read from the server message; other SQL errors are rethrown.
                Throw New ComponentModel.WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mName, PELLANOR.Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            MyBase.SqlCon.Close()
        End Try

    End Sub

    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim cmd As SqlClient.SqlCommand = MyBase.SqlCon.CreateCommand
            ' Fields are read back by position, so this column order must match the Item indexes
            ' below, with Svr and Db feeding mServer and mDatabase.
            cmd.CommandText = "Select ArticleStockLookupID, Name, Phone, Svr, Db from ArticleStockLookups"
            If Filter <> "" Then
                cmd.CommandText &= " where " & Filter
            End If
            If MyBase.SqlCon.State = ConnectionState.Closed Then MyBase.SqlCon.Open()
            ' CloseConnection makes closing the reader also close the connection.
            SqlReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read Then
            ' ID is overwritten without comparison, and IdChanged is raised on every successful
            ' fetch even when the ID is the same.
            mID = CInt(SqlReader.Item(0))
            mName = CStr(IsNull(SqlReader.Item(1), String.Empty))
            mPhone = CStr(IsNull(SqlReader.Item(2), String.Empty))
            mServer = CStr(IsNull(SqlReader.Item(3), String.Empty))
            mDatabase = CStr(IsNull(SqlReader.Item(4), String.Empty))
            If CloseReader = True Then
                SqlReader.Close()
            End If
            ' State is reset before validation and events so listeners see a freshly loaded,
            ' unchanged object.
            MyBase.SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.stateUnchanged)
            MyBase.SetIsChanged(False)
            ValidateMe()
            MyBase.OnIdChanged()
            MyBase.OnPropertyChange(String.Empty)
            Return True
        Else
            ' With no row left the reader is closed and the fields are left untouched.
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overrides Sub SaveMe()
        If Me.IsValid = True Then
            If MyBase.SqlCon.State = ConnectionState.Closed Then MyBase.SqlCon.Open()
            Dim cmd As SqlClient.SqlCommand = MyBase.SqlCon.CreateCommand
            cmd.Parameters.AddWithValue("Name", mName)
            cmd.Parameters.AddWithValue("Phone", mPhone)
            ' Parameter names follow the Svr and Db column names rather than the property names.
            cmd.Parameters.AddWithValue("Svr", mServer)
            cmd.Parameters.AddWithValue("Db", mDatabase)
            If mID = 0 Then
                ' OUTPUT inserted.ArticleStockLookupID hands the new identity to ExecuteScalar,
                ' which becomes this object's ID.
                cmd.CommandText = "Insert into ArticleStockLookups (Name, Phone, Svr, Db) output inserted.ArticleStockLookupID Values (@Name, @Phone, @Svr, @Db)"
                Me.ChangeProperty(mID, Convert.ToInt32(cmd.ExecuteScalar))
                MyBase.OnPropertyChange("ID")
                MyBase.OnIdChanged()
            Else
                cmd.Parameters.AddWithValue("ArticleStockLookupID", mID)
                cmd.CommandText = "Update ArticleStockLookups set Name=@Name, Phone=@Phone, Svr=@Svr, Db=@Db where ArticleStockLookupID=@ArticleStockLookupID"
                cmd.ExecuteNonQuery()
            End If
            MyBase.SqlCon.Close()
        Else
            ' An invalid lookup never reaches the database; the message includes mError.
            Throw New ComponentModel.WarningException("Varesaldooppslag er ikke gyldig" & vbCrLf & mError)
        End If
    End Sub

    Protected Sub ValidateMe()
        mError = String.Empty
        ' The name message is assigned and the server and database messages are appended, so any
        ' blank one leaves mError non-empty; e.g. a named lookup with blank server and database
        ' ends up holding both messages.
        If mName.Length <= 0 Then mError = "Navn kan ikke være blankt"
        If mServer.Length <= 0 Then mError &= "Server kan ikke være blankt"
        If mDatabase.Length <= 0 Then mError &= "Database kan ikke være blankt"
        If mError = String.Empty Then
            MyBase.SetIsValid(True)
        Else
            MyBase.SetIsValid(False)
        End If
    End Sub

    Protected Overrides Sub InitMe()
        mSqlId = "ArticleStockLookupID"
        mName = String.Empty
        mPhone = String.Empty
        mServer = String.Empty
        mDatabase = String.Empty
        ' Only the name message is preset, although Server and Database also start blank; the
        ' first ValidateMe adds their messages.
        mError = "Navn kan ikke være blankt"
        mIsValid = False
    End Sub

    Protected Overrides Sub ClearMe()
        mName = String.Empty
        mPhone = String.Empty
        mServer = String.Empty
        mDatabase = String.Empty
        ' ClearMe uses one combined message for all three required fields.
        mError = "Navn, server eller database kan ikke være blankt"
        MyBase.SetIsValid(False)
    End Sub

    ReadOnly Property [Error]() As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
        Get
            ' No per-column messages; only the object-level Error is reported.
            Return String.Empty
        End Get
    End Property
    Public Overrides Function ToString() As String
        ' The object displays as its name.
        Return mName
    End Function

End Class
