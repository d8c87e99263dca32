' Models one shipment of an order as a persisted business object over the OrderShipMents table.
' FetchMe loads its row and SaveMe writes it back as an insert or an update. The related Order,
' Employee, Transporter and WebPaymentType objects are built lazily from stored IDs, and their
' IdChanged events feed back into validation and change state. The shipment lines are a lazily
' created SmartList whose change and validity events do the same. Giving the Order a new ID runs
' OrderIdChanged, which resets the shipment and builds its lines from the order's lines.
' ValidateMe keeps mError and IsValid in step, and SaveMe refuses to write while the object is
' invalid.
Imports System.ComponentModel
Imports PELLANOR

<ALTALIOClass("DateTime,Employee.Name,CountedCash", "DateTime")>
Public Class OrderShipment
    Inherits ObjectBase
    Implements IDataErrorInfo

    Private mOrder As Order
    Private mOrderId As Integer
    Private mEmployee As Employee
    Private mEmployeeID As Integer
    Private mTransporter As Transporter
    Private mTransporterID As Integer
    Private mDateTime As Date
    Private mMessage As String
    ''' <summary>
    ''' Read only by OrderIdChanged: when True, order lines whose ExternalRef parses to zero or a
    ''' negative number still become shipment lines.
    ''' </summary>
    Private mReturnOfCash As Boolean ' Not persisted, just a temporary
    Private mPackageNo As String
    ''' <summary>
    ''' Stays Nothing until OrderShipmentLines is first read, which is why ClearMe, FetchMe, SaveMe
    ''' and ValidateMe test it before use.
    ''' </summary>
    Private mOrderShipmentLines As SmartList(Of OrderShipmentLine)
    Private mAmount As Decimal
    Private mWebPaymentTypeId As Integer
    Private mWebPaymentType As WebPaymentType
    Private mJournalNo As Integer
    Private mTransactionRef As String

    ''' <summary>
    ''' Rebuilt by ValidateMe; an empty value means valid. It is exposed through
    ''' IDataErrorInfo.Error and appended to the SaveMe exception.
    ''' </summary>
    Private mError As String

    Public Event SerialNumbersWanted(sender As Object)

    Public Sub New()
        MyBase.Init()
    End Sub

    Public Sub New(ID As Integer)
        ' When ID is 0 or no row matches, the object is initialized as a new, unsaved shipment.
        If ID = 0 OrElse Not Fetch("OrderShipMentID=" & ID) Then
            MyBase.Init()
        End If
    End Sub

    <ALTALIOAttribute(PropertyType.Object, "", 100, "Ordre")>
    Public ReadOnly Property Order As Order
        Get
            ' The Order is created on first access from the stored mOrderId. It is wired to
            ' OrderIdChanged rather than ChildrenIdChanged, so changing the order's ID rebuilds
            ' the whole shipment. FetchMe later sets the ID on this same instance, so the handler
            ' stays attached.
            If mOrder Is Nothing Then
                mOrder = New Order(mOrderId)
                AddHandler mOrder.IdChanged, AddressOf OrderIdChanged
            End If

            Return mOrder
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Object, "", 100, "Medarbeider")>
    Public ReadOnly Property Employee As Employee
        Get
            ' ChildrenIdChanged revalidates on ID changes, which matters because ValidateMe
            ' requires an employee.
            If mEmployee Is Nothing Then
                mEmployee = New Employee(mEmployeeID)
                AddHandler mEmployee.IdChanged, AddressOf ChildrenIdChanged
            End If

            Return mEmployee
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Text, "g", 100, "Tidspunkt")>
    Public Property DateTime As Date
        Set(value As Date)
            If MyBase.ChangeProperty(mDateTime, value) Then OnPropertyChange("DateTime")
        End Set
        Get
            Return mDateTime
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.AggregatedObject, "", 120, "Leveringslinjer")>
    Public ReadOnly Property OrderShipmentLines As SmartList(Of OrderShipmentLine)
        Get
            If mOrderShipmentLines Is Nothing Then
                ' The list is created with this shipment as owner. Its four events bubble new
                ' items, list edits, change flags and validity up into this object.
                mOrderShipmentLines = New SmartList(Of OrderShipmentLine)(Me)
                AddHandler mOrderShipmentLines.NewAdded, AddressOf NewOrderLineAdded
                AddHandler mOrderShipmentLines.ListChanged, AddressOf ListChanged
                AddHandler mOrderShipmentLines.IsChangedChanged, AddressOf LinesChangedChanged
                AddHandler mOrderShipmentLines.IsValidChanged, AddressOf LinesValidChanged
            End If
            Return mOrderShipmentLines
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Text, "", 100, "Beskjed til kunde")>
    Public Property Message As String
        Set(value As String)
            If MyBase.ChangeProperty(mMessage, value) Then OnPropertyChange("Message")
        End Set
        Get
            Return mMessage
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Object, "n", 100, "Transportør")>
    Public ReadOnly Property Transporter As Transporter
        Get
            ' Same lazy pattern as Employee; a later change to the transporter's ID marks the
            ' shipment changed.
            If mTransporter Is Nothing Then
                mTransporter = New Transporter(mTransporterID)
                AddHandler mTransporter.IdChanged, AddressOf ChildrenIdChanged
            End If
            Return mTransporter
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Text, "", 100, "Pakkenr.")>
    Public Property PackageNo As String
        Set(value As String)
            If MyBase.ChangeProperty(mPackageNo, value) Then OnPropertyChange("PackageNo")
        End Set
        Get
            Return mPackageNo
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Text, "", 100, "Journalnr.")>
    Public Property JournalNo As Integer
        Set(value As Integer)
            If MyBase.ChangeProperty(mJournalNo, value) Then OnPropertyChange("JournalNo")
        End Set
        Get
            Return mJournalNo
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Text, "n", 100, "Beløp")>
    Public Property Amount As Decimal
        Set(value As Decimal)
            If MyBase.ChangeProperty(mAmount, value) Then OnPropertyChange("Amount")
        End Set
        Get
            Return mAmount
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Object, "", 100, "Betalingsform")>
    Public ReadOnly Property WebPaymentType As WebPaymentType
        Get
            ' Created from mWebPaymentTypeId on first access and tracked through ChildrenIdChanged
            ' like the other child objects.
            If mWebPaymentType Is Nothing Then
                mWebPaymentType = New WebPaymentType(mWebPaymentTypeId)
                AddHandler mWebPaymentType.IdChanged, AddressOf ChildrenIdChanged
            End If

            Return mWebPaymentType
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Text, "", 100, "Betalingsref")>
    Public Property TransactionRef As String
        Set(value As String)
            If MyBase.ChangeProperty(mTransactionRef, value) Then OnPropertyChange("TransactionRef")
        End Set
        Get
            Return mTransactionRef
        End Get
    End Property

    Protected Overrides Sub ClearMe()
        mEmployeeID = 0
        mTransporterID = 0
        ' ClearMe resets the scalar fields and clears any child objects already created instead of
        ' discarding them, so the handlers added in the property getters stay attached.
        mDateTime = Now
        mMessage = String.Empty
        mPackageNo = String.Empty
        mTransactionRef = String.Empty
        mAmount = 0.0
        mWebPaymentTypeId = 0
        mJournalNo = 0

        If mWebPaymentType IsNot Nothing Then
            mWebPaymentType.Clear()
        End If

        If mOrder IsNot Nothing Then
            mOrder.Clear()
        End If

        If mEmployee IsNot Nothing Then
            mEmployee.Clear()
        End If

        If mTransporter IsNot Nothing Then
            mTransporter.Clear()
        End If

        If mOrderShipmentLines IsNot Nothing Then
            mOrderShipmentLines.Clear()
        End If

        ' Recomputes IsValid for the cleared state; without an employee ID it ends up invalid.
        ValidateMe()
    End Sub

    Protected Overrides Sub DeleteMe()
        ' Reading OrderShipmentLines here creates the list if it was never loaded. The lines are
        ' marked deleted and accepted before the shipment row itself is deleted.
        OrderShipmentLines.MarkItemsDeleted()
        OrderShipmentLines.AcceptChanges()

        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Dim SqlCom As SqlClient.SqlCommand = SqlCon.CreateCommand
        SqlCom.Parameters.AddWithValue("OrderShipMentID", mID)
        SqlCom.CommandText = "Delete from OrderShipMents where OrderShipMentID=@OrderShipMentID"
        Try
            SqlCom.ExecuteNonQuery()
        Catch sqlex As SqlClient.SqlException
            ' SQL Server error 547 is a constraint violation. It becomes a WarningException whose
            ' localized text names the blocking table, taken from the error message. Other SQL
            ' errors are rethrown, and Finally closes the connection in both cases.
            If sqlex.Number = 547 Then ' FK constraint
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, String.Empty, Database.GetTableNameFromError(sqlex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub

    ''' <summary>
    ''' With no reader passed in, FetchMe builds the select, adds the optional where filter and
    ''' opens a reader that closes the connection with it. With a reader supplied, it only reads
    ''' that reader's next row, so a caller can load several objects from one result set. The
    ''' ordinal reads below depend on this column order.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, Filter As String, CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim SqlCom As SqlClient.SqlCommand = SqlCon.CreateCommand
            SqlCom.CommandText = "Select OrderShipMentID, OrderID, EmployeeID, ShipmentDateTime, Message, TransporterID, PackageNo, JournalNo, Amount, WebPaymentTypeId, TransactionRef from OrderShipMents"
            If Filter <> "" Then SqlCom.CommandText &= " where " & Filter
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            SqlReader = SqlCom.ExecuteReader(CommandBehavior.CloseConnection)
        End If

        If SqlReader.Read Then
            mID = SqlReader(0)
            ' IsNull swaps DB nulls for defaults: IDs and numbers become 0, the time becomes Now
            ' and text becomes empty.
            mOrderId = IsNull(SqlReader(1), 0)
            mEmployeeID = IsNull(SqlReader(2), 0)
            mDateTime = IsNull(SqlReader(3), Now)
            mMessage = IsNull(SqlReader(4), String.Empty)
            mTransporterID = IsNull(SqlReader(5), 0)
            mPackageNo = IsNull(SqlReader(6), String.Empty)
            mJournalNo = IsNull(SqlReader(7), 0)
            mAmount = IsNull(SqlReader(8), 0)
            mWebPaymentTypeId = IsNull(SqlReader(9), 0)
            mTransactionRef = If(SqlReader.IsDBNull(10), String.Empty, SqlReader.GetString(10))
            ' The reader is closed only when the caller asks for it, so a shared reader can go on
            ' to the next row.
            If CloseReader Then SqlReader.Close()

            ' Child objects that already exist get the loaded IDs instead of being replaced, so
            ' their event wiring survives a refetch.
            If mWebPaymentType IsNot Nothing Then
                mWebPaymentType.ID = mWebPaymentTypeId
            End If

            If mOrder IsNot Nothing Then
                mOrder.ID = mOrderId
            End If

            If mOrderShipmentLines IsNot Nothing Then
                mOrderShipmentLines.Fill(Me)
            End If

            If mEmployee IsNot Nothing Then
                mEmployee.ID = mEmployeeID
            End If

            If mTransporter IsNot Nothing Then
                mTransporter.ID = mTransporterID
            End If

            ' The freshly loaded object counts as Original and unchanged. The property change with
            ' an empty name tells bindings to refresh every property.
            SetObjectState(ObjectStateEnum.Original)
            SetIsChanged(False)
            ValidateMe()
            OnIdChanged()
            OnPropertyChange(String.Empty)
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

    Protected Overrides Sub SaveMe()
        If IsValid Then
            Dim SqlCom As SqlClient.SqlCommand = SqlCon.CreateCommand

            ' Each foreign-key parameter comes from IsNullIDDB, which is given both the child
            ' object and its stored ID.
            SqlCom.Parameters.AddWithValue("OrderID", IsNullIDDB(mOrder, mOrderId))
            SqlCom.Parameters.AddWithValue("EmployeeID", IsNullIDDB(mEmployee, mEmployeeID))
            SqlCom.Parameters.AddWithValue("ShipmentDateTime", mDateTime)
            SqlCom.Parameters.AddWithValue("Message", mMessage)
            SqlCom.Parameters.AddWithValue("TransporterID", IsNullIDDB(mTransporter, mTransporterID))
            SqlCom.Parameters.AddWithValue("PackageNo", mPackageNo)
            SqlCom.Parameters.AddWithValue("JournalNo", mJournalNo)
            SqlCom.Parameters.AddWithValue("Amount", mAmount)
            SqlCom.Parameters.AddWithValue("WebPaymentTypeId", IsNullIDDB(mWebPaymentType, mWebPaymentTypeId))
            SqlCom.Parameters.AddWithValue("TransactionRef", mTransactionRef)

            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()

            ' An mID of 0 means a new row. The OUTPUT clause returns the generated key, which
            ' ExecuteScalar reads and ChangeProperty stores before IdChanged is raised.
            If mID = 0 Then
                SqlCom.CommandText = "Insert into OrderShipMents (OrderID, EmployeeID, ShipmentDateTime, Message, TransporterID, PackageNo, JournalNo, Amount, WebPaymentTypeId, TransactionRef) output inserted.OrderShipMentID values (@OrderID, @EmployeeID, @ShipmentDateTime, @Message, @TransporterID, @PackageNo, @JournalNo, @Amount, @WebPaymentTypeId, @TransactionRef)"
                Dim Deadlocks As Integer = 0
                Do
                    Try
                        ChangeProperty(mID, Convert.ToInt32(SqlCom.ExecuteScalar))
                        OnIdChanged()
                    Catch sqle As SqlClient.SqlException
                        ' Error 1205 means the statement was chosen as a deadlock victim.
                        ' Deadlocks counts 0, 1, 2, 3 across retries, so there are at most four
                        ' attempts, and the fourth deadlock is rethrown.
                        If sqle.Number = 1205 AndAlso Deadlocks < 3 Then ' Deadlock
                            Deadlocks += 1
                            Continue Do
                        Else
                            Throw
                        End If
                    Catch ex As Exception
                        Throw
                    End Try
                    Exit Do
                Loop
            Else
                SqlCom.Parameters.AddWithValue("OrderShipMentID", mID)
                SqlCom.CommandText = "Update OrderShipMents set OrderID=@OrderID, EmployeeID=@EmployeeID, ShipmentDateTime=@ShipmentDateTime, Message=@Message, TransporterID=@TransporterID, PackageNo=@PackageNo, JournalNo=@JournalNo, Amount=@Amount, WebPaymentTypeId=@WebPaymentTypeId, TransactionRef=@TransactionRef where OrderShipMentID=@OrderShipMentID"
                SqlCom.ExecuteNonQuery()
            End If
            SqlCon.Close()
            ' The lines are accepted only after the shipment row exists, so a newly inserted
            ' shipment already has its mID at that point.
            If mOrderShipmentLines IsNot Nothing Then
                mOrderShipmentLines.AcceptChanges()
            End If
        Else
            Throw New WarningException("Leveringen er ikke gyldig" & mError)
        End If
    End Sub

    ''' <summary>
    ''' ValidateMe requires an employee, either through a non-zero stored ID or through a loaded
    ''' Employee with a non-zero ID. Invalid lines add a second message after a CR LF. With only bad
    ''' lines, mError therefore starts with CR LF; with both faults, both messages appear.
    ''' </summary>
    Protected Sub ValidateMe()
        mError = String.Empty

        If mEmployeeID = 0 AndAlso (mEmployee Is Nothing OrElse mEmployee.ID = 0) Then
            mError = "Du må angi medarbeider"
        End If

        If mOrderShipmentLines IsNot Nothing AndAlso Not mOrderShipmentLines.IsValid Then
            mError &= Chr(13) & Chr(10) & "Noe er galt med leveringslinjene"
        End If

        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub

    Protected Sub ListChanged(sender As Object, e As ComponentModel.ListChangedEventArgs)
        ' ListChangedType values below PropertyDescriptorAdded are Reset, ItemAdded, ItemDeleted,
        ' ItemMoved and ItemChanged. Only these item-level changes mark the shipment changed;
        ' schema changes are ignored.
        If e.ListChangedType < ListChangedType.PropertyDescriptorAdded Then
            OnPropertyChange(String.Empty)
            SetObjectState(ObjectStateEnum.Changed)
        End If
    End Sub

    ''' <summary>
    ''' The event arguments are not inspected, so any change-flag event from the lines marks the
    ''' shipment as changed.
    ''' </summary>
    Protected Sub LinesChangedChanged(ByVal sender As Object, ByVal e As IsChangedChangedEventArgs)
        SetIsChanged(True)
        SetObjectState(ObjectStateEnum.Changed)
    End Sub

    Protected Sub LinesValidChanged(ByVal sedner As Object, ByVal e As IsValidChangedEventArgs)
        ValidateMe()
    End Sub

    ''' <summary>
    ''' Each newly added line's SerialNumbersWanted request is passed on through this shipment's own
    ''' event, with the line as sender, so a listener only needs to subscribe to the shipment.
    ''' </summary>
    Protected Sub NewOrderLineAdded(sender As Object, e As Object)
        AddHandler CType(e, OrderShipmentLine).SerialNumbersWanted, AddressOf OnSerialNumbersWanted
    End Sub

    Private Sub OnSerialNumbersWanted(sender As Object)
        RaiseEvent SerialNumbersWanted(sender)
    End Sub

    ''' <summary>
    ''' Used for Employee, Transporter and WebPaymentType. A new child ID revalidates the shipment,
    ''' flags it changed and refreshes all bindings.
    ''' </summary>
    Protected Sub ChildrenIdChanged(ByVal sender As Object, ByVal e As IdChangedEventArgs)
        ValidateMe()
        SetIsChanged(True)
        SetObjectState(ObjectStateEnum.Changed)
        OnPropertyChange(String.Empty)
    End Sub

    ''' <summary>
    ''' Runs only from mOrder's IdChanged event, so mOrder is set when the loop below reads it. Some
    ''' fields are reset through their setters, which raise PropertyChange; others are reset
    ''' directly on the fields.
    ''' </summary>
    Protected Sub OrderIdChanged(ByVal sender As Object, ByVal e As IdChangedEventArgs)
        mEmployeeID = 0

        If mEmployee IsNot Nothing Then
            mEmployee.Clear()
        End If

        mTransporterID = 0

        If mTransporter IsNot Nothing Then
            mTransporter.Clear()
        End If

        DateTime = Now
        Message = String.Empty
        mTransactionRef = String.Empty
        PackageNo = String.Empty
        Amount = 0.0
        JournalNo = 0
        mWebPaymentTypeId = 0

        If mWebPaymentType IsNot Nothing Then
            mWebPaymentType.Clear()
        End If

        If mOrderShipmentLines IsNot Nothing Then
            mOrderShipmentLines.Clear()
        End If

        Dim InvoiceNo As Integer
        For Each ol As OrderLine In mOrder.OrderLines
            ' A line is copied when ExternalRef parses as an integer, that integer is positive (or
            ' any integer when mReturnOfCash is set), and Count is not negative. For example,
            ' "1042" with Count 2 is added; "0" is added only for return of cash; "abc" or Count
            ' -1 is skipped.
            If Integer.TryParse(ol.ExternalRef, InvoiceNo) AndAlso (InvoiceNo > 0 OrElse mReturnOfCash) AndAlso ol.Count >= 0 Then
                ' AddNew returns the new shipment line, and setting its OrderLine.ID links it to
                ' the order line.
                OrderShipmentLines.AddNew.OrderLine.ID = ol.ID
            End If
        Next

        ValidateMe()
    End Sub

    ''' <summary>
    ''' Takes effect only for lines generated by a later order ID change; existing lines are not
    ''' rebuilt.
    ''' </summary>
    Public Sub SetReturnOfCash(Value As Boolean)
        mReturnOfCash = Value
    End Sub

    Public Function ReturnOfCash() As Boolean
        Return mReturnOfCash
    End Function

    Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' Returns empty for every column, so errors are reported only at object level through Error.
    ''' </summary>
    ReadOnly Property Item(columnName As String) As String Implements IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property
End Class
