Option Strict On
Option Explicit On


Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Friend Class LocalizedStrings
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
        Friend Sub New()
            MyBase.New
        End Sub
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("DRANEVEX.LocalizedStrings", GetType(LocalizedStrings).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        Friend Shared ReadOnly Property AccountingJournalEmailFooter() As String
            Get
                Return ResourceManager.GetString("AccountingJournalEmailFooter", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AccountingJournalTypeEnum_AgressoSpesial() As String
            Get
                Return ResourceManager.GetString("AccountingJournalTypeEnum_AgressoSpesial", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AccountingJournalTypeEnum_Agro() As String
            Get
                Return ResourceManager.GetString("AccountingJournalTypeEnum_Agro", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AccountingJournalTypeEnum_Axapta() As String
            Get
                Return ResourceManager.GetString("AccountingJournalTypeEnum_Axapta", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AccountingJournalTypeEnum_BAS() As String
            Get
                Return ResourceManager.GetString("AccountingJournalTypeEnum_BAS", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AccountingJournalTypeEnum_BusinessNXT() As String
            Get
                Return ResourceManager.GetString("AccountingJournalTypeEnum_BusinessNXT", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AccountingJournalTypeEnum_DISystemer() As String
            Get
                Return ResourceManager.GetString("AccountingJournalTypeEnum_DISystemer", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AccountingJournalTypeEnum_Duett() As String
            Get
                Return ResourceManager.GetString("AccountingJournalTypeEnum_Duett", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AccountingJournalTypeEnum_DuettEnterprise() As String
            Get
                Return ResourceManager.GetString("AccountingJournalTypeEnum_DuettEnterprise", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AccountingJournalTypeEnum_economic() As String
            Get
                Return ResourceManager.GetString("AccountingJournalTypeEnum_economic", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AccountingJournalTypeEnum_Formula() As String
            Get
                Return ResourceManager.GetString("AccountingJournalTypeEnum_Formula", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AccountingJournalTypeEnum_InfoEasy() As String
            Get
                Return ResourceManager.GetString("AccountingJournalTypeEnum_InfoEasy", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AccountingJournalTypeEnum_Mamut() As String
            Get
                Return ResourceManager.GetString("AccountingJournalTypeEnum_Mamut", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AccountingJournalTypeEnum_Maritech() As String
            Get
                Return ResourceManager.GetString("AccountingJournalTypeEnum_Maritech", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AccountingJournalTypeEnum_Matrix() As String
            Get
                Return ResourceManager.GetString("AccountingJournalTypeEnum_Matrix", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AccountingJournalTypeEnum_MultiSoft() As String
            Get
                Return ResourceManager.GetString("AccountingJournalTypeEnum_MultiSoft", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AccountingJournalTypeEnum_n4bAX() As String
            Get
                Return ResourceManager.GetString("AccountingJournalTypeEnum_n4bAX", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AccountingJournalTypeEnum_None() As String
            Get
                Return ResourceManager.GetString("AccountingJournalTypeEnum_None", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AccountingJournalTypeEnum_ALTALIO() As String
            Get
                Return ResourceManager.GetString("AccountingJournalTypeEnum_ALTALIO", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AccountingJournalTypeEnum_PowerOfficeGo() As String
            Get
                Return ResourceManager.GetString("AccountingJournalTypeEnum_PowerOfficeGo", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AccountingJournalTypeEnum_PowerOfficeGoApi() As String
            Get
                Return ResourceManager.GetString("AccountingJournalTypeEnum_PowerOfficeGoApi", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AccountingJournalTypeEnum_TFSevenOffice() As String
            Get
                Return ResourceManager.GetString("AccountingJournalTypeEnum_TFSevenOffice", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AccountingJournalTypeEnum_Tripletex() As String
            Get
                Return ResourceManager.GetString("AccountingJournalTypeEnum_Tripletex", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AccountingJournalTypeEnum_TripletexApi() As String
            Get
                Return ResourceManager.GetString("AccountingJournalTypeEnum_TripletexApi", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AccountingJournalTypeEnum_TripletexNewApi() As String
            Get
                Return ResourceManager.GetString("AccountingJournalTypeEnum_TripletexNewApi", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AccountingJournalTypeEnum_UniDNB() As String
            Get
                Return ResourceManager.GetString("AccountingJournalTypeEnum_UniDNB", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AccountingJournalTypeEnum_UniEika() As String
            Get
                Return ResourceManager.GetString("AccountingJournalTypeEnum_UniEika", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AccountingJournalTypeEnum_UniMicro() As String
            Get
                Return ResourceManager.GetString("AccountingJournalTypeEnum_UniMicro", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AccountingJournalTypeEnum_UniMicroApi() As String
            Get
                Return ResourceManager.GetString("AccountingJournalTypeEnum_UniMicroApi", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AccountingJournalTypeEnum_UniSbSor() As String
            Get
                Return ResourceManager.GetString("AccountingJournalTypeEnum_UniSbSor", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AccountingJournalTypeEnum_UniSR() As String
            Get
                Return ResourceManager.GetString("AccountingJournalTypeEnum_UniSR", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AccountingJournalTypeEnum_VBSpecial() As String
            Get
                Return ResourceManager.GetString("AccountingJournalTypeEnum_VBSpecial", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AccountingJournalTypeEnum_VismaAvendo() As String
            Get
                Return ResourceManager.GetString("AccountingJournalTypeEnum_VismaAvendo", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AccountingJournalTypeEnum_VismaBusiness() As String
            Get
                Return ResourceManager.GetString("AccountingJournalTypeEnum_VismaBusiness", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AccountingJournalTypeEnum_VismaContracting() As String
            Get
                Return ResourceManager.GetString("AccountingJournalTypeEnum_VismaContracting", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AccountingJournalTypeEnum_VismaDotNet() As String
            Get
                Return ResourceManager.GetString("AccountingJournalTypeEnum_VismaDotNet", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AccountingJournalTypeEnum_VismaEAccounting() As String
            Get
                Return ResourceManager.GetString("AccountingJournalTypeEnum_VismaEAccounting", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AccountingJournalTypeEnum_VismaEnterprise() As String
            Get
                Return ResourceManager.GetString("AccountingJournalTypeEnum_VismaEnterprise", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AccountingJournalTypeEnum_VismaGlobal() As String
            Get
                Return ResourceManager.GetString("AccountingJournalTypeEnum_VismaGlobal", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AccountingJournalTypeEnum_VismaGlobalExtended() As String
            Get
                Return ResourceManager.GetString("AccountingJournalTypeEnum_VismaGlobalExtended", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AccountingJournalTypeEnum_VismaGlobalSwedish() As String
            Get
                Return ResourceManager.GetString("AccountingJournalTypeEnum_VismaGlobalSwedish", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AccountingJournalTypeEnum_VismaRubicon() As String
            Get
                Return ResourceManager.GetString("AccountingJournalTypeEnum_VismaRubicon", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AccountingJournalTypeEnum_WS_Voucher() As String
            Get
                Return ResourceManager.GetString("AccountingJournalTypeEnum_WS_Voucher", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AccountingJournalTypeEnum_XLEDGER() As String
            Get
                Return ResourceManager.GetString("AccountingJournalTypeEnum_XLEDGER", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AccountingJournalTypeEnum_XLEDGER_AR10() As String
            Get
                Return ResourceManager.GetString("AccountingJournalTypeEnum_XLEDGER_AR10", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AccountingJournalTypeEnum_Zirius() As String
            Get
                Return ResourceManager.GetString("AccountingJournalTypeEnum_Zirius", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AdditionTypeEnum_MultiSelect() As String
            Get
                Return ResourceManager.GetString("AdditionTypeEnum_MultiSelect", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AdditionTypeEnum_Normal() As String
            Get
                Return ResourceManager.GetString("AdditionTypeEnum_Normal", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AdditionTypeEnum_Required() As String
            Get
                Return ResourceManager.GetString("AdditionTypeEnum_Required", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AmountField_Amount() As String
            Get
                Return ResourceManager.GetString("AmountField_Amount", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AmountField_Contribution() As String
            Get
                Return ResourceManager.GetString("AmountField_Contribution", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AmountField_Cost() As String
            Get
                Return ResourceManager.GetString("AmountField_Cost", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AmountField_Discount() As String
            Get
                Return ResourceManager.GetString("AmountField_Discount", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AmountField_Factor() As String
            Get
                Return ResourceManager.GetString("AmountField_Factor", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ArticleLabelPrint_None() As String
            Get
                Return ResourceManager.GetString("ArticleLabelPrint_None", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ArticleLabelPrint_WhenParked() As String
            Get
                Return ResourceManager.GetString("ArticleLabelPrint_WhenParked", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ArticleLabelPrint_WhenPayed() As String
            Get
                Return ResourceManager.GetString("ArticleLabelPrint_WhenPayed", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ArticleLabelPrint_WhenPayedOrParked() As String
            Get
                Return ResourceManager.GetString("ArticleLabelPrint_WhenPayedOrParked", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ArticleLabelType_GiftcardNoLabel() As String
            Get
                Return ResourceManager.GetString("ArticleLabelType_GiftcardNoLabel", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ArticleLabelType_JewleryLabel() As String
            Get
                Return ResourceManager.GetString("ArticleLabelType_JewleryLabel", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ArticleLabelType_JewleryLabelEan() As String
            Get
                Return ResourceManager.GetString("ArticleLabelType_JewleryLabelEan", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ArticleLabelType_Label28x78() As String
            Get
                Return ResourceManager.GetString("ArticleLabelType_Label28x78", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ArticleLabelType_Label35x15P() As String
            Get
                Return ResourceManager.GetString("ArticleLabelType_Label35x15P", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ArticleLabelType_Label35x35P_Date() As String
            Get
                Return ResourceManager.GetString("ArticleLabelType_Label35x35P_Date", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ArticleLabelType_Label36x20P() As String
            Get
                Return ResourceManager.GetString("ArticleLabelType_Label36x20P", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ArticleLabelType_Label40x27P() As String
            Get
                Return ResourceManager.GetString("ArticleLabelType_Label40x27P", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ArticleLabelType_Label40x27P_EAN() As String
            Get
                Return ResourceManager.GetString("ArticleLabelType_Label40x27P_EAN", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ArticleLabelType_Label40x27P_EAN_ArtNo() As String
            Get
                Return ResourceManager.GetString("ArticleLabelType_Label40x27P_EAN_ArtNo", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ArticleLabelType_Label40x27P_NoPrice() As String
            Get
                Return ResourceManager.GetString("ArticleLabelType_Label40x27P_NoPrice", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ArticleLabelType_Label40x27P_NoPrice_EAN() As String
            Get
                Return ResourceManager.GetString("ArticleLabelType_Label40x27P_NoPrice_EAN", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ArticleLabelType_Label40x27P_SizeColor() As String
            Get
                Return ResourceManager.GetString("ArticleLabelType_Label40x27P_SizeColor", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ArticleLabelType_Label40x27P_SmallCode() As String
            Get
                Return ResourceManager.GetString("ArticleLabelType_Label40x27P_SmallCode", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ArticleLabelType_Label40x27P_SmallFont() As String
            Get
                Return ResourceManager.GetString("ArticleLabelType_Label40x27P_SmallFont", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ArticleLabelType_Label40x27PP() As String
            Get
                Return ResourceManager.GetString("ArticleLabelType_Label40x27PP", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ArticleLabelType_Label40x27Ticket() As String
            Get
                Return ResourceManager.GetString("ArticleLabelType_Label40x27Ticket", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ArticleLabelType_Label40x60P() As String
            Get
                Return ResourceManager.GetString("ArticleLabelType_Label40x60P", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ArticleLabelType_Label43x25P() As String
            Get
                Return ResourceManager.GetString("ArticleLabelType_Label43x25P", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ArticleLabelType_Label45x27x2() As String
            Get
                Return ResourceManager.GetString("ArticleLabelType_Label45x27x2", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ArticleLabelType_Label54x70L() As String
            Get
                Return ResourceManager.GetString("ArticleLabelType_Label54x70L", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ArticleLabelType_Label75x25_4L() As String
            Get
                Return ResourceManager.GetString("ArticleLabelType_Label75x25_4L", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ArticleLabelType_Label75x31P() As String
            Get
                Return ResourceManager.GetString("ArticleLabelType_Label75x31P", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ArticleLabelType_Label75x31P_NoPrice() As String
            Get
                Return ResourceManager.GetString("ArticleLabelType_Label75x31P_NoPrice", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ArticleLabelType_Label78x28() As String
            Get
                Return ResourceManager.GetString("ArticleLabelType_Label78x28", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ArticleLabelType_Label80x100() As String
            Get
                Return ResourceManager.GetString("ArticleLabelType_Label80x100", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ArticleLabelType_Label95x44CybeNix() As String
            Get
                Return ResourceManager.GetString("ArticleLabelType_Label95x44CybeNix", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ArticleLabelType_LabelA4_3_7() As String
            Get
                Return ResourceManager.GetString("ArticleLabelType_LabelA4_3_7", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ArticleLabelType_LabelA4_3_7NamePrice() As String
            Get
                Return ResourceManager.GetString("ArticleLabelType_LabelA4_3_7NamePrice", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ArticleLabelType_LabelA4_5_3L() As String
            Get
                Return ResourceManager.GetString("ArticleLabelType_LabelA4_5_3L", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ArticleLabelType_LabelOrderBarcode() As String
            Get
                Return ResourceManager.GetString("ArticleLabelType_LabelOrderBarcode", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ArticleLabelType_LabelOrderIDUnitCount() As String
            Get
                Return ResourceManager.GetString("ArticleLabelType_LabelOrderIDUnitCount", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ArticleMatch_ArticleID() As String
            Get
                Return ResourceManager.GetString("ArticleMatch_ArticleID", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ArticleMatch_ArticleNo() As String
            Get
                Return ResourceManager.GetString("ArticleMatch_ArticleNo", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ArticleMatch_EanNo() As String
            Get
                Return ResourceManager.GetString("ArticleMatch_EanNo", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ArticleMatch_SupplierArtNo() As String
            Get
                Return ResourceManager.GetString("ArticleMatch_SupplierArtNo", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ArticlePickingListPrinter_AsMainGroup() As String
            Get
                Return ResourceManager.GetString("ArticlePickingListPrinter_AsMainGroup", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ArticlePickingListPrinter_CashPrinter() As String
            Get
                Return ResourceManager.GetString("ArticlePickingListPrinter_CashPrinter", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ArticlePickingListPrinter_ExtraPrinter1() As String
            Get
                Return ResourceManager.GetString("ArticlePickingListPrinter_ExtraPrinter1", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ArticlePickingListPrinter_ExtraPrinter2() As String
            Get
                Return ResourceManager.GetString("ArticlePickingListPrinter_ExtraPrinter2", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ArticlePickingListPrinter_ExtraPrinter3() As String
            Get
                Return ResourceManager.GetString("ArticlePickingListPrinter_ExtraPrinter3", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ArticlePickingListPrinter_ExtraPrinter4() As String
            Get
                Return ResourceManager.GetString("ArticlePickingListPrinter_ExtraPrinter4", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ArticlePickingListPrinter_ExtraPrinter5() As String
            Get
                Return ResourceManager.GetString("ArticlePickingListPrinter_ExtraPrinter5", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ArticlePickingListPrinter_ExtraPrinter6() As String
            Get
                Return ResourceManager.GetString("ArticlePickingListPrinter_ExtraPrinter6", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ArticlePickingListPrinter_NoPrint() As String
            Get
                Return ResourceManager.GetString("ArticlePickingListPrinter_NoPrint", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ArticlePickingListPrinter_PickingListprinter() As String
            Get
                Return ResourceManager.GetString("ArticlePickingListPrinter_PickingListprinter", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ArticleShipmentTypeEnum_CannotShip() As String
            Get
                Return ResourceManager.GetString("ArticleShipmentTypeEnum_CannotShip", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ArticleShipmentTypeEnum_ElectronicDelivery() As String
            Get
                Return ResourceManager.GetString("ArticleShipmentTypeEnum_ElectronicDelivery", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ArticleShipmentTypeEnum_FreightPrArticle() As String
            Get
                Return ResourceManager.GetString("ArticleShipmentTypeEnum_FreightPrArticle", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ArticleShipmentTypeEnum_MinFreightPrArticle() As String
            Get
                Return ResourceManager.GetString("ArticleShipmentTypeEnum_MinFreightPrArticle", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ArticleShipmentTypeEnum_NotSpecified() As String
            Get
                Return ResourceManager.GetString("ArticleShipmentTypeEnum_NotSpecified", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ArticleShipmentTypeEnum_ShipSeparately() As String
            Get
                Return ResourceManager.GetString("ArticleShipmentTypeEnum_ShipSeparately", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ArticleStatusEnum_Active() As String
            Get
                Return ResourceManager.GetString("ArticleStatusEnum_Active", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ArticleStatusEnum_Blocked() As String
            Get
                Return ResourceManager.GetString("ArticleStatusEnum_Blocked", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ArticleStatusEnum_Expired() As String
            Get
                Return ResourceManager.GetString("ArticleStatusEnum_Expired", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ArticleStatusEnum_Passive() As String
            Get
                Return ResourceManager.GetString("ArticleStatusEnum_Passive", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property BookingSystem_Hot2() As String
            Get
                Return ResourceManager.GetString("BookingSystem_Hot2", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property BookingSystem_Hot2Specified() As String
            Get
                Return ResourceManager.GetString("BookingSystem_Hot2Specified", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property BookingSystem_Hotsoft() As String
            Get
                Return ResourceManager.GetString("BookingSystem_Hotsoft", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property BookingSystem_HotsoftSpecified() As String
            Get
                Return ResourceManager.GetString("BookingSystem_HotsoftSpecified", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property BookingSystem_Monsternett() As String
            Get
                Return ResourceManager.GetString("BookingSystem_Monsternett", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property BookingSystem_Spirit() As String
            Get
                Return ResourceManager.GetString("BookingSystem_Spirit", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CalculateFromEnum_SameDate() As String
            Get
                Return ResourceManager.GetString("CalculateFromEnum_SameDate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CalculateFromEnum_SameTime364DaysAgo() As String
            Get
                Return ResourceManager.GetString("CalculateFromEnum_SameTime364DaysAgo", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CalculateFromEnum_SameWeedayEaster() As String
            Get
                Return ResourceManager.GetString("CalculateFromEnum_SameWeedayEaster", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CalculateFromEnum_SameWeekdayWeek() As String
            Get
                Return ResourceManager.GetString("CalculateFromEnum_SameWeekdayWeek", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CannotSetCashPayment() As String
            Get
                Return ResourceManager.GetString("CannotSetCashPayment", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CannotSetCreditNotePayment() As String
            Get
                Return ResourceManager.GetString("CannotSetCreditNotePayment", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CashMachineTypeEnum_CashGuard() As String
            Get
                Return ResourceManager.GetString("CashMachineTypeEnum_CashGuard", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CashMachineTypeEnum_None() As String
            Get
                Return ResourceManager.GetString("CashMachineTypeEnum_None", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CurrencyPlacementEnum_Back() As String
            Get
                Return ResourceManager.GetString("CurrencyPlacementEnum_Back", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CurrencyPlacementEnum_Front() As String
            Get
                Return ResourceManager.GetString("CurrencyPlacementEnum_Front", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CurrencyPlacementEnum_NotVisible() As String
            Get
                Return ResourceManager.GetString("CurrencyPlacementEnum_NotVisible", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CustDiscPriceType_AlternativePrice() As String
            Get
                Return ResourceManager.GetString("CustDiscPriceType_AlternativePrice", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CustDiscPriceType_AlternativePrice2() As String
            Get
                Return ResourceManager.GetString("CustDiscPriceType_AlternativePrice2", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CustDiscPriceType_AveragePurchasePrice() As String
            Get
                Return ResourceManager.GetString("CustDiscPriceType_AveragePurchasePrice", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CustDiscPriceType_CostPrice() As String
            Get
                Return ResourceManager.GetString("CustDiscPriceType_CostPrice", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CustDiscPriceType_DiscountOnly() As String
            Get
                Return ResourceManager.GetString("CustDiscPriceType_DiscountOnly", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CustDiscPriceType_NetPrice() As String
            Get
                Return ResourceManager.GetString("CustDiscPriceType_NetPrice", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CustDiscPriceType_PurchasePrice() As String
            Get
                Return ResourceManager.GetString("CustDiscPriceType_PurchasePrice", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CustDiscPriceType_SuggestedPrice() As String
            Get
                Return ResourceManager.GetString("CustDiscPriceType_SuggestedPrice", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CustomerLabelType_AddressLabel() As String
            Get
                Return ResourceManager.GetString("CustomerLabelType_AddressLabel", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CustomerLabelType_Barcode() As String
            Get
                Return ResourceManager.GetString("CustomerLabelType_Barcode", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CustomerLabelType_EmployeeCard() As String
            Get
                Return ResourceManager.GetString("CustomerLabelType_EmployeeCard", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CustomerLabelType_NumberNameBarcode() As String
            Get
                Return ResourceManager.GetString("CustomerLabelType_NumberNameBarcode", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CustomerLabelType_PlasticCard() As String
            Get
                Return ResourceManager.GetString("CustomerLabelType_PlasticCard", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CustomerLabelType_PlasticCard2() As String
            Get
                Return ResourceManager.GetString("CustomerLabelType_PlasticCard2", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CustomerLabelType_SeasonCard() As String
            Get
                Return ResourceManager.GetString("CustomerLabelType_SeasonCard", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CustomerLabelType_SetCustomerAndSaveToOrderTemplate() As String
            Get
                Return ResourceManager.GetString("CustomerLabelType_SetCustomerAndSaveToOrderTemplate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CustomerMatchEnum_ByCompanyNo() As String
            Get
                Return ResourceManager.GetString("CustomerMatchEnum_ByCompanyNo", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CustomerMatchEnum_ByNameAddress() As String
            Get
                Return ResourceManager.GetString("CustomerMatchEnum_ByNameAddress", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CustomerMatchEnum_ByWebshopId() As String
            Get
                Return ResourceManager.GetString("CustomerMatchEnum_ByWebshopId", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CustomerMatchEnum_Custom() As String
            Get
                Return ResourceManager.GetString("CustomerMatchEnum_Custom", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CustomerMatchEnum_NoMatch() As String
            Get
                Return ResourceManager.GetString("CustomerMatchEnum_NoMatch", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DataGridViewEnterKeyCashOrder_AsTab() As String
            Get
                Return ResourceManager.GetString("DataGridViewEnterKeyCashOrder_AsTab", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DataGridViewEnterKeyCashOrder_Normal() As String
            Get
                Return ResourceManager.GetString("DataGridViewEnterKeyCashOrder_Normal", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DataGridViewEnterKeyCashOrder_ToInputLine() As String
            Get
                Return ResourceManager.GetString("DataGridViewEnterKeyCashOrder_ToInputLine", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SelviFenGroupStatus_Idle() As String
            Get
                Return ResourceManager.GetString("SelviFenGroupStatus_Idle", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SelviFenGroupStatus_InUse() As String
            Get
                Return ResourceManager.GetString("SelviFenGroupStatus_InUse", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SelviFenGroupStatus_Settled() As String
            Get
                Return ResourceManager.GetString("SelviFenGroupStatus_Settled", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DenyDeleteEnum_Allowed() As String
            Get
                Return ResourceManager.GetString("DenyDeleteEnum_Allowed", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DenyDeleteEnum_Denied() As String
            Get
                Return ResourceManager.GetString("DenyDeleteEnum_Denied", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DenyDeleteEnum_DeniedButLast() As String
            Get
                Return ResourceManager.GetString("DenyDeleteEnum_DeniedButLast", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DenyDeleteEnum_DeniedButUnsaved() As String
            Get
                Return ResourceManager.GetString("DenyDeleteEnum_DeniedButUnsaved", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DiscountTypeEnum_CheapestDiscount() As String
            Get
                Return ResourceManager.GetString("DiscountTypeEnum_CheapestDiscount", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DiscountTypeEnum_Discount() As String
            Get
                Return ResourceManager.GetString("DiscountTypeEnum_Discount", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DiscountTypeEnum_DiscountAmount() As String
            Get
                Return ResourceManager.GetString("DiscountTypeEnum_DiscountAmount", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DiscountTypeEnum_PackagePrice() As String
            Get
                Return ResourceManager.GetString("DiscountTypeEnum_PackagePrice", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EAServiceLevel_ReturnToSender() As String
            Get
                Return ResourceManager.GetString("EAServiceLevel_ReturnToSender", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EAServiceLevel_ShredAlways() As String
            Get
                Return ResourceManager.GetString("EAServiceLevel_ShredAlways", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EAServiceLevel_ShredIfAddressUnknown() As String
            Get
                Return ResourceManager.GetString("EAServiceLevel_ShredIfAddressUnknown", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EdiFormatEnum_EFO_NELFO() As String
            Get
                Return ResourceManager.GetString("EdiFormatEnum_EFO_NELFO", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EdiFormatEnum_Stadion() As String
            Get
                Return ResourceManager.GetString("EdiFormatEnum_Stadion", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EdiFormatEnum_Stand013() As String
            Get
                Return ResourceManager.GetString("EdiFormatEnum_Stand013", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EdiFormatEnum_YVL() As String
            Get
                Return ResourceManager.GetString("EdiFormatEnum_YVL", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EdiTypeEnum_ReadPackingList() As String
            Get
                Return ResourceManager.GetString("EdiTypeEnum_ReadPackingList", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EdiTypeEnum_ReadPurchaseOrder() As String
            Get
                Return ResourceManager.GetString("EdiTypeEnum_ReadPurchaseOrder", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EdiTypeEnum_SendPurchaseOrder() As String
            Get
                Return ResourceManager.GetString("EdiTypeEnum_SendPurchaseOrder", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EHFDeliveryMethodEnum_FTP() As String
            Get
                Return ResourceManager.GetString("EHFDeliveryMethodEnum_FTP", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EHFDeliveryMethodEnum_SaveLocally() As String
            Get
                Return ResourceManager.GetString("EHFDeliveryMethodEnum_SaveLocally", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EHFDeliveryMethodEnum_SCP() As String
            Get
                Return ResourceManager.GetString("EHFDeliveryMethodEnum_SCP", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EHFDeliveryMethodEnum_SFTP() As String
            Get
                Return ResourceManager.GetString("EHFDeliveryMethodEnum_SFTP", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EmploymentStatusEnum_Active() As String
            Get
                Return ResourceManager.GetString("EmploymentStatusEnum_Active", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EmploymentStatusEnum_LaidOff() As String
            Get
                Return ResourceManager.GetString("EmploymentStatusEnum_LaidOff", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EmploymentStatusEnum_Leave() As String
            Get
                Return ResourceManager.GetString("EmploymentStatusEnum_Leave", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EmploymentStatusEnum_LeaveWithoutPay() As String
            Get
                Return ResourceManager.GetString("EmploymentStatusEnum_LeaveWithoutPay", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EmploymentStatusEnum_Sick() As String
            Get
                Return ResourceManager.GetString("EmploymentStatusEnum_Sick", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EmploymentStatusEnum_SickWithoutPay() As String
            Get
                Return ResourceManager.GetString("EmploymentStatusEnum_SickWithoutPay", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EmploymentStatusEnum_Terminated() As String
            Get
                Return ResourceManager.GetString("EmploymentStatusEnum_Terminated", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FactoringLayoutEnum_GothiaFinans() As String
            Get
                Return ResourceManager.GetString("FactoringLayoutEnum_GothiaFinans", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FactoringLayoutEnum_None() As String
            Get
                Return ResourceManager.GetString("FactoringLayoutEnum_None", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FactoringLayoutEnum_NordeaFinans() As String
            Get
                Return ResourceManager.GetString("FactoringLayoutEnum_NordeaFinans", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FactoringLayoutEnum_SGFinans() As String
            Get
                Return ResourceManager.GetString("FactoringLayoutEnum_SGFinans", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FactoringLayoutEnum_SveaFinans() As String
            Get
                Return ResourceManager.GetString("FactoringLayoutEnum_SveaFinans", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Gender_Female() As String
            Get
                Return ResourceManager.GetString("Gender_Female", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Gender_Male() As String
            Get
                Return ResourceManager.GetString("Gender_Male", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Gender_NonBinary() As String
            Get
                Return ResourceManager.GetString("Gender_NonBinary", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Gender_NotSpecified() As String
            Get
                Return ResourceManager.GetString("Gender_NotSpecified", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property HandHeldStockOrderStatusEnum_Deleted() As String
            Get
                Return ResourceManager.GetString("HandHeldStockOrderStatusEnum_Deleted", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property HandHeldStockOrderStatusEnum_Finished() As String
            Get
                Return ResourceManager.GetString("HandHeldStockOrderStatusEnum_Finished", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property HandHeldStockOrderStatusEnum_InUse() As String
            Get
                Return ResourceManager.GetString("HandHeldStockOrderStatusEnum_InUse", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property HandHeldStockOrderStatusEnum_Ready() As String
            Get
                Return ResourceManager.GetString("HandHeldStockOrderStatusEnum_Ready", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property HandHeldStockOrderTypeEnum_PurchaseOrder() As String
            Get
                Return ResourceManager.GetString("HandHeldStockOrderTypeEnum_PurchaseOrder", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property HandHeldStockOrderTypeEnum_ReceiveOrder() As String
            Get
                Return ResourceManager.GetString("HandHeldStockOrderTypeEnum_ReceiveOrder", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property HandHeldStockOrderTypeEnum_SalesOrder() As String
            Get
                Return ResourceManager.GetString("HandHeldStockOrderTypeEnum_SalesOrder", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property HandHeldStockOrderTypeEnum_StockOrder() As String
            Get
                Return ResourceManager.GetString("HandHeldStockOrderTypeEnum_StockOrder", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property HitTypeEnum_Ean() As String
            Get
                Return ResourceManager.GetString("HitTypeEnum_Ean", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property HitTypeEnum_No() As String
            Get
                Return ResourceManager.GetString("HitTypeEnum_No", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property HitTypeEnum_None() As String
            Get
                Return ResourceManager.GetString("HitTypeEnum_None", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Host2TErrorCodesEnum_ERR_100() As String
            Get
                Return ResourceManager.GetString("Host2TErrorCodesEnum_ERR_100", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Host2TErrorCodesEnum_ERR_101() As String
            Get
                Return ResourceManager.GetString("Host2TErrorCodesEnum_ERR_101", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Host2TErrorCodesEnum_ERR_102() As String
            Get
                Return ResourceManager.GetString("Host2TErrorCodesEnum_ERR_102", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Host2TErrorCodesEnum_ERR_103() As String
            Get
                Return ResourceManager.GetString("Host2TErrorCodesEnum_ERR_103", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Host2TErrorCodesEnum_ERR_104() As String
            Get
                Return ResourceManager.GetString("Host2TErrorCodesEnum_ERR_104", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Host2TErrorCodesEnum_ERR_105() As String
            Get
                Return ResourceManager.GetString("Host2TErrorCodesEnum_ERR_105", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Host2TErrorCodesEnum_ERR_106() As String
            Get
                Return ResourceManager.GetString("Host2TErrorCodesEnum_ERR_106", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Host2TErrorCodesEnum_ERR_107() As String
            Get
                Return ResourceManager.GetString("Host2TErrorCodesEnum_ERR_107", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Host2TErrorCodesEnum_ERR_108() As String
            Get
                Return ResourceManager.GetString("Host2TErrorCodesEnum_ERR_108", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Host2TErrorCodesEnum_ERR_200() As String
            Get
                Return ResourceManager.GetString("Host2TErrorCodesEnum_ERR_200", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Host2TErrorCodesEnum_ERR_2001() As String
            Get
                Return ResourceManager.GetString("Host2TErrorCodesEnum_ERR_2001", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Host2TErrorCodesEnum_ERR_201() As String
            Get
                Return ResourceManager.GetString("Host2TErrorCodesEnum_ERR_201", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Host2TErrorCodesEnum_ERR_202() As String
            Get
                Return ResourceManager.GetString("Host2TErrorCodesEnum_ERR_202", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Host2TErrorCodesEnum_ERR_203() As String
            Get
                Return ResourceManager.GetString("Host2TErrorCodesEnum_ERR_203", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Host2TErrorCodesEnum_ERR_204() As String
            Get
                Return ResourceManager.GetString("Host2TErrorCodesEnum_ERR_204", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Host2TErrorCodesEnum_ERR_2041() As String
            Get
                Return ResourceManager.GetString("Host2TErrorCodesEnum_ERR_2041", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Host2TErrorCodesEnum_ERR_205() As String
            Get
                Return ResourceManager.GetString("Host2TErrorCodesEnum_ERR_205", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Host2TErrorCodesEnum_ERR_206() As String
            Get
                Return ResourceManager.GetString("Host2TErrorCodesEnum_ERR_206", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Host2TErrorCodesEnum_ERR_207() As String
            Get
                Return ResourceManager.GetString("Host2TErrorCodesEnum_ERR_207", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Host2TErrorCodesEnum_ERR_208() As String
            Get
                Return ResourceManager.GetString("Host2TErrorCodesEnum_ERR_208", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Host2TErrorCodesEnum_ERR_209() As String
            Get
                Return ResourceManager.GetString("Host2TErrorCodesEnum_ERR_209", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Host2TErrorCodesEnum_ERR_210() As String
            Get
                Return ResourceManager.GetString("Host2TErrorCodesEnum_ERR_210", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Host2TErrorCodesEnum_ERR_211() As String
            Get
                Return ResourceManager.GetString("Host2TErrorCodesEnum_ERR_211", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Host2TErrorCodesEnum_ERR_212() As String
            Get
                Return ResourceManager.GetString("Host2TErrorCodesEnum_ERR_212", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Host2TErrorCodesEnum_ERR_213() As String
            Get
                Return ResourceManager.GetString("Host2TErrorCodesEnum_ERR_213", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Host2TErrorCodesEnum_ERR_214() As String
            Get
                Return ResourceManager.GetString("Host2TErrorCodesEnum_ERR_214", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Host2TErrorCodesEnum_ERR_215() As String
            Get
                Return ResourceManager.GetString("Host2TErrorCodesEnum_ERR_215", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Host2TErrorCodesEnum_ERR_216() As String
            Get
                Return ResourceManager.GetString("Host2TErrorCodesEnum_ERR_216", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Host2TErrorCodesEnum_ERR_217() As String
            Get
                Return ResourceManager.GetString("Host2TErrorCodesEnum_ERR_217", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Host2TErrorCodesEnum_ERR_2171() As String
            Get
                Return ResourceManager.GetString("Host2TErrorCodesEnum_ERR_2171", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Host2TErrorCodesEnum_ERR_218() As String
            Get
                Return ResourceManager.GetString("Host2TErrorCodesEnum_ERR_218", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Host2TErrorCodesEnum_ERR_2181() As String
            Get
                Return ResourceManager.GetString("Host2TErrorCodesEnum_ERR_2181", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Host2TErrorCodesEnum_ERR_300() As String
            Get
                Return ResourceManager.GetString("Host2TErrorCodesEnum_ERR_300", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Host2TErrorCodesEnum_ERR_301() As String
            Get
                Return ResourceManager.GetString("Host2TErrorCodesEnum_ERR_301", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InvoiceFrequencyEnum_Day() As String
            Get
                Return ResourceManager.GetString("InvoiceFrequencyEnum_Day", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InvoiceFrequencyEnum_Month() As String
            Get
                Return ResourceManager.GetString("InvoiceFrequencyEnum_Month", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InvoiceFrequencyEnum_Week() As String
            Get
                Return ResourceManager.GetString("InvoiceFrequencyEnum_Week", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InvoiceLanguage_English() As String
            Get
                Return ResourceManager.GetString("InvoiceLanguage_English", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InvoiceLanguage_EnglishIsoDate() As String
            Get
                Return ResourceManager.GetString("InvoiceLanguage_EnglishIsoDate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InvoiceLanguage_Norwegian() As String
            Get
                Return ResourceManager.GetString("InvoiceLanguage_Norwegian", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InvoiceLanguage_Norwegian_Nynorsk() As String
            Get
                Return ResourceManager.GetString("InvoiceLanguage_Norwegian_Nynorsk", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InvoiceLanguage_RegionalInfo() As String
            Get
                Return ResourceManager.GetString("InvoiceLanguage_RegionalInfo", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InvoiceLanguage_Spanish() As String
            Get
                Return ResourceManager.GetString("InvoiceLanguage_Spanish", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InvoiceLanguage_Swedish() As String
            Get
                Return ResourceManager.GetString("InvoiceLanguage_Swedish", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InvoiceLayout_NoGiro() As String
            Get
                Return ResourceManager.GetString("InvoiceLayout_NoGiro", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InvoiceLayout_NoGiro2() As String
            Get
                Return ResourceManager.GetString("InvoiceLayout_NoGiro2", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InvoiceLayout_WithGiro() As String
            Get
                Return ResourceManager.GetString("InvoiceLayout_WithGiro", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InvoicePaymentType_BalanceFromAccounting() As String
            Get
                Return ResourceManager.GetString("InvoicePaymentType_BalanceFromAccounting", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InvoicePaymentType_Bank() As String
            Get
                Return ResourceManager.GetString("InvoicePaymentType_Bank", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InvoicePaymentType_Cash() As String
            Get
                Return ResourceManager.GetString("InvoicePaymentType_Cash", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InvoicePaymentType_CreditNote() As String
            Get
                Return ResourceManager.GetString("InvoicePaymentType_CreditNote", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InvoicePaymentType_OCRPayment() As String
            Get
                Return ResourceManager.GetString("InvoicePaymentType_OCRPayment", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InvoiceState_AutoSettled() As String
            Get
                Return ResourceManager.GetString("InvoiceState_AutoSettled", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InvoiceState_Open() As String
            Get
                Return ResourceManager.GetString("InvoiceState_Open", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InvoiceState_PartlyPayed() As String
            Get
                Return ResourceManager.GetString("InvoiceState_PartlyPayed", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InvoiceState_Settled() As String
            Get
                Return ResourceManager.GetString("InvoiceState_Settled", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InvoiceStatus_Dispute() As String
            Get
                Return ResourceManager.GetString("InvoiceStatus_Dispute", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InvoiceStatus_NoReminders() As String
            Get
                Return ResourceManager.GetString("InvoiceStatus_NoReminders", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InvoiceStatus_Normal() As String
            Get
                Return ResourceManager.GetString("InvoiceStatus_Normal", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InvoiceStatus_Postponed() As String
            Get
                Return ResourceManager.GetString("InvoiceStatus_Postponed", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ItuDriverEnun_Baxi() As String
            Get
                Return ResourceManager.GetString("ItuDriverEnun_Baxi", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ItuDriverEnun_Host2T() As String
            Get
                Return ResourceManager.GetString("ItuDriverEnun_Host2T", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ItuDriverEnun_Miura() As String
            Get
                Return ResourceManager.GetString("ItuDriverEnun_Miura", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ItuDriverEnun_Paypoint() As String
            Get
                Return ResourceManager.GetString("ItuDriverEnun_Paypoint", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ItuDriverEnun_ALTALIO() As String
            Get
                Return ResourceManager.GetString("ItuDriverEnun_ALTALIO", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ItuDriverEnun_Vim() As String
            Get
                Return ResourceManager.GetString("ItuDriverEnun_Vim", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property JournalType_Daily() As String
            Get
                Return ResourceManager.GetString("JournalType_Daily", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property JournalType_Manual() As String
            Get
                Return ResourceManager.GetString("JournalType_Manual", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property JournalType_Monthly() As String
            Get
                Return ResourceManager.GetString("JournalType_Monthly", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property JournalType_Weekly() As String
            Get
                Return ResourceManager.GetString("JournalType_Weekly", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LimitOfferPrice_Friday() As String
            Get
                Return ResourceManager.GetString("LimitOfferPrice_Friday", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LimitOfferPrice_Monday() As String
            Get
                Return ResourceManager.GetString("LimitOfferPrice_Monday", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LimitOfferPrice_Saturday() As String
            Get
                Return ResourceManager.GetString("LimitOfferPrice_Saturday", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LimitOfferPrice_Sunday() As String
            Get
                Return ResourceManager.GetString("LimitOfferPrice_Sunday", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LimitOfferPrice_Thursday() As String
            Get
                Return ResourceManager.GetString("LimitOfferPrice_Thursday", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LimitOfferPrice_Tuesday() As String
            Get
                Return ResourceManager.GetString("LimitOfferPrice_Tuesday", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LimitOfferPrice_UseFromToHours() As String
            Get
                Return ResourceManager.GetString("LimitOfferPrice_UseFromToHours", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LimitOfferPrice_Wednesday() As String
            Get
                Return ResourceManager.GetString("LimitOfferPrice_Wednesday", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property lr() As String
            Get
                Return ResourceManager.GetString("LocalizedStrings", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LocalizedStrings_Designer() As String
            Get
                Return ResourceManager.GetString("LocalizedStrings_Designer", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TelreTorEnum_CashDrawerOpened() As String
            Get
                Return ResourceManager.GetString("TelreTorEnum_CashDrawerOpened", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TelreTorEnum_CashDrawerOpenedByKey() As String
            Get
                Return ResourceManager.GetString("TelreTorEnum_CashDrawerOpenedByKey", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TelreTorEnum_OrderCanceled() As String
            Get
                Return ResourceManager.GetString("TelreTorEnum_OrderCanceled", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TelreTorEnum_OrderDeleted() As String
            Get
                Return ResourceManager.GetString("TelreTorEnum_OrderDeleted", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TelreTorEnum_OrderLineDeleted() As String
            Get
                Return ResourceManager.GetString("TelreTorEnum_OrderLineDeleted", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LogTypeEnum_AdminEmail() As String
            Get
                Return ResourceManager.GetString("LogTypeEnum_AdminEmail", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LogTypeEnum_AmountIncreased() As String
            Get
                Return ResourceManager.GetString("LogTypeEnum_AmountIncreased", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LogTypeEnum_AmountReduced() As String
            Get
                Return ResourceManager.GetString("LogTypeEnum_AmountReduced", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LogTypeEnum_ArticleChanged() As String
            Get
                Return ResourceManager.GetString("LogTypeEnum_ArticleChanged", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LogTypeEnum_Backup() As String
            Get
                Return ResourceManager.GetString("LogTypeEnum_Backup", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LogTypeEnum_BalanceVerified() As String
            Get
                Return ResourceManager.GetString("LogTypeEnum_BalanceVerified", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LogTypeEnum_CanceledReceive() As String
            Get
                Return ResourceManager.GetString("LogTypeEnum_CanceledReceive", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LogTypeEnum_CashDrawerOpened() As String
            Get
                Return ResourceManager.GetString("LogTypeEnum_CashDrawerOpened", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LogTypeEnum_CashDrawerOpenedByKey() As String
            Get
                Return ResourceManager.GetString("LogTypeEnum_CashDrawerOpenedByKey", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LogTypeEnum_CashDrawerOpenedByReceipt() As String
            Get
                Return ResourceManager.GetString("LogTypeEnum_CashDrawerOpenedByReceipt", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LogTypeEnum_CashJournal() As String
            Get
                Return ResourceManager.GetString("LogTypeEnum_CashJournal", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LogTypeEnum_CashReceipt() As String
            Get
                Return ResourceManager.GetString("LogTypeEnum_CashReceipt", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LogTypeEnum_CashWithdrawal() As String
            Get
                Return ResourceManager.GetString("LogTypeEnum_CashWithdrawal", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LogTypeEnum_CountIncreased() As String
            Get
                Return ResourceManager.GetString("LogTypeEnum_CountIncreased", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LogTypeEnum_CountReduced() As String
            Get
                Return ResourceManager.GetString("LogTypeEnum_CountReduced", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LogTypeEnum_Selvifen() As String
            Get
                Return ResourceManager.GetString("LogTypeEnum_Selvifen", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LogTypeEnum_SelvifenChanges() As String
            Get
                Return ResourceManager.GetString("LogTypeEnum_SelvifenChanges", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LogTypeEnum_DepositReceipt() As String
            Get
                Return ResourceManager.GetString("LogTypeEnum_DepositReceipt", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LogTypeEnum_DiscountChanged() As String
            Get
                Return ResourceManager.GetString("LogTypeEnum_DiscountChanged", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LogTypeEnum_InvoiceAccepted() As String
            Get
                Return ResourceManager.GetString("LogTypeEnum_InvoiceAccepted", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LogTypeEnum_InvoiceCanceled() As String
            Get
                Return ResourceManager.GetString("LogTypeEnum_InvoiceCanceled", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LogTypeEnum_InvoiceErrors() As String
            Get
                Return ResourceManager.GetString("LogTypeEnum_InvoiceErrors", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LogTypeEnum_InvoiceJournal() As String
            Get
                Return ResourceManager.GetString("LogTypeEnum_InvoiceJournal", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LogTypeEnum_InvoicePrinted() As String
            Get
                Return ResourceManager.GetString("LogTypeEnum_InvoicePrinted", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LogTypeEnum_ITU() As String
            Get
                Return ResourceManager.GetString("LogTypeEnum_ITU", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LogTypeEnum_Login() As String
            Get
                Return ResourceManager.GetString("LogTypeEnum_Login", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LogTypeEnum_Logout() As String
            Get
                Return ResourceManager.GetString("LogTypeEnum_Logout", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LogTypeEnum_ManualCashReceipt() As String
            Get
                Return ResourceManager.GetString("LogTypeEnum_ManualCashReceipt", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LogTypeEnum_NoPrintCashReceipt() As String
            Get
                Return ResourceManager.GetString("LogTypeEnum_NoPrintCashReceipt", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LogTypeEnum_OrderCanceled() As String
            Get
                Return ResourceManager.GetString("LogTypeEnum_OrderCanceled", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LogTypeEnum_OrderDeleted() As String
            Get
                Return ResourceManager.GetString("LogTypeEnum_OrderDeleted", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LogTypeEnum_OrderLineChanged() As String
            Get
                Return ResourceManager.GetString("LogTypeEnum_OrderLineChanged", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LogTypeEnum_OrderLineDeleted() As String
            Get
                Return ResourceManager.GetString("LogTypeEnum_OrderLineDeleted", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LogTypeEnum_OrderTemplateChanged() As String
            Get
                Return ResourceManager.GetString("LogTypeEnum_OrderTemplateChanged", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LogTypeEnum_PackingList() As String
            Get
                Return ResourceManager.GetString("LogTypeEnum_PackingList", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LogTypeEnum_PickingListMessagePrinted() As String
            Get
                Return ResourceManager.GetString("LogTypeEnum_PickingListMessagePrinted", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LogTypeEnum_PickingListPrinted() As String
            Get
                Return ResourceManager.GetString("LogTypeEnum_PickingListPrinted", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LogTypeEnum_PriceIncreased() As String
            Get
                Return ResourceManager.GetString("LogTypeEnum_PriceIncreased", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LogTypeEnum_PriceQuery() As String
            Get
                Return ResourceManager.GetString("LogTypeEnum_PriceQuery", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LogTypeEnum_PriceReduced() As String
            Get
                Return ResourceManager.GetString("LogTypeEnum_PriceReduced", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LogTypeEnum_ProgramUpdated() As String
            Get
                Return ResourceManager.GetString("LogTypeEnum_ProgramUpdated", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LogTypeEnum_Split() As String
            Get
                Return ResourceManager.GetString("LogTypeEnum_Split", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LogTypeEnum_TemporaryCashReceipt() As String
            Get
                Return ResourceManager.GetString("LogTypeEnum_TemporaryCashReceipt", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LogTypeEnum_WebJournal() As String
            Get
                Return ResourceManager.GetString("LogTypeEnum_WebJournal", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LogTypeEnum_Xreport() As String
            Get
                Return ResourceManager.GetString("LogTypeEnum_Xreport", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LogTypeEnum_Zreport() As String
            Get
                Return ResourceManager.GetString("LogTypeEnum_Zreport", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LoyaltyCardTypeEnum_CustomerNo() As String
            Get
                Return ResourceManager.GetString("LoyaltyCardTypeEnum_CustomerNo", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LoyaltyCardTypeEnum_Enter() As String
            Get
                Return ResourceManager.GetString("LoyaltyCardTypeEnum_Enter", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LoyaltyCardTypeEnum_MobileNo() As String
            Get
                Return ResourceManager.GetString("LoyaltyCardTypeEnum_MobileNo", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LoyaltyCardTypeEnum_Scan() As String
            Get
                Return ResourceManager.GetString("LoyaltyCardTypeEnum_Scan", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MachineType_Admin() As String
            Get
                Return ResourceManager.GetString("MachineType_Admin", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MachineType_CashDrawer() As String
            Get
                Return ResourceManager.GetString("MachineType_CashDrawer", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MachineType_Mobile() As String
            Get
                Return ResourceManager.GetString("MachineType_Mobile", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MachineType_NoCash() As String
            Get
                Return ResourceManager.GetString("MachineType_NoCash", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MachineType_NotInUse() As String
            Get
                Return ResourceManager.GetString("MachineType_NotInUse", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MainGroupPickingListPrinterType_CashPrinter() As String
            Get
                Return ResourceManager.GetString("MainGroupPickingListPrinterType_CashPrinter", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MainGroupPickingListPrinterType_ExtraPrinter1() As String
            Get
                Return ResourceManager.GetString("MainGroupPickingListPrinterType_ExtraPrinter1", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MainGroupPickingListPrinterType_ExtraPrinter2() As String
            Get
                Return ResourceManager.GetString("MainGroupPickingListPrinterType_ExtraPrinter2", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MainGroupPickingListPrinterType_ExtraPrinter3() As String
            Get
                Return ResourceManager.GetString("MainGroupPickingListPrinterType_ExtraPrinter3", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MainGroupPickingListPrinterType_ExtraPrinter4() As String
            Get
                Return ResourceManager.GetString("MainGroupPickingListPrinterType_ExtraPrinter4", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MainGroupPickingListPrinterType_ExtraPrinter5() As String
            Get
                Return ResourceManager.GetString("MainGroupPickingListPrinterType_ExtraPrinter5", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MainGroupPickingListPrinterType_ExtraPrinter6() As String
            Get
                Return ResourceManager.GetString("MainGroupPickingListPrinterType_ExtraPrinter6", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MainGroupPickingListPrinterType_NoPrint() As String
            Get
                Return ResourceManager.GetString("MainGroupPickingListPrinterType_NoPrint", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MainGroupPickingListPrinterType_PickingListPrinter() As String
            Get
                Return ResourceManager.GetString("MainGroupPickingListPrinterType_PickingListPrinter", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MenuType_Light() As String
            Get
                Return ResourceManager.GetString("MenuType_Light", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MenuType_Pro() As String
            Get
                Return ResourceManager.GetString("MenuType_Pro", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MenuType_Restaurant() As String
            Get
                Return ResourceManager.GetString("MenuType_Restaurant", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MessagesLanguage_AsWindows() As String
            Get
                Return ResourceManager.GetString("MessagesLanguage_AsWindows", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MessagesLanguage_EN() As String
            Get
                Return ResourceManager.GetString("MessagesLanguage_EN", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MessagesLanguage_NO() As String
            Get
                Return ResourceManager.GetString("MessagesLanguage_NO", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MessagesLanguage_SV() As String
            Get
                Return ResourceManager.GetString("MessagesLanguage_SV", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ObjectType_Article() As String
            Get
                Return ResourceManager.GetString("ObjectType_Article", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ObjectType_ArticleStockCount() As String
            Get
                Return ResourceManager.GetString("ObjectType_ArticleStockCount", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ObjectType_ArticleWithImage() As String
            Get
                Return ResourceManager.GetString("ObjectType_ArticleWithImage", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ObjectType_Color() As String
            Get
                Return ResourceManager.GetString("ObjectType_Color", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ObjectType_Customer() As String
            Get
                Return ResourceManager.GetString("ObjectType_Customer", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ObjectType_DeleteArticle() As String
            Get
                Return ResourceManager.GetString("ObjectType_DeleteArticle", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ObjectType_DeleteDiscount() As String
            Get
                Return ResourceManager.GetString("ObjectType_DeleteDiscount", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ObjectType_DeleteExtraImage() As String
            Get
                Return ResourceManager.GetString("ObjectType_DeleteExtraImage", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ObjectType_Discount() As String
            Get
                Return ResourceManager.GetString("ObjectType_Discount", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ObjectType_ExtraImage() As String
            Get
                Return ResourceManager.GetString("ObjectType_ExtraImage", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ObjectType_FailedOrder() As String
            Get
                Return ResourceManager.GetString("ObjectType_FailedOrder", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ObjectType_FailInformCustomer() As String
            Get
                Return ResourceManager.GetString("ObjectType_FailInformCustomer", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ObjectType_GetOrders() As String
            Get
                Return ResourceManager.GetString("ObjectType_GetOrders", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ObjectType_Group1() As String
            Get
                Return ResourceManager.GetString("ObjectType_Group1", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ObjectType_Group2() As String
            Get
                Return ResourceManager.GetString("ObjectType_Group2", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ObjectType_Group3() As String
            Get
                Return ResourceManager.GetString("ObjectType_Group3", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ObjectType_Manufacturer() As String
            Get
                Return ResourceManager.GetString("ObjectType_Manufacturer", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ObjectType_None() As String
            Get
                Return ResourceManager.GetString("ObjectType_None", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ObjectType_ReportTurnover() As String
            Get
                Return ResourceManager.GetString("ObjectType_ReportTurnover", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ObjectType_ResendCreditApplicant() As String
            Get
                Return ResourceManager.GetString("ObjectType_ResendCreditApplicant", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ObjectType_SendImage() As String
            Get
                Return ResourceManager.GetString("ObjectType_SendImage", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ObjectType_Size() As String
            Get
                Return ResourceManager.GetString("ObjectType_Size", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OrderDocumentPrinter_CashPrinter() As String
            Get
                Return ResourceManager.GetString("OrderDocumentPrinter_CashPrinter", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OrderDocumentPrinter_ExtraPrinter1() As String
            Get
                Return ResourceManager.GetString("OrderDocumentPrinter_ExtraPrinter1", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OrderDocumentPrinter_ExtraPrinter2() As String
            Get
                Return ResourceManager.GetString("OrderDocumentPrinter_ExtraPrinter2", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OrderDocumentPrinter_ExtraPrinter3() As String
            Get
                Return ResourceManager.GetString("OrderDocumentPrinter_ExtraPrinter3", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OrderDocumentPrinter_ExtraPrinter4() As String
            Get
                Return ResourceManager.GetString("OrderDocumentPrinter_ExtraPrinter4", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OrderDocumentPrinter_ExtraPrinter5() As String
            Get
                Return ResourceManager.GetString("OrderDocumentPrinter_ExtraPrinter5", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OrderDocumentPrinter_ExtraPrinter6() As String
            Get
                Return ResourceManager.GetString("OrderDocumentPrinter_ExtraPrinter6", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OrderDocumentPrinter_LabelPrinter() As String
            Get
                Return ResourceManager.GetString("OrderDocumentPrinter_LabelPrinter", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OrderDocumentPrinter_NoPrint() As String
            Get
                Return ResourceManager.GetString("OrderDocumentPrinter_NoPrint", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OrderDocumentPrinter_PickingListPrinter() As String
            Get
                Return ResourceManager.GetString("OrderDocumentPrinter_PickingListPrinter", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OrderDocumentPrinter_Printer() As String
            Get
                Return ResourceManager.GetString("OrderDocumentPrinter_Printer", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OrderLineArticleSearchOrderEnum_ArticleNo() As String
            Get
                Return ResourceManager.GetString("OrderLineArticleSearchOrderEnum_ArticleNo", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OrderLineArticleSearchOrderEnum_EanNo() As String
            Get
                Return ResourceManager.GetString("OrderLineArticleSearchOrderEnum_EanNo", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OrderLineArticleSearchOrderEnum_ManufacturerArticleNo() As String
            Get
                Return ResourceManager.GetString("OrderLineArticleSearchOrderEnum_ManufacturerArticleNo", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OrderLineArticleSearchOrderEnum_Name() As String
            Get
                Return ResourceManager.GetString("OrderLineArticleSearchOrderEnum_Name", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OrderLineArticleSearchOrderEnum_NobbNo() As String
            Get
                Return ResourceManager.GetString("OrderLineArticleSearchOrderEnum_NobbNo", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OrderLineArticleSearchOrderEnum_NotSet() As String
            Get
                Return ResourceManager.GetString("OrderLineArticleSearchOrderEnum_NotSet", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OrderLineArticleSearchOrderEnum_SupplierArticleNo() As String
            Get
                Return ResourceManager.GetString("OrderLineArticleSearchOrderEnum_SupplierArticleNo", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OrderTotalLayout_OnlyTotal() As String
            Get
                Return ResourceManager.GetString("OrderTotalLayout_OnlyTotal", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OrderTotalLayout_ShowCombo() As String
            Get
                Return ResourceManager.GetString("OrderTotalLayout_ShowCombo", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OrderTotalLayout_ShowContribution() As String
            Get
                Return ResourceManager.GetString("OrderTotalLayout_ShowContribution", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OrderTotalLayout_ShowCount() As String
            Get
                Return ResourceManager.GetString("OrderTotalLayout_ShowCount", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OrderTotalLayout_ShowVat() As String
            Get
                Return ResourceManager.GetString("OrderTotalLayout_ShowVat", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OrderType_Cash() As String
            Get
                Return ResourceManager.GetString("OrderType_Cash", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OrderType_Credit() As String
            Get
                Return ResourceManager.GetString("OrderType_Credit", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OrderType_None() As String
            Get
                Return ResourceManager.GetString("OrderType_None", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OrderType_Webshop() As String
            Get
                Return ResourceManager.GetString("OrderType_Webshop", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OverridablePrinterNames_ExtraPrinter1() As String
            Get
                Return ResourceManager.GetString("OverridablePrinterNames_ExtraPrinter1", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OverridablePrinterNames_ExtraPrinter2() As String
            Get
                Return ResourceManager.GetString("OverridablePrinterNames_ExtraPrinter2", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OverridablePrinterNames_ExtraPrinter3() As String
            Get
                Return ResourceManager.GetString("OverridablePrinterNames_ExtraPrinter3", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OverridablePrinterNames_ExtraPrinter4() As String
            Get
                Return ResourceManager.GetString("OverridablePrinterNames_ExtraPrinter4", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OverridablePrinterNames_ExtraPrinter5() As String
            Get
                Return ResourceManager.GetString("OverridablePrinterNames_ExtraPrinter5", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OverridablePrinterNames_ExtraPrinter6() As String
            Get
                Return ResourceManager.GetString("OverridablePrinterNames_ExtraPrinter6", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OverridablePrinterNames_PickingListPrinter() As String
            Get
                Return ResourceManager.GetString("OverridablePrinterNames_PickingListPrinter", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PaymentTypeEnum_BankCard() As String
            Get
                Return ResourceManager.GetString("PaymentTypeEnum_BankCard", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PaymentTypeEnum_Booking() As String
            Get
                Return ResourceManager.GetString("PaymentTypeEnum_Booking", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PaymentTypeEnum_Cash() As String
            Get
                Return ResourceManager.GetString("PaymentTypeEnum_Cash", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PaymentTypeEnum_CashMachine() As String
            Get
                Return ResourceManager.GetString("PaymentTypeEnum_CashMachine", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PaymentTypeEnum_Check() As String
            Get
                Return ResourceManager.GetString("PaymentTypeEnum_Check", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PaymentTypeEnum_CreditVoucher() As String
            Get
                Return ResourceManager.GetString("PaymentTypeEnum_CreditVoucher", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PaymentTypeEnum_Currency() As String
            Get
                Return ResourceManager.GetString("PaymentTypeEnum_Currency", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PaymentTypeEnum_EGiftCard() As String
            Get
                Return ResourceManager.GetString("PaymentTypeEnum_EGiftCard", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PaymentTypeEnum_GiftCard() As String
            Get
                Return ResourceManager.GetString("PaymentTypeEnum_GiftCard", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PaymentTypeEnum_mCash() As String
            Get
                Return ResourceManager.GetString("PaymentTypeEnum_mCash", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PaymentTypeEnum_ALTALIOCreditNote() As String
            Get
                Return ResourceManager.GetString("PaymentTypeEnum_ALTALIOCreditNote", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PaymentTypeEnum_ALTALIOGiftCard() As String
            Get
                Return ResourceManager.GetString("PaymentTypeEnum_ALTALIOGiftCard", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PaymentTypeEnum_Rounding() As String
            Get
                Return ResourceManager.GetString("PaymentTypeEnum_Rounding", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PaypointErrorCodesEnum_ERR_ACK_TIMEOUT() As String
            Get
                Return ResourceManager.GetString("PaypointErrorCodesEnum_ERR_ACK_TIMEOUT", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PaypointErrorCodesEnum_ERR_ADD_TRANS_DATA() As String
            Get
                Return ResourceManager.GetString("PaypointErrorCodesEnum_ERR_ADD_TRANS_DATA", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PaypointErrorCodesEnum_ERR_APP_VERSION() As String
            Get
                Return ResourceManager.GetString("PaypointErrorCodesEnum_ERR_APP_VERSION", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PaypointErrorCodesEnum_ERR_CANCEL_SENT_BEFORE() As String
            Get
                Return ResourceManager.GetString("PaypointErrorCodesEnum_ERR_CANCEL_SENT_BEFORE", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PaypointErrorCodesEnum_ERR_CLOSE_IN_BANK_MODE() As String
            Get
                Return ResourceManager.GetString("PaypointErrorCodesEnum_ERR_CLOSE_IN_BANK_MODE", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PaypointErrorCodesEnum_ERR_COM_BREAK() As String
            Get
                Return ResourceManager.GetString("PaypointErrorCodesEnum_ERR_COM_BREAK", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PaypointErrorCodesEnum_ERR_COM_DCB() As String
            Get
                Return ResourceManager.GetString("PaypointErrorCodesEnum_ERR_COM_DCB", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PaypointErrorCodesEnum_ERR_COM_INIT_BEFORE() As String
            Get
                Return ResourceManager.GetString("PaypointErrorCodesEnum_ERR_COM_INIT_BEFORE", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PaypointErrorCodesEnum_ERR_COM_MASK() As String
            Get
                Return ResourceManager.GetString("PaypointErrorCodesEnum_ERR_COM_MASK", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PaypointErrorCodesEnum_ERR_COM_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("PaypointErrorCodesEnum_ERR_COM_NOT_FOUND", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PaypointErrorCodesEnum_ERR_COM_NOT_INITED() As String
            Get
                Return ResourceManager.GetString("PaypointErrorCodesEnum_ERR_COM_NOT_INITED", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PaypointErrorCodesEnum_ERR_COM_OPEN() As String
            Get
                Return ResourceManager.GetString("PaypointErrorCodesEnum_ERR_COM_OPEN", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PaypointErrorCodesEnum_ERR_COM_OVERL_RES() As String
            Get
                Return ResourceManager.GetString("PaypointErrorCodesEnum_ERR_COM_OVERL_RES", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PaypointErrorCodesEnum_ERR_COM_READ() As String
            Get
                Return ResourceManager.GetString("PaypointErrorCodesEnum_ERR_COM_READ", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PaypointErrorCodesEnum_ERR_COM_SEND() As String
            Get
                Return ResourceManager.GetString("PaypointErrorCodesEnum_ERR_COM_SEND", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PaypointErrorCodesEnum_ERR_COM_SETUP() As String
            Get
                Return ResourceManager.GetString("PaypointErrorCodesEnum_ERR_COM_SETUP", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PaypointErrorCodesEnum_ERR_COM_STATE() As String
            Get
                Return ResourceManager.GetString("PaypointErrorCodesEnum_ERR_COM_STATE", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PaypointErrorCodesEnum_ERR_COM_THREAD() As String
            Get
                Return ResourceManager.GetString("PaypointErrorCodesEnum_ERR_COM_THREAD", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PaypointErrorCodesEnum_ERR_COMPONENT_IS_OPEN() As String
            Get
                Return ResourceManager.GetString("PaypointErrorCodesEnum_ERR_COMPONENT_IS_OPEN", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PaypointErrorCodesEnum_ERR_DELAUTH_ADD_TRDATA() As String
            Get
                Return ResourceManager.GetString("PaypointErrorCodesEnum_ERR_DELAUTH_ADD_TRDATA", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PaypointErrorCodesEnum_ERR_ILLEGAL_ADMIN_CODE() As String
            Get
                Return ResourceManager.GetString("PaypointErrorCodesEnum_ERR_ILLEGAL_ADMIN_CODE", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PaypointErrorCodesEnum_ERR_ILLEGAL_AMOUNT() As String
            Get
                Return ResourceManager.GetString("PaypointErrorCodesEnum_ERR_ILLEGAL_AMOUNT", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PaypointErrorCodesEnum_ERR_ILLEGAL_COM_PORT() As String
            Get
                Return ResourceManager.GetString("PaypointErrorCodesEnum_ERR_ILLEGAL_COM_PORT", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PaypointErrorCodesEnum_ERR_ILLEGAL_INPUT_FORMAT() As String
            Get
                Return ResourceManager.GetString("PaypointErrorCodesEnum_ERR_ILLEGAL_INPUT_FORMAT", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PaypointErrorCodesEnum_ERR_ILLEGAL_MODE() As String
            Get
                Return ResourceManager.GetString("PaypointErrorCodesEnum_ERR_ILLEGAL_MODE", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PaypointErrorCodesEnum_ERR_ILLEGAL_TRANS_TYPE() As String
            Get
                Return ResourceManager.GetString("PaypointErrorCodesEnum_ERR_ILLEGAL_TRANS_TYPE", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PaypointErrorCodesEnum_ERR_IN_BANK_MODE() As String
            Get
                Return ResourceManager.GetString("PaypointErrorCodesEnum_ERR_IN_BANK_MODE", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PaypointErrorCodesEnum_ERR_IO_ERROR() As String
            Get
                Return ResourceManager.GetString("PaypointErrorCodesEnum_ERR_IO_ERROR", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PaypointErrorCodesEnum_ERR_IP_ADDRESS() As String
            Get
                Return ResourceManager.GetString("PaypointErrorCodesEnum_ERR_IP_ADDRESS", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PaypointErrorCodesEnum_ERR_MAN_CARD_DATA() As String
            Get
                Return ResourceManager.GetString("PaypointErrorCodesEnum_ERR_MAN_CARD_DATA", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PaypointErrorCodesEnum_ERR_NACK_MAX_RETRIES() As String
            Get
                Return ResourceManager.GetString("PaypointErrorCodesEnum_ERR_NACK_MAX_RETRIES", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PaypointErrorCodesEnum_ERR_NO_RESP_ON_PREVIOUS() As String
            Get
                Return ResourceManager.GetString("PaypointErrorCodesEnum_ERR_NO_RESP_ON_PREVIOUS", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PaypointErrorCodesEnum_ERR_NOT_IN_BANK_MODE() As String
            Get
                Return ResourceManager.GetString("PaypointErrorCodesEnum_ERR_NOT_IN_BANK_MODE", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PaypointErrorCodesEnum_ERR_PROT_NOT_INITED() As String
            Get
                Return ResourceManager.GetString("PaypointErrorCodesEnum_ERR_PROT_NOT_INITED", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PaypointErrorCodesEnum_ERR_TECH_ERROR() As String
            Get
                Return ResourceManager.GetString("PaypointErrorCodesEnum_ERR_TECH_ERROR", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PaypointErrorCodesEnum_ERR_TERMINAL_BUSY() As String
            Get
                Return ResourceManager.GetString("PaypointErrorCodesEnum_ERR_TERMINAL_BUSY", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PaypointErrorCodesEnum_ERR_USB_COM_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("PaypointErrorCodesEnum_ERR_USB_COM_NOT_FOUND", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AltalioMobileGroup_Group1() As String
            Get
                Return ResourceManager.GetString("AltalioMobileGroup_Group1", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AltalioMobileGroup_Group2() As String
            Get
                Return ResourceManager.GetString("AltalioMobileGroup_Group2", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AltalioMobileGroup_Group3() As String
            Get
                Return ResourceManager.GetString("AltalioMobileGroup_Group3", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AltalioMobileGroup_Group4() As String
            Get
                Return ResourceManager.GetString("AltalioMobileGroup_Group4", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AltalioMobileGroup_Group5() As String
            Get
                Return ResourceManager.GetString("AltalioMobileGroup_Group5", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AltalioMobileGroup_Group6() As String
            Get
                Return ResourceManager.GetString("AltalioMobileGroup_Group6", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AltalioMobileGroup_Group7() As String
            Get
                Return ResourceManager.GetString("AltalioMobileGroup_Group7", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AltalioMobileGroup_Group8() As String
            Get
                Return ResourceManager.GetString("AltalioMobileGroup_Group8", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AltalioMobileGroup_Group9() As String
            Get
                Return ResourceManager.GetString("AltalioMobileGroup_Group9", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AltalioMobileGroup_None() As String
            Get
                Return ResourceManager.GetString("AltalioMobileGroup_None", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AltalioMobileGroup_Standard() As String
            Get
                Return ResourceManager.GetString("AltalioMobileGroup_Standard", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PickingListGroupEnum_ByGroup() As String
            Get
                Return ResourceManager.GetString("PickingListGroupEnum_ByGroup", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PickingListGroupEnum_ByRule() As String
            Get
                Return ResourceManager.GetString("PickingListGroupEnum_ByRule", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PickingListGroupEnum_None() As String
            Get
                Return ResourceManager.GetString("PickingListGroupEnum_None", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PickingListLayout_IncludeOthers() As String
            Get
                Return ResourceManager.GetString("PickingListLayout_IncludeOthers", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PickingListLayout_IncludeSameGroup() As String
            Get
                Return ResourceManager.GetString("PickingListLayout_IncludeSameGroup", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PickingListLayout_IncludeSameGroupKitchen() As String
            Get
                Return ResourceManager.GetString("PickingListLayout_IncludeSameGroupKitchen", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PickingListLayout_Standard() As String
            Get
                Return ResourceManager.GetString("PickingListLayout_Standard", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PriceToRound_AlternativePrice() As String
            Get
                Return ResourceManager.GetString("PriceToRound_AlternativePrice", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PriceToRound_AlternativePrice2() As String
            Get
                Return ResourceManager.GetString("PriceToRound_AlternativePrice2", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PriceToRound_AlternativePrice2WithVat() As String
            Get
                Return ResourceManager.GetString("PriceToRound_AlternativePrice2WithVat", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PriceToRound_AlternativePriceWithVat() As String
            Get
                Return ResourceManager.GetString("PriceToRound_AlternativePriceWithVat", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PriceToRound_NetPrice() As String
            Get
                Return ResourceManager.GetString("PriceToRound_NetPrice", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PriceToRound_OfferPrice() As String
            Get
                Return ResourceManager.GetString("PriceToRound_OfferPrice", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PriceToRound_OfferPriceWithVat() As String
            Get
                Return ResourceManager.GetString("PriceToRound_OfferPriceWithVat", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PriceToRound_SalesPrice() As String
            Get
                Return ResourceManager.GetString("PriceToRound_SalesPrice", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PriceToRound_WebPrice() As String
            Get
                Return ResourceManager.GetString("PriceToRound_WebPrice", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PriceTypeEnum_AddToMainArticlePrice() As String
            Get
                Return ResourceManager.GetString("PriceTypeEnum_AddToMainArticlePrice", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PriceTypeEnum_Normal() As String
            Get
                Return ResourceManager.GetString("PriceTypeEnum_Normal", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PriceTypeEnum_NotUsed() As String
            Get
                Return ResourceManager.GetString("PriceTypeEnum_NotUsed", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PriceTypeEnum_SetAsMainArticlePrice() As String
            Get
                Return ResourceManager.GetString("PriceTypeEnum_SetAsMainArticlePrice", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PrintSizeColor_All() As String
            Get
                Return ResourceManager.GetString("PrintSizeColor_All", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PrintSizeColor_No() As String
            Get
                Return ResourceManager.GetString("PrintSizeColor_No", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PrintSizeColor_Specify() As String
            Get
                Return ResourceManager.GetString("PrintSizeColor_Specify", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PrognosisSourceEnum_LastPeriod() As String
            Get
                Return ResourceManager.GetString("PrognosisSourceEnum_LastPeriod", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PrognosisSourceEnum_NoPrognosis() As String
            Get
                Return ResourceManager.GetString("PrognosisSourceEnum_NoPrognosis", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PrognosisSourceEnum_PrognosisNotInUse() As String
            Get
                Return ResourceManager.GetString("PrognosisSourceEnum_PrognosisNotInUse", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PrognosisSourceEnum_SamePeriodLastYear() As String
            Get
                Return ResourceManager.GetString("PrognosisSourceEnum_SamePeriodLastYear", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ProtocolEnum_NotSet() As String
            Get
                Return ResourceManager.GetString("ProtocolEnum_NotSet", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ProtocolEnum_Paypoint() As String
            Get
                Return ResourceManager.GetString("ProtocolEnum_Paypoint", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ProtocolEnum_PaypointOEthernet() As String
            Get
                Return ResourceManager.GetString("ProtocolEnum_PaypointOEthernet", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ProtocolEnum_Sofie() As String
            Get
                Return ResourceManager.GetString("ProtocolEnum_Sofie", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PurchaseOrderLayout_English() As String
            Get
                Return ResourceManager.GetString("PurchaseOrderLayout_English", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PurchaseOrderLayout_Internal() As String
            Get
                Return ResourceManager.GetString("PurchaseOrderLayout_Internal", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PurchaseOrderLayout_Norwegian() As String
            Get
                Return ResourceManager.GetString("PurchaseOrderLayout_Norwegian", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PurchaseOrderProposalReasonEnum_AvailableStockUnderMinimim() As String
            Get
                Return ResourceManager.GetString("PurchaseOrderProposalReasonEnum_AvailableStockUnderMinimim", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PurchaseOrderProposalReasonEnum_AvailableStockUnderZero() As String
            Get
                Return ResourceManager.GetString("PurchaseOrderProposalReasonEnum_AvailableStockUnderZero", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PurchaseOrderProposalReasonEnum_NotSuggested() As String
            Get
                Return ResourceManager.GetString("PurchaseOrderProposalReasonEnum_NotSuggested", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PurchaseOrderProposalReasonEnum_PrognisisUnderMinimum() As String
            Get
                Return ResourceManager.GetString("PurchaseOrderProposalReasonEnum_PrognisisUnderMinimum", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PurchaseOrderProposalReasonEnum_PrognosisUnderZero() As String
            Get
                Return ResourceManager.GetString("PurchaseOrderProposalReasonEnum_PrognosisUnderZero", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property QrOnTempReceipt_Hide() As String
            Get
                Return ResourceManager.GetString("QrOnTempReceipt_Hide", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property QrOnTempReceipt_Show() As String
            Get
                Return ResourceManager.GetString("QrOnTempReceipt_Show", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property QrOnTempReceipt_ShowWithPaymentOption() As String
            Get
                Return ResourceManager.GetString("QrOnTempReceipt_ShowWithPaymentOption", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property QueueGetOrdersResponse_DoNotExecute() As String
            Get
                Return ResourceManager.GetString("QueueGetOrdersResponse_DoNotExecute", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property QueueGetOrdersResponse_GetOrders() As String
            Get
                Return ResourceManager.GetString("QueueGetOrdersResponse_GetOrders", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property QueueGetOrdersResponse_QueueGetOrders() As String
            Get
                Return ResourceManager.GetString("QueueGetOrdersResponse_QueueGetOrders", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ReceivePurchaseOrderPrintEnum_NoPrint() As String
            Get
                Return ResourceManager.GetString("ReceivePurchaseOrderPrintEnum_NoPrint", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ReceivePurchaseOrderPrintEnum_Sorted() As String
            Get
                Return ResourceManager.GetString("ReceivePurchaseOrderPrintEnum_Sorted", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ReceivePurchaseOrderPrintEnum_SortedArt() As String
            Get
                Return ResourceManager.GetString("ReceivePurchaseOrderPrintEnum_SortedArt", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ReceivePurchaseOrderPrintEnum_SortedLoc() As String
            Get
                Return ResourceManager.GetString("ReceivePurchaseOrderPrintEnum_SortedLoc", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ReceivePurchaseOrderPrintEnum_Unsorted() As String
            Get
                Return ResourceManager.GetString("ReceivePurchaseOrderPrintEnum_Unsorted", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ReturnNoteTypeEnum_ByOrderLineRef() As String
            Get
                Return ResourceManager.GetString("ReturnNoteTypeEnum_ByOrderLineRef", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ReturnNoteTypeEnum_WithArticleNoAndPrice() As String
            Get
                Return ResourceManager.GetString("ReturnNoteTypeEnum_WithArticleNoAndPrice", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property RoundingRuleType_Down() As String
            Get
                Return ResourceManager.GetString("RoundingRuleType_Down", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property RoundingRuleType_Fixed() As String
            Get
                Return ResourceManager.GetString("RoundingRuleType_Fixed", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property RoundingRuleType_Nearest() As String
            Get
                Return ResourceManager.GetString("RoundingRuleType_Nearest", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property RoundingRuleType_Up() As String
            Get
                Return ResourceManager.GetString("RoundingRuleType_Up", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SerialNumberType_MatchOnReturn() As String
            Get
                Return ResourceManager.GetString("SerialNumberType_MatchOnReturn", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SerialNumberType_MatchOnSale() As String
            Get
                Return ResourceManager.GetString("SerialNumberType_MatchOnSale", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SerialNumberType_None() As String
            Get
                Return ResourceManager.GetString("SerialNumberType_None", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SerialNumberType_Sales() As String
            Get
                Return ResourceManager.GetString("SerialNumberType_Sales", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SerialNumberType_SalesAndPurchase() As String
            Get
                Return ResourceManager.GetString("SerialNumberType_SalesAndPurchase", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SharedStrings_CannotDeleteChanged() As String
            Get
                Return ResourceManager.GetString("SharedStrings_CannotDeleteChanged", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SharedStrings_CannotDeleteForeignKey() As String
            Get
                Return ResourceManager.GetString("SharedStrings_CannotDeleteForeignKey", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SharedStrings_ChangedByOtherUser() As String
            Get
                Return ResourceManager.GetString("SharedStrings_ChangedByOtherUser", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ShelfLifeTypeEnum_BestBefore() As String
            Get
                Return ResourceManager.GetString("ShelfLifeTypeEnum_BestBefore", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ShelfLifeTypeEnum_UseBy() As String
            Get
                Return ResourceManager.GetString("ShelfLifeTypeEnum_UseBy", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SpecifyQuantitiesEnum_DoNotSpecify() As String
            Get
                Return ResourceManager.GetString("SpecifyQuantitiesEnum_DoNotSpecify", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SpecifyQuantitiesEnum_SpecifyCurrentOrder() As String
            Get
                Return ResourceManager.GetString("SpecifyQuantitiesEnum_SpecifyCurrentOrder", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SpecifyQuantitiesEnum_SpecifySameLine() As String
            Get
                Return ResourceManager.GetString("SpecifyQuantitiesEnum_SpecifySameLine", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_Account() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_Account", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_AccountManager() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_AccountManager", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_AcObject() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_AcObject", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_AgeGroup() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_AgeGroup", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_AgeGroup2() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_AgeGroup2", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_AlternativeVat() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_AlternativeVat", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_Article() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_Article", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_ArticleCategory1() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_ArticleCategory1", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_ArticleCategory10() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_ArticleCategory10", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_ArticleCategory11() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_ArticleCategory11", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_ArticleCategory12() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_ArticleCategory12", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_ArticleCategory13() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_ArticleCategory13", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_ArticleCategory2() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_ArticleCategory2", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_ArticleCategory3() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_ArticleCategory3", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_ArticleCategory4() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_ArticleCategory4", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_ArticleCategory5() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_ArticleCategory5", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_ArticleCategory6() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_ArticleCategory6", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_ArticleCategory7() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_ArticleCategory7", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_ArticleCategory8() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_ArticleCategory8", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_ArticleCategory9() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_ArticleCategory9", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_ArticleGroup1() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_ArticleGroup1", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_ArticleGroup2() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_ArticleGroup2", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_ArticleGroup3() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_ArticleGroup3", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_ArticleName() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_ArticleName", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_ArticleNo() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_ArticleNo", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_Barcode() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_Barcode", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_Color() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_Color", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_ColorCode() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_ColorCode", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_Country() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_Country", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_County() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_County", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_Customer() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_Customer", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_CustomerGroup() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_CustomerGroup", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_CustomerGroup2() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_CustomerGroup2", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_CustomerNo() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_CustomerNo", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_Date() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_Date", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_Day() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_Day", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_SelviFenGroup() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_SelviFenGroup", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_SelvifenNo() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_SelvifenNo", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_Department() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_Department", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_Employee() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_Employee", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_Gender() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_Gender", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_Hour() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_Hour", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_InvoicedCustomer() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_InvoicedCustomer", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_InvoicedCustomerNo() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_InvoicedCustomerNo", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_InvoiceNo() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_InvoiceNo", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_Location() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_Location", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_Manufacturer() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_Manufacturer", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_Month() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_Month", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_Municipality() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_Municipality", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_OrderId() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_OrderId", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_OrderLineHour() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_OrderLineHour", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_OrderOwner() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_OrderOwner", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_OrderTemplate() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_OrderTemplate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_OrderType() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_OrderType", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_PostingGroup() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_PostingGroup", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_ProductLine() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_ProductLine", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_Project() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_Project", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_Quarter() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_Quarter", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_Size() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_Size", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_SizeCode() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_SizeCode", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_SizeColor() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_SizeColor", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_Supplier() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_Supplier", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_SupplierArtNo() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_SupplierArtNo", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_VatBase() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_VatBase", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_VatPercentage() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_VatPercentage", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_WebGroup1() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_WebGroup1", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_WebGroup2() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_WebGroup2", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_WebGroup3() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_WebGroup3", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_Week() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_Week", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_Weekday() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_Weekday", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsGroupItems_Year() As String
            Get
                Return ResourceManager.GetString("StatisticsGroupItems_Year", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsValueItems_Amount() As String
            Get
                Return ResourceManager.GetString("StatisticsValueItems_Amount", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsValueItems_AmountPerCount() As String
            Get
                Return ResourceManager.GetString("StatisticsValueItems_AmountPerCount", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsValueItems_AmountPerOrder() As String
            Get
                Return ResourceManager.GetString("StatisticsValueItems_AmountPerOrder", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsValueItems_AmountWithVat() As String
            Get
                Return ResourceManager.GetString("StatisticsValueItems_AmountWithVat", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsValueItems_Available() As String
            Get
                Return ResourceManager.GetString("StatisticsValueItems_Available", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsValueItems_Commission() As String
            Get
                Return ResourceManager.GetString("StatisticsValueItems_Commission", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsValueItems_CommissionPercentage() As String
            Get
                Return ResourceManager.GetString("StatisticsValueItems_CommissionPercentage", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsValueItems_Cost() As String
            Get
                Return ResourceManager.GetString("StatisticsValueItems_Cost", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsValueItems_Count() As String
            Get
                Return ResourceManager.GetString("StatisticsValueItems_Count", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsValueItems_CountPerOrder() As String
            Get
                Return ResourceManager.GetString("StatisticsValueItems_CountPerOrder", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsValueItems_DeliveredCount() As String
            Get
                Return ResourceManager.GetString("StatisticsValueItems_DeliveredCount", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsValueItems_DiscountAmount() As String
            Get
                Return ResourceManager.GetString("StatisticsValueItems_DiscountAmount", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsValueItems_DiscountPercentage() As String
            Get
                Return ResourceManager.GetString("StatisticsValueItems_DiscountPercentage", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsValueItems_GrossAmountPerCount() As String
            Get
                Return ResourceManager.GetString("StatisticsValueItems_GrossAmountPerCount", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsValueItems_GrossAmountPerOrder() As String
            Get
                Return ResourceManager.GetString("StatisticsValueItems_GrossAmountPerOrder", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsValueItems_GrossProfitPercentage() As String
            Get
                Return ResourceManager.GetString("StatisticsValueItems_GrossProfitPercentage", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsValueItems_GuestCount() As String
            Get
                Return ResourceManager.GetString("StatisticsValueItems_GuestCount", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsValueItems_NetCoverage() As String
            Get
                Return ResourceManager.GetString("StatisticsValueItems_NetCoverage", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsValueItems_NetIncome() As String
            Get
                Return ResourceManager.GetString("StatisticsValueItems_NetIncome", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsValueItems_OrderCount() As String
            Get
                Return ResourceManager.GetString("StatisticsValueItems_OrderCount", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsValueItems_OrderLineCount() As String
            Get
                Return ResourceManager.GetString("StatisticsValueItems_OrderLineCount", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsValueItems_PurchaseCount() As String
            Get
                Return ResourceManager.GetString("StatisticsValueItems_PurchaseCount", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsValueItems_Reserved() As String
            Get
                Return ResourceManager.GetString("StatisticsValueItems_Reserved", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsValueItems_ShareAmount() As String
            Get
                Return ResourceManager.GetString("StatisticsValueItems_ShareAmount", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsValueItems_ShareIncome() As String
            Get
                Return ResourceManager.GetString("StatisticsValueItems_ShareIncome", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsValueItems_Stock() As String
            Get
                Return ResourceManager.GetString("StatisticsValueItems_Stock", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsValueItems_UnitCount() As String
            Get
                Return ResourceManager.GetString("StatisticsValueItems_UnitCount", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatisticsValueItems_VatAmount() As String
            Get
                Return ResourceManager.GetString("StatisticsValueItems_VatAmount", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatusEnum_Empty() As String
            Get
                Return ResourceManager.GetString("StatusEnum_Empty", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatusEnum_Full() As String
            Get
                Return ResourceManager.GetString("StatusEnum_Full", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatusEnum_High() As String
            Get
                Return ResourceManager.GetString("StatusEnum_High", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatusEnum_Low() As String
            Get
                Return ResourceManager.GetString("StatusEnum_Low", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatusEnum_Normal() As String
            Get
                Return ResourceManager.GetString("StatusEnum_Normal", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StockOrderLayout_Counting() As String
            Get
                Return ResourceManager.GetString("StockOrderLayout_Counting", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StockOrderLayout_CountingWithStock() As String
            Get
                Return ResourceManager.GetString("StockOrderLayout_CountingWithStock", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StockOrderLayout_Summary() As String
            Get
                Return ResourceManager.GetString("StockOrderLayout_Summary", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UpdatableFields_ArticleGroup2() As String
            Get
                Return ResourceManager.GetString("UpdatableFields_ArticleGroup2", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UpdatableFields_ArticleGroup3() As String
            Get
                Return ResourceManager.GetString("UpdatableFields_ArticleGroup3", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UpdatableFields_ArticleNo() As String
            Get
                Return ResourceManager.GetString("UpdatableFields_ArticleNo", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UpdatableFields_ArticleStatus() As String
            Get
                Return ResourceManager.GetString("UpdatableFields_ArticleStatus", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UpdatableFields_Description() As String
            Get
                Return ResourceManager.GetString("UpdatableFields_Description", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UpdatableFields_ExtraArticle() As String
            Get
                Return ResourceManager.GetString("UpdatableFields_ExtraArticle", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UpdatableFields_ExtraArticlePrice() As String
            Get
                Return ResourceManager.GetString("UpdatableFields_ExtraArticlePrice", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UpdatableFields_Image() As String
            Get
                Return ResourceManager.GetString("UpdatableFields_Image", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UpdatableFields_ImageNoOverwrite() As String
            Get
                Return ResourceManager.GetString("UpdatableFields_ImageNoOverwrite", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UpdatableFields_ListPurchasePrice() As String
            Get
                Return ResourceManager.GetString("UpdatableFields_ListPurchasePrice", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UpdatableFields_MainGroup() As String
            Get
                Return ResourceManager.GetString("UpdatableFields_MainGroup", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UpdatableFields_Manufacturer() As String
            Get
                Return ResourceManager.GetString("UpdatableFields_Manufacturer", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UpdatableFields_Name() As String
            Get
                Return ResourceManager.GetString("UpdatableFields_Name", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UpdatableFields_Offer() As String
            Get
                Return ResourceManager.GetString("UpdatableFields_Offer", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UpdatableFields_ProducerArticleNo() As String
            Get
                Return ResourceManager.GetString("UpdatableFields_ProducerArticleNo", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UpdatableFields_ProductLine() As String
            Get
                Return ResourceManager.GetString("UpdatableFields_ProductLine", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UpdatableFields_PurchasePrice() As String
            Get
                Return ResourceManager.GetString("UpdatableFields_PurchasePrice", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UpdatableFields_ReplacementArticle() As String
            Get
                Return ResourceManager.GetString("UpdatableFields_ReplacementArticle", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UpdatableFields_SalesPrice() As String
            Get
                Return ResourceManager.GetString("UpdatableFields_SalesPrice", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UpdatableFields_SuggestedPrice() As String
            Get
                Return ResourceManager.GetString("UpdatableFields_SuggestedPrice", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UpdatableFields_Supplier() As String
            Get
                Return ResourceManager.GetString("UpdatableFields_Supplier", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UpdatableFields_SupplierArticleNo() As String
            Get
                Return ResourceManager.GetString("UpdatableFields_SupplierArticleNo", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UpdatableFields_Unit() As String
            Get
                Return ResourceManager.GetString("UpdatableFields_Unit", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UpdatableFields_UnitPrice() As String
            Get
                Return ResourceManager.GetString("UpdatableFields_UnitPrice", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UpdatableFields_WebPrice() As String
            Get
                Return ResourceManager.GetString("UpdatableFields_WebPrice", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UpdateConditionEnum_Always() As String
            Get
                Return ResourceManager.GetString("UpdateConditionEnum_Always", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UpdateConditionEnum_IsEmpty() As String
            Get
                Return ResourceManager.GetString("UpdateConditionEnum_IsEmpty", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UpdateTypeEnum_AddValue() As String
            Get
                Return ResourceManager.GetString("UpdateTypeEnum_AddValue", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UpdateTypeEnum_AddValueOnNewLine() As String
            Get
                Return ResourceManager.GetString("UpdateTypeEnum_AddValueOnNewLine", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UpdateTypeEnum_AskValue() As String
            Get
                Return ResourceManager.GetString("UpdateTypeEnum_AskValue", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UpdateTypeEnum_SetValue() As String
            Get
                Return ResourceManager.GetString("UpdateTypeEnum_SetValue", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property VatBase_Contribution() As String
            Get
                Return ResourceManager.GetString("VatBase_Contribution", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property VatBase_Cost() As String
            Get
                Return ResourceManager.GetString("VatBase_Cost", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property VatBase_SalesAmount() As String
            Get
                Return ResourceManager.GetString("VatBase_SalesAmount", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property VatType_Alternative() As String
            Get
                Return ResourceManager.GetString("VatType_Alternative", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property VatType_None() As String
            Get
                Return ResourceManager.GetString("VatType_None", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property VatType_Normal() As String
            Get
                Return ResourceManager.GetString("VatType_Normal", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property WebPurchaseType_ContactForPrice() As String
            Get
                Return ResourceManager.GetString("WebPurchaseType_ContactForPrice", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property WebPurchaseType_ContactToPurchase() As String
            Get
                Return ResourceManager.GetString("WebPurchaseType_ContactToPurchase", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property WebPurchaseType_Normal() As String
            Get
                Return ResourceManager.GetString("WebPurchaseType_Normal", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property WebPurchaseType_PromotionalItem() As String
            Get
                Return ResourceManager.GetString("WebPurchaseType_PromotionalItem", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property WebRegisterVersionEnum_NotInUse() As String
            Get
                Return ResourceManager.GetString("WebRegisterVersionEnum_NotInUse", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property WebRegisterVersionEnum_Version1() As String
            Get
                Return ResourceManager.GetString("WebRegisterVersionEnum_Version1", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property WebRegisterVersionEnum_Version2() As String
            Get
                Return ResourceManager.GetString("WebRegisterVersionEnum_Version2", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property WebRegisterVersionEnum_Version3() As String
            Get
                Return ResourceManager.GetString("WebRegisterVersionEnum_Version3", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Weekday_Friday() As String
            Get
                Return ResourceManager.GetString("Weekday_Friday", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Weekday_Monday() As String
            Get
                Return ResourceManager.GetString("Weekday_Monday", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Weekday_Saturday() As String
            Get
                Return ResourceManager.GetString("Weekday_Saturday", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Weekday_Sunday() As String
            Get
                Return ResourceManager.GetString("Weekday_Sunday", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Weekday_Thursday() As String
            Get
                Return ResourceManager.GetString("Weekday_Thursday", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Weekday_Tuesday() As String
            Get
                Return ResourceManager.GetString("Weekday_Tuesday", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Weekday_Wednesday() As String
            Get
                Return ResourceManager.GetString("Weekday_Wednesday", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
