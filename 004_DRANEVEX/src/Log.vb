' Records audit entries in the Log table and reads them back as immutable LogItem objects, and can
' print selected entries as receipts. WriteLog inserts a row, takes the new LogId and the server's
' timestamp from the insert's OUTPUT clause, and then may print a copy through PrintLogItem.
' Printing happens only when the shared SetupPrinting flag value is nonzero and has the bit for
' that log type set. The read methods select columns in one fixed order and map them by ordinal
' into LogItem, so the SELECT lists and the reader calls must change together. TelreTorOpos lays
' out a printed entry for an OPOS receipt printer.
Imports System.Data.SqlClient
Imports PELLANOR
Public Class Log

    ''' <summary>
    ''' Holds one log row. Every field is set once in the constructor and exposed read-only, so an
    ''' item never changes after it is built.
    ''' </summary>
    Public Class LogItem
        Private mDateTime As Date
        Private mLogType As LogTypeEnum
        Private mMachineName As String
        Private mUserName As String
        Private mRefId As Integer
        Private mEmployeeId As Integer
        Private mEmployeeName As String
        Private mCustomerId As Integer
        Private mCustomerNo As Integer
        Private mInfo As String
        Private mAmount As Decimal
        Private mDtgId As Integer
        ''' <summary>
        ''' This is 0 when no database id is known: the constructor's default, WriteLog's fallback
        ''' when no row comes back, and the copies made only for printing.
        ''' </summary>
        Public ReadOnly LogId As Integer

        ''' <summary>
        ''' Callers that omit logId get 0, and callers that omit xmlData get Nothing. The read
        ''' methods that do not select XmlData build their items this way.
        ''' </summary>
        Public Sub New(dateTime As Date, logType As LogTypeEnum, machineName As String, userName As String, refId As Integer, employeeId As Integer, employeeName As String, customerId As Integer, customerNo As Integer, info As String, Amount As Decimal, DtgId As Integer, Optional logId As Integer = 0, Optional xmlData As String = Nothing)
            mDateTime = dateTime
            mLogType = logType
            mMachineName = machineName
            mUserName = userName
            mRefId = refId
            mEmployeeId = employeeId
            mEmployeeName = employeeName
            mCustomerId = customerId
            mCustomerNo = customerNo
            mInfo = info
            mAmount = Amount
            mDtgId = DtgId
            Me.LogId = logId
            _XmlData = xmlData
        End Sub

        Public ReadOnly Property DateTime As Date
            Get
                Return mDateTime
            End Get
        End Property

        Public ReadOnly Property LogType As LogTypeEnum
            Get
                Return mLogType
            End Get
        End Property

        Public ReadOnly Property EmployeeName As String
            Get
                Return mEmployeeName
            End Get
        End Property


        Public ReadOnly Property Info As String
            Get
                Return mInfo
            End Get
        End Property

        Public ReadOnly Property Amount As Decimal
            Get
                Return mAmount
            End Get
        End Property

        Public ReadOnly Property MachineName As String
            Get
                Return mMachineName
            End Get
        End Property
        Public ReadOnly Property UserName As String
            Get
                Return mUserName
            End Get
        End Property
        Public ReadOnly Property RefId As Integer
            Get
                Return mRefId
            End Get
        End Property
        Public ReadOnly Property EmployeeId As Integer
            Get
                Return mEmployeeId
            End Get
        End Property
        Public ReadOnly Property CustomerId As Integer
            Get
                Return mCustomerId
            End Get
        End Property
        Public ReadOnly Property CustomerNo As Integer
            Get
                Return mCustomerNo
            End Get
        End Property
        Public ReadOnly Property DtgId As Integer
            Get
                Return mDtgId
            End Get
        End Property
        ''' <summary>
        ''' This auto-implemented read-only property is backed by _XmlData, which the constructor
        ''' assigns.
        ''' </summary>
        Public ReadOnly Property XmlData As String
    End Class

    ''' <summary>
    ''' An entry without an amount or DTG id.
    ''' </summary>
    Public Shared Function WriteLog(logType As LogTypeEnum, machineName As String, userName As String, RefId As Integer, EmployeeId As Integer, EmployeeName As String, CustomerId As Integer, CustomerNo As Integer, Info As String) As LogItem
        ' Stores 0 for Amount and DtgId. PrintLog keeps its default of True, so these entries can
        ' still be printed.
        Return WriteLog(logType, machineName, userName, RefId, EmployeeId, EmployeeName, CustomerId, CustomerNo, Info, 0D, 0)
    End Function

    ''' <summary>
    ''' Inserts one row and returns it as a LogItem. The timestamp comes from the server's
    ''' getdate(), not from the local clock. Once the connection is closed, the entry may also be
    ''' printed. If printing throws, the row is already stored but the caller gets no item back.
    ''' </summary>
    Public Shared Function WriteLog(logType As LogTypeEnum, machineName As String, userName As String, RefId As Integer, EmployeeId As Integer, EmployeeName As String, CustomerId As Integer, CustomerNo As Integer, Info As String, Amount As Decimal, DtgId As Integer, Optional PrintLog As Boolean = True, Optional XmlData As String = Nothing) As LogItem
        Using cn As New SqlConnection(Database.CurrentDatabase)
            Using cmd As SqlCommand = cn.CreateCommand
                cmd.Parameters.AddWithValue("LogType", logType)
                ' The string parameters for machine, user and employee name have their size fixed
                ' at 50.
                cmd.Parameters.AddWithValue("MachineName", machineName).Size = 50
                cmd.Parameters.AddWithValue("UserName", userName).Size = 50
                cmd.Parameters.AddWithValue("RefId", RefId)
                cmd.Parameters.AddWithValue("EmployeeId", EmployeeId)
                cmd.Parameters.AddWithValue("EmployeeName", EmployeeName).Size = 50
                cmd.Parameters.AddWithValue("CustomerId", CustomerId)
                cmd.Parameters.AddWithValue("CustomerNo", CustomerNo)
                ' Left returns an empty string for Nothing, so a missing Info is stored as "".
                ' Longer text is cut to its first 7000 characters.
                cmd.Parameters.AddWithValue("Info", Left(Info, 7000))
                cmd.Parameters.AddWithValue("DtgId", DtgId)
                ' Clamps Amount to plus or minus 999999999.99, comparing as Double. For example,
                ' 1234567890.5 becomes 999999999.99. The clamped value is both stored and placed
                ' in the returned item.
                If CDbl(Amount) > 999999999.99 Then
                    Amount = 999999999.99D
                ElseIf CDbl(Amount) < -999999999.99 Then
                    Amount = -999999999.99D
                End If
                cmd.Parameters.AddWithValue("Amount", Amount)
                ' A Nothing XmlData is sent as database NULL.
                cmd.Parameters.AddWithValue("XmlData", If(XmlData, DBNull.Value))
                ' The OUTPUT clause returns the new LogId and the stored DateTime in the same
                ' round trip, so no second query is needed to learn them.
                cmd.CommandText = "Insert into log (DateTime, LogType, MachineName, UserName, RefId, EmployeeId, EmployeeName, CustomerId, CustomerNo, Info, Amount, DtgId, XmlData) " &
                    "output inserted.LogId, Inserted.DateTime " &
                    "values (getdate(), @LogType, @MachineName, @UserName, @RefId, @EmployeeId, @EmployeeName, @CustomerId, @CustomerNo, @Info, @Amount, @DtgId, @XmlData)"
                cn.Open()

                Using gr As SqlDataReader = cmd.ExecuteReader()
                    If gr.Read Then
                        ' Ordinal 0 is the inserted LogId and ordinal 1 is the inserted DateTime,
                        ' matching the order of the OUTPUT clause.
                        WriteLog = New LogItem(gr.GetDateTime(1), logType, machineName, userName, RefId, EmployeeId, EmployeeName, CustomerId, CustomerNo, Info, Amount, DtgId, gr.GetInt32(0), XmlData)
                    Else
                        ' If the reader returns no row, the item uses the local time and LogId 0.
                        WriteLog = New LogItem(Now, logType, machineName, userName, RefId, EmployeeId, EmployeeName, CustomerId, CustomerNo, Info, Amount, DtgId, 0, XmlData)
                    End If
                End Using
            End Using
        End Using
        ' Printing needs both a nonzero setting and PrintLog. Each of the five handled types
        ' prints only if its own bit is set. For example, a setting that holds only the
        ' OrderDeleted bit prints OrderDeleted entries and skips CashDrawerOpened. Any other log
        ' type never prints. The printed copy uses the local time, has LogId 0 and carries no
        ' XmlData.
        If SetupPrinting.SharedTelreToring <> 0 AndAlso PrintLog Then
            Select Case logType
                Case LogTypeEnum.OrderCanceled
                    If (SetupPrinting.SharedTelreToring And TelreTorEnum.OrderCanceled) = TelreTorEnum.OrderCanceled Then PrintLogItem(New LogItem(Now, logType, machineName, userName, RefId, EmployeeId, EmployeeName, CustomerId, CustomerNo, Info, Amount, DtgId, 0))
                Case LogTypeEnum.OrderLineDeleted
                    If (SetupPrinting.SharedTelreToring And TelreTorEnum.OrderLineDeleted) = TelreTorEnum.OrderLineDeleted Then PrintLogItem(New LogItem(Now, logType, machineName, userName, RefId, EmployeeId, EmployeeName, CustomerId, CustomerNo, Info, Amount, DtgId, 0))
                Case LogTypeEnum.CashDrawerOpened
                    If (SetupPrinting.SharedTelreToring And TelreTorEnum.CashDrawerOpened) = TelreTorEnum.CashDrawerOpened Then PrintLogItem(New LogItem(Now, logType, machineName, userName, RefId, EmployeeId, EmployeeName, CustomerId, CustomerNo, Info, Amount, DtgId, 0))
                Case LogTypeEnum.OrderDeleted
                    If (SetupPrinting.SharedTelreToring And TelreTorEnum.OrderDeleted) = TelreTorEnum.OrderDeleted Then PrintLogItem(New LogItem(Now, logType, machineName, userName, RefId, EmployeeId, EmployeeName, CustomerId, CustomerNo, Info, Amount, DtgId, 0))
                Case LogTypeEnum.CashDrawerOpenedByKey
                    If (SetupPrinting.SharedTelreToring And TelreTorEnum.CashDrawerOpenedByKey) = TelreTorEnum.CashDrawerOpenedByKey Then PrintLogItem(New LogItem(Now, logType, machineName, userName, RefId, EmployeeId, EmployeeName, CustomerId, CustomerNo, Info, Amount, DtgId, 0))
            End Select
        End If
    End Function

    ''' <summary>
    ''' Builds a WHERE clause only from the filters that differ from their "no filter" values,
    ''' joined with AND. With no filters it reads the whole table. LogTypes must be an array, which
    ''' may be empty. In VB, a Nothing EmployeeName equals String.Empty, so Nothing also means no
    ''' name filter.
    ''' </summary>
    Public Shared Function ReadLog(FromDateTime As Date?, ToDateTime As Date?, LogTypes As Integer(), EmployeeId As Integer, EmployeeName As String, CustomerId As Integer, CustomerNo As Integer, AmountWhereClause As String, DtgId? As Integer, Optional Ordertype As OrderType = -1, Optional RefId As Integer = -1, Optional machineName As String = Nothing, Optional userName As String = Nothing) As List(Of LogItem)
        Using cn As New SqlConnection(Database.CurrentDatabase)
            Using cmd As SqlCommand = cn.CreateCommand
                ' Allows 120 seconds, since a broad filter can scan many rows.
                cmd.CommandTimeout = 120
                cmd.CommandText = "Select DateTime, LogType, MachineName, UserName, RefId, EmployeeId, EmployeeName, CustomerId, CustomerNo, Info, Amount, DtgId, LogId, XmlData from Log"
                Dim whereClause As New List(Of String)
                If FromDateTime.HasValue Then
                    ' Both date bounds are inclusive and passed as parameters.
                    cmd.Parameters.AddWithValue("FromDateTime", FromDateTime)
                    whereClause.Add("DateTime>=@FromDateTime")
                End If
                If ToDateTime.HasValue Then
                    cmd.Parameters.AddWithValue("ToDateTime", ToDateTime)
                    whereClause.Add("DateTime<=@ToDateTime")
                End If
                ' One type gives "LogType=3". The types {3,5,7} give "LogType in (3,5,7)".
                If LogTypes.Length > 0 Then
                    If LogTypes.Length = 1 Then
                        whereClause.Add("LogType=" & LogTypes(0))
                    Else
                        Dim s As String = "LogType in (" & LogTypes(0)
                        For i = 1 To LogTypes.Length - 1
                            s &= "," & LogTypes(i)
                        Next
                        s &= ")"
                        whereClause.Add(s)
                    End If
                End If
                If EmployeeId > 0 Then
                    whereClause.Add("EmployeeId=" & EmployeeId)
                End If
                If EmployeeName <> String.Empty Then
                    cmd.Parameters.AddWithValue("EmployeeName", EmployeeName)
                    whereClause.Add("EmployeeName=@EmployeeName")
                End If
                If CustomerId > 0 Then
                    whereClause.Add("CustomerId=" & CustomerId)
                End If
                If CustomerNo > 0 Then
                    whereClause.Add("CustomerNo=" & CustomerNo)
                End If
                ' The text is appended directly after "Amount", so it must begin with a
                ' comparison. For example, ">100" gives "Amount>100".
                If AmountWhereClause <> String.Empty Then
                    whereClause.Add("Amount" & AmountWhereClause)
                End If
                ' The default of -1 skips this filter. Otherwise only entries whose RefId is the
                ' orderid of an order of that type are kept.
                If Ordertype >= 0 Then
                    whereClause.Add("RefId in (select orderid from orders where ordertype=" & Ordertype & ")")
                End If
                ' A RefId of 0 or more matches exactly, and -2 matches any positive RefId. Any
                ' other negative value, including the default -1, adds no RefId filter.
                If RefId >= 0 Then
                    whereClause.Add("RefId=" & RefId)
                ElseIf RefId = -2 Then
                    whereClause.Add("RefId>0")
                End If
                If DtgId.HasValue Then
                    whereClause.Add("DtgId=" & DtgId.Value)
                End If
                If Not String.IsNullOrWhiteSpace(machineName) Then
                    ' Single quotes are doubled inside the literal, so ab'c becomes 'ab''c'. Blank
                    ' or whitespace-only names add no filter.
                    whereClause.Add("MachineName='" & machineName.Replace("'", "''") & "'")
                End If
                If Not String.IsNullOrWhiteSpace(userName) Then
                    whereClause.Add("UserName='" & userName.Replace("'", "''") & "'")
                End If
                If whereClause.Count > 0 Then
                    ' For example, a from-date plus EmployeeId 5 gives " where
                    ' DateTime>=@FromDateTime and EmployeeId=5".
                    cmd.CommandText &= " where " & Join(whereClause.ToArray, " and ")
                End If
                cn.Open()
                Dim list As New List(Of LogItem)
                Using gr As SqlDataReader = cmd.ExecuteReader
                    Do While gr.Read
                        ' Ordinals follow the SELECT list. A NULL DtgId becomes 0 and a NULL
                        ' XmlData becomes Nothing. The other columns are read with typed getters
                        ' that expect non-NULL values.
                        list.Add(New LogItem(gr.GetDateTime(0), gr.GetInt32(1), gr.GetString(2), gr.GetString(3), gr.GetInt32(4), gr.GetInt32(5), gr.GetString(6), gr.GetInt32(7), gr.GetInt32(8), gr.GetString(9), gr.GetDecimal(10), If(gr.IsDBNull(11), 0, gr.GetInt32(11)), gr.GetInt32(12), If(gr.IsDBNull(13), Nothing, gr.GetString(13))))
                    Loop
                End Using
                Return list
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Uses the same filters as ReadLog, but bounds on LogId replace the dates. Both bounds are
    ''' exclusive: fromId 10 and ToId 15 return ids 11 to 14. XmlData is not selected, so the items
    ''' carry Nothing. The id range is always added, so a WHERE clause is always present.
    ''' </summary>
    Public Shared Function GetLogItems(fromId As Integer, ToId As Integer, LogTypes As Integer(), EmployeeId As Integer, EmployeeName As String, CustomerId As Integer, CustomerNo As Integer, AmountWhereClause As String, DtgId? As Integer, Optional Ordertype As OrderType = -1, Optional RefId As Integer = -1, Optional machineName As String = Nothing, Optional userName As String = Nothing) As List(Of LogItem)
        Dim cn As New SqlConnection(Database.CurrentDatabase)
        Dim cmd As SqlCommand = cn.CreateCommand
        cmd.CommandText = "Select DateTime, LogType, MachineName, UserName, RefId, EmployeeId, EmployeeName, CustomerId, CustomerNo, Info, Amount, DtgId, LogId from Log"
        Dim whereClause As New List(Of String)
        whereClause.Add("LogId>" & fromId & " and LogId<" & ToId)
        If LogTypes.Length > 0 Then
            If LogTypes.Length = 1 Then
                whereClause.Add("LogType=" & LogTypes(0))
            Else
                Dim s As String = "LogType in (" & LogTypes(0)
                For i = 1 To LogTypes.Length - 1
                    s &= "," & LogTypes(i)
                Next
                s &= ")"
                whereClause.Add(s)
            End If
        End If
        If EmployeeId > 0 Then
            whereClause.Add("EmployeeId=" & EmployeeId)
        End If
        If EmployeeName <> String.Empty Then
            cmd.Parameters.AddWithValue("EmployeeName", EmployeeName)
            whereClause.Add("EmployeeName=@EmployeeName")
        End If
        If CustomerId > 0 Then
            whereClause.Add("CustomerId=" & CustomerId)
        End If
        If CustomerNo > 0 Then
            whereClause.Add("CustomerNo=" & CustomerNo)
        End If
        If AmountWhereClause <> String.Empty Then
            whereClause.Add("Amount" & AmountWhereClause)
        End If
        If Ordertype >= 0 Then
            whereClause.Add("RefId in (select orderid from orders where ordertype=" & Ordertype & ")")
        End If
        If RefId >= 0 Then
            whereClause.Add("RefId=" & RefId)
        ElseIf RefId = -2 Then
            whereClause.Add("RefId>0")
        End If
        If DtgId.HasValue Then
            whereClause.Add("DtgId=" & DtgId.Value)
        End If
        If Not String.IsNullOrWhiteSpace(machineName) Then
            whereClause.Add("MachineName='" & machineName.Replace("'", "''") & "'")
        End If
        If Not String.IsNullOrWhiteSpace(userName) Then
            whereClause.Add("UserName='" & userName.Replace("'", "''") & "'")
        End If
        If whereClause.Count > 0 Then
            cmd.CommandText &= " where " & Join(whereClause.ToArray, " and ")
        End If
        cn.Open()
        Dim list As New List(Of LogItem)
        Dim gr As SqlDataReader = cmd.ExecuteReader
        Do While gr.Read
            ' This mapping matches the twelve-column list above plus LogId at ordinal 12, with no
            ' XmlData.
            list.Add(New LogItem(gr.GetDateTime(0), gr.GetInt32(1), gr.GetString(2), gr.GetString(3), gr.GetInt32(4), gr.GetInt32(5), gr.GetString(6), gr.GetInt32(7), gr.GetInt32(8), gr.GetString(9), gr.GetDecimal(10), If(gr.IsDBNull(11), 0, gr.GetInt32(11)), gr.GetInt32(12)))
        Loop
        gr.Close()
        gr = Nothing
        cn.Close()
        cn = Nothing
        Return list
    End Function

    ''' <summary>
    ''' Returns the earliest DateTime for one DtgId. MIN gives NULL when no row matches, and that
    ''' becomes Nothing instead of a date.
    ''' </summary>
    Public Shared Function GetFirstLogDate(DtgId As Integer) As Date?
        Using cn As New SqlConnection(Database.CurrentDatabase)
            Using cmd As New SqlCommand("Select min(DateTime) from Log where DtgId=@DtgId", cn)
                cmd.Parameters.AddWithValue("DtgId", DtgId)
                cn.Open()
                Dim result As Object
                result = cmd.ExecuteScalar()
                If result Is DBNull.Value Then Return Nothing
                Return result
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Looks up one entry by LogId. LogId is not selected, so the id argument is passed into the
    ''' item, and XmlData sits at ordinal 12 here. Returns Nothing when no row matches.
    ''' </summary>
    Public Shared Function GetLogItem(id As Integer) As LogItem
        Using cn As New SqlConnection(Database.CurrentDatabase)
            Using cmd As New SqlCommand("Select DateTime, LogType, MachineName, UserName, RefId, EmployeeId, EmployeeName, CustomerId, CustomerNo, Info, Amount, DtgId, XmlData from Log where LogId=@LogId", cn)
                cmd.Parameters.AddWithValue("LogId", id)
                cn.Open()
                Using gr As SqlDataReader = cmd.ExecuteReader
                    If gr.Read Then
                        Return New LogItem(gr.GetDateTime(0), gr.GetInt32(1), gr.GetString(2), gr.GetString(3), gr.GetInt32(4), gr.GetInt32(5), gr.GetString(6), gr.GetInt32(7), gr.GetInt32(8), gr.GetString(9), gr.GetDecimal(10), If(gr.IsDBNull(11), 0, gr.GetInt32(11)), id, If(gr.IsDBNull(12), Nothing, gr.GetString(12)))
                    End If
                End Using
            End Using
        End Using
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns entries of one log type and one DtgId with LogId strictly between the two bounds.
    ''' Every value is passed as a parameter, and XmlData is not read.
    ''' </summary>
    Public Shared Function GetLogItems(fromId As Integer, ToId As Integer, itemType As LogTypeEnum, dtgId As Integer) As List(Of LogItem)
        Dim list As New List(Of LogItem)
        Using cn As New SqlConnection(Database.CurrentDatabase)
            Using cmd As New SqlCommand("Select DateTime, LogType, MachineName, UserName, RefId, EmployeeId, EmployeeName, CustomerId, CustomerNo, Info, Amount, DtgId, LogId from Log where LogId>@FromId and LogId<@ToId and LogType=@ItemType and DtgId=@DtgId", cn)
                cmd.Parameters.AddWithValue("FromId", fromId)
                cmd.Parameters.AddWithValue("ToId", ToId)
                cmd.Parameters.AddWithValue("DtgId", dtgId)
                cmd.Parameters.AddWithValue("ItemType", itemType)
                cn.Open()
                Using gr As SqlDataReader = cmd.ExecuteReader()
                    Do While gr.Read
                        list.Add(New LogItem(gr.GetDateTime(0), gr.GetInt32(1), gr.GetString(2), gr.GetString(3), gr.GetInt32(4), gr.GetInt32(5), gr.GetString(6), gr.GetInt32(7), gr.GetInt32(8), gr.GetString(9), gr.GetDecimal(10), If(gr.IsDBNull(11), 0, gr.GetInt32(11)), gr.GetInt32(12)))
                    Loop
                End Using
            End Using
        End Using
        Return list
    End Function

    ''' <summary>
    ''' Returns the earliest entry strictly after the given time, or Nothing if there is none. A
    ''' Nothing value uses 1 January 2000 as the lower bound. When several rows share that DateTime,
    ''' the query does not fix which one comes back.
    ''' </summary>
    Public Shared Function GetFirstLogAfter(value As Date?) As LogItem
        Using cn As New SqlConnection(Database.CurrentDatabase)
            Using cmd As New SqlCommand("Select top 1 DateTime, LogType, MachineName, UserName, RefId, EmployeeId, EmployeeName, CustomerId, CustomerNo, Info, Amount, DtgId, LogId from Log where DateTime>@DateTime order by DateTime", cn)
                cmd.Parameters.AddWithValue("DateTime", If(value, New Date(2000, 1, 1)))
                cn.Open()
                Using gr As SqlDataReader = cmd.ExecuteReader
                    If gr.Read Then
                        Return New LogItem(gr.GetDateTime(0), gr.GetInt32(1), gr.GetString(2), gr.GetString(3), gr.GetInt32(4), gr.GetInt32(5), gr.GetString(6), gr.GetInt32(7), gr.GetInt32(8), gr.GetString(9), gr.GetDecimal(10), If(gr.IsDBNull(11), 0, gr.GetInt32(11)), gr.GetInt32(12))
                    End If
                End Using
            End Using
        End Using
        Return Nothing
    End Function

    ''' <summary>
    ''' The lowest LogId is taken as the first entry of that type. Returns Nothing if the type has
    ''' never been logged.
    ''' </summary>
    Public Shared Function GetFirstLog(logType As LogTypeEnum) As LogItem
        Using cn As New SqlConnection(Database.CurrentDatabase)
            Using cmd As New SqlCommand("Select top 1 DateTime, LogType, MachineName, UserName, RefId, EmployeeId, EmployeeName, CustomerId, CustomerNo, Info, Amount, DtgId, LogId from Log where LogType=@LogType order by LogId", cn)
                cmd.Parameters.AddWithValue("LogType", logType)
                cn.Open()
                Using gr As SqlDataReader = cmd.ExecuteReader
                    If gr.Read Then
                        Return New LogItem(gr.GetDateTime(0), gr.GetInt32(1), gr.GetString(2), gr.GetString(3), gr.GetInt32(4), gr.GetInt32(5), gr.GetString(6), gr.GetInt32(7), gr.GetInt32(8), gr.GetString(9), gr.GetDecimal(10), If(gr.IsDBNull(11), 0, gr.GetInt32(11)), gr.GetInt32(12))
                    End If
                End Using
            End Using
        End Using
        Return Nothing
    End Function

    ''' <summary>
    ''' Finds the Zreport entry of the same DtgId with the highest LogId below logId. For example,
    ''' logId 500 returns the newest such entry with an id under 500, or Nothing if there is none.
    ''' </summary>
    Public Shared Function GetLastZreport(logId As Integer, dtgId As Integer) As LogItem
        Using cn As New SqlConnection(Database.CurrentDatabase)
            Using cmd As New SqlCommand("Select top 1 DateTime, LogType, MachineName, UserName, RefId, EmployeeId, EmployeeName, CustomerId, CustomerNo, Info, Amount, DtgId, LogId from Log where LogId<@LogId and LogType=@LogType and DtgId=@DtgId order by LogId desc", cn)
                cmd.Parameters.AddWithValue("LogId", logId)
                cmd.Parameters.AddWithValue("DtgId", dtgId)
                cmd.Parameters.AddWithValue("LogType", LogTypeEnum.Zreport)
                cn.Open()
                Using gr As SqlDataReader = cmd.ExecuteReader
                    If gr.Read Then
                        Return New LogItem(gr.GetDateTime(0), gr.GetInt32(1), gr.GetString(2), gr.GetString(3), gr.GetInt32(4), gr.GetInt32(5), gr.GetString(6), gr.GetInt32(7), gr.GetInt32(8), gr.GetString(9), gr.GetDecimal(10), If(gr.IsDBNull(11), 0, gr.GetInt32(11)), gr.GetInt32(12))
                    End If
                End Using
            End Using
        End Using
        Return Nothing
    End Function

    ''' <summary>
    ''' Sends the entry to the OPOS printer when it is active. Otherwise it prints a
    ''' TelreTorDocument on the printer named by Setup.SharedCashPrinter.
    ''' </summary>
    Public Shared Sub PrintLogItem(logItem As LogItem)
        If OposPrinter.IsActive Then
            TelreTorOpos.Print(OposPrinter.Printer, logItem)
        Else
            Dim doc As New TelreTorDocument(logItem, Nothing)
            doc.PrinterSettings.PrinterName = Setup.SharedCashPrinter
            doc.Print()
        End If
    End Sub

