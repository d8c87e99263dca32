' Loads, validates, saves and deletes one row of the Orders table, and owns that order's lines and
' cash payments. FillFromReader maps the BaseSQL columns by position and serves both FetchMe and
' the reader constructor. SaveMe writes the same fields back, guarding updates with RowVersion and
' retrying deadlocks. Linked records such as customer, employee and template are created lazily
' and hooked through IdChanged handlers, which re-price lines, apply template auto-fields and
' revalidate. ValidateMe gathers failing rules into mRules, CheckRules turns them into Error and
' IsValid, and SaveMe refuses to write while invalid.
Imports System.ComponentModel
Imports PELLANOR

<ALTALIOClass("ID,OrderDate,Customer.Name,Employee.Name,NetAmount,Amount,InvoiceNo,InvoiceDate", "ID", "Ordre", "Ordrer")> _
Public Class Order
   Inherits PELLANOR.ObjectBase
   Implements IDataErrorInfo

#Region "Variables"

#Region "Database fields"
   ''' <summary>
   ''' Lock object for the double-checked lazy creation in OrderLines, so two threads cannot each
   ''' build and hook their own line list.
   ''' </summary>
   Private mOlLock As New Object
   Private mExternalLoyalty As String
   Private mExcludeReminders As Boolean
   Private mOrderTemplateSetDateOnExit As Boolean
   Private mRoundingAmount As Decimal
   Private mShippingMethodId As Integer
   Private mShippingMethod As ShippingMethod
   Private mFactoring As Boolean
   Private mNotGroupInvoice As Boolean
   Private mPaymentTermId As Integer
   Private mPaymentTerm As PaymentTerm
   Private mExternalRef As String
   Private mAllDelivered As Boolean
   ''' <summary>
   ''' Nothing means the stock check has not run yet. AllInStock runs it on first read,
   ''' OrderLinesChanged reruns it only once it holds a value, and ClearMe resets it to Nothing.
   ''' </summary>
   Private mAllInStock As Boolean?
   ''' <summary>
   ''' Same three-state cache as mAllInStock, but measured against StockCurrentLocation instead of
   ''' Stock.
   ''' </summary>
   Private mAllInStockCurrentLocation As Boolean?
   Private mNoOfCust As Integer
   Private mDeliveryPhone As String

   Private mInvoicedCustomer As Customer
   Private mInvoicedCustomerID As Integer
   Private mAcObject As AcObject
   Private mAcObjectID As Integer
   Private mCurrencyISO As String
   Private mCurrencyID As Integer
   Private mExchangeRate As Decimal
   Private mExchangeUnit As Integer

   Private mPLInfo As String
   Private mDeliveryName As String
   Private mDeliveryAddress1 As String
   Private mDeliveryAddress2 As String
   Private mDeliveryZip As String
   Private mDeliveryCity As String
   'Ordre over flere forekomster
   Private mIndexGroup As Integer
   ''' <summary>
   ''' Stored in the IdxStart column. Its neighbours map to IdxGroup, IdxStop and NoOfInvoices, and
   ''' all of them are plain values with no logic attached in this class.
   ''' </summary>
   Private mIndexStart As Decimal
   Private mIndexStop As Decimal
   ''' <summary>
   ''' Defaults to -1 both in InitMe and when the column is null, so -1, not 0, is the unset value
   ''' here.
   ''' </summary>
   Private mNoOfInvoices As Integer

   ''' <summary>
   ''' Holds clones of lines that had a non-zero PickingListCount when deleted. OrderLineDeleted
   ''' fills it, and FetchMe and ClearMe empty it.
   ''' </summary>
   Private mDeletedPickedLines As PELLANOR.SmartList(Of DRANEVEX.OrderLine)
   Private mOrderTemplateID As Integer
   Private mOrderTemplate As OrderTemplate
   ''' <summary>
   ''' Snapshot of the template's AffectsAvailability as of the last load or save. SaveMe compares
   ''' the live template against it to decide whether unchanged lines must also announce
   ''' SharedSaved.
   ''' </summary>
   Private mOrderTemplateAffectsAvailability As Boolean
   'Ekspedisjonsgebyr og mva på dette
   Private mInvoiceFeeAmount As Decimal
   ''' <summary>
   ''' A percentage, such as 25 for 25 %, applied as fee * vat / 100. TaxExemption,
   ''' CustomerIdChanged and the InvoiceFeeVat setter force it to 0 when the order is exempt or the
   ''' customer is not VAT-liable.
   ''' </summary>
   Private mInvoiceFeeVat As Decimal
   Private mInfo As String
   Private mDeliveryDate As Date?
   Private mRefundNote As Boolean
   Private mCashPayments As PELLANOR.SmartList(Of DRANEVEX.CashPayment)
   Private mDepartmentID As Integer
   Private mDepartment As Department
   Private mProjectID As Integer
   Private mProject As Project
   Private mLocationID As Integer
   Private mLocation As Location
   Private mDoNotMergeLines As Boolean
   Private mDoNotCheckComboDiscounts As Boolean

   Private mKidCode As String
   Private mUseAlternativePrice As Boolean
   Private mRecieptText As String
   Private mYourRef As String
   Private mReference As String
   Private mCustomerDiscounts As PELLANOR.SmartList(Of DRANEVEX.CustomerDiscount)
   ''' <summary>
   ''' Filled by ReloadVatRules and searched in list order by GetVatRule, so the SQL ordering
   ''' decides which rule wins.
   ''' </summary>
   Private mVatRules As PELLANOR.SmartList(Of DRANEVEX.VatRule)

   Private mOrderDate As Date
   ''' <summary>
   ''' The order date as it stood after construction, fetch or the last save, exposed through
   ''' GetInitialOrderDate. Editing OrderDate leaves it unchanged.
   ''' </summary>
   Private nOrderDate As Date

   Private mCustomer As DRANEVEX.Customer
   Private mCustomerID As Integer
   Private mEmployee As Employee
   Private mEmployeeID As Integer
   Private mAccountingJournalNo As Integer
   Private mOrderType As DRANEVEX.OrderType
   Private mInvoiceNo As Integer
   Private mOrderLines As PELLANOR.SmartList(Of DRANEVEX.OrderLine)
   Private mAlternativeTax As Boolean
   Private mTaxExemption As Boolean

   Private mError As String
   Private mDueDate As Date?
   Private mInvoiceDate As Date?

   Private mSelviFenGroupID As Integer
   Private mSelviFenGroup As SelviFenGroup
#End Region
   ''' <summary>
   ''' Kept only in memory through SetUseGrossPrice and GetUseGrossPrice. No column is read or
   ''' written for it.
   ''' </summary>
   Private mUseGrossPrice As Boolean
   ''' <summary>
   ''' The column order here is a contract with FillFromReader, which reads by ordinal: OrderID is 0
   ''' and ExternalLoyalty is 52. A new column must be appended last and read at the next index
   ''' there, or every later field shifts. GetList and FetchMe append " where " plus the caller's
   ''' filter.
   ''' </summary>
   Private Shared BaseSQL As String = _
      "Select OrderID," & _
      " CustomerID," & _
      " EmployeeID," & _
      " OrderType," & _
      " InvoiceNo," & _
      " ReducedTax," & _
      " OrderDate," & _
      " Reference," & _
      " YourRef," & _
      " DueDate," & _
      " InvoiceDate," & _
      " RecieptText," & _
      " AccountingJournalNo," & _
      " RowVersion," & _
      " KidCode," & _
      " LocationID," & _
      " ProjectID," & _
      " DepartmentID," & _
      " RefundNote," & _
      " DeliveryDate," & _
      " Info," & _
      " SelviFenGroupID," & _
      " InvoiceFeeAmount," & _
      " InvoiceFeeVat," & _
      " OrderTemplateID," & _
      " IdxGroup," & _
      " IdxStart," & _
      " IdxStop," & _
      " NoOfInvoices," & _
      " UseAlternativePrice," & _
      " DeliveryName," & _
      " DeliveryAddress1," & _
      " DeliveryAddress2," & _
      " DeliveryZip," & _
      " DeliveryCity," & _
      " PLInfo," & _
      " CurrencyID," & _
      " CurrencyISO," & _
      " ExchangeRate," & _
      " ExchangeUnit," & _
      " AcObjectID," & _
      " InvoicedCustomerID," & _
      " DeliveryPhone," & _
      " AllDelivered," & _
      " NoOfCust," & _
      " ExternalRef," & _
      " PaymentTermId," & _
      " NotGroupInvoice," & _
      " TaxExemption," & _
      " Factoring," & _
      " ShippingMethodId," & _
      " ExcludeReminders," & _
      " ExternalLoyalty" & _
      " from Orders"

   ''' <summary>
   ''' Guards the lazy creation of mCustomer in the Customer property.
   ''' </summary>
   Private mSyncLock As New Object
   Friend mOrderSession As Long
   Friend Shared mComputerSession As Long

   ''' <summary>
   ''' Gift-card sales made by CentralizedGiftCardSale during the current save, keyed by the order
   ''' line they belong to. CentralizedGiftCardRefSave stores their card numbers once the lines have
   ''' IDs. It is reset to Nothing at the start of each sale pass.
   ''' </summary>
   Private SoldCards As Dictionary(Of DRANEVEX.OrderLine, List(Of no.galderel.GaldeRelGiftCard.GiftCardSale))
   ''' <summary>
   ''' Size/colour ID that SetSizeColor hands to a line's ChooseSizeColor request. Callers set it
   ''' immediately before assigning ArticleNo, so it is in place when the line asks.
   ''' </summary>
   Private mSizeColorToSet As Integer

#End Region

#Region "Constructors"
   Public Sub New()
      ' Plain construction without touching the database. Lines and linked records load lazily on
      ' first access.
      MyBase.Init()
   End Sub
   Public Sub New(ByVal ID As Integer)
      ' An ID of 0, or a fetch that finds no row, leaves a freshly initialised order. mSqlId is
      ' set afterwards so that either path names the key column.
      If ID <> 0 Then
         If Not Fetch("OrderID=" & ID) Then
            Init()
         End If
      Else
         Init()
      End If
      mSqlId = "OrderID"
   End Sub
   Protected Sub New(ByVal FromSqlReader As SqlClient.SqlDataReader)
      ' Used by GetList with a reader already positioned on a row. The order is marked valid and
      ' error-free without running ValidateMe, and nOrderDate records the loaded date.
      FillFromReader(FromSqlReader)
      mSqlId = "OrderID"
      mError = String.Empty
      mIsValid = True
      nOrderDate = mOrderDate
   End Sub
#End Region

