' Represents one shipment of a customer order and keeps it in step with the OrderShipMents table
' and its shipment lines. The related order, employee, transporter and payment-type objects are
' built lazily from stored IDs and subscribed to, so an ID change in any of them revalidates this
' record and marks it modified. A new order ID also resets the shipment and rebuilds its lines
' from the order's lines. FetchMe, SaveMe and DeleteMe hold the SQL for load, insert-or-update and
' delete, and ValidateMe decides whether SaveMe may write. Serial-number requests from lines are
' passed on through this object's own event.
Imports System.Data.SqlClient
Imports PELLANOR
Imports System.ComponentModel
<ALTALIOClass("DateTime,Employee.Name,CountedCash", "DateTime")> _
Public Class OrderShipment
    Inherits PELLANOR.ObjectBase
    Implements IDataErrorInfo

    ''' <summary>
    ''' Raised with the requesting line as sender whenever a line added through OrderShipmentLines
    ''' raises its own SerialNumbersWanted; see NewOrderLineAdded.
    ''' </summary>
    Public Shadows Event SerialNumbersWanted(ByVal sender As Object)

#Region "Member Data"
    ''' <summary>
    ''' Each reference is held twice, as a stored ID filled by FetchMe and as a lazily built object;
    ''' whichever object the getters have created is kept in step with the ID on fetch, and both are
    ''' passed to IsNullIDDB on save.
    ''' </summary>
    Private mOrder As Order
    Private mOrderId As Integer
    Private mEmployee As Employee
    Private mEmployeeID As Integer
    Private mTransporter As Transporter
    Private mTransporterID As Integer
    Private mDateTime As DateTime
    Private mMessage As String
    ''' <summary>
    ''' Set only through SetReturnOfCash; when True, OrderIdChanged also takes order lines whose
    ''' ExternalRef parses to zero or a negative number.
    ''' </summary>
    Private mReturnOfCash As Boolean
    Private mPackageNo As String
    Private mOrderShipmentLines As SmartList(Of OrderShipmentLine)
    Private mAmount As Decimal
    Private mWebPaymentTypeId As Integer
    Private mWebPaymentType As WebPaymentType
    Private mJournalNo As Integer
    Private mTransactionRef As String
    ''' <summary>
    ''' Message built by ValidateMe, where empty means valid; SaveMe appends it to the exception
    ''' text when it refuses to save.
    ''' </summary>
    Private mError As String
#End Region

#Region "Constructors"
    Public Sub New()
        Init()
    End Sub

    ''' <summary>
    ''' An ID of 0, or an ID with no matching row, leaves a freshly initialised, unsaved shipment.
    ''' </summary>
    Public Sub New(ByVal ID As Integer)
        If ID = 0 OrElse Not Fetch("OrderShipMentID=" & ID) Then Init()
    End Sub
#End Region

