' Holds the printing and document settings stored in the SetupPrinting table. Refresh loads them,
' Save writes them back, and a set of methods fills placeholder codes in e-mail subject and body
' templates for orders and purchase orders. The constructor applies the InitMe defaults and then
' calls Refresh, so a new instance shows the first row of the table or, if the table is empty,
' those defaults. Four settings are also copied into shared fields, which RefreshStatic, Refresh
' and Save all update, so other code can read them through the Shared properties without an
' instance. A few setters validate input and throw WarningException, but Refresh and Save work on
' the backing fields directly, so values loaded or saved that way skip those checks.
Imports PELLANOR
Imports System.Data.SqlClient

Public Class SetupPrinting
    Implements System.ComponentModel.INotifyPropertyChanged

#Region " Properties "
    ''' <summary>
    ''' Auto-implemented. Refresh reads it from the last column of its select list (ordinal 90) with
    ''' GetBoolean, so that column must hold a value.
    ''' </summary>
    Property PrioritizeNobb As Boolean
    ''' <summary>
    ''' Setting the flag to True is refused with a WarningException unless Setup.SharedProVersion is
    ''' True. Setting it to False is always accepted. Refresh and Save use mSpecifyDiscounts
    ''' directly, so a stored True loads without passing through this check.
    ''' </summary>
    Public Property SpecifyDiscounts As Boolean
        Get
            Return mSpecifyDiscounts
        End Get
        Set(value As Boolean)
            If value AndAlso Setup.SharedProVersion = False Then
                Throw New System.ComponentModel.WarningException("Du trenger pro versjon av Galderel for å kunne summere linjerabatter på kvittering")
            Else
                mSpecifyDiscounts = value
            End If
        End Set
    End Property
    Property SpecifyOfferPrice As Boolean
    ''' <summary>
    ''' Instance value. The shared copy returned by SharedQrOnTempReceipt only takes it over at the
    ''' end of Refresh or Save, or when RefreshStatic reads it from the database.
    ''' </summary>
    Property QrOnTempReceipt As QrOnTempReceipt
    Property PickingListSplitGroup As Boolean
    ''' <summary>
    ''' Refresh reads it with GetInt32 and no NULL fallback. Its value also decides whether the
    ''' EHFInvoicePath setter checks the directory: the check runs only when it equals 0.
    ''' </summary>
    Property EHFDeliveryMethod As EHFDeliveryMethodEnum
    ''' <summary>
    ''' These three start as String.Empty. When a row exists, Refresh replaces them using GetString,
    ''' which needs non-NULL columns.
    ''' </summary>
    Property EHFUserName As String = String.Empty
    Property EHFPassword As String = String.Empty
    Property EHFPrivateKey As String = String.Empty
    Property ExternalLoyaltyString As String = String.Empty
    ''' <summary>
    ''' When the column is NULL, Refresh uses DRANEVEX.EAServiceLevel.ReturnToSender here and 0 for
    ''' EASubscriptionNo.
    ''' </summary>
    Property EAServiceLevel As DRANEVEX.EAServiceLevel
    Property EASubscriptionNo As Integer
    Property ReceiptText As String = String.Empty
    Property OCRMod11 As Boolean
    ''' <summary>
    ''' Backing field for KidCode. Refresh and Save read and write it directly, so a value coming
    ''' from the database is never run through the character check in the setter.
    ''' </summary>
    Private mKidCode As String = String.Empty
    Public Property KidCode As String
        Get
            Return mKidCode
        End Get
        Set(value As String)
            ' The pattern matches any character other than the digits 0-9 and the upper-case
            ' letters K and F, and any match rejects the value. For example, "1234K" is accepted,
            ' while "1234k" and "12 34" throw. An empty string has nothing to match and is
            ' accepted. Nothing makes Regex.IsMatch throw ArgumentNullException.
            Dim Re As New Text.RegularExpressions.Regex("[^0-9KF]")
            If Re.IsMatch(value) Then
                Throw New System.ComponentModel.WarningException("KID er ikke gyldig")
            Else
                mKidCode = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' PhoneOnInvoice, DoNotPrintGiftCardSummary, DoNotPrintReceipt and TelreToring are plain auto
    ''' properties. The last three have shared counterparts that are copied only at the end of
    ''' Refresh and Save. A change made here is therefore not visible through the Shared properties
    ''' until one of those runs.
    ''' </summary>
    Property PhoneOnInvoice As Boolean
    Property DoNotPrintGiftCardSummary As Boolean
    Property DoNotPrintReceipt As Boolean
    Property TelreToring As TelreTorEnum
    ''' <summary>
    ''' These shared mirrors of TelreToring, DoNotPrintGiftCardSummary, DoNotPrintReceipt and
    ''' QrOnTempReceipt hold whatever the last call to RefreshStatic, Refresh or Save left in them
    ''' in this process. Until one of those runs, they are at their type defaults.
    ''' </summary>
    Shared mSharedTelreToring As TelreTorEnum
    Shared mDoNotPrintGiftCardSummary As Boolean
    Shared mDoNotPrintReceipt As Boolean
    Shared mQrOnTempReceipt As QrOnTempReceipt
    ''' <summary>
    ''' The shared properties are read-only and have no shared setter. They change only through
    ''' RefreshStatic, or through the copies made at the end of Refresh and Save.
    ''' </summary>
    Public Shared ReadOnly Property SharedQrOnTempReceipt As QrOnTempReceipt
        Get
            Return mQrOnTempReceipt
        End Get
    End Property

    Public Shared ReadOnly Property SharedDoNotPrintGiftCardSummary As Boolean
        Get
            Return mDoNotPrintGiftCardSummary
        End Get
    End Property
    Public Shared ReadOnly Property SharedDoNotPrintReceipt As Boolean
        Get
            Return mDoNotPrintReceipt
        End Get
    End Property
    Public Shared ReadOnly Property SharedTelreToring As TelreTorEnum
        Get
            Return mSharedTelreToring
        End Get
    End Property
    Private mSignaturePdfPath As String = String.Empty
    ''' <summary>
    ''' An empty or Nothing value clears the path without any check. Any other value must name an
    ''' existing directory; otherwise a WarningException is thrown and the field keeps its old
    ''' value. PropertyChanged is raised after every successful assignment, even when the value did
    ''' not change.
    ''' </summary>
    Public Property SignaturePdfPath As String
        Get
            Return mSignaturePdfPath
        End Get
        Set(path As String)
            If Not String.IsNullOrEmpty(path) Then
                If Not IO.Directory.Exists(path) Then
                    Throw New System.ComponentModel.WarningException("Filstien eksisterer ikke")
                End If
            End If
            mSignaturePdfPath = path
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("SignaturePdfPath"))

        End Set
    End Property

    Property SelvifenDiscountCheck As Boolean

    Property PickingListSpecifyPrice As Boolean
    ''' <summary>
    ''' Refresh uses 20 when the column is NULL, and replaces a stored 0 with 18 after the whole row
    ''' has been read. NULL and 0 therefore end up with different defaults.
    ''' </summary>
    Property PickingListLineSize As Single

    Property PickingListFullBongOnChange As Boolean

    ''' <summary>
    ''' Refresh uses ReturnNoteTypeEnum.ByOrderLineRef when the column is NULL. Otherwise it
    ''' converts the stored integer.
    ''' </summary>
    Property ReturnNoteType As ReturnNoteTypeEnum
    ''' <summary>
    ''' Refresh reads it with GetDecimal and uses 0 for NULL.
    ''' </summary>
    Property SmallestDenominationInvoice As Decimal
    Property PrintCashCounts As Boolean
    Property InvoiceToNormalPrinter As Boolean

    Property ReturnNoteText As String = String.Empty
    Property GiftCardText As String = String.Empty

    Property EHFInvoiceName As String = String.Empty

    Private mEHFInvoicePath As String = String.Empty
    ''' <summary>
    ''' Same pattern as SignaturePdfPath, except that the directory check applies only while
    ''' EHFDeliveryMethod is 0.
    ''' </summary>
    Public Property EHFInvoicePath As String
        Get
            Return mEHFInvoicePath
        End Get
        Set(path As String)
            ' EHFDeliveryMethod is read at the moment of assignment. If the delivery method is set
            ' after the path, the path is not checked again. For any delivery method other than 0,
            ' the path is stored unchecked.
            If Not String.IsNullOrEmpty(path) AndAlso EHFDeliveryMethod = 0 Then
                If Not IO.Directory.Exists(path) Then
                    Throw New System.ComponentModel.WarningException("Filstien eksisterer ikke")
                End If
            End If
            mEHFInvoicePath = path
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("EHFInvoicePath"))

        End Set
    End Property

    ''' <summary>
    ''' From here on, the explicit properties pass straight through to the m-prefixed fields in the
    ''' Fields region. Refresh and Save read and write those fields, not the properties, so logic
    ''' added to one of these setters would be skipped when loading and saving.
    ''' </summary>
    Public Property NoInvoiceProjectInfo As Boolean
        Get
            Return mNoInvoiceProjectInfo
        End Get
        Set(value As Boolean)
            mNoInvoiceProjectInfo = value
        End Set
    End Property
    Public Property SingleLineReceipt As Boolean
        Get
            Return mSingleLineReceipt
        End Get
        Set(value As Boolean)
            mSingleLineReceipt = value
        End Set
    End Property
    Public Property SpecifyVatOnReceipt As Boolean
        Get
            Return mSpecifyVatOnReceipt
        End Get
        Set(value As Boolean)
            mSpecifyVatOnReceipt = value
        End Set
    End Property
    Public Property LastTwoOrderIdBold As Boolean
        Get
            Return mLastTwoOrderIdBold
        End Get
        Set(value As Boolean)
            mLastTwoOrderIdBold = value
        End Set
    End Property
    Public Property PrintOrderReferencesWithSelviFen As Boolean
        Get
            Return mPrintOrderReferencesWithSelviFen
        End Get
        Set(value As Boolean)
            mPrintOrderReferencesWithSelviFen = value
        End Set
    End Property
    Public Property MergeLinesReceipt As Boolean
        Get
            Return mMergeLinesReceipt
        End Get
        Set(value As Boolean)
            mMergeLinesReceipt = value
        End Set
    End Property
    Public Property AddressOnReceipt As Boolean
        Get
            Return mAddressOnReceipt
        End Get
        Set(value As Boolean)
            mAddressOnReceipt = value
        End Set
    End Property
    Public Property CashOrdersOfTodayWithSelviFen As Boolean
        Get
            Return mCashOrdersOfTodayWithSelviFen
        End Get
        Set(value As Boolean)
            mCashOrdersOfTodayWithSelviFen = value
        End Set
    End Property
    Public Property PackingListText As String
        Get
            Return mPackingListText
        End Get
        Set(value As String)
            mPackingListText = value
        End Set
    End Property
    Public Property PickingListName As String
        Get
            Return mPickingListName
        End Get
        Set(value As String)
            mPickingListName = value
        End Set
    End Property
    Public Property PickingListSort As Boolean
        Get
            Return mPickingListSort
        End Get
        Set(value As Boolean)
            mPickingListSort = value
        End Set
    End Property
    ''' <summary>
    ''' Refresh converts the stored integer and uses PickingListGroupEnum.None when the column is
    ''' NULL.
    ''' </summary>
    Public Property PickingListGroup As PickingListGroupEnum
        Get
            Return mPickingListGroup
        End Get
        Set(value As PickingListGroupEnum)
            mPickingListGroup = value
        End Set
    End Property
    Public Property SelviFenText As String
        Get
            Return mSelviFenText
        End Get
        Set(value As String)
            mSelviFenText = value
        End Set
    End Property
    Public Property PurchaseOrderText As String
        Get
            Return mPurchaseOrderText
        End Get
        Set(value As String)
            mPurchaseOrderText = value
        End Set
    End Property
    Public Property PurchaseOrderShowPrices As Boolean
        Get
            Return mPurchaseOrderShowPrices
        End Get
        Set(value As Boolean)
            mPurchaseOrderShowPrices = value
        End Set
    End Property
    Public Property SelviFenA4 As Boolean
        Get
            Return mSelviFenA4
        End Get
        Set(value As Boolean)
            mSelviFenA4 = value
        End Set
    End Property
    Public Property PickingListAskPrint As Boolean
        Get
            Return mPickingListAskPrint
        End Get
        Set(value As Boolean)
            mPickingListAskPrint = value
        End Set
    End Property
    ''' <summary>
    ''' Refresh uses 1 when the column is NULL. No range check is made here or in Save.
    ''' </summary>
    Public Property RefundNoteCount As Integer
        Get
            Return mRefundNoteCount
        End Get
        Set(value As Integer)
            mRefundNoteCount = value
        End Set
    End Property
    Public Property PackingListA4 As Boolean
        Get
            Return mPackingListA4
        End Get
        Set(value As Boolean)
            mPackingListA4 = value
        End Set
    End Property
    ''' <summary>
    ''' Refresh turns both NULL and a stored 0 into 11, so a 0 never survives a reload. This setter
    ''' still accepts 0, and Save writes it as given.
    ''' </summary>
    Public Property InvoiceLineFontSize As Single
        Get
            Return mInvoiceLineFontSize
        End Get
        Set(value As Single)
            mInvoiceLineFontSize = value
        End Set
    End Property
    Public Property PackingListNoPrice As Boolean
        Get
            Return mPackingListNoPrice
        End Get
        Set(value As Boolean)
            mPackingListNoPrice = value
        End Set
    End Property
    Public Property MarkOfferPrice As Boolean
        Get
            Return mMarkOfferPrice
        End Get
        Set(value As Boolean)
            mMarkOfferPrice = value
        End Set
    End Property
    Public Property ExtraCashOrderLine As Boolean
        Get
            Return mExtraCashOrderLine
        End Get
        Set(value As Boolean)
            mExtraCashOrderLine = value
        End Set
    End Property
    Public Property MoveInvoiceNo As Boolean
        Get
            Return mMoveInvoiceNo
        End Get
        Set(value As Boolean)
            mMoveInvoiceNo = value
        End Set
    End Property
    ''' <summary>
    ''' When the column is NULL, Refresh falls back to a fixed fee name text.
    ''' </summary>
    Public Property InvoiceFeeName As String
        Get
            Return mInvoiceFeeName
        End Get
        Set(value As String)
            mInvoiceFeeName = value
        End Set
    End Property
    ''' <summary>
    ''' When its column is NULL, Refresh copies ReceiptText into this field. An unset temporary
    ''' receipt text therefore reads the same as the ordinary receipt text until it is saved.
    ''' </summary>
    Public Property TempCashReceiptText As String
        Get
            Return mTempCashReceiptText
        End Get
        Set(value As String)
            mTempCashReceiptText = value
        End Set
    End Property
    Public Property SpecifyArticleGroup As Boolean
        Get
            Return mSpecifyArticleGroup
        End Get
        Set(value As Boolean)
            mSpecifyArticleGroup = value
        End Set
    End Property
    Public Property SpecifyArticleGroup2 As Boolean
        Get
            Return mSpecifyArticleGroup2
        End Get
        Set(value As Boolean)
            mSpecifyArticleGroup2 = value
        End Set
    End Property
    Public Property SpecifySupplierArticleNo As Boolean
        Get
            Return mSpecifySupplierArticleNo
        End Get
        Set(value As Boolean)
            mSpecifySupplierArticleNo = value
        End Set
    End Property
    ''' <summary>
    ''' Refresh uses DRANEVEX.PickingListLayout.Standard when the column is NULL.
    ''' </summary>
    Public Property PickingListLayout As DRANEVEX.PickingListLayout
        Get
            Return mPickingListLayout
        End Get
        Set(value As DRANEVEX.PickingListLayout)
            mPickingListLayout = value
        End Set
    End Property

    ''' <summary>
    ''' Refresh fills these four from integer ordinals 81, 82, 84 and 85 with GetInt32, which has no
    ''' NULL fallback. Save writes them back under parameters of the same names.
    ''' </summary>
    Property PickingListTotalPrint1 As OrderDocumentPrinter
    Property PickingListTotalPrint2 As OrderDocumentPrinter
    Property PickingListTotalPrint3 As OrderDocumentPrinter
    Property PickingListTotalPrint4 As OrderDocumentPrinter

    Public Property InvoiceWithVat As Boolean
        Get
            Return mInvoiceWithVat
        End Get
        Set(value As Boolean)
            mInvoiceWithVat = value
        End Set
    End Property
    Public Property RefundNoteText As String
        Get
            Return mRefundNoteText
        End Get
        Set(value As String)
            mRefundNoteText = value
        End Set
    End Property
    Public Property NoCashOrderInfo As Boolean
        Get
            Return mNoCashOrderInfo
        End Get
        Set(value As Boolean)
            mNoCashOrderInfo = value
        End Set
    End Property
    Public Property InvoiceText As String
        Get
            Return mInvoiceText
        End Get
        Set(value As String)
            mInvoiceText = value
        End Set
    End Property
    ''' <summary>
    ''' InitMe sets the field to 1 before Refresh runs, and Refresh also uses 1 for a NULL column.
    ''' So 1 is the value whenever nothing is stored.
    ''' </summary>
    Public Property InvoiceCopies As Integer
        Get
            Return mInvoiceCopies
        End Get
        Set(value As Integer)
            mInvoiceCopies = value
        End Set
    End Property
    Public Property InvoiceFoldingMark As Boolean
        Get
            Return mInvoiceFoldingMark
        End Get
        Set(value As Boolean)
            mInvoiceFoldingMark = value
        End Set
    End Property
    Public Property PackingListExtraLine As Boolean
        Get
            Return mPackingListExtraLine
        End Get
        Set(value As Boolean)
            mPackingListExtraLine = value
        End Set
    End Property
    Public Property CashOrdersOfTodayArticlesWithSelviFen As Boolean
        Get
            Return mCashOrdersOfTodayArticlesWithSelviFen
        End Get
        Set(value As Boolean)
            mCashOrdersOfTodayArticlesWithSelviFen = value
        End Set
    End Property
    Public Property InvoiceZeroDiscountString As String
        Get
            Return mInvoiceZeroDiscountString
        End Get
        Set(value As String)
            mInvoiceZeroDiscountString = value
        End Set
    End Property
    Public Property LineWithArticleNo As Boolean
        Get
            Return mLineWithArticleNo
        End Get
        Set(value As Boolean)
            mLineWithArticleNo = value
        End Set
    End Property
    Public Property NetReceipt As Boolean
        Get
            Return mNetReceipt
        End Get
        Set(value As Boolean)
            mNetReceipt = value
        End Set
    End Property
    Public Property PickingListText As String
        Get
            Return mPickingListText
        End Get
        Set(value As String)
            mPickingListText = value
        End Set
    End Property

    ''' <summary>
    ''' Declared without a type clause. Refresh fills them with GetString, and Save sends them as
    ''' explicitly typed VarChar parameters.
    ''' </summary>
    Property InvoiceArchiveUser = String.Empty
    Property InvoiceArchivePsw = String.Empty
#End Region

#Region " Fields "

    Property InvoiceArchivePath As String
        Set(ByVal Value As String)
            If Not String.IsNullOrEmpty(Value) Then
                Dim uriPath As Uri
                Try
                    uriPath = New Uri(Value)
                Catch ex As Exception

                    Throw New System.ComponentModel.WarningException("Kjenner ikke igjen formatet på stien. bruk enten en filsti eller prefix med ftp:// eller sftp://")

                End Try
                ' Any scheme other than file is refused while Setup.SharedProVersion is False. The
                ' scheme is lower-cased before the comparison. And evaluates both operands, but
                ' uriPath is always assigned at this point because a failed parse has already
                ' thrown.
                If Setup.SharedProVersion = False And uriPath.Scheme.ToLower <> "file" Then
                    Throw New System.ComponentModel.WarningException("Du trenger pro versjon av Galderel for å bruke ftp eller sftp på fakturaarkivet")
                End If
            End If
            ' The field is assigned and PropertyChanged raised only after both checks pass. A
            ' rejected value leaves the previous path and sends no notification.
            mInvoiceArchivePath = Value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("InvoiceArchivePath"))

        End Set
        Get
            Return mInvoiceArchivePath
        End Get
    End Property


    ''' <summary>
    ''' Backing fields for the explicit properties. The string fields start as String.Empty, so an
    ''' instance whose Refresh found no row still has non-Nothing text to pass to Save.
    ''' </summary>
    Dim mNoInvoiceProjectInfo As Boolean
    Dim mSingleLineReceipt As Boolean
    Dim mSpecifyVatOnReceipt As Boolean
    ''' <summary>
    ''' The four e-mail templates and the first-time invoice text are raw strings containing
    ''' placeholder codes. The Get methods expand copies of them and leave the fields unchanged.
    ''' </summary>
    Dim mEmailFirstTimeInvoiceText As String = String.Empty
    Dim mInvoiceArchivePath As String = String.Empty
    Dim mEmailInvoiceSubject As String = String.Empty
    Dim mEmailInvoiceText As String = String.Empty
    Dim mEmailPurchaseSubject As String = String.Empty
    Dim mEmailPurchaseText As String = String.Empty
    Dim mPrintOrderReferencesWithSelviFen As Boolean
    Dim mNetReceipt As Boolean
    Dim mLineWithArticleNo As Boolean


    Dim mInvoiceZeroDiscountString As String = String.Empty

    Dim mInvoiceFoldingMark As Boolean
    Dim mLastTwoOrderIdBold As Boolean
    Dim mMergeLinesReceipt As Boolean
    Dim mInvoiceText As String = String.Empty
    Dim mInvoiceCopies As Integer
    Dim mNoCashOrderInfo As Boolean
    Dim mRefundNoteText As String = String.Empty
    Dim mInvoiceWithVat As Boolean
    Dim mPickingListLayout As DRANEVEX.PickingListLayout
    Dim mSpecifySupplierArticleNo As Boolean
    Dim mSpecifyArticleGroup As Boolean
    Dim mSpecifyArticleGroup2 As Boolean
    Dim mAddressOnReceipt As Boolean
    Dim mTempCashReceiptText As String = String.Empty
    Dim mInvoiceFeeName As String = String.Empty
    Dim mMoveInvoiceNo As Boolean
    Dim mInvoiceLineFontSize As Single
    Dim mPackingListA4 As Boolean
    Dim mExtraCashOrderLine As Boolean
    Dim mMarkOfferPrice As Boolean
    Dim mRefundNoteCount As Integer

    Dim mCashOrdersOfTodayWithSelviFen As Boolean
    Dim mCashOrdersOfTodayArticlesWithSelviFen As Boolean

    ''' <summary>
    ''' Key of the loaded row, set by Refresh from SetupPrintingID. It stays 0 when the table has no
    ''' row, and Save uses 0 to choose an insert over an update.
    ''' </summary>
    Dim mID As Integer
    Dim mPickingListName As String = String.Empty
    Dim mPickingListSort As Boolean
    Dim mPickingListGroup As PickingListGroupEnum
    Dim mPickingListAskPrint As Boolean
    Dim mPackingListNoPrice As Boolean

    Dim mPackingListText As String = String.Empty
    Dim mSelviFenText As String = String.Empty
    Dim mPurchaseOrderText As String = String.Empty
    Dim mPurchaseOrderShowPrices As Boolean
    Dim mSelviFenA4 As Boolean
    Dim mPackingListExtraLine As Boolean

    Dim mPickingListText As String = String.Empty
    Private mSpecifyDiscounts As Boolean

    ''' <summary>
    ''' Raised only by the SignaturePdfPath, EHFInvoicePath and InvoiceArchivePath setters. Changes
    ''' to any other property send no notification.
    ''' </summary>
    Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
#End Region

#Region " Theme "

#End Region

#Region "  Methods "

    ''' <summary>
    ''' InitMe runs first so its defaults remain if Refresh finds no row. When a row exists, Refresh
    ''' overwrites them, including PrintCashCounts, which becomes False if its column is NULL.
    ''' Building an instance therefore always opens a database connection.
    ''' </summary>
    Sub New()
        InitMe()
        Me.Refresh()
    End Sub
    ''' <summary>
    ''' Expands placeholder codes in a template using the company setup and a list of orders. Each
    ''' code is a case-sensitive regular expression, replaced in a fixed order. %Email carries a
    ''' negative lookahead so it leaves %EmailSender intact for the next line. The list must hold at
    ''' least one order: %CustNo reads orders(0) unconditionally, and the several-order branch calls
    ''' Last on each set, which throws on an empty set.
    ''' </summary>
    Private Function ReplaceOrderFieldCodes(value As String, setup As Setup, orders As List(Of Order), documentType As String) As String


        Dim returnString As String = Text.RegularExpressions.Regex.Replace(value, "%Name", setup.Name)
        returnString = Text.RegularExpressions.Regex.Replace(returnString, "%Email(?!Sender)", setup.CompanyEmail)
        returnString = Text.RegularExpressions.Regex.Replace(returnString, "%EmailSender", setup.DefaultEmail)
        returnString = Text.RegularExpressions.Regex.Replace(returnString, "%Phone", setup.Telephone)

        ' With exactly one order, the employee name, e-mail, phone and invoice number are copied
        ' from it as they are.
        If orders.Count = 1 Then
            returnString = Text.RegularExpressions.Regex.Replace(returnString, "%EmpName", orders(0).Employee.Name)
            returnString = Text.RegularExpressions.Regex.Replace(returnString, "%EmpEmail", orders(0).Employee.Email)
            returnString = Text.RegularExpressions.Regex.Replace(returnString, "%EmpPhone", orders(0).Employee.Phone)
            returnString = Text.RegularExpressions.Regex.Replace(returnString, "%No", orders(0).InvoiceNo.ToString)
        Else
            ' With several orders, duplicates are removed field by field. Names, e-mails and
            ' phones go into HashSets. Invoice numbers go into a SortedSet of strings, so they are
            ' ordered as text, for example "10" before "9".
            Dim v As New HashSet(Of String)
            Dim v2 As New HashSet(Of String)
            Dim v3 As New HashSet(Of String)
            Dim v4 As New SortedSet(Of String)


            For Each o In orders
                v.Add(o.Employee.Name)
                v2.Add(o.Employee.Email)
                v3.Add(o.Employee.Phone)
                v4.Add(o.InvoiceNo)
            Next

            ' Each list is written as all items but the last joined by ", ", then " og ", then the
            ' last item. Names {A, B, C} give "A, B og C", and {A, B} give "A og B". If every
            ' order shares one value, the set holds one item, Take(0) is empty, and the result is
            ' " og A".
            returnString = Text.RegularExpressions.Regex.Replace(returnString, "%EmpName", Join({Join(v.Take(v.Count - 1).ToArray, ", "), v.Last}, " og "))
            returnString = Text.RegularExpressions.Regex.Replace(returnString, "%EmpEmail", Join({Join(v2.Take(v2.Count - 1).ToArray, ", "), v2.Last}, " og "))
            returnString = Text.RegularExpressions.Regex.Replace(returnString, "%EmpPhone", Join({Join(v3.Take(v3.Count - 1).ToArray, ", "), v3.Last}, " og "))
            returnString = Text.RegularExpressions.Regex.Replace(returnString, "%No", Join({Join(v4.Take(v4.Count - 1).ToArray, ", "), v4.Last}, " og "))
        End If

        ' The customer number comes from the first order in both branches, whatever the other
        ' orders hold.
        returnString = Text.RegularExpressions.Regex.Replace(returnString, "%CustNo", orders(0).Customer.CustomerNo.ToString) ' Does it matter which order as long as we use a customer?
        ' Matching is case-sensitive, so %DocumentType and %documentType are separate codes. The
        ' first inserts documentType as given, the second its lower-case form; for example,
        ' "Invoice" gives "Invoice" and "invoice".
        returnString = Text.RegularExpressions.Regex.Replace(returnString, "%DocumentType", documentType)
        returnString = Text.RegularExpressions.Regex.Replace(returnString, "%documentType", documentType.ToLower)


        Return returnString

    End Function


    ''' <summary>
    ''' Expands mEmailInvoiceSubject with ReplaceOrderFieldCodes. Regex.Replace returns new strings,
    ''' so the stored template is unchanged and can serve further sends.
    ''' </summary>
    Public Function GetEmailInvoiceSubject(setup As Setup, order As List(Of Order), documentType As String) As String
        Return ReplaceOrderFieldCodes(mEmailInvoiceSubject, setup, order, documentType)
    End Function

    ''' <summary>
    ''' Same as GetEmailInvoiceSubject, applied to the invoice body template.
    ''' </summary>
    Public Function GetEmailInvoiceText(setup As Setup, order As List(Of Order), documentType As String) As String
        Return ReplaceOrderFieldCodes(mEmailInvoiceText, setup, order, documentType)
    End Function

    ''' <summary>
    ''' Uses the same codes, in the same order, as ReplaceOrderFieldCodes, but for a single purchase
    ''' order. %No becomes the purchase order ID and %CustNo the supplier's CustomerNo. The document
    ''' type is fixed to "Bestilling" and "bestilling" rather than taken from a parameter. The
    ''' employee and supplier of purchaseOrder are read unconditionally.
    ''' </summary>
    Private Function ReplacePurchaseFieldCodes(value As String, setup As Setup, purchaseOrder As PurchaseOrder) As String

        Dim returnString As String = Text.RegularExpressions.Regex.Replace(value, "%Name", setup.Name)
        returnString = Text.RegularExpressions.Regex.Replace(returnString, "%Email(?!Sender)", setup.CompanyEmail)
        returnString = Text.RegularExpressions.Regex.Replace(returnString, "%EmailSender", setup.DefaultEmail)
        returnString = Text.RegularExpressions.Regex.Replace(returnString, "%Phone", setup.Telephone)
        returnString = Text.RegularExpressions.Regex.Replace(returnString, "%EmpName", purchaseOrder.Employee.Name)
        returnString = Text.RegularExpressions.Regex.Replace(returnString, "%EmpEmail", purchaseOrder.Employee.Email)
        returnString = Text.RegularExpressions.Regex.Replace(returnString, "%EmpPhone", purchaseOrder.Employee.Phone)
        returnString = Text.RegularExpressions.Regex.Replace(returnString, "%No", purchaseOrder.ID.ToString)
        returnString = Text.RegularExpressions.Regex.Replace(returnString, "%CustNo", purchaseOrder.Supplier.CustomerNo.ToString)
        returnString = Text.RegularExpressions.Regex.Replace(returnString, "%DocumentType", "Bestilling")
        returnString = Text.RegularExpressions.Regex.Replace(returnString, "%documentType", "bestilling")

        Return returnString

    End Function

    ''' <summary>
    ''' Raw template. GetEmailInvoiceSubject returns the expanded form. When the column is NULL,
    ''' Refresh loads a fixed default subject, and the other three e-mail templates get fixed
    ''' defaults the same way.
    ''' </summary>
    Property EmailInvoiceSubject As String
        Set(ByVal value As String)
            mEmailInvoiceSubject = value
        End Set
        Get
            Return mEmailInvoiceSubject
        End Get
    End Property
    Property EmailInvoiceText As String
        Set(ByVal value As String)
            mEmailInvoiceText = value
        End Set
        Get
            Return mEmailInvoiceText
        End Get
    End Property

    ''' <summary>
    ''' Expands the purchase e-mail subject for one purchase order through
    ''' ReplacePurchaseFieldCodes.
    ''' </summary>
    Public Function GetEmailPurchaseSubject(setup As Setup, purchaseOrder As PurchaseOrder) As String
        Return ReplacePurchaseFieldCodes(mEmailPurchaseSubject, setup, purchaseOrder)
    End Function
    Property EmailPurchaseSubject As String
        Set(ByVal value As String)
            mEmailPurchaseSubject = value
        End Set
        Get
            Return mEmailPurchaseSubject
        End Get
    End Property

    ''' <summary>
    ''' Expands the purchase e-mail body for one purchase order through ReplacePurchaseFieldCodes.
    ''' </summary>
    Public Function GetEmailPurchaseText(setup As Setup, purchaseOrder As PurchaseOrder) As String
        Return ReplacePurchaseFieldCodes(mEmailPurchaseText, setup, purchaseOrder)
    End Function

    Property EmailPurchaseText As String
        Set(ByVal value As String)
            mEmailPurchaseText = value
        End Set
        Get
            Return mEmailPurchaseText
        End Get
    End Property

    ''' <summary>
    ''' Unlike the four e-mail templates, this one defaults to String.Empty in Refresh when its
    ''' column is NULL.
    ''' </summary>
    Property EmailFirstTimeInvoiceText() As String
        Get
            Return mEmailFirstTimeInvoiceText
        End Get
        Set(ByVal value As String)
            mEmailFirstTimeInvoiceText = value
        End Set
    End Property

    ''' <summary>
    ''' Expands the first-time invoice text with the same order codes as the invoice e-mail. With an
    ''' empty template, the result is empty.
    ''' </summary>
    Public Function GetEmailFirstTimeInvoiceText(setup As Setup, order As List(Of Order), documentType As String) As String
        Return ReplaceOrderFieldCodes(mEmailFirstTimeInvoiceText, setup, order, documentType)
    End Function

    ''' <summary>
    ''' Sets the only two defaults that differ from the type defaults, before the database is read.
    ''' Refresh overwrites both whenever a row exists.
    ''' </summary>
    Protected Sub InitMe()
        mInvoiceCopies = 1
        PrintCashCounts = True
    End Sub

    ''' <summary>
    ''' Returns Value when Field is DBNull and Field otherwise, typed as Object. Callers rely on
    ''' implicit conversion to the target field, so both the column and the fallback must convert to
    ''' it. For example, a NULL InvoiceLineFontSize yields the Integer 11, which is stored as the
    ''' Single 11.
    ''' </summary>
    Protected Function IsNull(ByVal Field, ByVal Value) As Object
        If IsDBNull(Field) Then
            Return Value
        Else
            Return Field
        End If
    End Function
    ''' <summary>
    ''' Reloads only the four shared mirrors from the first row returned, without building an
    ''' instance. A NULL becomes TelreTorEnum.None or False. QrOnTempReceipt is read with GetInt32,
    ''' so its column must hold a value. When the table is empty, the mirrors keep their previous
    ''' values.
    ''' </summary>
    Public Shared Sub RefreshStatic()
        Dim C As New SqlConnection(Database.CurrentDatabase)
        C.Open()
        Dim Cm As SqlCommand = C.CreateCommand
        Cm.CommandText = "select TelreToring, DoNotPrintGiftCardSummary, DoNotPrintReceipt, QrOnTempReceipt from SetupPrinting"
        Dim r As SqlDataReader = Cm.ExecuteReader
        If r.HasRows Then
            r.Read()
            If r.IsDBNull(0) Then
                mSharedTelreToring = TelreTorEnum.None
            Else
                mSharedTelreToring = r.GetInt32(0)
            End If
            If r.IsDBNull(1) Then
                mDoNotPrintGiftCardSummary = False
            Else
                mDoNotPrintGiftCardSummary = r.GetBoolean(1)
            End If
            If r.IsDBNull(2) Then
                mDoNotPrintReceipt = False
            Else
                mDoNotPrintReceipt = r.GetBoolean(2)
            End If
            mQrOnTempReceipt = r.GetInt32(3)
        End If
        r.Close()
        C.Close()
    End Sub

    ''' <summary>
    ''' Loads the first row of SetupPrinting into this instance. Columns are read by ordinal, so the
    ''' select list and every index below must change together. The literal null columns at ordinals
    ''' 1, 20, 45 and 68 are never read; they only hold the later ordinals in place.
    ''' </summary>
    Public Sub Refresh()
        Dim C As New SqlConnection(Database.CurrentDatabase)
        C.Open()
        Dim Cm As SqlCommand = C.CreateCommand
        Cm.CommandText = "select SetupPrintingID, null, PackingListText, PickingListName, PickingListSort, PickingListGroup, SelviFenText, " +
                    "PurchaseOrderText, PurchaseOrderShowPrices, SelviFenA4, CashOrdersOfTodayWithSelviFen, RefundNoteCount, " +
                    "PackingListA4, InvoiceLineFontSize, PickingListAskPrint, PackingListNoPrice, ExtraCashOrderLine, MarkOfferPrice, MoveInvoiceNo, " +
                    "InvoiceFeeName, null, TempCashReceiptText, AddressOnReceipt, SpecifyArticleGroup, SpecifyArticleGroup2, SpecifySupplierArticleNo, " +
                    "PickinglistLayout, InvoiceWithVat, RefundNoteText, NoCashOrderInfo, InvoiceText, InvoiceCopies, MergeLinesReceipt, " +
                    "InvoiceFoldingMark, PackingListExtraLine, COOTAWDT, InvoiceZeroDiscountString, LineWithArticleNo, NetReceipt, " +
                    "PickingListText, PrintOrderReferencesWithSelviFen, EmailInvoiceSubject, EmailInvoiceText, EmailPurchaseSubject, " +
                    "EmailPurchaseText, null, InvoiceArchivePath, EmailFirstTimeInvoiceText, LastTwoOrderIdBold, SpecifyVatOnReceipt, " +
                    "SingleLineReceipt, NoInvoiceProjectInfo, InvoiceToNormalPrinter, ReturnNoteText, PrintCashCounts, SmallestDenominationInvoice, " +
                    "EHFInvoicePath, SignaturePdfPath, ReturnNoteType, EHFInvoiceName, PickingListLineSize, PickingListFullBongOnChange, TelreToring, " +
                    "PickingListSpecifyPrice, SelvifenDiscountCheck, DoNotPrintGiftCardSummary, GiftCardText, PhoneOnInvoice, null, ReceiptText, " +
                    "KidCode, OCRMod11, EAServiceLevel, EASubscriptionNo, ExternalLoyaltyString, EHFDeliveryMethod, EHFUserName, EHFPassword, " +
                    "EHFPrivateKey, PickingListSplitGroup, DoNotPrintReceipt, PickingListTotalPrint1, PickingListTotalPrint2, " +
                    "QrOnTempReceipt, PickingListTotalPrint3, PickingListTotalPrint4, InvoiceArchiveUser, InvoiceArchivePsw, SpecifyOfferPrice, SpecifyDiscounts, PrioritizeNobb " +
                    "from SetupPrinting"
        Dim r As SqlDataReader = Cm.ExecuteReader

        ' Without a row, every member keeps its InitMe or declared default and mID stays 0, so the
        ' next Save inserts.
        If r.HasRows Then
            r.Read()
            ' The key column is assigned without a DBNull check.
            mID = r(0)
            mPackingListText = IsNull(r(2), String.Empty)
            mPickingListName = IsNull(r(3), String.Empty)
            mPickingListSort = IsNull(r(4), False)
            mPickingListGroup = IsNull(r(5), PickingListGroupEnum.None)
            mSelviFenText = IsNull(r(6), String.Empty)
            mPurchaseOrderText = IsNull(r(7), String.Empty)
            mPurchaseOrderShowPrices = IsNull(r(8), False)
            mSelviFenA4 = IsNull(r(9), False)
            mCashOrdersOfTodayWithSelviFen = IsNull(r(10), False)
            mRefundNoteCount = IsNull(r(11), 1)
            mPackingListA4 = IsNull(r(12), False)
            mInvoiceLineFontSize = IsNull(r(13), 11)
            mPickingListAskPrint = IsNull(r(14), False)
            mPackingListNoPrice = IsNull(r(15), False)
            mExtraCashOrderLine = IsNull(r(16), False)
            mMarkOfferPrice = IsNull(r(17), False)
            mMoveInvoiceNo = IsNull(r(18), False)
            ' When the column is NULL, a fixed fee name text is used instead of String.Empty.
            mInvoiceFeeName = IsNull(r(19), "Ekspedisjonsgebyr")
            mAddressOnReceipt = IsNull(r(22), False)
            mSpecifyArticleGroup = IsNull(r(23), False)
            mSpecifyArticleGroup2 = IsNull(r(24), False)
            mSpecifySupplierArticleNo = IsNull(r(25), False)
            mPickingListLayout = IsNull(r(26), DRANEVEX.PickingListLayout.Standard)
            mInvoiceWithVat = IsNull(r(27), False)
            mRefundNoteText = IsNull(r(28), String.Empty)
            mNoCashOrderInfo = IsNull(r(29), False)
            mInvoiceText = IsNull(r(30), String.Empty)
            mInvoiceCopies = IsNull(r(31), 1)
            mMergeLinesReceipt = IsNull(r(32), False)
            mInvoiceFoldingMark = IsNull(r(33), False)
            mPackingListExtraLine = IsNull(r(34), False)
            mCashOrdersOfTodayArticlesWithSelviFen = IsNull(r(35), False)
            mInvoiceZeroDiscountString = IsNull(r(36), String.Empty)
            mLineWithArticleNo = IsNull(r(37), False)
            mNetReceipt = IsNull(r(38), False)
            mPickingListText = IsNull(r(39), String.Empty)
            mPrintOrderReferencesWithSelviFen = IsNull(r(40), False)
            mEmailInvoiceSubject = IsNull(r(41), "Faktura")
            mEmailInvoiceText = IsNull(r(42), "Fakturaen er vedlagt.")
            mEmailPurchaseSubject = IsNull(r(43), "Bestilling")
            mEmailPurchaseText = IsNull(r(44), "Bestillingen er vedlagt.")
            mInvoiceArchivePath = IsNull(r(46), String.Empty)
            mEmailFirstTimeInvoiceText = IsNull(r(47), String.Empty)
            mLastTwoOrderIdBold = IsNull(r(48), False)
            mSpecifyVatOnReceipt = IsNull(r(49), False)
            mSingleLineReceipt = IsNull(r(50), False)
            mNoInvoiceProjectInfo = IsNull(r(51), False)
            ' From here, some members are set through their properties instead of fields. All of
            ' those are auto-implemented, so no validation runs. The validated members (the two
            ' paths, KidCode and SpecifyDiscounts) are written through their fields.
            InvoiceToNormalPrinter = IsNull(r(52), False)
            ReturnNoteText = IsNull(r(53), String.Empty)
            PrintCashCounts = IsNull(r(54), False)
            ' Typed getters such as GetDecimal and GetString need the column's SQL type to match
            ' the call, unlike the IsNull pattern above, which converts through Object.
            SmallestDenominationInvoice = If(r.IsDBNull(55), 0, r.GetDecimal(55))
            ' Assigning the field skips the directory check in the EHFInvoicePath setter, so a
            ' stored path loads even if the directory is gone. SignaturePdfPath is loaded the same
            ' way.
            mEHFInvoicePath = If(r.IsDBNull(56), String.Empty, r.GetString(56))
            ' A stored 0 font size is treated like NULL and becomes 11, the same value IsNull
            ' supplied above.
            If mInvoiceLineFontSize = 0 Then
                mInvoiceLineFontSize = 11
            End If

            mSignaturePdfPath = If(r.IsDBNull(57), String.Empty, r.GetString(57))
            If r.IsDBNull(58) Then
                ReturnNoteType = ReturnNoteTypeEnum.ByOrderLineRef
            Else
                ReturnNoteType = r.GetInt32(58)
            End If
            If r.IsDBNull(59) Then
                EHFInvoiceName = String.Empty
            Else
                EHFInvoiceName = r.GetString(59)
            End If
            If r.IsDBNull(60) Then
                PickingListLineSize = 20
            Else
                ' The decimal column is narrowed to the Single property. A 0 read here is replaced
                ' with 18 after the whole row has been read.
                PickingListLineSize = r.GetDecimal(60)
            End If

            If r.IsDBNull(61) Then
                PickingListFullBongOnChange = False
            Else
                PickingListFullBongOnChange = r.GetBoolean(61)
            End If

            If r.IsDBNull(62) Then
                TelreToring = TelreTorEnum.None
            Else
                TelreToring = r.GetInt32(62)
            End If

            If r.IsDBNull(63) Then
                PickingListSpecifyPrice = False
            Else
                PickingListSpecifyPrice = r.GetBoolean(63)
            End If

            If r.IsDBNull(64) Then
                SelvifenDiscountCheck = False
            Else
                SelvifenDiscountCheck = r.GetBoolean(64)
            End If
            If r.IsDBNull(65) Then
                DoNotPrintGiftCardSummary = False
            Else
                DoNotPrintGiftCardSummary = r.GetBoolean(65)
            End If
            If r.IsDBNull(66) Then
                GiftCardText = String.Empty
            Else
                GiftCardText = r.GetString(66)
            End If

            If r.IsDBNull(67) Then
                PhoneOnInvoice = False
            Else
                PhoneOnInvoice = r.GetBoolean(67)
            End If

            If r.IsDBNull(69) Then
                ReceiptText = String.Empty
            Else
                ReceiptText = r.GetString(69)
            End If

            ' Written to the field, so a stored value with characters outside 0-9, K and F loads
            ' without a WarningException.
            If r.IsDBNull(70) Then
                mKidCode = String.Empty
            Else
                mKidCode = r.GetString(70)
            End If
            If r.IsDBNull(71) Then
                OCRMod11 = False
            Else
                OCRMod11 = r.GetBoolean(71)
            End If


            ' This ordinal-21 column is handled after ReceiptText (ordinal 69) because its NULL
            ' fallback copies the receipt text just loaded. Moving this block above the
            ' ReceiptText read would copy the value from before this load instead.
            If r.IsDBNull(21) Then
                mTempCashReceiptText = ReceiptText
            Else
                mTempCashReceiptText = r.GetString(21)
            End If


            If r.IsDBNull(72) Then
                EAServiceLevel = DRANEVEX.EAServiceLevel.ReturnToSender
            Else
                EAServiceLevel = r.GetInt32(72)
            End If


            If r.IsDBNull(73) Then
                EASubscriptionNo = 0
            Else
                EASubscriptionNo = r.GetInt32(73)
            End If

            If r.IsDBNull(74) Then
                ExternalLoyaltyString = String.Empty
            Else
                ExternalLoyaltyString = r.GetString(74)
            End If
            ' Ordinals 75 to 90 are read with typed getters and no DBNull check, so those columns
            ' must hold values; a NULL in any of them throws SqlNullValueException. The integer
            ' reads are converted to the enum or OrderDocumentPrinter property types.
            EHFDeliveryMethod = r.GetInt32(75)
            EHFUserName = r.GetString(76)
            EHFPassword = r.GetString(77)
            EHFPrivateKey = r.GetString(78)
            PickingListSplitGroup = r.GetBoolean(79)
            DoNotPrintReceipt = r.GetBoolean(80)
            PickingListTotalPrint1 = r.GetInt32(81)
            PickingListTotalPrint2 = r.GetInt32(82)
            QrOnTempReceipt = r.GetInt32(83)
            PickingListTotalPrint3 = r.GetInt32(84)
            PickingListTotalPrint4 = r.GetInt32(85)
            InvoiceArchiveUser = r.GetString(86)
            InvoiceArchivePsw = r.GetString(87)
            SpecifyOfferPrice = r.GetBoolean(88)
            ' Written to the field, so a stored True loads even when Setup.SharedProVersion is
            ' False.
            mSpecifyDiscounts = r.GetBoolean(89)
            PrioritizeNobb = r.GetBoolean(90)
            ' Runs after every read, so a stored 0 becomes 18 while a NULL has already become 20.
            If PickingListLineSize = 0 Then
                PickingListLineSize = 18
            End If
        End If
        r.Close()
        C.Close()

        ' The mirrors are copied even when no row was found. In that case they take this
        ' instance's default values.
        mSharedTelreToring = TelreToring
        mDoNotPrintGiftCardSummary = DoNotPrintGiftCardSummary
        mDoNotPrintReceipt = DoNotPrintReceipt
        mQrOnTempReceipt = QrOnTempReceipt

    End Sub

    Public Sub Save()
        Dim C As New SqlConnection(Database.CurrentDatabase)
        C.Open()
        Dim Cm As SqlCommand = C.CreateCommand
        Cm.Parameters.AddWithValue("PackingListText", mPackingListText)
        Cm.Parameters.AddWithValue("PickingListName", mPickingListName)
        Cm.Parameters.AddWithValue("PickingListSort", mPickingListSort)
        Cm.Parameters.AddWithValue("PickingListGroup", mPickingListGroup)
        Cm.Parameters.AddWithValue("SelviFenText", mSelviFenText)
        Cm.Parameters.AddWithValue("PurchaseOrderText", mPurchaseOrderText)
        Cm.Parameters.AddWithValue("PurchaseOrderShowPrices", mPurchaseOrderShowPrices)
        Cm.Parameters.AddWithValue("SelviFenA4", mSelviFenA4)
        Cm.Parameters.AddWithValue("CashOrdersOfTodayWithSelviFen", mCashOrdersOfTodayWithSelviFen)
        Cm.Parameters.AddWithValue("RefundNoteCount", mRefundNoteCount)
        Cm.Parameters.AddWithValue("PackingListA4", mPackingListA4)
        Cm.Parameters.AddWithValue("InvoiceLineFontSize", mInvoiceLineFontSize)
        Cm.Parameters.AddWithValue("PickingListAskPrint", mPickingListAskPrint)
        Cm.Parameters.AddWithValue("PackingListNoPrice", mPackingListNoPrice)
        Cm.Parameters.AddWithValue("ExtraCashOrderLine", mExtraCashOrderLine)
        Cm.Parameters.AddWithValue("MarkOfferPrice", mMarkOfferPrice)
        Cm.Parameters.AddWithValue("MoveInvoiceNo", mMoveInvoiceNo)
        Cm.Parameters.AddWithValue("InvoiceFeeName", mInvoiceFeeName)
        Cm.Parameters.AddWithValue("TempCashReceiptText", mTempCashReceiptText)
        Cm.Parameters.AddWithValue("AddressOnReceipt", mAddressOnReceipt)
        Cm.Parameters.AddWithValue("SpecifyArticleGroup", mSpecifyArticleGroup)
        Cm.Parameters.AddWithValue("SpecifyArticleGroup2", mSpecifyArticleGroup2)
        Cm.Parameters.AddWithValue("SpecifySupplierArticleNo", mSpecifySupplierArticleNo)
        Cm.Parameters.AddWithValue("PickinglistLayout", mPickingListLayout)
        Cm.Parameters.AddWithValue("InvoiceWithVat", mInvoiceWithVat)
        ' Only the first 500 characters are sent; a 600-character note is stored as its first 500.
        ' The in-memory field keeps the full text.
        Cm.Parameters.AddWithValue("RefundNoteText", Left(mRefundNoteText, 500))
        Cm.Parameters.AddWithValue("NoCashOrderInfo", mNoCashOrderInfo)
        Cm.Parameters.AddWithValue("InvoiceText", mInvoiceText)
        Cm.Parameters.AddWithValue("InvoiceCopies", mInvoiceCopies)
        Cm.Parameters.AddWithValue("MergeLinesReceipt", mMergeLinesReceipt)
        Cm.Parameters.AddWithValue("InvoiceFoldingMark", mInvoiceFoldingMark)
        Cm.Parameters.AddWithValue("PackingListExtraLine", mPackingListExtraLine)
        ' The column named COOTAWDT holds mCashOrdersOfTodayArticlesWithSelviFen. Refresh reads it
        ' back at ordinal 35.
        Cm.Parameters.AddWithValue("COOTAWDT", mCashOrdersOfTodayArticlesWithSelviFen)
        Cm.Parameters.AddWithValue("InvoiceZeroDiscountString", mInvoiceZeroDiscountString)
        Cm.Parameters.AddWithValue("LineWithArticleNo", mLineWithArticleNo)
        Cm.Parameters.AddWithValue("NetReceipt", mNetReceipt)
        Cm.Parameters.AddWithValue("PickingListText", mPickingListText)
        Cm.Parameters.AddWithValue("PrintOrderReferencesWithSelviFen", mPrintOrderReferencesWithSelviFen)
        Cm.Parameters.AddWithValue("EmailInvoiceSubject", mEmailInvoiceSubject)
        Cm.Parameters.AddWithValue("EmailInvoiceText", mEmailInvoiceText)
        Cm.Parameters.AddWithValue("EmailPurchaseSubject", mEmailPurchaseSubject)
        Cm.Parameters.AddWithValue("EmailPurchaseText", mEmailPurchaseText)
        Cm.Parameters.AddWithValue("InvoiceArchivePath", mInvoiceArchivePath)
        Cm.Parameters.AddWithValue("EmailFirstTimeInvoiceText", mEmailFirstTimeInvoiceText)
        Cm.Parameters.AddWithValue("LastTwoOrderIdBold", mLastTwoOrderIdBold)
        Cm.Parameters.AddWithValue("SpecifyVatOnReceipt", mSpecifyVatOnReceipt)
        Cm.Parameters.AddWithValue("SingleLineReceipt", mSingleLineReceipt)
        Cm.Parameters.AddWithValue("NoInvoiceProjectInfo", mNoInvoiceProjectInfo)
        Cm.Parameters.AddWithValue("InvoiceToNormalPrinter", InvoiceToNormalPrinter)
        Cm.Parameters.AddWithValue("ReturnNoteText", ReturnNoteText)
        Cm.Parameters.AddWithValue("PrintCashCounts", PrintCashCounts)
        Cm.Parameters.AddWithValue("SmallestDenominationInvoice", SmallestDenominationInvoice)
        Cm.Parameters.AddWithValue("EHFInvoicePath", mEHFInvoicePath)
        Cm.Parameters.AddWithValue("SignaturePdfPath", mSignaturePdfPath)
        Cm.Parameters.AddWithValue("ReturnNoteType", ReturnNoteType)
        Cm.Parameters.AddWithValue("EHFInvoiceName", EHFInvoiceName)
        Cm.Parameters.AddWithValue("PickingListLineSize", PickingListLineSize)
        Cm.Parameters.AddWithValue("PickingListFullBongOnChange", PickingListFullBongOnChange)
        Cm.Parameters.AddWithValue("TelreToring", TelreToring)
        Cm.Parameters.AddWithValue("PickingListSpecifyPrice", PickingListSpecifyPrice)
        Cm.Parameters.AddWithValue("SelvifenDiscountCheck", SelvifenDiscountCheck)
        Cm.Parameters.AddWithValue("DoNotPrintGiftCardSummary", DoNotPrintGiftCardSummary)
        Cm.Parameters.AddWithValue("GiftCardText", GiftCardText)
        Cm.Parameters.AddWithValue("PhoneOnInvoice", PhoneOnInvoice)
        Cm.Parameters.AddWithValue("ReceiptText", ReceiptText)
        Cm.Parameters.AddWithValue("KidCode", mKidCode)
        Cm.Parameters.AddWithValue("OCRMod11", OCRMod11)
        Cm.Parameters.AddWithValue("EAServiceLevel", EAServiceLevel)
        Cm.Parameters.AddWithValue("EASubscriptionNo", EASubscriptionNo)
        Cm.Parameters.AddWithValue("ExternalLoyaltyString", ExternalLoyaltyString)
        Cm.Parameters.AddWithValue("EHFDeliveryMethod", EHFDeliveryMethod)
        Cm.Parameters.AddWithValue("EHFUserName", EHFUserName)
        Cm.Parameters.AddWithValue("EHFPassword", EHFPassword)
        Cm.Parameters.AddWithValue("EHFPrivateKey", EHFPrivateKey)
        Cm.Parameters.AddWithValue("PickingListSplitGroup", PickingListSplitGroup)
        Cm.Parameters.AddWithValue("DoNotPrintReceipt", DoNotPrintReceipt)
        Cm.Parameters.AddWithValue("PickingListTotalPrint1", PickingListTotalPrint1)
        Cm.Parameters.AddWithValue("PickingListTotalPrint2", PickingListTotalPrint2)
        Cm.Parameters.AddWithValue("QrOnTempReceipt", QrOnTempReceipt)
        Cm.Parameters.AddWithValue("PickingListTotalPrint3", PickingListTotalPrint3)
        Cm.Parameters.AddWithValue("PickingListTotalPrint4", PickingListTotalPrint4)

        ' These five are typed explicitly: VarChar for the archive user and password, and Bit for
        ' the three flags.
        Cm.Parameters.Add("InvoiceArchiveUser", SqlDbType.VarChar).Value = InvoiceArchiveUser
        Cm.Parameters.Add("InvoiceArchivePsw", SqlDbType.VarChar).Value = InvoiceArchivePsw
        Cm.Parameters.Add("SpecifyOfferPrice", SqlDbType.Bit).Value = SpecifyOfferPrice
        Cm.Parameters.Add("SpecifyDiscounts", SqlDbType.Bit).Value = mSpecifyDiscounts
        Cm.Parameters.Add("PrioritizeNobb", SqlDbType.Bit).Value = PrioritizeNobb
        ' Only Refresh sets mID, so an instance whose Refresh found no row takes the insert
        ' branch.
        If mID = 0 Then
            ' The column list and the values list must stay in the same order and have the same
            ' length. Unlike the select in Refresh, this list has no key column and no placeholder
            ' nulls.
            Cm.CommandText = "Insert into setupPrinting (" +
                    "PackingListText, PickingListName, PickingListSort, PickingListGroup, SelviFenText, " +
                    "PurchaseOrderText, PurchaseOrderShowPrices, SelviFenA4, CashOrdersOfTodayWithSelviFen, RefundNoteCount, " +
                    "PackingListA4, InvoiceLineFontSize, PickingListAskPrint, PackingListNoPrice, ExtraCashOrderLine, MarkOfferPrice, MoveInvoiceNo, " +
                    "InvoiceFeeName, TempCashReceiptText, AddressOnReceipt, SpecifyArticleGroup, SpecifyArticleGroup2, SpecifySupplierArticleNo, " +
                    "PickinglistLayout, InvoiceWithVat, RefundNoteText, NoCashOrderInfo, InvoiceText, InvoiceCopies, MergeLinesReceipt, " +
                    "InvoiceFoldingMark, PackingListExtraLine, COOTAWDT, InvoiceZeroDiscountString, LineWithArticleNo, NetReceipt, " +
                    "PickingListText, PrintOrderReferencesWithSelviFen, EmailInvoiceSubject, EmailInvoiceText, EmailPurchaseSubject, " +
                    "EmailPurchaseText, InvoiceArchivePath, EmailFirstTimeInvoiceText, LastTwoOrderIdBold, SpecifyVatOnReceipt, " +
                    "SingleLineReceipt, NoInvoiceProjectInfo, InvoiceToNormalPrinter, ReturnNoteText, PrintCashCounts, SmallestDenominationInvoice, " +
                    "EHFInvoicePath, SignaturePdfPath, ReturnNoteType, EHFInvoiceName, PickingListLineSize, PickingListFullBongOnChange, TelreToring, " +
                    "PickingListSpecifyPrice, SelvifenDiscountCheck, DoNotPrintGiftCardSummary, GiftCardText, PhoneOnInvoice, " +
                    "ReceiptText, KidCode, OCRMod11, EAServiceLevel, EASubscriptionNo, ExternalLoyaltyString, EHFDeliveryMethod, " +
                    "EHFUserName, EHFPassword, EHFPrivateKey, PickingListSplitGroup, DoNotPrintReceipt, PickingListTotalPrint1, " +
                    "PickingListTotalPrint2, QrOnTempReceipt, PickingListTotalPrint3, PickingListTotalPrint4, InvoiceArchiveUser, InvoiceArchivePsw, SpecifyOfferPrice, SpecifyDiscounts, PrioritizeNobb" +
                    ") values (" +
                    "@PackingListText, @PickingListName, @PickingListSort, @PickingListGroup, @SelviFenText, " +
                    "@PurchaseOrderText, @PurchaseOrderShowPrices, @SelviFenA4, @CashOrdersOfTodayWithSelviFen, @RefundNoteCount, " +
                    "@PackingListA4, @InvoiceLineFontSize, @PickingListAskPrint, @PackingListNoPrice, @ExtraCashOrderLine, @MarkOfferPrice, @MoveInvoiceNo, " +
                    "@InvoiceFeeName, @TempCashReceiptText, @AddressOnReceipt, @SpecifyArticleGroup, @SpecifyArticleGroup2, @SpecifySupplierArticleNo, " +
                    "@PickinglistLayout, @InvoiceWithVat, @RefundNoteText, @NoCashOrderInfo, @InvoiceText, @InvoiceCopies, @MergeLinesReceipt, " +
                    "@InvoiceFoldingMark, @PackingListExtraLine, @COOTAWDT, @InvoiceZeroDiscountString, @LineWithArticleNo, @NetReceipt, " +
                    "@PickingListText, @PrintOrderReferencesWithSelviFen, @EmailInvoiceSubject, @EmailInvoiceText, @EmailPurchaseSubject, " +
                    "@EmailPurchaseText, @InvoiceArchivePath, @EmailFirstTimeInvoiceText, @LastTwoOrderIdBold, @SpecifyVatOnReceipt, " +
                    "@SingleLineReceipt, @NoInvoiceProjectInfo, @InvoiceToNormalPrinter, @ReturnNoteText, @PrintCashCounts, @SmallestDenominationInvoice, " +
                    "@EHFInvoicePath, @SignaturePdfPath, @ReturnNoteType, @EHFInvoiceName, @PickingListLineSize, @PickingListFullBongOnChange, @TelreToring, " +
                    "@PickingListSpecifyPrice, @SelvifenDiscountCheck, @DoNotPrintGiftCardSummary, @GiftCardText, @PhoneOnInvoice, " +
                    "@ReceiptText, @KidCode, @OCRMod11, @EAServiceLevel, @EASubscriptionNo, @ExternalLoyaltyString, @EHFDeliveryMethod, " +
                    "@EHFUserName, @EHFPassword, @EHFPrivateKey, @PickingListSplitGroup, @DoNotPrintReceipt, @PickingListTotalPrint1, " +
                    "@PickingListTotalPrint2, @QrOnTempReceipt, @PickingListTotalPrint3, @PickingListTotalPrint4, @InvoiceArchiveUser, @InvoiceArchivePsw ,@SpecifyOfferPrice, @SpecifyDiscounts, @PrioritizeNobb)"


        Else
            ' The update has no WHERE clause, so these values are written to every row of
            ' SetupPrinting. Refresh reads only the first row returned.
            Cm.CommandText = "update setupPrinting set " +
                "PackingListText=@PackingListText, PickingListName=@PickingListName, PickingListSort=@PickingListSort, " +
                "PickingListGroup=@PickingListGroup, SelviFenText=@SelviFenText, PurchaseOrderText=@PurchaseOrderText, " +
                "PurchaseOrderShowPrices=@PurchaseOrderShowPrices, SelviFenA4=@SelviFenA4, " +
                "CashOrdersOfTodayWithSelviFen=@CashOrdersOfTodayWithSelviFen, " +
                "RefundNoteCount=@RefundNoteCount, PackingListA4=@PackingListA4, InvoiceLineFontSize=@InvoiceLineFontSize, " +
                "PickingListAskPrint=@PickingListAskPrint, PackingListNoPrice=@PackingListNoPrice, ExtraCashOrderLine=@ExtraCashOrderLine, " +
                "MarkOfferPrice=@MarkOfferPrice, MoveInvoiceNo=@MoveInvoiceNo, " +
                "InvoiceFeeName=@InvoiceFeeName, TempCashReceiptText=@TempCashReceiptText, AddressOnReceipt=@AddressOnReceipt, " +
                "SpecifyArticleGroup=@SpecifyArticleGroup, SpecifyArticleGroup2=@SpecifyArticleGroup2, " +
                "SpecifySupplierArticleNo=@SpecifySupplierArticleNo, PickinglistLayout=@PickinglistLayout, " +
                "InvoiceWithVat=@InvoiceWithVat, RefundNoteText=@RefundNoteText, NoCashOrderInfo=@NoCashOrderInfo, " +
                "InvoiceText=@InvoiceText, InvoiceCopies=@InvoiceCopies, MergeLinesReceipt=@MergeLinesReceipt, " +
                "InvoiceFoldingMark=@InvoiceFoldingMark, PackingListExtraLine=@PackingListExtraLine, COOTAWDT=@COOTAWDT, " +
                "InvoiceZeroDiscountString=@InvoiceZeroDiscountString, LineWithArticleNo=@LineWithArticleNo, " +
                "NetReceipt=@NetReceipt, PickingListText=@PickingListText, PrintOrderReferencesWithSelviFen=@PrintOrderReferencesWithSelviFen, " +
                "EmailInvoiceSubject=@EmailInvoiceSubject, EmailInvoiceText=@EmailInvoiceText, EmailPurchaseSubject=@EmailPurchaseSubject, " +
                "EmailPurchaseText=@EmailPurchaseText, InvoiceArchivePath=@InvoiceArchivePath, EmailFirstTimeInvoiceText=@EmailFirstTimeInvoiceText, " +
                "LastTwoOrderIdBold=@LastTwoOrderIdBold, SpecifyVatOnReceipt=@SpecifyVatOnReceipt, SingleLineReceipt=@SingleLineReceipt, " +
                "NoInvoiceProjectInfo=@NoInvoiceProjectInfo, InvoiceToNormalPrinter=@InvoiceToNormalPrinter, ReturnNoteText=@ReturnNoteText, " +
                "PrintCashCounts=@PrintCashCounts, SmallestDenominationInvoice=@SmallestDenominationInvoice, EHFInvoicePath=@EHFInvoicePath, " +
                "SignaturePdfPath=@SignaturePdfPath, ReturnNoteType=@ReturnNoteType, EHFInvoiceName=@EHFInvoiceName, " +
                "PickingListLineSize=@PickingListLineSize, PickingListFullBongOnChange=@PickingListFullBongOnChange, TelreToring=@TelreToring, " +
                "PickingListSpecifyPrice=@PickingListSpecifyPrice, SelvifenDiscountCheck=@SelvifenDiscountCheck, DoNotPrintGiftCardSummary=@DoNotPrintGiftCardSummary, " +
                "GiftCardText=@GiftCardText, PhoneOnInvoice=@PhoneOnInvoice, ReceiptText=@ReceiptText, KidCode=@KidCode, OCRMod11=@OCRMod11, " +
                "EAServiceLevel=@EAServiceLevel, EASubscriptionNo=@EASubscriptionNo, ExternalLoyaltyString=@ExternalLoyaltyString, " +
                "EHFDeliveryMethod=@EHFDeliveryMethod, EHFUserName=@EHFUserName, EHFPassword=@EHFPassword, EHFPrivateKey=@EHFPrivateKey, " +
                "PickingListSplitGroup=@PickingListSplitGroup, DoNotPrintReceipt=@DoNotPrintReceipt, PickingListTotalPrint1=@PickingListTotalPrint1, " +
                "PickingListTotalPrint2=@PickingListTotalPrint2, QrOnTempReceipt=@QrOnTempReceipt, PickingListTotalPrint3=@PickingListTotalPrint3, " +
                "PickingListTotalPrint4=@PickingListTotalPrint4, InvoiceArchiveUser=@InvoiceArchiveUser, InvoiceArchivePsw=@InvoiceArchivePsw, SpecifyOfferPrice=@SpecifyOfferPrice, " +
                "SpecifyDiscounts=@SpecifyDiscounts, PrioritizeNobb=@PrioritizeNobb"

        End If
        Cm.ExecuteNonQuery()

        C.Close()

        ' After the write, the mirrors are copied from this instance, so code reading the Shared
        ' properties sees the saved values without calling RefreshStatic.
        mSharedTelreToring = TelreToring
        mDoNotPrintGiftCardSummary = DoNotPrintGiftCardSummary
        mDoNotPrintReceipt = DoNotPrintReceipt
        mQrOnTempReceipt = QrOnTempReceipt
    End Sub
#End Region

#Region " Context "


#End Region

End Class