#Region "Events to parent"
   Public Event SerialNumbersWanted(ByVal sender As Object)

   Public Event CustomerIsChanged(ByVal sender As Object)
   Public Event EmployeeIsChanged(ByVal sender As Object)
   Public Event OrderTemplateIsChanged(ByVal sender As Object)

   Public Event LineDeleted(ByVal sender As Object, ByVal e As PELLANOR.ItemDeletedEventArgs)
   ''' <summary>
   ''' PriceWanted, CostWanted, ChooseArticle and the other line requests are re-raised by the on...
   ''' relays with the line as sender. Handlers therefore receive the OrderLine, not this order.
   ''' </summary>
   Public Event PriceWanted(ByVal sender As Object, ByVal e As PriceWantedEventArgs)
   Public Event CostWanted(ByVal sender As Object, ByVal e As CostWantedEventArgs)
   Public Event ChooseArticle(ByVal sender As Object, ByVal e As ChooseArticleEventArgs)

   Public Event ChooseSizeColor(ByVal sender As Object, ByVal e As ChooseSizeColorEventArgs)
   Public Event RecalcOrder(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
   Public Event CountWanted(ByVal sender As Object, ByVal e As CountWantedEventArgs)
   Public Event CreateArticleNotFound(ByVal sender As Object, ByVal e As CreateArticleEventArgs)
   Public Event LoyaltyCardNoWanted(ByVal sender As Object, ByVal e As LoyaltyCardNoWantedEventArgs)
   Public Event GuiNotification As EventHandler(Of GuiNotification)

   ''' <summary>
   ''' Raised after any order is deleted or saved. Both raise sites swallow handler exceptions, so a
   ''' failing listener cannot turn a completed database change into an error.
   ''' </summary>
   Public Shared Event SharedDelete As EventHandler(Of PELLANOR.DeletedEventArgs)
   Public Shared Event SharedSaved As EventHandler(Of PELLANOR.SavedEventArgs)

#End Region

#Region "Properties"

   <ALTALIOAttribute(PropertyType.Text, "", 100, "Eksternt loyalitetskort")>
   Public Property ExternalLoyalty() As String
      Get
         Return mExternalLoyalty
      End Get
      Set(value As String)
         ' ChangeProperty reports True only when the value actually differs, and the change notice
         ' is raised only in that case. Every editable property below follows this pattern.
         If MyBase.ChangeProperty(mExternalLoyalty, value) Then
            MyBase.OnPropertyChange("ExternalLoyalty")
         End If
      End Set
   End Property

   <ALTALIOAttribute(PropertyType.Text, "", 70, "Factoring")> _
   Public ReadOnly Property Factoring() As Boolean
      Get
         Return mFactoring
      End Get
   End Property

   <ALTALIOAttribute(PropertyType.Text, "", 100, "Tilgodelapp")> _
  Public ReadOnly Property RefundNote() As Boolean
      Get
         ' The single stored flag mRefundNote means a refund note only on Cash orders, and
         ' GroupInvoice reads the same flag for Credit orders. For any other order type both
         ' properties return False.
         If mOrderType = DRANEVEX.OrderType.Cash AndAlso mRefundNote Then
            Return True
         Else
            Return False
         End If
      End Get
   End Property

   <ALTALIOAttribute(PropertyType.Text, "", 100, "Samlefaktura")> _
   Public ReadOnly Property GroupInvoice() As Boolean
      Get
         If mOrderType = DRANEVEX.OrderType.Credit AndAlso mRefundNote Then
            Return True
         Else
            Return False
         End If
      End Get
   End Property

   <ALTALIOAttribute(PropertyType.List, "", 100, "Betalinger")> _
   Public ReadOnly Property CashPayments() As PELLANOR.SmartList(Of CashPayment)
      Get
         ' Created on first read with this order as parent, so an order whose payments are never
         ' touched never builds the list.
         If mCashPayments Is Nothing Then
            mCashPayments = New PELLANOR.SmartList(Of CashPayment)(Me)
         End If
         Return mCashPayments
      End Get
   End Property

   Public ReadOnly Property VatSpecification() As List(Of VatSpecification)
      Get
         ' Buckets are keyed by VAT percentage in a SortedList, so the result comes out in
         ' ascending key order. Contribution lines share key -1, which sorts first, and the
         ' purchase-account remainder uses key 0.
         Dim vs As New SortedList(Of Decimal, VatSpecification)
         Dim base As Decimal
         Dim line As DRANEVEX.OrderLine

         For Each line In OrderLines
            If line.NetAmount <> 0 OrElse Not line.Article.HideOnInvoice Then
               'Fastpantpane skal ikke inn i MVA-spesifikasjonen!
               base = PostingGroup.GetVatBase(line.NetAmount, line.Cost, line.VatBase)
               ' Every contribution-based line is pooled into the single -1 bucket marked
               ' NotDecuctable, whatever its rate. That bucket takes the VatPercentage of the
               ' first such line met.
               If line.VatBase = VatBase.Contribution Then
                  If vs.ContainsKey(-1) Then
                     vs(-1).Base += base
                     vs(-1).Vat += line.VatAmount
                     vs(-1).Net += line.NetAmount
                  Else
                     ' The first contribution line creates the bucket, and later ones only add to
                     ' its base, VAT and net totals.
                     vs(-1) = New VatSpecification(line.VatPercentage, base, line.VatAmount, VatTypeEnum.NotDecuctable, line.NetAmount)
                  End If
               Else
                  ' Normal lines merge by exact VatPercentage, so 25 and 25.0 share a bucket,
                  ' while 24.9 gets its own.
                  If vs.ContainsKey(line.VatPercentage) Then
                     vs(line.VatPercentage).Base += base
                     vs(line.VatPercentage).Vat += line.VatAmount
                     vs(line.VatPercentage).Net += line.NetAmount
                  Else
                     vs(line.VatPercentage) = New VatSpecification(line.VatPercentage, base, line.VatAmount, VatTypeEnum.Normal, line.NetAmount)
                  End If

                  ' Sett saldoen på kjøpskontoen
                  If line.NetAmount <> base Then
                     ' Worked example: a line with net 100 and a computed base of 60 adds base 60
                     ' to its rate's bucket, and 40 to both the base and net of bucket 0 with no
                     ' VAT.
                     If vs.ContainsKey(0) Then
                        vs(0).Base += line.NetAmount - base
                        vs(0).Net += line.NetAmount - base
                     Else
                        vs(0) = New VatSpecification(0, line.NetAmount - base, 0, VatTypeEnum.Normal, line.NetAmount - base)
                     End If
                  End If
               End If
            End If
         Next

         ' The invoice fee joins the bucket of its own rate, merging with lines of that rate. A
         ' fee of 50 at 25 % adds base 50, VAT 12.5 and net 50. The VAT part is computed from the
         ' InvoiceFeeAmount property, which is 0 unless the order is a credit order.
         If mInvoiceFeeAmount <> 0 Then
            If vs.ContainsKey(mInvoiceFeeVat) Then
               vs(mInvoiceFeeVat).Base += mInvoiceFeeAmount
               vs(mInvoiceFeeVat).Vat += CDec(InvoiceFeeAmount * mInvoiceFeeVat / 100)
               vs(mInvoiceFeeVat).Net += mInvoiceFeeAmount
            Else
               vs(mInvoiceFeeVat) = New VatSpecification(mInvoiceFeeVat, mInvoiceFeeAmount, CDec(InvoiceFeeAmount * mInvoiceFeeVat / 100), VatTypeEnum.Normal, mInvoiceFeeAmount)
            End If
         End If

         Return New List(Of VatSpecification)(vs.Values)
      End Get
   End Property

   <ALTALIOAttribute(PropertyType.Popup, "", 100, "Medarbeider")> _
   Public ReadOnly Property Employee() As Employee
      Get
         ' Taken from the employee cache on first read. The IdChanged hook means that choosing
         ' another employee later runs EmployeeIdChanged.
         If mEmployee Is Nothing Then
            mEmployee = PELLANOR.Cache(Of Employee).GetID(mEmployeeID)
            AddHandler mEmployee.IdChanged, AddressOf EmployeeIdChanged
         End If
         Return mEmployee
      End Get
   End Property

   <ALTALIOAttribute(PropertyType.Popup, "", 200, "Kunde")> _
   Public ReadOnly Property Customer() As DRANEVEX.Customer
      Get
         If mCustomer Is Nothing Then
            ' Double-checked locking: the outer test skips the lock once the customer exists, and
            ' the inner test stops a second thread from building another instance.
            SyncLock mSyncLock
               If mCustomer Is Nothing Then
                  ' mCustomer is assigned before ReloadDiscounts and ReloadVatRules run. Both of
                  ' them read the Customer property, which then returns at once instead of
                  ' re-entering this block.
                  mCustomer = New Customer(PELLANOR.Cache(Of Customer).GetID(mCustomerID))
                  AddHandler mCustomer.IdChanged, AddressOf CustomerIdChanged
                  ReloadDiscounts()
                  ReloadVatRules()
               End If
            End SyncLock
         End If
         Return mCustomer
      End Get
   End Property

   <ALTALIOAttribute(PropertyType.Text, "", 100, "Ordretype")> _
   Public ReadOnly Property OrderType() As DRANEVEX.OrderType
      Get
         Return mOrderType
      End Get
   End Property

   <ALTALIOAttribute(PropertyType.Text, "", 70, "Fakturanr")> _
   Public ReadOnly Property InvoiceNo() As Integer
      Get
         Return mInvoiceNo
      End Get
   End Property

   <ALTALIOAttribute(PropertyType.List, "", 100, "Ordrelinjer")> _
   Public ReadOnly Property OrderLines() As PELLANOR.SmartList(Of DRANEVEX.OrderLine)
      Get
         If mOrderLines Is Nothing Then
            ' The list is created and all five handlers are attached before the field is
            ' published. Another thread therefore never sees an unhooked list.
            SyncLock mOlLock
               If mOrderLines Is Nothing Then
                  Dim lines As New PELLANOR.SmartList(Of OrderLine)(Me)
                  AddHandler lines.NewAdded, AddressOf NewOrderLineAdded
                  AddHandler lines.IsChangedChanged, AddressOf ChildrenIsChanged
                  AddHandler lines.IsValidChanged, AddressOf ChildrenIsValid
                  AddHandler CType(lines, PELLANOR.ALTALIO.BindingList(Of OrderLine)).ListChanged, AddressOf OrderLinesChanged
                  AddHandler lines.ItemDeleted, AddressOf OrderLineDeleted
                  mOrderLines = lines
               End If
            End SyncLock
            ' For a saved order the validation rules are refreshed once the list exists, so the
            ' "no lines" and line-error rules reflect the loaded lines.
            If mID > 0 Then ValidateMe()
         End If
         Return mOrderLines
      End Get
   End Property


   <ALTALIOAttribute(PropertyType.Text, "n", 100, "Beløp")> _
   Public ReadOnly Property Amount() As Decimal
      Get
         Dim Value As Decimal
         For Each Orderline As OrderLine In OrderLines
            Value += Orderline.Amount
         Next

         ' The fee is added together with its VAT and the total is rounded away from zero, so
         ' 12.345 becomes 12.35. Because InvoiceFeeAmount returns 0 unless the order is a credit
         ' order, only credit orders carry the fee here.
         Return Decimal.Round(Value + (InvoiceFeeAmount * (1 + mInvoiceFeeVat / 100)), 2, MidpointRounding.AwayFromZero)
      End Get
   End Property

   <ALTALIOAttribute(PropertyType.Text, "n", 70, "Netto beløp")> _
   Public ReadOnly Property NetAmount() As Decimal
      Get
         Dim Value As Decimal
         For Each Orderline As OrderLine In OrderLines
            Value += Orderline.NetAmount
         Next

         ' Same pattern as Amount but without VAT. A fee of 100 on a credit order adds exactly 100
         ' before rounding.
         Return Decimal.Round(Value + InvoiceFeeAmount, 2, MidpointRounding.AwayFromZero)
      End Get
   End Property

   <ALTALIOAttribute(PropertyType.Text, "n", 70, "Bidrag")> _
   Public ReadOnly Property NetIncome() As Decimal
      Get
         Dim Value As Decimal
         For Each Orderline As OrderLine In OrderLines
            Value += Orderline.NetIncome
         Next

         ' Summed from the lines only and never rounded. The invoice fee is not included.
         Return Value
      End Get
   End Property

   <ALTALIOAttribute(PropertyType.Text, "0.0", 50, "DG")> _
   Public ReadOnly Property NetCoverage() As Decimal
      Get
         Dim Value, Net As Decimal
         For Each Orderline As OrderLine In OrderLines
            Net += Orderline.NetAmount
         Next
         ' Margin as a percentage of the summed line net amounts, leaving out the fee like
         ' NetIncome does. Net 200 with income 50 gives 25. A zero net returns 0 instead of
         ' dividing by zero.
         If Net <> 0 Then
            Value = (NetIncome / Net) * 100
         Else
            Value = 0
         End If
         Return Value
      End Get
   End Property

   <ALTALIOAttribute(PropertyType.Text, "n", 70, "Mva beløp")> _
   Public ReadOnly Property VatAmount() As Decimal
      Get
         Dim Value As Decimal
         For Each Orderline As OrderLine In OrderLines
            Value += Orderline.VatAmount
         Next

         ' Adds the fee's VAT to the line VAT, for example 50 at 25 % adds 12.5, and then rounds
         ' away from zero to two decimals.
         Return Decimal.Round(Value + (InvoiceFeeAmount * mInvoiceFeeVat / 100), 2, MidpointRounding.AwayFromZero)
      End Get
   End Property

   <ALTALIOAttribute(PropertyType.Text, "", 100, "Alternativ mva")> _
   Public Property AlternativeTax() As Boolean
      Get
         Return mAlternativeTax
      End Get
      Set(ByVal Value As Boolean)
         If MyBase.ChangeProperty(mAlternativeTax, Value) Then
            ' Each line recomputes its VAT percentage after the flag has changed and before
            ' listeners are told, so bound views see consistent line VAT.
            For Each oline As DRANEVEX.OrderLine In OrderLines
               oline.SetVatPercentage()
            Next
            MyBase.OnPropertyChange("AlternativeTax")
         End If
      End Set
   End Property

   <ALTALIOAttribute(PropertyType.Text, "", 100, "Mva fritak")> _
  Public Property TaxExemption() As Boolean
      Get
         Return mTaxExemption
      End Get
      Set(ByVal Value As Boolean)
         If MyBase.ChangeProperty(mTaxExemption, Value) Then
            For Each oline As DRANEVEX.OrderLine In OrderLines
               oline.SetVatPercentage()
            Next
            ' Turning the exemption on also zeroes the fee VAT. Turning it off does not bring the
            ' old rate back.
            If mTaxExemption Then mInvoiceFeeVat = 0
            MyBase.OnPropertyChange("TaxExemption")
         End If
      End Set
   End Property

   <ALTALIOAttribute(PropertyType.Text, "d", 70, "Ordredato")> _
   Public Property OrderDate() As Date
      Get
         Return mOrderDate
      End Get
      Set(ByVal Value As Date)
         If MyBase.ChangeProperty(mOrderDate, Value) Then
            ' An empty property name announces that every property may have changed, because
            ' several displays derive from the order date.
            MyBase.OnPropertyChange(String.Empty)
         End If
      End Set
   End Property

   <ALTALIOAttribute(PropertyType.Text, "g", 100, "Ordretid")> _
   Public ReadOnly Property OrderTime() As Date?
      Get
         ' Returns the same stored value as OrderDate. Only the display format differs.
         Return mOrderDate
      End Get
   End Property

   <ALTALIOAttribute(PropertyType.Text, "d", 100, "Forfallsdato")> _
   Public Property DueDate() As Date?
      Get
         ' A due date falling on a calendar day before the invoice date reads as Nothing. With an
         ' invoice on the 10th and a due date on the 5th, the getter returns Nothing while
         ' mDueDate keeps its value and is still saved.
         If mInvoiceDate.HasValue AndAlso mDueDate.HasValue AndAlso mDueDate.Value.Date < mInvoiceDate.Value.Date Then
            Return Nothing
         Else
            Return mDueDate
         End If
      End Get
      Set(ByVal Value As Date?)
         If MyBase.ChangeProperty(mDueDate, Value) Then
            MyBase.OnPropertyChange("DueDate")
         End If
      End Set
   End Property

   <ALTALIOAttribute(PropertyType.Text, "", 150, "Merket")> _
   Public Property Reference() As String
      Get
         Return mReference
      End Get
      Set(ByVal Value As String)
         If MyBase.ChangeProperty(mReference, Value) Then
            MyBase.OnPropertyChange("Reference")
         End If
      End Set
   End Property

   <ALTALIOAttribute(PropertyType.Text, "", 100, "Deres ref")> _
   Public Property YourRef() As String
      Get
         Return mYourRef
      End Get
      Set(ByVal Value As String)
         If MyBase.ChangeProperty(mYourRef, Value) Then
            ' Revalidation is needed because the EHF rule in ValidateMe depends on whether YourRef
            ' is empty.
            ValidateMe()
            MyBase.OnPropertyChange("YourRef")
         End If
      End Set
   End Property

   <ALTALIOAttribute(PropertyType.Text, "d", 80, "Fakturadato")> _
   Public Property InvoiceDate() As Date?
      Get
         Return mInvoiceDate
      End Get
      Set(ByVal Value As Date?)
         If MyBase.ChangeProperty(mInvoiceDate, Value) Then
            ' Announces all properties because DueDate's getter depends on the invoice date.
            MyBase.OnPropertyChange(String.Empty)
         End If
      End Set
   End Property

   <ALTALIOAttribute(PropertyType.Text, "t", 80, "Fakturatid")> _
    Public ReadOnly Property InvoiceTime() As Date?
      Get
         Return mInvoiceDate
      End Get
   End Property

   <ALTALIOAttribute(PropertyType.Text, "", 100, "Bankterminal text")> _
      Public ReadOnly Property RecieptText() As String
      Get
         Return mRecieptText
      End Get
   End Property

   <ALTALIOAttribute(PropertyType.Text, "", 100, "Journalnr")> _
   Public ReadOnly Property AccountingJournalNo() As Integer
      Get
         Return mAccountingJournalNo
      End Get
   End Property

   <ALTALIOAttribute(PropertyType.Text, "", 100, "Alternativ pris")> _
   Public Property UseAlternativePrice() As Boolean
      Get
         Return mUseAlternativePrice
      End Get
      Set(ByVal Value As Boolean)
         If MyBase.ChangeProperty(mUseAlternativePrice, Value) Then
            For Each oline As DRANEVEX.OrderLine In OrderLines
               ' Each line re-evaluates its price under the new setting before the change is
               ' announced.
               oline.AlternativePriceChange()
            Next
            MyBase.OnPropertyChange("UseAlternativePrice")
         End If
      End Set
   End Property

   <ALTALIOAttribute(PropertyType.Text, "", 100, "KID")> _
   Public ReadOnly Property KidCode() As String
      Get
         Return mKidCode
      End Get
   End Property

   <ALTALIOAttribute(PropertyType.Popup, "", 100, "Avdeling")> _
   Public ReadOnly Property Department() As DRANEVEX.Department
      Get
         If mDepartment Is Nothing Then
            ' Taken from the cache and hooked to LinkedIDChanged, which clears the record and
            ' throws if a passive one is chosen. AcObject and Project below follow the same
            ' pattern.
            mDepartment = PELLANOR.Cache(Of Department).GetID(mDepartmentID)
            mDepartment.SetDenyCreate(True)
            AddHandler mDepartment.IdChanged, AddressOf LinkedIDChanged
         End If
         Return mDepartment
      End Get
   End Property

   <ALTALIOAttribute(PropertyType.Popup, "", 70, "Objekt")> _
   Public ReadOnly Property AcObject() As AcObject
      Get
         If mAcObject Is Nothing Then
            mAcObject = PELLANOR.Cache(Of AcObject).GetID(mAcObjectID)
            mAcObject.SetDenyCreate(True)
            AddHandler mAcObject.IdChanged, AddressOf LinkedIDChanged
         End If
         Return mAcObject
      End Get
   End Property

   <ALTALIOAttribute(PropertyType.Popup, "", 100, "Prosjekt")> _
   Public ReadOnly Property Project() As Project
      Get
         If mProject Is Nothing Then
            mProject = PELLANOR.Cache(Of Project).GetID(mProjectID)
            mProject.SetDenyCreate(True)
            AddHandler mProject.IdChanged, AddressOf LinkedIDChanged
         End If
         Return mProject
      End Get
   End Property

   <ALTALIOAttribute(PropertyType.Popup, "", 100, "Lager")> _
   Public ReadOnly Property Location() As Location
      Get
         If mLocation Is Nothing Then
            ' Hooked to LinkedIDChanged like the other linked records, but, unlike Department,
            ' AcObject and Project, SetDenyCreate is not called on it.
            mLocation = PELLANOR.Cache(Of Location).GetID(mLocationID)
            AddHandler mLocation.IdChanged, AddressOf LinkedIDChanged
         End If
         Return mLocation
      End Get
   End Property

   <OverridableFormat(PropertyType.Text, "d", 70, "Leveringsdato")> _
   Public Property DeliveryDate() As Date?
      Get
         Return mDeliveryDate
      End Get
      Set(ByVal Value As Date?)
         If MyBase.ChangeProperty(mDeliveryDate, Value) Then MyBase.OnPropertyChange("DeliveryDate")
      End Set
   End Property

   <ALTALIOAttribute(PropertyType.Text, "", 100, "Ordreinfo")> _
   Public Property Info() As String
      Get
         Return mInfo
      End Get
      Set(ByVal Value As String)
         If MyBase.ChangeProperty(mInfo, Value) Then MyBase.OnPropertyChange("Info")
      End Set
   End Property

   <ALTALIOAttribute(PropertyType.Text, "", 100, "Plukklisteinfo")> _
   Public Property PLInfo() As String
      Get
         Return mPLInfo
      End Get
      Set(ByVal Value As String)
         If MyBase.ChangeProperty(mPLInfo, Value) Then MyBase.OnPropertyChange("PLInfo")
      End Set
   End Property

   <ALTALIOAttribute(PropertyType.Popup, "", 110, "Dagsoppgjørsgruppe")> _
   Public ReadOnly Property SelviFenGroup() As SelviFenGroup
      Get
         If mSelviFenGroup Is Nothing Then
            mSelviFenGroup = PELLANOR.Cache(Of SelviFenGroup).GetID(mSelviFenGroupID)
            AddHandler mSelviFenGroup.IdChanged, AddressOf LinkedIDChanged
         End If
         Return mSelviFenGroup
      End Get
   End Property

   <ALTALIOAttribute(PropertyType.Text, "n", 100, "Ekspedisjonsgebyr")> _
   Public Property InvoiceFeeAmount() As Decimal
      Get
         ' A stored fee is reported only for Credit orders. For all other order types the getter
         ' returns 0, so Amount, NetAmount and VatAmount ignore it.
         If mOrderType = DRANEVEX.OrderType.Credit Then
            Return mInvoiceFeeAmount
         Else
            Return 0
         End If
      End Get
      Set(ByVal Value As Decimal)
         ' The limit is checked as a Double, and any larger value throws OverflowException before
         ' anything is stored. Negative fees pass, which Credit relies on when it negates the fee.
         If CDbl(Value) > 99999.999 Then
            Throw New OverflowException("Kan ikke sette høyere gebyr enn 99999,999")
         End If
         If MyBase.ChangeProperty(mInvoiceFeeAmount, Value) Then MyBase.OnPropertyChange("")
      End Set
   End Property

   <ALTALIOAttribute(PropertyType.Text, "n", 40, "Eksp.geb.mva%")> _
   Public Property InvoiceFeeVat() As Decimal
      Get
         Return mInvoiceFeeVat
      End Get
      Set(ByVal Value As Decimal)
         ' When the order is tax-exempt or the customer is not VAT-liable, the given value is
         ' ignored and 0 is stored. Reading Customer here loads the customer if it has not been
         ' loaded yet.
         If TaxExemption OrElse Not Customer.VatTax Then
            If MyBase.ChangeProperty(mInvoiceFeeVat, 0) Then MyBase.OnPropertyChange(String.Empty)
         Else
            ' Rates above 99.9 throw before anything is stored. Only the VAT-liable branch is
            ' checked, because the other branch always stores 0.
            If CDbl(Value) > 99.9 Then
               Throw New OverflowException("Kan ikke sette høyere mvasats enn 99,9")
            End If
            If MyBase.ChangeProperty(mInvoiceFeeVat, Value) Then MyBase.OnPropertyChange(String.Empty)
         End If
      End Set
   End Property

   <ALTALIOAttribute(PropertyType.Popup, "", 60, "Ordremal")> _
   Public ReadOnly Property OrderTemplate As OrderTemplate
      Get
         If mOrderTemplate Is Nothing Then
            ' The template's SetDateOnExit and AffectsAvailability are captured at first load.
            ' OrderTemplateChanged later acts on the captured SetDateOnExit of the template being
            ' left, and SaveMe compares against the captured AffectsAvailability.
            mOrderTemplate = PELLANOR.Cache(Of OrderTemplate).GetID(mOrderTemplateID)
            mOrderTemplateSetDateOnExit = mOrderTemplate.SetDateOnExit
            mOrderTemplateAffectsAvailability = mOrderTemplate.AffectsAvailability
            AddHandler mOrderTemplate.IdChanged, AddressOf OrderTemplateChanged
         End If
         Return mOrderTemplate
      End Get
   End Property

   Public ReadOnly Property DeletedPickedLines As PellaNor.SmartList(Of OrderLine)
      Get
         If mDeletedPickedLines Is Nothing Then
            ' Built without this order as parent, unlike OrderLines and CashPayments. It is a side
            ' list of copies, not the lines that get saved.
            mDeletedPickedLines = New PELLANOR.SmartList(Of OrderLine)()
         End If
         Return mDeletedPickedLines
      End Get
   End Property

   <ALTALIOAttribute(PropertyType.Text, "", 50, "Idx gr.")> _
   Public Property IndexGroup() As Integer
      Get
         Return mIndexGroup
      End Get
      Set(ByVal Value As Integer)
         If MyBase.ChangeProperty(mIndexGroup, Value) Then MyBase.OnPropertyChange("IndexGroup")
      End Set
   End Property

   <ALTALIOAttribute(PropertyType.Text, "", 50, "Idx Start")> _
   Public Property IndexStart() As Decimal
      Get
         Return mIndexStart
      End Get
      Set(ByVal Value As Decimal)
         If MyBase.ChangeProperty(mIndexStart, Value) Then MyBase.OnPropertyChange("IndexStart")
      End Set
   End Property

   <ALTALIOAttribute(PropertyType.Text, "", 50, "Idx Stop")> _
   Public Property IndexStop() As Decimal
      Get
         Return mIndexStop
      End Get
      Set(ByVal Value As Decimal)
         If MyBase.ChangeProperty(mIndexStop, Value) Then MyBase.OnPropertyChange("IndexStop")
      End Set
   End Property

   <ALTALIOAttribute(PropertyType.Text, "", 50, "Abo. ant.")> _
   Public Property NoOfInvoices() As Integer
      Get
         Return mNoOfInvoices
      End Get
      Set(ByVal Value As Integer)
         If MyBase.ChangeProperty(mNoOfInvoices, Value) Then MyBase.OnPropertyChange("NumberOfInvoices")
      End Set
   End Property

   <ALTALIOAttribute(PropertyType.Text, "", 100, "Leveringsnavn")> _
   Public Property DeliveryName() As String
      Get
         Return mDeliveryName
      End Get
      Set(ByVal Value As String)
         If MyBase.ChangeProperty(mDeliveryName, Value) Then
            MyBase.OnPropertyChange("DeliveryName")
         End If
      End Set
   End Property

   <ALTALIOAttribute(PropertyType.Text, "", 100, "Leveringsadresse1")> _
   Public Property DeliveryAddress1() As String
      Get
         Return mDeliveryAddress1
      End Get
      Set(ByVal Value As String)
         If MyBase.ChangeProperty(mDeliveryAddress1, Value) Then
            MyBase.OnPropertyChange("DeliveryAddress1")
         End If
      End Set
   End Property

   <ALTALIOAttribute(PropertyType.Text, "", 100, "Leveringsadresse2")> _
   Public Property DeliveryAddress2() As String
      Get
         Return mDeliveryAddress2
      End Get
      Set(ByVal Value As String)
         If MyBase.ChangeProperty(mDeliveryAddress2, Value) Then
            MyBase.OnPropertyChange("DeliveryAddress2")
         End If
      End Set
   End Property

   <ALTALIOAttribute(PropertyType.Text, "", 100, "Leveringspostnr")> _
   Public Property DeliveryZip() As String
      Get
         Return mDeliveryZip
      End Get
      Set(ByVal Value As String)
         If MyBase.ChangeProperty(mDeliveryZip, Value) Then
            MyBase.OnPropertyChange("DeliveryZip")
            ' A matching postal code fills DeliveryCity through its property setter, so the city
            ' raises its own change notice. Single quotes are doubled and the code is trimmed for
            ' the lookup. When nothing matches, the city keeps its current value.
            Dim pc As New PostalCode
            If pc.Fetch("PostalCode='" & mDeliveryZip.Replace("'", "''").Trim & "'") Then
               DeliveryCity = pc.PostOffice
            End If
         End If
      End Set
   End Property

   <ALTALIOAttribute(PropertyType.Text, "", 100, "Leveringspoststed")> _
   Public Property DeliveryCity() As String
      Get
         Return mDeliveryCity
      End Get
      Set(ByVal Value As String)
         If MyBase.ChangeProperty(mDeliveryCity, Value) Then
            MyBase.OnPropertyChange("DeliveryCity")
         End If
      End Set
   End Property

   <ALTALIOAttribute(PropertyType.Text, "", 100, "Leveringstelefon")> _
   Public Property DeliveryPhone() As String
      Get
         Return mDeliveryPhone
      End Get
      Set(ByVal Value As String)
         If MyBase.ChangeProperty(mDeliveryPhone, Value) Then
            MyBase.OnPropertyChange("DeliveryPhone")
         End If
      End Set
   End Property

   <ALTALIOAttribute(PropertyType.Text, "", 100, "Valutakurs")> _
   Public ReadOnly Property ExchangeRate() As Decimal
      Get
         Return mExchangeRate
      End Get
   End Property

   <ALTALIOAttribute(PropertyType.Text, "", 50, "ValutaISO")> _
   Public ReadOnly Property CurrencyISO() As String
      Get
         Return mCurrencyISO
      End Get
   End Property

   <ALTALIOAttribute(PropertyType.Popup, "", 100, "Fakturert kunde", True)> _
   Public ReadOnly Property InvoicedCustomer() As Customer
      Get
         If mInvoicedCustomer Is Nothing Then
            ' Like the other linked records, a passive invoiced customer chosen later is rejected
            ' by LinkedIDChanged.
            mInvoicedCustomer = PellaNor.Cache(Of Customer).GetID(mInvoicedCustomerID)
            AddHandler mInvoicedCustomer.IdChanged, AddressOf LinkedIDChanged
         End If
         Return mInvoicedCustomer
      End Get
   End Property

   <ALTALIOAttribute(PropertyType.Text, "n", 70, "Tilgodebeløp", True)> _
   Public ReadOnly Property RefundAmount() As Decimal
      Get
         Dim Value As Decimal
         ' Only Cash orders with a refund note have a refund amount. It is the sum of the payments
         ' minus the rounded order amount: payments of 500 against an amount of 300 give 200.
         ' Every other order returns 0.
         If mOrderType = DRANEVEX.OrderType.Cash And mRefundNote Then
            Value = Decimal.Round(-Amount, 2, MidpointRounding.AwayFromZero)
            For Each cp As DRANEVEX.CashPayment In CashPayments
               Value += cp.Amount
            Next
         End If
         Return Value
      End Get
   End Property

    <ALTALIOAttribute(PropertyType.Text, "", 60, "Fullevert", True)> _
   Public ReadOnly Property AllDelivered() As Boolean
      Get
         Return mAllDelivered
      End Get
   End Property
   <ALTALIOAttribute(PropertyType.Text, "", 60, "Dellevert", True)> _
  Public ReadOnly Property SomeDelivered() As Boolean
      Get
         ' True as soon as any line reports partial delivery. An empty list gives False.
         For Each ol As DRANEVEX.OrderLine In OrderLines
            If ol.PartDelivered Then Return True
         Next
         Return False
      End Get
   End Property

   <ALTALIOAttribute(PropertyType.Text, "", 60, "Alt på lager", True)> _
   Public ReadOnly Property AllInStock() As Boolean
      Get
         ' The refresh always assigns a value, so converting the nullable field to Boolean after
         ' it cannot meet Nothing.
         If Not mAllInStock.HasValue Then RefreshAllInStock()
         Return mAllInStock
      End Get
   End Property

   <ALTALIOAttribute(PropertyType.Text, "", 60, "Alt på aktuelt lager", True)> _
   Public ReadOnly Property AllInStockCurrentLocation() As Boolean
      Get
         If Not mAllInStockCurrentLocation.HasValue Then RefreshAllInStockCurrentLocation()
         Return mAllInStockCurrentLocation
      End Get
   End Property

   <ALTALIOAttribute(PropertyType.Text, "", 60, "Antall gjester")> _
      Public Property NoOfCust() As Integer
      Get
         Return mNoOfCust
      End Get
      Set(ByVal Value As Integer)
         If MyBase.ChangeProperty(mNoOfCust, Value) Then MyBase.OnPropertyChange("NoOfCust")
      End Set
   End Property

   <ALTALIOAttribute(PropertyType.Text, "", 100, "Ekstern referanse")> _
   Public Property ExternalRef() As String
      Get
         Return mExternalRef
      End Get
      Set(ByVal Value As String)
         If MyBase.ChangeProperty(mExternalRef, Value) Then MyBase.OnPropertyChange("ExternalRef")
      End Set
   End Property

   <ALTALIOAttribute(PropertyType.Popup, "", 100, "Bet. bet")> _
   Public ReadOnly Property PaymentTerm As PaymentTerm
      Get
         If mPaymentTerm Is Nothing Then
            ' This is the order's own term. GetCurrentPaymentTerm falls back to the customer's
            ' term when the order has none.
            mPaymentTerm = PELLANOR.Cache(Of PaymentTerm).GetID(mPaymentTermId)
            AddHandler mPaymentTerm.IdChanged, AddressOf LinkedIDChanged
         End If
         Return mPaymentTerm
      End Get
   End Property

   <ALTALIOAttribute(PropertyType.Text, "", 40, "Ikke samlefaktura")>
   Public Property NotGroupInvoice As Boolean
      Get
         Return mNotGroupInvoice
      End Get
      Set(value As Boolean)
         If MyBase.ChangeProperty(mNotGroupInvoice, value) Then MyBase.OnPropertyChange("NotGroupInvoice")
      End Set
   End Property

   <ALTALIOAttribute(PropertyType.Popup, "", 100, "Leveringsmåte")>
   Public ReadOnly Property ShippingMethod As ShippingMethod
      Get
         If mShippingMethod Is Nothing Then
            mShippingMethod = PELLANOR.Cache(Of ShippingMethod).GetID(mShippingMethodId)
            AddHandler mShippingMethod.IdChanged, AddressOf LinkedIDChanged
         End If
         Return mShippingMethod
      End Get
   End Property

   <ALTALIOAttribute(PropertyType.Popup, "", 100, "Øresavrunding")>
   Public ReadOnly Property RoundingAmount As Decimal
      Get
         ' Read-only here. setRoundingAmount is the only shown way to change it.
         Return mRoundingAmount
      End Get
   End Property

   <ALTALIOAttribute(PropertyType.Text, "", 70, "Ingen purring")>
   Public Property ExcludeReminders As Boolean
      Get
         Return mExcludeReminders
      End Get
      Set(ByVal value As Boolean)
         If MyBase.ChangeProperty(mExcludeReminders, value) Then MyBase.OnPropertyChange("ExcludeReminders")
      End Set
   End Property

#End Region

#Region "Properties - manual"
   Public Sub setRoundingAmount(value As Decimal)
      If MyBase.ChangeProperty(mRoundingAmount, value) Then MyBase.OnPropertyChange("RoundingAmount")
   End Sub

   Public Sub SetUseGrossPrice(ByVal value As Boolean)
      mUseGrossPrice = value
   End Sub
   Public Function GetUseGrossPrice() As Boolean
      Return mUseGrossPrice
   End Function

   Public Sub SetFactoring(ByVal value As Boolean)
      If MyBase.ChangeProperty(mFactoring, value) Then MyBase.OnPropertyChange("Factoring")
   End Sub

   Public Function GetCurrencyValue(ByVal value As Decimal) As Decimal
      ' With no currency set, the rate is 0 and the value passes through unchanged. Otherwise the
      ' result is value / rate * unit, so 2100 at rate 1050 per unit 100 gives 200.
      If mExchangeRate = 0 Then
         Return value
      End If
      Return value / mExchangeRate * mExchangeUnit
   End Function

   Public Sub SetCurrency(ByVal value As DRANEVEX.Currency)
      ' Fields are assigned directly rather than through ChangeProperty. Passing Nothing clears
      ' all four, and only ExchangeRate and CurrencyISO are announced afterwards.
      If value Is Nothing Then
         mCurrencyID = 0
         mCurrencyISO = String.Empty
         mExchangeRate = 0
         mExchangeUnit = 0
      Else
         mCurrencyID = value.ID
         mCurrencyISO = value.ISO
         mExchangeRate = value.ExchangeRate
         mExchangeUnit = value.ExchangeUnit
      End If
      MyBase.OnPropertyChange("ExchangeRate")
      MyBase.OnPropertyChange("CurrencyISO")
   End Sub

   Public Function GetCurrency() As DRANEVEX.Currency
      Dim Valuta As New DRANEVEX.Currency(mCurrencyID)
      ' The currency is loaded by ID. If its ISO code differs from the stored code, a lookup by
      ' code is tried, and a WarningException is thrown when that also fails.
      If Valuta.ISO <> mCurrencyISO AndAlso Not Valuta.Fetch("ISO='" & Replace(mCurrencyISO, "'", "''") & "'") Then
         Throw New WarningException("Finner ikke valutaen")
      End If
      Return Valuta
   End Function

   Public Sub SetDoNotMergeLines(ByVal value As Boolean)
      mDoNotMergeLines = value
   End Sub

   Public Sub SetDoNotCheckComboDiscounts(ByVal value As Boolean)
      mDoNotCheckComboDiscounts = value
   End Sub

   Public Sub AddRecieptText(ByVal Value As String)
      ' Empty input is ignored. Further texts are appended after a blank line, so successive
      ' terminal receipts stay separated.
      If Not String.IsNullOrEmpty(Value) Then
         If String.IsNullOrEmpty(mRecieptText) Then
            mRecieptText = Value
         Else
            mRecieptText &= vbNewLine & vbNewLine & Value
         End If
         MyBase.OnPropertyChange("RecieptText")
      End If
   End Sub

   Public Sub SetInvoiceNo(ByVal Value As Integer)
      If MyBase.ChangeProperty(mInvoiceNo, Value) Then MyBase.OnPropertyChange("InvoiceNo")
   End Sub

   Public Sub SetAccountingJournalNo(ByVal Value As Integer)
      If MyBase.ChangeProperty(mAccountingJournalNo, Value) Then MyBase.OnPropertyChange("AccountingJournalNo")
   End Sub

   Public Sub SetKidCode(ByVal value As String)
      If MyBase.ChangeProperty(mKidCode, value) Then MyBase.OnPropertyChange("KidCode")
   End Sub

   Public Sub SetOrderType(ByVal value As DRANEVEX.OrderType)
      If MyBase.ChangeProperty(mOrderType, value) Then
         ' Each line's serial numbers are revalidated first and the order afterwards, because the
         ' CustomerBlocked, EHF, COD and credit-limit rules in ValidateMe all test the order type.
         For Each oline As DRANEVEX.OrderLine In OrderLines
            For Each sn As SerialNumber In oline.SerialNumbers
               sn.ValidateMe()
            Next
         Next
         Me.ValidateMe()
         MyBase.OnPropertyChange("OrderType")
      End If
   End Sub

   Public Sub SetRefundNote(ByVal value As Boolean)
      If MyBase.ChangeProperty(mRefundNote, value) Then
         MyBase.OnPropertyChange("RefundNote")
      End If
   End Sub

   Private Function RoundWithReminder(ByVal value As Decimal, ByRef reminder As Decimal) As Decimal
      ' The rounding error of each part is carried into the next, so the rounded parts add up to
      ' the rounded total. Splitting 100 three ways gives 33.33, 33.34 and 33.33. Math.Round on
      ' Decimal rounds midpoints to even here.
      Dim result = Math.Round(value + reminder, 2)
      reminder = value + reminder - result
      Return result
   End Function

   ''' <summary>
   ''' Spreads a target total over the lines in proportion to their current amounts, using gross
   ''' amounts when Tax is set and net amounts otherwise. It reads mOrderLines directly, so the line
   ''' list must already exist.
   ''' </summary>
   Public Sub SetAmount(ByVal value As Decimal, ByVal Tax As Boolean, ByVal AdjustDiscount As Boolean)
      ' Inside this method, OrderLines is this local list, not the property, so every loop below
      ' works only on the lines chosen for adjustment.
      Dim OrderLines As List(Of OrderLine)
      Dim reminder As Decimal
      If AdjustDiscount Then
         OrderLines = New List(Of OrderLine)
         For Each ol In mOrderLines
            ' With AdjustDiscount set, NoDiscount lines keep their amounts and their share is
            ' taken off the target first. With a target of 500 and a 100 NoDiscount line, the
            ' other lines share 400.
            If ol.Article.NoDiscount Then
               If Tax Then
                  value -= ol.Amount
               Else
                  value -= ol.NetAmount
               End If
            Else
               OrderLines.Add(ol)
            End If
         Next
      Else
         OrderLines = New List(Of OrderLine)(mOrderLines)
      End If
      reminder = 0
      If Tax Then
         Dim ExistingAmount As Decimal
         For Each line In OrderLines
            ExistingAmount += line.Amount()
         Next
         ' When the current amounts sum to 0, the weights fall back to price times count and then
         ' to count alone. Lines of 30 and 70 with a target of 50 become 15 and 35.
         If ExistingAmount = 0 Then
            For Each line In OrderLines
               ExistingAmount += line.Price * line.Count()
            Next
            If ExistingAmount = 0 Then
               For Each line In OrderLines
                  ExistingAmount += line.Count()
               Next
               ' When even the counts sum to 0, no line is touched and the target is silently
               ' dropped.
               If ExistingAmount <> 0 Then
                  For Each line In OrderLines
                     line.SetAmount(RoundWithReminder(value * line.Count / ExistingAmount, reminder), AdjustDiscount)
                  Next
               End If
            Else
               For Each line In OrderLines
                  line.SetAmount(RoundWithReminder(value * (line.Price * line.Count) / ExistingAmount, reminder), AdjustDiscount)
               Next
            End If
         Else
            For Each line In OrderLines
               line.SetAmount(RoundWithReminder(value * line.Amount() / ExistingAmount, reminder), AdjustDiscount)
            Next
         End If
      Else
         Dim ExistingAmount As Decimal
         For Each line In OrderLines
            ExistingAmount += line.NetAmount()
         Next
         If ExistingAmount = 0 Then
            For Each line In OrderLines
               ' The net fallback weights by NetPrice alone, whereas the gross branch multiplies
               ' Price by Count.
               ExistingAmount += line.NetPrice()
            Next
            If ExistingAmount = 0 Then
               For Each line In OrderLines
                  ExistingAmount += line.Count()
               Next
               If ExistingAmount <> 0 Then
                  For Each line In OrderLines
                     line.SetNetAmount(RoundWithReminder(value * line.Count / ExistingAmount, reminder), AdjustDiscount)
                  Next
               End If
            Else
               For Each line In OrderLines
                  line.SetNetAmount(RoundWithReminder(value * line.NetPrice / ExistingAmount, reminder), AdjustDiscount)
               Next
            End If
         Else
            For Each line In OrderLines
               line.SetNetAmount(RoundWithReminder(value * line.NetAmount / ExistingAmount, reminder), AdjustDiscount)
            Next
         End If
      End If
   End Sub

   Public Sub SetInvoicedCustomer(ByVal Customer As Customer)
      ' When the linked object already exists it is cleared or re-pointed, which fires
      ' LinkedIDChanged. Otherwise only the ID field changes, and the object is created from it on
      ' the next read of InvoicedCustomer.
      If Customer Is Nothing Then
         If mInvoicedCustomer Is Nothing Then
            mInvoicedCustomerID = 0
         Else
            mInvoicedCustomer.Clear()
         End If
      Else
         If mInvoicedCustomer Is Nothing Then
            mInvoicedCustomerID = Customer.ID
         Else
            mInvoicedCustomer.ID = Customer.ID
         End If
      End If
   End Sub

   Public Function GetCustomer() As Customer
      ' Returns the invoiced customer when one is set with a positive ID, and the order's own
      ' customer otherwise, whether or not the invoiced object has been created yet.
      If mInvoicedCustomer Is Nothing Then
         If mInvoicedCustomerID = 0 Then
            Return Customer
         Else
            Return InvoicedCustomer
         End If
      Else
         If mInvoicedCustomer.ID > 0 Then
            Return mInvoicedCustomer
         Else
            Return Customer
         End If
      End If
   End Function

   Public Function GetCurrentPaymentTerm() As DRANEVEX.PaymentTerm
      ' When ISNullID yields 0 for the order's own term, the customer's payment term applies. The
      ' COD rule in ValidateMe goes through this method.
      If ISNullID(mPaymentTerm, mPaymentTermId) = 0 Then
         Return Customer.PaymentTerm
      Else
         Return PaymentTerm
      End If
   End Function

   Public Sub UpdateDepProAcObj()
      For Each Orderline As OrderLine In OrderLines
         Orderline.UpdateDepProAcObj()
      Next
   End Sub

#End Region

#Region "IDataErrorInfo Members"
   ''' <summary>
   ''' One entry per failing rule, keyed by a rule name such as "Customer" or "CreditLimit".
   ''' ValidateMe sets or removes each key, and CheckRules joins the remaining messages.
   ''' </summary>
   Private mRules As New Dictionary(Of String, String)
#End Region

#Region "Initialization, Fetch, Save and Delete - database"
   Protected Overrides Sub DeleteMe()
      ' Optimistic concurrency: the delete goes ahead only if a row still has this ID and the
      ' RowVersion read at load. ExecuteScalar returns Nothing when there is no row, and VB treats
      ' Nothing = 0 as True, so a missing row raises the warning.
      If SqlCon.State = ConnectionState.Closed Then
         SqlCon.Open()
      End If
      Dim sc As SqlClient.SqlCommand = SqlCon.CreateCommand
      sc.Parameters.AddWithValue("OrderID", mID)
      sc.Parameters.AddWithValue("RowVersion", mRowVersion)
      sc.CommandText = "Select OrderId from orders where OrderId=@OrderId and RowVersion=@RowVersion"
      If sc.ExecuteScalar() = 0 Then
         SqlCon.Close()
         Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteChanged, mID))
      End If

      ' Lines and payments are marked deleted and written before the order row, because the order
      ' delete would otherwise meet rows that reference it.
      OrderLines.MarkItemsDeleted()
      OrderLines.AcceptChanges()
      CashPayments.MarkItemsDeleted()
      CashPayments.AcceptChanges()

      sc.CommandText = "Delete from Orders where OrderID=@OrderID"
      Try
         sc.ExecuteNonQuery()
      Catch ex As SqlClient.SqlException
         ' SQL Server error 547 is a constraint conflict. It becomes a warning naming the table
         ' that still references the order, and any other SQL error is rethrown as it is.
         If ex.Number = 547 Then
            Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, mID, PELLANOR.Database.GetTableNameFromError(ex.Message)))
         End If
         Throw
      Finally
         SqlCon.Close()
      End Try
      ' Runs only after the delete succeeded, so a failed delete is never recorded here.
      ObjectVerification.Delete(ObjectVerification.ObjectType.Order, mID, mRowVersion)
      Try
         RaiseEvent SharedDelete(Me, New PELLANOR.DeletedEventArgs())
      Catch ex As Exception
      End Try
   End Sub

   Public Shared Function GetList(ByVal Filter As String) As List(Of Order)
      ' Every row becomes an Order through the reader constructor. Below the threshold the orders
      ' stay light, and lines, customer and template load lazily on first access.
      Dim Orders As New List(Of Order)
      Using Con As New SqlClient.SqlConnection(PELLANOR.Database.CurrentDatabase)
         Dim Com As New SqlClient.SqlCommand(BaseSQL, Con)
         Dim Reader As SqlClient.SqlDataReader
         If Not String.IsNullOrEmpty(Filter) Then
            Com.CommandText &= " where " & Filter
         End If
         Con.Open()
         Reader = Com.ExecuteReader()
         While Reader.Read()
            Dim o As New Order(Reader)
            Orders.Add(o)
         End While
         Reader.Close()
         Con.Close()
         ' Above the threshold, 1200 by default, related data is loaded in bulk: all lines in one
         ' query, all VAT rules once, and customers, employees and templates pre-filled into
         ' caches. This avoids one query per order per related record.
         If Orders.Count > PELLANOR.DbStatistics.GetThreshold(GetType(Order), 1200) Then
            ' A missing filter becomes "1=1" so the sub-selects on orders stay well formed.
            Dim SubFilter As String = If(String.IsNullOrEmpty(Filter), "1=1", Filter)
            Try
               Dim Lines As New Dictionary(Of Integer, PELLANOR.SmartList(Of OrderLine))
               Dim VatRules As PELLANOR.SmartList(Of VatRule)
               For Each ol As OrderLine In OrderLine.GetList("(LineType<2 or linetype is null) and orderid in (select orderid from orders where " & SubFilter & ")")
                  If Not Lines.ContainsKey(ol.GetOrderId()) Then
                     Lines(ol.GetOrderId()) = New PELLANOR.SmartList(Of OrderLine)
                  End If
                  Lines(ol.GetOrderId()).Add(ol)
               Next
               VatRules = New PELLANOR.SmartList(Of VatRule)("(1=1) order by ArticleID desc, ArticleGroupID desc, CustomerID desc, CustomerGroupID desc, VatType")
               PELLANOR.Cache(Of Customer).FillCache(New PELLANOR.SmartList(Of Customer)("status=status and customerid in (select customerid from orders where " & SubFilter & ")"))
               PELLANOR.Cache(Of Employee).FillCache(New PELLANOR.SmartList(Of Employee)(True))
               PELLANOR.Cache(Of OrderTemplate).FillCache(New PELLANOR.SmartList(Of OrderTemplate)(True))
               For Each o As Order In Orders
                  ' TryGetValue writes the grouped list straight into each order's field. Orders
                  ' without preloaded lines keep Nothing and load their lines lazily later.
                  If Lines.TryGetValue(o.ID, o.mOrderLines) Then
                     For i As Integer = 0 To o.mOrderLines.Count - 1
                        ' The lines were loaded on their own, so each one gets its parent set and
                        ' the list gets the same five handlers that the OrderLines getter would
                        ' attach.
                        o.mOrderLines(i).mParent = o
                     Next
                     AddHandler o.mOrderLines.NewAdded, AddressOf o.NewOrderLineAdded
                     AddHandler o.mOrderLines.IsChangedChanged, AddressOf o.ChildrenIsChanged
                     AddHandler o.mOrderLines.IsValidChanged, AddressOf o.ChildrenIsValid
                     AddHandler CType(o.mOrderLines, PELLANOR.ALTALIO.BindingList(Of OrderLine)).ListChanged, AddressOf o.OrderLinesChanged
                     AddHandler o.mOrderLines.ItemDeleted, AddressOf o.OrderLineDeleted
                  End If
                  ' Customer, employee and template are taken from the pre-filled caches and
                  ' hooked like their lazy getters. Discounts are not loaded here, so
                  ' GetCustomerDiscounts loads them on first need, while VAT rules are picked from
                  ' the shared rule list.
                  o.mCustomer = New Customer(PELLANOR.Cache(Of Customer).GetID(o.mCustomerID))
                  AddHandler o.mCustomer.IdChanged, AddressOf o.CustomerIdChanged
                  o.mEmployee = New Employee(PELLANOR.Cache(Of Employee).GetID(o.mEmployeeID))
                  AddHandler o.mEmployee.IdChanged, AddressOf o.EmployeeIdChanged
                  o.mOrderTemplate = New OrderTemplate(PELLANOR.Cache(Of OrderTemplate).GetID(o.mOrderTemplateID))
                  o.mOrderTemplateSetDateOnExit = o.mOrderTemplate.SetDateOnExit
                  o.mOrderTemplateAffectsAvailability = o.mOrderTemplate.AffectsAvailability
                  AddHandler o.mOrderTemplate.IdChanged, AddressOf o.OrderTemplateChanged
                  o.mVatRules = VatRule.GetRules(VatRules, o.mCustomer)
               Next
            Catch ex As Exception
               Throw
            Finally
               ' The caches are emptied in Finally, so the bulk-loaded records do not outlive this
               ' call, even when the preload throws.
               PELLANOR.Cache(Of Customer).ClearCache()
               PELLANOR.Cache(Of Employee).ClearCache()
               PELLANOR.Cache(Of OrderTemplate).ClearCache()
            End Try
         End If
      End Using
      Return Orders
   End Function

   Protected Sub FillFromReader(ByVal SqlReader As SqlClient.SqlDataReader)
      ' Reads by ordinal in exactly the BaseSQL column order. Null columns fall back to defaults
      ' such as 0, empty string, False, Nothing or OrderType.None.
      mID = SqlReader(0)
      mCustomerID = IsNull(SqlReader(1), 0)
      mEmployeeID = IsNull(SqlReader(2), 0)
      mOrderType = IsNull(SqlReader(3), DRANEVEX.OrderType.None)
      mInvoiceNo = IsNull(SqlReader(4), 0)
      mAlternativeTax = IsNull(SqlReader(5), False)
      mOrderDate = IsNull(SqlReader(6), #6/1/2005#)
      mReference = IsNull(SqlReader(7), String.Empty)
      mYourRef = IsNull(SqlReader(8), String.Empty)
      mDueDate = IsNull(SqlReader(9), Nothing)
      mInvoiceDate = IsNull(SqlReader(10), Nothing)
      mRecieptText = IsNull(SqlReader(11), String.Empty)
      mAccountingJournalNo = IsNull(SqlReader(12), 0)
      mRowVersion = SqlReader(13)
      mKidCode = IsNull(SqlReader(14), String.Empty)
      mLocationID = IsNull(SqlReader(15), 0)
      mProjectID = IsNull(SqlReader(16), 0)
      mDepartmentID = IsNull(SqlReader(17), 0)
      mRefundNote = IsNull(SqlReader(18), False)
      mDeliveryDate = IsNull(SqlReader(19), Nothing)
      mInfo = IsNull(SqlReader(20), String.Empty)
      mSelviFenGroupID = IsNull(SqlReader(21), 0)
      mInvoiceFeeAmount = IsNull(SqlReader(22), 0)
      mInvoiceFeeVat = IsNull(SqlReader(23), 0)
      mOrderTemplateID = IsNull(SqlReader(24), 0)
      mIndexGroup = IsNull(SqlReader(25), 0)
      mIndexStart = IsNull(SqlReader(26), 0)
      mIndexStop = IsNull(SqlReader(27), 0)
      ' A null NoOfInvoices becomes -1, matching InitMe and ClearMe.
      mNoOfInvoices = IsNull(SqlReader(28), -1)
      mUseAlternativePrice = IsNull(SqlReader(29), False)
      mDeliveryName = IsNull(SqlReader(30), String.Empty)
      mDeliveryAddress1 = IsNull(SqlReader(31), String.Empty)
      mDeliveryAddress2 = IsNull(SqlReader(32), String.Empty)
      mDeliveryZip = IsNull(SqlReader(33), String.Empty)
      mDeliveryCity = IsNull(SqlReader(34), String.Empty)
      mPLInfo = IsNull(SqlReader(35), String.Empty)
      mCurrencyID = IsNull(SqlReader(36), 0)
      mCurrencyISO = IsNull(SqlReader(37), String.Empty)
      mExchangeRate = IsNull(SqlReader(38), 0)
      mExchangeUnit = IsNull(SqlReader(39), 0)
      mAcObjectID = IsNull(SqlReader(40), 0)
      mInvoicedCustomerID = IsNull(SqlReader(41), 0)
      mDeliveryPhone = IsNull(SqlReader(42), String.Empty)
      mAllDelivered = IsNull(SqlReader(43), False)
      mNoOfCust = IsNull(SqlReader(44), 0)
      mExternalRef = IsNull(SqlReader(45), String.Empty)
      mPaymentTermId = IsNull(SqlReader(46), 0)
      mNotGroupInvoice = IsNull(SqlReader(47), False)
      mTaxExemption = IsNull(SqlReader(48), False)
      mFactoring = IsNull(SqlReader(49), False)
      mShippingMethodId = IsNull(SqlReader(50), 0)
      mExcludeReminders = IsNull(SqlReader(51), False)
      ' The last column is read with IsDBNull and GetString instead of IsNull, with a null giving
      ' an empty string.
      If SqlReader.IsDBNull(52) Then
         mExternalLoyalty = String.Empty
      Else
         mExternalLoyalty = SqlReader.GetString(52)
      End If
   End Sub

   Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
      ' With no reader supplied, one is built from BaseSQL and the filter on the shared
      ' connection. CloseConnection ties the connection to the reader, and SingleRow is requested
      ' only when the reader is closed after this row.
      If SqlReader Is Nothing Then
         Dim sc As SqlClient.SqlCommand = SqlCon.CreateCommand
         sc.CommandText = BaseSQL
         If Filter <> "" Then
            sc.CommandText &= " where " & Filter
         End If
         If SqlCon.State = ConnectionState.Closed Then
            SqlCon.Open()
         End If
         If CloseReader Then
            SqlReader = sc.ExecuteReader(CommandBehavior.SingleRow Or CommandBehavior.CloseConnection)
         Else
            SqlReader = sc.ExecuteReader(CommandBehavior.CloseConnection)
         End If
      End If

      If SqlReader.Read() Then
         FillFromReader(SqlReader)
         If CloseReader Then SqlReader.Close()
         ' Property-change notices are suppressed while the already-created linked objects are
         ' moved to the IDs just read, and switched back on just before the final notice.
         MyBase.SetRaisePropertyChanged(False)
         If mCustomer IsNot Nothing Then
            ' The IdChanged handlers are detached around the ID change. A load therefore does not
            ' run the blocked-customer check, line re-pricing or template actions, while discounts
            ' and VAT rules are still reloaded for the new customer.
            RemoveHandler mCustomer.IdChanged, AddressOf CustomerIdChanged
            mCustomer.ID = mCustomerID
            ReloadDiscounts()
            ReloadVatRules()
            AddHandler mCustomer.IdChanged, AddressOf CustomerIdChanged
         End If
         If mInvoicedCustomer IsNot Nothing Then
            RemoveHandler mInvoicedCustomer.IdChanged, AddressOf LinkedIDChanged
            mInvoicedCustomer.ID = mInvoicedCustomerID
            AddHandler mInvoicedCustomer.IdChanged, AddressOf LinkedIDChanged
         End If
         If mEmployee IsNot Nothing Then
            RemoveHandler mEmployee.IdChanged, AddressOf EmployeeIdChanged
            mEmployee.ID = mEmployeeID
            AddHandler mEmployee.IdChanged, AddressOf EmployeeIdChanged
         End If
         ' Payments, and further down the lines, are refilled only if their lists were already
         ' created. Lists that were never touched stay Nothing and load lazily from the new ID.
         If mCashPayments IsNot Nothing Then CashPayments.Fill(Me)
         If mProject IsNot Nothing Then mProject.ID = mProjectID
         If mDepartment IsNot Nothing Then mDepartment.ID = mDepartmentID
         If mLocation IsNot Nothing Then mLocation.ID = mLocationID
         If mOrderTemplate IsNot Nothing Then
            mOrderTemplate.ID = mOrderTemplateID
            mOrderTemplateAffectsAvailability = mOrderTemplate.AffectsAvailability
         End If
         If mAcObject IsNot Nothing Then mAcObject.ID = mAcObjectID
         If mPaymentTerm IsNot Nothing Then mPaymentTerm.ID = mPaymentTermId
         If mShippingMethod IsNot Nothing Then mShippingMethod.ID = mShippingMethodId
         If mOrderLines IsNot Nothing Then
            mOrderLines.Fill(Me)
            ' Refilling creates new line objects, so their request events are hooked again. The
            ' list-level handlers added at creation stay attached.
            HookOrderLineEvents()
         End If
         If mSelviFenGroup IsNot Nothing Then mSelviFenGroup.ID = mSelviFenGroupID
         If mDeletedPickedLines IsNot Nothing Then mDeletedPickedLines.Clear()
         nOrderDate = mOrderDate
         ' The order is marked unchanged before ValidateMe, then IdChanged is raised and a general
         ' property notice follows once notifications are back on.
         MyBase.SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.Unchanged)
         MyBase.SetIsChanged(False)
         ValidateMe()
         MyBase.OnIdChanged()
         MyBase.SetRaisePropertyChanged(True)
         MyBase.OnPropertyChange(String.Empty)
         Return True
      Else
         ' With no row, the reader is closed and False is returned. The ID constructor then falls
         ' back to Init.
         SqlReader.Close()
         Return False
      End If
   End Function

   Public Sub SendGuiNotification(ByVal value As GuiNotification)
      RaiseEvent GuiNotification(Me, value)
   End Sub

   Public Sub RecalculateComboDiscounts(ByVal articleId As Integer)
      ' Runs only when the article takes part in some combo discount and the check has not been
      ' switched off with SetDoNotCheckComboDiscounts.
      If Not mDoNotCheckComboDiscounts AndAlso ComboDiscount.ArticleExists(articleId) Then
         Dim RemainingCounts As New Dictionary(Of OrderLine, Decimal)
         Dim ComboLines As New List(Of OrderLine)
         ' Protected lines for articles that have combo discounts count as existing combo lines.
         ' Every line, combo lines included, starts with its full count available in
         ' RemainingCounts.
         For Each ol As OrderLine In OrderLines
            If ol.Protected AndAlso ComboDiscount.ComboDiscountExists(ol.Article) Then
               ComboLines.Add(ol)
            End If
            RemainingCounts.Add(ol, ol.Count)
         Next

         For Each combo As ComboDiscount In ComboDiscount.GetCombos()
            ' Each pass tries to assemble one more complete set for this combo. The loop ends when
            ' the qualifying counts still available fall short of the combo's count.
            Do
               Dim Needed As Decimal = combo.Count
               Dim Total As Decimal = 0
               Dim UsedLines As New Dictionary(Of OrderLine, Decimal)
               For Each kv As KeyValuePair(Of OrderLine, Decimal) In RemainingCounts
                  ' A line qualifies when its article belongs to the combo and its own discount
                  ' does not exceed the combo's limit. Units are taken from qualifying lines in
                  ' dictionary order until Needed reaches 0.
                  If ComboDiscount.ComboExists(combo, kv.Key.Article) AndAlso kv.Key.Discount <= combo.DiscountLimit Then
                     Total += kv.Value
                     If kv.Value > 0 AndAlso Needed > 0 Then
                        If kv.Value < Needed Then
                           UsedLines.Add(kv.Key, kv.Value)
                           Needed -= kv.Value
                        Else
                           UsedLines.Add(kv.Key, Needed)
                           Needed = 0
                        End If
                     End If
                  End If
               Next
               ' Total adds up every qualifying count still available, so this test decides
               ' whether a full set can still be built.
               If Total < combo.Count Then Exit Do

               Dim DiscountValue As Decimal
               ' The units used in this set are consumed, and fully used lines are removed so
               ' later passes cannot count them again.
               For Each kv As KeyValuePair(Of OrderLine, Decimal) In UsedLines
                  If kv.Value < RemainingCounts(kv.Key) Then
                     RemainingCounts(kv.Key) -= kv.Value
                  Else
                     RemainingCounts.Remove(kv.Key)
                  End If
               Next
               DiscountValue = 0
               Select Case combo.DiscountType
                  ' Example: a set of 3 at 25 % made from 2 units of 100 and 1 of 60. The cheapest
                  ' unit price is 60, so the discount is 15.
                  Case DiscountTypeEnum.CheapestDiscount
                     DiscountValue = Decimal.MaxValue
                     For Each kv As KeyValuePair(Of OrderLine, Decimal) In UsedLines
                        If kv.Key.Amount / kv.Key.Count < DiscountValue Then
                           DiscountValue = kv.Key.Amount / kv.Key.Count
                        End If
                     Next
                     DiscountValue *= combo.Amount / 100
                  ' Percentage of the summed unit prices of the used units. With the same set, 260
                  ' at 25 % gives 65.
                  Case DiscountTypeEnum.Discount
                     For Each kv As KeyValuePair(Of OrderLine, Decimal) In UsedLines
                        DiscountValue += kv.Key.Amount / kv.Key.Count * kv.Value
                     Next
                     DiscountValue *= combo.Amount / 100
                  Case DiscountTypeEnum.DiscountAmount
                     DiscountValue = combo.Amount
                  ' Package price: the set's full unit value minus the combo price, so 260 with a
                  ' package price of 200 gives 60. A package dearer than the items gives no
                  ' discount line.
                  Case DiscountTypeEnum.PackagePrice
                     For Each kv As KeyValuePair(Of OrderLine, Decimal) In UsedLines
                        DiscountValue += kv.Key.Amount / kv.Key.Count * kv.Value
                     Next
                     DiscountValue -= combo.Amount
               End Select

               If DiscountValue > 0 Then
                  ' An existing combo line with the same article and description is reused. It is
                  ' unprotected only long enough to set the new price, and removed from ComboLines
                  ' so it survives the cleanup below.
                  For Each line As OrderLine In ComboLines
                     If line.Article.ID = combo.Article.ID AndAlso line.Description = combo.Name Then
                        If line.Amount <> DiscountValue Then
                           line.SetProtected(False)
                           line.SetPrice(DiscountValue, OLPriceType.Unknown)
                           line.SetDiscount(0, OLDiscountType.Unknown)
                           line.SetProtected(True)
                        End If
                        ComboLines.Remove(line)
                        ' Continue Do starts the next set straight away. Removing an item from
                        ' ComboLines is harmless here because the For Each over it is abandoned at
                        ' the same moment.
                        Continue Do
                     End If
                  Next
                  ' Otherwise a new protected line is added with count -1 and the discount as its
                  ' price, which lowers the order total by the discount.
                  Dim NewLine As OrderLine = CType(OrderLines, PELLANOR.ALTALIO.BindingList(Of OrderLine)).AddNew()
                  NewLine.ArticleNo = combo.Article.ArticleNo
                  NewLine.Count = -1
                  NewLine.SetDiscount(0, OLDiscountType.Unknown)
                  NewLine.SetPrice(DiscountValue, OLPriceType.Unknown)
                  NewLine.SetDescription(combo.Name)
                  NewLine.SetProtected(True)
               End If
            Loop
         Next

         ' Any combo line still left was not matched by a set in this run, so it is unprotected
         ' and removed.
         For Each line As OrderLine In ComboLines
            line.SetProtected(False)
            OrderLines.Remove(line)
         Next
      End If
   End Sub
#End Region

#Region "Savemetoden"
   Protected Overrides Sub SaveMe()
      ' Validation comes first, and an invalid order throws the collected message without touching
      ' the database or the gift-card service.
      ValidateMe()

      If IsValid Then
         ' Gift cards are activated before any database write, so a failed activation aborts the
         ' save with nothing written.
         CentralizedGiftCardSale()
         If SqlCon.State = ConnectionState.Closed Then
            SqlCon.Open()
         End If

         Dim sc As SqlClient.SqlCommand = SqlCon.CreateCommand
         sc.Parameters.AddWithValue("CustomerID", IsNullIDDB(mCustomer, mCustomerID))
         sc.Parameters.AddWithValue("EmployeeID", IsNullIDDB(mEmployee, mEmployeeID))
         sc.Parameters.AddWithValue("OrderType", mOrderType)
         sc.Parameters.AddWithValue("InvoiceNo", mInvoiceNo)
         sc.Parameters.AddWithValue("ReducedTax", mAlternativeTax)
         ' The parameter size of 50 limits how much of Reference and YourRef is sent.
         sc.Parameters.AddWithValue("Reference", mReference).Size = 50
         sc.Parameters.AddWithValue("YourRef", mYourRef).Size = 50
         sc.Parameters.AddWithValue("DueDate", NothingToDBNull(mDueDate))
         sc.Parameters.AddWithValue("Orderdate", mOrderDate)
         sc.Parameters.AddWithValue("InvoiceDate", NothingToDBNull(mInvoiceDate))
         sc.Parameters.AddWithValue("RecieptText", mRecieptText)
         sc.Parameters.AddWithValue("AccountingJournalNo", mAccountingJournalNo)
         sc.Parameters.AddWithValue("KidCode", mKidCode)
         sc.Parameters.AddWithValue("LocationID", IsNullIDDB(mLocation, mLocationID))
         sc.Parameters.AddWithValue("ProjectID", IsNullIDDB(mProject, mProjectID))
         sc.Parameters.AddWithValue("DepartmentID", IsNullIDDB(mDepartment, mDepartmentID))
         sc.Parameters.AddWithValue("RefundNote", mRefundNote)
         sc.Parameters.AddWithValue("DeliveryDate", NothingToDBNull(mDeliveryDate))
         sc.Parameters.AddWithValue("Info", mInfo)
         sc.Parameters.AddWithValue("SelviFenGroupID", IsNullIDDB(mSelviFenGroup, mSelviFenGroupID))
         sc.Parameters.AddWithValue("InvoiceFeeAmount", mInvoiceFeeAmount)
         sc.Parameters.AddWithValue("InvoiceFeeVat", mInvoiceFeeVat)
         sc.Parameters.AddWithValue("OrderTemplateID", IsNullIDDB(mOrderTemplate, mOrderTemplateID))
         sc.Parameters.AddWithValue("IdxGroup", mIndexGroup)
         sc.Parameters.AddWithValue("IdxStart", mIndexStart)
         sc.Parameters.AddWithValue("IdxStop", mIndexStop)
         sc.Parameters.AddWithValue("NoOfInvoices", mNoOfInvoices)
         sc.Parameters.AddWithValue("UseAlternativePrice", mUseAlternativePrice)
         ' Delivery texts are cut to 50 characters, and the postal code to 15, before being sent.
         sc.Parameters.AddWithValue("DeliveryName", mDeliveryName.Substring(0, Math.Min(mDeliveryName.Length, 50)))
         sc.Parameters.AddWithValue("DeliveryAddress1", mDeliveryAddress1.Substring(0, Math.Min(mDeliveryAddress1.Length, 50)))
         sc.Parameters.AddWithValue("DeliveryAddress2", mDeliveryAddress2.Substring(0, Math.Min(mDeliveryAddress2.Length, 50)))
         sc.Parameters.AddWithValue("DeliveryZip", mDeliveryZip.Substring(0, Math.Min(mDeliveryZip.Length, 15)))
         sc.Parameters.AddWithValue("DeliveryCity", mDeliveryCity.Substring(0, Math.Min(mDeliveryCity.Length, 50)))
         sc.Parameters.AddWithValue("PLInfo", mPLInfo)
         sc.Parameters.AddWithValue("CurrencyID", IsNullIDDB(Nothing, mCurrencyID))
         sc.Parameters.AddWithValue("CurrencyISO", mCurrencyISO)
         sc.Parameters.AddWithValue("ExchangeRate", mExchangeRate)
         sc.Parameters.AddWithValue("ExchangeUnit", mExchangeUnit)
         sc.Parameters.AddWithValue("AcObjectID", IsNullIDDB(mAcObject, mAcObjectID))
         sc.Parameters.AddWithValue("InvoicedCustomerID", IsNullIDDB(mInvoicedCustomer, mInvoicedCustomerID))
         sc.Parameters.AddWithValue("DeliveryPhone", mDeliveryPhone)
         sc.Parameters.AddWithValue("AllDelivered", mAllDelivered)
         sc.Parameters.AddWithValue("NoOfCust", mNoOfCust)
         sc.Parameters.AddWithValue("ExternalRef", mExternalRef)
         sc.Parameters.AddWithValue("PaymentTermId", IsNullIDDB(mPaymentTerm, mPaymentTermId))
         sc.Parameters.AddWithValue("NotGroupInvoice", mNotGroupInvoice)
         sc.Parameters.AddWithValue("TaxExemption", mTaxExemption)
         sc.Parameters.AddWithValue("Factoring", mFactoring)
         sc.Parameters.AddWithValue("ShippingMethodId", IsNullIDDB(mShippingMethod, mShippingMethodId))
         sc.Parameters.AddWithValue("ExcludeReminders", mExcludeReminders)
         sc.Parameters.AddWithValue("ExternalLoyalty", mExternalLoyalty)


         ' A new order is inserted, and the OUTPUT clause returns the new OrderId and RowVersion
         ' in the same round trip.
         If mID = 0 Then
            sc.CommandText =
               "Insert into Orders " &
               "(CustomerID, EmployeeID, OrderType, InvoiceNo, ReducedTax, Reference, YourRef, Orderdate, DueDate, " &
               "InvoiceDate, RecieptText, AccountingJournalNo, KidCode, LocationID, ProjectID, DepartmentID, " &
               "RefundNote, DeliveryDate, Info, SelviFenGroupID, InvoiceFeeAmount, InvoiceFeeVat, OrderTemplateID, " &
               "IdxGroup, IdxStart, IdxStop, NoOfInvoices, UseAlternativePrice, DeliveryName, DeliveryAddress1, " &
               "DeliveryAddress2, DeliveryZip, DeliveryCity, PLInfo, CurrencyID, CurrencyISO, ExchangeRate, " &
               "ExchangeUnit, AcObjectID, InvoicedCustomerID, DeliveryPhone, AllDelivered, NoOfCust, ExternalRef, " &
               "PaymentTermId, NotGroupInvoice, TaxExemption, Factoring, ShippingMethodId, ExcludeReminders, ExternalLoyalty) " &
 "output inserted.OrderId, inserted.RowVersion " &
 "values (@CustomerID, @EmployeeID, @OrderType, @InvoiceNo, @ReducedTax, @Reference, @YourRef, @Orderdate, " &
               "@DueDate, @InvoiceDate, @RecieptText, @AccountingJournalNo, @KidCode, @LocationID, @ProjectID, " &
               "@DepartmentID, @RefundNote, @DeliveryDate, @Info, @SelviFenGroupID, @InvoiceFeeAmount, " &
               "@InvoiceFeeVat, @OrderTemplateID, @IdxGroup, @IdxStart, @IdxStop, @NoOfInvoices, " &
               "@UseAlternativePrice, @DeliveryName, @DeliveryAddress1, @DeliveryAddress2, @DeliveryZip, " &
               "@DeliveryCity, @PLInfo, @CurrencyID, @CurrencyISO, @ExchangeRate, @ExchangeUnit, @AcObjectID, " &
               "@InvoicedCustomerID, @DeliveryPhone, @AllDelivered, @NoOfCust, @ExternalRef, @PaymentTermId, " &
               "@NotGroupInvoice, @TaxExemption, @Factoring, @ShippingMethodId, @ExcludeReminders, @ExternalLoyalty)"
            Dim RetrycCount As Integer = 0
            ' SQL Server error 1205 marks this command as a deadlock victim. It is retried up to
            ' three more times, making four attempts in all, and every other error is rethrown.
            Do
               Try
                  Using Reader As SqlClient.SqlDataReader = sc.ExecuteReader
                     Reader.Read()
                     ' The ID goes through ChangeProperty, and OnIdChanged then lets listeners
                     ' know the new order now has an ID.
                     MyBase.ChangeProperty(mID, Reader.GetInt32(0))
                     mRowVersion = Reader.GetValue(1)
                     MyBase.OnIdChanged()
                  End Using
               Catch ex As SqlClient.SqlException
                  If ex.Number = 1205 AndAlso RetrycCount < 3 Then 'Deadlockvictim
                     RetrycCount += 1
                     Continue Do
                  End If
                  Throw
               Catch ex As Exception
                  Throw
               End Try
               Exit Do
            Loop
            ObjectVerification.Write(ObjectVerification.ObjectType.Order, mID, mRowVersion)
         Else
            ' The update matches on ID and the old RowVersion, and the OUTPUT clause returns the
            ' new RowVersion. If another user saved in between, no row matches and ExecuteScalar
            ' returns Nothing.
            sc.Parameters.AddWithValue("OrderID", mID)
            sc.Parameters.AddWithValue("RowVersion", mRowVersion)
            sc.CommandText = "Update Orders set CustomerID=@CustomerID, EmployeeID=@EmployeeID," & _
                             "OrderType=@OrderType,InvoiceNo=@InvoiceNo, ReducedTax=@ReducedTax, " & _
                             "Reference=@Reference, YourRef=@YourRef, OrderDate=@OrderDate, DueDate=@DueDate, " & _
                             "InvoiceDate=@InvoiceDate, RecieptText=@RecieptText, " & _
                             "AccountingJournalNo=@AccountingJournalNo, KidCode=@KidCode, LocationID=@LocationID, " & _
                             "ProjectID=@ProjectID, DepartmentID=@DepartmentID, " & _
                             "RefundNote=@RefundNote, DeliveryDate=@DeliveryDate, " & _
                             "Info=@Info, SelviFenGroupID=@SelviFenGroupID, " & _
                             "InvoiceFeeAmount=@InvoiceFeeAmount, InvoiceFeeVat=@InvoiceFeeVat, " & _
                             "OrderTemplateID=@OrderTemplateID, IdxGroup=@IdxGroup, IdxStart=@IdxStart, " & _
                             "IdxStop=@IdxStop, NoOfInvoices=@NoOfInvoices, " & _
                             "UseAlternativePrice=@UseAlternativePrice, " & _
                             "DeliveryName=@DeliveryName, DeliveryAddress1=@DeliveryAddress1, " & _
                             "DeliveryAddress2=@DeliveryAddress2, DeliveryZip=@DeliveryZip, " & _
                             "DeliveryCity=@DeliveryCity, PLInfo=@PLInfo, CurrencyID=@CurrencyID, " & _
                             "CurrencyISO=@CurrencyISO, " & _
                             "ExchangeRate=@ExchangeRate, " & _
                             "ExchangeUnit=@ExchangeUnit, AcObjectID=@AcObjectID, " & _
                             "InvoicedCustomerID=@InvoicedCustomerID, DeliveryPhone=@DeliveryPhone, " & _
                             "AllDelivered=@AllDelivered, NoOfCust=@NoOfCust, ExternalRef=@ExternalRef, " & _
                             "PaymentTermId=@PaymentTermId, NotGroupInvoice=@NotGroupInvoice, " & _
                             "TaxExemption=@TaxExemption, Factoring=@Factoring, ShippingMethodId=@ShippingMethodId, ExcludeReminders=@ExcludeReminders, ExternalLoyalty=@ExternalLoyalty " & _
                             "output inserted.RowVersion where OrderID=@OrderID and RowVersion=@RowVersion"

            Dim RetrycCount As Integer = 0
            Dim res As Object = Nothing

            Do
               Try
                  res = sc.ExecuteScalar()
               Catch ex As SqlClient.SqlException
                  If ex.Number = 1205 AndAlso RetrycCount < 3 Then 'Deadlockvictim
                     RetrycCount += 1
                     Continue Do
                  End If
                  Throw
               Catch ex As Exception
                  Throw
               End Try
               Exit Do
            Loop


            If res Is Nothing Then
               SqlCon.Close()
               Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_ChangedByOtherUser, GetClassName()))
            End If
            ObjectVerification.Update(ObjectVerification.ObjectType.Order, mID, mRowVersion, res)
            mRowVersion = res
         End If
         ' A template chosen since the load shows as a linked object whose ID differs from the
         ' stored field. The switch is logged, when SharedProVersion is set, with the old and new
         ' IDs, and the field is then brought in line.
         If mOrderTemplate IsNot Nothing AndAlso mOrderTemplate.ID <> mOrderTemplateID Then
            If Setup.SharedProVersion Then Log.WriteLog(LogTypeEnum.OrderTemplateChanged, My.Computer.Name, My.User.Name, _
               mID, Employee.ID, Employee.Name, Customer.ID, Customer.CustomerNo, String.Format("{0} -> {1} ({2})", mOrderTemplateID, mOrderTemplate.ID, mOrderTemplate.Name), _
               mOrderTemplateID, DRANEVEX.SelviFenGroup.GetCurrentDtg(Employee).ID, True, Nothing)
            mOrderTemplateID = mOrderTemplate.ID
         End If
         Dim RaiseSharedSaved As New List(Of OrderLine)
         ' Lines that are not changed are collected before AcceptChanges and raise SharedSaved
         ' afterwards. Listeners therefore hear about every line when the template's
         ' AffectsAvailability differs from the snapshot.
         If mOrderTemplate IsNot Nothing AndAlso mOrderTemplate.AffectsAvailability <> mOrderTemplateAffectsAvailability Then

            For Each ol In MyClass.OrderLines
               If Not ol.IsChanged Then RaiseSharedSaved.Add(ol)
            Next
         End If

         If Not mOrderLines Is Nothing Then

            ' Each line's sort order becomes its current list position, so the saved order matches
            ' what the user sees.
            For i As Integer = 0 To mOrderLines.Count - 1
               mOrderLines(i).SetSortOrder(i)
            Next
            Try
               mOrderLines.AcceptChanges()
            Catch ex As Exception
               ' Any line or payment failure closes the shared connection and becomes a warning
               ' naming this order. The order row itself has already been written at that point.
               SqlCon.Close()
               Throw New WarningException("Feil på ordrelinjene på ordre " & mID & vbNewLine & ex.Message)
            End Try
         End If
         For Each ol In RaiseSharedSaved
            ol.RaiseSharedSaved()
         Next

         If Not mCashPayments Is Nothing Then
            Try
               mCashPayments.AcceptChanges()
            Catch ex As Exception
               SqlCon.Close()
               Throw New WarningException("Feil på betalingnene på ordre " & mID & vbNewLine & ex.Message)
            End Try
         End If
         SqlCon.Close()

         ' Gift-card references are written only after the lines are saved, because they are keyed
         ' by line ID and new lines have no ID before that.
         CentralizedGiftCardRefSave()
      Else
         Throw New WarningException("Ordre " & mID & " er ikke gyldig" & vbNewLine & mError)
      End If
      ' Only reached after a successful save, because an invalid order throws before. Handler
      ' exceptions are swallowed.
      Try
         RaiseEvent SharedSaved(Me, New PELLANOR.SavedEventArgs())
      Catch ex As Exception
      End Try

      ' The initial-date and availability snapshots move forward to the saved state.
      nOrderDate = mOrderDate

      If mOrderTemplate IsNot Nothing Then mOrderTemplateAffectsAvailability = mOrderTemplate.AffectsAvailability
   End Sub

#End Region

   Public Function CheckValidRowVersion() As Boolean
      ' A new order has no row to compare, so it counts as current. Saved orders are checked on a
      ' separate connection, leaving the shared connection untouched.
      If mID = 0 Then Return True
      Using mySqlCon As New SqlClient.SqlConnection(PELLANOR.Database.CurrentDatabase)
         Using SqlCom As New SqlClient.SqlCommand( _
           "Select 1 from orders " & _
           "where orderid=@OrderId and RowVersion=@RowVersion", mySqlCon)

            SqlCom.Parameters.Add("OrderId", SqlDbType.Int).Value = mID
            SqlCom.Parameters.Add("RowVersion", SqlDbType.VarBinary).Value = mRowVersion
            mySqlCon.Open()

            If SqlCom.ExecuteScalar Is Nothing Then
               Return False
            Else
               Return True
            End If
         End Using
      End Using
   End Function

#Region "Eventhåndtering"
   Protected Sub CustomerIdChanged(ByVal sender As Object, ByVal e As PELLANOR.IdChangedEventArgs)
      ' A passive customer is cleared from the order and a warning is thrown. The customer's notes
      ' are added when ShowNotes is set, and the rest of this handler does not run.
      If mCustomer.Status = PELLANOR.ActivePassivEnum.Passiv Then
         Dim errMsg As String
         If mCustomer.ShowNotes Then
            errMsg = "Denne kunden er sperret!" & vbNewLine & vbNewLine & _
            "Notater på kunde: " & vbNewLine & mCustomer.Notes
         Else
            errMsg = "Denne kunden er sperret!"
         End If
         mCustomer.Clear()
         Throw New WarningException(errMsg)
      End If

      Dim OldDiscCount As Integer
      ' When no discounts were ever loaded, OldDiscCount is taken as 1. Changing the customer then
      ' re-prices lines even if the new customer has no discounts.
      If mCustomerDiscounts Is Nothing Then OldDiscCount = 1 Else OldDiscCount = mCustomerDiscounts.Count
      ReloadDiscounts()
      ReloadVatRules()
      If Not Customer.VatTax OrElse mTaxExemption Then mInvoiceFeeVat = 0
      ' Reading OrderLines here creates the list if needed, so the direct use of mOrderLines just
      ' below is never Nothing.
      For Each oline As DRANEVEX.OrderLine In OrderLines
         oline.SetVatPercentage()
      Next
      ' Re-pricing is offered only when there are lines and discounts existed before or exist now.
      ' The RecalcOrder event lets the UI cancel it, in which case the bindings are only
      ' refreshed.
      If mOrderLines.Count > 0 AndAlso (OldDiscCount > 0 OrElse GetCustomerDiscounts.Count > 0) Then
         Dim c As New ComponentModel.CancelEventArgs
         RaiseEvent RecalcOrder(Me, c)
         If Not c.Cancel Then
            For Each ol As OrderLine In OrderLines
               ol.ReloadPrice(True, False)
            Next
         Else
            CType(mOrderLines, PELLANOR.ALTALIO.BindingList(Of DRANEVEX.OrderLine)).ResetBindings()
         End If
      Else
         CType(mOrderLines, PELLANOR.ALTALIO.BindingList(Of DRANEVEX.OrderLine)).ResetBindings()
      End If

      For Each line As OrderLine In mOrderLines
         line.CheckLoyalty()
      Next

      RaiseEvent CustomerIsChanged(Me)

      ' Adopts the customer's template only when the order has none. Setting the ID fires
      ' OrderTemplateChanged and its auto-fields.
      If mCustomer.OrderTemplate.ID > 0 AndAlso OrderTemplate.ID = 0 Then
         OrderTemplate.ID = mCustomer.OrderTemplate.ID
      End If

      If mCustomer.VisitingAdrAsOrderDeliveryAdr AndAlso Not (String.IsNullOrWhiteSpace(mCustomer.VisitingAddress)) Then
         ' Going through the property setters matters for order: DeliveryZip may fill the city
         ' from the postal register, and the next line then overwrites it with the customer's
         ' visiting city.
         DeliveryName = mCustomer.Name
         DeliveryAddress1 = mCustomer.VisitingAddress
         DeliveryAddress2 = String.Empty
         DeliveryZip = mCustomer.VisitingZip
         DeliveryCity = mCustomer.VisitingCity
         ' When only one phone number is set, that number is used. Two equal numbers, ignoring
         ' spaces at either end, give one, and two different numbers are joined as "telephone,
         ' phone".
         If String.IsNullOrWhiteSpace(mCustomer.Phone) Then
            DeliveryPhone = mCustomer.Telephone
         ElseIf String.IsNullOrWhiteSpace(mCustomer.Telephone) Then
            DeliveryPhone = mCustomer.Phone
         ElseIf mCustomer.Telephone.Trim = mCustomer.Phone.Trim Then
            DeliveryPhone = mCustomer.Telephone
         Else
            DeliveryPhone = String.Format("{0}, {1}", mCustomer.Telephone, mCustomer.Phone)
         End If
      End If

      ValidateMe()
      ' The customer switch marks the order changed even though no property setter on the order
      ' ran.
      SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.Changed)
      MyBase.SetIsChanged(True)
      MyBase.OnPropertyChange(String.Empty)
   End Sub

   Protected Sub EmployeeIdChanged(ByVal sender As Object, ByVal e As PELLANOR.IdChangedEventArgs)
      RaiseEvent EmployeeIsChanged(Me)
      ValidateMe()
      SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.Changed)
      MyBase.SetIsChanged(True)
      MyBase.OnPropertyChange(String.Empty)
      ' Line bindings are refreshed so that columns depending on the employee redraw.
      If Not mOrderLines Is Nothing Then CType(mOrderLines, PELLANOR.ALTALIO.BindingList(Of DRANEVEX.OrderLine)).ResetBindings()
   End Sub

   Protected Sub LinkedIDChanged(ByVal sender As Object, ByVal e As PELLANOR.IdChangedEventArgs)
      ' Shared handler for department, project, location, AcObject, invoiced customer, payment
      ' term, shipping method and SelviFenGroup. A record that implements IActivePassive and is
      ' passive is cleared and refused with a warning.
      If GetType(PELLANOR.IActivePassive).IsAssignableFrom(sender.GetType()) AndAlso DirectCast(sender, PELLANOR.IActivePassive).Status = PELLANOR.ActivePassivEnum.Passiv Then
         CType(sender, PELLANOR.ObjectBase).Clear()
         Throw New WarningException(CType(sender, PELLANOR.ObjectBase).GetClassName() & " er sperret")
      End If
      MyBase.SetIsChanged(True)
      SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.Changed)
      ValidateMe()
   End Sub

   Protected Sub OrderTemplateChanged(ByVal sender As Object, ByVal e As PELLANOR.IdChangedEventArgs)
      ' Each auto-field names an order property, or one level of child property written as
      ' "Parent.Child", and says when and how it is filled whenever a template is chosen.
      If mOrderTemplate.AutoFields.Count > 0 Then

         Dim props As ComponentModel.PropertyDescriptorCollection = ComponentModel.TypeDescriptor.GetProperties(Me)

         For Each aof As OrderTemplateAutoField In mOrderTemplate.AutoFields

            Dim prop As ComponentModel.PropertyDescriptor
            If aof.Field.Contains(".") Then
               Dim fields As String() = aof.Field.Split(New Char() {"."c})
               prop = props.Find(fields(0), True)
               If prop IsNot Nothing Then
                  ' For a dotted name, the child property is wrapped together with its parent
                  ' descriptor so GetValue and SetValue can reach it through this order.
                  prop = New PELLANOR.MyPropertyDescriptor(prop.GetChildProperties().Find(fields(1), True), prop, False)
               End If
            Else
               prop = props.Find(aof.Field, True)
            End If
            If prop IsNot Nothing Then
               ' Empty means the default of the property's type: an empty string for String,
               ' otherwise a new default instance, such as 0 or False.
               Dim emptyF As Object
               If prop.PropertyType Is GetType(String) Then
                  emptyF = String.Empty
               Else
                  emptyF = Activator.CreateInstance(prop.PropertyType)
               End If

               If aof.UpdateCondition = OrderTemplateAutoField.UpdateConditionEnum.Unconditional OrElse (aof.UpdateCondition = OrderTemplateAutoField.UpdateConditionEnum.IsEmpty AndAlso prop.GetValue(Me) = emptyF) Then
                  Select Case aof.UpdateType
                     Case OrderTemplateAutoField.UpdateTypeEnum.SetValue
                        ' A value of "=Name" copies another order property's value, converted from
                        ' its string form, and moves on to the next field.
                        If aof.Value.StartsWith("=") Then
                           Dim pv As ComponentModel.PropertyDescriptor = PELLANOR.ObjectBase.GetItemProperties(Me.GetType()).Find(aof.Value.Substring(1), True)
                           If pv IsNot Nothing Then
                              prop.SetValue(Me, prop.Converter.ConvertFromString(pv.GetValue(Me)))
                              Continue For
                           End If
                        End If
                        ' Other values have their field and date codes replaced, and each literal
                        ' \n becomes a real line break. Values that cannot be converted to the
                        ' property's type are skipped silently.
                        Dim OrderInfoText As String = PELLANOR.Tools.ReplaceFieldAndDateCodes(aof.Value, Me, Now()).Replace("\n", vbNewLine)
                        Try
                           prop.SetValue(Me, prop.Converter.ConvertFromString(OrderInfoText))
                        Catch ex As Exception
                           'Do nothing
                        End Try
                     Case OrderTemplateAutoField.UpdateTypeEnum.AskValue
                        Dim DisplayName As String
                        Dim Format As String
                        ' The question shows the property's ALTALIO name and format when present,
                        ' and otherwise its plain name with no format. The answer is stored, and
                        ' rejected answers are ignored.
                        Dim altalio As PELLANOR.ALTALIOAttribute = prop.Attributes(GetType(PELLANOR.ALTALIOAttribute))
                        If altalio IsNot Nothing Then
                           DisplayName = altalio.Name
                           Format = altalio.Format
                        Else
                           DisplayName = prop.Name
                           Format = String.Empty
                        End If
                        Dim vwea As New PELLANOR.ValueWantedEventArgs(DisplayName, prop.GetValue(Me), prop.PropertyType, Format)
                        PELLANOR.UserInput.RaiseValueWanted(Me, vwea)
                        Try
                           prop.SetValue(Me, vwea.value)
                        Catch ex As Exception
                           'Do nothing
                        End Try
                     Case OrderTemplateAutoField.UpdateTypeEnum.AddValue, OrderTemplateAutoField.UpdateTypeEnum.AddValueOnNewLine
                        ' Appending works only on String properties, and other types are passed
                        ' over. The added text is built the same way as for SetValue.
                        If prop.PropertyType Is GetType(String) Then
                           Dim AddString As String
                           If aof.Value.StartsWith("=") Then
                              Dim pv As ComponentModel.PropertyDescriptor = PELLANOR.ObjectBase.GetItemProperties(Me.GetType()).Find(aof.Value.Substring(1), True)
                              If pv IsNot Nothing Then
                                 AddString = pv.GetValue(Me).ToString
                              Else
                                 Continue For
                              End If
                           Else
                              AddString = PELLANOR.Tools.ReplaceFieldAndDateCodes(aof.Value, Me, Now()).Replace("\n", vbNewLine)
                           End If

                           ' With AddValueOnNewLine, a line break goes first only when the current
                           ' text is not blank and does not already end in one. "Porch" plus "Ring
                           ' bell" becomes "Porch", a line break, then "Ring bell".
                           If aof.UpdateType = OrderTemplateAutoField.UpdateTypeEnum.AddValueOnNewLine AndAlso Not String.IsNullOrWhiteSpace(prop.GetValue(Me)) AndAlso Not (prop.GetValue(Me).ToString.EndsWith(vbNewLine)) Then
                              AddString = vbNewLine & AddString
                           End If

                           Try
                              prop.SetValue(Me, prop.GetValue(Me) & AddString)
                           Catch ex As Exception
                              'Do nothing
                           End Try
                        End If
                  End Select
               End If
            End If
         Next
      End If

      ' At this point the flag still belongs to the template being left. When that template had
      ' SetDateOnExit, the order and all line dates move to now, and the flag is then taken from
      ' the new template.
      If mOrderTemplateSetDateOnExit Then
         mOrderDate = Now
         For Each ol In OrderLines
            ol.OrderLineDate = Now()
         Next
      End If
      mOrderTemplateSetDateOnExit = OrderTemplate.SetDateOnExit

      ' Serial numbers are revalidated, as in SetOrderType, before the order is revalidated and
      ' the change announced.
      For Each ol In OrderLines
         For Each sn As SerialNumber In ol.SerialNumbers
            sn.ValidateMe()
         Next
      Next
      MyBase.SetIsChanged(True)
      SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.Changed)
      ValidateMe()

      RaiseEvent OrderTemplateIsChanged(Me)
   End Sub

   Protected Sub ChildrenIsChanged(ByVal sender As Object, ByVal e As PELLANOR.IsChangedChangedEventArgs)
      ' OR-ing with the current state lets a changed line mark the order changed, but never lets a
      ' line clear it.
      MyBase.SetIsChanged(e.NewState Or IsChanged)
   End Sub

   Protected Sub ChildrenIsValid(ByVal sender As Object, ByVal e As PELLANOR.IsValidChangedEventArgs)
      ValidateMe()
   End Sub

   Protected Sub OrderLineDeleted(ByVal sender As Object, ByVal e As PellaNor.ItemDeletedEventArgs)
      Dim ol As OrderLine = sender
      ' Unless logging is suppressed, a deleted line that was on a picking list is kept as a clone
      ' for later reporting.
      If Not e.DoNotLog AndAlso ol.PickingListCount <> 0 Then
         DeletedPickedLines.Add(ol.Clone)
      End If

      ' Loyalty is removed unless DoNotLog is set and the line is not among the list's deleted
      ' items. Combos are then recalculated for the line's article, so a set that lost a unit can
      ' drop its discount line.
      If Not e.DoNotLog OrElse OrderLines.DeletedItems.Contains(ol) Then
         ol.DeleteLoyalty()
      End If
      RecalculateComboDiscounts(ol.Article.ID)
      RaiseEvent LineDeleted(sender, e)
   End Sub

   Protected Sub OrderLinesChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ListChangedEventArgs)
      ValidateMe()
      ' Fully delivered means every line's Count equals its Delivered. An empty list therefore
      ' counts as fully delivered.
      mAllDelivered = True
      For Each ol As OrderLine In OrderLines
         If ol.Count <> ol.Delivered Then mAllDelivered = False : Exit For
      Next
      ' The stock flags are recomputed only if someone has already read them, so lists that nobody
      ' checks never pay for stock lookups.
      If mAllInStock.HasValue Then
         'Oppdater lager
         RefreshAllInStock()
      End If
      If mAllInStockCurrentLocation.HasValue Then
         'Oppdater lager
         RefreshAllInStockCurrentLocation()
      End If
      SetIsChanged(True)
      SetObjectState(PELLANOR.IObjectBase.ObjectStateEnum.Changed)
      OnPropertyChange(String.Empty)
   End Sub

   Private Sub RefreshAllInStock()
      ' Only lines with a positive count and stock control are checked. The check fails when a
      ' single line exceeds its stock, or when several lines for the same article and size/colour
      ' together exceed it.
      mAllInStock = True
      Dim Articles As New Dictionary(Of Integer, Dictionary(Of Integer, Decimal))
      For Each ol As OrderLine In OrderLines
         If ol.Count > 0 AndAlso ol.Article.StockControl Then
            If ol.Count > ol.Stock Then
               mAllInStock = False
               Return
            Else
               Dim SizeColors As Dictionary(Of Integer, Decimal)
               If Articles.TryGetValue(ol.Article.ID, SizeColors) Then
                  If SizeColors.ContainsKey(ol.SizeColor.ID) Then
                     SizeColors(ol.SizeColor.ID) -= ol.Count
                  Else
                     ' A bucket starts from the stock reported by the first line for that article
                     ' and size/colour. Lines of 3 and 4 against a stock of 5 leave 2 and then -2,
                     ' so the check fails.
                     SizeColors(ol.SizeColor.ID) = ol.Stock - ol.Count
                  End If
               Else
                  SizeColors = New Dictionary(Of Integer, Decimal)
                  SizeColors.Add(ol.SizeColor.ID, ol.Stock - ol.Count)
                  Articles(ol.Article.ID) = SizeColors
               End If

               If SizeColors(ol.SizeColor.ID) < 0 Then
                  mAllInStock = False
                  Return
               End If
            End If
         End If
      Next
   End Sub

   Private Sub RefreshAllInStockCurrentLocation()
      ' Same accumulation as RefreshAllInStock, but measured against each line's
      ' StockCurrentLocation.
      mAllInStockCurrentLocation = True
      Dim Articles As New Dictionary(Of Integer, Dictionary(Of Integer, Decimal))
      For Each ol As OrderLine In OrderLines
         If ol.Count > 0 AndAlso ol.Article.StockControl Then
            If ol.Count > ol.StockCurrentLocation Then
               mAllInStockCurrentLocation = False
               Return
            Else
               Dim SizeColors As Dictionary(Of Integer, Decimal)
               If Articles.TryGetValue(ol.Article.ID, SizeColors) Then
                  If SizeColors.ContainsKey(ol.SizeColor.ID) Then
                     SizeColors(ol.SizeColor.ID) -= ol.Count
                  Else
                     SizeColors(ol.SizeColor.ID) = ol.StockCurrentLocation - ol.Count
                  End If
               Else
                  SizeColors = New Dictionary(Of Integer, Decimal)
                  SizeColors.Add(ol.SizeColor.ID, ol.StockCurrentLocation - ol.Count)
                  Articles(ol.Article.ID) = SizeColors
               End If

               If SizeColors(ol.SizeColor.ID) < 0 Then
                  mAllInStockCurrentLocation = False
                  Return
               End If
            End If
         End If
      Next
   End Sub


#End Region

#Region "Public stuff"
   ''' <summary>
   ''' Each block sets or removes one key in mRules. Apart from this, the rules read Customer and
   ''' OrderTemplate, which load them on first use. CheckRules then derives Error and IsValid from
   ''' what is left.
   ''' </summary>
   Protected Sub ValidateMe()
      ' The validation logic:
      If mCustomerID = 0 Then
         ' With no stored customer ID, a linked customer object that has a positive ID still
         ' satisfies the rule.
         If mCustomer Is Nothing OrElse mCustomer.ID = 0 Then
            mRules.Item("Customer") = "Du må velge kunde."
         Else
            mRules.Remove("Customer")
         End If
      Else
         mRules.Remove("Customer")
      End If

      ' A blocked customer stops every order except Cash, Webshop and credit orders that already
      ' have an invoice number.
      If mOrderType <> OrderType.Cash AndAlso mOrderType <> OrderType.Webshop AndAlso (mOrderType <> OrderType.Credit OrElse mInvoiceNo <= 0) AndAlso Customer.Status = PELLANOR.ActivePassivEnum.Passiv Then
         mRules.Item("CustomerBlocked") = "Kan ikke lagre ordre på sperret kunde."
      Else
         mRules.Remove("CustomerBlocked")
      End If

      ' For an uninvoiced credit order, the EHF setting of the invoice customer applies when there
      ' is one, otherwise the customer's own. EHF then requires YourRef to be filled in.
      If mOrderType = OrderType.Credit AndAlso mInvoiceNo = 0 AndAlso
         If(Customer.InvoiceCustomer.ID > 0, Customer.InvoiceCustomer.EHFInvoice, Customer.EHFInvoice) AndAlso
         String.IsNullOrEmpty(mYourRef) Then
         mRules.Item("EHFYourRef") = "Du må angi deres ref, fordi kunden ønsker EHF-Faktura"
      Else
         mRules.Remove("EHFYourRef")
      End If

      If mEmployeeID = 0 Then
         If mEmployee Is Nothing OrElse mEmployee.ID = 0 Then
            mRules.Item("Employee") = "Du må angi medarbeider."
         Else
            mRules.Remove("Employee")
         End If
      Else
         mRules.Remove("Employee")
      End If

      ' Only an existing but empty line list fails this rule. A list that has not been loaded is
      ' not counted as empty.
      If Not mOrderLines Is Nothing AndAlso mOrderLines.Count = 0 Then
         mRules.Item("OrderLines") = "Ordren har ingen linjer."
      Else
         mRules.Remove("OrderLines")
      End If


      ' For uninvoiced credit orders on an invoiceable template, a cash-on-delivery payment term
      ' blocks the save. Short-circuit evaluation reaches the OrderTemplate getter only in that
      ' case, so mOrderTemplate exists before the next rule reads it directly.
      If mOrderType = OrderType.Credit AndAlso mInvoiceNo = 0 AndAlso OrderTemplate.CanBeInvoiced AndAlso GetCurrentPaymentTerm.IsCOD Then
         mRules.Item("COD") = "Denne kunden kan bare gjøre opp kontant."
      Else
         mRules.Remove("COD")
      End If

      If mOrderType = OrderType.Credit AndAlso mInvoiceNo = 0 AndAlso
         (mOrderTemplate.CanBeInvoiced OrElse mOrderTemplate.AffectsCreditLimit) AndAlso
         Customer.CreditLimit > 0 Then
         ' The balance of the customer's other orders plus this order's amount must stay within
         ' the limit. A limit of 10000, a balance of 8000 and an amount of 2500 fail by 500. A
         ' limit of 0 disables the check.
         Dim Remaining As Decimal = DRANEVEX.Customer.GetBalanceOfOrders(Customer.ID, ID)

         If Remaining + Amount > Customer.CreditLimit Then
            mRules.Item("CreditLimit") = "Kan ikke lagre ordre som gjør at kunden overstiger kredittgrensen på " & Customer.CreditLimit & " med " & (Remaining + Amount - Customer.CreditLimit)
         Else
            mRules.Remove("CreditLimit")
         End If
      Else
         mRules.Remove("CreditLimit")
      End If

      If mOrderLines IsNot Nothing AndAlso Not mOrderLines.IsValid Then
         Dim el As New List(Of String)
         ' Each invalid line contributes one entry, numbered from 1 in list order, with its own
         ' line breaks replaced by commas.
         For i As Integer = 0 To mOrderLines.Count - 1
            If Not mOrderLines(i).IsValid Then
               el.Add("Ordrelinje " & (i + 1) & ": " & mOrderLines(i).Error.Replace(ControlChars.CrLf, ", "))
            End If
         Next
         If el.Count > 0 Then
            mRules.Item("OrderLineErrors") = Join(el.ToArray, ControlChars.CrLf)
         Else
            mRules.Remove("OrderLineErrors")
         End If
      Else
         mRules.Remove("OrderLineErrors")
      End If

      CheckRules()
   End Sub

   Private Sub CheckRules()
      ' Error is announced only when its text really changes, while IsValid is set on every call.
      If mRules.Count > 0 Then
         Dim msgr(mRules.Count - 1) As String
         mRules.Values.CopyTo(msgr, 0)
         Dim msg As String = Join(msgr, ControlChars.CrLf)
         If mError <> msg Then
            mError = msg
            OnPropertyChange("Error")
         End If
         SetIsValid(False)
      Else
         If mError <> String.Empty Then
            mError = String.Empty
            OnPropertyChange("Error")
         End If
         SetIsValid(True)
      End If
   End Sub

   Public ReadOnly Property [Error]() As String Implements IDataErrorInfo.Error
      Get
         Return mError
      End Get
   End Property

   Public ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
      Get
         ' No per-column messages are given. Every failing rule is reported through Error.
         Return String.Empty
      End Get
   End Property

   Public Sub AddOrderLine(ByVal ArticleNo As String)
      ' Convenience overloads. The defaults are count 1, the order's employee, no fixed net price,
      ' and no preset size/colour or location.
      AddOrderLine(ArticleNo, 1)
   End Sub

   Public Sub AddOrderLine(ByVal ArticleNo As String, ByVal Count As Decimal)
      AddOrderLine(ArticleNo, Count, ISNullID(mEmployee, mEmployeeID), Nothing, 0, 0)
   End Sub

   Public Sub AddOrderLine(ByVal ArticleNo As String, ByVal Count As Decimal, ByVal EmployeeID As Integer)
      AddOrderLine(ArticleNo, Count, EmployeeID, Nothing, 0, 0)
   End Sub

   Public Sub AddOrderLine(ByVal ArticleNo As String, ByVal Count As Decimal, ByVal EmployeeID As Integer, ByVal NetPrice As Decimal?)
      AddOrderLine(ArticleNo, Count, EmployeeID, NetPrice, 0, 0)
   End Sub

   Public Sub AddOrderLine(ByVal ArticleNo As String, ByVal Count As Decimal, ByVal EmployeeID As Integer, ByVal NetPrice As Decimal?, ByVal SizeColorId As Integer, LocationId As Integer)
      Dim line As New OrderLine(Me)


      ' With no net price given, the line asks the UI for its price through PriceWanted. With a
      ' preset size/colour, SetSizeColor answers the line's request instead of the UI.
      If Not NetPrice.HasValue Then
         AddHandler line.PriceWanted, AddressOf onPriceWanted
      End If
      AddHandler line.CostWanted, AddressOf OnCostWanted
      AddHandler line.ChooseArticle, AddressOf onChooseArticle
      AddHandler line.SerialNumbersWanted, AddressOf OnSerialNumbersWanted
      AddHandler line.CountWanted, AddressOf onCountWanted
      AddHandler line.CreateArticleNotFound, AddressOf onCreateArticleNotFound
      If SizeColorId <> 0 Then
         mSizeColorToSet = SizeColorId
         AddHandler line.ChooseSizeColor, AddressOf SetSizeColor
      Else
         AddHandler line.ChooseSizeColor, AddressOf OnChooseSizeColor
      End If
      Try
         ' Setting ArticleNo is what sets off the line's requests. A CancelException from any of
         ' them abandons the line quietly without adding it, and other errors propagate.
         line.ArticleNo = ArticleNo
      Catch ex As Exception
         If TypeOf ex Is PellaNor.CancelException Then
            Exit Sub
         Else
            Throw
         End If
      End Try

      If EmployeeID <> ISNullID(mEmployee, mEmployeeID) Then
         line.Employee.ID = EmployeeID
      End If

      If LocationId <> 0 Then
         line.Location.ID = LocationId
      End If

      ' A count of 0 after the article is set means none was filled in during the article lookup,
      ' so the requested count is applied here and merging is tried first.
      If line.Count = 0 Then

         If NetPrice.HasValue Then line.SetNetPrice(NetPrice, OLPriceType.Unknown)
         ' Merging is skipped when it has been switched off, for employees whose DenyDelete is
         ' DeniedButLast, for loyalty-program articles, and for non-positive counts. An equal
         ' existing line then just gets the extra count.
         If Not mDoNotMergeLines AndAlso mEmployee.DenyDelete <> DenyDeleteEnum.DeniedButLast AndAlso line.Article.LoyaltyProgramId = 0 AndAlso Count > 0 Then
            For Each l As OrderLine In OrderLines
               If l.EqualsOrderline(line) Then
                  l.Count += Count
                  line = Nothing
                  Return
               End If
            Next
         End If
         ' The line joins the list before its count and net price are set, so those changes go
         ' through the line's normal handling as a list member.
         OrderLines.Add(line)
         line.SetCount(Count, True)
         If NetPrice.HasValue Then line.NetPrice = NetPrice
      Else
         ' A line that already has a count is added as it is, without merging.
         If NetPrice.HasValue Then line.NetPrice = NetPrice
         OrderLines.Add(line)
      End If
   End Sub
#End Region

#Region "Initialization, Fetch, Save and Delete"
   Protected Overrides Sub InitMe()
      ' Defaults for a new order. The order date is now, the delivery date is now only when
      ' SharedInitInvoiceDate is set, and the order starts invalid with a prompt until ValidateMe
      ' runs.
      mSqlId = "OrderID"

      mExternalLoyalty = String.Empty
      mReference = String.Empty
      mYourRef = String.Empty
      mRecieptText = String.Empty
      mKidCode = String.Empty
      mOrderDate = Date.Now
      nOrderDate = mOrderDate
      If Setup.SharedInitInvoiceDate Then
         mDeliveryDate = Date.Now
      Else
         mDeliveryDate = Nothing
      End If
      mDueDate = Nothing

      mInfo = String.Empty
      mCurrencyISO = String.Empty
      mPLInfo = String.Empty
      mDeliveryName = String.Empty
      mDeliveryAddress1 = String.Empty
      mDeliveryAddress2 = String.Empty
      mDeliveryZip = String.Empty
      mDeliveryCity = String.Empty
      mExternalRef = String.Empty
      mDeliveryPhone = String.Empty
      mNoOfInvoices = -1

      mError = "Dette er en ny ordre." & Chr(13) & Chr(10) & "Du må angi kunde og medarbeider og legge til noen linjer"
      mIsValid = False
   End Sub

   Protected Overrides Sub ClearMe()

      ' Clears the order in place. Linked objects keep their instances and handlers, but are
      ' emptied and their ID fields zeroed.
      If Not mDeletedPickedLines Is Nothing Then mDeletedPickedLines.Clear()
      ' Clear references to dependent objects
      If mOrderLines IsNot Nothing Then
         ' Loyalty is cleared on deleted and current lines alike before the list is emptied, so no
         ' line keeps loyalty state from the cleared order.
         For Each ol In mOrderLines.DeletedItems
            ol.ClearLoyalty()
         Next
         For Each ol In mOrderLines
            ol.ClearLoyalty()
         Next
         mOrderLines.Clear()
      End If

      If mCashPayments IsNot Nothing Then mCashPayments.Clear()

      If mEmployee IsNot Nothing Then mEmployee.Clear()
      If mCustomer IsNot Nothing Then mCustomer.Clear()
      If mLocation IsNot Nothing Then mLocation.Clear()
      If mDepartment IsNot Nothing Then mDepartment.Clear()
      If mProject IsNot Nothing Then mProject.Clear()
      If mOrderTemplate IsNot Nothing Then mOrderTemplate.Clear()
      If mAcObject IsNot Nothing Then mAcObject.Clear()
      If mPaymentTerm IsNot Nothing Then mPaymentTerm.Clear()
      If mShippingMethod IsNot Nothing Then mShippingMethod.Clear()
      If mInvoicedCustomer IsNot Nothing Then mInvoicedCustomer.Clear()
      If mSelviFenGroup IsNot Nothing Then mSelviFenGroup.Clear()
      mSelviFenGroupID = 0
      mInvoicedCustomerID = 0
      mPaymentTermId = 0
      mShippingMethodId = 0
      mNotGroupInvoice = False

      mDeliveryName = String.Empty
      mDeliveryAddress1 = String.Empty
      mExternalLoyalty = String.Empty
      mDeliveryAddress2 = String.Empty
      mDeliveryZip = String.Empty
      mDeliveryCity = String.Empty
      mOrderTemplateID = 0
      mLocationID = 0
      mAcObjectID = 0
      mExcludeReminders = False
      mIndexGroup = 0
      mIndexStart = 0
      mIndexStop = 0
      mAllDelivered = False
      mAllInStock = Nothing
      mAllInStockCurrentLocation = Nothing
      mFactoring = False
      mTaxExemption = False
      mNoOfCust = 0
      mInvoiceFeeAmount = 0
      mInvoiceFeeVat = 0
      mNoOfInvoices = -1

      mProjectID = 0
      mDepartmentID = 0
      mPLInfo = String.Empty
      mOrderType = DRANEVEX.OrderType.None
      mAccountingJournalNo = 0
      mInvoiceNo = 0
      mInfo = String.Empty
      mReference = String.Empty
      mYourRef = String.Empty
      mKidCode = String.Empty
      mOrderDate = Date.Now
      nOrderDate = mOrderDate
      If Setup.SharedInitInvoiceDate Then
         mDeliveryDate = Date.Now
      Else
         mDeliveryDate = Nothing
      End If
      mDeliveryPhone = String.Empty
      mExternalRef = String.Empty
      mDueDate = Nothing
      mInvoiceDate = Nothing
      mAlternativeTax = False
      mRecieptText = String.Empty
      mUseAlternativePrice = False
      mCurrencyID = 0
      mCurrencyISO = String.Empty
      mExchangeRate = 0
      mExchangeUnit = 0

      mError = "Dette er en ny ordre." & Chr(13) & Chr(10) & "Du må angi kunde og medarbeider og legge til noen linjer"
      mIsValid = False
      ' The order ends invalid with the new-order prompt, and the combo-discount data is flagged
      ' to be refreshed.
      ComboDiscount.SetToRefresh()
   End Sub

   Protected Sub NewOrderLineAdded(ByVal sender As Object, ByVal e As Object)
      ' Lines added through the list itself, for example by AddNew in RecalculateComboDiscounts,
      ' receive the same request hooks as lines built in AddOrderLine.
      Dim OrderLine As OrderLine = CType(e, OrderLine)

      AddHandler OrderLine.SerialNumbersWanted, AddressOf OnSerialNumbersWanted
      AddHandler OrderLine.ChooseArticle, AddressOf onChooseArticle

      AddHandler OrderLine.CostWanted, AddressOf OnCostWanted
      AddHandler OrderLine.PriceWanted, AddressOf onPriceWanted
      AddHandler OrderLine.ChooseSizeColor, AddressOf OnChooseSizeColor
      AddHandler OrderLine.CountWanted, AddressOf onCountWanted
      AddHandler OrderLine.CreateArticleNotFound, AddressOf onCreateArticleNotFound
   End Sub

   Protected Sub HookOrderLineEvents()
      If mOrderLines IsNot Nothing Then
         ' Called after FetchMe refills the list, because the refilled line objects carry no
         ' handlers yet.
         For Each OrderLine As OrderLine In mOrderLines
            AddHandler OrderLine.SerialNumbersWanted, AddressOf OnSerialNumbersWanted
            AddHandler OrderLine.ChooseArticle, AddressOf onChooseArticle
            AddHandler OrderLine.CostWanted, AddressOf OnCostWanted
            AddHandler OrderLine.PriceWanted, AddressOf onPriceWanted
            AddHandler OrderLine.ChooseSizeColor, AddressOf OnChooseSizeColor
            AddHandler OrderLine.CountWanted, AddressOf onCountWanted
            AddHandler OrderLine.CreateArticleNotFound, AddressOf onCreateArticleNotFound
         Next
      End If
   End Sub

   Public Sub OnChooseSizeColor(ByVal sender As Object, ByVal e As ChooseSizeColorEventArgs)
      ' The UI answers first. Any extra size/colour choices it returns become one new line each,
      ' with SetSizeColor supplying each ID so the UI is not asked again.
      RaiseEvent ChooseSizeColor(sender, e)

      If e.AdditionalSizeColors IsNot Nothing AndAlso e.AdditionalSizeColors.Count > 0 Then
         For Each item As SizeColorCount In e.AdditionalSizeColors
            Dim line As New OrderLine(Me)
            AddHandler line.SerialNumbersWanted, AddressOf OnSerialNumbersWanted
            AddHandler line.ChooseArticle, AddressOf onChooseArticle
            AddHandler line.CostWanted, AddressOf OnCostWanted
            AddHandler line.PriceWanted, AddressOf onPriceWanted
            AddHandler line.CountWanted, AddressOf onCountWanted
            AddHandler line.ChooseSizeColor, AddressOf SetSizeColor
            AddHandler line.CreateArticleNotFound, AddressOf onCreateArticleNotFound
            ' The ID is set before ArticleNo because setting the article is what triggers the
            ' line's size/colour request. These extra lines are added without the merge check in
            ' AddOrderLine.
            mSizeColorToSet = item.SizeColor.ID
            line.ArticleNo = e.Article.ArticleNo
            line.Count = item.Count
            OrderLines.Add(line)
         Next
      End If
   End Sub

   Public Sub SetSizeColor(ByVal sender As Object, ByVal e As ChooseSizeColorEventArgs)
      e.SizeColorID = mSizeColorToSet
   End Sub

   Public Sub OnSerialNumbersWanted(ByVal sender As Object)
      RaiseEvent SerialNumbersWanted(sender)
   End Sub

   Public Sub CopyFields(ByVal o As Order)
      ' Copies header fields from another order. Where this order has already created a linked
      ' object, its ID is changed, which fires that object's IdChanged handler, including
      ' CustomerIdChanged with its blocked-customer check. Otherwise only the ID field is copied.
      mDeliveryName = o.mDeliveryName
      mDeliveryAddress1 = o.mDeliveryAddress1
      mDeliveryAddress2 = o.mDeliveryAddress2
      mDeliveryZip = o.mDeliveryZip
      mDeliveryCity = o.mDeliveryCity
      mTaxExemption = o.mTaxExemption
      mDeliveryPhone = o.mDeliveryPhone
      mAlternativeTax = o.mAlternativeTax
      mExcludeReminders = o.ExcludeReminders
      If mPaymentTerm Is Nothing Then
         mPaymentTermId = ISNullID(o.mPaymentTerm, o.mPaymentTermId)
      Else
         mPaymentTerm.ID = ISNullID(o.PaymentTerm, o.mPaymentTermId)
      End If
      mNotGroupInvoice = o.NotGroupInvoice
      If mCustomer Is Nothing Then
         mCustomerID = ISNullID(o.mCustomer, o.mCustomerID)
      Else
         mCustomer.ID = ISNullID(o.mCustomer, o.mCustomerID)
      End If
      If mSelviFenGroup Is Nothing Then
         mSelviFenGroupID = ISNullID(o.mSelviFenGroup, o.mSelviFenGroupID)
      Else
         mSelviFenGroup.ID = ISNullID(o.mSelviFenGroup, o.mSelviFenGroupID)
      End If
      mDeliveryDate = o.mDeliveryDate
      If mDepartment Is Nothing Then
         mDepartmentID = ISNullID(o.mDepartment, o.mDepartmentID)
      Else
         mDepartment.ID = ISNullID(o.mDepartment, o.mDepartmentID)
      End If
      If mAcObject Is Nothing Then
         mAcObjectID = ISNullID(o.mAcObject, o.mAcObjectID)
      Else
         mAcObject.ID = ISNullID(o.mAcObject, o.mAcObjectID)
      End If
      mDoNotCheckComboDiscounts = o.mDoNotCheckComboDiscounts
      mDueDate = o.mDueDate
      mDoNotMergeLines = o.mDoNotMergeLines
      If mEmployee Is Nothing Then
         mEmployeeID = ISNullID(o.mEmployee, o.mEmployeeID)
      Else
         mEmployee.ID = ISNullID(o.mEmployee, o.mEmployeeID)
      End If
      mIndexGroup = o.mIndexGroup
      mPLInfo = o.mPLInfo
      mIndexStart = o.mIndexStart
      mIndexStop = o.mIndexStop
      mNoOfCust = o.mNoOfCust
      mExternalRef = o.mExternalRef
      mInfo = o.mInfo
      mInvoiceDate = o.mInvoiceDate
      mInvoiceFeeAmount = o.mInvoiceFeeAmount
      mInvoiceFeeVat = o.mInvoiceFeeVat
      If mLocation Is Nothing Then
         mLocationID = ISNullID(o.mLocation, o.mLocationID)
      Else
         mLocation.ID = ISNullID(o.mLocation, o.mLocationID)
      End If
      mNoOfInvoices = o.mNoOfInvoices
      mOrderDate = o.mOrderDate
      nOrderDate = o.nOrderDate
      If mOrderTemplate Is Nothing Then
         mOrderTemplateID = ISNullID(o.mOrderTemplate, o.mOrderTemplateID)
      Else
         mOrderTemplate.ID = ISNullID(o.mOrderTemplate, o.mOrderTemplateID)
         mOrderTemplateAffectsAvailability = o.mOrderTemplateAffectsAvailability
      End If
      mOrderType = o.mOrderType
      If mProject Is Nothing Then
         mProjectID = ISNullID(o.mProject, o.mProjectID)
      Else
         mProject.ID = ISNullID(o.mProject, o.mProjectID)
      End If
      If mShippingMethod Is Nothing Then
         mShippingMethodId = ISNullID(o.mShippingMethod, o.mShippingMethodId)
      Else
         mShippingMethod.ID = ISNullID(o.mShippingMethod, o.mShippingMethodId)
      End If
      mReference = o.mReference
      mUseAlternativePrice = o.mUseAlternativePrice
      mYourRef = o.mYourRef
      MyBase.OnPropertyChange(String.Empty)
   End Sub

   Public Function Clone(ByVal IncludeLines As Boolean) As Order
      ' Builds a new unsaved order with the same header values. Linked records are copied by ID
      ' only and load lazily in the clone. The order ID, invoice number, currency and payments are
      ' not carried over.
      Dim o As New Order
      o.mDeliveryName = Me.mDeliveryName
      o.mDeliveryAddress1 = Me.mDeliveryAddress1
      o.mDeliveryAddress2 = Me.mDeliveryAddress2
      o.mTaxExemption = Me.mTaxExemption
      o.mDeliveryZip = Me.mDeliveryZip
      o.mDeliveryCity = Me.mDeliveryCity
      o.mDeliveryPhone = Me.mDeliveryPhone
      o.mExcludeReminders = Me.mExcludeReminders
      o.mAlternativeTax = Me.mAlternativeTax
      o.mExternalRef = Me.mExternalRef
      o.mCustomerID = ISNullID(mCustomer, mCustomerID)
      o.mPaymentTermId = ISNullID(mPaymentTerm, mPaymentTermId)
      o.mNotGroupInvoice = Me.mNotGroupInvoice
      o.mSelviFenGroupID = ISNullID(Me.mSelviFenGroup, Me.mSelviFenGroupID)
      o.mDeliveryDate = Me.mDeliveryDate
      o.mDepartmentID = ISNullID(mDepartment, mDepartmentID)
      o.mAcObjectID = ISNullID(mAcObject, mAcObjectID)
      o.mShippingMethodId = ISNullID(mShippingMethod, mShippingMethodId)
      o.mDoNotCheckComboDiscounts = mDoNotCheckComboDiscounts
      o.mDueDate = mDueDate
      o.mDoNotMergeLines = mDoNotMergeLines
      o.mEmployeeID = ISNullID(mEmployee, mEmployeeID)
      o.mIndexGroup = mIndexGroup
      o.mPLInfo = mPLInfo
      o.mIndexStart = mIndexStart
      o.mIndexStop = mIndexStop
      o.mInfo = mInfo
      o.mNoOfCust = mNoOfCust
      o.mInvoiceDate = mInvoiceDate
      o.mInvoiceFeeAmount = mInvoiceFeeAmount
      o.mInvoiceFeeVat = mInvoiceFeeVat
      o.mLocationID = ISNullID(mLocation, mLocationID)
      o.mNoOfInvoices = mNoOfInvoices
      o.mOrderDate = mOrderDate
      o.nOrderDate = nOrderDate
      o.mOrderTemplateID = ISNullID(mOrderTemplate, mOrderTemplateID)
      o.mOrderType = mOrderType
      o.mProjectID = ISNullID(mProject, mProjectID)
      o.mReference = mReference
      o.mUseAlternativePrice = mUseAlternativePrice
      o.mYourRef = mYourRef
      If IncludeLines Then
         Dim ol As OrderLine
         ' Each cloned line is re-parented to the new order before being added to its list.
         For Each l As OrderLine In OrderLines
            ol = l.Clone
            ol.SetParent(o)
            o.OrderLines.Add(ol)
         Next
      End If
      Return o
   End Function

   Public Overrides Sub MakeCopy()
      ' Lines and payments are told to become copies first, and then the order itself.
      For Each line As OrderLine In OrderLines
         line.MakeCopy()
      Next

      For Each cp As CashPayment In CashPayments
         cp.MakeCopy()
      Next
      MyBase.MakeCopy()
   End Sub

   Public Overrides Sub ResetSqlConnection()
      ' Passes the connection reset down to lines and payments before resetting the order's own
      ' connection.
      For Each line As OrderLine In OrderLines
         line.ResetSqlConnection()
      Next

      For Each cp As CashPayment In CashPayments
         cp.ResetSqlConnection()
      Next
      MyBase.ResetSqlConnection()
   End Sub

   Public Sub Copy()
      ' Turns this order into a new unsaved one in place. Lines are unprotected and made copies,
      ' while payments, invoicing data, receipt text and the ID are cleared, and the dates start
      ' over at now.
      For Each line As OrderLine In OrderLines
         line.SetProtected(False)
         line.MakeCopy()
      Next

      If mCashPayments IsNot Nothing Then mCashPayments.Clear()

      If mInvoicedCustomer IsNot Nothing Then mInvoicedCustomer.clear()
      mInvoicedCustomerID = 0
      mRecieptText = String.Empty
      mAccountingJournalNo = 0
      mKidCode = String.Empty
      mRefundNote = False

      mID = 0
      mInvoiceNo = 0
      mInvoiceDate = Nothing
      mDueDate = Nothing
      mOrderDate = Date.Now
      nOrderDate = mOrderDate
   End Sub

   Public Sub Credit()
      ' Turns this order into a new unsaved credit in place. Each line is credited, a Cash order
      ' becomes OrderType.None, and the invoice fee changes sign, so 50 becomes -50.
      Dim OrderLine As OrderLine
      For Each OrderLine In OrderLines
         OrderLine.SetProtected(False)
         OrderLine.Credit()
      Next

      If mCashPayments IsNot Nothing Then mCashPayments.Clear()

      If mInvoicedCustomer IsNot Nothing Then mInvoicedCustomer.clear()
      mInvoicedCustomerID = 0
      mRecieptText = String.Empty
      mAccountingJournalNo = 0
      mKidCode = String.Empty
      mRefundNote = False

      mID = 0
      If mOrderType = OrderType.Cash Then
         mOrderType = OrderType.None
      End If
      mInvoiceFeeAmount *= (-1)
      mInvoiceNo = 0
      mInvoiceDate = Nothing
      mDueDate = Nothing
      mOrderDate = Date.Now
      nOrderDate = mOrderDate
      OnPropertyChange(String.Empty)
   End Sub


   Public Sub onChooseArticle(ByVal sender As Object, ByVal e As ChooseArticleEventArgs)
      RaiseEvent ChooseArticle(sender, e)
   End Sub

   Public Sub onPriceWanted(ByVal sender As Object, ByVal e As PriceWantedEventArgs)
      RaiseEvent PriceWanted(sender, e)
   End Sub

   Public Sub OnCostWanted(ByVal sender As Object, ByVal e As CostWantedEventArgs)
      RaiseEvent CostWanted(sender, e)
   End Sub

   Public Sub onCountWanted(ByVal sender As Object, ByVal e As CountWantedEventArgs)
      RaiseEvent CountWanted(sender, e)
   End Sub

   Public Sub onLoyaltyCardNoWanted(ByVal sender As Object, ByVal e As LoyaltyCardNoWantedEventArgs)
      RaiseEvent LoyaltyCardNoWanted(sender, e)
   End Sub

   Public Sub onCreateArticleNotFound(ByVal sender As Object, ByVal e As CreateArticleEventArgs)
      RaiseEvent CreateArticleNotFound(sender, e)
   End Sub

#End Region

#Region "Hentemetoder"

   Private Sub ReloadDiscounts()
      ' The discounts loaded are still valid and belong to this customer or its group, or to
      ' nobody. GetCustomerDiscount takes the first match, so the ORDER BY sets the priority:
      ' article before article groups and manufacturer, customer-specific before general, then
      ' price type and discount.
      If mCustomerDiscounts Is Nothing Then mCustomerDiscounts = New PELLANOR.SmartList(Of CustomerDiscount)
      If Setup.SharedIncludeInvoiceCustomerDiscount AndAlso Customer.InvoiceCustomer.ID > 0 Then
         ' With SharedIncludeInvoiceCustomerDiscount set and an invoice customer present, both
         ' customers' discounts and groups are included. The CASE expressions rank
         ' customer-specific rows first without favouring either customer ID.
         mCustomerDiscounts.Fill("(ValidUntil is null or ValidUntil>getdate()) and " & _
            "(CustomerGroupID is null or CustomerGroupID in (" & Customer.CustomerGroup.ID & "," & Customer.InvoiceCustomer.CustomerGroup.ID & "))" & _
            " and (CustomerID is null or CustomerID in (" & Customer.ID & "," & Customer.InvoiceCustomer.ID & ")) order by ArticleID desc, ArticleGroup2ID desc, ArticleGroupID desc, ManufacturerId desc, " & _
            "case when customerid is null then null else 1 end desc, " & _
            "case when CustomerGroupID is null then null else 1 end desc, PriceType desc, Discount desc")
      Else
         mCustomerDiscounts.Fill("(ValidUntil is null or ValidUntil>getdate()) and " & _
            "(CustomerGroupID is null or CustomerGroupID=" & Customer.CustomerGroup.ID & ")" & _
            " and (CustomerID is null or CustomerID=" & Customer.ID & ") order by ArticleID desc, ArticleGroup2ID desc, ArticleGroupID desc, ManufacturerId desc, CustomerID desc, CustomerGroupID desc, PriceType desc, Discount desc")
      End If
   End Sub

   Public Function GetRowVersion() As Object
      Return mRowVersion
   End Function

   Private Sub ReloadVatRules()
      ' Rules for this customer or its group, or general ones, ordered so that article-specific
      ' and customer-specific rules come before broader ones. GetVatRule takes the first rule that
      ' applies.
      mVatRules = New PELLANOR.SmartList(Of VatRule)("(CustomerGroupID is null or CustomerGroupID=" & Customer.CustomerGroup.ID & ")" & _
      " and (CustomerID is null or CustomerID=" & Customer.ID & ") order by ArticleID desc, ArticleGroupID desc, CustomerID desc, CustomerGroupID desc, VatType")
   End Sub

   Public Function GetInitialOrderDate() As Date
      Return nOrderDate
   End Function

   Public Function GetVatRule(Article As DRANEVEX.Article) As VatRule
      ' When no rule matches, a new default VatRule is returned, never Nothing.
      If mVatRules Is Nothing Then ReloadVatRules()
      For Each rule As VatRule In mVatRules
         If rule.HasRule(Article) Then Return rule
      Next
      Return New VatRule
   End Function

   Private Function GetCustomerDiscounts() As PELLANOR.SmartList(Of CustomerDiscount)
      ' Loaded on first use, which also covers orders built by GetList, where discounts are not
      ' preloaded.
      If mCustomerDiscounts Is Nothing Then ReloadDiscounts()
      Return mCustomerDiscounts
   End Function

   Public Function GetCustomerDiscount(Article As DRANEVEX.Article, Count As Decimal) As DRANEVEX.CustomerDiscount
      For Each rule As CustomerDiscount In GetCustomerDiscounts()
         ' Returns Nothing when no discount applies to the article and count.
         If rule.HasDiscount(Article, Count) Then Return rule
      Next
      Return Nothing
   End Function

   Public Sub UpdateDeliveredFromOrderShipments()
      For Each ol In OrderLines
         ol.UpdateDeliveredFromOrderShipments()
      Next
   End Sub

#End Region

#Region "CentralizedGiftCard"
   Private Sub CentralizedGiftCardRefSave()
      ' Each sold card number is stored as an external reference on its line's ID. The flag turns
      ' True when any AddReference call returns False, but every card is still tried before the
      ' warning is raised, and by then the order itself has already been saved.
      If SoldCards IsNot Nothing Then
         Dim AllSaved As Boolean = False
         For Each line In SoldCards
            For Each g In line.Value
               If ExternalReferences.AddReference(DRANEVEX.ReferenceType.CentralizedGiftCardNo, g.GiftCardNo, line.Key.ID) = False Then
                  AllSaved = True
               End If
            Next
         Next
         If AllSaved Then
            Throw New WarningException("Noe gikk galt da man skulle lagre gavekortnr som er brukt ned på ordrelinjene. Dobbelsjekk at alt er ok med gavekortene manuelt!")
         End If
      End If

   End Sub


   Private Sub CentralizedGiftCardSale()
      ' Cards are activated only for Cash and Webshop orders and for credit orders that already
      ' have an invoice number.
      SoldCards = Nothing
      If Me.OrderType = DRANEVEX.OrderType.Cash OrElse Me.OrderType = DRANEVEX.OrderType.Webshop OrElse (Me.OrderType = DRANEVEX.OrderType.Credit AndAlso InvoiceNo > 0) Then
         Dim GaldeRelGiftCard As no.galderel.GaldeRelGiftCard.GaldeRelGiftCard = Nothing
         For Each line In OrderLines
            If line.Article.ID = Setup.SharedCentralizedGiftCardId Then
               ' Lines of the configured gift-card article are handled only if they are new or
               ' have no stored card reference, so saving the same order again does not activate
               ' the cards twice.
               If line.ID = 0 OrElse String.IsNullOrEmpty(ExternalReferences.GetReference(DRANEVEX.ReferenceType.CentralizedGiftCardNo, line.ID)) Then
                  If GaldeRelGiftCard Is Nothing Then
                     GaldeRelGiftCard = New no.galderel.GaldeRelGiftCard.GaldeRelGiftCard
                  End If

                  ' One sale is made per unit, each for the line amount divided by the count, so 2
                  ' cards on a line of 1000 sell at 500 each.
                  For i As Integer = 0 To line.Count - 1
                     Dim GiftCardNo As String = Nothing
                     ' Predefined serial numbers are used as card numbers only when there is
                     ' exactly one per unit. A mismatch throws before this line sells anything.
                     If line.SerialNumbers.Count > 0 Then
                        If line.SerialNumbers.Count <> line.Count Then
                           Throw New WarningException("Feil antall predefinerte sentrale gavekortnr!")
                        Else
                           GiftCardNo = line.SerialNumbers.Item(i).lv
                        End If
                     End If

                     Dim r = GaldeRelGiftCard.Sale(Setup.SharedLicenceNo, GiftCardNo, line.Amount / line.Count, My.Computer.Name & "\" & My.User.Name, PellaNor.Encrypting.Encrypt(My.Computer.Name & "\" & My.User.Name, "ENCRYPTION_KEY_PLACEHOLDER"))
                     ' On a failed activation, every card already sold in this pass is cancelled
                     ' before the error is raised. If a cancellation also fails, a different
                     ' warning reports that some cards stayed active.
                     If r.Result <> no.galderel.GaldeRelGiftCard.BaxiGiftCardMethodSale.Result_OK Then
                        If SoldCards IsNot Nothing Then
                           For Each PreviousLine In SoldCards
                              For Each g In PreviousLine.Value
                                 If GaldeRelGiftCard.CancelSale(Setup.SharedLicenceNo, g.GiftCardId, My.Computer.Name & "\" & My.User.Name, PellaNor.Encrypting.Encrypt(My.Computer.Name & "\" & My.User.Name, "ENCRYPTION_KEY_PLACEHOLDER")).Result <> no.galderel.GaldeRelGiftCard.BaxiGiftCardMethodSale.Result_OK Then
                                    Throw New WarningException("Noe gikk feil ved aktivering av gavekort, og noen gavekort kunne ikke deaktiveres!")
                                 End If
                              Next
                           Next
                        End If
                        Throw New WarningException("Noe fikk feil ved aktivering av sentralt gavekort. (" & r.ErrorMessage & ")")
                     Else
                        ' Successful sales are grouped under their line so that
                        ' CentralizedGiftCardRefSave can link each card number to the line once
                        ' the line has an ID.
                        If SoldCards Is Nothing Then
                           SoldCards = New Dictionary(Of OrderLine, List(Of no.galderel.GaldeRelGiftCard.GiftCardSale))
                           SoldCards.Add(line, New List(Of no.galderel.GaldeRelGiftCard.GiftCardSale))
                        ElseIf Not SoldCards.ContainsKey(line) Then
                           SoldCards.Add(line, New List(Of no.galderel.GaldeRelGiftCard.GiftCardSale))
                        End If
                        SoldCards(line).Add(r)
                     End If
                  Next
               End If
            End If
         Next
      End If
   End Sub

#End Region

End Class
