' Represents one handheld stock-count order, read from the HandheldStockOrders table, with its
' employee and order lines loaded lazily. The ID constructor passes a key filter to Fetch, and
' FetchMe maps the row into the fields. If the employee or line list already exist, FetchMe
' refreshes them in place. DeleteMe removes the lines before the header, and SetStatus writes the
' status column directly because SaveMe always refuses to save.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports PELLANOR
Imports PELLANOR.Database

<ALTALIOClass("ID,OrderDate,Terminal,Comment,Employee.Name,OrderLines,OrderType", "DateTime")>
Public Class HandheldOrder
    Inherits ObjectBase

    Private mTerminal As String
    Private mComment As String

    Private mEmployee As Employee
    ''' <summary>
    ''' Holds the key read from the row; mEmployee is built from it only when Employee is first
    ''' read.
    ''' </summary>
    Private mEmployeeID As Integer
    Private mStatus As HandHeldStockOrderStatusEnum
    Private mOrderType As HandHeldStockOrderTypeEnum
    Private mDateTime As DateTime

    Private mOrderLines As SmartList(Of HandheldOrderLine)


    Public Sub New()
        MyBase.Init()
    End Sub

    Public Sub New(ByVal ID As Integer)

        ' An ID of 0, or a key with no matching row, leaves the object initialised as a new, empty
        ' order instead of partly loaded.
        If ID = 0 OrElse Not Fetch("HandheldStockOrderId=" & ID) Then
            MyBase.Init()
        End If
    End Sub

    <ALTALIOAttribute(PropertyType.Reference, "", 100, "Medarbeider")>
    Public ReadOnly Property Employee As Employee
        Get
            ' The employee is created once; later fetches change its ID in FetchMe instead of
            ' replacing the instance.
            If mEmployee Is Nothing Then
                mEmployee = New Employee(mEmployeeID)
                mEmployee.SetDenyCreate(True)
            End If
            Return mEmployee
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.String, "", 100, "Ordretype")>
    Public ReadOnly Property OrderType As HandHeldStockOrderTypeEnum
        Get
            Return mOrderType
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.SmartList, "", 100, "Ordrelinjer")>
    Public ReadOnly Property OrderLines As SmartList(Of HandheldOrderLine)
        Get
            ' The list is created on first access with this order as owner; FetchMe fills it only
            ' if it already exists.
            If mOrderLines Is Nothing Then
                mOrderLines = New SmartList(Of HandheldOrderLine)(Me)

            End If
            Return mOrderLines
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.String, "g", 100, "Ordredato")>
    Public ReadOnly Property OrderDate As Date
        Get
            Return mDateTime
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.String, "", 100, "Terminal")>
    Public ReadOnly Property Terminal As String
        Get
            Return mTerminal
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.String, "", 100, "Merket")>
    Public ReadOnly Property Comment As String
        Get
            Return mComment
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.String, "", 50, "Status")>
    Public ReadOnly Property OrderStatus As HandHeldStockOrderStatusEnum
        Get
            Return mStatus
        End Get
    End Property

    Protected Overrides Sub DeleteMe()
        ' The lines are marked deleted and their changes accepted before the header row is
        ' deleted.
        OrderLines.MarkItemsDeleted()
        OrderLines.AcceptChanges()
        If SqlCon.State = 0 Then SqlCon.Open()
        Dim cmd As SqlCommand
        cmd = SqlCon.CreateCommand
        cmd.Parameters.AddWithValue("HandheldStockOrderId", mID)
        cmd.CommandText = "Delete from HandheldStockOrders where HandheldStockOrderId=@HandheldStockOrderId"
        Try
            cmd.ExecuteNonQuery()
        Catch ex As System.Data.SqlClient.SqlException
            ' SQL Server error 547 is a constraint conflict; it is turned into a WarningException
            ' naming this order's ID and the referencing table taken from the error text. Other
            ' SQL errors are rethrown unchanged.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mID, PELLANOR.Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub

    Protected Overrides Function FetchMe(ByRef SqlReader As SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        ' Without a supplied reader, the query runs on the shared connection. CloseConnection
        ' makes closing the reader also close that connection. The filter is appended verbatim,
        ' e.g. "HandheldStockOrderId=42" from the constructor.
        If SqlReader Is Nothing Then
            Dim cmd As SqlCommand = SqlCon.CreateCommand
            cmd.CommandText = "Select HandheldStockOrderId, EmployeeID, OrderType, DateTime, Comment, DeviceFriendlyName, Status from HandheldStockOrders"
            If Filter <> "" Then cmd.CommandText &= " where " & Filter
            If SqlCon.State = 0 Then SqlCon.Open()
            SqlReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        ' Only one row is consumed per call.
        If SqlReader.Read() Then
            ' Ordinals follow the SELECT column order. NULLs become defaults: employee 0, type 0,
            ' date now, status InUse.
            mID = SqlReader(0)
            mEmployeeID = IsNull(SqlReader(1), 0)
            mOrderType = IsNull(SqlReader(2), 0)
            mDateTime = IsNull(SqlReader(3), Now)
            mComment = IsNull(SqlReader(4), "")
            mTerminal = IsNull(SqlReader(5), "")
            mStatus = IsNull(SqlReader(6), HandHeldStockOrderStatusEnum.InUse)

            ' A caller passing False can keep reading further rows from the same reader.
            If CloseReader Then SqlReader.Close()
            If Not mEmployee Is Nothing Then mEmployee.ID = mEmployeeID


            If Not mOrderLines Is Nothing Then mOrderLines.Fill(Me)
            ' State is set to existing and unchanged before change notifications are raised.
            SetObjectState(IObjectBase.ObjectStateEnum.ExistingObject)
            SetIsChanged(False)

            OnIdChanged()
            OnPropertyChange("")
            Return True
        Else
            ' With no row, the reader is closed, which also closes the connection when it was
            ' opened above.
            SqlReader.Close()
            Return False
        End If

    End Function

    Protected Overrides Sub InitMe()
        mSqlId = "HandheldStockOrderId"
        mDateTime = Now
    End Sub

    Protected Overrides Sub ClearMe()
        If Not mEmployee Is Nothing Then mEmployee.Clear()
        If Not mOrderLines Is Nothing Then mOrderLines.Clear()
        mOrderType = HandHeldStockOrderTypeEnum.SalesOrder 'Not the most sensible, but it does the trick.
        mEmployeeID = 0
        mDateTime = Now
        mComment = ""
        mTerminal = ""

    End Sub

    Protected Overrides Sub SaveMe()
        ' Saving always throws; the status can only be changed through SetStatus.
        Throw New WarningException("Kan ikke lagre håndholdt ordre")
    End Sub

    Public Sub SetStatus(ByVal Value As HandHeldStockOrderStatusEnum)
        Try
            Dim cmd As SqlCommand
            cmd = SqlCon.CreateCommand
            cmd.CommandText = "Update HandheldStockOrders set Status=@Status where HandHeldStockOrderId=@HandHeldStockOrderId"
            cmd.Parameters.AddWithValue("Status", Value)
            cmd.Parameters.AddWithValue("HandHeldStockOrderId", mID)
            If SqlCon.State = 0 Then SqlCon.Open()
            cmd.ExecuteNonQuery()
            SqlCon.Close()
            ' The in-memory status changes only after the update runs without error, so a failure
            ' leaves it as it was.
            mStatus = Value
        Catch ex As Exception
            ' Any failure, including opening the connection, is wrapped in a WarningException
            ' carrying the original message.
            Throw New WarningException("Klarte ikke å sette status (SQL feil: " & ex.Message & ")")
        Finally
            SqlCon.Close()
        End Try

    End Sub

End Class
