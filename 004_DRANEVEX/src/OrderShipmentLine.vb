' Represents one line of an order shipment: how much of an order line is delivered on this
' shipment, or how much is credited back. A credit is stored as a negative Count. Count and
' ReturnCount check the entered value against the ordered and already delivered quantities, then
' pass it to SetCount. SetCount grows or shrinks the SerialNumbers list so its length matches the
' absolute count, and raises SerialNumbersWanted so a listener can fill in the numbers. SaveMe
' writes the row, stamps each serial number with the order line as its in or out source, and
' accepts the list's changes. The line is loaded as a child of its shipment through fill.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports PELLANOR

<ALTALIOClass("OrderLine.ArticleNo,OrderLine.Description,OrderLine.Count,DeliveredCount,Count", "OrderLine.ArticleNo")>
Public Class OrderShipmentLine
    Inherits ObjectBase
    Implements IChild

    Public Delegate Sub SerialNumbersWantedDelegate(ByVal sender As Object)

    Private SerialNumbersWantedSub As SerialNumbersWantedDelegate

    ''' <summary>
    ''' Only one handler is kept. Adding a handler replaces any earlier one, and removing clears the
    ''' field whatever handler is passed.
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
#Region "Private variables"
    Private mOrderShipment As OrderShipment

    Private mOrderShipmentID As Integer

    Private mOrderLine As OrderLine
    Private mOrderLineID As Integer

    ''' <summary>
    ''' mDeliveredCount caches the database sum, and mDeliveredCountUpdated marks whether that cache
    ''' is filled. ClearMe resets both.
    ''' </summary>
    Private mDeliveredCount As Decimal
    Private mDeliveredCountUpdated As Boolean
    Private mSerialNumbers As SmartList(Of SerialNumber)
    Private mCount As Decimal

    Private mError As String

#End Region

#Region "Initialization"
    Public Sub New()
        Init()
    End Sub

    Public Sub New(ByVal OrderShipment As OrderShipment)
        mOrderShipment = OrderShipment
        Init()
    End Sub

#End Region

#Region "Own Items"
    <ALTALIO(PropertyType.Reference, "", 100, "Ordrelinje")>
    Public ReadOnly Property OrderLine() As OrderLine
        Get
            ' The order line is created lazily from the stored ID. Its IdChanged event is wired up
            ' so that a later change of ID marks this line as changed.
            If mOrderLine Is Nothing Then
                mOrderLine = New OrderLine(mOrderLineID)
                AddHandler mOrderLine.IdChanged, AddressOf ChildrenIdChanged
            End If
            Return mOrderLine
        End Get
    End Property

    <ALTALIO(PropertyType.Normal, "0.###", 70, "Leveres")>
    Public Property Count() As Decimal
        Get
            Return mCount
        End Get
        Set(ByVal value As Decimal)
            ' The upper bound is what is still outstanding on the order line. For example, with 10
            ' ordered and 6 already delivered, any value above 4 is rejected.
            If value < 0 Then
                Throw New WarningException("Kan ikke levere mindre enn 0")
            End If
            If value > OrderLine.Count - DeliveredCount Then
                Throw New WarningException("Kan ikke levere mer enn bestilt")
            End If

            SetCount(value)
        End Set
    End Property

    <ALTALIO(PropertyType.List, "", 100, "Serienr")>
    Public ReadOnly Property SerialNumbers() As SmartList(Of SerialNumber)
        Get
            If mSerialNumbers Is Nothing Then
                ' The list is created on first access with this line as its owner. It is wired so
                ' that changes in the list mark this line changed and revalidate it.
                mSerialNumbers = New SmartList(Of SerialNumber)(Me)
                AddHandler mSerialNumbers.IsValidChanged, AddressOf SerialNumbersIsValid
                AddHandler mSerialNumbers.IsChangedChanged, AddressOf SerialNumbersIsChanged

                AddHandler mSerialNumbers.ListChanged, AddressOf SerialNumbersChanged
                ValidateMe()
            End If
            Return mSerialNumbers
        End Get
    End Property

    <ALTALIO(PropertyType.Normal, "0.###", 70, "Levert")>
    Public ReadOnly Property DeliveredCount() As Decimal
        Get
            ' The first read queries the database. Later reads use the cached value until ClearMe
            ' resets it.
            If Not mDeliveredCountUpdated Then
                UpdateDeliveredCount()
            End If
            Return mDeliveredCount
        End Get
    End Property

    <ALTALIO(PropertyType.Normal, "0.###", 70, "Krediteres")>
    Public Property ReturnCount() As Decimal
        Get
            ' Returns are stored as a negative Count. A Count of -3 therefore reads back as a
            ' ReturnCount of 3.
            Return -mCount
        End Get
        Set(ByVal value As Decimal)
            ' The value must be between 0 and the delivered quantity. For example, with 5
            ' delivered, setting 2 stores a Count of -2.
            If value > DeliveredCount Then
                Throw New WarningException("Kan ikke returnere mer enn levert")
            End If
            If value < 0 Then
                Throw New WarningException("Krediteres antall må være et positivt tall")
            End If

            SetCount(-value)
        End Set
    End Property

    ''' <summary>
    ''' Shared by Count and ReturnCount, which do their own range checks first. Serial numbers are
    ''' adjusted only when the value actually changes and the article's SerialNumbers field is above
    ''' 0.
    ''' </summary>
    Public Sub SetCount(value As Decimal)
        If ChangeProperty(mCount, value) Then
            OnPropertyChange("Count")
            If OrderLine.Article.SerialNumbers > 0 Then
                ' Shrinking removes entries with an empty nh first, then trims from the end. For
                ' example, with 5 entries of which 1 has an empty nh and a new Count of 2, the
                ' empty one is removed, then indices 3 and 2, leaving the first 2.
                If SerialNumbers.Count > Math.Abs(Count) Then
                    ' The loop walks backwards so each RemoveAt does not shift the indices still
                    ' to be visited.
                    For n = mSerialNumbers.Count - 1 To 0 Step -1
                        If SerialNumbers(n).SerialNumber = String.Empty Then
                            SerialNumbers.RemoveAt(n)
                        End If
                    Next
                    If SerialNumbers.Count > Math.Abs(Count) Then
                        For n = mSerialNumbers.Count - 1 To Math.Abs(Count) Step -1
                            SerialNumbers.RemoveAt(n)
                        Next
                    End If
                End If
                If SerialNumbers.Count < Math.Abs(Count) Then
                    ' Growing adds blank entries until the length equals the absolute count, so a
                    ' return of 3 yields 3 entries.
                    Do While SerialNumbers.Count < Math.Abs(Count)
                        SerialNumbers.AddNew()
                    Loop
                End If
                ' The event fires whenever entries remain after the adjustment, even if the length
                ' did not change.
                If SerialNumbers.Count <> 0 Then
                    RaiseEvent SerialNumbersWanted(Me)
                End If

            End If
        End If
    End Sub

