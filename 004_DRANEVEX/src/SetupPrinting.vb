' Holds the print, invoice, picking-list, e-invoice and e-mail settings kept in the SetupPrinting
' table. Refresh loads them from that table and Save writes them back; Save inserts when no row
' was loaded and updates otherwise. A few property setters validate values (KID characters, folder
' paths, archive URI, pro-only options) by throwing WarningException. Refresh assigns the backing
' fields directly, so stored values load without those checks. Four settings are mirrored into
' shared fields after every Refresh or Save, and RefreshStatic reloads just those four without an
' instance. E-mail subjects and texts are stored as templates whose %-codes are filled per order
' list or purchase order on request.
Imports System.Data.SqlClient
Imports PELLANOR
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.ComponentModel

''' <summary>
''' Implements INotifyPropertyChanged, but the event is raised only by the SignaturePdfPath,
''' EHFInvoicePath and InvoiceArchivePath setters, so a binding on any other property is not told
''' about changes.
''' </summary>
Public Class SetupPrinting
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Backing fields for the hand-written properties. Refresh fills them straight from the reader
    ''' and Save reads them straight back, so a check placed in a property setter is not applied to
    ''' loaded or saved values.
    ''' </summary>
    Private mNoInvoiceProjectInfo As Boolean
    Private mSingleLineReceipt As Boolean
    Private mSpecifyVatOnReceipt As Boolean
    ''' <summary>
    ''' Raw e-mail templates containing %-codes; they are stored and saved exactly as typed, and the
    ''' Get... functions further down return filled copies without changing them.
    ''' </summary>
    Private mEmailInvoiceSubject As String = String.Empty
    Private mEmailInvoiceText As String = String.Empty
    Private mEmailPurchaseSubject As String = String.Empty
    Private mEmailPurchaseText As String = String.Empty
    Private mPrintOrderReferencesWithSelviFen As Boolean
    Private mNetReceipt As Boolean
    Private mLineWithArticleNo As Boolean
    Private mInvoiceFoldingMark As Boolean
    Private mLastTwoOrderIdBold As Boolean
    Private mMergeLinesReceipt As Boolean
    Private mInvoiceText As String = String.Empty
    Private mInvoiceCopies As Integer
    Private mNoCashOrderInfo As Boolean
    Private mRefundNoteText As String = String.Empty
    Private mInvoiceWithVat As Boolean
    Private mPickingListLayout As PickingListLayout
    Private mSpecifySupplierArticleNo As Boolean
    Private mSpecifyArticleGroup As Boolean
    Private mSpecifyArticleGroup2 As Boolean
    Private mAddressOnReceipt As Boolean
    Private mTempCashReceiptText As String = String.Empty
    Private mInvoiceFeeName As String = String.Empty
    Private mMoveInvoiceNo As Boolean
    Private mInvoiceLineFontSize As Single
    Private mPackingListA4 As Boolean
    Private mExtraCashOrderLine As Boolean
    Private mMarkOfferPrice As Boolean
    Private mRefundNoteCount As Integer
    Private mCashOrdersOfTodayWithSelviFen As Boolean
    Private mCashOrdersOfTodayArticlesWithSelviFen As Boolean
    ''' <summary>
    ''' Primary key of the loaded row. It stays 0 when Refresh finds no row, and Save uses that 0 to
    ''' choose an INSERT over an UPDATE.
    ''' </summary>
    Private mID As Integer
    Private mPickingListName As String = String.Empty
    Private mPickingListSort As Boolean
    Private mPickingListGroup As PickingListGroupEnum
    Private mPickingListAskPrint As Boolean
    Private mPackingListNoPrice As Boolean
    Private mPackingListText As String = String.Empty
    Private mSelviFenText As String = String.Empty
    Private mPurchaseOrderText As String = String.Empty
    Private mPurchaseOrderShowPrices As Boolean
    Private mSelviFenA4 As Boolean
    Private mPackingListExtraLine As Boolean
    Private mPickingListText As String = String.Empty
    Private mSpecifyDiscounts As Boolean

    ''' <summary>
    ''' Sets the defaults first so they survive when the table is empty, then loads the row. Every
    ''' construction therefore opens a database connection and also overwrites the four shared
    ''' settings with this instance's values.
    ''' </summary>
    Public Sub New()
        InitMe()
        Refresh()
    End Sub
    
#Region "Properties"

    ''' <summary>
    ''' Process-wide copies of four settings, written by Refresh, Save and RefreshStatic so printing
    ''' code can read them without creating and loading an instance. They hold whatever the last of
    ''' those calls stored, and they keep False or the enum's zero value until one of them runs.
    ''' </summary>
    Private Shared mDoNotPrintGiftCardSummary As Boolean
    Private Shared mDoNotPrintReceipt As Boolean
    Private Shared mSharedTelreToring As TelreTorEnum
    Private Shared mQrOnTempReceipt As QrOnTempReceipt

    ''' <summary>
    ''' Read-only views of the shared copies. Changing the matching instance property does not reach
    ''' them until that instance is saved or refreshed.
    ''' </summary>
    Public Shared ReadOnly Property SharedDoNotPrintGiftCardSummary() As Boolean
        Get
            Return mDoNotPrintGiftCardSummary
        End Get
    End Property

    Public Shared ReadOnly Property SharedDoNotPrintReceipt() As Boolean
        Get
            Return mDoNotPrintReceipt
        End Get
    End Property

    Public Shared ReadOnly Property SharedTelreToring() As TelreTorEnum
        Get
            Return mSharedTelreToring
        End Get
    End Property

    Public Shared ReadOnly Property SharedQrOnTempReceipt() As QrOnTempReceipt
        Get
            Return mQrOnTempReceipt
        End Get
    End Property
    
    Public Property PrioritizeNobb As Boolean
    ''' <summary>
    ''' Enabling this throws WarningException unless Setup.SharedProVersion is True; turning it off
    ''' is always allowed. Refresh and Save use the field, so a stored True still loads and saves
    ''' without the check.
    ''' </summary>
    Public Property SpecifyDiscounts() As Boolean
        Get
            Return mSpecifyDiscounts
        End Get
        Set(ByVal Value As Boolean)
            If Value AndAlso Not Setup.SharedProVersion Then Throw New WarningException("Du trenger pro versjon av Galderel for å kunne summere linjerabatter på kvittering")
            mSpecifyDiscounts = value
        End Set
    End Property
    Public Property DirectDebitCustomerUnitId As Integer
    Public Property SpecifyOfferPrice As Boolean
    ''' <summary>
    ''' Instance value of the QR setting; Refresh and Save copy it into the shared field behind
    ''' SharedQrOnTempReceipt.
    ''' </summary>
    Public Property QrOnTempReceipt As QrOnTempReceipt
    Public Property PickingListSplitGroup As Boolean
    ''' <summary>
    ''' The value held here at the moment EHFInvoicePath is assigned decides whether that path must
    ''' be an existing folder.
    ''' </summary>
    Public Property EHFDeliveryMethod As EHFDeliveryMethodEnum
    ''' <summary>
    ''' Refresh loads these three with GetString and no NULL check, so their columns must hold a
    ''' string.
    ''' </summary>
    Public Property EHFUserName As String = String.Empty
    Public Property EHFPassword As String = String.Empty
    Public Property EHFPrivateKey As String = String.Empty
    Public Property ExternalLoyaltyString As String = String.Empty
    Public Property EAServiceLevel As EAServiceLevel
    Public Property EASubscriptionNo As Integer
    Public Property ReceiptText As String = String.Empty
    Public Property OCRMod11 As Boolean
    Private mKidCode As String = String.Empty
    ''' <summary>
    ''' KID setting. The setter accepts only digits and the capital letters K and F; a Nothing value
    ''' makes Regex.IsMatch throw ArgumentNullException.
    ''' </summary>
    Public Property KidCode As String
        Get
            Return mKidCode
        End Get
        Set(value As String)
            ' Matches any character outside 0-9, K and F. For example, "12K4" passes while "12-4"
            ' or a lowercase "k" throws, and an empty string has no such character and passes.
            Dim rgx As New Regex("[^0-9KF]")
            If rgx.IsMatch(value) Then Throw New WarningException("KID er ikke gyldig")
            mKidCode = value
        End Set
    End Property
    Public Property PhoneOnInvoice As Boolean
    Public Property DoNotPrintGiftCardSummary() As Boolean
    Public Property DoNotPrintReceipt() As Boolean
    Public Property TelreToring() As TelreTorEnum
    Private mSignaturePdfPath As String = String.Empty
    Public Property SignaturePdfPath As String
        Get
            Return mSignaturePdfPath
        End Get
        Set(value As String)
            ' An empty or Nothing value clears the path with no check. Any other value must name
            ' an existing directory, or WarningException is thrown and the previous value stays.
            If Not String.IsNullOrEmpty(value) AndAlso Not Directory.Exists(value) Then Throw New WarningException("Filstien eksisterer ikke")
            mSignaturePdfPath = value
            ' Raised only after the value is stored, which is after the check, so a rejected path
            ' sends no notification.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SignaturePdfPath"))
        End Set
    End Property
    Public Property SelvifenDiscountCheck As Boolean
    Public Property PickingListSpecifyPrice As Boolean
    ''' <summary>
    ''' Refresh loads 20 when the column is NULL and 18 when it holds 0, so after a load with a row
    ''' this is never 0.
    ''' </summary>
    Public Property PickingListLineSize As Single
    Public Property PickingListFullBongOnChange() As Boolean
    ''' <summary>
    ''' Refresh loads ByOrderLineRef when the column is NULL.
    ''' </summary>
    Public Property ReturnNoteType() As ReturnNoteTypeEnum
    ''' <summary>
    ''' Refresh loads 0 when the column is NULL.
    ''' </summary>
    Public Property SmallestDenominationInvoice As Decimal
    Public Property PrintCashCounts As Boolean
    Public Property InvoiceToNormalPrinter As Boolean
    Public Property ReturnNoteText As String = String.Empty
    Public Property GiftCardText As String = String.Empty
    Public Property EHFInvoiceName() As String = String.Empty
    Private mEHFInvoicePath As String = String.Empty
    Public Property EHFInvoicePath As String
        Get
            Return mEHFInvoicePath
        End Get
        Set(value As String)
            If Not String.IsNullOrEmpty(value) Then
                ' The directory check runs only while EHFDeliveryMethod is SaveLocally, so set the
                ' delivery method before the path. With any other method any non-empty string is
                ' accepted, and an empty value always passes.
                If EHFDeliveryMethod = EHFDeliveryMethodEnum.SaveLocally Then If Not Directory.Exists(value) Then Throw New WarningException("Filstien eksisterer ikke")
            End If
            mEHFInvoicePath = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("EHFInvoicePath"))
        End Set
    End Property

    Public Property NoInvoiceProjectInfo As Boolean
        Get
            Return mNoInvoiceProjectInfo
        End Get
        Set(ByVal value As Boolean)
            mNoInvoiceProjectInfo = value
        End Set
    End Property

    Public Property SingleLineReceipt As Boolean
        Get
            Return mSingleLineReceipt
        End Get
        Set(ByVal value As Boolean)
            mSingleLineReceipt = value
        End Set
    End Property

    Public Property SpecifyVatOnReceipt As Boolean
        Get
            Return mSpecifyVatOnReceipt
        End Get
        Set(ByVal value As Boolean)
            mSpecifyVatOnReceipt = value
        End Set
    End Property

    Public Property LastTwoOrderIdBold As Boolean
        Get
            Return mLastTwoOrderIdBold
        End Get
        Set(ByVal value As Boolean)
            mLastTwoOrderIdBold = value
        End Set
    End Property

    Public Property PrintOrderReferencesWithSelviFen As Boolean
        Get
            Return mPrintOrderReferencesWithSelviFen
        End Get
        Set(ByVal Value As Boolean)
            mPrintOrderReferencesWithSelviFen = Value
        End Set
    End Property

    Public Property MergeLinesReceipt As Boolean
        Get
            Return mMergeLinesReceipt
        End Get
        Set(ByVal value As Boolean)
            mMergeLinesReceipt = value
        End Set
    End Property

    Public Property AddressOnReceipt As Boolean
        Get
            Return mAddressOnReceipt
        End Get
        Set(ByVal value As Boolean)
            mAddressOnReceipt = value
        End Set
    End Property

    Public Property CashOrdersOfTodayWithSelviFen As Boolean
        Get
            Return mCashOrdersOfTodayWithSelviFen
        End Get
        Set(ByVal value As Boolean)
            mCashOrdersOfTodayWithSelviFen = value
        End Set
    End Property

    Public Property PackingListText As String
        Get
            Return mPackingListText
        End Get
        Set(ByVal value As String)
            mPackingListText = value
        End Set
    End Property
    
    Public Property PickingListName() As String
        Get
            Return mPickingListName
        End Get
        Set(ByVal Value As String)
            mPickingListName = Value
        End Set
    End Property

    Public Property PickingListSort() As Boolean
        Get
            Return mPickingListSort
        End Get
        Set(ByVal Value As Boolean)
            mPickingListSort = Value
        End Set
    End Property

    Public Property PickingListGroup() As PickingListGroupEnum
        Get
            Return mPickingListGroup
        End Get
        Set(ByVal Value As PickingListGroupEnum)
            mPickingListGroup = Value
        End Set
    End Property


    Public Property SelviFenText() As String
        Get
            Return mSelviFenText
        End Get
        Set(ByVal Value As String)
            mSelviFenText = Value
        End Set
    End Property

    Public Property PurchaseOrderText() As String
        Get
            Return mPurchaseOrderText
        End Get
        Set(ByVal Value As String)
            mPurchaseOrderText = Value
        End Set
    End Property

    Public Property PurchaseOrderShowPrices() As Boolean
        Get
            Return mPurchaseOrderShowPrices
        End Get
        Set(ByVal Value As Boolean)
            mPurchaseOrderShowPrices = Value
        End Set
    End Property

    Public Property SelviFenA4() As Boolean
        Get
            Return mSelviFenA4
        End Get
        Set(ByVal Value As Boolean)
            mSelviFenA4 = Value
        End Set
    End Property

    Public Property PickingListAskPrint() As Boolean
        Get
            Return mPickingListAskPrint
        End Get
        Set(ByVal Value As Boolean)
            mPickingListAskPrint = Value
        End Set
    End Property

    Public Property RefundNoteCount() As Integer
        Get
            Return mRefundNoteCount
        End Get
        Set(ByVal Value As Integer)
            mRefundNoteCount = Value
        End Set
    End Property

    Public Property PackingListA4() As Boolean
        Get
            Return mPackingListA4
        End Get
        Set(ByVal Value As Boolean)
            mPackingListA4 = Value
        End Set
    End Property

    ''' <summary>
    ''' Refresh turns both NULL and a stored 0 into 11, so a loaded font size is never 0.
    ''' </summary>
    Public Property InvoiceLineFontSize() As Single
        Get
            Return mInvoiceLineFontSize
        End Get
        Set(ByVal Value As Single)
            mInvoiceLineFontSize = Value
        End Set
    End Property

    Public Property PackingListNoPrice() As Boolean
        Get
            Return mPackingListNoPrice
        End Get
        Set(ByVal Value As Boolean)
            mPackingListNoPrice = Value
        End Set
    End Property

    Public Property MarkOfferPrice() As Boolean
        Get
            Return mMarkOfferPrice
        End Get
        Set(ByVal Value As Boolean)
            mMarkOfferPrice = Value
        End Set
    End Property

    Public Property ExtraCashOrderLine() As Boolean
        Get
            Return mExtraCashOrderLine
        End Get
        Set(ByVal Value As Boolean)
            mExtraCashOrderLine = Value
        End Set
    End Property

    Public Property MoveInvoiceNo() As Boolean
        Get
            Return mMoveInvoiceNo
        End Get
        Set(ByVal Value As Boolean)
            mMoveInvoiceNo = Value
        End Set
    End Property

    Public Property InvoiceFeeName() As String
        Get
            Return mInvoiceFeeName
        End Get
        Set(ByVal Value As String)
            mInvoiceFeeName = Value
        End Set
    End Property

    Public Property TempCashReceiptText() As String
        Get
            Return mTempCashReceiptText
        End Get
        Set(ByVal Value As String)
            mTempCashReceiptText = Value
        End Set
    End Property

    Public Property SpecifyArticleGroup() As Boolean
        Get
            Return mSpecifyArticleGroup
        End Get
        Set(ByVal Value As Boolean)
            mSpecifyArticleGroup = Value
        End Set
    End Property

    Public Property SpecifyArticleGroup2() As Boolean
        Get
            Return mSpecifyArticleGroup2
        End Get
        Set(ByVal Value As Boolean)
            mSpecifyArticleGroup2 = Value
        End Set
    End Property

    Public Property SpecifySupplierArticleNo() As Boolean
        Get
            Return mSpecifySupplierArticleNo
        End Get
        Set(ByVal Value As Boolean)
            mSpecifySupplierArticleNo = Value
        End Set
    End Property

    Public Property PickingListLayout() As PickingListLayout
        Get
            Return mPickingListLayout
        End Get
        Set(ByVal Value As PickingListLayout)
            mPickingListLayout = Value
        End Set
    End Property
    
    ''' <summary>
    ''' Four printer choices stored as integers in PickingListTotalPrint1 to 4. Refresh casts them
    ''' without a NULL check, so those columns must hold values.
    ''' </summary>
    Public Property PickingListTotalPrint1 As OrderDocumentPrinter
    Public Property PickingListTotalPrint2 As OrderDocumentPrinter
    Public Property PickingListTotalPrint3 As OrderDocumentPrinter
    Public Property PickingListTotalPrint4 As OrderDocumentPrinter

    Public Property InvoiceWithVat() As Boolean
        Get
            Return mInvoiceWithVat
        End Get
        Set(ByVal Value As Boolean)
            mInvoiceWithVat = Value
        End Set
    End Property

    Public Property RefundNoteText() As String
        Get
            Return mRefundNoteText
        End Get
        Set(ByVal Value As String)
            mRefundNoteText = Value
        End Set
    End Property

    Public Property NoCashOrderInfo() As Boolean
        Get
            Return mNoCashOrderInfo
        End Get
        Set(ByVal Value As Boolean)
            mNoCashOrderInfo = Value
        End Set
    End Property

    Public Property InvoiceText() As String
        Get
            Return mInvoiceText
        End Get
        Set(ByVal Value As String)
            mInvoiceText = Value
        End Set
    End Property

    ''' <summary>
    ''' Starts at 1 from InitMe, and Refresh also loads 1 when the column is NULL.
    ''' </summary>
    Public Property InvoiceCopies() As Integer
        Get
            Return mInvoiceCopies
        End Get
        Set(ByVal Value As Integer)
            mInvoiceCopies = Value
        End Set
    End Property

    Public Property InvoiceFoldingMark() As Boolean
        Get
            Return mInvoiceFoldingMark
        End Get
        Set(ByVal Value As Boolean)
            mInvoiceFoldingMark = Value
        End Set
    End Property

    Public Property PackingListExtraLine() As Boolean
        Get
            Return mPackingListExtraLine
        End Get
        Set(ByVal Value As Boolean)
            mPackingListExtraLine = Value
        End Set
    End Property

    Public Property CashOrdersOfTodayArticlesWithSelviFen() As Boolean
        Get
            Return mCashOrdersOfTodayArticlesWithSelviFen
        End Get
        Set(ByVal Value As Boolean)
            mCashOrdersOfTodayArticlesWithSelviFen = Value
        End Set
    End Property

    ''' <summary>
    ''' Backed by mInvoiceZeroDiscountString, declared in the next region; Refresh loads an empty
    ''' string when the column is NULL.
    ''' </summary>
    Public Property InvoiceZeroDiscountString() As String
        Get
            Return mInvoiceZeroDiscountString
        End Get
        Set(ByVal Value As String)
            mInvoiceZeroDiscountString = Value
        End Set
    End Property

    Public Property LineWithArticleNo() As Boolean
        Get
            Return mLineWithArticleNo
        End Get
        Set(ByVal Value As Boolean)
            mLineWithArticleNo = Value
        End Set
    End Property

    Public Property NetReceipt() As Boolean
        Get
            Return mNetReceipt
        End Get
        Set(ByVal Value As Boolean)
            mNetReceipt = Value
        End Set
    End Property

    Public Property PickingListText() As String
        Get
            Return mPickingListText
        End Get
        Set(ByVal Value As String)
            mPickingListText = Value
        End Set
    End Property

#End Region

#Region "Email invoice functions"

    Private mInvoiceZeroDiscountString As String = String.Empty

    ''' <summary>
    ''' Fills %-codes in an order e-mail template. Company codes come from setup, employee and
    ''' invoice-number codes from the orders, %CustNo from the first order's customer, and the two
    ''' document-type codes from documentType. The list must contain at least one order: with none,
    ''' orders(0) and the Last calls throw. Each code is used as a regex pattern, but none contains
    ''' a metacharacter, so each matches its literal text, case-sensitively.
    ''' </summary>
    Private Function ReplaceOrderFieldCodes(ByVal value As String, ByVal setup As Setup, ByVal orders As List(Of Order), ByVal documentType As String) As String
        Dim val As String = Regex.Replace(value, "%Name", setup.Name)
        ' %EmailSender must be replaced before %Email. Done the other way round, %Email would
        ' match the start of %EmailSender and leave "Sender" after the company address.
        val = Regex.Replace(val, "%EmailSender", setup.DefaultEmail)
        val = Regex.Replace(val, "%Email", setup.CompanyEmail)
        val = Regex.Replace(val, "%Phone", setup.Telephone)
        ' With one order, its employee's name, e-mail and phone and its invoice number are
        ' inserted directly.
        If orders.Count = 1 Then
            val = Regex.Replace(val, "%EmpName", orders(0).Employee.Name)
            val = Regex.Replace(val, "%EmpEmail", orders(0).Employee.Email)
            val = Regex.Replace(val, "%EmpPhone", orders(0).Employee.Phone)
            val = Regex.Replace(val, "%No", orders(0).InvoiceNo.ToString)
        Else
            ' With several orders, the HashSets drop repeated employee values, so three orders by
            ' the same employee still yield one name. Invoice numbers go into a SortedSet of
            ' strings, which removes duplicates and orders them as text.
            Dim empNames As New HashSet(Of String)
            Dim empEmails As New HashSet(Of String)
            Dim empPhones As New HashSet(Of String)
            Dim invoiceNos As New SortedSet(Of String)
            For Each order As Order In orders
                empNames.Add(order.Employee.Name)
                empEmails.Add(order.Employee.Email)
                empPhones.Add(order.Employee.Phone)
                invoiceNos.Add(order.InvoiceNo)
            Next
            ' Joins all but the last value with ", " and adds the last after " og ". For example,
            ' {Ann, Bo, Cy} gives "Ann, Bo og Cy", two values give "Ann og Bo", and a single value
            ' is used alone.
            val = Regex.Replace(val, "%EmpName", If(empNames.Count = 1, empNames.First, Join({Join(empNames.Take(empNames.Count - 1).ToArray, ", "), empNames.Last}, " og ")))
            val = Regex.Replace(val, "%EmpEmail", If(empEmails.Count = 1, empEmails.First, Join({Join(empEmails.Take(empEmails.Count - 1).ToArray, ", "), empEmails.Last}, " og ")))
            val = Regex.Replace(val, "%EmpPhone", If(empPhones.Count = 1, empPhones.First, Join({Join(empPhones.Take(empPhones.Count - 1).ToArray, ", "), empPhones.Last}, " og ")))
            ' Sorting is by string, not by number, so invoice numbers 98 and 105 come out as "105
            ' og 98".
            val = Regex.Replace(val, "%No", If(invoiceNos.Count = 1, invoiceNos.First, Join({Join(invoiceNos.Take(invoiceNos.Count - 1).ToArray, ", "), invoiceNos.Last}, " og ")))
        End If
        ' Only the first order's customer number is used, even when several orders are passed.
        val = Regex.Replace(val, "%CustNo", orders(0).Customer.CustomerNo.ToString)
        ' Matching is case-sensitive, so the two codes stay apart. %DocumentType receives
        ' documentType as given and %documentType a lower-cased copy; for example, "Invoice"
        ' becomes "invoice".
        val = Regex.Replace(val, "%DocumentType", documentType)
        val = Regex.Replace(val, "%documentType", documentType.ToLower)
        Return val
    End Function

    ''' <summary>
    ''' Same codes as the order version, but for a single purchase order. %No is the purchase order
    ''' ID, %CustNo is the supplier's customer number, and the document type is a fixed text rather
    ''' than a parameter. %EmailSender again comes before %Email for the same prefix reason.
    ''' </summary>
    Private Function ReplacePurchaseFieldCodes(ByVal value As String, ByVal setup As Setup, ByVal purchaseOrder As PurchaseOrder) As String
        Dim val As String = Regex.Replace(value, "%Name", setup.Name)
        val = Regex.Replace(val, "%EmailSender", setup.DefaultEmail)
        val = Regex.Replace(val, "%Email", setup.CompanyEmail)
        val = Regex.Replace(val, "%Phone", setup.Telephone)
        val = Regex.Replace(val, "%EmpName", purchaseOrder.Employee.Name)
        val = Regex.Replace(val, "%EmpEmail", purchaseOrder.Employee.Email)
        val = Regex.Replace(val, "%EmpPhone", purchaseOrder.Employee.Phone)
        val = Regex.Replace(val, "%No", purchaseOrder.ID.ToString)
        val = Regex.Replace(val, "%CustNo", purchaseOrder.Supplier.CustomerNo.ToString)
        val = Regex.Replace(val, "%DocumentType", "Bestilling")
        val = Regex.Replace(val, "%documentType", "bestilling")
        Return val
    End Function

    Private mEmailFirstTimeInvoiceText As String = String.Empty
    
    Public Property EmailInvoiceSubject() As String
        Get
            Return mEmailInvoiceSubject
        End Get
        Set(ByVal Value As String)
            mEmailInvoiceSubject = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the stored invoice subject with its codes filled; the template itself is not
    ''' changed. The parameter named order is a list: one order gives single values, several give
    ''' joined lists.
    ''' </summary>
    Public Function GetEmailInvoiceSubject(setup As Setup, ByVal order As List(Of Order), ByVal documentType As String) As String
        Return ReplaceOrderFieldCodes(mEmailInvoiceSubject, setup, order, documentType)
    End Function

    Public Property EmailInvoiceText() As String
        Get
            Return mEmailInvoiceText
        End Get
        Set(ByVal Value As String)
            mEmailInvoiceText = Value
        End Set
    End Property
    ''' <summary>
    ''' Same filling as the subject, applied to the invoice body template.
    ''' </summary>
    Public Function GetEmailInvoiceText(ByVal setup As Setup, ByVal order As List(Of Order), ByVal documentType As String) As String
        Return ReplaceOrderFieldCodes(mEmailInvoiceText, setup, order, documentType)
    End Function

    Public Property EmailPurchaseSubject() As String
        Get
            Return mEmailPurchaseSubject
        End Get
        Set(ByVal Value As String)
            mEmailPurchaseSubject = Value
        End Set
    End Property
    ''' <summary>
    ''' Fills the purchase subject template from the setup and the one purchase order passed in.
    ''' </summary>
    Public Function GetEmailPurchaseSubject(ByVal setup As Setup, ByVal purchaseOrder As PurchaseOrder) As String
        Return ReplacePurchaseFieldCodes(mEmailPurchaseSubject, setup, purchaseOrder)
    End Function

    Public Property EmailPurchaseText() As String
        Get
            Return mEmailPurchaseText
        End Get
        Set(ByVal Value As String)
            mEmailPurchaseText = Value
        End Set
    End Property
    Public Function GetEmailPurchaseText(ByVal setup As Setup, ByVal purchaseOrder As PurchaseOrder) As String
        Return ReplacePurchaseFieldCodes(mEmailPurchaseText, setup, purchaseOrder)
    End Function

    Public Property EmailFirstTimeInvoiceText As String
        Get
            Return mEmailFirstTimeInvoiceText
        End Get
        Set(ByVal value As String)
            mEmailFirstTimeInvoiceText = value
        End Set
    End Property
    ''' <summary>
    ''' Fills the first-time invoice template with the same order codes as the normal invoice text;
    ''' Refresh loads an empty template when the column is NULL.
    ''' </summary>
    Public Function GetEmailFirstTimeInvoiceText(ByVal setup As Setup, ByVal order As List(Of Order), ByVal documentType As String) As String
        Return ReplaceOrderFieldCodes(mEmailFirstTimeInvoiceText, setup, order, documentType)
    End Function

