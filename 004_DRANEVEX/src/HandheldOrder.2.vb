' Loads one handheld stock order row from HandheldStockOrders through the base class's fetch,
' init, clear and delete hooks, and exposes it only through read-only properties. The employee and
' the order lines are built lazily on first access, and a later fetch refreshes them only if they
' already exist. Deleting removes the child lines first and then the header row. Ordinary saving
' is refused, so status changes go through SetStatus as a direct update. Every database step opens
' the shared SqlCon only when it is closed.
Imports System.Data.SqlClient
Imports PELLANOR

<ALTALIOClass("ID,OrderDate,Terminal,Comment,Employee.Name,OrderLines,OrderType", "DateTime")> _
Public Class HandheldOrder
    Inherits PELLANOR.ObjectBase

    Private mTerminal As String
    Private mComment As String
    Private mEmployee As Employee
    ''' <summary>
    ''' Keeps the loaded employee key even when no Employee object exists yet, so the Employee
    ''' getter can build one later.
    ''' </summary>
    Private mEmployeeID As Integer
    Private mStatus As HandHeldStockOrderStatusEnum
    Private mOrderType As HandHeldStockOrderTypeEnum

    Private mDateTime As Date
    Private mOrderLines As PELLANOR.SmartList(Of HandheldOrderLine)

    Sub New()
        Init()
    End Sub

    Sub New(ID As Integer)
        ' An ID of 0 skips the database entirely, and a fetch that finds no row also falls back to
        ' Init, leaving the defaults of a new order.
        If ID = 0 OrElse Fetch("HandheldStockOrderId=" & ID) = False Then
            Init()
        End If
    End Sub

    <ALTALIOAttribute(PELLANOR.PropertyType.Reference, "", 100, "Medarbeider")>
    Public ReadOnly Property Employee() As Employee
        Get
            If mEmployee Is Nothing Then
                ' Built only on first read from mEmployeeID, so loading an order never loads
                ' employee data unless it is asked for.
                mEmployee = New Employee(mEmployeeID)
                mEmployee.SetDenyCreate(True)
            End If
            Return mEmployee
        End Get
    End Property

    <ALTALIOAttribute(PELLANOR.PropertyType.ReadOnly, "", 100, "Ordretype")>
    Public ReadOnly Property OrderType() As HandHeldStockOrderTypeEnum
        Get
            Return mOrderType
        End Get
    End Property

    <ALTALIOAttribute(PELLANOR.PropertyType.List, "", 100, "Ordrelinjer")>
    Public ReadOnly Property OrderLines() As PELLANOR.SmartList(Of HandheldOrderLine)
        Get
            If mOrderLines Is Nothing Then
                ' Owned by this order; FetchMe refills it only after it has been created here.
                mOrderLines = New PELLANOR.SmartList(Of HandheldOrderLine)(Me)
            End If
            Return mOrderLines
        End Get
    End Property

    <ALTALIOAttribute(PELLANOR.PropertyType.ReadOnly, "g", 100, "Ordredato")>
    Public ReadOnly Property OrderDate() As Date
        Get
            Return mDateTime
        End Get
    End Property

    <ALTALIOAttribute(PELLANOR.PropertyType.ReadOnly, "", 100, "Terminal")>
    Public ReadOnly Property Terminal() As String
        Get
            Return mTerminal
        End Get
    End Property

    <ALTALIOAttribute(PELLANOR.PropertyType.ReadOnly, "", 100, "Merket")>
    Public ReadOnly Property Comment() As String
        Get
            Return mComment
        End Get
    End Property

    <ALTALIOAttribute(PELLANOR.PropertyType.ReadOnly, "", 50, "Status")>
    Public ReadOnly Property OrderStatus() As HandHeldStockOrderStatusEnum
        Get
            Return mStatus
        End Get
    End Property

    Protected Overrides Sub DeleteMe()
        ' The child lines are deleted before the header row, so the header delete is not the first
        ' step to run.
        OrderLines.MarkItemsDeleted()
        OrderLines.AcceptChanges()

        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Dim SqlCmd As SqlCommand = SqlCon.CreateCommand
        SqlCmd.Parameters.AddWithValue("HandheldStockOrderId", mID)
        SqlCmd.CommandText = "Delete from HandheldStockOrders where HandheldStockOrderId=@HandheldStockOrderId"
        Try
            SqlCmd.ExecuteNonQuery()
        Catch ex As SqlException
            ' 547 is SQL Server's constraint-conflict error; it becomes a localized warning naming
            ' this ID and the table taken from the message, and every other SQL error is rethrown
            ' unchanged.
            If ex.Number = 547 Then
                Throw New System.ComponentModel.WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mID, PELLANOR.Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub

    Protected Overrides Function FetchMe(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, Filter As String, CloseReader As Boolean) As Boolean
        Dim SqlCmd As SqlCommand
        ' When the caller passes an open reader, no query runs and only its next row is read.
        ' Otherwise Filter is appended verbatim, e.g. "HandheldStockOrderId=5".
        If SqlReader Is Nothing Then
            SqlCmd = SqlCon.CreateCommand
            SqlCmd.CommandText = "Select HandheldStockOrderId, EmployeeID, OrderType, DateTime, Comment, DeviceFriendlyName, Status from HandheldStockOrders"
            If Filter <> "" Then SqlCmd.CommandText &= " where " & Filter

            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            ' CloseConnection makes closing the reader close SqlCon as well.
            SqlReader = SqlCmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read Then
            mID = CInt(SqlReader(0))
            ' Null columns get defaults: employee 0, order type 0, the current time for the date,
            ' empty text, and InUse for the status.
            mEmployeeID = IsNull(SqlReader(1), 0)
            mOrderType = CType(IsNull(SqlReader(2), 0), HandHeldStockOrderTypeEnum)
            mDateTime = IsNull(SqlReader(3), Now)
            mComment = IsNull(SqlReader(4), String.Empty)
            mTerminal = IsNull(SqlReader(5), String.Empty)
            mStatus = CType(IsNull(SqlReader(6), HandHeldStockOrderStatusEnum.InUse), HandHeldStockOrderStatusEnum)
            ' With CloseReader False, the caller can keep reading further rows from the same
            ' reader.
            If CloseReader Then SqlReader.Close()
            ' Resyncs children that already exist; children not created yet will load lazily with
            ' the new key.
            If mEmployee IsNot Nothing Then mEmployee.ID = mEmployeeID
            If mOrderLines IsNot Nothing Then mOrderLines.Fill(Me)
            SetObjectState(IObjectBase.ObjectStateEnum.Existing)
            SetIsChanged(False)
            OnIdChanged()
            OnPropertyChange(String.Empty)
            Return True
        Else
            ' With no row, the reader is closed whatever CloseReader says, and False makes the
            ' constructor fall back to Init.
            SqlReader.Close()
            Return False
        End If

    End Function

    Protected Overrides Sub InitMe()
        ' Tells the base class which column holds the key.
        mSqlId = "HandheldStockOrderId"
        mDateTime = Now
    End Sub

    Protected Overrides Sub ClearMe()
        If mEmployee IsNot Nothing Then mEmployee.Clear()
        If mOrderLines IsNot Nothing Then mOrderLines.Clear()
        ' Resets to a sales order dated now; mStatus is not touched here.
        mOrderType = HandHeldStockOrderTypeEnum.SalesOrder
        mEmployeeID = 0
        mDateTime = Now
        mComment = String.Empty
        mTerminal = String.Empty
    End Sub

    Protected Overrides Sub SaveMe()
        ' Every save attempt ends here with a warning, so SetStatus and DeleteMe are the only
        ' writes.
        Throw New System.ComponentModel.WarningException("Kan ikke lagre håndholdt ordre")
    End Sub
    ''' <summary>
    ''' Opdates a current order's status and saves it to the DB. New status is set at once in object and then in DB
    ''' </summary>
    ''' <param name="Value">New Status</param>
    Public Sub SetStatus(Value As HandHeldStockOrderStatusEnum)
        Try
            Dim SqlCmd As SqlCommand
            SqlCmd = SqlCon.CreateCommand
            SqlCmd.CommandText = "Update HandheldStockOrders set Status=@Status where HandHeldStockOrderId=@HandHeldStockOrderId"
            SqlCmd.Parameters.AddWithValue("Status", Value)
            SqlCmd.Parameters.AddWithValue("HandHeldStockOrderId", mID)
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            SqlCmd.ExecuteNonQuery()
            SqlCon.Close()

            ' The status changes in memory only after the update succeeds; any failure, including
            ' failing to open the connection, leaves the old value and is rethrown as a warning
            ' that carries the original message.
            mStatus = Value
        Catch ex As Exception
            Throw New System.ComponentModel.WarningException("Klarte ikke å sette status (SQL feil: " & ex.Message & ")")
        Finally
            SqlCon.Close()
        End Try

    End Sub

End Class
