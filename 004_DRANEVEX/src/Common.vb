''' <summary>
''' Keeps an in-memory cache of message texts keyed by integer ID, loaded from the CustomMessages
''' table the first time the class is used. GetMessage returns the cached text for an ID, and adds
''' the caller's text as a new entry when the ID is unknown. Messages hands out the cached Message
''' objects for editing, and Save writes them back: nonblank texts are updated or inserted, blank
''' ones deleted. DRANEVEXSettings passes a few values straight through to My.Settings.
''' </summary>
Public Class CustomMessages

    Public Class Message
        Private mObject As String
        Private mMessage As String
        Private mDefault As String

        Public Sub New(ByVal Message As String, ByVal [Object] As String, ByVal [Default] As String)
            mObject = [Object]
            mDefault = [Default]
            mMessage = Message
        End Sub

        Public ReadOnly Property [Object]() As String
            Get
                Return mObject
            End Get
        End Property

        Public ReadOnly Property [Default]() As String
            Get
                Return mDefault
            End Get
        End Property

        Public Property v() As String
            Get
                Return mMessage
            End Get
            Set(ByVal Value As String)
                mMessage = Value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Shared by all callers and filled by the shared constructor before any member runs; keys are
    ''' CustomMessageNo values.
    ''' </summary>
    Private Shared mMessages As New Generic.Dictionary(Of Integer, Message)

    Public Shared ReadOnly Property Messages() As ComponentModel.BindingList(Of Message)
        Get
            ' A new list is built on every call, so adding or removing items does not change the
            ' cache. Setting v on an item does change it, because the items are the cached
            ' objects.
            Dim ms As New List(Of Message)(mMessages.Values)
            Return New ComponentModel.BindingList(Of Message)(ms)
        End Get
    End Property

    ''' <summary>
    ''' Once an ID is cached, the passed Message and Object are ignored. For example,
    ''' GetMessage("Saved", 7, "Form1") with no entry 7 caches and returns "Saved", but if row 7 was
    ''' loaded as "Stored" it returns "Stored".
    ''' </summary>
    Public Shared Function GetMessage(ByVal Message As String, ByVal MessageID As Integer, ByVal [Object] As String) As Object
        If Not mMessages.ContainsKey(MessageID) Then
            ' The passed text becomes both the current message and the default, so a later Save
            ' can insert the row with Standard filled.
            mMessages.Add(MessageID, New Message(Message, [Object], Message))
        End If
        Return mMessages.Item(MessageID).v
    End Function

    Shared Sub New()
        Dim reader As Data.SqlClient.SqlDataReader
        Dim command As Data.SqlClient.SqlCommand
        Dim con As Data.SqlClient.SqlConnection = New Data.SqlClient.SqlConnection(PELLANOR.Database.CurrentDatabase)
        con.Open()
        command = con.CreateCommand
        command.CommandText = "select CustomMessageNo, Message, Object, Standard from CustomMessages"
        reader = command.ExecuteReader
        If reader.HasRows Then
            Do While reader.Read
                ' Columns are read by position in the order the Message constructor expects: text,
                ' object, then standard.
                mMessages.Add(reader.GetInt32(0), New Message(reader.GetString(1), reader.GetString(2), reader.GetString(3)))
            Loop
        End If
        reader.Close()
        con.Close()
    End Sub

    Public Shared Sub Save()
        Dim con As Data.SqlClient.SqlConnection = New Data.SqlClient.SqlConnection(PELLANOR.Database.CurrentDatabase)
        con.Open()
        Dim cmd = con.CreateCommand
        ' Parameters are created once and reused for every entry; only their values change per
        ' pass.
        cmd.Parameters.Add("CustomMessageNo", Data.SqlDbType.Int)
        cmd.Parameters.Add("Message", Data.SqlDbType.VarChar)
        cmd.Parameters.Add("Object", Data.SqlDbType.VarChar)
        cmd.Parameters.Add("Standard", Data.SqlDbType.VarChar)
        For Each P As Generic.KeyValuePair(Of Integer, Message) In mMessages
            cmd.Parameters.Item("CustomMessageNo").Value = P.Key
            ' Text that is blank or whitespace-only makes Save delete the row instead of storing
            ' it empty.
            If Trim(P.Value.v) <> String.Empty Then
                cmd.Parameters.Item("Message").Value = P.Value.v
                cmd.Parameters.Item("Object").Value = P.Value.[Object]
                cmd.Parameters.Item("Standard").Value = P.Value.[Default]
                ' Only Message is changed on an existing row; its stored Object and Standard stay
                ' as they are.
                cmd.CommandText = "Update CustomMessages set Message=@Message where CustomMessageNo=@CustomMessageNo"
                ' Zero affected rows means the ID is not in the table yet, so the full row is
                ' inserted.
                If cmd.ExecuteNonQuery = 0 Then
                    cmd.CommandText = "Insert Into CustomMessages (CustomMessageNo, Message, Object, Standard) values (@CustomMessageNo, @Message, @Object, @Standard)"
                    cmd.ExecuteNonQuery()
                End If
            Else
                ' The entry stays in the cache with its blank text; only the table row is removed.
                cmd.CommandText = "Delete from customMessages where CustomMessageNo=@CustomMessageNo"
                cmd.ExecuteNonQuery()
            End If
        Next
        con.Close()
    End Sub
    ''' <summary>
    ''' Returns Value when Field is DBNull, and otherwise returns Field unchanged.
    ''' </summary>
    Protected Shared Function IsNull(ByVal Field As Object, ByVal Value As Object) As Object
        If IsDBNull(Field) Then
            Return Value
        Else
            Return Field
        End If
    End Function
End Class

''' <summary>
''' Changes made through these properties persist only after SaveSettings is called.
''' </summary>
Public Class DRANEVEXSettings
    Public Shared Property StatisticsSetup() As System.Collections.Specialized.StringCollection
        Get
            Return My.Settings.StatisticsSetup
        End Get
        Set(ByVal value As System.Collections.Specialized.StringCollection)
            My.Settings.StatisticsSetup = value
        End Set
    End Property

    Public Shared Property PurchaseStatisticsSetup() As System.Collections.Specialized.StringCollection
        Get
            Return My.Settings.PurchaseStatisticsSetup
        End Get
        Set(ByVal value As System.Collections.Specialized.StringCollection)
            My.Settings.PurchaseStatisticsSetup = value
        End Set
    End Property

    Public Shared Property ShowExVat() As Boolean
        Get
            Return My.Settings.ShowExVat
        End Get
        Set(ByVal value As Boolean)
            My.Settings.ShowExVat = value
        End Set
    End Property


    Public Shared Sub SaveSettings()
        My.Settings.Save()
    End Sub
End Class