#End Region

    ''' <summary>
    ''' Typed As Object, though Refresh loads them with GetString and Save sends them as VarChar
    ''' parameters; both default to an empty string.
    ''' </summary>
    Public Property InvoiceArchiveUser As Object = String.Empty
    Public Property InvoiceArchivePsw As Object = String.Empty

    Private mInvoiceArchivePath As String = String.Empty
    Public Property InvoiceArchivePath As String
        Get
            Return mInvoiceArchivePath
        End Get
        Set(value As String)
            If Not String.IsNullOrEmpty(value) Then
                Dim archiveUri As Uri
                Try
                    archiveUri = New Uri(value)
                Catch ex As Exception
                    Throw New WarningException("Kjenner ikke igjen formatet på stien. bruk enten en filsti eller prefix med ftp:// eller sftp://")
                End Try
                ' Any scheme other than file needs Setup.SharedProVersion, so a local or network
                ' folder is accepted without it but ftp or sftp is not.
                If Not Setup.SharedProVersion And archiveUri.Scheme.ToLower <> "file" Then Throw New WarningException("Du trenger pro versjon av Galderel for å bruke ftp eller sftp på fakturaarkivet")
            End If
            mInvoiceArchivePath = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("InvoiceArchivePath"))
        End Set
    End Property

    ''' <summary>
    ''' Defaults for a fresh instance, set before Refresh so they remain when the table has no row.
    ''' When a row exists but PrintCashCounts is NULL, Refresh loads False instead of this True.
    ''' </summary>
    Protected Sub InitMe()
        mInvoiceCopies = 1
        PrintCashCounts = True
    End Sub

    ''' <summary>
    ''' Returns the fallback when the reader value is DBNull and the raw value otherwise. The result
    ''' is Object and is converted to the target field's type on assignment, so a stored value of an
    ''' incompatible type fails there rather than here.
    ''' </summary>
    Protected Function IsNull(ByVal Field As Object, ByVal Value As Object) As Object
        If IsDBNull(Field) Then
            Return Value
        Else
            Return Field
        End If
    End Function

    ''' <summary>
    ''' Reloads only the four shared settings without building an instance. When the table is empty
    ''' the shared values keep what they had; otherwise only the first row is read. A NULL in the
    ''' TelreToring or the two flag columns falls back to DoNotPrint or False.
    ''' </summary>
    Public Shared Sub RefreshStatic()
        Dim mConnection As New SqlConnection(Database.CurrentDatabase)
        mConnection.Open()
        Dim DataCommand As SqlCommand = mConnection.CreateCommand
        DataCommand.CommandText = "select TelreToring, DoNotPrintGiftCardSummary, DoNotPrintReceipt, QrOnTempReceipt from SetupPrinting"

        Dim DataReader As SqlDataReader = DataCommand.ExecuteReader

        ' HasRows guards the single Read, so an empty table leaves every shared value untouched.
        If DataReader.HasRows Then
            DataReader.Read()

            If DataReader.IsDBNull(0) Then
                mSharedTelreToring = 0
            Else
                mSharedTelreToring = DataReader.GetInt32(0)
            End If

            If DataReader.IsDBNull(1) Then
                mDoNotPrintGiftCardSummary = False
            Else
                mDoNotPrintGiftCardSummary = DataReader.GetBoolean(1)
            End If

            If DataReader.IsDBNull(2) Then
                mDoNotPrintReceipt = False
            Else
                mDoNotPrintReceipt = DataReader.GetBoolean(2)
            End If

            ' QrOnTempReceipt is read without a NULL check, so the column must hold a value or
            ' GetInt32 throws.
            mQrOnTempReceipt = CType(DataReader.GetInt32(3), QrOnTempReceipt)
        End If

        DataReader.Close()
        mConnection.Close()

    End Sub

    ''' <summary>
    ''' Reads the settings row by column position: each DataReader(n) below refers to the n-th item
    ''' of this select list, so adding or removing a column shifts every later index. The null
    ''' entries at positions 1, 20, 45 and 68 keep the columns after them in place and are never
    ''' read. Only the first row is loaded; with no row, every setting keeps its current value and
    ''' mID stays 0.
    ''' </summary>
    Public Sub Refresh()
        Dim mConnection As New SqlConnection(Database.CurrentDatabase)
        mConnection.Open()
        Dim DataCommand As SqlCommand = mConnection.CreateCommand

        DataCommand.CommandText = "select SetupPrintingID, " _
                & "null, " _
                & "PackingListText, " _
                & "PickingListName, " _
                & "PickingListSort, " _
                & "PickingListGroup, " _
                & "SelviFenText, " _
                & "PurchaseOrderText, " _
                & "PurchaseOrderShowPrices, " _
                & "SelviFenA4, " _
                & "CashOrdersOfTodayWithSelviFen, " _
                & "RefundNoteCount, " _
                & "PackingListA4, " _
                & "InvoiceLineFontSize, " _
                & "PickingListAskPrint, " _
                & "PackingListNoPrice, " _
                & "ExtraCashOrderLine, " _
                & "MarkOfferPrice, " _
                & "MoveInvoiceNo, " _
                & "InvoiceFeeName, " _
                & "null, " _
                & "TempCashReceiptText, " _
                & "AddressOnReceipt, " _
                & "SpecifyArticleGroup, " _
                & "SpecifyArticleGroup2, " _
                & "SpecifySupplierArticleNo, " _
                & "PickinglistLayout, " _
                & "InvoiceWithVat, " _
                & "RefundNoteText, " _
                & "NoCashOrderInfo, " _
                & "InvoiceText, " _
                & "InvoiceCopies, " _
                & "MergeLinesReceipt, " _
                & "InvoiceFoldingMark, " _
                & "PackingListExtraLine, " _
                & "COOTAWDT, " _
                & "InvoiceZeroDiscountString, " _
                & "LineWithArticleNo, " _
                & "NetReceipt, " _
                & "PickingListText, " _
                & "PrintOrderReferencesWithSelviFen, " _
                & "EmailInvoiceSubject, " _
                & "EmailInvoiceText, " _
                & "EmailPurchaseSubject, " _
                & "EmailPurchaseText, " _
                & "null, " _
                & "InvoiceArchivePath, " _
                & "EmailFirstTimeInvoiceText, " _
                & "LastTwoOrderIdBold, " _
                & "SpecifyVatOnReceipt, " _
                & "SingleLineReceipt, " _
                & "NoInvoiceProjectInfo, " _
                & "InvoiceToNormalPrinter, " _
                & "ReturnNoteText, " _
                & "PrintCashCounts, " _
                & "SmallestDenominationInvoice, " _
                & "EHFInvoicePath, " _
                & "SignaturePdfPath, " _
                & "ReturnNoteType, " _
                & "EHFInvoiceName, " _
                & "PickingListLineSize, " _
                & "PickingListFullBongOnChange, " _
                & "TelreToring, " _
                & "PickingListSpecifyPrice, " _
                & "SelvifenDiscountCheck, " _
                & "DoNotPrintGiftCardSummary, " _
                & "GiftCardText, " _
                & "PhoneOnInvoice, " _
                & "null, " _
                & "ReceiptText, " _
                & "KidCode, " _
                & "OCRMod11, " _
                & "EAServiceLevel, " _
                & "EASubscriptionNo, " _
                & "ExternalLoyaltyString, " _
                & "EHFDeliveryMethod, " _
                & "EHFUserName, " _
                & "EHFPassword, " _
                & "EHFPrivateKey, " _
                & "PickingListSplitGroup, " _
                & "DoNotPrintReceipt, " _
                & "PickingListTotalPrint1, " _
                & "PickingListTotalPrint2, " _
                & "QrOnTempReceipt, " _
                & "PickingListTotalPrint3, " _
                & "PickingListTotalPrint4, " _
                & "InvoiceArchiveUser, " _
                & "InvoiceArchivePsw, " _
                & "SpecifyOfferPrice, " _
                & "SpecifyDiscounts, " _
                & "PrioritizeNobb, " _
                & "DirectDebitCustomerUnitId " _
                & "from SetupPrinting"

        Dim DataReader As SqlDataReader = DataCommand.ExecuteReader

        If DataReader.HasRows Then
            DataReader.Read()

            mID = DataReader(0)
            ' The IsNull calls supply a default for NULL columns. Most flags fall back to False
            ' and most texts to an empty string, with the named defaults noted below.
            mPackingListText = IsNull(DataReader(2), String.Empty)
            mPickingListName = IsNull(DataReader(3), String.Empty)
            mPickingListSort = IsNull(DataReader(4), False)
            mPickingListGroup = IsNull(DataReader(5), PickingListGroupEnum.None)
            mSelviFenText = IsNull(DataReader(6), String.Empty)
            mPurchaseOrderText = IsNull(DataReader(7), String.Empty)
            mPurchaseOrderShowPrices = IsNull(DataReader(8), False)
            mSelviFenA4 = IsNull(DataReader(9), False)
            mCashOrdersOfTodayWithSelviFen = IsNull(DataReader(10), False)
            ' A NULL count gives 1.
            mRefundNoteCount = IsNull(DataReader(11), 1)
            mPackingListA4 = IsNull(DataReader(12), False)
            ' NULL gives 11 here, and a stored 0 is also turned into 11 further down.
            mInvoiceLineFontSize = IsNull(DataReader(13), 11)
            mPickingListAskPrint = IsNull(DataReader(14), False)
            mPackingListNoPrice = IsNull(DataReader(15), False)
            mExtraCashOrderLine = IsNull(DataReader(16), False)
            mMarkOfferPrice = IsNull(DataReader(17), False)
            mMoveInvoiceNo = IsNull(DataReader(18), False)
            ' A NULL fee name falls back to a fixed default text rather than to an empty string.
            mInvoiceFeeName = IsNull(DataReader(19), "Ekspedisjonsgebyr")
            mAddressOnReceipt = IsNull(DataReader(22), False)
            mSpecifyArticleGroup = IsNull(DataReader(23), False)
            mSpecifyArticleGroup2 = IsNull(DataReader(24), False)
            mSpecifySupplierArticleNo = IsNull(DataReader(25), False)
            mPickingListLayout = IsNull(DataReader(26), DRANEVEX.PickingListLayout.Standard)
            mInvoiceWithVat = IsNull(DataReader(27), False)
            mRefundNoteText = IsNull(DataReader(28), String.Empty)
            mNoCashOrderInfo = IsNull(DataReader(29), False)
            mInvoiceText = IsNull(DataReader(30), String.Empty)
            mInvoiceCopies = IsNull(DataReader(31), 1)
            mMergeLinesReceipt = IsNull(DataReader(32), False)
            mInvoiceFoldingMark = IsNull(DataReader(33), False)
            mPackingListExtraLine = IsNull(DataReader(34), False)
            mCashOrdersOfTodayArticlesWithSelviFen = IsNull(DataReader(35), False)
            mInvoiceZeroDiscountString = IsNull(DataReader(36), String.Empty)
            mLineWithArticleNo = IsNull(DataReader(37), False)
            mNetReceipt = IsNull(DataReader(38), False)
            mPickingListText = IsNull(DataReader(39), String.Empty)
            mPrintOrderReferencesWithSelviFen = IsNull(DataReader(40), False)
            ' The four e-mail templates fall back to fixed default subjects and texts without
            ' %-codes, so templates that were never set still produce a message.
            mEmailInvoiceSubject = IsNull(DataReader(41), "Faktura")
            mEmailInvoiceText = IsNull(DataReader(42), "Fakturaen er vedlagt.")
            mEmailPurchaseSubject = IsNull(DataReader(43), "Bestilling")
            mEmailPurchaseText = IsNull(DataReader(44), "Bestillingen er vedlagt.")
            mInvoiceArchivePath = IsNull(DataReader(46), String.Empty)
            mEmailFirstTimeInvoiceText = IsNull(DataReader(47), String.Empty)
            mLastTwoOrderIdBold = IsNull(DataReader(48), False)
            mSpecifyVatOnReceipt = IsNull(DataReader(49), False)
            mSingleLineReceipt = IsNull(DataReader(50), False)
            mNoInvoiceProjectInfo = IsNull(DataReader(51), False)
            ' These properties have no hand-written backing field, so they are assigned through
            ' the properties; their setters do no checks.
            InvoiceToNormalPrinter = IsNull(DataReader(52), False)
            ReturnNoteText = IsNull(DataReader(53), String.Empty)
            PrintCashCounts = IsNull(DataReader(54), False)
            ' From here on, columns are read with typed getters guarded by IsDBNull, so each
            ' column must hold the matching SQL type, for example decimal for
            ' SmallestDenominationInvoice.
            SmallestDenominationInvoice = If(DataReader.IsDBNull(55), CDec(0), DataReader.GetDecimal(55))
            ' Assigned to the field rather than the property. This skips the directory check,
            ' which would otherwise test against the EHFDeliveryMethod value from before this
            ' load, because the method column is read only further down.
            mEHFInvoicePath = If(DataReader.IsDBNull(56), String.Empty, DataReader.GetString(56))
            ' Catches a stored 0 font size, which IsNull above lets through.
            If mInvoiceLineFontSize = 0 Then mInvoiceLineFontSize = 11.0F
            ' Field assignment again skips the directory-exists check, so a setting that points to
            ' a folder that is missing on this machine still loads.
            mSignaturePdfPath = If(DataReader.IsDBNull(57), String.Empty, DataReader.GetString(57))
            If DataReader.IsDBNull(58) Then
                ReturnNoteType = ReturnNoteTypeEnum.ByOrderLineRef
            Else
                ReturnNoteType = DataReader.GetInt32(58)
            End If
            If DataReader.IsDBNull(59) Then
                EHFInvoiceName = String.Empty
            Else
                EHFInvoiceName = DataReader.GetString(59)
            End If
            ' The decimal column is converted to Single on assignment. NULL gives 20, while a
            ' stored 0 is replaced by 18 after all columns are read, so NULL and 0 end up as
            ' different sizes.
            If DataReader.IsDBNull(60) Then
                PickingListLineSize = 20.0F
            Else
                PickingListLineSize = CType(DataReader.GetDecimal(60), Decimal)
            End If
            If DataReader.IsDBNull(61) Then
                PickingListFullBongOnChange = False
            Else
                PickingListFullBongOnChange = DataReader.GetBoolean(61)
            End If
            ' NULL TelreToring means no flag (0), the same fallback RefreshStatic uses.
            If DataReader.IsDBNull(62) Then
                TelreToring = 0
            Else
                TelreToring = DataReader.GetInt32(62)
            End If
            If DataReader.IsDBNull(63) Then
                PickingListSpecifyPrice = False
            Else
                PickingListSpecifyPrice = DataReader.GetBoolean(63)
            End If
            If DataReader.IsDBNull(64) Then
                SelvifenDiscountCheck = False
            Else
                SelvifenDiscountCheck = DataReader.GetBoolean(64)
            End If
            If DataReader.IsDBNull(65) Then
                DoNotPrintGiftCardSummary = False
            Else
                DoNotPrintGiftCardSummary = DataReader.GetBoolean(65)
            End If
            If DataReader.IsDBNull(66) Then
                GiftCardText = String.Empty
            Else
                GiftCardText = DataReader.GetString(66)
            End If
            If DataReader.IsDBNull(67) Then
                PhoneOnInvoice = False
            Else
                PhoneOnInvoice = DataReader.GetBoolean(67)
            End If

            If DataReader.IsDBNull(69) Then
                ReceiptText = String.Empty
            Else
                ReceiptText = DataReader.GetString(69)
            End If
            ' Written to mKidCode, bypassing the setter's character check.
            If DataReader.IsDBNull(70) Then
                mKidCode = String.Empty
            Else
                mKidCode = DataReader.GetString(70)
            End If
            If DataReader.IsDBNull(71) Then
                OCRMod11 = False
            Else
                OCRMod11 = DataReader.GetBoolean(71)
            End If
            ' Position 21 is read here, after ReceiptText at position 69 has been loaded, because
            ' a NULL TempCashReceiptText takes the ReceiptText value. Reading it earlier would
            ' copy the previous ReceiptText instead.
            If DataReader.IsDBNull(21) Then
                mTempCashReceiptText = ReceiptText
            Else
                mTempCashReceiptText = DataReader.GetString(21)
            End If
            ' NULL gives ReturnToSender; a stored integer is cast to EAServiceLevel as it is.
            If DataReader.IsDBNull(72) Then
                EAServiceLevel = DRANEVEX.EAServiceLevel.ReturnToSender
            Else
                EAServiceLevel = CType(DataReader.GetInt32(72), EAServiceLevel)
            End If
            If DataReader.IsDBNull(73) Then
                EASubscriptionNo = 0
            Else
                EASubscriptionNo = DataReader.GetInt32(73)
            End If
            If DataReader.IsDBNull(74) Then
                ExternalLoyaltyString = String.Empty
            Else
                ExternalLoyaltyString = DataReader.GetString(74)
            End If
            ' Columns 75 to 91 are read without NULL checks. A NULL in any of them makes its typed
            ' getter throw and ends Refresh with an exception, after the earlier settings have
            ' already been assigned.
            EHFDeliveryMethod = DataReader.GetInt32(75)
            EHFUserName = DataReader.GetString(76)
            EHFPassword = DataReader.GetString(77)
            EHFPrivateKey = DataReader.GetString(78)
            PickingListSplitGroup = DataReader.GetBoolean(79)
            DoNotPrintReceipt = DataReader.GetBoolean(80)
            PickingListTotalPrint1 = CType(DataReader.GetInt32(81), OrderDocumentPrinter)
            PickingListTotalPrint2 = CType(DataReader.GetInt32(82), OrderDocumentPrinter)
            QrOnTempReceipt = CType(DataReader.GetInt32(83), QrOnTempReceipt)
            ' Positions 84 and 85 follow QrOnTempReceipt at 83 because they follow the select list
            ' order, not the numbering of the properties.
            PickingListTotalPrint3 = CType(DataReader.GetInt32(84), OrderDocumentPrinter)
            PickingListTotalPrint4 = CType(DataReader.GetInt32(85), OrderDocumentPrinter)
            InvoiceArchiveUser = DataReader.GetString(86)
            InvoiceArchivePsw = DataReader.GetString(87)
            SpecifyOfferPrice = DataReader.GetBoolean(88)
            ' Written to the field so a stored True loads even when Setup.SharedProVersion is
            ' False, which the property setter would reject.
            mSpecifyDiscounts = DataReader.GetBoolean(89)
            PrioritizeNobb = DataReader.GetBoolean(90)
            DirectDebitCustomerUnitId = DataReader.GetInt32(91)

            ' Runs after every column has been read, so it sees the loaded value and turns a
            ' stored 0 into 18.
            If PickingListLineSize = 0.0F Then PickingListLineSize = 18
        End If

        DataReader.Close()
        mConnection.Close()

        ' Runs even when no row was found. In that case it copies the instance's current values,
        ' which are the defaults on a fresh object, into the shared fields.
        mSharedTelreToring = TelreToring
        mDoNotPrintGiftCardSummary = DoNotPrintGiftCardSummary
        mDoNotPrintReceipt = DoNotPrintReceipt
        mQrOnTempReceipt = QrOnTempReceipt

    End Sub

    ''' <summary>
    ''' Writes every setting back, choosing INSERT when mID is 0 and UPDATE otherwise. Both
    ''' statements use the same parameter set built below, so a new column needs a parameter plus
    ''' entries in the INSERT column list, the INSERT value list and the UPDATE SET list. The shared
    ''' copies are refreshed only after ExecuteNonQuery returns, so a failed write leaves them
    ''' unchanged.
    ''' </summary>
    Public Sub Save()
        Dim mConnection As New SqlConnection(Database.CurrentDatabase)
        mConnection.Open()
        Dim DataCommand As SqlCommand = mConnection.CreateCommand

        ' AddWithValue takes the SQL type from each value's runtime type, so the enum settings go
        ' in as their underlying integer values, which is how Refresh reads them back.
        DataCommand.Parameters.AddWithValue("PackingListText", mPackingListText)
        DataCommand.Parameters.AddWithValue("PickingListName", mPickingListName)
        DataCommand.Parameters.AddWithValue("PickingListSort", mPickingListSort)
        DataCommand.Parameters.AddWithValue("PickingListGroup", mPickingListGroup)
        DataCommand.Parameters.AddWithValue("SelviFenText", mSelviFenText)
        DataCommand.Parameters.AddWithValue("PurchaseOrderText", mPurchaseOrderText)
        DataCommand.Parameters.AddWithValue("PurchaseOrderShowPrices", mPurchaseOrderShowPrices)
        DataCommand.Parameters.AddWithValue("SelviFenA4", mSelviFenA4)
        DataCommand.Parameters.AddWithValue("CashOrdersOfTodayWithSelviFen", mCashOrdersOfTodayWithSelviFen)
        DataCommand.Parameters.AddWithValue("RefundNoteCount", mRefundNoteCount)
        DataCommand.Parameters.AddWithValue("PackingListA4", mPackingListA4)
        DataCommand.Parameters.AddWithValue("InvoiceLineFontSize", mInvoiceLineFontSize)
        DataCommand.Parameters.AddWithValue("PickingListAskPrint", mPickingListAskPrint)
        DataCommand.Parameters.AddWithValue("PackingListNoPrice", mPackingListNoPrice)
        DataCommand.Parameters.AddWithValue("ExtraCashOrderLine", mExtraCashOrderLine)
        DataCommand.Parameters.AddWithValue("MarkOfferPrice", mMarkOfferPrice)
        DataCommand.Parameters.AddWithValue("MoveInvoiceNo", mMoveInvoiceNo)
        DataCommand.Parameters.AddWithValue("InvoiceFeeName", mInvoiceFeeName)
        DataCommand.Parameters.AddWithValue("TempCashReceiptText", mTempCashReceiptText)
        DataCommand.Parameters.AddWithValue("AddressOnReceipt", mAddressOnReceipt)
        DataCommand.Parameters.AddWithValue("SpecifyArticleGroup", mSpecifyArticleGroup)
        DataCommand.Parameters.AddWithValue("SpecifyArticleGroup2", mSpecifyArticleGroup2)
        DataCommand.Parameters.AddWithValue("SpecifySupplierArticleNo", mSpecifySupplierArticleNo)
        DataCommand.Parameters.AddWithValue("PickinglistLayout", mPickingListLayout)
        DataCommand.Parameters.AddWithValue("InvoiceWithVat", mInvoiceWithVat)
        ' Only the first 500 characters are saved: a 620-character text is cut to 500, and a
        ' shorter one passes unchanged. No other text setting is shortened here.
        DataCommand.Parameters.AddWithValue("RefundNoteText", Left(mRefundNoteText, 500))
        DataCommand.Parameters.AddWithValue("NoCashOrderInfo", mNoCashOrderInfo)
        DataCommand.Parameters.AddWithValue("InvoiceText", mInvoiceText)
        DataCommand.Parameters.AddWithValue("InvoiceCopies", mInvoiceCopies)
        DataCommand.Parameters.AddWithValue("MergeLinesReceipt", mMergeLinesReceipt)
        DataCommand.Parameters.AddWithValue("InvoiceFoldingMark", mInvoiceFoldingMark)
        DataCommand.Parameters.AddWithValue("PackingListExtraLine", mPackingListExtraLine)
        DataCommand.Parameters.AddWithValue("COOTAWDT", mCashOrdersOfTodayArticlesWithSelviFen)
        DataCommand.Parameters.AddWithValue("InvoiceZeroDiscountString", mInvoiceZeroDiscountString)
        DataCommand.Parameters.AddWithValue("LineWithArticleNo", mLineWithArticleNo)
        DataCommand.Parameters.AddWithValue("NetReceipt", mNetReceipt)
        DataCommand.Parameters.AddWithValue("PickingListText", mPickingListText)
        DataCommand.Parameters.AddWithValue("PrintOrderReferencesWithSelviFen", mPrintOrderReferencesWithSelviFen)
        DataCommand.Parameters.AddWithValue("EmailInvoiceSubject", mEmailInvoiceSubject)
        DataCommand.Parameters.AddWithValue("EmailInvoiceText", mEmailInvoiceText)
        DataCommand.Parameters.AddWithValue("EmailPurchaseSubject", mEmailPurchaseSubject)
        DataCommand.Parameters.AddWithValue("EmailPurchaseText", mEmailPurchaseText)
        DataCommand.Parameters.AddWithValue("InvoiceArchivePath", mInvoiceArchivePath)
        DataCommand.Parameters.AddWithValue("EmailFirstTimeInvoiceText", mEmailFirstTimeInvoiceText)
        DataCommand.Parameters.AddWithValue("LastTwoOrderIdBold", mLastTwoOrderIdBold)
        DataCommand.Parameters.AddWithValue("SpecifyVatOnReceipt", mSpecifyVatOnReceipt)
        DataCommand.Parameters.AddWithValue("SingleLineReceipt", mSingleLineReceipt)
        DataCommand.Parameters.AddWithValue("NoInvoiceProjectInfo", mNoInvoiceProjectInfo)
        DataCommand.Parameters.AddWithValue("InvoiceToNormalPrinter", InvoiceToNormalPrinter)
        DataCommand.Parameters.AddWithValue("ReturnNoteText", ReturnNoteText)
        DataCommand.Parameters.AddWithValue("PrintCashCounts", PrintCashCounts)
        DataCommand.Parameters.AddWithValue("SmallestDenominationInvoice", SmallestDenominationInvoice)
        ' Field values are saved as they are, including paths that were loaded without the
        ' directory checks.
        DataCommand.Parameters.AddWithValue("EHFInvoicePath", mEHFInvoicePath)
        DataCommand.Parameters.AddWithValue("SignaturePdfPath", mSignaturePdfPath)
        DataCommand.Parameters.AddWithValue("ReturnNoteType", ReturnNoteType)
        DataCommand.Parameters.AddWithValue("EHFInvoiceName", EHFInvoiceName)
        DataCommand.Parameters.AddWithValue("PickingListLineSize", PickingListLineSize)
        DataCommand.Parameters.AddWithValue("PickingListFullBongOnChange", PickingListFullBongOnChange)
        DataCommand.Parameters.AddWithValue("TelreToring", TelreToring)
        DataCommand.Parameters.AddWithValue("PickingListSpecifyPrice", PickingListSpecifyPrice)
        DataCommand.Parameters.AddWithValue("SelvifenDiscountCheck", SelvifenDiscountCheck)
        DataCommand.Parameters.AddWithValue("DoNotPrintGiftCardSummary", DoNotPrintGiftCardSummary)
        DataCommand.Parameters.AddWithValue("GiftCardText", GiftCardText)
        DataCommand.Parameters.AddWithValue("PhoneOnInvoice", PhoneOnInvoice)
        DataCommand.Parameters.AddWithValue("ReceiptText", ReceiptText)
        DataCommand.Parameters.AddWithValue("KidCode", mKidCode)
        DataCommand.Parameters.AddWithValue("OCRMod11", OCRMod11)
        DataCommand.Parameters.AddWithValue("EAServiceLevel", EAServiceLevel)
        DataCommand.Parameters.AddWithValue("EASubscriptionNo", EASubscriptionNo)
        DataCommand.Parameters.AddWithValue("ExternalLoyaltyString", ExternalLoyaltyString)
        DataCommand.Parameters.AddWithValue("EHFDeliveryMethod", EHFDeliveryMethod)
        DataCommand.Parameters.AddWithValue("EHFUserName", EHFUserName)
        DataCommand.Parameters.AddWithValue("EHFPassword", EHFPassword)
        DataCommand.Parameters.AddWithValue("EHFPrivateKey", EHFPrivateKey)
        DataCommand.Parameters.AddWithValue("PickingListSplitGroup", PickingListSplitGroup)
        DataCommand.Parameters.AddWithValue("DoNotPrintReceipt", DoNotPrintReceipt)
        DataCommand.Parameters.AddWithValue("PickingListTotalPrint1", PickingListTotalPrint1)
        DataCommand.Parameters.AddWithValue("PickingListTotalPrint2", PickingListTotalPrint2)
        DataCommand.Parameters.AddWithValue("QrOnTempReceipt", QrOnTempReceipt)
        DataCommand.Parameters.AddWithValue("PickingListTotalPrint3", PickingListTotalPrint3)
        DataCommand.Parameters.AddWithValue("PickingListTotalPrint4", PickingListTotalPrint4)
        ' These parameters fix the SQL type instead of inferring it. The two archive values are
        ' Object properties sent as VarChar.
        DataCommand.Parameters.Add("InvoiceArchiveUser", SqlDbType.VarChar).Value = InvoiceArchiveUser
        DataCommand.Parameters.Add("InvoiceArchivePsw", SqlDbType.VarChar).Value = InvoiceArchivePsw
        DataCommand.Parameters.Add("SpecifyOfferPrice", SqlDbType.Bit).Value = SpecifyOfferPrice
        DataCommand.Parameters.Add("SpecifyDiscounts", SqlDbType.Bit).Value = mSpecifyDiscounts
        DataCommand.Parameters.Add("PrioritizeNobb", SqlDbType.Bit).Value = PrioritizeNobb
        DataCommand.Parameters.Add("DirectDebitCustomerUnitId", SqlDbType.Int).Value = DirectDebitCustomerUnitId

        ' 0 means Refresh found no row, so a new row is inserted with every column taken from the
        ' parameters.
        If mID = 0 Then
            DataCommand.CommandText = "Insert into setupPrinting (PackingListText, PickingListName, PickingListSort, PickingListGroup, " & _
            "SelviFenText, PurchaseOrderText, PurchaseOrderShowPrices, SelviFenA4, " & _
            "CashOrdersOfTodayWithSelviFen, RefundNoteCount, PackingListA4, InvoiceLineFontSize, PickingListAskPrint, PackingListNoPrice, " & _
            "ExtraCashOrderLine, MarkOfferPrice, MoveInvoiceNo, " & _
            "InvoiceFeeName, TempCashReceiptText, AddressOnReceipt, SpecifyArticleGroup, SpecifyArticleGroup2, " & _
            "SpecifySupplierArticleNo, PickinglistLayout, InvoiceWithVat, " & _
            "RefundNoteText, NoCashOrderInfo, InvoiceText, InvoiceCopies, MergeLinesReceipt, " & _
            "InvoiceFoldingMark, PackingListExtraLine, COOTAWDT, InvoiceZeroDiscountString, LineWithArticleNo, " & _
            "NetReceipt, PickingListText, PrintOrderReferencesWithSelviFen, " & _
            "EmailInvoiceSubject, EmailInvoiceText, EmailPurchaseSubject, EmailPurchaseText, InvoiceArchivePath, " & _
            "EmailFirstTimeInvoiceText, LastTwoOrderIdBold, SpecifyVatOnReceipt, SingleLineReceipt, " & _
            "NoInvoiceProjectInfo, InvoiceToNormalPrinter, ReturnNoteText, PrintCashCounts, SmallestDenominationInvoice, " & _
            "EHFInvoicePath, SignaturePdfPath, ReturnNoteType, EHFInvoiceName, PickingListLineSize, PickingListFullBongOnChange, " &
            "TelreToring, PickingListSpecifyPrice, SelvifenDiscountCheck, DoNotPrintGiftCardSummary, GiftCardText, PhoneOnInvoice, " & _
            "ReceiptText, KidCode, OCRMod11, EAServiceLevel, EASubscriptionNo, ExternalLoyaltyString, EHFDeliveryMethod, " &
            "EHFUserName, EHFPassword, EHFPrivateKey, PickingListSplitGroup, DoNotPrintReceipt, PickingListTotalPrint1, " & _
            "PickingListTotalPrint2, QrOnTempReceipt, PickingListTotalPrint3, PickingListTotalPrint4, InvoiceArchiveUser, InvoiceArchivePsw, SpecifyOfferPrice, SpecifyDiscounts, PrioritizeNobb, DirectDebitCustomerUnitId) values " &
            "(@PackingListText, @PickingListName, @PickingListSort, @PickingListGroup, " & _
            "@SelviFenText, @PurchaseOrderText, @PurchaseOrderShowPrices, @SelviFenA4, " & _
            "@CashOrdersOfTodayWithSelviFen, @RefundNoteCount, @PackingListA4, @InvoiceLineFontSize, @PickingListAskPrint, @PackingListNoPrice, " & _
            "@ExtraCashOrderLine, @MarkOfferPrice, @MoveInvoiceNo, " & _
            "@InvoiceFeeName, @TempCashReceiptText, @AddressOnReceipt, @SpecifyArticleGroup, @SpecifyArticleGroup2, " & _
            "@SpecifySupplierArticleNo, @PickinglistLayout, @InvoiceWithVat, " & _
            "@RefundNoteText, @NoCashOrderInfo, @InvoiceText, @InvoiceCopies, @MergeLinesReceipt, " & _
            "@InvoiceFoldingMark, @PackingListExtraLine, @COOTAWDT, @InvoiceZeroDiscountString, @LineWithArticleNo, " & _
            "@NetReceipt, @PickingListText, @PrintOrderReferencesWithSelviFen, " & _
            "@EmailInvoiceSubject, @EmailInvoiceText, @EmailPurchaseSubject, @EmailPurchaseText, @InvoiceArchivePath, " & _
            "@EmailFirstTimeInvoiceText, @LastTwoOrderIdBold, @SpecifyVatOnReceipt, @SingleLineReceipt, " & _
            "@NoInvoiceProjectInfo, @InvoiceToNormalPrinter, @ReturnNoteText, @PrintCashCounts, @SmallestDenominationInvoice, " & _
            "@EHFInvoicePath, @SignaturePdfPath, @ReturnNoteType, @EHFInvoiceName, @PickingListLineSize, @PickingListFullBongOnChange, " & _
            "@TelreToring, @PickingListSpecifyPrice, @SelvifenDiscountCheck, @DoNotPrintGiftCardSummary, @GiftCardText, @PhoneOnInvoice, " & _
            "@ReceiptText, @KidCode, @OCRMod11, @EAServiceLevel, @EASubscriptionNo, @ExternalLoyaltyString, @EHFDeliveryMethod, " &
            "@EHFUserName, @EHFPassword, @EHFPrivateKey, @PickingListSplitGroup, @DoNotPrintReceipt, @PickingListTotalPrint1, " & _
            "@PickingListTotalPrint2, @QrOnTempReceipt, @PickingListTotalPrint3, @PickingListTotalPrint4, @InvoiceArchiveUser, @InvoiceArchivePsw ,@SpecifyOfferPrice, @SpecifyDiscounts, @PrioritizeNobb, @DirectDebitCustomerUnitId)"
        Else
            ' The UPDATE has no WHERE clause, so every row in SetupPrinting is overwritten with
            ' these values. Refresh and RefreshStatic read only the first row.
            DataCommand.CommandText = "update setupPrinting set " & _
            "PackingListText=@PackingListText, " & _
            "PickingListName=@PickingListName, " & _
            "PickingListSort=@PickingListSort, " & _
            "PickingListGroup=@PickingListGroup, " & _
            "SelviFenText=@SelviFenText, " & _
            "PurchaseOrderText=@PurchaseOrderText, " & _
            "PurchaseOrderShowPrices=@PurchaseOrderShowPrices, " & _
            "SelviFenA4=@SelviFenA4, " & _
            "CashOrdersOfTodayWithSelviFen=@CashOrdersOfTodayWithSelviFen, " & _
            "RefundNoteCount=@RefundNoteCount, " & _
            "PackingListA4=@PackingListA4, " & _
            "InvoiceLineFontSize=@InvoiceLineFontSize, " & _
            "PickingListAskPrint=@PickingListAskPrint, " & _
            "PackingListNoPrice=@PackingListNoPrice, " & _
            "ExtraCashOrderLine=@ExtraCashOrderLine, " & _
            "MarkOfferPrice=@MarkOfferPrice, " & _
            "MoveInvoiceNo=@MoveInvoiceNo, " & _
            "InvoiceFeeName=@InvoiceFeeName, " & _
            "TempCashReceiptText=@TempCashReceiptText, " & _
            "AddressOnReceipt=@AddressOnReceipt, " & _
            "SpecifyArticleGroup=@SpecifyArticleGroup, " & _
            "SpecifyArticleGroup2=@SpecifyArticleGroup2, " & _
            "SpecifySupplierArticleNo=@SpecifySupplierArticleNo, " & _
            "PickinglistLayout=@PickinglistLayout, " & _
            "InvoiceWithVat=@InvoiceWithVat, " & _
            "RefundNoteText=@RefundNoteText, " & _
            "NoCashOrderInfo=@NoCashOrderInfo, " & _
            "InvoiceText=@InvoiceText, " & _
            "InvoiceCopies=@InvoiceCopies, " & _
            "MergeLinesReceipt=@MergeLinesReceipt, " & _
            "InvoiceFoldingMark=@InvoiceFoldingMark, " & _
            "PackingListExtraLine=@PackingListExtraLine, " & _
            "COOTAWDT=@COOTAWDT, " & _
            "InvoiceZeroDiscountString=@InvoiceZeroDiscountString, " & _
            "LineWithArticleNo=@LineWithArticleNo, " & _
            "NetReceipt=@NetReceipt, " & _
            "PickingListText=@PickingListText, " &
            "PrintOrderReferencesWithSelviFen=@PrintOrderReferencesWithSelviFen, " & _
            "EmailInvoiceSubject=@EmailInvoiceSubject, " & _
            "EmailInvoiceText=@EmailInvoiceText, " & _
            "EmailPurchaseSubject=@EmailPurchaseSubject, " & _
            "EmailPurchaseText=@EmailPurchaseText, " & _
            "InvoiceArchivePath=@InvoiceArchivePath, " & _
            "EmailFirstTimeInvoiceText=@EmailFirstTimeInvoiceText, " & _
            "LastTwoOrderIdBold=@LastTwoOrderIdBold, " & _
            "SpecifyVatOnReceipt=@SpecifyVatOnReceipt, " & _
            "SingleLineReceipt=@SingleLineReceipt, " & _
            "NoInvoiceProjectInfo=@NoInvoiceProjectInfo, " & _
            "InvoiceToNormalPrinter=@InvoiceToNormalPrinter, " & _
            "ReturnNoteText=@ReturnNoteText, " & _
            "PrintCashCounts=@PrintCashCounts, " & _
            "SmallestDenominationInvoice=@SmallestDenominationInvoice, " & _
            "EHFInvoicePath=@EHFInvoicePath, " & _
            "SignaturePdfPath=@SignaturePdfPath, " & _
            "ReturnNoteType=@ReturnNoteType, " & _
            "EHFInvoiceName=@EHFInvoiceName, " & _
            "PickingListLineSize=@PickingListLineSize, " & _
            "PickingListFullBongOnChange=@PickingListFullBongOnChange, " & _
            "TelreToring=@TelreToring, " & _
            "PickingListSpecifyPrice=@PickingListSpecifyPrice, " & _
            "SelvifenDiscountCheck=@SelvifenDiscountCheck, " & _
            "DoNotPrintGiftCardSummary=@DoNotPrintGiftCardSummary, " & _
            "GiftCardText=@GiftCardText, " & _
            "PhoneOnInvoice=@PhoneOnInvoice, " & _
            "ReceiptText=@ReceiptText, " &
            "KidCode=@KidCode, " &
            "OCRMod11=@OCRMod11, " &
            "EAServiceLevel=@EAServiceLevel, " &
            "EASubscriptionNo=@EASubscriptionNo, " &
            "ExternalLoyaltyString=@ExternalLoyaltyString, " &
            "EHFDeliveryMethod=@EHFDeliveryMethod, " &
            "EHFUserName=@EHFUserName, " &
            "EHFPassword=@EHFPassword, " &
            "EHFPrivateKey=@EHFPrivateKey, " &
            "PickingListSplitGroup=@PickingListSplitGroup, " &
            "DoNotPrintReceipt=@DoNotPrintReceipt, " &
            "PickingListTotalPrint1=@PickingListTotalPrint1, " &
            "PickingListTotalPrint2=@PickingListTotalPrint2, " &
            "QrOnTempReceipt=@QrOnTempReceipt, " & _
            "PickingListTotalPrint3=@PickingListTotalPrint3, " &
            "PickingListTotalPrint4=@PickingListTotalPrint4, " &
            "InvoiceArchiveUser=@InvoiceArchiveUser, " &
            "InvoiceArchivePsw=@InvoiceArchivePsw, " &
            "SpecifyOfferPrice=@SpecifyOfferPrice, " &
            "SpecifyDiscounts=@SpecifyDiscounts, " &
            "PrioritizeNobb=@PrioritizeNobb, " &
            "DirectDebitCustomerUnitId=@DirectDebitCustomerUnitId"
        End If

        DataCommand.ExecuteNonQuery()
        mConnection.Close()

        ' Mirrors the saved values into the shared fields, so later reads of the Shared properties
        ' match what was just written without another database round trip.
        mSharedTelreToring = TelreToring
        mDoNotPrintGiftCardSummary = DoNotPrintGiftCardSummary
        mDoNotPrintReceipt = DoNotPrintReceipt
        mQrOnTempReceipt = QrOnTempReceipt
    End Sub

End Class
