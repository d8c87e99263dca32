' Loads, edits, validates and stores one sales order in the Orders table, together with its order
' lines, cash payments and key/value metadata. It derives totals, VAT breakdowns, refund amounts
' and stock and delivery flags from the lines. Linked records such as customer, employee, template
' and department are created lazily from caches, and their IdChanged events drive revalidation,
' price reloads, delivery defaults and template auto-fields. Order lines ask for prices, costs,
' articles, counts and sizes through events, and the order forwards these to its own subscribers,
' while changes to the line list feed back into validation and the combo-discount pass. Saving
' validates first, sells central gift cards through a web service, writes the header with
' row-version concurrency and deadlock retry, accepts line and payment changes, and then records
' gift card references and metadata.
Imports PELLANOR
Imports System.Data.SqlClient
Imports System.ComponentModel

<ALTALIOClassAttribute("ID,OrderDate,Customer.Name,Employee.Name,NetAmount,Amount,InvoiceNo,InvoiceDate", "ID", "Ordre", "Ordrer")> _
Public Class Order
    Inherits ObjectBase
    Implements System.ComponentModel.IDataErrorInfo

    ''' <summary>
    ''' The column order here is the ordinal contract for FillFromReader, which reads by index:
    ''' OrderID is column 0, RowVersion column 13 and ExternalLoyalty column 52. A column added or
    ''' moved here must be mirrored there. GetList and FetchMe append " where " and a raw filter
    ''' string to this text.
    ''' </summary>
    Private Shared BaseSQL As String = "Select OrderID, CustomerID, EmployeeID, OrderType, InvoiceNo, " & _
        "ReducedTax, OrderDate, Reference, YourRef, DueDate, " & _
        "InvoiceDate, RecieptText, AccountingJournalNo, RowVersion, " & _
        "KidCode, LocationID, ProjectID, DepartmentID, RefundNote, " & _
        "DeliveryDate, Info, SelviFenGroupID, InvoiceFeeAmount, " & _
        "InvoiceFeeVat, OrderTemplateID, IdxGroup, IdxStart, IdxStop, " & _
        "NoOfInvoices, UseAlternativePrice, DeliveryName, " & _
        "DeliveryAddress1, DeliveryAddress2, DeliveryZip, DeliveryCity, PLInfo, " & _
        "CurrencyID, CurrencyISO, ExchangeRate, ExchangeUnit, AcObjectID, InvoicedCustomerID, DeliveryPhone, " & _
        "AllDelivered, NoOfCust, ExternalRef, PaymentTermId, NotGroupInvoice, " & _
         "TaxExemption, Factoring, ShippingMethodId, ExcludeReminders, ExternalLoyalty" & _
        " from Orders"

#Region "Events"
#Region "SerialNumbersWanted"
    ''' <summary>
    ''' Raised by OnSerialNumbersWanted when a line forwards its own request, so the UI subscribes
    ''' once on the order rather than on every line.
    ''' </summary>
    Public Event SerialNumbersWanted(ByVal sender As Object)
#Region "ResetDataGrid"
    Public Event CustomerIsChanged(ByVal sender As Object)
#End Region
#End Region
    Public Event EmployeeIsChanged(ByVal sender As Object)
    Public Event OrderTemplateIsChanged(ByVal sender As Object)

    ''' <summary>
    ''' Raised at the end of OrderLineDeleted, after picked-line bookkeeping, loyalty cleanup and
    ''' the combo-discount pass for the deleted article have run.
    ''' </summary>
    Public Event LineDeleted(ByVal sender As Object, ByVal e As ItemDeletedEventArgs)

    ''' <summary>
    ''' PriceWanted, CostWanted, ChooseArticle, ChooseSizeColor, CountWanted and
    ''' CreateArticleNotFound are re-raised unchanged with the line as sender. The handlers that
    ''' forward them are attached in NewOrderLineAdded, HookOrderLineEvents, AddOrderLine and
    ''' OnChooseSizeColor, and in GetList for batch-loaded lines.
    ''' </summary>
    Public Event PriceWanted(ByVal sender As Object, ByVal e As PriceWantedEventArgs)

    Public Event CostWanted(ByVal sender As Object, ByVal e As CostWantedEventArgs)

    Public Event ChooseArticle(ByVal sender As Object, ByVal e As ChooseArticleEventArgs)

    Public Event ChooseSizeColor(ByVal sender As Object, ByVal e As ChooseSizeColorEventArgs)

    ''' <summary>
    ''' Raised by CustomerIdChanged before line prices are reloaded; a handler that sets Cancel
    ''' keeps the current line prices and only refreshes the list bindings.
    ''' </summary>
    Public Event RecalcOrder(ByVal sender As Object, ByVal e As CancelEventArgs)

    Public Event CountWanted(ByVal sender As Object, ByVal e As CountWantedEventArgs)

    Public Event CreateArticleNotFound(ByVal sender As Object, ByVal e As CreateArticleEventArgs)

    Public Event LoyaltyCardNoWanted(ByVal sender As Object, ByVal e As LoyaltyCardNoWantedEventArgs)
    Public Event GuiNotification As EventHandler(Of GuiNotification)

    ''' <summary>
    ''' Shared across all orders. SaveMe raises SharedSaved and DeleteMe raises SharedDelete after
    ''' the database work is done, and any exception thrown by a handler is swallowed, so a listener
    ''' cannot make a finished save or delete look failed.
    ''' </summary>
    Public Shared Event SharedDelete As EventHandler(Of DeletedEventArgs)
    Public Shared Event SharedSaved As EventHandler(Of SavedEventArgs)
#End Region

    ''' <summary>
    ''' Loaded on the first PutMetadata or GetMetadata call for the current mID, reset to Nothing by
    ''' ClearMe and FetchMe, and written by SaveMe once the order row exists and has its ID.
    ''' </summary>
    Private mMetadata As Dictionary(Of String, String)

    ''' <summary>
    ''' A Nothing value removes the key instead of storing Nothing. Either way the order is marked
    ''' as changed, so the next save passes the dictionary to Metadata.StoreMetadata. For an unsaved
    ''' order the first fetch uses mID 0.
    ''' </summary>
    Public Sub PutMetadata(key As String, value As String)
        If mMetadata Is Nothing Then mMetadata = Metadata.FetchMetadata(Metadata.ObjectType.OrderMetadata, mID)
        If value Is Nothing Then
            mMetadata.Remove(key)
        Else
            mMetadata(key) = value
        End If
        SetObjectState(IObjectBase.ObjectStateEnum.Change)
        SetIsChanged(True)
    End Sub

    ''' <summary>
    ''' Returns Nothing for a key that is not present rather than throwing, so callers must test for
    ''' Nothing.
    ''' </summary>
    Public Function GetMetadata(key As String) As String
        If mMetadata Is Nothing Then mMetadata = Metadata.FetchMetadata(Metadata.ObjectType.OrderMetadata, mID)

        Dim meta As String
        If mMetadata.TryGetValue(key, meta) Then
            Return meta
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Guards only the lazy creation of mOrderLines in the OrderLines getter; mSyncLock does the
    ''' same for mCustomer.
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
    ''' Nullable caches where Nothing means not yet computed. The getters compute on demand, and
    ''' OrderLinesChanged recomputes only caches that already hold a value, so an order nobody asks
    ''' about skips the per-line stock lookups.
    ''' </summary>
    Private mAllInStock As Boolean?
    Private mAllInStockCurrentLocation As Boolean?
    Private mNoOfCust As Integer
    Private mDeliveryPhone As String
    ''' <summary>
    ''' Created from the customer cache on first read, with IdChanged routed to LinkedIDChanged,
    ''' which clears and rejects a passive customer. An ID of 0 means there is no separate invoiced
    ''' customer; GetCustomer then falls back to Customer.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Link, , 100, "Fakturert kunde", True)> _
    Public ReadOnly Property InvoicedCustomer() As Customer
        Get
            If mInvoicedCustomer Is Nothing Then
                mInvoicedCustomer = Cache(Of Customer).GetID(mInvoicedCustomerID)
                AddHandler mInvoicedCustomer.IdChanged, AddressOf LinkedIDChanged
            End If
            Return mInvoicedCustomer
        End Get
    End Property
    Private mInvoicedCustomer As Customer
    Private mInvoicedCustomerID As Integer
    Private mAcObject As AcObject
    Private mAcObjectID As Integer

    ''' <summary>
    ''' Non-zero only for Cash orders with the refund-note flag: the negated Amount, rounded to two
    ''' decimals half away from zero, plus every cash payment. Example: Amount 500 and payments
    ''' totalling 600 give -500 + 600 = 100.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.None, "n", 70, "Tilgodebeløp", True)> _
    Public ReadOnly Property RefundAmount() As Decimal
        Get
            RefundAmount = 0
            If mOrderType = OrderType.Cash And mRefundNote Then
                RefundAmount = Decimal.Round(-Amount, 2, MidpointRounding.AwayFromZero)
                For Each cp As CashPayment In CashPayments
                    RefundAmount += cp.Amount
                Next
            End If
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.None, , 60, "Fullevert", True)> _
    Public ReadOnly Property AllDelivered() As Boolean
        Get
            Return mAllDelivered
        End Get
    End Property
    ''' <summary>
    ''' True as soon as any line reports PartDelivered; an order with no lines gives False.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.None, , 60, "Dellevert", True)> _
    Public ReadOnly Property SomeDelivered() As Boolean
        Get
            For Each ol As OrderLine In OrderLines
                If ol.PartDelivered Then Return True
            Next
            Return False
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.None, , 60, "Alt på lager", True)> _
    Public ReadOnly Property AllInStock() As Boolean
        Get
            ' The first read fills the cache; see RefreshAllInStock for how repeated articles are
            ' counted against one stock figure.
            If Not mAllInStock.HasValue Then RefreshAllInStock()

            Return mAllInStock
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.None, , 60, "Alt på aktuelt lager", True)> _
    Public ReadOnly Property AllInStockCurrentLocation() As Boolean
        Get
            If Not mAllInStockCurrentLocation.HasValue Then RefreshAllInStockCurrentLocation()

            Return mAllInStockCurrentLocation
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.None, , 60, "Antall gjester")> _
    Public Property NoOfCust() As Integer
        Get
            Return mNoOfCust
        End Get
        Set(ByVal Value As Integer)
            If ChangeProperty(mNoOfCust, Value) Then OnPropertyChange("NoOfCust")
        End Set
    End Property

    <ALTALIOAttribute(, , 100, "Eksternt loyalitetskort")> _
    Public Property ExternalLoyalty() As String
        Get
            Return mExternalLoyalty
        End Get
        Set(ByVal Value As String)
            If ChangeProperty(mExternalLoyalty, Value) Then OnPropertyChange("ExternalLoyalty")
        End Set
    End Property

    <ALTALIOAttribute(, , 70, "Factoring")> _
    Public ReadOnly Property Factoring() As Boolean
        Get
            Return mFactoring
        End Get
    End Property

    ''' <summary>
    ''' The stored refund-note flag is shown only for Cash orders; other order types read False here
    ''' although SaveMe still writes the flag.
    ''' </summary>
    <ALTALIOAttribute(, , 100, "Tilgodelapp")> _
    Public ReadOnly Property RefundNote() As Boolean
        Get
            If mOrderType = OrderType.Cash AndAlso mRefundNote Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Reads the same stored refund-note flag as RefundNote but reports it only for Credit orders,
    ''' so the flag's meaning here depends on the order type.
    ''' </summary>
    <ALTALIOAttribute(, , 100, "Samlefaktura")> _
    Public ReadOnly Property GroupInvoice() As Boolean
        Get
            If mOrderType = OrderType.Credit AndAlso mRefundNote Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Created empty on first use with this order as parent; FetchMe refills it only if it was
    ''' already created, otherwise it stays lazy.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.List, , 100, "Betalinger")> _
    Public ReadOnly Property CashPayments() As SmartList(Of CashPayment)
        Get
            If mCashPayments Is Nothing Then mCashPayments = New SmartList(Of CashPayment)(Me)
            Return mCashPayments
        End Get
    End Property

    ''' <summary>
    ''' Builds a new breakdown on every read, one VatSpecification per VAT percentage, returned in
    ''' ascending key order because a SortedList is used. A line is skipped only when its net is
    ''' zero and its article is hidden on invoices. Lines whose VatBase is Contribution all go to
    ''' key -1, typed NotDecuctable, and that entry keeps the percentage of the first such line.
    ''' </summary>
    Public ReadOnly Property VatSpecification() As List(Of VatSpecification)
        Get
            Dim vatList As New SortedList(Of Decimal, VatSpecification)
            For Each ol As OrderLine In OrderLines
                If ol.NetAmount <> 0 OrElse Not ol.Article.HideOnInvoice Then
                    ' PostingGroup.GetVatBase receives the line's net, cost and VatBase kind; for
                    ' contribution lines the returned base is used as it stands.
                    Dim baseAmount As Decimal = PostingGroup.GetVatBase(ol.NetAmount, ol.Cost, ol.VatBase)
                    If ol.VatBase = VatBase.Contribution Then
                        If vatList.ContainsKey(-1D) Then
                            vatList(-1D).Base += baseAmount
                            vatList(-1D).Vat += ol.VatAmount
                            vatList(-1D).Net += ol.NetAmount
                        Else
                            vatList(-1D) = New VatSpecification(ol.VatPercentage, baseAmount, ol.VatAmount, VatTypeEnum.NotDecuctable, ol.NetAmount)
                        End If
                    Else
                        If vatList.ContainsKey(ol.VatPercentage) Then
                            vatList(ol.VatPercentage).Base += baseAmount
                            vatList(ol.VatPercentage).Vat += ol.VatAmount
                            vatList(ol.VatPercentage).Net += ol.NetAmount
                        Else
                            vatList(ol.VatPercentage) = New VatSpecification(ol.VatPercentage, baseAmount, ol.VatAmount, VatTypeEnum.Normal, ol.NetAmount)
                        End If
                        ' When the VAT base differs from the net, the difference is booked in a 0%
                        ' entry so that the nets across entries still add up to the line nets.
                        ' Example: net 1000 with base 800 at 25% adds base 800 to key 25 and base
                        ' and net 200 to key 0.
                        If ol.NetAmount <> baseAmount Then
                            If vatList.ContainsKey(0D) Then
                                vatList(0D).Base += ol.NetAmount - baseAmount
                                vatList(0D).Net += ol.NetAmount - baseAmount
                            Else
                                vatList(0D) = New VatSpecification(0D, ol.NetAmount - baseAmount, 0D, VatTypeEnum.Normal, ol.NetAmount - baseAmount)
                            End If
                        End If
                    End If
                End If
            Next
            ' The invoice fee joins the entry for its own VAT rate, or creates it. Example: a fee
            ' of 50 at 25% on a Credit order adds 50 to base and net and 12.50 to VAT.
            If mInvoiceFeeAmount <> 0 Then
                If vatList.ContainsKey(mInvoiceFeeVat) Then
                    vatList(mInvoiceFeeVat).Base += mInvoiceFeeAmount
                    vatList(mInvoiceFeeVat).Vat += InvoiceFeeAmount * mInvoiceFeeVat / 100
                    vatList(mInvoiceFeeVat).Net += mInvoiceFeeAmount
                Else
                    vatList(mInvoiceFeeVat) = New VatSpecification(mInvoiceFeeVat, mInvoiceFeeAmount, InvoiceFeeAmount * mInvoiceFeeVat / 100, VatTypeEnum.Normal, mInvoiceFeeAmount)
                End If
            End If
            Return New List(Of VatSpecification)(vatList.Values)
        End Get
    End Property

    Private mCurrencyISO As String
    Private mCurrencyID As Integer
    ''' <summary>
    ''' Together with mExchangeUnit, this is the factor GetCurrencyValue applies; a rate of 0 means
    ''' no foreign currency, set by SetCurrency(Nothing) and ClearMe.
    ''' </summary>
    Private mExchangeRate As Decimal
    Private mExchangeUnit As Integer
    Private mPLInfo As String
    Private mDeliveryName As String
    Private mDeliveryAddress1 As String
    Private mDeliveryAddress2 As String
    Private mDeliveryZip As String
    Private mDeliveryCity As String
    Private mIndexGroup As Integer
    Private mIndexStart As Decimal
    Private mIndexStop As Decimal
    ''' <summary>
    ''' -1 is the default in InitMe and ClearMe and the fallback when the column is NULL.
    ''' </summary>
    Private mNoOfInvoices As Integer
    ''' <summary>
    ''' Holds clones of deleted lines that had a picking-list count, filled by OrderLineDeleted and
    ''' emptied by ClearMe and FetchMe.
    ''' </summary>
    Private mDeletedPickedLines As SmartList(Of OrderLine)

    Private mOrderTemplateID As Integer
    Private mOrderTemplate As OrderTemplate
    ''' <summary>
    ''' Snapshot of the template's AffectsAvailability taken when the template was loaded, fetched
    ''' or last saved. SaveMe compares it with the current template to find unchanged lines that
    ''' still need a SharedSaved notice.
    ''' </summary>
    Private mOrderTemplateAffectsAvailability As Boolean
    Private mInvoiceFeeAmount As Decimal
    Private mInvoiceFeeVat As Decimal
    Private mInfo As String
    Private mDeliveryDate As Nullable(Of Date)
    Private mRefundNote As Boolean
    Private mCashPayments As SmartList(Of CashPayment)

    Private mDepartmentID As Integer
    Private mDepartment As Department
    Private mProjectID As Integer
    Private mProject As Project
    Private mLocationID As Integer
    Private mLocation As Location

