Option Strict On
Option Explicit On


Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Friend Class LocalizedPrintingStrings

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        Friend Sub New()
            MyBase.New()
        End Sub

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("DRANEVEX.LocalizedPrintingStrings", GetType(LocalizedPrintingStrings).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend Shared ReadOnly Property Amount() As String
            Get
                Return ResourceManager.GetString("Amount", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AmountOwed() As String
            Get
                Return ResourceManager.GetString("AmountOwed", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AmountWithTax() As String
            Get
                Return ResourceManager.GetString("AmountWithTax", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ArticleNo() As String
            Get
                Return ResourceManager.GetString("ArticleNo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AttachmentFor() As String
            Get
                Return ResourceManager.GetString("AttachmentFor", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Balance() As String
            Get
                Return ResourceManager.GetString("Balance", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property BankAcc() As String
            Get
                Return ResourceManager.GetString("BankAcc", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property BIC() As String
            Get
                Return ResourceManager.GetString("BIC", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Cashback() As String
            Get
                Return ResourceManager.GetString("Cashback", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Cashmachine() As String
            Get
                Return ResourceManager.GetString("Cashmachine", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CheckGiftcardOnWeb() As String
            Get
                Return ResourceManager.GetString("CheckGiftcardOnWeb", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CompanyNo() As String
            Get
                Return ResourceManager.GetString("CompanyNo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ControlCode() As String
            Get
                Return ResourceManager.GetString("ControlCode", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Copy() As String
            Get
                Return ResourceManager.GetString("Copy", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Count() As String
            Get
                Return ResourceManager.GetString("Count", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CreditNote() As String
            Get
                Return ResourceManager.GetString("CreditNote", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CreditVoucher() As String
            Get
                Return ResourceManager.GetString("CreditVoucher", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CurrentDate() As String
            Get
                Return ResourceManager.GetString("CurrentDate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Customer() As String
            Get
                Return ResourceManager.GetString("Customer", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CustomerNo() As String
            Get
                Return ResourceManager.GetString("CustomerNo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CustomerPhone() As String
            Get
                Return ResourceManager.GetString("CustomerPhone", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DateString() As String
            Get
                Return ResourceManager.GetString("DateString", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Delivered() As String
            Get
                Return ResourceManager.GetString("Delivered", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DeliveredTo() As String
            Get
                Return ResourceManager.GetString("DeliveredTo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Delivery() As String
            Get
                Return ResourceManager.GetString("Delivery", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DeliveryAddressEqualsInvoiceAddress() As String
            Get
                Return ResourceManager.GetString("DeliveryAddressEqualsInvoiceAddress", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DeliveryDate() As String
            Get
                Return ResourceManager.GetString("DeliveryDate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Department() As String
            Get
                Return ResourceManager.GetString("Department", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Description() As String
            Get
                Return ResourceManager.GetString("Description", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Discount() As String
            Get
                Return ResourceManager.GetString("Discount", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DueDate() As String
            Get
                Return ResourceManager.GetString("DueDate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ElectronicReturnReceipt() As String
            Get
                Return ResourceManager.GetString("ElectronicReturnReceipt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ElectronicSalesReceipt() As String
            Get
                Return ResourceManager.GetString("ElectronicSalesReceipt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Email() As String
            Get
                Return ResourceManager.GetString("Email", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExtraAmount() As String
            Get
                Return ResourceManager.GetString("ExtraAmount", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Fax() As String
            Get
                Return ResourceManager.GetString("Fax", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Giftcard() As String
            Get
                Return ResourceManager.GetString("Giftcard", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property IBAN() As String
            Get
                Return ResourceManager.GetString("IBAN", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InvoiceMessage() As String
            Get
                Return ResourceManager.GetString("InvoiceMessage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InvoiceNo() As String
            Get
                Return ResourceManager.GetString("InvoiceNo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property KIDCode() As String
            Get
                Return ResourceManager.GetString("KIDCode", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NotDeductible() As String
            Get
                Return ResourceManager.GetString("NotDeductible", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NotValidAsReceipt() As String
            Get
                Return ResourceManager.GetString("NotValidAsReceipt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NumberOfUnits() As String
            Get
                Return ResourceManager.GetString("NumberOfUnits", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property OfferPriceMark() As String
            Get
                Return ResourceManager.GetString("OfferPriceMark", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property OfWhich() As String
            Get
                Return ResourceManager.GetString("OfWhich", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property OfWhichNotDeductible() As String
            Get
                Return ResourceManager.GetString("OfWhichNotDeductible", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property OfWhichVat() As String
            Get
                Return ResourceManager.GetString("OfWhichVat", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property OrderDate() As String
            Get
                Return ResourceManager.GetString("OrderDate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Ordered() As String
            Get
                Return ResourceManager.GetString("Ordered", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property OrderedBy() As String
            Get
                Return ResourceManager.GetString("OrderedBy", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property OrderNo() As String
            Get
                Return ResourceManager.GetString("OrderNo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property OurRef() As String
            Get
                Return ResourceManager.GetString("OurRef", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Page() As String
            Get
                Return ResourceManager.GetString("Page", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PaymentTerm() As String
            Get
                Return ResourceManager.GetString("PaymentTerm", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PaymentTermAsAgreed() As String
            Get
                Return ResourceManager.GetString("PaymentTermAsAgreed", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Phone() As String
            Get
                Return ResourceManager.GetString("Phone", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PosId() As String
            Get
                Return ResourceManager.GetString("PosId", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Price() As String
            Get
                Return ResourceManager.GetString("Price", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PriceWithTax() As String
            Get
                Return ResourceManager.GetString("PriceWithTax", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PrintOrderDocument_A4_PrintPage_BeforeDiscount() As String
            Get
                Return ResourceManager.GetString("PrintOrderDocument_A4_PrintPage_BeforeDiscount", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PrintOrderDocument_A4_PrintPage_DeliverTo() As String
            Get
                Return ResourceManager.GetString("PrintOrderDocument_A4_PrintPage_DeliverTo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PrintOrderDocument_A4_PrintPage_InvoiceTo() As String
            Get
                Return ResourceManager.GetString("PrintOrderDocument_A4_PrintPage_InvoiceTo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PrintOrderDocument_A4_PrintPage_OrderedByAddress() As String
            Get
                Return ResourceManager.GetString("PrintOrderDocument_A4_PrintPage_OrderedByAddress", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PrintOrderDocument_A4_PrintPage_RentContractFrom() As String
            Get
                Return ResourceManager.GetString("PrintOrderDocument_A4_PrintPage_RentContractFrom", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PrintOrderDocument_A4_PrintPage_RentContractSpecify() As String
            Get
                Return ResourceManager.GetString("PrintOrderDocument_A4_PrintPage_RentContractSpecify", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PrintOrderDocument_A4_PrintPage_RentContractToDate() As String
            Get
                Return ResourceManager.GetString("PrintOrderDocument_A4_PrintPage_RentContractToDate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PrintOrderDocument_A4_PrintPage_RentContractWhat() As String
            Get
                Return ResourceManager.GetString("PrintOrderDocument_A4_PrintPage_RentContractWhat", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PrintOrderDocument_A4_PrintPage_VatSPec() As String
            Get
                Return ResourceManager.GetString("PrintOrderDocument_A4_PrintPage_VatSPec", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PrintOrderDocument_New_PrintingOrderDocuments() As String
            Get
                Return ResourceManager.GetString("PrintOrderDocument_New_PrintingOrderDocuments", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PrintOrderDocument_Print_GererateEmailDocument() As String
            Get
                Return ResourceManager.GetString("PrintOrderDocument_Print_GererateEmailDocument", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PrintOrderDocument_Print_NumberOfOrderLabels() As String
            Get
                Return ResourceManager.GetString("PrintOrderDocument_Print_NumberOfOrderLabels", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Project() As String
            Get
                Return ResourceManager.GetString("Project", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ProjectNo() As String
            Get
                Return ResourceManager.GetString("ProjectNo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Purchase() As String
            Get
                Return ResourceManager.GetString("Purchase", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PurchaseOrder() As String
            Get
                Return ResourceManager.GetString("PurchaseOrder", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ReceiptId() As String
            Get
                Return ResourceManager.GetString("ReceiptId", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Reference() As String
            Get
                Return ResourceManager.GetString("Reference", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Remainder() As String
            Get
                Return ResourceManager.GetString("Remainder", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ReturnNote() As String
            Get
                Return ResourceManager.GetString("ReturnNote", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ReturnReceipt() As String
            Get
                Return ResourceManager.GetString("ReturnReceipt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ReturnString() As String
            Get
                Return ResourceManager.GetString("ReturnString", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SalesReceipt() As String
            Get
                Return ResourceManager.GetString("SalesReceipt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SerialNo() As String
            Get
                Return ResourceManager.GetString("SerialNo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ShippingMethod() As String
            Get
                Return ResourceManager.GetString("ShippingMethod", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Signature() As String
            Get
                Return ResourceManager.GetString("Signature", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SubTotal() As String
            Get
                Return ResourceManager.GetString("SubTotal", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Sum() As String
            Get
                Return ResourceManager.GetString("Sum", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SumOfDiscounts() As String
            Get
                Return ResourceManager.GetString("SumOfDiscounts", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SupplierArtNo() As String
            Get
                Return ResourceManager.GetString("SupplierArtNo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Total() As String
            Get
                Return ResourceManager.GetString("Total", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TotalLines() As String
            Get
                Return ResourceManager.GetString("TotalLines", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Transactions() As String
            Get
                Return ResourceManager.GetString("Transactions", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UnitId() As String
            Get
                Return ResourceManager.GetString("UnitId", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UnpaidAmount() As String
            Get
                Return ResourceManager.GetString("UnpaidAmount", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Usage() As String
            Get
                Return ResourceManager.GetString("Usage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ValidTo() As String
            Get
                Return ResourceManager.GetString("ValidTo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property VAT() As String
            Get
                Return ResourceManager.GetString("VAT", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property VisitingAddress() As String
            Get
                Return ResourceManager.GetString("VisitingAddress", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Web() As String
            Get
                Return ResourceManager.GetString("Web", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property YourRef() As String
            Get
                Return ResourceManager.GetString("YourRef", resourceCulture)
            End Get
        End Property

    End Class
End Namespace
