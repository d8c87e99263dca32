' Loads, saves and deletes rows of the OrderNotificationPrograms table, and decides per order
' whether a program applies by running its Filter text as compiled Visual Basic. Objects come from
' the ID constructor, which fetches one row through FetchMe, from GetList, which reads many rows
' on its own connection and fills each through the reader constructor, or blank from the default
' constructor with InitMe defaults. SaveMe inserts when the ID is 0 and updates otherwise.
' VerifyFilter compiles the filter on first use and caches the result, so a later Filter edit is
' not seen until GenerateFilterMethod runs again.
Imports System.CodeDom.Compiler
Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports PELLANOR

Public Class OrderNotificationProgram
    Inherits ObjectBase

    ''' <summary>
    ''' FillFromReader reads these columns by ordinal 0 to 6, so this select list and FillFromReader
    ''' must keep the same column order.
    ''' </summary>
    Private Shared BaseSql As String = "Select ProgramId, Name, Url, Headers, Email, Filter, LogRetentionDays from OrderNotificationPrograms"
    Private mUrl As String
    Private mEmail As String
    Private mFilter As String
    Private mName As String
    Private mHeaders As String
    Private mLogRetentionDays As Integer

    ''' <summary>
    ''' Set only by GenerateFilterMethod and Nothing until then; the Filter setter does not clear
    ''' them.
    ''' </summary>
    Private mFilterMethod As MethodInfo
    Private mFilterClass As Object

    Public Sub New()
        MyBase.Init()
    End Sub

    ''' <summary>
    ''' An ID of 0 or an ID with no matching row falls through to Init and leaves a blank object;
    ''' for ID 5 the fetch filter is "ProgramId=5", and a found row exits before Init.
    ''' </summary>
    Public Sub New(ID As Integer)
        mSqlId = "ProgramId"
        If ID <> 0 Then
            If Me.FetchMe(Nothing, mSqlId & "=" & ID, True) Then
                Exit Sub
            End If
        End If
        MyBase.Init()
    End Sub

    ''' <summary>
    ''' The reader must already be on a row laid out like BaseSql; GetList uses this to build one
    ''' object per row without a separate fetch.
    ''' </summary>
    Protected Sub New(FromSqlReader As SqlClient.SqlDataReader)
        Me.FillFromReader(FromSqlReader)
        mSqlId = "ProgramId"
        mIsValid = True
    End Sub

    <ALTALIOAttribute(PropertyType.String, "", 100, "Navn")>
    Public Property Name As String
        Set(value As String)
            ' The change notification is raised only when ChangeProperty reports that the value
            ' differed.
            If MyBase.ChangeProperty(mName, value) Then OnPropertyChange("Name")
        End Set
        Get
            Return mName
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.String, "", 200, "Url")>
    Public Property Url As String
        Set(value As String)
            If MyBase.ChangeProperty(mUrl, value) Then OnPropertyChange("Url")
        End Set
        Get
            Return mUrl
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.String, "", 200, "Headers (Base64 encoded)")>
    Public Property Headers As String
        Set(value As String)
            ' The value is decoded only to prove it is valid Base64; the bytes are discarded and
            ' the encoded text is what gets stored. A failed decode, including Nothing, throws
            ' before the field changes.
            Try
                Convert.FromBase64String(value)
            Catch ex As Exception
                Throw New WarningException("Not a valid base64 string")
            End Try
            If MyBase.ChangeProperty(mHeaders, value) Then OnPropertyChange("Headers")
        End Set
        Get
            Return mHeaders
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.String, "", 200, "Epost")>
    Public Property Email As String
        Set(value As String)
            If MyBase.ChangeProperty(mEmail, value) Then OnPropertyChange("Email")
        End Set
        Get
            Return mEmail
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.String, "", 200, "Filter")>
    Public Property Filter As String
        Set(value As String)
            If MyBase.ChangeProperty(mFilter, value) Then OnPropertyChange("Filter")
        End Set
        Get
            Return mFilter
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.String, "", 40, "Oppbevaringsdager")>
    Public Property LogRetentionDays As Integer
        Set(value As Integer)
            If MyBase.ChangeProperty(mLogRetentionDays, value) Then OnPropertyChange("LogRetentionDays")
        End Set
        Get
            Return mLogRetentionDays
        End Get
    End Property

    ''' <summary>
    ''' A blank or whitespace filter accepts every order without compiling anything; otherwise the
    ''' cached method is compiled on the first call and its Object result is converted to Boolean.
    ''' </summary>
    Public Function VerifyFilter(Order As Order) As Boolean
        If String.IsNullOrWhiteSpace(mFilter) Then Return True
        If mFilterMethod Is Nothing Then GenerateFilterMethod()

        Return mFilterMethod.Invoke(mFilterClass, {Order})
    End Function

    Public Sub GenerateFilterMethod()
        Dim src As New List(Of String)
        src.Add("Public Class a")
        src.Add("Public Function b(Order As DRANEVEX.Order) As Boolean")
        src.Add("Return " + mFilter)
        src.Add("End Function")
        src.Add("End Class")

        Dim provider As CodeDomProvider = CodeDomProvider.CreateProvider("vb")
        Dim param As CompilerParameters = New CompilerParameters

        ' Add Referenced Assemblies
        param.ReferencedAssemblies.Add("System.dll")
        param.ReferencedAssemblies.Add("System.Windows.Forms.dll")
        param.ReferencedAssemblies.Add("Microsoft.VisualBasic.dll")
        param.ReferencedAssemblies.Add("System.Data.dll")
        ' Both DLLs are looked up beside the running assembly; dranevex.dll is needed for the
        ' DRANEVEX.Order parameter type.
        param.ReferencedAssemblies.Add(Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly.Location), "pellanor.dll"))
        param.ReferencedAssemblies.Add(Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly.Location), "dranevex.dll"))

        ' No assembly file is written; each call loads one more compiled assembly into the
        ' process.
        param.GenerateInMemory = True

        'compile from source code string
        Dim result As CompilerResults = provider.CompileAssemblyFromSource(param, {Join(src.ToArray, vbCrLf)})
        ' Only the first compiler error is reported, as a WarningException.
        If result.Errors.HasErrors Then
            Throw New WarningException("Error: Line>" + result.Errors(0).Line.ToString + ", " + result.Errors(0).ErrorText)
        End If

        ' The generated class has no namespace, so its full name is just "a".
        mFilterClass = result.CompiledAssembly.CreateInstance("a")
        If mFilterClass Is Nothing Then Throw New WarningException("Unable to load class.")

        mFilterMethod = mFilterClass.GetType().GetMethod("b")
        If mFilterMethod Is Nothing Then Throw New WarningException("Unable to find method.")
    End Sub

    Protected Overrides Sub InitMe()
        mSqlId = "ProgramId"
        mName = String.Empty
        mUrl = String.Empty
        mHeaders = String.Empty
        mEmail = String.Empty
        mFilter = String.Empty
        ' New objects default to 14 days of log retention; ClearMe resets to the same value.
        mLogRetentionDays = 14
    End Sub

    Protected Overrides Sub ClearMe()
        mName = String.Empty
        mUrl = String.Empty
        mHeaders = String.Empty
        mEmail = String.Empty
        mFilter = String.Empty
        mLogRetentionDays = 14
    End Sub

    Protected Overrides Sub DeleteMe()
        Dim SqlCmd As SqlClient.SqlCommand
        SqlCmd = SqlCon.CreateCommand
        SqlCmd.Parameters.AddWithValue("ProgramId", mID)
        SqlCmd.CommandText = "Delete from OrderNotificationPrograms where ProgramId=@ProgramId"
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Try
            SqlCmd.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            ' SQL Server error 547 is a constraint conflict, here a row still referenced
            ' elsewhere; it becomes a WarningException naming the ID and table, while any other
            ' SqlException is rethrown unchanged.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey,
                                                         mID, Database.GetTableNameFromError(ex.Message)))
            End If
            Throw
        Finally
            ' Runs whether or not the delete failed.
            SqlCon.Close()
        End Try
    End Sub

    Protected Overrides Sub SaveMe()
        ' Saving an object that IsValid rejects throws before any connection is opened.
        If Me.IsValid = False Then Throw New WarningException("Ordre-sendeprogrammet er ikke gyldig")

        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Dim SqlCmd = SqlCon.CreateCommand

        SqlCmd.Parameters.Add("Name", SqlDbType.VarChar).Value = mName
        SqlCmd.Parameters.Add("Url", SqlDbType.VarChar).Value = mUrl
        SqlCmd.Parameters.Add("Headers", SqlDbType.VarChar).Value = mHeaders
        SqlCmd.Parameters.Add("Email", SqlDbType.VarChar).Value = mEmail
        SqlCmd.Parameters.Add("Filter", SqlDbType.VarChar).Value = mFilter
        SqlCmd.Parameters.Add("LogRetentionDays", SqlDbType.Int).Value = mLogRetentionDays

        ' An ID of 0 means the row does not exist yet; OUTPUT inserted.ProgramId makes
        ' ExecuteScalar return the new key, which is stored before the ID change events fire.
        If mID = 0 Then
            SqlCmd.CommandText = "Insert into OrderNotificationPrograms (Name, Url, Headers, Email, Filter, LogRetentionDays)" +
                " output inserted.ProgramId" +
                " Values (@Name, @Url, @Headers, @Email, @Filter, @LogRetentionDays)"
            Me.ChangeProperty(mID, Convert.ToInt32(SqlCmd.ExecuteScalar))
            OnPropertyChange("ID")
            OnIdChanged()
        Else
            SqlCmd.Parameters.Add("ProgramId", SqlDbType.Int).Value = mID
            SqlCmd.CommandText = "Update OrderNotificationPrograms" +
                " set Name=@Name, Url=@Url, Headers=@Headers, Email=@Email, Filter=@Filter, LogRetentionDays=@LogRetentionDays" +
                " where ProgramId=@ProgramId"
            SqlCmd.ExecuteNonQuery()
        End If
        SqlCon.Close()
    End Sub

    Protected Sub FillFromReader(SqlReader As SqlClient.SqlDataReader)
        mID = SqlReader.GetInt32(0)
        mName = SqlReader.GetString(1)
        mUrl = SqlReader.GetString(2)
        mHeaders = SqlReader.GetString(3)
        mEmail = SqlReader.GetString(4)
        mFilter = SqlReader.GetString(5)
        mLogRetentionDays = SqlReader.GetInt32(6)
    End Sub

    ''' <summary>
    ''' A caller-supplied reader is only advanced one row; otherwise the query is built from BaseSql
    ''' plus the raw filter, and CloseConnection makes closing the reader also close SqlCon. When
    ''' closeReader is False, the caller can keep reading more rows.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, filter As String, closeReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim SqlCmd = SqlCon.CreateCommand
            SqlCmd.CommandText = BaseSql
            If filter <> "" Then SqlCmd.CommandText += " where " & filter
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            SqlReader = SqlCmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read Then
            ' Compared after the fill so that OnIdChanged fires only when a different row replaced
            ' this object's data.
            Dim OldId As Integer = mID ' We may read a new version of this object
            FillFromReader(SqlReader)
            If closeReader Then SqlReader.Close() ' We won't be needing this any more
            SetObjectState(IObjectBase.ObjectStateEnum.IsFetched)
            Me.SetIsChanged(False)
            If OldId <> mID Then OnIdChanged()
            ' Passes String.Empty instead of one property name, since every field was replaced.
            OnPropertyChange(String.Empty)
            Return True
        Else
            ' No row closes the reader and returns False, leaving the fields unchanged.
            SqlReader.Close()
            Return False
        End If
    End Function

    ''' <summary>
    ''' Uses its own connection to Database.CurrentDatabase rather than SqlCon, and appends Filter
    ''' verbatim as a WHERE clause; a blank filter returns every program, and no matches returns an
    ''' empty list.
    ''' </summary>
    Public Shared Function GetList(Filter As String) As List(Of OrderNotificationProgram)
        Dim Programs As New List(Of OrderNotificationProgram)
        Using SqlCon As New SqlClient.SqlConnection(Database.CurrentDatabase)
            Dim Sql = OrderNotificationProgram.BaseSql
            If Not String.IsNullOrWhiteSpace(Filter) Then
                Sql += " where " & Filter
            End If
            Using SqlCmd = New SqlClient.SqlCommand(Sql, SqlCon)
                SqlCon.Open()
                Using SqlReader = SqlCmd.ExecuteReader()
                    While SqlReader.Read
                        Programs.Add(New OrderNotificationProgram(SqlReader))
                    End While
                End Using
            End Using
        End Using
        Return Programs
    End Function

End Class