#Region "Flagg som ikke lagres"
    ''' <summary>
    ''' Session-only switches: SaveMe never writes them, although CopyFields and Clone carry them
    ''' over. The first stops AddOrderLine from merging into an equal line; the second makes
    ''' RecalculateComboDiscounts return at once.
    ''' </summary>
    Private mDoNotMergeLines As Boolean
    Private mDoNotCheckComboDiscounts As Boolean
    Private mDoNotCheckPickedLines As Boolean

#Region "Kid-felt"
    Private mKidCode As String
    Private mUseAlternativePrice As Boolean
    <ALTALIOAttribute(, , 100, "KID")> _
    Public ReadOnly Property KidCode() As String
        Get
            Return mKidCode
        End Get
    End Property

#End Region

#End Region

    Private mRecieptText As String

    Private mYourRef As String
    Private mReference As String

    Private mCustomerDiscounts As SmartList(Of CustomerDiscount)
    Private mVatRules As SmartList(Of VatRule)

    ''' <summary>
    ''' nOrderDate keeps the order date as it stood when the order was created, loaded or last
    ''' saved, and is exposed by GetInitialOrderDate, so callers can tell whether OrderDate was
    ''' edited since.
    ''' </summary>
    Private mOrderDate As Date
    Private nOrderDate As Date

    Private mCustomer As Customer
    Private mCustomerID As Integer

    Private mEmployee As Employee
    Private mEmployeeID As Integer
    Private mAccountingJournalNo As Integer
    Private mOrderType As OrderType

    Private mInvoiceNo As Integer
    Private mOrderLines As SmartList(Of OrderLine)
    Private mAlternativeTax As Boolean
    Private mTaxExemption As Boolean
    Private mError As String
    Private mDueDate As Nullable(Of Date)
    Private mInvoiceDate As Nullable(Of Date)
    Private mSelviFenGroupID As Integer
    Private mSelviFenGroup As SelviFenGroup
    Private mUseGrossPrice As Boolean
    Private mSyncLock As New Object
    Friend mOrderSession As Long
    Friend Shared mComputerSession As Long

    ''' <summary>
    ''' Defaults for a new order. Strings start empty rather than Nothing, because SaveMe calls
    ''' Length and Substring on the delivery fields. The order starts invalid, with a message asking
    ''' for a customer, an employee and some lines, until ValidateMe runs.
    ''' </summary>
    Protected Overrides Sub InitMe()
        mSqlId = "OrderID"
        mExternalLoyalty = String.Empty
        mReference = String.Empty
        mYourRef = String.Empty
        mRecieptText = String.Empty
        mKidCode = String.Empty
        mOrderDate = Now
        nOrderDate = mOrderDate
        ' The delivery date starts as now only when Setup.SharedInitInvoiceDate is set; otherwise
        ' it stays empty and is saved as DBNull.
        If Setup.SharedInitInvoiceDate Then mDeliveryDate = Now Else mDeliveryDate = Nothing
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
        mError = "Dette er en ny ordre." & vbCrLf & "Du må angi kunde og medarbeider og legge til noen linjer"
        mIsValid = False
    End Sub

    ''' <summary>
    ''' Resets the instance so it can be reused as a new order. Linked objects are cleared in place
    ''' rather than dropped, so the IdChanged handlers attached by the lazy getters stay wired.
    ''' Loyalty is cleared on deleted lines as well as live ones before the list is emptied. Most
    ''' fields return to the InitMe defaults, and ComboDiscount.SetToRefresh is called last.
    ''' </summary>
    Protected Overrides Sub ClearMe()
        If mDeletedPickedLines IsNot Nothing Then mDeletedPickedLines.Clear()
        If mOrderLines IsNot Nothing Then
            For Each ol As OrderLine In mOrderLines.DeletedItems
                ol.ClearLoyalty()
            Next
            For Each ol As OrderLine In mOrderLines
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

        mMetadata = Nothing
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
        mIndexStart = 0.0
        mIndexStop = 0.0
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
        mOrderType = OrderType.None
        mAccountingJournalNo = 0
        mInvoiceNo = 0
        mInfo = String.Empty
        mReference = String.Empty
        mYourRef = String.Empty
        mKidCode = String.Empty
        mOrderDate = Now
        nOrderDate = mOrderDate
        If Setup.SharedInitInvoiceDate Then mDeliveryDate = Now Else mDeliveryDate = Nothing
        mDeliveryPhone = String.Empty
        mExternalRef = String.Empty
        mDueDate = Nothing
        mInvoiceDate = Nothing
        mAlternativeTax = False
        mRecieptText = String.Empty
        mUseAlternativePrice = False
        mCurrencyID = 0
        mCurrencyISO = String.Empty
        mExchangeRate = 0.0
        mExchangeUnit = 0
        mError = "Dette er en ny ordre." & vbCrLf & "Du må angi kunde og medarbeider og legge til noen linjer"
        mIsValid = False
        ComboDiscount.SetToRefresh()
    End Sub

    Sub New()
        Init()
    End Sub

    ''' <summary>
    ''' An ID of 0, or an ID with no matching row, leaves a fresh new order through Init; otherwise
    ''' Fetch fills the fields through FetchMe.
    ''' </summary>
    Sub New(ByVal ID As Integer)
        If ID = 0 OrElse Not Fetch("OrderID=" & ID) Then Init()
        mSqlId = "OrderID"
    End Sub

    ''' <summary>
    ''' Used by GetList for each row. Init and ValidateMe are skipped and the order is simply marked
    ''' valid with no error, while lines and linked objects load lazily or are attached by GetList's
    ''' batch path.
    ''' </summary>
    Protected Sub New(ByVal FromSqlReader As SqlDataReader)
        FillFromReader(FromSqlReader)
        mSqlId = "OrderID"
        mError = String.Empty
        mIsValid = True
        nOrderDate = mOrderDate
    End Sub

    ''' <summary>
    ''' After the UI answers for the line that asked, each extra size/colour it returned becomes a
    ''' new line for the same article with that count. mSizeColorToSet must be assigned before
    ''' ArticleNo, because setting the article number makes the new line raise ChooseSizeColor,
    ''' which SetSizeColor answers from that field.
    ''' </summary>
    Public Sub OnChooseSizeColor(ByVal sender As Object, ByVal e As DRANEVEX.ChooseSizeColorEventArgs)
        RaiseEvent ChooseSizeColor(sender, e)
        If e.AdditionalSizeColors IsNot Nothing AndAlso e.AdditionalSizeColors.Count > 0 Then
            For Each sc As SizeColorCount In e.AdditionalSizeColors
                Dim NewOL As New OrderLine(Me)
                AddHandler NewOL.SerialNumbersWanted, AddressOf OnSerialNumbersWanted
                AddHandler NewOL.ChooseArticle, AddressOf onChooseArticle
                AddHandler NewOL.CostWanted, AddressOf OnCostWanted
                AddHandler NewOL.PriceWanted, AddressOf onPriceWanted
                AddHandler NewOL.CountWanted, AddressOf onCountWanted
                AddHandler NewOL.ChooseSizeColor, AddressOf SetSizeColor
                AddHandler NewOL.CreateArticleNotFound, AddressOf onCreateArticleNotFound
                mSizeColorToSet = sc.SizeColor.ID
                NewOL.ArticleNo = e.Article.ArticleNo
                NewOL.Count = sc.Count
                Me.OrderLines.Add(NewOL)
            Next
        End If
    End Sub

    ''' <summary>
    ''' One-slot handoff between the code that creates a line and SetSizeColor. It is not cleared
    ''' after use, so it holds whatever was set last.
    ''' </summary>
    Private mSizeColorToSet As Integer
    Public Sub SetSizeColor(ByVal sender As Object, ByVal e As DRANEVEX.ChooseSizeColorEventArgs)
        e.SizeColorID = mSizeColorToSet
    End Sub

    Public Sub OnSerialNumbersWanted(ByVal sender As Object)
        RaiseEvent SerialNumbersWanted(sender)
    End Sub

    ''' <summary>
    ''' Copies the header from another order, leaving ID, invoice number, KID, receipt text,
    ''' payments and lines alone. For each link, an object already loaded here gets its ID set, so
    ''' its IdChanged handler can react with customer checks, price reloads or template auto-fields;
    ''' otherwise only the stored ID changes and the object is created lazily later. The template
    ''' availability snapshot is copied only in the loaded case.
    ''' </summary>
    Public Sub CopyFields(ByVal o As Order)
        mDeliveryName = o.mDeliveryName
        mDeliveryAddress1 = o.mDeliveryAddress1
        mDeliveryAddress2 = o.mDeliveryAddress2
        mDeliveryZip = o.mDeliveryZip
        mDeliveryCity = o.mDeliveryCity
        mTaxExemption = o.mTaxExemption
        mDeliveryPhone = o.mDeliveryPhone
        mAlternativeTax = o.mAlternativeTax
        mExcludeReminders = o.ExcludeReminders
        If mPaymentTerm Is Nothing Then mPaymentTermId = ObjectBase.ISNullID(o.mPaymentTerm, o.mPaymentTermId) Else mPaymentTerm.ID = ObjectBase.ISNullID(o.PaymentTerm, o.mPaymentTermId)
        mNotGroupInvoice = o.NotGroupInvoice
        If mCustomer Is Nothing Then mCustomerID = ObjectBase.ISNullID(o.mCustomer, o.mCustomerID) Else mCustomer.ID = ObjectBase.ISNullID(o.mCustomer, o.mCustomerID)
        If mSelviFenGroup Is Nothing Then mSelviFenGroupID = ObjectBase.ISNullID(o.mSelviFenGroup, o.mSelviFenGroupID) Else mSelviFenGroup.ID = ObjectBase.ISNullID(o.mSelviFenGroup, o.mSelviFenGroupID)
        mDeliveryDate = o.mDeliveryDate
        If mDepartment Is Nothing Then mDepartmentID = ObjectBase.ISNullID(o.mDepartment, o.mDepartmentID) Else mDepartment.ID = ObjectBase.ISNullID(o.mDepartment, o.mDepartmentID)
        If mAcObject Is Nothing Then mAcObjectID = ObjectBase.ISNullID(o.mAcObject, o.mAcObjectID) Else mAcObject.ID = ObjectBase.ISNullID(o.mAcObject, o.mAcObjectID)
        mDoNotCheckComboDiscounts = o.mDoNotCheckComboDiscounts
        mDueDate = o.mDueDate
        mDoNotMergeLines = o.mDoNotMergeLines
        If mEmployee Is Nothing Then mEmployeeID = ObjectBase.ISNullID(o.mEmployee, o.mEmployeeID) Else mEmployee.ID = ObjectBase.ISNullID(o.mEmployee, o.mEmployeeID)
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
        If mLocation Is Nothing Then mLocationID = ObjectBase.ISNullID(o.mLocation, o.mLocationID) Else mLocation.ID = ObjectBase.ISNullID(o.mLocation, o.mLocationID)
        mNoOfInvoices = o.mNoOfInvoices
        mOrderDate = o.mOrderDate
        nOrderDate = o.nOrderDate
        If mOrderTemplate Is Nothing Then
            mOrderTemplateID = ObjectBase.ISNullID(o.mOrderTemplate, o.mOrderTemplateID)
        Else
            mOrderTemplate.ID = ObjectBase.ISNullID(o.mOrderTemplate, o.mOrderTemplateID)
            mOrderTemplateAffectsAvailability = o.mOrderTemplateAffectsAvailability
        End If
        mOrderType = o.mOrderType
        If mProject Is Nothing Then mProjectID = ObjectBase.ISNullID(o.mProject, o.mProjectID) Else mProject.ID = ObjectBase.ISNullID(o.mProject, o.mProjectID)
        If mShippingMethod Is Nothing Then mShippingMethodId = ObjectBase.ISNullID(o.mShippingMethod, o.mShippingMethodId) Else mShippingMethod.ID = ObjectBase.ISNullID(o.mShippingMethod, o.mShippingMethodId)
        mReference = o.mReference
        mUseAlternativePrice = o.mUseAlternativePrice
        mYourRef = o.mYourRef
        ' An empty property name tells bindings that every property may have changed.
        OnPropertyChange(String.Empty)
    End Sub

    ''' <summary>
    ''' Returns a new unsaved order (ID 0) with the same header. Links go across as IDs only, so the
    ''' clone creates its own linked objects when first read. With IncludeLines each line is cloned
    ''' and reparented to the clone before it is added, so the clone's list events handle it.
    ''' </summary>
    Public Function Clone(ByVal IncludeLines As Boolean) As Order
        Dim o As New Order()
        o.mDeliveryName = mDeliveryName
        o.mDeliveryAddress1 = mDeliveryAddress1
        o.mDeliveryAddress2 = mDeliveryAddress2
        o.mTaxExemption = mTaxExemption
        o.mDeliveryZip = mDeliveryZip
        o.mDeliveryCity = mDeliveryCity
        o.mDeliveryPhone = mDeliveryPhone
        o.mExcludeReminders = mExcludeReminders
        o.mAlternativeTax = mAlternativeTax
        o.mExternalRef = mExternalRef
        o.mCustomerID = ObjectBase.ISNullID(mCustomer, mCustomerID)
        o.mPaymentTermId = ObjectBase.ISNullID(mPaymentTerm, mPaymentTermId)
        o.mNotGroupInvoice = mNotGroupInvoice
        o.mSelviFenGroupID = ObjectBase.ISNullID(mSelviFenGroup, mSelviFenGroupID)
        o.mDeliveryDate = mDeliveryDate
        o.mDepartmentID = ObjectBase.ISNullID(mDepartment, mDepartmentID)
        o.mAcObjectID = ObjectBase.ISNullID(mAcObject, mAcObjectID)
        o.mShippingMethodId = ObjectBase.ISNullID(mShippingMethod, mShippingMethodId)
        o.mDoNotCheckComboDiscounts = mDoNotCheckComboDiscounts
        o.mDueDate = mDueDate
        o.mDoNotMergeLines = mDoNotMergeLines
        o.mEmployeeID = ObjectBase.ISNullID(mEmployee, mEmployeeID)
        o.mIndexGroup = mIndexGroup
        o.mPLInfo = mPLInfo
        o.mIndexStart = mIndexStart
        o.mIndexStop = mIndexStop
        o.mInfo = mInfo
        o.mNoOfCust = mNoOfCust
        o.mInvoiceDate = mInvoiceDate
        o.mInvoiceFeeAmount = mInvoiceFeeAmount
        o.mInvoiceFeeVat = mInvoiceFeeVat
        o.mLocationID = ObjectBase.ISNullID(mLocation, mLocationID)
        o.mNoOfInvoices = mNoOfInvoices
        o.mOrderDate = mOrderDate
        o.nOrderDate = nOrderDate
        o.mOrderTemplateID = ObjectBase.ISNullID(mOrderTemplate, mOrderTemplateID)
        o.mOrderType = mOrderType
        o.mProjectID = ObjectBase.ISNullID(mProject, mProjectID)
        o.mReference = mReference
        o.mUseAlternativePrice = mUseAlternativePrice
        o.mYourRef = mYourRef
        If IncludeLines Then
            For Each ol As OrderLine In OrderLines
                Dim nOl As OrderLine = ol.Clone()
                nOl.SetParent(o)
                o.OrderLines.Add(nOl)
            Next
        End If

        Return o
    End Function

    ''' <summary>
    ''' Cascades to every line and payment before the base class, so the whole order graph is copied
    ''' together.
    ''' </summary>
    Public Overloads Overrides Sub MakeCopy()
        For Each ol As OrderLine In OrderLines
            ol.MakeCopy()
        Next
        For Each cp As CashPayment In CashPayments
            cp.MakeCopy()
        Next
        MyBase.MakeCopy()
    End Sub

    ''' <summary>
    ''' Every line and payment resets its connection before the order's own, keeping the children in
    ''' step with the parent.
    ''' </summary>
    Public Overloads Overrides Sub ResetSqlConnection()
        For Each ol As OrderLine In OrderLines
            ol.ResetSqlConnection()
        Next
        For Each cp As CashPayment In CashPayments
            cp.ResetSqlConnection()
        Next
        MyBase.ResetSqlConnection()
    End Sub

    ''' <summary>
    ''' Turns the loaded order into an unsaved duplicate in place. Lines are unprotected and copied;
    ''' payments and the separate invoiced customer are dropped; invoice, KID, journal and refund
    ''' fields are reset; and mID becomes 0, so the next save takes SaveMe's insert branch. Order
    ''' date and nOrderDate become now.
    ''' </summary>
    Public Sub Copy()
        For Each ol As OrderLine In OrderLines
            ol.SetProtected(False)
            ol.MakeCopy()
        Next
        If mCashPayments IsNot Nothing Then mCashPayments.Clear()
        If mInvoicedCustomer IsNot Nothing Then mInvoicedCustomer.Clear()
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

    ''' <summary>
    ''' Works like Copy, but each line is credited, a Cash order becomes type None so it can be
    ''' typed again, and the invoice fee changes sign. Example: a fee of 50 becomes -50.
    ''' </summary>
    Public Sub Credit()
        For Each ol As OrderLine In OrderLines
            ol.SetProtected(False)
            ol.Credit()
        Next
        If mCashPayments IsNot Nothing Then mCashPayments.Clear()
        If mInvoicedCustomer IsNot Nothing Then mInvoicedCustomer.Clear()
        mInvoicedCustomerID = 0
        mRecieptText = String.Empty
        mAccountingJournalNo = 0
        mKidCode = String.Empty
        mRefundNote = False
        mID = 0
        If mOrderType = OrderType.Cash Then mOrderType = OrderType.None
        mInvoiceFeeAmount *= -1
        mInvoiceNo = 0
        mInvoiceDate = Nothing
        mDueDate = Nothing
        mOrderDate = Date.Now
        nOrderDate = mOrderDate
        OnPropertyChange(String.Empty)
    End Sub

    ''' <summary>
    ''' Kept in memory only; SaveMe has no parameter for it, so it is lost on reload.
    ''' </summary>
    Public Sub setRoundingAmount(ByVal value As Decimal)
        If ChangeProperty(mRoundingAmount, value) Then OnPropertyChange("RoundingAmount")
    End Sub

    Public Sub SetUseGrossPrice(ByVal value As Boolean)
        mUseGrossPrice = value
    End Sub

    Public Function GetUseGrossPrice() As Boolean
        Return mUseGrossPrice
    End Function

    Public Sub SetFactoring(ByVal value As Boolean)
        If ChangeProperty(mFactoring, value) Then OnPropertyChange("Factoring")
    End Sub

    ''' <summary>
    ''' Converts an amount by dividing by the rate and multiplying by the unit; with no currency set
    ''' (rate 0) the value is returned unchanged. Example: 500 at rate 10 and unit 1 gives 50, and
    ''' 500 at rate 1000 and unit 100 also gives 50.
    ''' </summary>
    Public Function GetCurrencyValue(ByVal value As Decimal) As Decimal
        If mExchangeRate = 0 Then
            Return value
        End If
        Return (value / mExchangeRate) * mExchangeUnit
    End Function

    ''' <summary>
    ''' Nothing resets all four currency fields to empty or zero, which GetCurrencyValue treats as
    ''' no conversion.
    ''' </summary>
    Public Sub SetCurrency(ByVal value As Currency)
        If value Is Nothing Then
            mCurrencyID = 0
            mCurrencyISO = String.Empty
            mExchangeRate = 0.0
            mExchangeUnit = 0
        Else
            mCurrencyID = value.ID
            mCurrencyISO = value.ISO
            mExchangeRate = value.ExchangeRate
            mExchangeUnit = value.ExchangeUnit
        End If
        OnPropertyChange("ExchangeRate")
        OnPropertyChange("CurrencyISO")
    End Sub

    ''' <summary>
    ''' Loads the currency by stored ID; when the loaded ISO code differs from the stored one, it
    ''' fetches by ISO code instead, and throws a WarningException when that finds nothing. The code
    ''' is quoted with doubled apostrophes.
    ''' </summary>
    Public Function GetCurrency() As Currency
        Dim c As New Currency(mCurrencyID)
        If c.ISO <> mCurrencyISO Then
            If c.Fetch("ISO='" & If(mCurrencyISO, String.Empty).Replace("'", "''") & "'") = False Then
                Throw New WarningException("Finner ikke valutaen")
            End If
        End If
        Return c
    End Function

    Public Sub SetDoNotMergeLines(ByVal value As Boolean)
        mDoNotMergeLines = value
    End Sub

    Public Sub SetDoNotCheckComboDiscounts(ByVal value As Boolean)
        mDoNotCheckComboDiscounts = value
    End Sub

    ''' <summary>
    ''' Lines deleted while this is set (moved to another order) are not kept in DeletedPickedLines.
    ''' </summary>
    Public Sub SetDoNotCheckPickedLines(ByVal value As Boolean)
        mDoNotCheckPickedLines = value
    End Sub

    ''' <summary>
    ''' Empty input is ignored; later entries are joined with a blank line. Example: "A" then "B"
    ''' gives "A", CRLF, CRLF, "B".
    ''' </summary>
    Public Sub AddRecieptText(ByVal Value As String)
        If Value = String.Empty Then Exit Sub
        If mRecieptText = String.Empty Then
            mRecieptText = Value
        Else
            mRecieptText &= vbCrLf & vbCrLf & Value
        End If
        OnPropertyChange("RecieptText")
    End Sub

    Public Sub SetInvoiceNo(ByVal Value As Integer)
        If ChangeProperty(mInvoiceNo, Value) Then OnPropertyChange("InvoiceNo")
    End Sub

    Public Sub SetAccountingJournalNo(ByVal Value As Integer)
        If ChangeProperty(mAccountingJournalNo, Value) Then OnPropertyChange("AccountingJournalNo")
    End Sub

    Public Sub SetKidCode(ByVal value As String)
        If ChangeProperty(mKidCode, value) Then OnPropertyChange("KidCode")
    End Sub

    ''' <summary>
    ''' On a real change, each line's serial numbers and the order are revalidated, because rules in
    ''' ValidateMe depend on the type: Cash, Webshop and invoiced Credit orders skip the
    ''' blocked-customer check, while uninvoiced Credit orders get the EHF, COD and credit-limit
    ''' checks.
    ''' </summary>
    Public Sub SetOrderType(ByVal value As OrderType)
        If ChangeProperty(mOrderType, value) Then
            For Each ol As OrderLine In OrderLines
                For Each sn As SerialNumber In ol.SerialNumbers
                    sn.ValidateMe()
                Next
            Next
            ValidateMe()
            OnPropertyChange("OrderType")
        End If
    End Sub

    Public Sub SetRefundNote(ByVal value As Boolean)
        If ChangeProperty(mRefundNote, value) Then OnPropertyChange("RefundNote")
    End Sub

    ''' <summary>
    ''' Rounds value plus the carried remainder to two decimals (Decimal.Round's default banker's
    ''' rounding) and carries the new remainder forward. Example: 10 split three ways gives shares
    ''' of 3.3333; results 3.33, 3.34 and 3.33 with remainders 0.0033, -0.0033 and 0, adding up to
    ''' exactly 10.00.
    ''' </summary>
    Private Function RoundWithReminder(ByVal value As Decimal, ByRef reminder As Decimal) As Decimal
        Dim returnvalue
        returnvalue = Decimal.Round(value + reminder, 2)
        reminder = value + reminder - returnvalue
        Return returnvalue
    End Function

    ''' <summary>
    ''' Spreads a target total over the lines in proportion to their current values, gross when Tax
    ''' is True and net otherwise. With AdjustDiscount, lines whose article forbids discount keep
    ''' their value, which is taken off the target first, and the other lines get AdjustDiscount so
    ''' they reach their share through discount. Weights fall back from amounts to price times count
    ''' (gross) or NetPrice (net), then to plain counts; if all counts are zero nothing changes.
    ''' </summary>
    Public Sub SetAmount(ByVal value As Decimal, ByVal Tax As Boolean, ByVal AdjustDiscount As Boolean)
        Dim tempList As List(Of OrderLine)
        If AdjustDiscount Then
            tempList = New List(Of OrderLine)
            For Each ol As OrderLine In mOrderLines
                If Not ol.Article.NoDiscount Then
                    tempList.Add(ol)
                Else
                    If Tax Then
                        value -= ol.Amount
                    Else
                        value -= ol.NetAmount
                    End If
                End If
            Next
        Else
            tempList = New List(Of OrderLine)(mOrderLines)
        End If
        ' The remainder carried through RoundWithReminder makes the rounded shares add up to the
        ' target. Example: target 150 over gross amounts 100 and 200 gives 50 and 100.
        Dim reminder As Decimal = 0
        If Tax Then
            Dim total As Decimal
            For Each ol As OrderLine In tempList
                total += ol.Amount
            Next
            If total = 0 Then
                For Each ol As OrderLine In tempList
                    total += ol.Price * ol.Count
                Next
                If total = 0 Then
                    For Each ol As OrderLine In tempList
                        total += ol.Count
                    Next
                    If total = 0 Then Exit Sub
                    For Each ol As OrderLine In tempList
                        ol.SetAmount(RoundWithReminder(value * ol.Count / total, reminder), AdjustDiscount)
                    Next
                Else
                    For Each ol As OrderLine In tempList
                        ol.SetAmount(RoundWithReminder(value * ol.Price * ol.Count / total, reminder), AdjustDiscount)
                    Next
                End If
            Else
                For Each ol As OrderLine In tempList
                    ol.SetAmount(RoundWithReminder(value * ol.Amount / total, reminder), AdjustDiscount)
                Next
            End If
        Else
            Dim total As Decimal
            For Each ol As OrderLine In tempList
                total += ol.NetAmount
            Next
            If total = 0 Then
                For Each ol As OrderLine In tempList
                    total += ol.NetPrice
                Next
                If total = 0 Then
                    For Each ol As OrderLine In tempList
                        total += ol.Count
                    Next
                    If total = 0 Then Exit Sub
                    For Each ol As OrderLine In tempList
                        ol.SetNetAmount(RoundWithReminder(value * ol.Count / total, reminder), AdjustDiscount)
                    Next
                Else
                    For Each ol As OrderLine In tempList
                        ol.SetNetAmount(RoundWithReminder(value * ol.NetPrice / total, reminder), AdjustDiscount)
                    Next
                End If
            Else
                For Each ol As OrderLine In tempList
                    ol.SetNetAmount(RoundWithReminder(value * ol.NetAmount / total, reminder), AdjustDiscount)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Goes through the loaded InvoicedCustomer when there is one, so LinkedIDChanged runs; Nothing
    ''' clears the object, or zeroes the stored ID if none is loaded.
    ''' </summary>
    Public Sub SetInvoicedCustomer(ByVal Customer As Customer)
        If Customer Is Nothing Then
            If mInvoicedCustomer Is Nothing Then
                mInvoicedCustomerID = 0
            Else
                mInvoicedCustomer.Clear()
            End If
        Else
            If mInvoicedCustomer Is Nothing Then mInvoicedCustomerID = Customer.ID Else mInvoicedCustomer.ID = Customer.ID
        End If
    End Sub

    ''' <summary>
    ''' The party to bill: the invoiced customer when one with an ID above 0 is set, else the
    ''' order's own customer. Reading InvoicedCustomer here creates that object on first use.
    ''' </summary>
    Public Function GetCustomer() As Customer
        If mInvoicedCustomer Is Nothing Then
            If mInvoicedCustomerID = 0 Then Return Customer Else Return InvoicedCustomer
        Else
            If mInvoicedCustomer.ID > 0 Then Return mInvoicedCustomer Else Return Me.Customer
        End If
    End Function

    ''' <summary>
    ''' An order without its own payment term falls back to the customer's term; ValidateMe's COD
    ''' rule uses this.
    ''' </summary>
    Public Function GetCurrentPaymentTerm() As PaymentTerm
        If ISNullID(mPaymentTerm, mPaymentTermId) = 0 Then
            Return Me.Customer.PaymentTerm
        Else
            Return Me.PaymentTerm
        End If
    End Function

    Public Sub UpdateDepProAcObj()
        For Each ol As OrderLine In Me.OrderLines
            ol.UpdateDepProAcObj()
        Next
    End Sub

    ''' <summary>
    ''' Double-checked locking, so two threads reading at once create one Customer and load
    ''' discounts and VAT rules once. The cached customer is wrapped in a new Customer instance,
    ''' unlike Employee, which uses the cached object directly.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Link, , 200, "Kunde")> _
    ReadOnly Property Customer() As Customer
        Get
            If mCustomer Is Nothing Then
                SyncLock mSyncLock
                    If mCustomer Is Nothing Then
                        mCustomer = New Customer(Cache(Of Customer).GetID(mCustomerID))
                        AddHandler mCustomer.IdChanged, AddressOf CustomerIdChanged
                        ReloadDiscounts()
                        ReloadVatRules()
                    End If
                End SyncLock
            End If
            Return mCustomer
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Link, , 100, "Medarbeider")> _
    ReadOnly Property Employee() As Employee
        Get
            If mEmployee Is Nothing Then
                mEmployee = Cache(Of Employee).GetID(mEmployeeID)
                AddHandler mEmployee.IdChanged, AddressOf EmployeeIdChanged
            End If
            Return mEmployee
        End Get
    End Property

    <ALTALIOAttribute(, , 100, "Ordretype")> _
    ReadOnly Property OrderType() As OrderType
        Get
            Return mOrderType
        End Get
    End Property

    <ALTALIOAttribute(, , 70, "Fakturanr")> _
    Public ReadOnly Property InvoiceNo() As Integer
        Get
            Return mInvoiceNo
        End Get
    End Property

    ''' <summary>
    ''' Created once under mOlLock, with the list's add, change, validity, list-change and delete
    ''' events routed to this order. For a saved order (mID above 0) ValidateMe runs right after
    ''' creation, so line-related rules match the list.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.List, , 100, "Ordrelinjer")> _
    ReadOnly Property OrderLines() As SmartList(Of OrderLine)
        Get
            If mOrderLines Is Nothing Then
                SyncLock mOlLock
                    If mOrderLines Is Nothing Then
                        Dim dOrderLines As New SmartList(Of OrderLine)(Me)
                        AddHandler dOrderLines.NewAdded, AddressOf NewOrderLineAdded
                        AddHandler dOrderLines.IsChangedChanged, AddressOf ChildrenIsChanged
                        AddHandler dOrderLines.IsValidChanged, AddressOf ChildrenIsValid
                        AddHandler dOrderLines.ListChanged, AddressOf OrderLinesChanged
                        AddHandler dOrderLines.ItemDeleted, AddressOf OrderLineDeleted
                        mOrderLines = dOrderLines
                    End If
                End SyncLock
                If mID > 0 Then ValidateMe()
            End If
            Return mOrderLines
        End Get
    End Property

    ''' <summary>
    ''' Sum of line gross amounts plus the fee grossed up by its VAT rate, rounded half away from
    ''' zero. Example: lines of 1000 and a fee of 50 at 25% on a Credit order give 1000 + 62.50 =
    ''' 1062.50; for other order types the InvoiceFeeAmount property reads 0.
    ''' </summary>
    <ALTALIOAttribute(, "n", 100, "Beløp")> _
    Public ReadOnly Property Amount() As Decimal
        Get
            Dim t As Decimal
            For Each ol As OrderLine In Me.OrderLines
                t += ol.Amount
            Next
            Return Decimal.Round(t + InvoiceFeeAmount * (1 + mInvoiceFeeVat / 100), 2, MidpointRounding.AwayFromZero)
        End Get
    End Property

    ''' <summary>
    ''' Lines' net amounts plus the fee without VAT, rounded half away from zero to two decimals.
    ''' </summary>
    <ALTALIOAttribute(, "n", 70, "Netto beløp")> _
    Public ReadOnly Property NetAmount() As Decimal
        Get
            Dim t As Decimal
            For Each ol As OrderLine In Me.OrderLines
                t += ol.NetAmount
            Next
            Return Decimal.Round(t + InvoiceFeeAmount, 2, MidpointRounding.AwayFromZero)
        End Get
    End Property

    ''' <summary>
    ''' Left unrounded, unlike Amount and NetAmount, and without any fee.
    ''' </summary>
    <ALTALIOAttribute(, "n", 70, "Bidrag")> _
    Public ReadOnly Property NetIncome() As Decimal
        Get
            Dim t As Decimal
            For Each ol As OrderLine In Me.OrderLines
                t += ol.NetIncome
            Next
            Return t
        End Get
    End Property
    ''' <summary>
    ''' Contribution as a percentage of line net, excluding the fee; zero net gives 0 instead of
    ''' dividing. Example: NetIncome 250 on net 1000 gives 25.
    ''' </summary>
    <ALTALIOAttribute(, "0.0", 50, "DG")> _
    Public ReadOnly Property NetCoverage() As Decimal
        Get
            Dim t2 As Decimal
            For Each ol As OrderLine In OrderLines
                t2 += ol.NetAmount
            Next
            If t2 <> 0 Then
                Return NetIncome / t2 * 100
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Line VAT plus the fee times its rate, rounded half away from zero. Example: line VAT 250 and
    ''' a fee of 50 at 25% on a Credit order give 262.50.
    ''' </summary>
    <ALTALIOAttribute(, "n", 70, "Mva beløp")> _
    Public ReadOnly Property VatAmount() As Decimal
        Get
            Dim t As Decimal
            For Each ol As OrderLine In Me.OrderLines
                t += ol.VatAmount
            Next
            Return Decimal.Round(t + InvoiceFeeAmount * mInvoiceFeeVat / 100, 2, MidpointRounding.AwayFromZero)
        End Get
    End Property

    <ALTALIOAttribute(, , 100, "Alternativ mva")> _
        Public Property AlternativeTax() As Boolean
        Get
            Return mAlternativeTax
        End Get
        Set(ByVal Value As Boolean)
            ' Every line recomputes its VAT percentage, since lines pick their rate from the
            ' order's tax settings.
            If ChangeProperty(mAlternativeTax, Value) Then
                For Each ol As OrderLine In Me.OrderLines
                    ol.SetVatPercentage()
                Next
                OnPropertyChange("AlternativeTax")
            End If
        End Set
    End Property

    <ALTALIOAttribute(, , 100, "Mva fritak")> _
    Public Property TaxExemption() As Boolean
        Get
            Return mTaxExemption
        End Get
        Set(ByVal Value As Boolean)
            ' Turning exemption on also zeroes the fee's VAT rate; turning it off does not restore
            ' the rate, which has to be set again through InvoiceFeeVat.
            If ChangeProperty(mTaxExemption, Value) Then
                For Each ol As OrderLine In Me.OrderLines
                    ol.SetVatPercentage()
                Next
                If mTaxExemption Then mInvoiceFeeVat = 0
                OnPropertyChange("TaxExemption")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Lines removed with logging that had a picking-list count are kept as clones in
    ''' DeletedPickedLines. Loyalty is undone when logging is on, or when the line is really in
    ''' DeletedItems. The combo-discount pass then runs for the deleted article so dependent
    ''' discount lines can be adjusted or removed.
    ''' </summary>
    Protected Sub OrderLineDeleted(ByVal sender As Object, ByVal e As ItemDeletedEventArgs)
        Dim ol As OrderLine = sender
        If Not e.DoNotLog AndAlso Not mDoNotCheckPickedLines Then
            If ol.PickingListCount <> 0 Then
                Me.DeletedPickedLines.Add(ol.Clone())
            End If
        End If
        If e.DoNotLog = False OrElse Me.OrderLines.DeletedItems.Contains(ol) Then
            ol.DeleteLoyalty()
        End If
        RecalculateComboDiscounts(ol.Article.ID)
        RaiseEvent LineDeleted(sender, e)
    End Sub

    ''' <summary>
    ''' Any list change revalidates, recomputes AllDelivered (True unless some line's count differs
    ''' from its delivered quantity, so an empty list also gives True), refreshes the stock caches
    ''' already filled, and marks the order changed.
    ''' </summary>
    Protected Sub OrderLinesChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ListChangedEventArgs)
        ValidateMe()
        mAllDelivered = True
        For Each ol As OrderLine In OrderLines
            If ol.Count <> ol.Delivered Then
                mAllDelivered = False
                Exit For
            End If
        Next
        If mAllInStock.HasValue Then RefreshAllInStock()
        If mAllInStockCurrentLocation.HasValue Then RefreshAllInStockCurrentLocation()
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.Change)
        OnPropertyChange(String.Empty)
    End Sub

    ''' <summary>
    ''' Checks each stock-controlled line with positive count, first against its own Stock and then
    ''' against a running remainder per article and size/colour, so repeated lines share one stock
    ''' figure. Example: stock 5 and two lines of 3 for the same size pass the first check each
    ''' time, but the remainder goes 5 - 3 = 2 and then 2 - 3 = -1, giving False.
    ''' </summary>
    Private Sub RefreshAllInStock()
        mAllInStock = True
        Dim articleStock As New Dictionary(Of Integer, Dictionary(Of Integer, Decimal))
        For Each ol As OrderLine In OrderLines
            If ol.Count > 0 AndAlso ol.Article.StockControl Then
                If ol.Count > ol.Stock Then
                    mAllInStock = False
                    Exit Sub
                End If
                Dim sizeColorStock As Dictionary(Of Integer, Decimal) = Nothing
                If articleStock.TryGetValue(ol.Article.ID, sizeColorStock) Then
                    If sizeColorStock.ContainsKey(ol.SizeColor.ID) Then
                        sizeColorStock(ol.SizeColor.ID) -= ol.Count
                    Else
                        sizeColorStock(ol.SizeColor.ID) = ol.Stock - ol.Count
                    End If
                Else
                    sizeColorStock = New Dictionary(Of Integer, Decimal)
                    sizeColorStock.Add(ol.SizeColor.ID, ol.Stock - ol.Count)
                    articleStock(ol.Article.ID) = sizeColorStock
                End If
                If sizeColorStock(ol.SizeColor.ID) < 0 Then
                    mAllInStock = False
                    Exit Sub
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same walk as RefreshAllInStock, but against each line's StockCurrentLocation instead of its
    ''' total Stock.
    ''' </summary>
    Private Sub RefreshAllInStockCurrentLocation()
        mAllInStockCurrentLocation = True
        Dim articleStock As New Dictionary(Of Integer, Dictionary(Of Integer, Decimal))
        For Each ol As OrderLine In OrderLines
            If ol.Count > 0 AndAlso ol.Article.StockControl Then
                If ol.Count > ol.StockCurrentLocation Then
                    mAllInStockCurrentLocation = False
                    Exit Sub
                End If
                Dim sizeColorStock As Dictionary(Of Integer, Decimal) = Nothing
                If articleStock.TryGetValue(ol.Article.ID, sizeColorStock) Then
                    If sizeColorStock.ContainsKey(ol.SizeColor.ID) Then
                        sizeColorStock(ol.SizeColor.ID) -= ol.Count
                    Else
                        sizeColorStock(ol.SizeColor.ID) = ol.StockCurrentLocation - ol.Count
                    End If
                Else
                    sizeColorStock = New Dictionary(Of Integer, Decimal)
                    sizeColorStock.Add(ol.SizeColor.ID, ol.StockCurrentLocation - ol.Count)
                    articleStock(ol.Article.ID) = sizeColorStock
                End If
                If sizeColorStock(ol.SizeColor.ID) < 0 Then
                    mAllInStockCurrentLocation = False
                    Exit Sub
                End If
            End If
        Next
    End Sub

    <ALTALIOAttribute(, "d", 70, "Ordredato")> _
    Public Property OrderDate() As Date
        Get
            Return mOrderDate
        End Get
        Set(ByVal Value As Date)
            ' An empty property name is raised because dependent values such as OrderTime read the
            ' same field.
            If ChangeProperty(mOrderDate, Value) Then OnPropertyChange(String.Empty)
        End Set
    End Property

    ''' <summary>
    ''' Returns the same value as OrderDate; only the display format differs, so the time part
    ''' shows.
    ''' </summary>
    <ALTALIOAttribute(, "g", 100, "Ordretid")> _
   Public ReadOnly Property OrderTime() As Nullable(Of Date)
        Get
            Return mOrderDate
        End Get
    End Property

    ''' <summary>
    ''' A due date earlier than the invoice date reads as Nothing, though the stored value is kept
    ''' and SaveMe writes it. Example: invoice date on the 10th and due date on the 5th read as
    ''' Nothing.
    ''' </summary>
    <ALTALIOAttribute(, "d", 100, "Forfallsdato")> _
    Public Property DueDate() As Nullable(Of Date)
        Get
            If mInvoiceDate.HasValue AndAlso mDueDate.HasValue AndAlso mDueDate.Value.Date < mInvoiceDate.Value.Date Then
                Return Nothing
            Else
                Return mDueDate
            End If
        End Get
        Set(ByVal Value As Nullable(Of Date))
            If ChangeProperty(mDueDate, Value) Then OnPropertyChange("DueDate")
        End Set
    End Property

    <ALTALIOAttribute(, , 150, "Merket")> _
    Public Property Reference() As String
        Get
            Return mReference
        End Get
        Set(ByVal Value As String)
            If ChangeProperty(mReference, Value) Then OnPropertyChange("Reference")
        End Set
    End Property

    <ALTALIOAttribute(, , 100, "Deres ref")> _
    Public Property YourRef() As String
        Get
            Return mYourRef
        End Get
        Set(ByVal Value As String)
            ' Revalidates because the EHF rule in ValidateMe requires a non-empty YourRef for some
            ' uninvoiced Credit orders.
            If ChangeProperty(mYourRef, Value) Then
                ValidateMe()
                OnPropertyChange("YourRef")
            End If
        End Set
    End Property

    <ALTALIOAttribute(, "d", 80, "Fakturadato")> _
    Public Property InvoiceDate() As Nullable(Of Date)
        Get
            Return mInvoiceDate
        End Get
        Set(ByVal Value As Nullable(Of Date))
            If ChangeProperty(mInvoiceDate, Value) Then OnPropertyChange(String.Empty)
        End Set
    End Property

    <ALTALIOAttribute(, "t", 80, "Fakturatid")> _
    Public ReadOnly Property InvoiceTime() As Nullable(Of Date)
        Get
            Return mInvoiceDate
        End Get
    End Property

    <ALTALIOAttribute(, , 100, "Bankterminal text")> _
    Public ReadOnly Property RecieptText() As String
        Get
            Return mRecieptText
        End Get
    End Property

    <ALTALIOAttribute(, , 100, "Journalnr")> _
    Public ReadOnly Property AccountingJournalNo() As Integer
        Get
            Return mAccountingJournalNo
        End Get
    End Property

    <ALTALIOAttribute(, , 100, "Alternativ pris")> _
    Public Property UseAlternativePrice() As Boolean
        Get
            Return mUseAlternativePrice
        End Get
        Set(ByVal Value As Boolean)
            ' Each line reacts to the price switch through AlternativePriceChange before bindings
            ' are notified.
            If ChangeProperty(mUseAlternativePrice, Value) Then
                For Each ol As OrderLine In Me.OrderLines
                    ol.AlternativePriceChange()
                Next
                OnPropertyChange("UseAlternativePrice")
            End If
        End Set
    End Property

#Region "Property"
    ''' <summary>
    ''' Created from the cache with DenyCreate set on it. ID changes go to LinkedIDChanged, which
    ''' clears a passive department and throws; AcObject and Project below follow the same pattern.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Link, , 100, "Avdeling")> _
    ReadOnly Property Department() As Department
        Get
            If mDepartment Is Nothing Then
                mDepartment = Cache(Of Department).GetID(mDepartmentID)
                mDepartment.SetDenyCreate(True)
                AddHandler mDepartment.IdChanged, AddressOf Me.LinkedIDChanged
            End If
            Return mDepartment
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Link, , 70, "Objekt")> _
    ReadOnly Property AcObject() As AcObject
        Get
            If mAcObject Is Nothing Then
                mAcObject = Cache(Of AcObject).GetID(mAcObjectID)
                mAcObject.SetDenyCreate(True)
                AddHandler mAcObject.IdChanged, AddressOf Me.LinkedIDChanged
            End If
            Return mAcObject
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Link, , 100, "Prosjekt")> _
    ReadOnly Property Project() As Project
        Get
            If mProject Is Nothing Then
                mProject = Cache(Of Project).GetID(mProjectID)
                mProject.SetDenyCreate(True)
                AddHandler mProject.IdChanged, AddressOf LinkedIDChanged
            End If
            Return mProject
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Link, , 100, "Lager")> _
    ReadOnly Property Location() As Location
        Get
            If mLocation Is Nothing Then
                mLocation = Cache(Of Location).GetID(mLocationID)
                AddHandler mLocation.IdChanged, AddressOf LinkedIDChanged
            End If
            Return mLocation
        End Get
    End Property

    <OverridableFormatAttribute(, "d", 70, "Leveringsdato")> _
    Public Property DeliveryDate() As Nullable(Of Date)
        Get
            Return mDeliveryDate
        End Get
        Set(ByVal Value As Nullable(Of Date))
            If ChangeProperty(mDeliveryDate, Value) Then OnPropertyChange("DeliveryDate")
        End Set
    End Property

    <ALTALIOAttribute(, , 100, "Ordreinfo")> _
    Public Property Info() As String
        Get
            Return mInfo
        End Get
        Set(ByVal Value As String)
            If ChangeProperty(mInfo, Value) Then OnPropertyChange("Info")
        End Set
    End Property
    <ALTALIOAttribute(, , 100, "Plukklisteinfo")> _
    Public Property PLInfo() As String
        Get
            Return mPLInfo
        End Get
        Set(ByVal Value As String)
            If ChangeProperty(mPLInfo, Value) Then OnPropertyChange("PLInfo")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Link, , 110, "Dagsoppgjørsgruppe")> _
    Public ReadOnly Property SelviFenGroup() As SelviFenGroup
        Get
            If mSelviFenGroup Is Nothing Then
                mSelviFenGroup = Cache(Of SelviFenGroup).GetID(mSelviFenGroupID)
                AddHandler mSelviFenGroup.IdChanged, AddressOf LinkedIDChanged
            End If
            Return mSelviFenGroup
        End Get
    End Property

    ''' <summary>
    ''' The stored fee is kept for every order type, but reads as 0 except on Credit orders, so
    ''' Amount, NetAmount and VatAmount include it only there. Values above 99999.999 throw
    ''' OverflowException.
    ''' </summary>
    <ALTALIOAttribute(, "n", 100, "Ekspedisjonsgebyr")> _
    Public Property InvoiceFeeAmount() As Decimal
        Get
            If mOrderType = OrderType.Credit Then
                Return mInvoiceFeeAmount
            Else
                Return 0.0
            End If
        End Get
        Set(ByVal value As Decimal)
            If value > 99999.999 Then Throw New OverflowException("Kan ikke sette høyere gebyr enn 99999,999")
            If ChangeProperty(mInvoiceFeeAmount, value) Then OnPropertyChange("")
        End Set
    End Property

    ''' <summary>
    ''' When the order is tax-exempt or the customer does not pay VAT, any value is replaced by 0;
    ''' otherwise rates above 99.9 throw OverflowException. Reading Customer here may create the
    ''' customer object.
    ''' </summary>
    <ALTALIOAttribute(, "n", 40, "Eksp.geb.mva%")> _
    Public Property InvoiceFeeVat() As Decimal
        Get
            Return mInvoiceFeeVat
        End Get
        Set(ByVal value As Decimal)
            If TaxExemption OrElse Not Customer.VatTax Then
                If ChangeProperty(mInvoiceFeeVat, 0D) Then OnPropertyChange(String.Empty)
            Else
                If value > 99.9 Then Throw New OverflowException("Kan ikke sette høyere mvasats enn 99,9")
                If ChangeProperty(mInvoiceFeeVat, value) Then OnPropertyChange(String.Empty)
            End If
        End Set
    End Property

    ''' <summary>
    ''' On creation, the template's SetDateOnExit and AffectsAvailability are snapshotted.
    ''' OrderTemplateChanged uses the first to act on the template being left, and SaveMe uses the
    ''' second to detect an availability change.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Link, , 60, "Ordremal")> _
    Public ReadOnly Property OrderTemplate() As OrderTemplate
        Get
            If mOrderTemplate Is Nothing Then
                mOrderTemplate = Cache(Of OrderTemplate).GetID(mOrderTemplateID)
                mOrderTemplateSetDateOnExit = mOrderTemplate.SetDateOnExit
                mOrderTemplateAffectsAvailability = mOrderTemplate.AffectsAvailability
                AddHandler mOrderTemplate.IdChanged, AddressOf OrderTemplateChanged
            End If
            Return mOrderTemplate
        End Get
    End Property

    ReadOnly Property DeletedPickedLines() As SmartList(Of OrderLine)
        Get
            ' Created without a parent, unlike the main line list, so it receives no order-level
            ' event routing.
            If mDeletedPickedLines Is Nothing Then mDeletedPickedLines = New SmartList(Of OrderLine)
            Return mDeletedPickedLines
        End Get
    End Property

    <ALTALIOAttribute(, , 50, "Idx gr.")> _
    Public Property IndexGroup() As Integer
        Get
            Return mIndexGroup
        End Get
        Set(ByVal Value As Integer)
            If ChangeProperty(mIndexGroup, Value) Then OnPropertyChange("IndexGroup")
        End Set
    End Property

    <ALTALIOAttribute(, , 50, "Idx Start")> _
    Public Property IndexStart() As Decimal
        Get
            Return mIndexStart
        End Get
        Set(ByVal Value As Decimal)
            If ChangeProperty(mIndexStart, Value) Then
                OnPropertyChange("IndexStart")
                OnPropertyChange("IndexNetAmount")
            End If
        End Set
    End Property

    <ALTALIOAttribute(, , 50, "Idx Stop")> _
    Public Property IndexStop() As Decimal
        Get
            Return mIndexStop
        End Get
        Set(ByVal Value As Decimal)
            If ChangeProperty(mIndexStop, Value) Then
                OnPropertyChange("IndexStop")
                OnPropertyChange("IndexNetAmount")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Scales net by the ratio IndexStop / IndexStart when both are positive, they differ and the
    ''' template has an invoice frequency; otherwise plain net. Example: net 1000 with start 100 and
    ''' stop 105 gives 1050.
    ''' </summary>
    <ALTALIOAttribute(, "n", 70, "Idx netto beløp")> _
    Public ReadOnly Property IndexNetAmount() As Decimal
        Get
            If IndexStart > 0.0 AndAlso IndexStop > 0.0 AndAlso IndexStart <> IndexStop AndAlso OrderTemplate.InvoiceFrequency > 0 Then
                Return Decimal.Round(NetAmount * IndexStop / IndexStart, 2, MidpointRounding.AwayFromZero)
            Else
                Return NetAmount
            End If
        End Get
    End Property

    <ALTALIOAttribute(, , 50, "Abo. ant.")> _
    Public Property NoOfInvoices() As Integer
        Get
            Return mNoOfInvoices
        End Get
        Set(ByVal Value As Integer)
            If ChangeProperty(mNoOfInvoices, Value) Then OnPropertyChange("NumberOfInvoices")
        End Set
    End Property

    <ALTALIOAttribute(, , 100, "Leveringsnavn")> _
    Public Property DeliveryName() As String
        Get
            Return mDeliveryName
        End Get
        Set(ByVal Value As String)
            If ChangeProperty(mDeliveryName, Value) Then OnPropertyChange("DeliveryName")
        End Set
    End Property

    <ALTALIOAttribute(, , 100, "Leveringsadresse1")> _
    Public Property DeliveryAddress1() As String
        Get
            Return mDeliveryAddress1
        End Get
        Set(ByVal Value As String)
            If ChangeProperty(mDeliveryAddress1, Value) Then OnPropertyChange("DeliveryAddress1")
        End Set
    End Property

    <ALTALIOAttribute(, , 100, "Leveringsadresse2")> _
     Public Property DeliveryAddress2() As String
        Get
            Return mDeliveryAddress2
        End Get
        Set(ByVal Value As String)
            If ChangeProperty(mDeliveryAddress2, Value) Then OnPropertyChange("DeliveryAddress2")
        End Set
    End Property

    <ALTALIOAttribute(, , 100, "Leveringspostnr")> _
    Public Property DeliveryZip() As String
        Get
            Return mDeliveryZip
        End Get
        Set(ByVal Value As String)
            ' A known postal code fills DeliveryCity through its property, so that change is
            ' notified too. The code is trimmed and quoted with doubled apostrophes for the
            ' lookup; an unknown code leaves the city as it is.
            If ChangeProperty(mDeliveryZip, Value) Then
                OnPropertyChange("DeliveryZip")
                Dim pc As New PostalCode
                If pc.Fetch("PostalCode='" & mDeliveryZip.Replace("'", "''").Trim & "'") Then
                    DeliveryCity = pc.PostOffice
                End If
            End If
        End Set
    End Property

    <ALTALIOAttribute(, , 100, "Leveringspoststed")> _
   Public Property DeliveryCity() As String
        Get
            Return mDeliveryCity
        End Get
        Set(ByVal Value As String)
            If ChangeProperty(mDeliveryCity, Value) Then OnPropertyChange("DeliveryCity")
        End Set
    End Property

    <ALTALIOAttribute(, , 100, "Leveringstelefon")> _
   Public Property DeliveryPhone() As String
        Get
            Return mDeliveryPhone
        End Get
        Set(ByVal Value As String)
            If ChangeProperty(mDeliveryPhone, Value) Then OnPropertyChange("DeliveryPhone")
        End Set
    End Property

#End Region

    <ALTALIOAttribute(, , 100, "Valutakurs")> _
    Public ReadOnly Property ExchangeRate() As Decimal
        Get
            Return mExchangeRate
        End Get
    End Property

    <ALTALIOAttribute(, , 50, "ValutaISO")> _
    Public ReadOnly Property CurrencyISO() As String
        Get
            Return mCurrencyISO
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Link, , 100, "Bet. bet")> _
       Public ReadOnly Property PaymentTerm() As PaymentTerm
        Get
            If mPaymentTerm Is Nothing Then
                mPaymentTerm = Cache(Of PaymentTerm).GetID(mPaymentTermId)
                AddHandler mPaymentTerm.IdChanged, AddressOf LinkedIDChanged
            End If
            Return mPaymentTerm
        End Get
    End Property

    <ALTALIOAttribute(, , 40, "Ikke samlefaktura")> _
    Public Property NotGroupInvoice() As Boolean
        Get
            Return mNotGroupInvoice
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mNotGroupInvoice, value) Then OnPropertyChange("NotGroupInvoice")
        End Set
    End Property

    <ALTALIOAttribute(, , 100, "Ekstern referanse")> _
    Public Property ExternalRef() As String
        Get
            Return mExternalRef
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mExternalRef, value) Then OnPropertyChange("ExternalRef")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Link, , 100, "Leveringsmåte")> _
    Public ReadOnly Property ShippingMethod() As ShippingMethod
        Get
            If mShippingMethod Is Nothing Then
                mShippingMethod = Cache(Of ShippingMethod).GetID(mShippingMethodId)
                AddHandler mShippingMethod.IdChanged, AddressOf LinkedIDChanged
            End If
            Return mShippingMethod
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Link, , 100, "Øresavrunding")> _
    Public ReadOnly Property RoundingAmount() As Decimal
        Get
            Return mRoundingAmount
        End Get
    End Property

    <ALTALIOAttribute(, , 70, "Ingen purring")> _
    Public Property ExcludeReminders() As Boolean
        Get
            Return mExcludeReminders
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mExcludeReminders, value) Then OnPropertyChange("ExcludeReminders")
        End Set
    End Property