#End Region

#Region "VMS Object over-rides"

    Protected Overrides Sub ClearMe()
        mCount = New Decimal
        ' The delivered cache is reset together with the count, so the next DeliveredCount read
        ' queries the database again.
        mDeliveredCountUpdated = False
        mDeliveredCount = New Decimal
        mOrderLineID = 0

        If mSerialNumbers IsNot Nothing Then
            mSerialNumbers.Clear()

        End If

        If mOrderLine IsNot Nothing Then
            mOrderLine.Clear()
        End If

    End Sub

    Protected Overrides Sub DeleteMe()

        If SqlCon.State = ConnectionState.Closed Then
            SqlCon.Open()
        End If
        Dim Cmd As SqlCommand
        Cmd = SqlCon.CreateCommand
        Cmd.Parameters.AddWithValue("OrderShipmentLineID", mID)
        Cmd.CommandText = "Delete from OrderShipmentLines where OrderShipmentLineID=@OrderShipmentLineID"
        Try
            Cmd.ExecuteNonQuery()
        Catch ex As SqlException When ex.Number = 547
            Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mID, Database.GetTableNameFromError(ex.Message)))
        Finally
            SqlCon.Close()
        End Try

    End Sub

    Protected Overrides Function FetchMe(ByRef SqlReader As SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean

        ' Without a reader, a new select runs with Filter added as a where clause. With a reader,
        ' as fill passes one, the next row is read and the reader is left open when CloseReader is
        ' False.
        If SqlReader Is Nothing Then
            Dim Cmd As SqlCommand
            Cmd = SqlCon.CreateCommand
            Cmd.CommandText = "Select OrderShipmentLineID, OrderShipmentId, OrderLineId, Count from OrderShipmentLines"
            If Filter <> "" Then
                Cmd.CommandText += " where " & Filter
            End If
            If SqlCon.State = ConnectionState.Closed Then
                SqlCon.Open()
            End If
            SqlReader = Cmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read Then
            mID = SqlReader(0)
            mOrderShipmentID = IsNull(SqlReader(1), 0)
            mOrderLineID = IsNull(SqlReader(2), 0)
            mCount = IsNull(SqlReader(3), 0)
            If CloseReader Then
                SqlReader.Close()
            End If
            ' Objects that were already loaded lazily are pointed at the IDs just read, so they
            ' follow the new row.
            If mOrderLine IsNot Nothing Then
                mOrderLine.ID = mOrderLineID
            End If
            If mOrderShipment IsNot Nothing Then
                mOrderShipment.ID = mOrderShipmentID
            End If
            SetObjectState(IObjectBase.ObjectStateEnum.Normal)
            SetIsChanged(False)
            OnPropertyChange(String.Empty)
            Return True
        Else
            SqlReader.Close()
            Return False
        End If

    End Function

    Protected Overrides Sub InitMe()
        mSqlId = "OrderShipmentLineId"

    End Sub

    Protected Overrides Sub SaveMe()
        If IsValid Then
            ' A zero count is not written at all. Neither the row nor its serial numbers are
            ' touched.
            If Count <> 0 Then
                Dim Cmd As SqlCommand
                Cmd = SqlCon.CreateCommand
                'set properties
                Cmd.Parameters.AddWithValue("OrderShipmentId", IsNullIDDB(mOrderShipment, mOrderShipmentID))
                Cmd.Parameters.AddWithValue("OrderLineId", IsNullIDDB(mOrderLine, mOrderLineID))
                Cmd.Parameters.AddWithValue("Count", mCount)
                If SqlCon.State = ConnectionState.Closed Then
                    SqlCon.Open()
                End If

                If mID = 0 Then
                    Cmd.CommandText = "Insert into OrderShipmentLines (OrderShipmentId, OrderLineId, Count) output inserted.OrderShipmentLineId values (@OrderShipmentId, @OrderLineId, @Count)"

                    ' Error 1205 means SQL Server picked this insert as a deadlock victim. The
                    ' insert is retried up to 3 times, 4 attempts in all, and any other error, or
                    ' a fourth deadlock, is rethrown.
                    Dim RetryCount As Integer = 0
                    Do
                        Try
                            ChangeProperty(mID, Convert.ToInt32(Cmd.ExecuteScalar))
                            OnIdChanged()
                        Catch ex As SqlException
                            If ex.Number = 1205 AndAlso RetryCount < 3 Then 'Deadlock-victim
                                RetryCount += 1
                                Continue Do
                            Else
                                Throw
                            End If
                        Catch ex As Exception
                            Throw
                        End Try
                        ' This line is reached only after a successful insert, and it ends the
                        ' retry loop.
                        Exit Do
                    Loop

                Else
                    'update row
                    Cmd.Parameters.AddWithValue("OrderShipmentLineId", mID)
                    Cmd.CommandText = "Update OrderShipmentLines set OrderShipmentId=@OrderShipmentId, OrderLineId=@OrderLineId, Count=@Count where OrderShipmentLineId=@OrderShipmentLineId"

                    Cmd.ExecuteNonQuery()
                End If
                SqlCon.Close()
                ' Serial numbers are stamped only after the row is saved. A positive count marks
                ' them as going out on the sales order, and a negative count marks them as coming
                ' in on it.
                For Each SerialNr As SerialNumber In SerialNumbers
                    If Count > 0 Then
                        SerialNr.OutId = OrderLine.ID
                        SerialNr.OutType = SerialNumberOutType.SalesOrder
                    Else
                        SerialNr.InID = OrderLine.ID
                        SerialNr.InType = SerialNumberInType.SalesOrder
                    End If
                Next
                ' AcceptChanges runs after the stamping, so the stamps count as saved state.
                If mSerialNumbers IsNot Nothing Then
                    mSerialNumbers.AcceptChanges()
                End If
            End If

        Else
            Throw New WarningException("Leveringslinjen er ikke gyldig" & vbCrLf & mError)
        End If
    End Sub

    Public Function fill(ByRef Reader As System.Data.SqlClient.SqlDataReader, ByVal Parent As PELLANOR.IObjectBase) As Boolean Implements PELLANOR.IChild.fill
        If Parent Is Nothing Then
            Throw New Exception("Levering ikke angitt")
        End If
        ' CloseReader is False so the caller can keep reading the lines that follow for the same
        ' shipment.
        Return FetchMe(Reader, "OrderShipmentID=" & Parent.ID, False)
    End Function

    Protected Sub ValidateMe()
        mError = String.Empty
        ' The line is valid only if it belongs to a shipment, either as an object or as a stored
        ' ID, and any created serial number list is itself valid.
        If mOrderShipment Is Nothing AndAlso mOrderShipmentID = 0 Then
            mError = "Må tilhøre en levering"
        End If
        If mSerialNumbers IsNot Nothing AndAlso Not mSerialNumbers.IsValid Then
            If String.IsNullOrEmpty(mError) Then
                mError = "Serienr er ikke OK. "
            Else
                mError += vbCrLf & "Serienr er ikke OK. "
            End If
        End If

        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub

    ''' <summary>
    ''' Handles a new ID on the order line: the line is revalidated and marked changed, so the
    ''' changed reference is saved.
    ''' </summary>
    Protected Sub ChildrenIdChanged(ByVal sender As Object, ByVal e As IdChangedEventArgs)
        ValidateMe()
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.Changed)
        OnPropertyChange(String.Empty)
    End Sub

    Protected Sub UpdateDeliveredCount()
        If Not mDeliveredCountUpdated Then
            ' Without an order line ID no query runs, the delivered count stays 0 and the cache is
            ' not marked filled.
            If ISNullID(mOrderLine, mOrderLineID) > 0 Then
                Dim Cmd As SqlCommand
                Cmd = SqlCon.CreateCommand

                Cmd.Parameters.AddWithValue("OrderLineID", IsNullIDDB(mOrderLine, mOrderLineID))
                Cmd.Parameters.AddWithValue("OrderShipmentId", mID)
                Cmd.CommandText = "Select sum(Count) from OrdershipmentLines where OrderLineId=@OrderLineID and OrderShipmentId<>@OrderShipmentId"
                If SqlCon.State = ConnectionState.Closed Then
                    SqlCon.Open()
                End If

                ' A sum over no rows comes back null and is stored as 0.
                mDeliveredCount = IsNull(Cmd.ExecuteScalar, 0)
                SqlCon.Close()
                mDeliveredCountUpdated = True
            End If
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Adding or removing serial numbers marks the line changed, so SaveMe will run for it.
    ''' </summary>
    Protected Sub SerialNumbersChanged(ByVal sender As Object, ByVal e As ListChangedEventArgs)
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.Changed)
    End Sub
    Protected Sub SerialNumbersIsChanged(ByVal sender As Object, ByVal e As IsChangedChangedEventArgs)
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.Changed)
    End Sub

    ''' <summary>
    ''' The list's validity feeds this line's validity through ValidateMe.
    ''' </summary>
    Protected Sub SerialNumbersIsValid(ByVal sender As Object, ByVal e As IsValidChangedEventArgs)
        ValidateMe()
    End Sub

End Class