#Region "Properties"

    <ALTALIOAttribute(PropertyType.Reference, "", 100, "Ordre")> _
    Public ReadOnly Property Order() As Order
        Get
            ' Built on first access from mOrderId, and OrderIdChanged is attached here, so the
            ' reset and rebuild of lines only happens once this getter has been read.
            If mOrder Is Nothing Then
                mOrder = New Order(mOrderId)
                AddHandler mOrder.IdChanged, AddressOf OrderIdChanged
            End If
            Return mOrder
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Reference, "", 100, "Medarbeider")> _
    Public ReadOnly Property Employee() As Employee
        Get
            ' Employee, Transporter and WebPaymentType follow the same pattern but attach
            ' ChildrenIdChanged, which only revalidates and marks this shipment modified.
            If mEmployee Is Nothing Then
                mEmployee = New Employee(mEmployeeID)
                AddHandler mEmployee.IdChanged, AddressOf ChildrenIdChanged
            End If
            Return mEmployee
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Text, "g", 100, "Tidspunkt")> _
    Public Property [DateTime]() As DateTime
        Get
            Return mDateTime
        End Get
        Set(ByVal value As DateTime)
            If ChangeProperty(mDateTime, value) Then
                OnPropertyChange("DateTime")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.List, "", 120, "Leveringslinjer")> _
    Public ReadOnly Property OrderShipmentLines() As SmartList(Of OrderShipmentLine)
        Get
            ' The list is created on first read with this shipment as owner, and its four handlers
            ' pass line additions, list edits, change flags and validity up to this object.
            If mOrderShipmentLines Is Nothing Then
                mOrderShipmentLines = New SmartList(Of OrderShipmentLine)(Me)
                AddHandler mOrderShipmentLines.NewAdded, AddressOf NewOrderLineAdded
                AddHandler mOrderShipmentLines.ListChanged, AddressOf ListChanged
                AddHandler mOrderShipmentLines.IsChangedChanged, AddressOf LinesChangedChanged
                AddHandler mOrderShipmentLines.IsValidChanged, AddressOf LinesValidChanged
            End If
            Return mOrderShipmentLines
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Text, "", 100, "Beskjed til kunde")> _
    Public Property Message() As String
        Get
            Return mMessage
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mMessage, value) Then
                OnPropertyChange("Message")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Reference, "n", 100, "Transportør")> _
   Public ReadOnly Property Transporter() As Transporter
        Get
            If mTransporter Is Nothing Then
                mTransporter = New Transporter(mTransporterID)
                AddHandler mTransporter.IdChanged, AddressOf ChildrenIdChanged
            End If
            Return mTransporter
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Text, "", 100, "Pakkenr.")> _
    Public Property PackageNo() As String
        Get
            Return mPackageNo
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mPackageNo, value) Then
                OnPropertyChange("PackageNo")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Text, "", 100, "Journalnr.")> _
    Public Property JournalNo() As Integer
        Get
            Return mJournalNo
        End Get
        Set(ByVal value As Integer)
            If ChangeProperty(mJournalNo, value) Then OnPropertyChange("JournalNo")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Text, "n", 100, "Beløp")> _
    Public Property Amount() As Decimal
        Get
            Return mAmount
        End Get
        Set(ByVal value As Decimal)
            If ChangeProperty(mAmount, value) Then
                OnPropertyChange("Amount")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Reference, "", 100, "Betalingsform")> _
    Public ReadOnly Property WebPaymentType() As WebPaymentType
        Get
            If mWebPaymentType Is Nothing Then
                mWebPaymentType = New WebPaymentType(mWebPaymentTypeId)
                AddHandler mWebPaymentType.IdChanged, AddressOf ChildrenIdChanged
            End If
            Return mWebPaymentType
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Text, "", 100, "Betalingsref")> _
    Public Property TransactionRef As String
        Get
            Return mTransactionRef
        End Get
        Set(value As String)
            If ChangeProperty(mTransactionRef, value) Then OnPropertyChange("TransactionRef")
        End Set
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' Referenced objects that already exist are cleared rather than dropped, so the handlers
    ''' attached in the getters stay attached; mOrderId and mReturnOfCash are not touched here.
    ''' </summary>
    Protected Overrides Sub ClearMe()
        mEmployeeID = 0
        mTransporterID = 0
        mDateTime = Now
        mMessage = String.Empty
        mPackageNo = String.Empty
        mTransactionRef = String.Empty
        mAmount = Nothing
        mWebPaymentTypeId = 0
        mJournalNo = 0
        If Not mWebPaymentType Is Nothing Then
            mWebPaymentType.Clear()
        End If
        If Not mOrder Is Nothing Then
            mOrder.Clear()
        End If
        If Not mEmployee Is Nothing Then
            mEmployee.Clear()
        End If
        If Not mTransporter Is Nothing Then
            mTransporter.Clear()
        End If
        If Not mOrderShipmentLines Is Nothing Then
            mOrderShipmentLines.Clear()
        End If
        ValidateMe()
    End Sub

    ''' <summary>
    ''' Lines are marked deleted and their changes accepted before the shipment row is deleted, so
    ''' an exception there stops before the row itself is touched.
    ''' </summary>
    Protected Overrides Sub DeleteMe()
        OrderShipmentLines.MarkItemsDeleted()
        OrderShipmentLines.AcceptChanges()
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Dim SqlCmd As SqlCommand = SqlCon.CreateCommand
        SqlCmd.Parameters.AddWithValue("OrderShipMentID", mID)
        SqlCmd.CommandText = "Delete from OrderShipMents where OrderShipMentID=@OrderShipMentID"
        Try
            SqlCmd.ExecuteNonQuery()
        Catch exp As SqlException
            ' The failure becomes a WarningException naming the table that still refers to this
            ' row, taken from the server message; the object-name argument is left empty.
            If exp.Number = 547 Then ' object is being used by another procedure
                Throw (New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, String.Empty, Database.GetTableNameFromError(exp.Message))))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Loads one row. With no reader it runs its own query and reads the first match; with a reader
    ''' passed in it reads that reader's next row, so one reader can fill several objects when
    ''' CloseReader is False. Returns False and closes the reader when no row is left.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim SqlCmd As SqlCommand = SqlCon.CreateCommand
            SqlCmd.CommandText = "Select OrderShipMentID, OrderID, EmployeeID, ShipmentDateTime, Message, TransporterID, PackageNo, JournalNo, Amount, WebPaymentTypeId, TransactionRef from OrderShipMents"
            ' Filter is appended as SQL text, for example OrderShipMentID=42 as built by the ID
            ' constructor.
            If Filter <> "" Then SqlCmd.CommandText &= " where " & Filter
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            ' CloseConnection makes closing the reader close SqlCon as well.
            SqlReader = SqlCmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        If SqlReader.Read Then
            mID = SqlReader.Item(0)
            ' Column indexes follow the select list above; NULL columns fall back to 0, empty text
            ' or, for the shipment time, the current time.
            mOrderId = IsNull(SqlReader.Item(1), 0)
            mEmployeeID = IsNull(SqlReader.Item(2), 0)
            mDateTime = IsNull(SqlReader.Item(3), Now)
            mMessage = IsNull(SqlReader.Item(4), String.Empty)
            mTransporterID = IsNull(SqlReader.Item(5), 0)
            mPackageNo = IsNull(SqlReader.Item(6), String.Empty)
            mJournalNo = IsNull(SqlReader.Item(7), 0)
            mAmount = IsNull(SqlReader.Item(8), 0)
            mWebPaymentTypeId = IsNull(SqlReader.Item(9), 0)
            mTransactionRef = If(SqlReader.IsDBNull(10), String.Empty, SqlReader.GetString(10))
            If CloseReader Then SqlReader.Close()

            ' Children already created are pointed at the loaded IDs and loaded lines are
            ' refilled; children never read stay Nothing and are built from these IDs on first
            ' access.
            If Not mWebPaymentType Is Nothing Then mWebPaymentType.ID = mWebPaymentTypeId
            If Not mOrder Is Nothing Then mOrder.ID = mOrderId
            If Not mOrderShipmentLines Is Nothing Then mOrderShipmentLines.Fill(Me)
            If Not mEmployee Is Nothing Then mEmployee.ID = mEmployeeID
            If Not mTransporter Is Nothing Then mTransporter.ID = mTransporterID
            ' State flags are reset only after the children are updated, so modified flags raised
            ' by their ID-change handlers during the load do not survive it.
            SetObjectState(IObjectBase.ObjectStateEnum.vsUnchanged)
            SetIsChanged(False)
            ValidateMe()
            OnIdChanged()
            OnPropertyChange("")
            Return True
        Else
            SqlReader.Close()
            Return False
        End If
    End Function

    Protected Overrides Sub InitMe()
        mMessage = String.Empty
        mTransactionRef = String.Empty
        mDateTime = Now
        mPackageNo = String.Empty
        ValidateMe()
    End Sub

    ''' <summary>
    ''' Refuses invalid data with a WarningException. Otherwise it inserts when mID is 0 and updates
    ''' the existing row in all other cases, reusing one parameter set for both statements.
    ''' </summary>
    Protected Overrides Sub SaveMe()
        If IsValid Then
            Dim SqlCmd As SqlCommand
            SqlCmd = SqlCon.CreateCommand
            ' Each reference column passes both the possibly unbuilt object and its stored ID to
            ' IsNullIDDB.
            SqlCmd.Parameters.AddWithValue("OrderID", IsNullIDDB(mOrder, mOrderId))
            SqlCmd.Parameters.AddWithValue("EmployeeID", IsNullIDDB(mEmployee, mEmployeeID))
            SqlCmd.Parameters.AddWithValue("ShipmentDateTime", mDateTime)
            SqlCmd.Parameters.AddWithValue("Message", mMessage)
            SqlCmd.Parameters.AddWithValue("TransporterID", IsNullIDDB(mTransporter, mTransporterID))
            SqlCmd.Parameters.AddWithValue("PackageNo", mPackageNo)
            SqlCmd.Parameters.AddWithValue("JournalNo", mJournalNo)
            SqlCmd.Parameters.AddWithValue("Amount", mAmount)
            SqlCmd.Parameters.AddWithValue("WebPaymentTypeId", IsNullIDDB(mWebPaymentType, mWebPaymentTypeId))
            SqlCmd.Parameters.AddWithValue("TransactionRef", mTransactionRef)

            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()

            If mID = 0 Then
                SqlCmd.CommandText = "Insert into OrderShipMents " & _
                    "(OrderID, EmployeeID, ShipmentDateTime, Message, TransporterID, PackageNo, JournalNo, Amount, WebPaymentTypeId, TransactionRef) " & _
                    "output inserted.OrderShipMentID values (@OrderID, @EmployeeID, @ShipmentDateTime, @Message, @TransporterID, @PackageNo, @JournalNo, @Amount, @WebPaymentTypeId, @TransactionRef)"
                ' The insert returns the new key through OUTPUT, which ExecuteScalar reads. A
                ' deadlock on attempts 0 to 2 retries the same command, a deadlock on attempt 3 or
                ' any other error is rethrown, and success leaves the loop through Exit For.
                For i As Integer = 0 To 3
                    Try
                        ChangeProperty(mID, Convert.ToInt32(SqlCmd.ExecuteScalar))
                        OnIdChanged()
                    Catch exp As SqlClient.SqlException
                        If exp.Number = 1205 Then ' Deadlock victim 
                            If i < 3 Then Continue For ' Retry up to three times (total 4)
                        End If
                        Throw
                    Catch exp As Exception
                        Throw
                    End Try
                    Exit For
                Next
            Else
                SqlCmd.Parameters.AddWithValue("OrderShipMentID", mID)
                SqlCmd.CommandText = "Update OrderShipMents set OrderID=@OrderID, EmployeeID=@EmployeeID, " & _
                    "ShipmentDateTime=@ShipmentDateTime, Message=@Message, TransporterID=@TransporterID, " & _
                    "PackageNo=@PackageNo, JournalNo=@JournalNo, Amount=@Amount, WebPaymentTypeId=@WebPaymentTypeId, TransactionRef=@TransactionRef where OrderShipMentID=@OrderShipMentID"
                SqlCmd.ExecuteNonQuery()
            End If

            SqlCon.Close()

            ' Line changes are accepted only after the shipment row exists and has its ID, and
            ' only if the line list has been loaded.
            If Not mOrderShipmentLines Is Nothing Then mOrderShipmentLines.AcceptChanges()
        Else
            Throw New WarningException("Leveringen er ikke gyldig" & mError)
        End If
    End Sub