#Region "Funksjoner for forhåndsgenererte Gavekort"
    ''' <summary>
    ''' Runs after the lines are saved, so each line has the database ID the reference is keyed on.
    ''' Every card is attempted even after a failure, and a single warning is thrown at the end,
    ''' when the order itself is already stored.
    ''' </summary>
    Private Sub CentralizedGiftCardRefSave()
        If SoldCards IsNot Nothing Then
            Dim failed As Boolean = False
            For Each oLine In SoldCards
                For Each card In oLine.Value
                    Dim retval As Boolean = ExternalReferences.AddReference(ReferenceType.CentralizedGiftCardNo,
                                            card.GiftCardNo,
                                             oLine.Key.ID)
                    If Not retval Then
                        failed = True
                    End If
                Next
            Next
            If failed = True Then Throw New WarningException("Noe gikk galt da man skulle lagre gavekortnr som er brukt ned på ordrelinjene. " &
                                                             "Dobbelsjekk at alt er ok med gavekortene manuelt!")

        End If
    End Sub
    ''' <summary>
    ''' Only Cash, Webshop and invoiced Credit orders sell cards, and only on lines whose article is
    ''' the configured central gift card article. SoldCards is reset first, so
    ''' CentralizedGiftCardRefSave records only cards sold in this save. The service proxy is
    ''' created once, on the first line that needs it.
    ''' </summary>
    Private Sub CentralizedGiftCardSale()
        SoldCards = Nothing
        If Me.OrderType = OrderType.Cash OrElse Me.OrderType = OrderType.Webshop OrElse (Me.OrderType = OrderType.Credit AndAlso Me.InvoiceNo > 0) Then
            Dim Aktivering As no.galderel.GaldeRelGiftCard.GaldeRelGiftCard = Nothing
            For Each ol As OrderLine In Me.OrderLines
                If ol.Article.ID = Setup.SharedCentralizedGiftCardId Then
                    ' A line is sold only when it is new or has no stored reference yet, so saving
                    ' an order again does not sell its recorded cards a second time.
                    If ol.ID = 0 OrElse String.IsNullOrEmpty(ExternalReferences.GetReference(ReferenceType.CentralizedGiftCardNo, ol.ID)) Then
                        If Aktivering Is Nothing Then Aktivering = New no.galderel.GaldeRelGiftCard.GaldeRelGiftCard()
                        For i As Integer = 0 To ol.Count - 1
                            Dim nr As String = Nothing
                            ' When serial numbers are present, they give the card number for each
                            ' unit and must match the count exactly; otherwise Nothing is passed
                            ' as the number.
                            If ol.SerialNumbers.Count > 0 Then
                                If ol.SerialNumbers.Count <> ol.Count Then Throw New WarningException("Feil antall predefinerte sentrale gavekortnr!")
                                nr = ol.SerialNumbers(i).SerialNumber
                            End If
                            ' One sale per unit at the line's amount divided by its count; the
                            ' caller is identified as computer name and user name, plus an
                            ' encrypted copy of that text.
                            Dim rett As no.galderel.GaldeRelGiftCard.GiftCardSale = Aktivering.Sale(Setup.SharedLicenceNo, nr, ol.Amount / ol.Count, My.Computer.Name & "\" & My.User.Name, Encrypting.Encrypt(My.Computer.Name & "\" & My.User.Name, "ENCRYPTION_KEY_PLACEHOLDER"))
                            ' On any failed sale, every card sold earlier in this pass is
                            ' cancelled before the warning is thrown, so no partial activation
                            ' stays behind; a failed cancel throws a different warning instead.
                            If rett.Result <> 0 Then
                                If SoldCards IsNot Nothing Then
                                    For Each sOrderLine In SoldCards
                                        For Each card In sOrderLine.Value
                                            Dim cresult As no.galderel.GaldeRelGiftCard.GiftCardCancelSale = Aktivering.CancelSale(Setup.SharedLicenceNo, card.GiftCardId, My.Computer.Name & "\" & My.User.Name, Encrypting.Encrypt(My.Computer.Name & "\" & My.User.Name, "ENCRYPTION_KEY_PLACEHOLDER"))
                                            If cresult.Result <> 0 Then Throw New WarningException("Noe gikk feil ved aktivering av gavekort, og noen gavekort kunne ikke deaktiveres!")
                                        Next
                                    Next
                                End If
                                Throw New WarningException("Noe fikk feil ved aktivering av sentralt gavekort. (" & rett.ErrorMessage & ")")
                            Else
                                If SoldCards Is Nothing Then
                                    SoldCards = New Dictionary(Of OrderLine, List(Of no.galderel.GaldeRelGiftCard.GiftCardSale))
                                    SoldCards.Add(ol, New List(Of no.galderel.GaldeRelGiftCard.GiftCardSale))
                                Else
                                    If Not SoldCards.ContainsKey(ol) Then SoldCards.Add(ol, New List(Of no.galderel.GaldeRelGiftCard.GiftCardSale))
                                End If
                                SoldCards(ol).Add(rett)
                            End If
                        Next
                    End If

                End If
            Next
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Validates first and throws a WarningException carrying mError if invalid. Otherwise gift
    ''' cards are sold before any row is written, so a service failure stops the save with nothing
    ''' stored.
    ''' </summary>
    Protected Overrides Sub SaveMe()
        ValidateMe()
        If IsValid Then
            CentralizedGiftCardSale()
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()

            Dim SqlCmd As SqlCommand = SqlCon.CreateCommand
            SqlCmd.Parameters.AddWithValue("CustomerID", ObjectBase.IsNullIDDB(mCustomer, mCustomerID))
            SqlCmd.Parameters.AddWithValue("EmployeeID", ObjectBase.IsNullIDDB(mEmployee, mEmployeeID))
            SqlCmd.Parameters.AddWithValue("OrderType", mOrderType)
            SqlCmd.Parameters.AddWithValue("InvoiceNo", mInvoiceNo)
            SqlCmd.Parameters.AddWithValue("ReducedTax", mAlternativeTax)
            SqlCmd.Parameters.AddWithValue("Reference", mReference).Size = 50
            SqlCmd.Parameters.AddWithValue("YourRef", mYourRef).Size = 50
            SqlCmd.Parameters.AddWithValue("DueDate", ObjectBase.NothingToDBNull(mDueDate))
            SqlCmd.Parameters.AddWithValue("Orderdate", mOrderDate)
            SqlCmd.Parameters.AddWithValue("InvoiceDate", NothingToDBNull(mInvoiceDate))
            SqlCmd.Parameters.AddWithValue("RecieptText", mRecieptText)
            SqlCmd.Parameters.AddWithValue("AccountingJournalNo", mAccountingJournalNo)
            SqlCmd.Parameters.AddWithValue("KidCode", mKidCode)
            SqlCmd.Parameters.AddWithValue("LocationID", IsNullIDDB(mLocation, mLocationID))
            SqlCmd.Parameters.AddWithValue("ProjectID", IsNullIDDB(mProject, mProjectID))
            SqlCmd.Parameters.AddWithValue("DepartmentID", IsNullIDDB(mDepartment, mDepartmentID))
            SqlCmd.Parameters.AddWithValue("RefundNote", mRefundNote)
            SqlCmd.Parameters.AddWithValue("DeliveryDate", NothingToDBNull(mDeliveryDate))
            SqlCmd.Parameters.AddWithValue("Info", mInfo)
            SqlCmd.Parameters.AddWithValue("SelviFenGroupID", IsNullIDDB(mSelviFenGroup, mSelviFenGroupID))
            SqlCmd.Parameters.AddWithValue("InvoiceFeeAmount", mInvoiceFeeAmount)
            SqlCmd.Parameters.AddWithValue("InvoiceFeeVat", mInvoiceFeeVat)
            SqlCmd.Parameters.AddWithValue("OrderTemplateID", IsNullIDDB(mOrderTemplate, mOrderTemplateID))
            SqlCmd.Parameters.AddWithValue("IdxGroup", mIndexGroup)
            SqlCmd.Parameters.AddWithValue("IdxStart", mIndexStart)
            SqlCmd.Parameters.AddWithValue("IdxStop", mIndexStop)
            SqlCmd.Parameters.AddWithValue("NoOfInvoices", mNoOfInvoices)
            SqlCmd.Parameters.AddWithValue("UseAlternativePrice", mUseAlternativePrice)
            ' Delivery text is cut to 50 characters (15 for the zip) before being sent, so longer
            ' input is silently shortened rather than failing the insert or update.
            SqlCmd.Parameters.AddWithValue("DeliveryName", mDeliveryName.Substring(0, Math.Min(mDeliveryName.Length, 50)))
            SqlCmd.Parameters.AddWithValue("DeliveryAddress1", mDeliveryAddress1.Substring(0, Math.Min(mDeliveryAddress1.Length, 50)))
            SqlCmd.Parameters.AddWithValue("DeliveryAddress2", mDeliveryAddress2.Substring(0, Math.Min(mDeliveryAddress2.Length, 50)))
            SqlCmd.Parameters.AddWithValue("DeliveryZip", mDeliveryZip.Substring(0, Math.Min(mDeliveryZip.Length, 15)))
            SqlCmd.Parameters.AddWithValue("DeliveryCity", mDeliveryCity.Substring(0, Math.Min(mDeliveryCity.Length, 50)))
            SqlCmd.Parameters.AddWithValue("PLInfo", mPLInfo)
            SqlCmd.Parameters.AddWithValue("CurrencyID", ObjectBase.IsNullIDDB(Nothing, mCurrencyID))
            SqlCmd.Parameters.AddWithValue("CurrencyISO", mCurrencyISO)
            SqlCmd.Parameters.AddWithValue("ExchangeRate", mExchangeRate)
            SqlCmd.Parameters.AddWithValue("ExchangeUnit", mExchangeUnit)
            SqlCmd.Parameters.AddWithValue("AcObjectID", IsNullIDDB(mAcObject, mAcObjectID))
            SqlCmd.Parameters.AddWithValue("InvoicedCustomerID", IsNullIDDB(mInvoicedCustomer, mInvoicedCustomerID))
            SqlCmd.Parameters.AddWithValue("DeliveryPhone", mDeliveryPhone)
            SqlCmd.Parameters.AddWithValue("AllDelivered", mAllDelivered)
            SqlCmd.Parameters.AddWithValue("NoOfCust", mNoOfCust)
            SqlCmd.Parameters.AddWithValue("ExternalRef", mExternalRef)
            SqlCmd.Parameters.AddWithValue("PaymentTermId", IsNullIDDB(mPaymentTerm, mPaymentTermId))
            SqlCmd.Parameters.AddWithValue("NotGroupInvoice", mNotGroupInvoice)
            SqlCmd.Parameters.AddWithValue("TaxExemption", mTaxExemption)
            SqlCmd.Parameters.AddWithValue("Factoring", mFactoring)
            SqlCmd.Parameters.AddWithValue("ShippingMethodId", IsNullIDDB(mShippingMethod, mShippingMethodId))
            SqlCmd.Parameters.AddWithValue("ExcludeReminders", mExcludeReminders)
            SqlCmd.Parameters.AddWithValue("ExternalLoyalty", mExternalLoyalty)
            ' A new order is inserted, and the OUTPUT clause returns the generated OrderID and
            ' RowVersion in one round trip; OnIdChanged runs once mID is known.
            If mID = 0 Then
                SqlCmd.CommandText = "Insert into Orders (" & _
                    "CustomerID, EmployeeID, OrderType, InvoiceNo, ReducedTax, Reference, " & _
                    "YourRef, Orderdate, DueDate, InvoiceDate, RecieptText, AccountingJournalNo, " & _
                    "KidCode, LocationID, ProjectID, DepartmentID, RefundNote, DeliveryDate, " & _
                    "Info, SelviFenGroupID, InvoiceFeeAmount, InvoiceFeeVat, " & _
                    "OrderTemplateID, IdxGroup, IdxStart, IdxStop, NoOfInvoices, UseAlternativePrice, " & _
                    "DeliveryName, DeliveryAddress1, DeliveryAddress2, DeliveryZip, DeliveryCity, " & _
                    "PLInfo, CurrencyID, CurrencyISO, ExchangeRate, ExchangeUnit, AcObjectID, InvoicedCustomerID, " & _
                    "DeliveryPhone, AllDelivered, NoOfCust, ExternalRef, PaymentTermId, NotGroupInvoice, " & _
                    "TaxExemption, Factoring, ShippingMethodId, ExcludeReminders, ExternalLoyalty" & _
        ") output inserted.OrderId, inserted.RowVersion values (" & _
                    "@CustomerID, @EmployeeID, @OrderType, @InvoiceNo, @ReducedTax, @Reference, " & _
                    "@YourRef, @Orderdate, @DueDate, @InvoiceDate, @RecieptText, @AccountingJournalNo, " & _
                    "@KidCode, @LocationID, @ProjectID, @DepartmentID, @RefundNote, " & _
                    "@DeliveryDate, @Info, @SelviFenGroupID, @InvoiceFeeAmount, " & _
                    "@InvoiceFeeVat, @OrderTemplateID, @IdxGroup, @IdxStart, @IdxStop, @NoOfInvoices, " & _
                    "@UseAlternativePrice, @DeliveryName, " & _
                    "@DeliveryAddress1, @DeliveryAddress2, @DeliveryZip, @DeliveryCity, " & _
                    "@PLInfo, @CurrencyID, @CurrencyISO, @ExchangeRate, @ExchangeUnit, @AcObjectID, @InvoicedCustomerID, " & _
                    "@DeliveryPhone, @AllDelivered, @NoOfCust, @ExternalRef, @PaymentTermId, @NotGroupInvoice, " & _
                    "@TaxExemption, @Factoring, @ShippingMethodId, @ExcludeReminders, @ExternalLoyalty" & _
                    ")"
                ' SQL Server error 1205 (deadlock victim) is retried up to three more times, four
                ' attempts in all; any other error, or a fourth deadlock, is rethrown.
                Dim deadlockCounter As Integer = 0
                Do
                    Try
                        Using sqlRead As SqlDataReader = SqlCmd.ExecuteReader()
                            sqlRead.Read()
                            ChangeProperty(mID, sqlRead.GetInt32(0))
                            mRowVersion = sqlRead.GetValue(1)
                            OnIdChanged()
                        End Using
                        Exit Do
                    Catch ex As SqlException
                        If ex.Number = 1205 AndAlso deadlockCounter < 3 Then
                            deadlockCounter += 1
                        Else
                            Throw
                        End If
                    Catch ex As Exception
                        Throw
                    End Try
                Loop
                ' Records the new order's ID and row version with ObjectVerification.
                ObjectVerification.Write(ObjectVerification.ObjectType.Order, mID, mRowVersion)
            Else
                ' Optimistic concurrency: the update matches only when RowVersion is unchanged
                ' since load, and OUTPUT returns the new version. No row means another user
                ' changed or deleted the order, so the connection is closed and a WarningException
                ' is thrown.
                SqlCmd.Parameters.AddWithValue("OrderID", mID)
                SqlCmd.Parameters.AddWithValue("RowVersion", mRowVersion)
                SqlCmd.CommandText = "Update Orders set CustomerID=@CustomerID, " & _
                    "EmployeeID=@EmployeeID,OrderType=@OrderType,InvoiceNo=@InvoiceNo, " & _
                        "ReducedTax=@ReducedTax, Reference=@Reference, YourRef=@YourRef, " & _
                        "OrderDate=@OrderDate, DueDate=@DueDate, InvoiceDate=@InvoiceDate, " & _
                        "RecieptText=@RecieptText, AccountingJournalNo=@AccountingJournalNo, " & _
                        "KidCode=@KidCode, LocationID=@LocationID, ProjectID=@ProjectID, " & _
                        "DepartmentID=@DepartmentID, RefundNote=@RefundNote, DeliveryDate=@DeliveryDate, " & _
                        "Info=@Info, SelviFenGroupID=@SelviFenGroupID, " & _
                        "InvoiceFeeAmount=@InvoiceFeeAmount, InvoiceFeeVat=@InvoiceFeeVat, " & _
                        "OrderTemplateID=@OrderTemplateID, IdxGroup=@IdxGroup, IdxStart=@IdxStart, " & _
                        "IdxStop=@IdxStop, NoOfInvoices=@NoOfInvoices, UseAlternativePrice=@UseAlternativePrice, " & _
                        "DeliveryName=@DeliveryName, DeliveryAddress1=@DeliveryAddress1, " & _
                        "DeliveryAddress2=@DeliveryAddress2, DeliveryZip=@DeliveryZip, DeliveryCity=@DeliveryCity, " & _
                        "PLInfo=@PLInfo, CurrencyID=@CurrencyID, CurrencyISO=@CurrencyISO, " & _
                        "ExchangeRate=@ExchangeRate, ExchangeUnit=@ExchangeUnit, AcObjectID=@AcObjectID, InvoicedCustomerID=@InvoicedCustomerID, " & _
                        "DeliveryPhone=@DeliveryPhone, AllDelivered=@AllDelivered, NoOfCust=@NoOfCust, " & _
                        "ExternalRef=@ExternalRef, PaymentTermId=@PaymentTermId, NotGroupInvoice=@NotGroupInvoice, " & _
                        "TaxExemption=@TaxExemption, Factoring=@Factoring, ShippingMethodId=@ShippingMethodId, " & _
                        "ExcludeReminders=@ExcludeReminders, ExternalLoyalty=@ExternalLoyalty " & _
                        "output inserted.RowVersion where OrderID=@OrderID and RowVersion=@RowVersion"
                Dim deadlockCounter As Integer = 0
                Dim mdfyResult As Object = Nothing
                Do
                    Try
                        mdfyResult = SqlCmd.ExecuteScalar
                        Exit Do
                    Catch ex As SqlException
                        If ex.Number = 1205 AndAlso deadlockCounter < 3 Then
                            deadlockCounter += 1
                        Else
                            Throw
                        End If
                    Catch ex As Exception
                        Throw
                    End Try
                Loop
                If mdfyResult Is Nothing Then
                    SqlCon.Close()
                    Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_ChangedByOtherUser, GetClassName()))
                End If
                ' ObjectVerification.Update needs both the old and the new version, so it runs
                ' before mRowVersion is replaced.
                ObjectVerification.Update(ObjectVerification.ObjectType.Order, mID, mRowVersion, CType(mdfyResult, Byte()))
                mRowVersion = mdfyResult
            End If
            ' A template swap is logged only when Setup.SharedProVersion is set, with old and new
            ' IDs and the template name; the stored ID is then synced so the next save does not
            ' log it again.
            If mOrderTemplate IsNot Nothing AndAlso mOrderTemplate.ID <> mOrderTemplateID Then
                If Setup.SharedProVersion Then _
                    Log.WriteLog(LogTypeEnum.OrderTemplateChanged, My.Computer.Name, My.User.Name, mID, _
                                 Me.Employee.ID, Me.Employee.Name, Me.Customer.ID, Me.Customer.CustomerNo, _
                                 String.Format("{0} -> {1} ({2})", mOrderTemplateID, mOrderTemplate.ID, mOrderTemplate.Name),
                                 mOrderTemplateID, SelviFenGroup.GetCurrentDtg(Me.Employee).ID, True, Nothing)
                mOrderTemplateID = mOrderTemplate.ID
            End If
            ' When the template's availability effect changed since load or last save, lines that
            ' are otherwise unchanged are gathered so they can raise SharedSaved after the lines
            ' are accepted, since their availability effect moved with the template.
            Dim tempArr As New List(Of OrderLine)
            If mOrderTemplate IsNot Nothing AndAlso mOrderTemplate.AffectsAvailability <> mOrderTemplateAffectsAvailability Then
                For Each ol As OrderLine In OrderLines
                    If Not ol.IsChanged Then tempArr.Add(ol)
                Next
            End If
            If mOrderLines IsNot Nothing Then
                ' Each line's sort order is set to its current list position before the list's
                ' changes are accepted, so the saved order matches the display.
                For i As Integer = 0 To mOrderLines.Count - 1
                    mOrderLines(i).SetSortOrder(i)
                Next
                Try
                    ' Line errors close the shared connection and are rethrown as a
                    ' WarningException naming the order; the header row is already written by this
                    ' point.
                    mOrderLines.AcceptChanges()
                Catch ex As Exception
                    SqlCon.Close()
                    Throw New WarningException("Feil på ordrelinjene på ordre " & mID & vbCrLf & ex.Message)
                End Try
            End If
            For Each ol As OrderLine In tempArr
                ol.RaiseSharedSaved()
            Next
            If mCashPayments IsNot Nothing Then
                Try
                    mCashPayments.AcceptChanges()
                Catch ex As Exception
                    SqlCon.Close()
                    Throw New WarningException("Feil på betalingnene på ordre " & mID & vbCrLf & ex.Message)
                End Try
            End If
            ' The connection is closed before gift card references and metadata are stored;
            ' neither call is given SqlCon here.
            SqlCon.Close()

            CentralizedGiftCardRefSave()
            Metadata.StoreMetadata(Metadata.ObjectType.OrderMetadata, mID, mMetadata)
        Else
            Throw New WarningException("Ordre " & mID & " er ikke gyldig" & vbCrLf & mError)
        End If
        ' Reached only after a successful save, because the invalid branch throws; handler
        ' exceptions are ignored.
        Try
            RaiseEvent SharedSaved(Me, New SavedEventArgs())
        Catch ex As Exception

        End Try
        ' The saved date becomes the new baseline for GetInitialOrderDate, and the template
        ' snapshot is refreshed for the next save.
        nOrderDate = mOrderDate
        If mOrderTemplate IsNot Nothing Then mOrderTemplateAffectsAvailability = mOrderTemplate.AffectsAvailability
    End Sub

    ''' <summary>
    ''' Returns one Order per matching row, built by the reader constructor; Filter is appended raw
    ''' after " where ", and Nothing or empty returns every order.
    ''' </summary>
    Public Shared Function GetList(ByVal Filter As String) As List(Of Order)
        GetList = New List(Of Order)
        Using SqlCon As New SqlConnection(Database.CurrentDatabase)
            Dim SqlCmd As New SqlCommand(BaseSQL, SqlCon)
            If Not String.IsNullOrEmpty(Filter) Then SqlCmd.CommandText &= " where " & Filter
            SqlCon.Open()
            Dim SqlRd As SqlDataReader = SqlCmd.ExecuteReader
            While SqlRd.Read
                Dim o As New Order(SqlRd)
                GetList.Add(o)
            End While
            SqlRd.Close()
            SqlCon.Close()
            ' Above the threshold from DbStatistics.GetThreshold (given 1200), lines, customers,
            ' employees, templates and VAT rules are loaded in bulk instead of one query per order
            ' on first access. Line types below 2 or NULL are loaded, and the same Filter is
            ' reused inside a subquery.
            If GetList.Count > DbStatistics.GetThreshold(GetType(Order), 1200) Then
                Try
                    Dim olDictionary As New Dictionary(Of Integer, SmartList(Of OrderLine))
                    For Each ol As OrderLine In OrderLine.GetList("(LineType<2 or linetype is null) and orderid in (select orderid from orders where " & Filter & ")")
                        If Not olDictionary.ContainsKey(ol.GetOrderId) Then olDictionary(ol.GetOrderId) = New SmartList(Of OrderLine)
                        olDictionary(ol.GetOrderId).Add(ol)
                    Next
                    ''KEYWORDS: mVatRules
                    Dim vatSmartList As New SmartList(Of VatRule)("(1=1) order by ArticleID desc, ArticleGroupID desc, " & _
                                    "CustomerID desc, CustomerGroupID desc, VatType")
                    Cache(Of Customer).FillCache(New SmartList(Of Customer)("status=status and customerid in " & _
                                                 "(select customerid from orders where " & Filter & ")"))
                    Cache(Of Employee).FillCache(New SmartList(Of Employee)(True))
                    Cache(Of OrderTemplate).FillCache(New SmartList(Of OrderTemplate)(True))
                    For Each o As Order In GetList
                        ' TryGetValue writes straight into o.mOrderLines, and each loaded line is
                        ' reparented with the same event wiring as the OrderLines getter. Orders
                        ' with no lines keep Nothing and create their list lazily.
                        If olDictionary.TryGetValue(o.ID, o.mOrderLines) Then
                            For i As Integer = 0 To o.mOrderLines.Count - 1
                                o.mOrderLines(i).mParent = o
                            Next
                            AddHandler o.mOrderLines.NewAdded, AddressOf o.NewOrderLineAdded
                            AddHandler o.mOrderLines.IsChangedChanged, AddressOf o.ChildrenIsChanged
                            AddHandler o.mOrderLines.IsValidChanged, AddressOf o.ChildrenIsValid
                            AddHandler o.mOrderLines.ListChanged, AddressOf o.OrderLinesChanged
                            AddHandler o.mOrderLines.ItemDeleted, AddressOf o.OrderLineDeleted
                        End If
                        ' Linked objects are assigned directly with their handlers attached, so
                        ' the lazy Customer getter, and with it ReloadDiscounts, does not run;
                        ' discounts load later through GetCustomerDiscounts.
                        o.mCustomer = New Customer(Cache(Of Customer).GetID(o.mCustomerID))
                        AddHandler o.mCustomer.IdChanged, AddressOf o.CustomerIdChanged
                        o.mEmployee = New Employee(Cache(Of Employee).GetID(o.mEmployeeID))
                        AddHandler o.mEmployee.IdChanged, AddressOf o.EmployeeIdChanged
                        o.mOrderTemplate = New OrderTemplate(Cache(Of OrderTemplate).GetID(o.mOrderTemplateID))
                        o.mOrderTemplateSetDateOnExit = o.mOrderTemplate.SetDateOnExit
                        o.mOrderTemplateAffectsAvailability = o.mOrderTemplate.AffectsAvailability
                        AddHandler o.mOrderTemplate.IdChanged, AddressOf o.OrderTemplateChanged
                        ' VAT rules come from one shared list ordered like ReloadVatRules,
                        ' narrowed per customer by VatRule.GetRules.
                        o.mVatRules = VatRule.GetRules(vatSmartList, o.mCustomer)
                    Next
                Catch ex As Exception
                    Throw
                Finally
                    ' The three caches are cleared in Finally even when loading fails, so
                    ' bulk-loaded entries do not outlive this call.
                    Cache(Of Customer).ClearCache()
                    Cache(Of Employee).ClearCache()
                    Cache(Of OrderTemplate).ClearCache()
                End Try
            End If
        End Using
    End Function

    ''' <summary>
    ''' A new order (ID 0) is always valid; otherwise a fresh connection checks that the stored
    ''' RowVersion still matches, which tells callers whether a save would be rejected as changed by
    ''' another user.
    ''' </summary>
    Public Function CheckValidRowVersion() As Boolean
        If mID = 0 Then
            Return True
        Else
            Using rvCon As New SqlConnection(Database.CurrentDatabase)
                Using rvCmd As New SqlCommand("Select 1 from orders where orderid=@OrderId and RowVersion=@RowVersion", rvCon)
                    rvCmd.Parameters.Add("OrderId", SqlDbType.Int).Value = mID
                    rvCmd.Parameters.Add("RowVersion", SqlDbType.VarBinary).Value = mRowVersion
                    rvCon.Open()
                    If rvCmd.ExecuteScalar() Is Nothing Then Return False
                    Return True
                End Using
            End Using
        End If
    End Function

    ''' <summary>
    ''' Confirms the row version first, so a row another user changed is not deleted. Lines and
    ''' payments are marked deleted and accepted before the header row is removed.
    ''' </summary>
    Protected Overrides Sub DeleteMe()
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Dim SqlCmd As SqlCommand = SqlCon.CreateCommand
        SqlCmd.Parameters.AddWithValue("OrderID", mID)
        SqlCmd.Parameters.AddWithValue("RowVersion", mRowVersion)
        SqlCmd.CommandText = "Select OrderId from orders where OrderId=@OrderId and RowVersion=@RowVersion"
        If SqlCmd.ExecuteScalar = 0 Then
            SqlCon.Close()
            Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteChanged, mID))
        End If
        Me.OrderLines.MarkItemsDeleted()
        Me.OrderLines.AcceptChanges()
        Me.CashPayments.MarkItemsDeleted()
        Me.CashPayments.AcceptChanges()
        SqlCmd.CommandText = "Delete from Orders where OrderID=@OrderID"
        Try
            SqlCmd.ExecuteNonQuery()
        Catch ex As SqlException
            ' SQL Server error 547 (constraint conflict) becomes a WarningException naming the
            ' order and the table taken from the error text; the connection is closed in Finally
            ' either way.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, _
                                                         mID, Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
        ' The ObjectVerification entry is removed only after the delete succeeds; a SharedDelete
        ' handler that throws is ignored.
        ObjectVerification.Delete(ObjectVerification.ObjectType.Order, mID, mRowVersion)
        Try
            RaiseEvent SharedDelete(Me, New DeletedEventArgs())
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Reads by column ordinal in BaseSQL order. NULL columns fall back to zero, False, empty
    ''' strings or Nothing, NoOfInvoices to -1 and the order date to a fixed default. RowVersion is
    ''' read without a NULL check.
    ''' </summary>
    Protected Sub FillFromReader(ByVal SqlReader As SqlDataReader)
        mID = SqlReader.Item(0)
        mCustomerID = PELLANOR.ObjectBase.IsNull(SqlReader.Item(1), 0)
        mEmployeeID = PELLANOR.ObjectBase.IsNull(SqlReader.Item(2), 0)
        mOrderType = PELLANOR.ObjectBase.IsNull(SqlReader.Item(3), DRANEVEX.OrderType.None)
        mInvoiceNo = PELLANOR.ObjectBase.IsNull(SqlReader.Item(4), 0)
        mAlternativeTax = PELLANOR.ObjectBase.IsNull(SqlReader.Item(5), False)
        mOrderDate = PELLANOR.ObjectBase.IsNull(SqlReader.Item(6), New Date(2005, 6, 1))
        mReference = PELLANOR.ObjectBase.IsNull(SqlReader.Item(7), String.Empty)
        mYourRef = PELLANOR.ObjectBase.IsNull(SqlReader.Item(8), String.Empty)
        mDueDate = PELLANOR.ObjectBase.IsNull(SqlReader.Item(9), Nothing)
        mInvoiceDate = PELLANOR.ObjectBase.IsNull(SqlReader.Item(10), Nothing)
        mRecieptText = PELLANOR.ObjectBase.IsNull(SqlReader.Item(11), String.Empty)
        mAccountingJournalNo = PELLANOR.ObjectBase.IsNull(SqlReader.Item(12), 0)
        mRowVersion = SqlReader.Item(13)
        mKidCode = PELLANOR.ObjectBase.IsNull(SqlReader.Item(14), String.Empty)
        mLocationID = PELLANOR.ObjectBase.IsNull(SqlReader.Item(15), 0)
        mProjectID = PELLANOR.ObjectBase.IsNull(SqlReader.Item(16), 0)
        mDepartmentID = PELLANOR.ObjectBase.IsNull(SqlReader.Item(17), 0)
        mRefundNote = PELLANOR.ObjectBase.IsNull(SqlReader.Item(18), False)
        mDeliveryDate = PELLANOR.ObjectBase.IsNull(SqlReader.Item(19), Nothing)
        mInfo = PELLANOR.ObjectBase.IsNull(SqlReader.Item(20), String.Empty)
        mSelviFenGroupID = PELLANOR.ObjectBase.IsNull(SqlReader.Item(21), 0)
        mInvoiceFeeAmount = PELLANOR.ObjectBase.IsNull(SqlReader.Item(22), 0)
        mInvoiceFeeVat = PELLANOR.ObjectBase.IsNull(SqlReader.Item(23), 0)
        mOrderTemplateID = PELLANOR.ObjectBase.IsNull(SqlReader.Item(24), 0)
        mIndexGroup = PELLANOR.ObjectBase.IsNull(SqlReader.Item(25), 0)
        mIndexStart = PELLANOR.ObjectBase.IsNull(SqlReader.Item(26), 0)
        mIndexStop = PELLANOR.ObjectBase.IsNull(SqlReader.Item(27), 0)
        mNoOfInvoices = PELLANOR.ObjectBase.IsNull(SqlReader.Item(28), -1)
        mUseAlternativePrice = PELLANOR.ObjectBase.IsNull(SqlReader.Item(29), False)
        mDeliveryName = PELLANOR.ObjectBase.IsNull(SqlReader.Item(30), String.Empty)
        mDeliveryAddress1 = PELLANOR.ObjectBase.IsNull(SqlReader.Item(31), String.Empty)
        mDeliveryAddress2 = PELLANOR.ObjectBase.IsNull(SqlReader.Item(32), String.Empty)
        mDeliveryZip = PELLANOR.ObjectBase.IsNull(SqlReader.Item(33), String.Empty)
        mDeliveryCity = PELLANOR.ObjectBase.IsNull(SqlReader.Item(34), String.Empty)
        mPLInfo = PELLANOR.ObjectBase.IsNull(SqlReader.Item(35), String.Empty)
        mCurrencyID = PELLANOR.ObjectBase.IsNull(SqlReader.Item(36), 0)
        mCurrencyISO = PELLANOR.ObjectBase.IsNull(SqlReader.Item(37), String.Empty)
        mExchangeRate = PELLANOR.ObjectBase.IsNull(SqlReader.Item(38), 0)
        mExchangeUnit = PELLANOR.ObjectBase.IsNull(SqlReader.Item(39), 0)
        mAcObjectID = PELLANOR.ObjectBase.IsNull(SqlReader.Item(40), 0)
        mInvoicedCustomerID = PELLANOR.ObjectBase.IsNull(SqlReader.Item(41), 0)
        mDeliveryPhone = PELLANOR.ObjectBase.IsNull(SqlReader.Item(42), String.Empty)
        mAllDelivered = PELLANOR.ObjectBase.IsNull(SqlReader.Item(43), False)
        mNoOfCust = PELLANOR.ObjectBase.IsNull(SqlReader.Item(44), 0)
        mExternalRef = PELLANOR.ObjectBase.IsNull(SqlReader.Item(45), String.Empty)
        mPaymentTermId = PELLANOR.ObjectBase.IsNull(SqlReader.Item(46), 0)
        mNotGroupInvoice = PELLANOR.ObjectBase.IsNull(SqlReader.Item(47), False)
        mTaxExemption = PELLANOR.ObjectBase.IsNull(SqlReader.Item(48), False)
        mFactoring = PELLANOR.ObjectBase.IsNull(SqlReader.Item(49), False)
        mShippingMethodId = PELLANOR.ObjectBase.IsNull(SqlReader.Item(50), 0)
        mExcludeReminders = PELLANOR.ObjectBase.IsNull(SqlReader.Item(51), False)
        If SqlReader.IsDBNull(52) Then
            mExternalLoyalty = String.Empty
        Else
            mExternalLoyalty = SqlReader.GetString(52)
        End If
    End Sub

    ''' <summary>
    ''' Without a reader passed in, a command is built from BaseSQL and the filter, using
    ''' CloseConnection so closing the reader also closes SqlCon, and SingleRow when the reader is
    ''' closed here.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim SqlCmd As SqlCommand = SqlCon.CreateCommand
            SqlCmd.CommandText = BaseSQL
            If Filter <> "" Then SqlCmd.CommandText &= " where " & Filter
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            If CloseReader Then
                SqlReader = SqlCmd.ExecuteReader(CommandBehavior.CloseConnection Or CommandBehavior.SingleRow)
            Else
                SqlReader = SqlCmd.ExecuteReader(CommandBehavior.CloseConnection)
            End If
        End If
        If SqlReader.Read Then
            FillFromReader(SqlReader)
            If CloseReader Then SqlReader.Close()
            ' Property notifications are held back while linked objects are re-pointed, then one
            ' broadcast is sent at the end.
            SetRaisePropertyChanged(False)
            ' The IdChanged handler is removed around the ID change, so loading does not run
            ' CustomerIdChanged's edit-time logic such as the blocked-customer throw, price reload
            ' or delivery-address copy; discounts and VAT rules are reloaded here directly
            ' instead.
            If mCustomer IsNot Nothing Then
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
            ' Only collections and linked objects already created are refreshed; those never read
            ' stay Nothing and load lazily for the new row.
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
                ' Refilled lines get the forwarding handlers, since lines loaded this way do not
                ' pass through NewOrderLineAdded.
                mOrderLines.Fill(Me)
                HookOrderLineEvents()
            End If
            If mSelviFenGroup IsNot Nothing Then mSelviFenGroup.ID = mSelviFenGroupID
            If mDeletedPickedLines IsNot Nothing Then mDeletedPickedLines.Clear()
            mMetadata = Nothing

            nOrderDate = mOrderDate

            ' The loaded order is marked original and unchanged before validation, so ValidateMe
            ' and OnIdChanged see the new row.
            SetObjectState(IObjectBase.ObjectStateEnum.Original)
            SetIsChanged(False)
            ValidateMe()
            OnIdChanged()
            SetRaisePropertyChanged(True)
            OnPropertyChange(String.Empty)
            Return True
        Else
            ' No matching row: the reader (and with CloseConnection its connection) is closed and
            ' False tells the caller to fall back, as New(ID) does with Init.
            SqlReader.Close()
            Return False
        End If
    End Function

    Public Sub SendGuiNotification(value As GuiNotification)
        RaiseEvent GuiNotification(Me, value)
    End Sub

    ''' <summary>
    ''' Brukes ved å legge til en ny ordrelinje og denne ordrelinjen kanskje kan være med på å danne en ny kombodiskonto.
    ''' </summary>
    ''' <param name="articleId">Denne vil bare sjekke dersom denne angitte vare Id er med i en kombo</param>
    Public Sub RecalculateComboDiscounts(ByVal articleId As Integer)
        ' Skipped when the session switch is set or the article is not part of any combo.
        If mDoNotCheckComboDiscounts Then Exit Sub
        If Not ComboDiscount.ArticleExists(articleId) Then Exit Sub
        ' olDic holds, per line, the count not yet used by a combo match; lines used up are
        ' removed from it.
        Dim olDic As New Dictionary(Of OrderLine, Decimal)
        ' Protected lines whose article is a combo-discount article are discount lines from an
        ' earlier pass. Each one reused below leaves this list, and whatever is left at the end is
        ' removed.
        Dim deletedCombos As New List(Of OrderLine)
        For Each ol As OrderLine In OrderLines
            If ol.Protected AndAlso ComboDiscount.ComboDiscountExists(ol.Article) Then
                deletedCombos.Add(ol)
            End If
            olDic.Add(ol, ol.Count)
        Next
        For Each combo As ComboDiscount In ComboDiscount.GetCombos()
            ' Each pass of this loop looks for one more match of the same combo, using up its
            ' required count, and stops when the remaining counts no longer reach combo.Count.
            Do
                'Sjekker først antallet man må ha av varer fra combo for at den skal være aktiv.
                Dim gyldigCount As Decimal = combo.Count
                Dim Count As Decimal = 0
                Dim OlarLst As New Dictionary(Of OrderLine, Decimal)
                For Each kvpair As KeyValuePair(Of OrderLine, Decimal) In olDic
                    If ComboDiscount.ComboExists(combo, kvpair.Key.Article) Then
                        ' Only lines whose own discount is at or below the combo's limit count.
                        ' Count sums all qualifying units, while OlarLst records just enough units
                        ' to fill the combo. Example: combo needs 3, line A has 2 and line B has
                        ' 2; A gives 2 and B gives 1, with Count 4.
                        If kvpair.Key.Discount <= combo.DiscountLimit Then
                            Count += kvpair.Value
                            If kvpair.Value > 0 AndAlso gyldigCount > 0 Then
                                If kvpair.Value < gyldigCount Then
                                    OlarLst.Add(kvpair.Key, kvpair.Value)
                                    gyldigCount -= kvpair.Value
                                Else
                                    OlarLst.Add(kvpair.Key, gyldigCount)
                                    gyldigCount = 0
                                End If
                            End If
                        End If
                    End If
                Next
                ' Units used are taken from olDic, so they cannot join a second match. Continuing
                ' the example, A is removed and B drops to 1; the next pass counts 1 and exits.
                If Count >= combo.Count Then
                    'Trekk antallet som brukes i kombokobberingen fra dictionariet slik vi ikke kobber for de samme varerene en gang til.
                    For Each kvPair As KeyValuePair(Of OrderLine, Decimal) In OlarLst
                        If kvPair.Value < olDic(kvPair.Key) Then
                            olDic(kvPair.Key) -= kvPair.Value
                        Else
                            olDic.Remove(kvPair.Key)
                        End If
                    Next
                    'Her skal vi finne beløpet på rabatten vi skal gi.
                    Dim discountAmount As Decimal = 0
                    ' CheapestDiscount is the percentage of the lowest unit amount; Discount is
                    ' the percentage of the used units' value; DiscountAmount is the fixed amount;
                    ' PackagePrice is the used units' value minus the package price. Example:
                    ' units of 100 twice and 50 once at 10% give (200 + 50) x 0.10 = 25.
                    Select Case combo.DiscountType
                        Case DiscountTypeEnum.CheapestDiscount
                            'Da skal vi finne den billigste varene i OlarList og bruker den som prisgrunnlag for prosentrabatten.
                            discountAmount = Decimal.MaxValue
                            For Each kvPair As KeyValuePair(Of OrderLine, Decimal) In OlarLst
                                If kvPair.Key.Amount / kvPair.Key.Count < discountAmount Then
                                    discountAmount = kvPair.Key.Amount / kvPair.Key.Count
                                End If
                            Next
                            discountAmount *= combo.Amount / 100
                        Case DiscountTypeEnum.Discount
                            'Da skal vi lage en sammenlagt verdi av alle varene som har vært involvert i kombokobberingen og dette blir prisgrunnlaget for prosentrabatten.
                            For Each kvPair As KeyValuePair(Of OrderLine, Decimal) In OlarLst
                                discountAmount += (kvPair.Key.Amount / kvPair.Key.Count) * kvPair.Value
                            Next
                            discountAmount *= combo.Amount / 100
                        Case DiscountTypeEnum.DiscountAmount
                            'Da skal vi gi discountAmount som rabattbeløp og legge på kombonavnet som tekst på linjen.
                            discountAmount = combo.Amount
                        Case DiscountTypeEnum.PackagePrice
                            'Da skal vi regne ut det FULLE beløpet for alle varene man har vært involvert i kombokobberingen og trekke fra combo.Amount som eventuell nyPris,
                            'dette blir beløpet vi skal gi som rabatt. Også legge på kombonavnet som tekst på ordrelinjen.
                            For Each kvPair As KeyValuePair(Of OrderLine, Decimal) In OlarLst
                                discountAmount += (kvPair.Key.Amount / kvPair.Key.Count) * kvPair.Value
                            Next
                            discountAmount -= combo.Amount
                    End Select
                    ' A discount of zero or less adds no line, but the units stay used up. An
                    ' earlier discount line with the same article and combo name is reused, with
                    ' price updated and discount zeroed only if the amount differs, then the loop
                    ' jumps on to the next match.
                    If discountAmount > 0 Then
                        For Each ovl As OrderLine In deletedCombos
                            If ovl.Article.ID = combo.Article.ID AndAlso ovl.Description = combo.Name Then
                                If Not ovl.Amount = discountAmount Then
                                    ovl.SetProtected(False)
                                    ovl.SetPrice(discountAmount, OLPriceType.Unknown)
                                    ovl.SetDiscount(0.0, OLDiscountType.Unknown)
                                    ovl.SetProtected(True)
                                End If
                                deletedCombos.Remove(ovl)
                                GoTo LetsContinue
                            End If
                        Next
                        'Ny kombo-rabatt-ordrelinje.
                        Dim No As OrderLine = OrderLines.AddNew()
                        No.ArticleNo = combo.Article.ArticleNo
                        No.Count = -1
                        No.SetDiscount(0.0, OLDiscountType.Unknown)
                        No.SetPrice(discountAmount, OLPriceType.Unknown)
                        No.SetDescription(combo.Name)
                        No.SetProtected(True)
                    End If
                Else
                    Exit Do
                End If