End Class

''' <summary>
''' Builds the whole receipt as one string, with control sequences from OposPrinter for logo,
''' alignment, size, reset and cut, and prints it in a single call.
''' </summary>
Public Class TelreTorOpos
    Public Shared Sub Print(p As Microsoft.PointOfService.PosPrinter, logItem As Log.LogItem)
        ' The receipt width in characters drives the separator lines and the right-alignment of
        ' amounts.
        Dim lineChars As Integer = p.RecLineChars
        Dim sb As New Text.StringBuilder

        sb.Append(OposPrinter.PrintTopLogo)

        sb.AppendLine()

        ' Converts the enum value to text through its TypeConverter for the heading.
        Dim ConvtypeEmp As ComponentModel.TypeConverter = ComponentModel.TypeDescriptor.GetConverter(GetType(LogTypeEnum))
        sb.AppendLine(OposPrinter.AlignC & OposPrinter.SizeHigh & ConvtypeEmp.ConvertToString(logItem.LogType))
        sb.AppendLine()
        sb.AppendLine(OposPrinter.Reset & StrDup(lineChars, "-"))
        sb.AppendLine(logItem.DateTime.ToString("g"))
        sb.AppendLine("Selger: " & logItem.EmployeeName)
        ' The "n" format follows the current culture and uses two decimals. For example, 1234.5
        ' prints as 1,234.50 under en-US.
        sb.AppendLine("Beløp: " & logItem.Amount.ToString("n"))
        sb.AppendLine(StrDup(lineChars, "-"))

        Select Case logItem.LogType
            Case LogTypeEnum.OrderCanceled
                ' Each non-empty line of Info is tab-separated and needs at least three fields.
                ' Field 2, a space and field 1 form the name, and the last field is the amount.
                Dim lines As String() = Split(logItem.Info, vbNewLine)
                For Each line As String In lines
                    If Not String.IsNullOrEmpty(line) Then
                        Dim fields As String() = Split(line, vbTab)

                        Dim linename As String = fields(2) & " " & fields(1)
                        Dim amount As String = fields(fields.Length - 1)
                        ' The name is padded and then cut to the width left after the amount. For
                        ' example, with 42 columns and the amount "59.00", the name takes exactly
                        ' 37 characters and the line fills all 42.
                        sb.AppendLine(linename.PadRight(lineChars - amount.Length).Substring(0, lineChars - amount.Length) & amount)
                    End If
                Next
            Case LogTypeEnum.OrderLineDeleted
                ' For this type Info is a single tab-separated line with the same field layout as
                ' above.
                Dim fields As String() = Split(logItem.Info, vbTab)
                Dim linename As String = fields(2) & " " & fields(1)
                Dim amount As String = fields(fields.Length - 1)
                sb.AppendLine(linename.PadRight(lineChars - amount.Length).Substring(0, lineChars - amount.Length) & amount)
            Case LogTypeEnum.OrderDeleted
                ' Each line is split at its last tab. The right-hand part keeps the tab, so its
                ' length includes it. A line with no tab, or whose only last tab is at position 0,
                ' is printed whole with nothing on the right.
                Dim lines As String() = Split(logItem.Info, vbNewLine)
                For Each line As String In lines
                    If Not String.IsNullOrEmpty(line) Then
                        Dim columns(1) As String
                        Dim i As Integer = line.LastIndexOf(vbTab)
                        If i = -1 Then
                            columns(0) = line
                            columns(1) = String.Empty
                        Else
                            If i > 0 Then
                                columns(0) = line.Substring(0, i)
                                columns(1) = line.Substring(i)
                            Else
                                columns(0) = line
                                columns(1) = String.Empty
                            End If
                        End If
                        sb.AppendLine(columns(0).PadRight(lineChars - columns(1).Length).Substring(0, lineChars - columns(1).Length) & columns(1))
                    End If
                Next
        End Select

        ' The blank lines leave room above two signature rules: the first is labelled with the
        ' employee name and the second with "Vitne".
        sb.AppendLine()
        sb.AppendLine()
        sb.AppendLine()
        sb.AppendLine(StrDup(lineChars, "-"))
        sb.AppendLine(logItem.EmployeeName)
        sb.AppendLine()
        sb.AppendLine()
        sb.AppendLine()
        sb.AppendLine(StrDup(lineChars, "-"))
        sb.AppendLine("Vitne")

        ' The feed-and-cut sequence goes last, so the paper is cut only after all the content.
        sb.Append(OposPrinter.FeedCut)

        ' Sends the full text to the receipt station in one PrintNormal call.
        p.PrintNormal(Microsoft.PointOfService.PrinterStation.Receipt, sb.ToString)
    End Sub

End Class