#End Region

#Region "Events"
    ''' <summary>
    ''' An employee counts as set if either the stored ID or an already built Employee has a
    ''' non-zero ID. Lines are checked only once the list has been created.
    ''' </summary>
    Protected Sub ValidateMe()
        mError = String.Empty
        If mEmployeeID = 0 AndAlso (mEmployee Is Nothing OrElse mEmployee.ID = 0) Then mError = "Du må angi medarbeider"
        If Not mOrderShipmentLines Is Nothing AndAlso Not mOrderShipmentLines.IsValid Then
            mError &= vbNewLine & "Noe er galt med leveringslinjene"
        End If
        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub

    Protected Sub ListChanged(ByVal sender As Object, ByVal e As ListChangedEventArgs)
        ' In the standard ListChangedType values, those below 5 are Reset, ItemAdded, ItemDeleted,
        ' ItemMoved and ItemChanged, so property-descriptor changes are ignored.
        If e.ListChangedType < 5 Then
            OnPropertyChange("")
            SetObjectState(IObjectBase.ObjectStateEnum.vsModified)
        End If
    End Sub

    ''' <summary>
    ''' The event args are not inspected, so every change-flag notification from the lines marks
    ''' this shipment changed and modified.
    ''' </summary>
    Protected Sub LinesChangedChanged(ByVal sender As Object, ByVal e As PELLANOR.IsChangedChangedEventArgs)
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.vsModified)
    End Sub

    Protected Sub LinesValidChanged(ByVal sedner As Object, ByVal e As PELLANOR.IsValidChangedEventArgs)
        ValidateMe()
    End Sub

    ''' <summary>
    ''' Only lines added through the list's NewAdded path get serial-number forwarding; the added
    ''' item arrives as e and must be an OrderShipmentLine.
    ''' </summary>
    Protected Sub NewOrderLineAdded(ByVal sender As Object, ByVal e As Object)
        Dim Line As OrderShipmentLine = DirectCast(e, OrderShipmentLine)
        AddHandler Line.SerialNumbersWanted, AddressOf OnSerialNumbersWanted
    End Sub

    Private Sub OnSerialNumbersWanted(ByVal sender As Object)
        RaiseEvent SerialNumbersWanted(sender)
    End Sub

    ''' <summary>
    ''' Shared handler for ID changes on the employee, transporter and payment type.
    ''' </summary>
    Protected Sub ChildrenIdChanged(ByVal sender As Object, ByVal e As PELLANOR.IdChangedEventArgs)
        ValidateMe()
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.vsModified)
        OnPropertyChange("")
    End Sub

    ''' <summary>
    ''' Runs when the lazily built Order gets a new ID. All shipment data except the order is reset,
    ''' and one shipment line is created for each qualifying order line, pointing at that order
    ''' line's ID.
    ''' </summary>
    Protected Sub OrderIdChanged(ByVal sender As Object, ByVal e As PELLANOR.IdChangedEventArgs)
        mEmployeeID = 0
        If Not mEmployee Is Nothing Then mEmployee.Clear()
        mTransporterID = 0
        If Not mTransporter Is Nothing Then mTransporter.Clear()
        ' These go through the property setters, so each raises its own change notification; the
        ' ID fields and TransactionRef are reset directly without one.
        DateTime = Now
        Message = String.Empty
        mTransactionRef = String.Empty
        PackageNo = String.Empty
        Amount = Nothing
        JournalNo = 0
        mWebPaymentTypeId = 0
        If Not mWebPaymentType Is Nothing Then mWebPaymentType.Clear()
        If Not mOrderShipmentLines Is Nothing Then mOrderShipmentLines.Clear()
        Dim Linjenr As Integer
        For Each OrderLine As OrderLine In mOrder.OrderLines
            ' An order line qualifies when ExternalRef parses as a positive integer, or as any
            ' integer when return of cash is set, and its Count is not negative. For example, "3"
            ' qualifies, "0" qualifies only with return of cash, and "abc" never does.
            If Integer.TryParse(OrderLine.ExternalRef, Linjenr) AndAlso _
            (Linjenr > 0 OrElse mReturnOfCash) Then
                If OrderLine.Count >= 0 Then
                    With OrderShipmentLines.AddNew
                        .OrderLine.ID = OrderLine.ID
                    End With
                End If
            End If
        Next
        ValidateMe()
    End Sub

    ''' <summary>
    ''' Must be set before the order ID changes to affect which lines OrderIdChanged creates;
    ''' setting it later does not rebuild the lines.
    ''' </summary>
    Public Sub SetReturnOfCash(ByVal Value As Boolean)
        mReturnOfCash = Value
    End Sub

    Public Function ReturnOfCash() As Boolean
        Return mReturnOfCash
    End Function
#End Region

#Region "Ikke implementert"
    ''' <summary>
    ''' Exposes the ValidateMe message to data binding; the column indexer below always returns an
    ''' empty string, so no per-field errors are reported.
    ''' </summary>
    Public ReadOnly Property [Error]() As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    Public ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property
#End Region

End Class
