' Keeps one row of the OrderNotificationPrograms table in memory, with load, insert, update and
' delete through the inherited SqlCon connection, and tests orders against a filter expression
' that is compiled at run time. The constructors fill the object in one of three ways: by fetching
' a row by ID, by resetting it to defaults, or by copying the current row of a reader that GetList
' supplies. Each property setter goes through ChangeProperty and raises a change notification only
' when that call returns True. VerifyFilter compiles Filter once, on first use, into mFilterClass
' and mFilterMethod, and reuses them for later calls; setting Filter does not clear them.
Imports System.CodeDom.Compiler
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Reflection
Imports PELLANOR
Imports DRANEVEX.My.Resources

Public Class OrderNotificationProgram
    Inherits ObjectBase

    Private mUrl As String
    Private mEmail As String
    Private mFilter As String
    Private mName As String
    Private mHeaders As String
    Private mLogRetentionDays As Integer

    Private Shared BaseSql As String = "Select ProgramId, Name, Url, Headers, Email, Filter, LogRetentionDays from OrderNotificationPrograms"

    Private mFilterMethod As MethodInfo
    Private mFilterClass As Object

    Public Sub New()
        MyBase.Init()
    End Sub

    Public Sub New(ID As Integer)
        mSqlId = "ProgramId"
        If ID <> 0 Then
            ' For example, ID 5 gives the condition "ProgramId=5". If no row matches, the object
            ' falls back to its default values.
            If Not FetchMe(Nothing, mSqlId & "=" & ID) Then MyBase.Init()
        Else
            MyBase.Init()
        End If
    End Sub

    ''' <summary>
    ''' Used by GetList for each row it reads. It does not call Init; it copies the reader's current
    ''' row and marks the object valid directly.
    ''' </summary>
    Protected Sub New(FromSqlReader As SqlDataReader)
        FillFromReader(FromSqlReader)
        mSqlId = "ProgramId"
        mIsValid = True
    End Sub

    <ALTALIOAttribute(PropertyType.String, "", 100, "Navn")>
    Public Property Name As String
        Get
            Return mName
        End Get
        Set(value As String)
            If MyBase.ChangeProperty(mName, value) Then OnPropertyChange(NameOf(Name))
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.String, "", 200, "Url")>
    Public Property Url As String
        Get
            Return mUrl
        End Get
        Set(value As String)
            If MyBase.ChangeProperty(mUrl, value) Then OnPropertyChange(NameOf(Url))
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.String, "", 200, "Headers (Base64 encoded)")>
    Public Property Headers As String
        Get
            Return mHeaders
        End Get
        Set(value As String)
            ' The value is decoded only to check that it is valid base64, and the decoded bytes
            ' are discarded. Invalid or null input ends up as a WarningException, and the stored
            ' value is left unchanged.
            Try
                Convert.FromBase64String(value)
            Catch ex As Exception
                Throw New WarningException("Not a valid base64 string")
            End Try
            If MyBase.ChangeProperty(mHeaders, value) Then OnPropertyChange(NameOf(Headers))
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.String, "", 200, "Epost")>
    Public Property Email As String
        Get
            Return mEmail
        End Get
        Set(value As String)
            If MyBase.ChangeProperty(mEmail, value) Then OnPropertyChange(NameOf(Email))
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.String, "", 200, "Filter")>
    Public Property Filter As String
        Get
            Return mFilter
        End Get
        Set(value As String)
            If MyBase.ChangeProperty(mFilter, value) Then OnPropertyChange(NameOf(Filter))
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.String, "", 40, "Oppbevaringsdager")>
    Public Property LogRetentionDays As Integer
        Get
            Return mLogRetentionDays
        End Get
        Set(value As Integer)
            If MyBase.ChangeProperty(mLogRetentionDays, value) Then OnPropertyChange(NameOf(LogRetentionDays))
        End Set
    End Property

    Public Function VerifyFilter(o As Order) As Boolean
        ' A blank or whitespace filter matches every order, so nothing is compiled.
        If String.IsNullOrWhiteSpace(mFilter) Then Return True
        If mFilterMethod Is Nothing Then GenerateFilterMethod()
        Return mFilterMethod.Invoke(mFilterClass, {o})
    End Function

    Public Sub GenerateFilterMethod()
        ' The generated source wraps Filter as the body of a function, so Filter must be a VB
        ' expression in terms of the parameter Order. For example, Filter "Order IsNot Nothing"
        ' produces the line "Return Order IsNot Nothing".
        Dim m = New List(Of String)
        m.Add("Public Class a")
        m.Add("Public Function b(Order As DRANEVEX.Order) As Boolean")
        m.Add("Return " & mFilter)
        m.Add("End Function")
        m.Add("End Class")

        Dim p = CodeDomProvider.CreateProvider("vb")
        Dim cp = New CompilerParameters()
        cp.ReferencedAssemblies.Add("System.dll")
        cp.ReferencedAssemblies.Add("System.Windows.Forms.dll")
        cp.ReferencedAssemblies.Add("Microsoft.VisualBasic.dll")
        cp.ReferencedAssemblies.Add("System.Data.dll")
        ' The two library DLLs are looked for in the folder of the running assembly, so the filter
        ' code can use the Order type.
        cp.ReferencedAssemblies.Add(IO.Path.Combine(IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location), "pellanor.dll"))
        cp.ReferencedAssemblies.Add(IO.Path.Combine(IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location), "dranevex.dll"))
        ' The compiled assembly exists only in memory and stays loaded in the process.
        cp.GenerateInMemory = True
        Dim results = p.CompileAssemblyFromSource(cp, {Join(m.ToArray, vbNewLine)})

        If results.Errors.HasErrors Then Throw New WarningException("Error: Line>" & results.Errors(0).Line.ToString & ", " & results.Errors(0).ErrorText)
        mFilterClass = results.CompiledAssembly.CreateInstance("a")
        If mFilterClass Is Nothing Then Throw New WarningException("Unable to load class.")
        mFilterMethod = mFilterClass.GetType.GetMethod("b")
        If mFilterMethod Is Nothing Then Throw New WarningException("Unable to find method.")
    End Sub

    Protected Overrides Sub InitMe()
        mSqlId = "ProgramId"
        mName = String.Empty
        mUrl = String.Empty
        mHeaders = String.Empty
        mEmail = String.Empty
        mFilter = String.Empty
        ' A new program keeps its logs for 14 days by default.
        mLogRetentionDays = 14
    End Sub

    Protected Overrides Sub ClearMe()
        mName = String.Empty
        mUrl = String.Empty
        mHeaders = String.Empty
        mEmail = String.Empty
        mFilter = String.Empty
        ' ClearMe resets the fields to the same defaults as InitMe, but it does not set mSqlId.
        mLogRetentionDays = 14
    End Sub

    Protected Overrides Sub DeleteMe()
        Dim cm As SqlCommand
        cm = SqlCon.CreateCommand
        cm.Parameters.AddWithValue("ProgramId", mID)
        cm.CommandText = "Delete from OrderNotificationPrograms where ProgramId=@ProgramId"
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Try
            cm.ExecuteNonQuery()
        Catch ex As SqlException
            ' SQL Server error 547 is a constraint conflict. It becomes a WarningException naming
            ' the blocking table, while any other SQL error is rethrown unchanged. The Finally
            ' block closes the connection in every case.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mID, Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub

    Protected Overrides Sub SaveMe()
        If IsValid = False Then Throw New WarningException("Ordre-sendeprogrammet er ikke gyldig")
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Dim cm = SqlCon.CreateCommand
        cm.Parameters.Add("Name", SqlDbType.VarChar).Value = mName
        cm.Parameters.Add("Url", SqlDbType.VarChar).Value = mUrl
        cm.Parameters.Add("Headers", SqlDbType.VarChar).Value = mHeaders
        cm.Parameters.Add("Email", SqlDbType.VarChar).Value = mEmail
        cm.Parameters.Add("Filter", SqlDbType.VarChar).Value = mFilter
        cm.Parameters.Add("LogRetentionDays", SqlDbType.Int).Value = mLogRetentionDays

        ' An mID of 0 marks an unsaved object. The OUTPUT clause returns the new ProgramId, which
        ' becomes the object's ID and triggers the ID change events.
        If mID = 0 Then
            cm.CommandText = "Insert into OrderNotificationPrograms (Name, Url, Headers, Email, Filter, LogRetentionDays) output inserted.ProgramId Values (@Name, @Url, @Headers, @Email, @Filter, @LogRetentionDays)"
            ChangeProperty(mID, Convert.ToInt32(cm.ExecuteScalar))
            OnPropertyChange(NameOf(ID))
            OnIdChanged()
        Else 'Update
            cm.Parameters.Add("ProgramId", SqlDbType.Int).Value = mID
            cm.CommandText = "Update OrderNotificationPrograms set Name=@Name, Url=@Url, Headers=@Headers, Email=@Email, Filter=@Filter, LogRetentionDays=@LogRetentionDays where ProgramId=@ProgramId"
            cm.ExecuteNonQuery()
        End If

        SqlCon.Close()
    End Sub

    Protected Sub FillFromReader(SqlReader As SqlDataReader)
        ' The column ordinals follow the column order in BaseSql. A NULL in any column makes the
        ' typed getter throw.
        mID = SqlReader.GetInt32(0)
        mName = SqlReader.GetString(1)
        mUrl = SqlReader.GetString(2)
        mHeaders = SqlReader.GetString(3)
        mEmail = SqlReader.GetString(4)
        mFilter = SqlReader.GetString(5)
        mLogRetentionDays = SqlReader.GetInt32(6)
    End Sub

    Protected Overrides Function FetchMe(ByRef SqlReader As SqlDataReader, filter As String, closeReader As Boolean) As Boolean
        ' On the first call a reader is opened with CloseConnection, so closing it also closes
        ' SqlCon. Later calls pass that same reader back in to move to its next row.
        If SqlReader Is Nothing Then 'Make first call
            Dim cm = SqlCon.CreateCommand
            cm.CommandText = BaseSql
            If filter <> "" Then cm.CommandText += " where " & filter
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            SqlReader = cm.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read Then 'We have data
            Dim oldID As Integer = mID
            FillFromReader(SqlReader)
            ' When closeReader is False, the reader stays open so the caller can keep reading rows
            ' into this object.
            If closeReader Then SqlReader.Close()
            SetObjectState(IObjectBase.ObjectStateEnum.NotChanged)
            SetIsChanged(False)
            ' The ID change event fires only when the loaded row has a different ID from the one
            ' held before.
            If oldID <> mID Then OnIdChanged()
            ' An empty property name signals, by the usual property-changed convention, that every
            ' property may have changed.
            OnPropertyChange(String.Empty)
            Return True
        Else 'Reader is empty
            ' When no row is left, the reader is closed, which also closes the connection.
            SqlReader.Close()
            Return False
        End If
    End Function

    Public Shared Function GetList(Filter As String) As List(Of OrderNotificationProgram)
        Dim m = New List(Of OrderNotificationProgram)
        ' GetList opens its own connection from Database.CurrentDatabase and does not touch the
        ' object's SqlCon. The Using blocks close the connection even if a read fails.
        Using SqlCon1 = New SqlConnection(Database.CurrentDatabase)
            Dim s = BaseSql
            ' Filter is appended as raw SQL after "where". A blank or whitespace filter returns
            ' every program.
            If Not String.IsNullOrWhiteSpace(Filter) Then s += " where " & Filter

            Using cm = New SqlCommand(s, SqlCon1)
                SqlCon1.Open()
                Using SqlReader = cm.ExecuteReader
                    While SqlReader.Read
                        m.Add(New OrderNotificationProgram(SqlReader))
                    End While
                End Using
            End Using
        End Using
        Return m
    End Function

End Class
