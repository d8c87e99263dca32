' Represents one line of an order shipment: how many units of an order line are delivered, or
' returned when the stored count is negative, plus the serial numbers those units carry. Count and
' ReturnCount check the value against the ordered and already delivered quantities, and both then
' go through SetCount, which resizes the serial number list and asks one subscriber to fill it.
' Rows live in OrderShipmentLines. fill reads them one shipment at a time through FetchMe, and
' SaveMe writes the row and stamps each serial number with the order line. Changes in the order
' line or the serial list mark the line changed and revalidate it.
Imports System.ComponentModel
Imports PELLANOR

<ALTALIOClassAttribute("OrderLine.ArticleNo,OrderLine.Description,OrderLine.Count,DeliveredCount,Count", "OrderLine.ArticleNo")>
Public Class OrderShipmentLine
    Inherits ObjectBase
    Implements IChild

    Public Delegate Sub SerialNumbersWantedDelegate(ByVal sender As Object)

    Private SerialNumbersWantedSub As SerialNumbersWantedDelegate

    ''' <summary>
    ''' Only one handler is held: AddHandler replaces any earlier one, and RemoveHandler clears it
    ''' whatever delegate is passed, so raising the event reaches at most one subscriber.
    ''' </summary>
    Public Custom Event SerialNumbersWanted As SerialNumbersWantedDelegate
        AddHandler(ByVal value As SerialNumbersWantedDelegate)
            SerialNumbersWantedSub = value
        End AddHandler
        RemoveHandler(ByVal value As SerialNumbersWantedDelegate)
            SerialNumbersWantedSub = Nothing
        End RemoveHandler
        RaiseEvent(ByVal sender As Object)
            If SerialNumbersWantedSub IsNot Nothing Then
                SerialNumbersWantedSub.Invoke(sender)
            End If
        End RaiseEvent
    End Event

    Private mOrderShipment As OrderShipment
    Private mOrderShipmentID As Int32
    Private mOrderLine As OrderLine
    Private mOrderLineID As Int32
    Private mDeliveredCount As Decimal
    ''' <summary>
    ''' Set once DeliveredCount has been queried. ClearMe resets it so the next read queries again.
    ''' </summary>
    Private mDeliveredCountUpdated As Boolean
    Private mSerialNumbers As SmartList(Of SerialNumber)

    Public Sub New()
        MyBase.Init()
    End Sub

    Public Sub New(ByVal OrderShipment As OrderShipment)
        mOrderShipment = OrderShipment
        MyBase.Init()
    End Sub

    <ALTALIOAttribute(PropertyType.Link, "", 100, "Ordrelinje")>
    Public ReadOnly Property OrderLine() As OrderLine
        Get
            ' Created lazily from mOrderLineID on first access and watched for ID changes, which
            ' mark this line changed.
            If mOrderLine Is Nothing Then
                mOrderLine = New OrderLine(mOrderLineID)
                AddHandler mOrderLine.IdChanged, AddressOf ChildrenIdChanged
            End If
            Return mOrderLine
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "0.###", 70, "Leveres")>
    Public Property Count() As Decimal
        Get
            Return mCount
        End Get
        Set(ByVal value As Decimal)
            ' Deliveries are capped by what is still open. For example, ordered 10 with 4 already
            ' delivered allows 0 to 6, so 7 throws. Negative counts come only through ReturnCount,
            ' which calls SetCount directly.
            If value < 0 Then
                Throw New WarningException("Kan ikke levere mindre enn 0")
            ElseIf value > OrderLine.Count - DeliveredCount Then
                Throw New WarningException("Kan ikke levere mer enn bestilt")
            End If
            SetCount(value)
        End Set
    End Property

    Private mCount As Decimal

    ''' <summary>
    ''' Public and unchecked, so callers skip the range tests in Count and ReturnCount. When the
    ''' article uses serial numbers, the list is resized to the absolute count: surplus entries with
    ''' an empty lv are removed first, then the tail is trimmed, then new blank entries are
    ''' appended.
    ''' </summary>
    Public Sub SetCount(ByVal value As Decimal)

        If MyBase.ChangeProperty(mCount, value) Then
            MyBase.OnPropertyChange("Count")
            If OrderLine.Article.SerialNumbers > 0 Then
                If SerialNumbers.Count > Math.Abs(Me.Count) Then
                    For i As Integer = mSerialNumbers.Count - 1 To 0 Step -1
                        If SerialNumbers(i).lv = String.Empty Then
                            SerialNumbers.RemoveAt(i)
                        End If
                    Next
                    ' Example: the count drops from 5 to 2 and two entries are blank. Removing the
                    ' blanks leaves 3, and this loop drops index 2, leaving 2.
                    If SerialNumbers.Count > Math.Abs(Me.Count) Then
                        For i As Integer = mSerialNumbers.Count - 1 To Math.Abs(Me.Count) Step -1
                            SerialNumbers.RemoveAt(i)
                        Next
                    End If
                End If
                If SerialNumbers.Count < Math.Abs(Me.Count) Then
                    Do While SerialNumbers.Count < Math.Abs(Me.Count)
                        SerialNumbers.AddNew()
                    Loop
                End If
                ' Raised only when the count actually changed, the article uses serial numbers and
                ' the resized list is not empty.
                If SerialNumbers.Count <> 0 Then
                    RaiseEvent SerialNumbersWanted(Me)
                End If
            End If
        End If
    End Sub

    <ALTALIOAttribute(PropertyType.BindingList, "", 100, "Serienr")>
    Public ReadOnly Property SerialNumbers() As SmartList(Of SerialNumber)
        Get
            ' Created lazily with this line as owner. Validity changes rerun ValidateMe, and any
            ' list or item change marks the line changed. ValidateMe runs here so the new list's
            ' validity is counted at once.
            If mSerialNumbers Is Nothing Then
                mSerialNumbers = New SmartList(Of SerialNumber)(Me)
                AddHandler mSerialNumbers.IsValidChanged, AddressOf SerialNumbersIsValid
                AddHandler mSerialNumbers.IsChangedChanged, AddressOf SerialNumbersIsChanged
                AddHandler mSerialNumbers.ListChanged, AddressOf SerialNumbersChanged
                ValidateMe()
            End If
            Return mSerialNumbers
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "0.###", 70, "Levert")>
    Public ReadOnly Property DeliveredCount() As Decimal
        Get
            ' The query runs only when an order line ID is set. Otherwise the flag stays false and
            ' 0 is returned, so later reads try again.
            If Not mDeliveredCountUpdated Then
                UpdateDeliveredCount()
            End If
            Return mDeliveredCount
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Normal, "0.###", 70, "Krediteres")>
    Public Property ReturnCount() As Decimal
        Get
            ' Returns are stored as negative counts, so a stored -3 reads as 3 here and a delivery
            ' of 3 reads as -3.
            Return -mCount
        End Get
        Set(ByVal value As Decimal)
            ' Accepts 0 up to DeliveredCount and stores the negated value through SetCount,
            ' skipping the Count setter's non-negative check.
            If value > DeliveredCount Then
                Throw New WarningException("Kan ikke returnere mer enn levert")
            ElseIf value < 0 Then
                Throw New WarningException("Krediteres antall må være et positivt tall")
            Else
                SetCount(-value)
            End If
        End Set
    End Property

    Protected Overrides Sub ClearMe()
        mCount = 0
        ' Resetting the flag makes DeliveredCount query again for the next loaded line.
        mDeliveredCountUpdated = False
        mDeliveredCount = 0
        mOrderLineID = 0
        If Not mSerialNumbers Is Nothing Then mSerialNumbers.Clear()
        If Not mOrderLine Is Nothing Then mOrderLine.Clear()
    End Sub

    Protected Overrides Sub DeleteMe()

        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Dim DelCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
        DelCmd.Parameters.AddWithValue("OrderShipmentLineID", mID)
        DelCmd.CommandText = "Delete from OrderShipmentLines where OrderShipmentLineID=@OrderShipmentLineID"
        Try
            DelCmd.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            ' SQL Server error 547 is a constraint conflict, and it becomes a warning naming the
            ' referencing table. Other SQL errors are rethrown unchanged, and Finally closes the
            ' connection either way.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mID, PELLANOR.Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub

    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        Dim FetchCmd As SqlClient.SqlCommand
        ' When no reader is passed in, a new query runs. CloseConnection makes closing the reader
        ' close the shared connection too. Filter is appended verbatim as the WHERE clause.
        If SqlReader Is Nothing Then
            FetchCmd = SqlCon.CreateCommand
            FetchCmd.CommandText = "Select OrderShipmentLineID, OrderShipmentId, OrderLineId, Count from OrderShipmentLines"
            If Filter <> "" Then
                FetchCmd.CommandText &= " where " & Filter
            End If
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            SqlReader = FetchCmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read Then
            mID = CInt(SqlReader.Item(0))
            mOrderShipmentID = IsNull(SqlReader.Item(1), 0)
            mOrderLineID = IsNull(SqlReader.Item(2), 0)
            mCount = IsNull(SqlReader.Item(3), 0)
            ' With CloseReader False the reader stays open after this row, so the caller can read
            ' further rows through the same ByRef reader, as fill does.
            If CloseReader Then SqlReader.Close()
            ' Linked objects that already exist are pointed at the loaded IDs. Ones not yet
            ' created are built from these IDs on first access.
            If Not mOrderLine Is Nothing Then mOrderLine.ID = mOrderLineID
            If Not mOrderShipment Is Nothing Then mOrderShipment.ID = mOrderShipmentID
            SetObjectState(IObjectBase.ObjectStateEnum.AllreadyExits)
            SetIsChanged(False)
            OnPropertyChange(String.Empty)
            Return True
        Else
            ' When no row is left, the reader is closed here regardless of CloseReader and False
            ' is returned.
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overrides Sub InitMe()
        mSqlId = "OrderShipmentLineId"
    End Sub

    Protected Overrides Sub SaveMe()
        If IsValid Then
            ' A line with a zero count is not written, and its serial numbers are not stamped.
            If Count <> 0 Then
                Dim SaveCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
                SaveCmd.Parameters.AddWithValue("OrderShipmentId", IsNullIDDB(mOrderShipment, mOrderShipmentID))
                SaveCmd.Parameters.AddWithValue("OrderLineId", IsNullIDDB(mOrderLine, mOrderLineID))
                SaveCmd.Parameters.AddWithValue("Count", mCount)
                If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
                If mID = 0 Then
                    SaveCmd.CommandText = "Insert into OrderShipmentLines (OrderShipmentId, OrderLineId, Count) output inserted.OrderShipmentLineId values (@OrderShipmentId, @OrderLineId, @Count)"
                    Dim Retry As Integer = 0
Try_Again:
                    Try
                        ChangeProperty(mID, Convert.ToInt32(SaveCmd.ExecuteScalar))
                        OnIdChanged()
                    Catch ex As SqlClient.SqlException
                        ' Error 1205 means this session was chosen as a deadlock victim. The
                        ' insert is retried up to three more times, four tries in all, before the
                        ' error propagates.
                        If ex.Number = 1205 AndAlso Retry < 3 Then
                            Retry += 1
                            GoTo Try_Again
                        End If
                        Throw
                    Catch ex As Exception
                        Throw
                    End Try
                Else
                    SaveCmd.Parameters.AddWithValue("OrderShipmentLineId", mID)
                    SaveCmd.CommandText = "Update OrderShipmentLines set OrderShipmentId=@OrderShipmentId, OrderLineId=@OrderLineId, Count=@Count where OrderShipmentLineId=@OrderShipmentLineId"
                    SaveCmd.ExecuteNonQuery()
                End If
                SqlCon.Close()
                ' Positive counts are deliveries and mark each serial number as going out on the
                ' order line. Zero cannot reach here, so the rest are returns and mark the numbers
                ' as coming back in.
                For Each sn As SerialNumber In SerialNumbers
                    If Count > 0 Then
                        sn.OutId = OrderLine.ID
                        sn.OutType = SerialNumberOutType.SalesOrder
                    Else
                        sn.InID = OrderLine.ID
                        sn.InType = SerialNumberInType.SalesOrder
                    End If
                Next
                If Not mSerialNumbers Is Nothing Then
                    mSerialNumbers.AcceptChanges()
                End If
            End If
        Else
            Throw New WarningException("Leveringslinjen er ikke gyldig" & vbNewLine & mError)
        End If
    End Sub

    Public Function fill(ByRef Reader As SqlClient.SqlDataReader, ByVal Parent As IObjectBase) As Boolean Implements IChild.fill
        If Parent Is Nothing Then Throw New Exception("Levering ikke angitt")
        ' The parent's ID selects all lines of one shipment. The reader is left open so the caller
        ' can keep calling fill until it returns False.
        Return FetchMe(Reader, "OrderShipmentID=" & Parent.ID, False)
    End Function

    Private mError As String
    ''' <summary>
    ''' Collects every failing rule into mError, one per line, and sets validity by whether anything
    ''' was collected. SaveMe shows mError when it refuses to save.
    ''' </summary>
    Protected Sub ValidateMe()
        mError = String.Empty

        If mOrderShipment Is Nothing AndAlso mOrderShipmentID = 0 Then
            mError = "Må tilhøre en levering"
        End If

        If Not mSerialNumbers Is Nothing AndAlso Not mSerialNumbers.IsValid Then
            If String.IsNullOrEmpty(mError) Then
                mError = "Serienr er ikke OK. "
            Else
                mError &= vbNewLine & "Serienr er ikke OK. "
            End If
        End If

        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub


    ''' <summary>
    ''' Raised when the order line's ID changes, so the stored OrderLineId is stale and this line
    ''' must be saved again.
    ''' </summary>
    Protected Sub ChildrenIdChanged(ByVal sender As Object, ByVal e As PELLANOR.IdChangedEventArgs)
        ValidateMe()
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.Changed)
        OnPropertyChange(String.Empty)
    End Sub

    Protected Sub UpdateDeliveredCount()
        If Not mDeliveredCountUpdated AndAlso ISNullID(mOrderLine, mOrderLineID) > 0 Then
            Dim query = SqlCon.CreateCommand
            query.Parameters.AddWithValue("OrderLineID", IsNullIDDB(mOrderLine, mOrderLineID))
            query.Parameters.AddWithValue("OrderShipmentId", mID)
            ' Sums Count over the rows for this order line, so returns, stored as negatives,
            ' reduce the total. IsNull supplies 0 when no rows match and the sum is NULL.
            query.CommandText = "Select sum(Count) from OrdershipmentLines where OrderLineId=@OrderLineID and OrderShipmentId<>@OrderShipmentId"
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            mDeliveredCount = IsNull(query.ExecuteScalar, 0)
            SqlCon.Close()
            mDeliveredCountUpdated = True
        End If
    End Sub

    Protected Sub SerialNumbersChanged(sender As Object, e As ListChangedEventArgs)
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.Changed)
    End Sub

    Protected Sub SerialNumbersIsChanged(ByVal sender As Object, ByVal e As IsChangedChangedEventArgs)
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.Changed)
    End Sub

    Protected Sub SerialNumbersIsValid(ByVal sender As Object, ByVal e As IsValidChangedEventArgs)
        ValidateMe()
    End Sub
End Class