LetsContinue:
            Loop
        Next
        'Sletter kombodiscount ordrelinjene som var forrige gang og som det ikke var grunnlag for nå.
        For Each ovl As OrderLine In deletedCombos
            ovl.SetProtected(False)
            OrderLines.Remove(ovl)
        Next
    End Sub

#Region "Forhåndsgenererte Gavekort"
    ''' <summary>
    ''' Cards sold during the current save, per order line; CentralizedGiftCardSale fills it and
    ''' CentralizedGiftCardRefSave reads it after the lines have their IDs.
    ''' </summary>
    Private SoldCards As Dictionary(Of OrderLine, List(Of no.galderel.GaldeRelGiftCard.GiftCardSale))
#End Region

    Public Sub AddOrderLine(ByVal ArticleNo As String)
        AddOrderLine(ArticleNo, 1)
    End Sub
    Public Sub AddOrderLine(ByVal ArticleNo As String, ByVal Count As Decimal)
        ' Uses the order's employee, no preset price, size/colour or location.
        AddOrderLine(ArticleNo, Count, ObjectBase.ISNullID(mEmployee, mEmployeeID), Nothing, 0, 0)
    End Sub
    Public Sub AddOrderLine(ByVal ArticleNo As String, ByVal Count As Decimal, ByVal EmployeeID As Integer)
        AddOrderLine(ArticleNo, Count, EmployeeID, Nothing, 0, 0)
    End Sub
    Public Sub AddOrderLine(ByVal ArticleNo As String, ByVal Count As Decimal, ByVal EmployeeID As Integer, ByVal NetPrice As Nullable(Of Decimal))
        AddOrderLine(ArticleNo, Count, EmployeeID, NetPrice, 0, 0)
    End Sub
    ''' <summary>
    ''' Creates the line, wires its events, sets the article, and then either merges the count into
    ''' an equal existing line or adds the new one. A PriceWanted handler is attached only when no
    ''' net price is given, so a supplied price is not asked for. A non-zero SizeColorId answers the
    ''' size prompt from mSizeColorToSet instead of asking the UI.
    ''' </summary>
    Public Sub AddOrderLine(ByVal ArticleNo As String, ByVal Count As Decimal, ByVal EmployeeID As Integer, ByVal NetPrice As Nullable(Of Decimal), ByVal SizeColorId As Integer, ByVal LocationId As Integer)
        Dim ol As New OrderLine(Me)
        If Not NetPrice.HasValue Then AddHandler ol.PriceWanted, AddressOf onPriceWanted
        AddHandler ol.CostWanted, AddressOf OnCostWanted
        AddHandler ol.ChooseArticle, AddressOf onChooseArticle
        AddHandler ol.SerialNumbersWanted, AddressOf OnSerialNumbersWanted
        AddHandler ol.CountWanted, AddressOf onCountWanted
        AddHandler ol.CreateArticleNotFound, AddressOf onCreateArticleNotFound
        If SizeColorId <> 0 Then
            mSizeColorToSet = SizeColorId
            AddHandler ol.ChooseSizeColor, AddressOf SetSizeColor
        Else
            AddHandler ol.ChooseSizeColor, AddressOf OnChooseSizeColor
        End If
        Try
            ' A CancelException while setting the article number ends the call quietly with
            ' nothing added; other errors propagate.
            ol.ArticleNo = ArticleNo
        Catch ex As Exception
            If TypeOf ex Is CancelException Then
                Exit Sub
            Else
                Throw
            End If
        End Try

        ' The line gets its own employee or location only when they differ from the order's or are
        ' given, and otherwise keeps the defaults it took from the order.
        If Not EmployeeID = ObjectBase.ISNullID(mEmployee, mEmployeeID) Then ol.Employee.ID = EmployeeID
        If LocationId <> 0 Then ol.Location.ID = LocationId
        ' Count still 0 after the article is set: the requested count is applied here. Any other
        ' count was already set while the article was assigned, and the requested Count is not
        ' applied.
        If ol.Count = 0 Then
            If NetPrice.HasValue Then ol.SetNetPrice(NetPrice.Value, OLPriceType.Unknown)
            ' Merging is skipped when disabled, when the order's employee has DenyDelete
            ' DeniedButLast, for loyalty-program articles and for non-positive counts. The first
            ' line that EqualsOrderline accepts takes the count, and the new line is dropped.
            If Not mDoNotMergeLines AndAlso mEmployee.DenyDelete <> DenyDeleteEnum.DeniedButLast AndAlso ol.Article.LoyaltyProgramId = 0 AndAlso Count > 0 Then
                For Each oOl As OrderLine In Me.OrderLines
                    'Hvis noe finnes fra før skal dette slås sammen med eksisterende linjer.
                    If oOl.EqualsOrderline(ol) Then
                        oOl.Count += Count
                        ol = Nothing
                        Exit Sub
                    End If
                Next
            End If
            Me.OrderLines.Add(ol)
            ' The count is set only after the line joins the list, and a given net price is set
            ' again afterwards so setting the count does not override it.
            ol.SetCount(Count, True)
            If NetPrice.HasValue Then ol.NetPrice = NetPrice.Value
        Else
            If NetPrice.HasValue Then ol.NetPrice = NetPrice.Value
            Me.OrderLines.Add(ol)
        End If
    End Sub
    Public Sub onChooseArticle(ByVal sender As Object, ByVal e As DRANEVEX.ChooseArticleEventArgs)
        RaiseEvent ChooseArticle(sender, e)
    End Sub

    ''' <summary>
    ''' GetCustomerDiscount takes the first match, so the ORDER BY sets precedence: article before
    ''' article groups and manufacturer, then customer-specific before group-specific, then price
    ''' type and larger discount. With DESC, SQL Server sorts NULLs last, so specific rules come
    ''' before general ones; the invoice-customer branch builds the same ordering with CASE
    ''' expressions.
    ''' </summary>
    Private Sub ReloadDiscounts()
        If mCustomerDiscounts Is Nothing Then mCustomerDiscounts = New SmartList(Of CustomerDiscount)
        ' With Setup.SharedIncludeInvoiceCustomerDiscount set and an invoice customer present,
        ' that customer's and its group's discounts are also included. Expired entries (ValidUntil
        ' past) are left out in both branches.
        If Setup.SharedIncludeInvoiceCustomerDiscount AndAlso Me.Customer.InvoiceCustomer.ID > 0 Then
            mCustomerDiscounts.Fill("(ValidUntil is null or ValidUntil>getdate()) and " &
                                                      "(" & _
                                                      "CustomerGroupID is null or CustomerGroupID in (" & Me.Customer.CustomerGroup.ID & "," & Me.Customer.InvoiceCustomer.CustomerGroup.ID & ")" & _
                                                      ") and " & _
                                                      "(" & _
                                                      "CustomerID is null or CustomerID in (" & Me.Customer.ID & "," & Me.Customer.InvoiceCustomer.ID & ")" & _
                                                      ") " & _
                                                      "order by ArticleID desc, ArticleGroup2ID desc, ArticleGroupID desc, ManufacturerId desc, case when customerid is null then null else 1 end desc, case when CustomerGroupID is null then null else 1 end desc, PriceType desc, Discount desc")
        Else
            mCustomerDiscounts.Fill("(ValidUntil is null or ValidUntil>getdate()) and " &
                                                              "(" & _
                                                              "CustomerGroupID is null or CustomerGroupID=" & Me.Customer.CustomerGroup.ID & _
                                                              ") and " & _
                                                              "(" & _
                                                              "CustomerID is null or CustomerID=" & Me.Customer.ID & _
                                                              ") " & _
                                                              "order by ArticleID desc, ArticleGroup2ID desc, ArticleGroupID desc, ManufacturerId desc, CustomerID desc, CustomerGroupID desc, PriceType desc, Discount desc")
        End If
    End Sub

    Public Function GetRowVersion() As Object
        Return Me.mRowVersion
    End Function

    ''' <summary>
    ''' Loads rules for the customer, its group or everyone, with more specific rules ordered first,
    ''' as GetVatRule takes the first match.
    ''' </summary>
    Private Sub ReloadVatRules()
        mVatRules = New SmartList(Of VatRule)("(" & _
                                                      "CustomerGroupID is null or CustomerGroupID=" & Me.Customer.CustomerGroup.ID & _
                                                      ") and " & _
                                                      "(" & _
                                                      "CustomerID is null or CustomerID=" & Me.Customer.ID & _
                                                      ") " & _
                                                      "order by ArticleID desc, ArticleGroupID desc, CustomerID desc, CustomerGroupID desc, VatType")
    End Sub

    Public Function GetInitialOrderDate() As Date
        Return nOrderDate
    End Function

    ''' <summary>
    ''' Returns the first rule that applies to the article, loading rules if needed; with no match
    ''' it returns a new default VatRule instead of Nothing.
    ''' </summary>
    Public Function GetVatRule(ByVal Article As Article) As VatRule
        If mVatRules Is Nothing Then ReloadVatRules()
        For Each vr As VatRule In mVatRules
            If vr.HasRule(Article) Then Return vr
        Next
        Return New VatRule
    End Function

    Private Function GetCustomerDiscounts() As SmartList(Of CustomerDiscount)
        If mCustomerDiscounts Is Nothing Then ReloadDiscounts()
        Return mCustomerDiscounts
    End Function
    ''' <summary>
    ''' First discount that applies to the article and count, in the precedence set by
    ''' ReloadDiscounts; Nothing when none applies.
    ''' </summary>
    Public Function GetCustomerDiscount(ByVal Article As Article, ByVal Count As Decimal) As CustomerDiscount
        For Each cd As CustomerDiscount In GetCustomerDiscounts()
            If cd.HasDiscount(Article, Count) Then Return cd
        Next
        Return Nothing
    End Function

    Public Sub onPriceWanted(ByVal sender As Object, ByVal e As DRANEVEX.PriceWantedEventArgs)
        RaiseEvent PriceWanted(sender, e)
    End Sub

    Public Sub OnCostWanted(ByVal sender As Object, ByVal e As DRANEVEX.CostWantedEventArgs)
        RaiseEvent CostWanted(sender, e)
    End Sub

    Public Sub onCountWanted(ByVal sender As Object, ByVal e As DRANEVEX.CountWantedEventArgs)
        RaiseEvent CountWanted(sender, e)
    End Sub

    Public Sub onLoyaltyCardNoWanted(ByVal sender As Object, ByVal e As DRANEVEX.LoyaltyCardNoWantedEventArgs)
        RaiseEvent LoyaltyCardNoWanted(sender, e)
    End Sub

    Public Sub onCreateArticleNotFound(ByVal sender As Object, ByVal e As DRANEVEX.CreateArticleEventArgs)
        RaiseEvent CreateArticleNotFound(sender, e)
    End Sub

    ''' <summary>
    ''' Lines created through the list are wired to the same forwarding handlers that
    ''' HookOrderLineEvents gives loaded lines.
    ''' </summary>
    Protected Sub NewOrderLineAdded(ByVal sender As Object, ByVal e As Object)
        Dim ol As OrderLine = e
        AddHandler ol.SerialNumbersWanted, AddressOf OnSerialNumbersWanted
        AddHandler ol.ChooseArticle, AddressOf onChooseArticle
        AddHandler ol.CostWanted, AddressOf OnCostWanted
        AddHandler ol.PriceWanted, AddressOf onPriceWanted
        AddHandler ol.ChooseSizeColor, AddressOf OnChooseSizeColor
        AddHandler ol.CountWanted, AddressOf onCountWanted
        AddHandler ol.CreateArticleNotFound, AddressOf onCreateArticleNotFound
    End Sub

    Protected Sub HookOrderLineEvents()
        If mOrderLines Is Nothing Then Exit Sub
        For Each ol As OrderLine In mOrderLines
            AddHandler ol.SerialNumbersWanted, AddressOf OnSerialNumbersWanted
            AddHandler ol.ChooseArticle, AddressOf onChooseArticle
            AddHandler ol.CostWanted, AddressOf OnCostWanted
            AddHandler ol.PriceWanted, AddressOf onPriceWanted
            AddHandler ol.ChooseSizeColor, AddressOf OnChooseSizeColor
            AddHandler ol.CountWanted, AddressOf onCountWanted
            AddHandler ol.CreateArticleNotFound, AddressOf onCreateArticleNotFound
        Next
    End Sub

    ''' <summary>
    ''' A passive customer is cleared and rejected with a WarningException, including the customer's
    ''' notes when ShowNotes is set. Otherwise discounts and VAT rules are reloaded for the new
    ''' customer, the fee VAT is zeroed when the customer does not pay VAT or the order is exempt,
    ''' and every line recomputes its VAT rate.
    ''' </summary>
    Protected Sub CustomerIdChanged(ByVal sender As Object, ByVal e As PELLANOR.IdChangedEventArgs)
        If mCustomer.Status = ActivePassivEnum.Passive Then
            Dim str As String
            If mCustomer.ShowNotes Then
                str = "Denne kunden er sperret!" & _
                                        vbCrLf & vbCrLf & "Notater på kunde: " & vbCrLf & mCustomer.Notes
            Else
                str = "Denne kunden er sperret!"
            End If
            mCustomer.Clear()
            Throw New WarningException(str)
        End If

        ' Discounts never loaded count as 1, so a first customer choice still offers the price
        ' reload; it is skipped only when neither the old nor the new customer has discounts.
        Dim initialNumberOfDiscount As Integer
        If mCustomerDiscounts Is Nothing Then initialNumberOfDiscount = 1 Else initialNumberOfDiscount = mCustomerDiscounts.Count

        ReloadDiscounts()
        ReloadVatRules()
        If mCustomer.VatTax = False OrElse mTaxExemption Then mInvoiceFeeVat = 0
        For Each ol As OrderLine In OrderLines
            ol.SetVatPercentage()
        Next
        ' Prices are reloaded only when there are lines and the RecalcOrder subscriber does not
        ' cancel; loyalty is rechecked on each line either way.
        If Me.OrderLines.Count > 0 Then
            If initialNumberOfDiscount > 0 OrElse GetCustomerDiscounts.Count > 0 Then
                Dim cArgs As New CancelEventArgs
                RaiseEvent RecalcOrder(Me, cArgs)
                If Not cArgs.Cancel Then
                    For Each ol As OrderLine In OrderLines
                        ol.ReloadPrice(True, False)
                    Next
                Else
                    mOrderLines.ResetBindings()
                End If
            Else
                mOrderLines.ResetBindings()
            End If
            For Each ol As OrderLine In mOrderLines
                ol.CheckLoyalty()
            Next
        End If
        RaiseEvent CustomerIsChanged(Me)
        ' The customer's default template is applied only when the order has none, through the
        ' template's ID so OrderTemplateChanged runs.
        If mCustomer.OrderTemplate.ID > 0 AndAlso Me.OrderTemplate.ID = 0 Then
            Me.OrderTemplate.ID = mCustomer.OrderTemplate.ID
        End If
        ' When the customer wants the visiting address used as delivery address and has one, the
        ' delivery fields are set through their properties, so the zip lookup in DeliveryZip also
        ' runs.
        If mCustomer.VisitingAdrAsOrderDeliveryAdr AndAlso Not String.IsNullOrWhiteSpace(mCustomer.VisitingAddress) Then
            DeliveryName = mCustomer.Name
            DeliveryAddress1 = mCustomer.VisitingAddress
            DeliveryAddress2 = String.Empty
            DeliveryZip = mCustomer.VisitingZip
            DeliveryCity = mCustomer.VisitingCity
            ' Whichever phone field is filled is used; if both are filled and differ after
            ' trimming, both are joined. Example: Telephone "111" and Phone "222" give "111, 222".
            If String.IsNullOrWhiteSpace(mCustomer.Phone) Then
                DeliveryPhone = mCustomer.Telephone
            Else
                If String.IsNullOrWhiteSpace(mCustomer.Telephone) Then
                    DeliveryPhone = mCustomer.Phone
                Else
                    If mCustomer.Telephone.Trim = mCustomer.Phone.Trim Then
                        DeliveryPhone = mCustomer.Telephone
                    Else
                        DeliveryPhone = String.Format("{0}, {1}", mCustomer.Telephone, mCustomer.Phone)
                    End If
                End If
            End If
        End If
        ValidateMe()
        SetObjectState(IObjectBase.ObjectStateEnum.Change)
        SetIsChanged(True)
        OnPropertyChange(String.Empty)
    End Sub

    ''' <summary>
    ''' Bindings on the lines are reset after the order is marked changed, since lines can show
    ''' values that depend on the order's employee.
    ''' </summary>
    Protected Sub EmployeeIdChanged(ByVal sender As Object, ByVal e As PELLANOR.IdChangedEventArgs)
        RaiseEvent EmployeeIsChanged(Me)
        ValidateMe()
        SetObjectState(IObjectBase.ObjectStateEnum.Change)
        SetIsChanged(True)
        OnPropertyChange(String.Empty)
        If mOrderLines IsNot Nothing Then mOrderLines.ResetBindings()
    End Sub

    ''' <summary>
    ''' Shared IdChanged handler for most linked objects. An entity implementing IActivePassive that
    ''' is now passive is cleared and rejected with a message naming its class; otherwise the order
    ''' is marked changed and revalidated.
    ''' </summary>
    Protected Sub LinkedIDChanged(ByVal sender As Object, ByVal e As PELLANOR.IdChangedEventArgs)
        If GetType(IActivePassive).IsAssignableFrom(sender.GetType) Then
            Dim entity As IActivePassive = sender
            If entity.Status = ActivePassivEnum.Passive Then
                CType(sender, PELLANOR.ObjectBase).Clear()
                Throw New WarningException(CType(sender, PELLANOR.ObjectBase).GetClassName & " er sperret")
            End If
        End If
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.Change)
        ValidateMe()
    End Sub

    ''' <summary>
    ''' Applies the template's auto-fields to order properties, then handles order dates,
    ''' serial-number validity and revalidation.
    ''' </summary>
    Protected Sub OrderTemplateChanged(ByVal sender As Object, ByVal e As PELLANOR.IdChangedEventArgs)
        If mOrderTemplate.AutoFields.Count > 0 Then
            Dim propDescCol As PropertyDescriptorCollection = TypeDescriptor.GetProperties(Me)
            For Each atf As OrderTemplateAutoField In mOrderTemplate.AutoFields
                Dim propDesc As PropertyDescriptor
                ' A dotted field reaches one level down, such as a property of a linked object,
                ' wrapped so setting it goes through the parent property.
                If atf.Field.Contains(".") Then
                    Dim strArr() As String = atf.Field.Split(".")
                    propDesc = propDescCol.Find(strArr(0), True)
                    If propDesc IsNot Nothing Then propDesc = New MyPropertyDescriptor(propDesc.GetChildProperties().Find(strArr(1), True), propDesc, False)
                Else
                    propDesc = propDescCol.Find(atf.Field, True)
                End If
                If propDesc IsNot Nothing Then
                    ' The type's empty value (empty string, or default from Activator) decides
                    ' whether an IsEmpty field counts as blank.
                    Dim emptyValue
                    If propDesc.PropertyType Is GetType(String) Then
                        emptyValue = String.Empty
                    Else
                        emptyValue = Activator.CreateInstance(propDesc.PropertyType)
                    End If

                    ' A field is applied when its UpdateCondition is Always, or when it is IsEmpty
                    ' and the current value equals the empty value.
                    If atf.UpdateCondition = OrderTemplateAutoField.UpdateConditionEnum.Always OrElse _
                            (atf.UpdateCondition = OrderTemplateAutoField.UpdateConditionEnum.IsEmpty AndAlso propDesc.GetValue(Me) = emptyValue) Then
                        Select Case atf.UpdateType
                            Case OrderTemplateAutoField.UpdateTypeEnum.SetValue
                                ' A value starting with "=" copies another property of this order
                                ' by name, converted through the target's type converter; an
                                ' unknown name falls through to treating the text as a literal.
                                If atf.Value.StartsWith("=") Then
                                    Dim itemProdCol As PropertyDescriptorCollection = GetItemProperties(Me.GetType)
                                    Dim otherProp As PropertyDescriptor = itemProdCol.Find(atf.Value.Substring(1), True)
                                    If otherProp IsNot Nothing Then
                                        propDesc.SetValue(Me, propDesc.Converter.ConvertFromString(otherProp.GetValue(Me)))
                                        Continue For
                                    End If
                                End If
                                ' Field and date codes are expanded and a literal backslash-n
                                ' becomes a line break; a value that will not convert leaves the
                                ' property unchanged.
                                Dim Value As String = Tools.ReplaceFieldAndDateCodes(atf.Value, Me, Now).Replace("\n", vbCrLf)
                                Try
                                    propDesc.SetValue(Me, propDesc.Converter.ConvertFromString(Value))
                                Catch ex As Exception
                                    'Do nothing if some conversion / casting fail
                                End Try
                            ' Asks the user through PELLANOR.UserInput, with the property's display
                            ' name and format when it carries a ALTALIOAttribute; a rejected answer
                            ' skips the field.
                            Case OrderTemplateAutoField.UpdateTypeEnum.AskValue
                                Dim prop As PELLANOR.ALTALIOAttribute = CType(propDesc.Attributes(GetType(PELLANOR.ALTALIOAttribute)), PELLANOR.ALTALIOAttribute)
                                Dim DisplayString As String
                                Dim DisplayFormat As String
                                If prop IsNot Nothing Then
                                    DisplayString = prop.Name
                                    DisplayFormat = prop.Format
                                Else
                                    DisplayString = propDesc.Name
                                    DisplayFormat = String.Empty
                                End If
                                Dim vArgs As PELLANOR.ValueWantedEventArgs = New PELLANOR.ValueWantedEventArgs(DisplayString, propDesc.GetValue(Me), propDesc.PropertyType, DisplayFormat)
                                PELLANOR.UserInput.RaiseValueWanted(Me, vArgs)
                                Try
                                    propDesc.SetValue(Me, vArgs.Value)
                                Catch ex As Exception
                                    Continue For
                                End Try
                            ' Appending applies only to string properties. AddValueOnNewLine puts
                            ' a line break first when the current text is not blank and does not
                            ' already end with one. Example: "Note" plus "X" gives "Note", CRLF,
                            ' "X".
                            Case OrderTemplateAutoField.UpdateTypeEnum.AddValue, OrderTemplateAutoField.UpdateTypeEnum.AddValueOnNewLine
                                If propDesc.PropertyType Is GetType(String) Then
                                    Dim Value As String
                                    If atf.Value.StartsWith("=") Then
                                        Dim itemProdCol As PropertyDescriptorCollection = GetItemProperties(Me.GetType)
                                        Dim otherProp As PropertyDescriptor = itemProdCol.Find(atf.Value.Substring(1), True)
                                        If otherProp IsNot Nothing Then
                                            Value = otherProp.GetValue(Me).ToString()
                                        Else
                                            Continue For
                                        End If
                                    Else
                                        Value = Tools.ReplaceFieldAndDateCodes(atf.Value, Me, Now).Replace("\n", vbCrLf)
                                    End If
                                    If atf.UpdateType = OrderTemplateAutoField.UpdateTypeEnum.AddValueOnNewLine Then
                                        If Not String.IsNullOrWhiteSpace(propDesc.GetValue(Me)) AndAlso Not propDesc.GetValue(Me).ToString().EndsWith(vbCrLf) Then
                                            Value = vbCrLf + Value
                                        End If
                                    End If
                                    Try
                                        propDesc.SetValue(Me, propDesc.GetValue(Me) & Value)
                                    Catch ex As Exception
                                        Continue For
                                    End Try
                                Else
                                    Continue For
                                End If
                        End Select
                    End If
                End If
            Next
        End If

        ' mOrderTemplateSetDateOnExit still holds the setting of the template being left, so
        ' leaving such a template resets the order and line dates to now; it is then replaced with
        ' the new template's setting.
        If mOrderTemplateSetDateOnExit Then
            mOrderDate = Now
            For Each ol As OrderLine In OrderLines
                ol.OrderLineDate = Now
            Next
        End If

        mOrderTemplateSetDateOnExit = Me.OrderTemplate.SetDateOnExit
        For Each ol As OrderLine In OrderLines
            ' Serial numbers are revalidated because their rules can depend on the template.
            For Each sn As SerialNumber In ol.SerialNumbers
                sn.ValidateMe()
            Next
        Next
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.Change)
        ValidateMe()
        RaiseEvent OrderTemplateIsChanged(Me)
    End Sub

    Protected Sub ChildrenIsChanged(ByVal sender As Object, ByVal e As IsChangedChangedEventArgs)
        ' OR with the current flag, so a child turning clean never clears changes the order itself
        ' still has.
        SetIsChanged(e.NewState Or IsChanged)
    End Sub

    Protected Sub ChildrenIsValid(ByVal sender As Object, ByVal e As IsValidChangedEventArgs)
        ValidateMe()
    End Sub

    ''' <summary>
    ''' Rebuilds the keyed rule messages one by one, then CheckRules turns them into mError and
    ''' IsValid.
    ''' </summary>
    Protected Sub ValidateMe()
        If mCustomerID = 0 AndAlso (mCustomer Is Nothing OrElse mCustomer.ID = 0) Then
            mRules("Customer") = "Du må velge kunde."
        Else
            mRules.Remove("Customer")
        End If

        ' Cash, Webshop and invoiced Credit orders may still be saved for a blocked customer;
        ' every other order may not.
        If Not Me.OrderType = OrderType.Cash AndAlso _
            Not Me.OrderType = OrderType.Webshop AndAlso _
            Not (Me.OrderType = OrderType.Credit AndAlso Me.InvoiceNo > 0) AndAlso _
            Me.Customer.Status = ActivePassivEnum.Passive Then
            mRules("CustomerBlocked") = "Kan ikke lagre ordre på sperret kunde."
        Else
            mRules.Remove("CustomerBlocked")
        End If


        ' Uninvoiced Credit orders for a customer who wants EHF invoices, judged on the invoice
        ' customer when one exists, need YourRef.
        If mOrderType = OrderType.Credit AndAlso mInvoiceNo = 0 AndAlso If(Me.Customer.InvoiceCustomer.ID > 0, Me.Customer.InvoiceCustomer.EHFInvoice, Me.Customer.EHFInvoice) Then
            If String.IsNullOrEmpty(YourRef) Then
                mRules("EHFYourRef") = "Du må angi deres ref, fordi kunden ønsker EHF-Faktura"
            Else
                mRules.Remove("EHFYourRef")
            End If
        End If

        If mEmployeeID = 0 AndAlso (mEmployee Is Nothing OrElse mEmployee.ID = 0) Then
            mRules("Employee") = "Du må angi medarbeider."
        Else
            mRules.Remove("Employee")
        End If

        If mOrderLines IsNot Nothing AndAlso mOrderLines.Count = 0 Then
            mRules("OrderLines") = "Ordren har ingen linjer."
        Else
            mRules.Remove("OrderLines")
        End If

        ' Uninvoiced Credit orders on an invoiceable template are refused when the effective
        ' payment term is cash on delivery.
        If mOrderType = OrderType.Credit AndAlso mInvoiceNo = 0 AndAlso Me.OrderTemplate.CanBeInvoiced AndAlso Me.GetCurrentPaymentTerm().IsCOD Then
            mRules("COD") = "Denne kunden kan bare gjøre opp kontant."
        Else
            mRules.Remove("COD")
        End If


        ' For uninvoiced Credit orders on templates that invoice or affect credit, the customer's
        ' balance plus this order's Amount may not exceed a positive credit limit. Example: limit
        ' 10000, balance 8000 and amount 2500 fail by 500.
        If mOrderType = OrderType.Credit AndAlso mInvoiceNo = 0 AndAlso (mOrderTemplate.CanBeInvoiced OrElse mOrderTemplate.AffectsCreditLimit) AndAlso Me.Customer.CreditLimit > 0 Then
            Dim balance As Decimal = DRANEVEX.Customer.GetBalanceOfOrders(Me.Customer.ID, Me.ID)
            If balance + Me.Amount > Me.Customer.CreditLimit Then
                mRules("CreditLimit") = "Kan ikke lagre ordre som gjør at kunden overstiger kredittgrensen på " & Me.Customer.CreditLimit & _
                    " med " & balance + Me.Amount - Me.Customer.CreditLimit
            Else
                mRules.Remove("CreditLimit")
            End If
        Else
            mRules.Remove("CreditLimit")
        End If

        ' Invalid lines are listed with 1-based numbers, and their own multi-line errors are
        ' flattened with commas.
        If mOrderLines IsNot Nothing AndAlso Not mOrderLines.IsValid Then
            Dim errList As New List(Of String)
            For i As Integer = 0 To mOrderLines.Count - 1
                If Not mOrderLines(i).IsValid Then errList.Add("Ordrelinje " & i + 1 & ": " & mOrderLines(i).Error.Replace(vbCrLf, ", "))
            Next
            If errList.Count > 0 Then
                mRules("OrderLineErrors") = Join(errList.ToArray(), vbCrLf)
            Else
                mRules.Remove("OrderLineErrors")
            End If
        Else
            mRules.Remove("OrderLineErrors")
        End If

        CheckRules()
    End Sub

    ''' <summary>
    ''' One message per rule key, so each rule can set or remove its message without touching the
    ''' others.
    ''' </summary>
    Private mRules As New Dictionary(Of String, String)

    ''' <summary>
    ''' Messages are joined one per line in the dictionary's order; the Error notification is raised
    ''' only when the text actually changes, while IsValid is set every time.
    ''' </summary>
    Private Sub CheckRules()
        If mRules.Count > 0 Then
            Dim errList(mRules.Count - 1) As String
            mRules.Values.CopyTo(errList, 0)
            Dim err As String = Join(errList, vbCrLf)
            If mError <> err Then
                mError = err
                OnPropertyChange("Error")
            End If
            SetIsValid(False)
        Else
            If mError <> "" Then
                mError = ""
                OnPropertyChange("Error")
            End If
            SetIsValid(True)
        End If
    End Sub

    Public ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.[Error]
        Get
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' Always empty: errors are reported only for the whole order through Error, never per column.
    ''' </summary>
    Public ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' Each line updates its delivered quantities from shipments; AllDelivered updates only if a
    ''' list change follows.
    ''' </summary>
    Public Sub UpdateDeliveredFromOrderShipments()
        For Each ol As OrderLine In OrderLines
            ol.UpdateDeliveredFromOrderShipments()
        Next
    End Sub
End Class
