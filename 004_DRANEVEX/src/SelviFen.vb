' Models one register closing stored as a row of the SelviFens table: it loads, inserts, updates
' and deletes that row and derives the expected cash balance and the counted-cash difference from
' the stored totals. Most amounts are read-only and filled through the Set... methods, while
' CountedCash, the two tip amounts, UseCalculatedValues and Comment are editable; setters raise
' change notifications for the derived values that depend on them. The card-line, currency and
' cash-count child lists are created on first access and wired to handlers that mark this object
' changed and rerun ValidateMe. They are refilled after a fetch and accepted after a save. Orders,
' cash withdrawals and deposits are loaded by filters on this closing's ID, which GrabNewItems
' writes into unclaimed rows, so a new closing is saved before it can claim anything.
Imports System.ComponentModel
Imports PELLANOR

''' <summary>
''' Contains details of closing cash of a cash register
''' </summary>
<ALTALIOClassAttribute("DateTime,Employee.Name,CountedCash", "DateTime")> Public Class SelviFen
    Inherits ObjectBase
    Implements IDataErrorInfo

    ''' <summary>
    ''' Stored amounts of the closing; each one is read by column position in FetchMe and written as
    ''' a named parameter in SaveMe, so a new amount must be added to the select list, the reader
    ''' mapping, the insert and the update together.
    ''' </summary>
    Private mChange, mSalesBank, mLoadEPurseCards, mSalesCash, mCountedCash, mBalance, mGiftAmount, mReturnAmount, mRoundingAmount, mSentToBooking, mMobile_mCash As Decimal
    ''' <summary>
    ''' Zero means the closing has no cash specification number yet; GrabNewItems refuses to claim
    ''' items once this is non-zero.
    ''' </summary>
    Private mCashSpecificationNo As Integer
    Private mRecieptText, mComment As String
    Private mDateTime, mPostingDate As DateTime
    ''' <summary>
    ''' Orders and Deposits are loaded lazily by a filter built from mID at first access, so their
    ''' contents reflect whatever ID the object had at that moment.
    ''' </summary>
    Private mOrders As SmartList(Of Order)
    Private mDeposits As SmartList(Of Deposit)
    Private mCheckAmount, mCreditAmount, mCashMachineAmount, mExtraAmount, mExtraAmountCash, mExtraAmountIntegrated As Decimal
    Private mSelviFenGroupID As Integer
    ''' <summary>
    ''' Selects which formula CorrectSalesCash uses; stored with the row.
    ''' </summary>
    Private mUseCalculatedValues As Boolean
    Private mAccountingJournalNo As Integer
    ''' <summary>
    ''' Nullable so GiftCardSales can compute its total once and keep it; Nothing means not yet
    ''' computed, and neither ClearMe nor FetchMe sets it back to Nothing.
    ''' </summary>
    Private mGiftCardSales As Decimal?
    Private mCashWithDrawals As SmartList(Of CashWithdrawal)
    ''' <summary>
    ''' Key read from the database; the Employee object in mEmployee is only created when the
    ''' Employee property is first read, and SaveMe passes both to IsNullIDDB.
    ''' </summary>
    Private mEmployeeID As Integer
    Private mEmployee As Employee
    Private mSelviFenGroup As SelviFenGroup
    ''' <summary>
    ''' Filled once from the payments of the loaded orders; later changes to Orders are not
    ''' reflected here.
    ''' </summary>
    Private mBankPayments As SmartList(Of CashPayment)
    Private mSelviFenLines As SmartList(Of SelviFenLine)
    Private mCurrencies As SmartList(Of SelviFenCurrency)
    Private mCashCounts As SmartList(Of SelviFenCashCount)
    ''' <summary>
    ''' Accumulated by ValidateMe; an empty string is what makes the object valid, and SaveMe
    ''' appends it to its error message.
    ''' </summary>
    Private mError As String

    Public Sub New()
        Init()
    End Sub

    ''' <summary>
    ''' An ID of 0, or a fetch that finds no row, falls back to Init, so a missing record gives a
    ''' fresh unsaved closing rather than an exception.
    ''' </summary>
    Public Sub New(ID As Integer)
        If ID = 0 OrElse Not Fetch("SelviFenID=" & ID) Then Init()
    End Sub


#Region "Properties"
    ''' <summary>
    ''' Employee who has ownership 
    ''' </summary>
    ''' <value>Employee ownership</value>
    ''' <returns>Employee</returns>
    <ALTALIOAttribute(PropertyType.ObjectBase, "", 100, "Medarbeider", True)> _
    Public ReadOnly Property Employee() As Employee
        Get
            ' Created lazily from the stored key; the IdChanged handler makes a later change of
            ' the employee's ID revalidate this closing and mark it changed.
            If mEmployee Is Nothing Then
                mEmployee = New Employee(mEmployeeID)
                AddHandler mEmployee.IdChanged, AddressOf ChildrenIdChanged
            End If
            Return mEmployee
        End Get
    End Property

    ''' <summary>
    ''' Time when the register is closed
    ''' </summary>
    ''' <value>time</value>
    ''' <returns>DateTime</returns>
    <ALTALIOAttribute(PropertyType.Standard, "g", 100, "Tidspunkt", True)> _
    Public ReadOnly Property DateTime() As DateTime
        Get
            Return mDateTime
        End Get
    End Property

    ''' <summary>
    ''' Posting date in accounting
    ''' </summary>
    ''' <value>Posting date</value>
    ''' <returns>Datetime</returns>
    ''' <remarks>When setting, this is just a default value when creating a posting. </remarks>
    <ALTALIOAttribute(PropertyType.Standard, "d", 100, "Posteringsdato")> _
    Public ReadOnly Property PostingDate() As DateTime
        Get
            Return mPostingDate
        End Get
    End Property

    ''' <summary>
    ''' Calculated or given number on cash specification when first reconcilation occurs
    ''' </summary>
    ''' <value>number on cash specification</value>
    ''' <returns>Integer</returns>
    <ALTALIOAttribute(PropertyType.Standard, "", 100, "Oppgjørs nr")> _
    Public ReadOnly Property CashSpecificationNo() As Integer
        Get
            Return mCashSpecificationNo
        End Get
    End Property

    ''' <summary>
    ''' The money returned to customers instead of coins
    ''' </summary>
    ''' <value>Money returned</value>
    ''' <returns>decimal</returns>
    <ALTALIOAttribute(PropertyType.Standard, "n", 100, "Veksel")> _
    Public ReadOnly Property Change() As Decimal
        Get
            Return mChange
        End Get
    End Property

    ''' <summary>
    ''' Total bank sales register had during a day
    ''' </summary>
    ''' <value>All bank sales</value>
    ''' <returns>decimal</returns>
    <ALTALIOAttribute(PropertyType.Standard, "n", 100, "Salg bank")> _
    Public ReadOnly Property SalesBank() As Decimal
        Get
            Return mSalesBank
        End Get
    End Property

    ''' <summary>
    ''' Total cash sale
    ''' </summary>
    ''' <value>Cash sales</value>
    ''' <returns>Decimal</returns>
    <ALTALIOAttribute(PropertyType.Standard, "n", 100, "Salg kontant")> _
    Public ReadOnly Property SalesCash() As Decimal
        Get
            Return mSalesCash
        End Get
    End Property


    ''' <summary>
    ''' The amount of cash that was counted
    ''' </summary>
    ''' <value>Counted cash</value>
    ''' <returns>Decimal</returns>
    <ALTALIOAttribute(PropertyType.Standard, "n", 100, "Opptalt", False, True, True)> _
    Public Property CountedCash() As Decimal
        Get
            Return mCountedCash
        End Get
        Set(ByVal value As Decimal)
            ' Notifications fire only when ChangeProperty reports a change; Difference is
            ' announced as well because it is computed from the counted cash.
            If ChangeProperty(mCountedCash, value) Then
                OnPropertyChange("CountedCash")
                OnPropertyChange("Difference")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Amount of coins that was removed from the cash machine
    ''' </summary>
    ''' <value>amount of coins</value>
    ''' <returns>decimal</returns>
    <ALTALIOAttribute(PropertyType.Standard, "n", 100, "Betalingsautomat")> _
    Public ReadOnly Property CashMachineAmount() As Decimal
        Get
            Return mCashMachineAmount
        End Get
    End Property

    ''' <summary>
    ''' Keeps the sale bank amount from each integrated credit card customer
    ''' </summary>
    <ALTALIOAttribute(PropertyType.SmartList, "", 120, "Kort spesifikasjoner", False, True, True)>
    Public ReadOnly Property SelviFenLines As SmartList(Of SelviFenLine)
        Get
            ' Card lines get three handlers: list edits refresh every bound property, IsChanged
            ' flips mark the closing changed, and validity changes rerun ValidateMe.
            If mSelviFenLines Is Nothing Then
                mSelviFenLines = New SmartList(Of SelviFenLine)(Me)
                AddHandler mSelviFenLines.ListChanged, AddressOf ListChanged
                AddHandler mSelviFenLines.IsChangedChanged, AddressOf LinesChangedChanged
                AddHandler mSelviFenLines.IsValidChanged, AddressOf LinesValidChanged
            End If
            Return mSelviFenLines
        End Get
    End Property

    ''' <summary>
    ''' Keeps the sale by currency
    ''' </summary>
    <ALTALIOAttribute(PropertyType.SmartList, "", 140, "Valuta spesifikasjoner", False, True, True)>
    Public ReadOnly Property Currencies As SmartList(Of SelviFenCurrency)
        Get
            ' Unlike the card lines and cash counts, this list gets no ListChanged handler, so
            ' adding or removing a currency line does not by itself raise a full property refresh.
            If mCurrencies Is Nothing Then
                mCurrencies = New SmartList(Of SelviFenCurrency)(Me)
                AddHandler mCurrencies.IsChangedChanged, AddressOf LinesChangedChanged
                AddHandler mCurrencies.IsValidChanged, AddressOf LinesValidChanged
            End If
            Return mCurrencies
        End Get
    End Property

    ''' <summary>
    ''' The orderlist that is included in a reconciliation
    ''' </summary>
    ''' <value>all orders</value>
    ''' <returns>SmartList(Of Order)</returns>
    <ALTALIOAttribute(PropertyType.SmartList, "", 80, "Ordre", True)> _
    Public Property Orders() As SmartList(Of Order)
        Get
            ' The filter uses the current mID; read before the first save it becomes "InvoiceNo=0
            ' and Ordertype=1". Ordertype 1 matches the orders GrabNewItems claims for this
            ' closing.
            If mOrders Is Nothing Then mOrders = New SmartList(Of Order)("InvoiceNo=" & mID & " and Ordertype=1")
            Return mOrders
        End Get
        Set(ByVal value As SmartList(Of Order))
            ' Replaces the list as given; no handlers are attached and BankPayments and
            ' GiftCardSales keep values built from the previous list.
            mOrders = value
        End Set
    End Property

    ''' <summary>
    ''' Text to print on the receipt 
    ''' </summary>
    ''' <value>Receipttext</value>
    ''' <returns>string</returns>
    <ALTALIOAttribute(PropertyType.Standard, "", 100, "Terminal utskrift")> _
    Public ReadOnly Property RecieptText() As String
        Get
            Return mRecieptText
        End Get
    End Property

    ''' <summary>
    ''' The amount that came from cashpayments with giftcard
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Standard, "n", 100, "Gavekort")> _
    Public ReadOnly Property GiftAmount() As Decimal
        Get
            Return mGiftAmount
        End Get
    End Property

    ''' <summary>
    ''' All reloads of combicards that was done
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Standard, "n", 100, "Påfylling el.gavekort")> _
    Public ReadOnly Property LoadEPurseCards() As Decimal
        Get
            Return mLoadEPurseCards
        End Get
    End Property


    ''' <summary>
    ''' Amount of giftcards returned from a cash payment with getcard
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Standard, "n", 100, "Tilgodelapp")> _
    Public ReadOnly Property ReturnAmount() As Decimal
        Get
            Return mReturnAmount
        End Get
    End Property


    ''' <summary>
    ''' Balance from last register.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Standard, "n", 100, "Forrige beholdning")> _
    Public ReadOnly Property Balance() As Decimal
        Get
            Return mBalance
        End Get
    End Property

    ''' <summary>
    ''' Recomputed on every read by summing the Amount of each card line.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Standard, "n", 100, "Sum betalingskort")> _
    Public ReadOnly Property SumLineAmounts() As Decimal
        Get
            Dim dAmount As Decimal
            ' Reading SelviFenLines here creates the list if it does not exist yet.
            For i As Integer = 0 To SelviFenLines.Count - 1
                dAmount += SelviFenLines(i).Amount
            Next
            Return dAmount
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Standard, "n", 100, "Sum valuta")> _
    Public ReadOnly Property SumCurrencies() As Decimal
        Get
            Dim dAmount As Decimal
            For i As Integer = 0 To Currencies.Count - 1
                dAmount += Currencies(i).Amount
            Next
            Return dAmount
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Standard, "n", 100, "Beregnet kontantendring")> _
    Public ReadOnly Property CorrectSalesCash() As Decimal
        Get
            'changed because non sales transactions are not used
            If mUseCalculatedValues Then
                Return mSalesCash + ExtraAmountTotal
            Else
                Return mSalesCash + mSalesBank - SumLineAmounts + ExtraAmountTotal
            End If
        End Get
    End Property
    ''' <summary>
    ''' Previous balance plus the corrected cash movement; continuing the example, a Balance of 2000
    ''' and CorrectSalesCash of 1250 give 3250.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Standard, "n", 100, "Beregnet beholdning")> _
    Public ReadOnly Property CalculatedNewBalance() As Decimal
        Get
            'changed because non sales transactions are not used
            Return mBalance + CorrectSalesCash
        End Get
    End Property

    ''' <summary>
    ''' Negative means less cash was counted than expected; with CountedCash 3200 and
    ''' CalculatedNewBalance 3250 the difference is -50.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Standard, "n", 100, "Differanse")> _
    Public ReadOnly Property Difference() As Decimal
        Get
            Return mCountedCash - CalculatedNewBalance
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Standard, "", 100, "Journalnr")> _
    Public ReadOnly Property AccountingJournalNo() As Integer
        Get
            Return mAccountingJournalNo
        End Get
    End Property

    ''' <summary>
    ''' The amount credit cards used to return giftcards
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Standard, "n", 100, "Utskrevne tilgodelapper")> _
    Public ReadOnly Property CreditAmount() As Decimal
        Get
            Return mCreditAmount
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Standard, "n", 100, "Avrunding")> _
    Public ReadOnly Property RoundingAmount() As Decimal
        Get
            Return mRoundingAmount
        End Get
    End Property

    ''' <summary>
    ''' Turnover across all payment kinds: withdrawals and currency amounts are added, deposits and
    ''' CreditAmount are subtracted. Example: SalesCash 1000, SalesBank 800, withdrawals 100,
    ''' deposits 200, all else zero gives 1700. Reading this loads CashWithDrawals and Deposits from
    ''' the database if they are not loaded yet.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Standard, "n", 100, "Omsetning")> _
    Public ReadOnly Property TotalCashSales() As Decimal
        Get
            Dim dCashWithdrawals, dDeposits, dCurrencies As Decimal
            For Each cw In CashWithDrawals
                dCashWithdrawals += cw.Amount
            Next
            For Each de In Deposits
                dDeposits += de.Amount
            Next

            For Each line As SelviFenCurrency In Currencies
                dCurrencies = dCurrencies + line.Amount
            Next
            Return mCashMachineAmount + mSalesCash + mSalesBank + mGiftAmount + mReturnAmount + mCheckAmount - mCreditAmount + mRoundingAmount + mSentToBooking + mMobile_mCash + dCashWithdrawals - dDeposits + dCurrencies + mLoadEPurseCards
        End Get
    End Property


    <ALTALIOAttribute(PropertyType.Standard, "n", 100, "Satt på rom")> _
    Public ReadOnly Property SentToBooking() As Decimal
        Get
            Return mSentToBooking
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Standard, "n", 100, "Mobilbetaling")> _
    Public ReadOnly Property Mobile_mCash() As Decimal
        Get
            Return mMobile_mCash
        End Get
    End Property

    ''' <summary>
    ''' Keeps the extra amount added to cash from credit card payments
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Standard, "n", 100, "Tips bank")> _
    Public Property ExtraAmount() As Decimal
        Get
            Return mExtraAmount
        End Get
        Set
            ' The tip total feeds CorrectSalesCash, CalculatedNewBalance and Difference, so each
            ' of them is announced along with the tip itself.
            If ChangeProperty(mExtraAmount, Value) Then
                OnPropertyChange("ExtraAmount")
                OnPropertyChange("CorrectSalesCash")
                OnPropertyChange("ExtraAmountTotal")
                OnPropertyChange("Difference")
                OnPropertyChange("CalculatedNewBalance")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Keeps the extra amount added to cash from cash payments
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Standard, "n", 100, "Tips kontanter")> _
    Public Property ExtraAmountCash() As Decimal
        Get
            Return mExtraAmountCash
        End Get
        Set
            ' Same chain of notifications as ExtraAmount, since cash tips also count in
            ' ExtraAmountTotal.
            If ChangeProperty(mExtraAmountCash, Value) Then
                OnPropertyChange("ExtraAmountCash")
                OnPropertyChange("CorrectSalesCash")
                OnPropertyChange("ExtraAmountTotal")
                OnPropertyChange("Difference")
                OnPropertyChange("CalculatedNewBalance")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Keeps the extra amount added to cash from integrated credit card payments
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Standard, "n", 100, "Tips andre enheter")> _
    Public ReadOnly Property ExtraAmountIntegrated() As Decimal
        Get
            Return mExtraAmountIntegrated
        End Get
    End Property

    ''' <summary>
    ''' Sum of the bank, cash and integrated tips; it is added once in both branches of
    ''' CorrectSalesCash.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Standard, "n", 100, "Tips totalt")> _
    Public ReadOnly Property ExtraAmountTotal() As Decimal
        Get
            Return mExtraAmount + mExtraAmountCash + mExtraAmountIntegrated
        End Get
    End Property

    ''' <summary>
    ''' Keeps track of which operations remove or add cash to the register
    ''' </summary>
    <ALTALIOAttribute(PropertyType.SmartList, "", 150, "Uttak/innskudd i kasse", True)> _
    Public Property CashWithDrawals() As SmartList(Of CashWithdrawal)
        Get
            ' Withdrawals are linked through the same InvoiceNo column as orders, but without an
            ' order type condition.
            If mCashWithDrawals Is Nothing Then mCashWithDrawals = New SmartList(Of CashWithdrawal)("InvoiceNo=" & mID)
            Return mCashWithDrawals
        End Get
        Set(ByVal value As SmartList(Of CashWithdrawal))
            mCashWithDrawals = value
        End Set
    End Property

    ''' <summary>
    ''' Computed once and cached in mGiftCardSales. When neither gift card article ID is configured
    ''' the result is 0 without touching the orders; otherwise each order line whose article matches
    ''' either configured ID adds its Amount. Example: two matching lines of 200 and 300 give 500.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Standard, "n", 100, "Salg gavekort")> _
    Public ReadOnly Property GiftCardSales() As Decimal
        Get
            If mGiftCardSales Is Nothing Then
                If Setup.SharedGiftCardArticleId <> 0 OrElse
                    Setup.SharedCentralizedGiftCardId <> 0 Then
                    mGiftCardSales = 0
                    ' Reading Orders here loads the order list if it was not loaded yet.
                    For Each o As Order In Orders
                        For Each ol As OrderLine In o.OrderLines
                            If ol.Article.ID = Setup.SharedGiftCardArticleId OrElse
                                ol.Article.ID = Setup.SharedCentralizedGiftCardId Then
                                mGiftCardSales += ol.Amount
                            End If
                        Next
                    Next
                Else
                    mGiftCardSales = 0
                End If
            End If
            Return mGiftCardSales
        End Get
    End Property

    ''' <summary>
    ''' Contains all the deposits used to reimburse the register with money
    ''' </summary>
    <ALTALIOAttribute(PropertyType.SmartList, "", 100, "Innbetalinger", True)> _
    Public Property Deposits() As SmartList(Of Deposit)
        Get
            ' Deposits link through a SelviFenID column, unlike orders and withdrawals which use
            ' InvoiceNo.
            If mDeposits Is Nothing Then mDeposits = New SmartList(Of Deposit)("SelviFenID=" & mID)
            Return mDeposits
        End Get
        Set(ByVal value As SmartList(Of Deposit))
            mDeposits = value
        End Set
    End Property


    ''' <summary>
    ''' Sum of the Amount of every loaded order, loading them first if needed.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Standard, "n", 70, "Sum ordre")> _
    Public ReadOnly Property SumOrders() As Decimal
        Get
            Dim dSum As Decimal
            For Each o As Order In Orders
                dSum = dSum + o.Amount
            Next
            Return dSum
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Standard, "", 70, "Antall ordre")> _
    Public ReadOnly Property CountOrders() As Integer
        Get
            Return Orders.Count()
        End Get
    End Property

    ''' <summary>
    ''' Other payments in checks (Fagforeningssjekker)
    ''' </summary>
    ''' <value>Check payments</value>
    ''' <returns>Decimal</returns>
    <ALTALIOAttribute(PropertyType.Standard, "n", 100, "Andre betalingsmåter")> _
    Public ReadOnly Property CheckAmount() As Decimal
        Get
            Return mCheckAmount
        End Get
    End Property

    ''' <summary>
    ''' Only UseCalculatedValues itself is announced here, although CorrectSalesCash,
    ''' CalculatedNewBalance and Difference depend on it.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Standard, "", 40, "Bruk kvitt.verdier")> _
    Public Property UseCalculatedValues() As Boolean
        Get
            Return mUseCalculatedValues
        End Get
        Set(ByVal value As Boolean)
            If ChangeProperty(mUseCalculatedValues, value) Then
                OnPropertyChange("UseCalculatedValues")
            End If
        End Set
    End Property


    <ALTALIOAttribute(PropertyType.ObjectBase, "", 110, "Dagsoppgjørsgruppe", True)>
    Public ReadOnly Property SelviFenGroup() As SelviFenGroup
        Get
            If mSelviFenGroup Is Nothing Then
                ' Taken from Cache by the stored group ID; the IdChanged handler revalidates and
                ' marks this closing changed when the group's ID changes.
                mSelviFenGroup = Cache(Of SelviFenGroup).GetID(mSelviFenGroupID)
                AddHandler mSelviFenGroup.IdChanged, AddressOf ChildrenIdChanged
            End If
            Return mSelviFenGroup
        End Get
    End Property

    ''' <summary>
    ''' Bank card payments not integrated with the register.(Manually count)
    ''' </summary>
    ''' <value>Payments not connected to register but an external credit card terminal</value>
    ''' <returns>SmartList(Of CashPayment)</returns>
    <ALTALIOAttribute(PropertyType.SmartList, "", 130, "Bankkort betalinger", True)> _
    Public ReadOnly Property BankPayments() As SmartList(Of CashPayment)
        Get
            ' Collects, once, every payment of every order whose CashPaymentType is zero or
            ' greater; payments with a negative type are left out.
            If mBankPayments Is Nothing Then
                mBankPayments = New SmartList(Of CashPayment)
                For Each o As Order In Orders
                    For Each c As CashPayment In o.CashPayments
                        If c.CashPaymentType >= 0 Then
                            mBankPayments.Add(c)
                        End If
                    Next
                Next
            End If
            Return mBankPayments
        End Get
    End Property

    ''' <summary>
    ''' Wired the same way as SelviFenLines, so editing a counted denomination refreshes bound
    ''' properties and marks the closing changed.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.SmartList, "", 120, "Opptalte valører", False, True, True)>
    Public ReadOnly Property CashCounts As SmartList(Of SelviFenCashCount)
        Get
            If mCashCounts Is Nothing Then
                mCashCounts = New SmartList(Of SelviFenCashCount)(Me)
                AddHandler mCashCounts.ListChanged, AddressOf ListChanged
                AddHandler mCashCounts.IsChangedChanged, AddressOf LinesChangedChanged
                AddHandler mCashCounts.IsValidChanged, AddressOf LinesValidChanged
            End If
            Return mCashCounts
        End Get
    End Property

    ''' <summary>
    ''' Free text comment by user. Allowed to be edited
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Standard, "", 100, "Kommentar")> _
    Public Property Comment() As String
        Get
            Return mComment
        End Get
        Set
            If ChangeProperty(mComment, Value) Then
                OnPropertyChange("Comment")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Set datetime. Only allowed action when creating object
    ''' </summary>
    ''' <param name="value"></param>
    Public Sub SetDateTime(ByVal value As DateTime)
        If ChangeProperty(mDateTime, value) Then OnPropertyChange("DateTime")
    End Sub


    ''' <summary>
    ''' Posting date is stored separately from DateTime; FetchMe falls back to DateTime when the
    ''' column is null.
    ''' </summary>
    Public Sub SetPostingDate(ByVal value As DateTime)
        If ChangeProperty(mPostingDate, value) Then OnPropertyChange("PostingDate")
    End Sub


    ''' <summary>
    ''' Set cash specification. Only allowed action when creating object
    ''' </summary>
    ''' <param name="value"></param>
    Public Sub SetCashSpecificationNo(ByVal value As Integer)
        If ChangeProperty(mCashSpecificationNo, value) Then OnPropertyChange("CashSpecificationNo")
    End Sub

    ''' <summary>
    ''' Set change amount. Only allowed action when creating object
    ''' </summary>
    ''' <param name="value"></param>
    Public Sub SetChange(ByVal value As Decimal)
        If ChangeProperty(mChange, value) Then OnPropertyChange("Change")
    End Sub

    ''' <summary>
    ''' Set SalesBank amount. Only allowed action when creating object
    ''' </summary>
    ''' <param name="value"></param>
    Public Sub SetSalesBank(ByVal value As Decimal)
        ' Only SalesBank is announced, although CorrectSalesCash and Difference are computed from
        ' it when UseCalculatedValues is False.
        If ChangeProperty(mSalesBank, value) Then
            OnPropertyChange("SalesBank")
        End If
    End Sub


    ''' <summary>
    ''' Set ExtraAmountIntegrated amount. Only allowed action when creating object
    ''' </summary>
    ''' <param name="value"></param>
    Public Sub SetExtraAmountIntegrated(ByVal value As Decimal)
        ' Integrated tips count in ExtraAmountTotal, so the same derived values as for the
        ' editable tips are announced.
        If ChangeProperty(mExtraAmountIntegrated, value) Then
            OnPropertyChange("ExtraAmountIntegrated")
            OnPropertyChange("CorrectSalesCash")
            OnPropertyChange("ExtraAmountTotal")
            OnPropertyChange("Difference")
            OnPropertyChange("CalculatedNewBalance")
        End If
    End Sub

    ''' <summary>
    ''' Set SalesCash amount. Only allowed action when creating object
    ''' </summary>
    ''' <param name="value"></param>
    Public Sub SetSalesCash(ByVal value As Decimal)
        ' Only SalesCash is announced; derived values read it again on their next access.
        If ChangeProperty(mSalesCash, value) Then
            OnPropertyChange("SalesCash")
        End If
    End Sub

    ''' <summary>
    ''' Set CashMachineAmount amount. Only allowed action when creating object
    ''' </summary>
    ''' <param name="value"></param>
    Public Sub SetCashMachineAmount(ByVal value As Decimal)
        If ChangeProperty(mCashMachineAmount, value) Then
            OnPropertyChange("CashMachineAmount")
        End If
    End Sub

    ''' <summary>
    ''' Set receipt text. Only allowed action when creating object
    ''' </summary>
    ''' <param name="value"></param>
    Public Sub SetRecieptText(ByVal value As String)
        If ChangeProperty(mRecieptText, value) Then
            OnPropertyChange("RecieptText")
        End If
    End Sub


    ''' <summary>
    ''' Set GiftAmount amount. Only allowed action when creating object
    ''' </summary>
    ''' <param name="value"></param>
    Public Sub SetGiftAmount(ByVal value As Decimal)
        If ChangeProperty(mGiftAmount, value) Then
            OnPropertyChange("GiftAmount")
        End If
    End Sub

    ''' <summary>
    ''' Set Reload of prepaid cards amount. Only allowed action when creating object
    ''' </summary>
    ''' <param name="value"></param>
    Public Sub SetLoadEPurseCards(ByVal value As Decimal)
        If ChangeProperty(mLoadEPurseCards, value) Then
            OnPropertyChange("LoadEPurseCards")
        End If
    End Sub

    ''' <summary>
    ''' Set ReturnAmount amount. Only allowed action when creating object
    ''' </summary>
    ''' <param name="value"></param>
    Public Sub SetReturnAmount(ByVal value As Decimal)
        If ChangeProperty(mReturnAmount, value) Then
            OnPropertyChange("ReturnAmount")
        End If
    End Sub


    ''' <summary>
    ''' Set Balance amount. Only allowed action when creating object
    ''' </summary>
    ''' <param name="value"></param>
    Public Sub SetBalance(ByVal value As Decimal)
        ' The previous balance is the starting point of CalculatedNewBalance, but only Balance is
        ' announced here.
        If ChangeProperty(mBalance, value) Then
            OnPropertyChange("Balance")
        End If
    End Sub

    ''' <summary>
    ''' Set accounting journal id. Only allowed action when creating object
    ''' </summary>
    ''' <param name="value"></param>
    Public Sub SetAccountingJournalNo(ByVal value As Integer)
        If ChangeProperty(mAccountingJournalNo, value) Then
            OnPropertyChange("AccountingJournalNo")
        End If
    End Sub

    ''' <summary>
    ''' Set amount used by customers to return giftcards. Only allowed action when creating object
    ''' </summary>
    ''' <param name="value"></param>
    Public Sub SetCreditAmount(ByVal value As Decimal)
        If ChangeProperty(mCreditAmount, value) Then
            OnPropertyChange("CreditAmount")
        End If
    End Sub

    ''' <summary>
    ''' Set rounding amount. Only allowed action when creating object
    ''' </summary>
    ''' <param name="value"></param>
    Public Sub SetRoundingAmount(ByVal value As Decimal)
        If ChangeProperty(mRoundingAmount, value) Then
            OnPropertyChange("RoundingAmount")
        End If
    End Sub

    ''' <summary>
    ''' Set SentToBooking amount. Only allowed action when creating object
    ''' </summary>
    ''' <param name="value"></param>
    Public Sub SetSentToBooking(ByVal value As Decimal)
        If ChangeProperty(mSentToBooking, value) Then
            OnPropertyChange("SentToBooking")
        End If
    End Sub

    ''' <summary>
    ''' Set Mobile_mCash amount. Only allowed action when creating object
    ''' </summary>
    ''' <param name="value"></param>
    Public Sub SetMobile_mCash(ByVal value As Decimal)
        If ChangeProperty(mMobile_mCash, value) Then
            OnPropertyChange("Mobile_mCash")
        End If
    End Sub

    ''' <summary>
    ''' Set CheckAmount amount. Only allowed action when creating object
    ''' </summary>
    ''' <param name="value"></param>
    Public Sub SetCheckAmount(ByVal value As Decimal)
        If ChangeProperty(mCheckAmount, value) Then
            OnPropertyChange("CheckAmount")
        End If
    End Sub

#End Region

#Region "Methods"


#Region "Overrided methods"

    ''' <summary>
    ''' Resets every stored amount to its default (Nothing gives 0 or False), dates to the current
    ''' time and text to empty. Lists that were already loaded are cleared in place, so their
    ''' handlers stay attached. mEmployeeID, mEmployee, mCurrencies and the cached gift card total
    ''' are not touched.
    ''' </summary>
    Protected Overrides Sub ClearMe()
        mChange = Nothing
        mSalesBank = Nothing
        mLoadEPurseCards = Nothing
        mSalesCash = Nothing
        mCountedCash = Nothing
        mBalance = Nothing
        mGiftAmount = Nothing
        mReturnAmount = Nothing
        mCashSpecificationNo = Nothing
        mCheckAmount = Nothing
        mCreditAmount = Nothing
        mCashMachineAmount = Nothing
        mSelviFenGroupID = Nothing
        mUseCalculatedValues = Nothing
        mAccountingJournalNo = Nothing
        mRoundingAmount = Nothing
        mSentToBooking = Nothing
        mMobile_mCash = Nothing
        mExtraAmount = Nothing
        mExtraAmountCash = Nothing
        mExtraAmountIntegrated = Nothing
        mRecieptText = String.Empty
        mComment = String.Empty
        mDateTime = Now
        mPostingDate = Now
        If Not mOrders Is Nothing Then mOrders.Clear()
        If Not mBankPayments Is Nothing Then mBankPayments.Clear()
        If Not mSelviFenGroup Is Nothing Then mSelviFenGroup.Clear()
        If Not mDeposits Is Nothing Then mDeposits.Clear()
        If Not mCashWithDrawals Is Nothing Then mCashWithDrawals.Clear()
        If Not mSelviFenLines Is Nothing Then mSelviFenLines.Clear()
        If Not mCashCounts Is Nothing Then mCashCounts.Clear()
        ' Validity is recomputed for the cleared state, which depends on whether an employee ID
        ' remains.
        ValidateMe()
    End Sub

    ''' <summary>
    ''' The three child lists are marked deleted and accepted before the SelviFens row itself is
    ''' deleted, so the parent delete runs last. Reading the list properties here loads any list not
    ''' yet loaded.
    ''' </summary>
    Protected Overrides Sub DeleteMe()
        SelviFenLines.MarkItemsDeleted()
        SelviFenLines.AcceptChanges()
        CashCounts.MarkItemsDeleted()
        CashCounts.AcceptChanges()
        Currencies.MarkItemsDeleted()
        Currencies.AcceptChanges()
        ' Uses the shared connection; the Finally block closes it whether or not the delete
        ' succeeds.
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand

        SqlCmd.Parameters.AddWithValue("SelviFenID", mID)
        SqlCmd.CommandText = "Delete from SelviFens where SelviFenID=@SelviFenID"

        Try
            SqlCmd.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            ' SQL Server reports a constraint conflict as error 547; it becomes a WarningException
            ' with a localized message naming the table taken from the error text. Every other SQL
            ' error is rethrown unchanged.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, String.Empty, Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub

    ''' <summary>
    ''' A caller can pass an open reader positioned before a row; when none is passed a command is
    ''' built here. Columns are read by ordinal, so the order of the select list must match indexes
    ''' 0 to 27 below.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
            SqlCmd.CommandText = "Select SelviFenID, Change, SalesBank, SalesCash, CountedCash, ReceiptText, " _
            & "Balance, GiftAmount, ReturnAmount, CashSpecificationNo, DateTime, EmployeeID, CreditAmount, " _
            & "AccountingJournalNo, RoundingAmount, Postingdate, CheckAmount, UseCalculatedValues, " _
            & "SelviFenGroupID, LoadEPurseCards, CashMachineAmount, RowVersion, SentToBooking, " _
            & "Mobile_mCash, Comment, ExtraAmount, ExtraAmountCash, ExtraAmountIntegrated" _
            & " from SelviFens"
            ' The filter is appended as written, for example "SelviFenID=5" from the
            ' constructor.
            If Filter <> "" Then SqlCmd.CommandText += " where " & Filter
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            ' CloseConnection makes closing the reader also close the shared connection.
            SqlReader = SqlCmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        ' Only the next row is consumed; with a filter matching several rows, the others stay
        ' unread.
        If SqlReader.Read() Then
            mID = SqlReader.Item(0)
            mChange = ObjectBase.IsNull(SqlReader.Item(1), 0D)
            mSalesBank = ObjectBase.IsNull(SqlReader.Item(2), 0D)
            mSalesCash = ObjectBase.IsNull(SqlReader.Item(3), 0D)
            mCountedCash = ObjectBase.IsNull(SqlReader.Item(4), 0D)
            mRecieptText = ObjectBase.IsNull(SqlReader.Item(5), String.Empty)
            mBalance = ObjectBase.IsNull(SqlReader.Item(6), 0D)
            mGiftAmount = ObjectBase.IsNull(SqlReader.Item(7), 0D)
            mReturnAmount = ObjectBase.IsNull(SqlReader.Item(8), 0D)
            mCashSpecificationNo = ObjectBase.IsNull(SqlReader.Item(9), 0)
            mDateTime = ObjectBase.IsNull(SqlReader.Item(10), Now)
            mEmployeeID = ObjectBase.IsNull(SqlReader.Item(11), 0)
            mCreditAmount = ObjectBase.IsNull(SqlReader.Item(12), 0D)
            mAccountingJournalNo = ObjectBase.IsNull(SqlReader.Item(13), 0)
            mRoundingAmount = ObjectBase.IsNull(SqlReader.Item(14), 0D)
            ' A null posting date falls back to the row's DateTime, which is why mDateTime is read
            ' first.
            mPostingDate = ObjectBase.IsNull(SqlReader.Item(15), mDateTime)
            mCheckAmount = ObjectBase.IsNull(SqlReader.Item(16), 0D)
            mUseCalculatedValues = ObjectBase.IsNull(SqlReader.Item(17), False)
            mSelviFenGroupID = ObjectBase.IsNull(SqlReader.Item(18), 0)
            mLoadEPurseCards = ObjectBase.IsNull(SqlReader.Item(19), 0.0)
            mCashMachineAmount = ObjectBase.IsNull(SqlReader.Item(20), 0D)
            mRowVersion = SqlReader.Item(21)
            mSentToBooking = ObjectBase.IsNull(SqlReader.Item(22), 0D)
            mMobile_mCash = ObjectBase.IsNull(SqlReader.Item(23), 0D)
            mComment = ObjectBase.IsNull(SqlReader.Item(24), String.Empty)
            ' The two editable tip columns are checked for DBNull explicitly and read as 0 when
            ' empty.
            If SqlReader.IsDBNull(25) Then
                mExtraAmount = 0
            Else
                mExtraAmount = SqlReader.GetDecimal(25)
            End If
            If SqlReader.IsDBNull(26) Then
                mExtraAmountCash = 0
            Else
                mExtraAmountCash = SqlReader.GetDecimal(26)
            End If
            mExtraAmountIntegrated = SqlReader.GetDecimal(27)

            ' When CloseReader is False the reader is left open for the caller that supplied it.
            If CloseReader Then SqlReader.Close()
            ' Only child lists that already exist are refilled; lists never accessed are loaded on
            ' their first read instead.
            If Not mSelviFenLines Is Nothing Then
                mSelviFenLines.Fill(Me)
            End If
            If Not mCurrencies Is Nothing Then
                mCurrencies.Fill(Me)
            End If
            ' The existing Employee object gets the new ID rather than being replaced, so its
            ' IdChanged handler stays attached.
            If Not Me.mEmployee Is Nothing Then Me.mEmployee.ID = mEmployeeID
            ' The group is replaced by a fresh lookup in the cache; the new object is not wired to
            ' ChildrenIdChanged.
            If Not Me.mSelviFenGroup Is Nothing Then Me.mSelviFenGroup = Cache(Of SelviFenGroup).GetID(mSelviFenGroupID)
            If Not Me.mCashCounts Is Nothing Then
                mCashCounts.Fill(Me)
            End If
            ' State is reset to Original and unchanged before validation and notifications, so
            ' listeners see the loaded values as unmodified.
            SetObjectState(IObjectBase.ObjectStateEnum.Original)
            SetIsChanged(False)
            ValidateMe()
            OnIdChanged()
            ' An empty property name is the usual way to tell bound views that every property may
            ' have changed.
            OnPropertyChange(String.Empty)
            Return True
        Else
            ' No row found: the reader is closed and False is returned, which makes the ID
            ' constructor fall back to Init.
            SqlReader.Close()
            Return False
        End If
    End Function

    ''' <summary>
    ''' Defaults for a new closing: empty texts and both dates set to now; numeric fields keep their
    ''' zero defaults.
    ''' </summary>
    Protected Overrides Sub InitMe()
        mRecieptText = String.Empty
        mComment = String.Empty
        mDateTime = Now
        mPostingDate = Now
        ValidateMe()
    End Sub

    Protected Overrides Sub SaveMe()
        ' IsValid reflects the last ValidateMe run; an invalid closing is not written and the
        ' error text is returned in a WarningException.
        If IsValid Then
            Dim SqlCmd As System.Data.SqlClient.SqlCommand = SqlCon.CreateCommand
            SqlCmd.Parameters.AddWithValue("Change", mChange)
            SqlCmd.Parameters.AddWithValue("SalesBank", mSalesBank)
            SqlCmd.Parameters.AddWithValue("SalesCash", mSalesCash)
            SqlCmd.Parameters.AddWithValue("CountedCash", mCountedCash)
            ' Right keeps the last 2000 characters; a 2500-character receipt text is saved as
            ' characters 501 to 2500.
            SqlCmd.Parameters.AddWithValue("ReceiptText", Right(mRecieptText, 2000))
            SqlCmd.Parameters.AddWithValue("Balance", mBalance)
            SqlCmd.Parameters.AddWithValue("GiftAmount", mGiftAmount)
            SqlCmd.Parameters.AddWithValue("ReturnAmount", mReturnAmount)
            SqlCmd.Parameters.AddWithValue("CashSpecificationNo", mCashSpecificationNo)
            SqlCmd.Parameters.AddWithValue("DateTime", mDateTime)
            SqlCmd.Parameters.AddWithValue("EmployeeID", IsNullIDDB(mEmployee, mEmployeeID))
            SqlCmd.Parameters.AddWithValue("CreditAmount", mCreditAmount)
            SqlCmd.Parameters.AddWithValue("AccountingJournalNo", mAccountingJournalNo)
            SqlCmd.Parameters.AddWithValue("RoundingAmount", mRoundingAmount)
            SqlCmd.Parameters.AddWithValue("PostingDate", mPostingDate)
            SqlCmd.Parameters.AddWithValue("CheckAmount", mCheckAmount)
            SqlCmd.Parameters.AddWithValue("UseCalculatedValues", mUseCalculatedValues)
            SqlCmd.Parameters.AddWithValue("SelviFenGroupID", IsNullIDDB(mSelviFenGroup, mSelviFenGroupID))
            SqlCmd.Parameters.AddWithValue("LoadEPurseCards", mLoadEPurseCards)
            SqlCmd.Parameters.AddWithValue("CashMachineAmount", mCashMachineAmount)
            SqlCmd.Parameters.AddWithValue("SentToBooking", mSentToBooking)
            SqlCmd.Parameters.AddWithValue("Mobile_mCash", mMobile_mCash)
            SqlCmd.Parameters.AddWithValue("Comment", mComment)
            SqlCmd.Parameters.AddWithValue("ExtraAmount", mExtraAmount)
            SqlCmd.Parameters.AddWithValue("ExtraAmountCash", mExtraAmountCash)
            SqlCmd.Parameters.AddWithValue("ExtraAmountIntegrated", mExtraAmountIntegrated)
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            ' An ID of 0 means no row exists yet, so an insert is used; OUTPUT returns the new
            ' identity and row version in one round trip.
            If mID = 0 Then
                SqlCmd.CommandText = "Insert into SelviFens (Change, SalesBank, SalesCash, CountedCash, " _
                & "ReceiptText, Balance, GiftAmount, ReturnAmount, CashSpecificationNo, DateTime, " _
                & "EmployeeID, CreditAmount, AccountingJournalNo, RoundingAmount, PostingDate, " _
                & "CheckAmount, UseCalculatedValues, SelviFenGroupID, LoadEPurseCards, " _
                & "CashMachineAmount, SentToBooking, Mobile_mCash, Comment, " _
                & "ExtraAmount, ExtraAmountCash, ExtraAmountIntegrated) " _
                & "output inserted.SelviFenID, inserted.RowVersion values " _
                & "(@Change, @SalesBank, @SalesCash, @CountedCash, " _
                & "@ReceiptText, @Balance, @GiftAmount, @ReturnAmount, @CashSpecificationNo, @DateTime, " _
                & "@EmployeeID, @CreditAmount, @AccountingJournalNo, @RoundingAmount, @PostingDate, " _
                & "@CheckAmount, @UseCalculatedValues, @SelviFenGroupID, @LoadEPurseCards, " _
                & "@CashMachineAmount, @SentToBooking, @Mobile_mCash, @Comment, " _
                & "@ExtraAmount, @ExtraAmountCash, @ExtraAmountIntegrated)"

                Using SqlRead As SqlClient.SqlDataReader = SqlCmd.ExecuteReader
                    SqlRead.Read()
                    ' The new ID is set through ChangeProperty and OnIdChanged is raised so
                    ' listeners learn the key that lists filtered on the ID depend on.
                    ChangeProperty(mID, SqlRead.GetInt32(0))
                    mRowVersion = SqlRead.Item(1)
                End Using
                OnIdChanged()
            Else
                ' The update matches both ID and RowVersion; if another save changed the row since
                ' it was read, no row matches, OUTPUT returns nothing and ExecuteScalar gives
                ' Nothing.
                SqlCmd.Parameters.AddWithValue("SelviFenID", mID)
                SqlCmd.Parameters.AddWithValue("RowVersion", mRowVersion)
                SqlCmd.CommandText = "Update SelviFens set Change=@Change, SalesBank=@SalesBank, " _
                & "SalesCash=@SalesCash, CountedCash=@CountedCash, ReceiptText=@ReceiptText, " _
                & "Balance=@Balance, GiftAmount=@GiftAmount, ReturnAmount=@ReturnAmount, CashSpecificationNo=@CashSpecificationNo, " _
                & "DateTime=@DateTime, EmployeeID=@EmployeeID, CreditAmount=@CreditAmount, AccountingJournalNo=@AccountingJournalNo, " _
                & "RoundingAmount=@RoundingAmount, PostingDate=@PostingDate, CheckAmount=@CheckAmount, UseCalculatedValues=@UseCalculatedValues, " _
                & "SelviFenGroupID=@SelviFenGroupID, LoadEPurseCards=@LoadEPurseCards, CashMachineAmount=@CashMachineAmount, " _
                & "SentToBooking=@SentToBooking, Mobile_mCash=@Mobile_mCash, Comment=@Comment, ExtraAmount=@ExtraAmount, " _
                & "ExtraAmountCash=@ExtraAmountCash, ExtraAmountIntegrated=@ExtraAmountIntegrated " _
                & "output inserted.RowVersion where SelviFenID=@SelviFenID and RowVersion=@RowVersion"

                Dim o As Object = SqlCmd.ExecuteScalar
                ' The connection is closed before throwing because the exception skips the Close
                ' further down.
                If o Is Nothing Then
                    SqlCon.Close()
                    Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_ChangedByOtherUser, GetClassName))
                End If

                ' The new row version is kept so the next update matches the row as it is now.
                mRowVersion = o

            End If
            SqlCon.Close()
            ' Child lists are accepted only after the parent row is written, so for a new closing
            ' mID is already set; lists never loaded are skipped.
            If Not mSelviFenLines Is Nothing Then
                mSelviFenLines.AcceptChanges()
            End If
            If Not mCurrencies Is Nothing Then
                mCurrencies.AcceptChanges()
            End If
            If Not mCashCounts Is Nothing Then
                mCashCounts.AcceptChanges()
            End If
        Else
            ' The localized message is followed by the accumulated validation text.
            Throw New WarningException("Oppgjøret er ikke gyldig" & mError)
        End If

    End Sub

#End Region
    '''<summary>
    ''' Rule to check before save
    ''' </summary>
    Protected Sub ValidateMe()
        ' Rebuilds the error text from scratch on each call, so an error cleared in one check
        ' disappears on the next run.
        mError = ""
        ' An employee is present if either the stored key or the loaded Employee object has a
        ' non-zero ID.
        If mEmployeeID = 0 AndAlso (Me.mEmployee Is Nothing OrElse Me.mEmployee.ID = 0) Then
            mError = "Du må angi medarbeider"
        End If

        If Not mSelviFenLines Is Nothing AndAlso Not mSelviFenLines.IsValid Then
            ' Child errors are appended after a line break, so a missing employee plus invalid
            ' card lines gives two lines of text.
            mError += vbCrLf & "Noe er galt med kort spesifikasjonene"
        End If

        If Not mCurrencies Is Nothing AndAlso Not mCurrencies.IsValid Then
            mError += vbCrLf & "Noe er galt med valuta spesifikasjonene"
        End If

        ' SetIsValid is called on each run, which lets SaveMe and GrabNewItems rely on the current
        ' state.
        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub

    Protected Sub ListChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ListChangedEventArgs)
        ' ListChangedType values up to ItemChanged are Reset, ItemAdded, ItemDeleted, ItemMoved
        ' and ItemChanged; property descriptor changes are ignored.
        If e.ListChangedType <= ListChangedType.ItemChanged Then
            OnPropertyChange(String.Empty)
            SetObjectState(IObjectBase.ObjectStateEnum.ChildChanged)
        End If
    End Sub

    ''' <summary>
    '''  Marks the object changed when a SmartList is changed
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Protected Sub LinesChangedChanged(ByVal sender As Object, ByVal e As IsChangedChangedEventArgs)
        ' The closing is marked changed whatever the new IsChanged value of the list is, so a list
        ' returning to unchanged still leaves the parent changed.
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.ChildChanged)
    End Sub
    ''' <summary>
    ''' Revalidates when the validity of a SmartList changes
    ''' </summary>
    ''' <param name="sedner"></param>
    ''' <param name="e"></param>
    Protected Sub LinesValidChanged(ByVal sedner As Object, ByVal e As IsValidChangedEventArgs)
        ' A child list's validity feeds into ValidateMe, so the parent's IsValid follows its
        ' lists.
        ValidateMe()
    End Sub

    ''' <summary>
    ''' Check whether an object changed its ID
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Protected Sub ChildrenIdChanged(ByVal sender As Object, ByVal e As IdChangedEventArgs)
        ' Revalidates because the employee check reads the child's ID, then marks the closing
        ' changed so the new reference is saved.
        ValidateMe()
        SetIsChanged(True)
        OnPropertyChange(String.Empty)
    End Sub

    Public ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' Per-column errors are not reported; only the whole-object message from Error is used.
    ''' </summary>
    Public ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            Return String.Empty
        End Get
    End Property


    ''' <summary>
    ''' Each child of the three lists is copied before the base copy; reading the list properties
    ''' loads any list that was not loaded yet.
    ''' </summary>
    Public Overrides Sub MakeCopy()
        For Each dtl As SelviFenLine In SelviFenLines
            dtl.MakeCopy()
        Next
        For Each dtc As SelviFenCurrency In Currencies
            dtc.MakeCopy()
        Next
        For Each dtc As SelviFenCashCount In CashCounts
            dtc.MakeCopy()
        Next
        MyBase.MakeCopy()
    End Sub


    ''' <summary>
    ''' Finds the latest earlier closing in the same group, or among ungrouped closings when there
    ''' is no group, excluding this closing itself. Returns Nothing when no earlier closing exists.
    ''' </summary>
    Public Function GetLastSelviFenDateTime() As DateTime?
        Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
        ' The group ID comes from the loaded group object or the stored key, as decided by
        ' ISNullID.
        Dim dtgID As Integer = ISNullID(mSelviFenGroup, mSelviFenGroupID)
        If dtgID > 0 Then
            SqlCmd.CommandText = "Select max(DateTime) from SelviFens where datetime<@DateTime and SelviFenGroupId=@SelvifenGroupId and selvifenid<>@id"
            SqlCmd.Parameters.AddWithValue("SelviFenGroupId", dtgID)
        Else
            SqlCmd.CommandText = "Select max(DateTime) from SelviFens where datetime<@DateTime and SelviFenGroupId is null and selvifenid<>@id"
        End If
        ' Seconds are dropped from the cutoff: for a closing at 14:37:52 the cutoff is 14:37:00,
        ' so another closing at 14:37:10 does not count as earlier.
        SqlCmd.Parameters.AddWithValue("DateTime", New DateTime(mDateTime.Year, mDateTime.Month, mDateTime.Day, mDateTime.Hour, mDateTime.Minute, 0))
        SqlCmd.Parameters.AddWithValue("Id", mID)
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Dim o As Object = SqlCmd.ExecuteScalar
        SqlCon.Close()
        ' MAX over no rows gives DBNull, which becomes Nothing here; otherwise the boxed DateTime
        ' converts to the nullable result.
        If o Is DBNull.Value Then Return Nothing
        Return o

    End Function

    ''' <summary>
    ''' Same query without an instance: the time is passed as given and the group is always compared
    ''' with equality, which never matches a NULL group column.
    ''' </summary>
    Public Shared Function GetLastSelviFenDateTime(ByVal dt As DateTime, ByVal id As Integer, ByVal dtgId As Integer) As DateTime?
        Using SqlCon As New SqlClient.SqlConnection(Database.CurrentDatabase)
            Using SqlCmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("Select max(DateTime) from SelviFens where datetime<@DateTime and SelviFenGroupId=@DtgId and selvifenid<>@id", SqlCon)
                SqlCmd.Parameters.AddWithValue("DateTime", dt)
                SqlCmd.Parameters.AddWithValue("DtgId", dtgId)
                SqlCmd.Parameters.AddWithValue("id", id)
                SqlCon.Open()
                Dim o As Object = SqlCmd.ExecuteScalar
                If o Is DBNull.Value Then Return Nothing
                Return o
            End Using
        End Using
    End Function
    ''' <summary>
    ''' Returns the highest positive cash specification number among closings not yet given a
    ''' journal number and posted before the end of the given day, or Nothing if there is none.
    ''' </summary>
    Public Shared Function GetLastCashSpecificationNo(ByVal dt As DateTime) As Integer?
        Using sqlcon As New SqlClient.SqlConnection(Database.CurrentDatabase)
            Using sqlcmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("Select max(CashSpecificationNo) from SelviFens where CashSpecificationNo>0 And accountingjournalno=0 And postingdate<@DateTime", sqlcon)
                ' The cutoff is midnight after dt, so every closing posted on dt's day counts; dt
                ' at 15:00 on day D gives a cutoff at the start of day D+1.
                sqlcmd.Parameters.AddWithValue("DateTime", dt.AddDays(1).Date)
                sqlcon.Open()
                Dim o As Object = sqlcmd.ExecuteScalar
                If o Is DBNull.Value Then Return Nothing
                Return o
            End Using
        End Using

    End Function

    ''' <summary>
    ''' Claims every unclaimed order of type 1, cash withdrawal and deposit in this closing's group
    ''' (or with no group when it has none). An unsaved closing is saved first so its ID can be
    ''' written into those rows, and an invalid one throws instead.
    ''' </summary>
    Public Sub GrabNewItems()
        If mCashSpecificationNo = 0 Then
            If mID = 0 Then
                If Not mIsValid Then
                    Throw New WarningException("Kan ikke tilordre ordre til et ugyldig dagsoppgjør" & vbCrLf & "(" & mError & ")")
                Else
                    Save()
                End If
            End If
            Using SqlCon As New SqlClient.SqlConnection(Database.CurrentDatabase)
                Using SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
                    ' Reading SelviFenGroup loads the group from the cache; an ID of 0 means the
                    ' ungrouped branch below is used.
                    If Me.SelviFenGroup.ID > 0 Then
                        ' Three statements run in one batch; only the orders update has an OUTPUT
                        ' clause, so every row the reader returns is an order.
                        SqlCmd.CommandText = "update orders set InvoiceNo=@id output inserted.OrderID, deleted.rowversion, inserted.RowVersion where (InvoiceNo is null or InvoiceNo=0) And OrderType=1 and SelviFenGroupID=@SelviFenGroupID;" _
                                             & "update cashwithdrawals set InvoiceNo=@id where (InvoiceNo is null or InvoiceNo=0) and SelviFenGroupID=@SelviFenGroupID;" _
                                             & "update deposits set SelviFenID=@id where SelviFenID is null and SelviFenGroupID=@SelviFenGroupID"
                        SqlCmd.Parameters.AddWithValue("SelviFenGroupID", Me.SelviFenGroup.ID)
                    Else
                        SqlCmd.CommandText = "update orders set invoiceno=@id output inserted.OrderID, deleted.rowversion, inserted.RowVersion where (InvoiceNo is null or InvoiceNo=0) And OrderType=1 and SelviFenGroupID is null;" _
                                             & "update cashwithdrawals set InvoiceNo=@id where (InvoiceNo is null or InvoiceNo=0) and SelviFenGroupID is null;" _
                                             & "update deposits set SelviFenID=@id where SelviFenID is null and SelviFenGroupID is null"
                    End If
                    ' mID is non-zero here because an unsaved closing was saved above.
                    SqlCmd.Parameters.AddWithValue("Id", mID)
                    SqlCon.Open()
                    Using SqlRead As SqlClient.SqlDataReader = SqlCmd.ExecuteReader
                        While SqlRead.Read
                            ' Each claimed order's ID with its row version before and after the
                            ' update is passed to ObjectVerification.Update.
                            ObjectVerification.Update(ObjectVerification.ObjectType.Order, SqlRead.GetInt32(0), SqlRead.GetValue(1), SqlRead.GetValue(2))
                        End While
                    End Using
                End Using
            End Using
            ' Only an already loaded order list is refilled; CashWithDrawals, Deposits,
            ' BankPayments and GiftCardSales keep what they held before the claim.
            If Not mOrders Is Nothing Then
                mOrders.Fill("InvoiceNo=" & mID & " and Ordertype=1")
            End If
        Else
            Throw New WarningException("Kan ikke tilordre ordre til et godkjent dagsoppgjør")
        End If

    End Sub

    ''' <summary>
    ''' Uses the same criteria as GrabNewItems to report whether anything is waiting to be claimed;
    ''' returns False at once for an unsaved closing.
    ''' </summary>
    Public Function HasNewItems() As Boolean
        If mID = 0 Then Return False
        Using SqlCon As New SqlClient.SqlConnection(Database.CurrentDatabase)
            Dim SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
            If Me.SelviFenGroup.ID = 0 Then
                ' The IF EXISTS chain stops at the first table with a match and returns 1, or 0
                ' when all three are empty.
                SqlCmd.CommandText = "if exists (select * from orders where OrderType=1 and (InvoiceNo is null or InvoiceNo=0) and SelviFenGroupID is null) select 1 " & _
                " else if exists (select * from cashwithdrawals where (InvoiceNo is null or InvoiceNo=0) and SelviFenGroupID is null) select 1" & _
                " else if exists (select * from deposits where SelviFenID is null and SelviFenGroupID is null) select 1 " & _
                " else select 0"
            Else
                SqlCmd.CommandText = "if exists (select * from orders where OrderType=1 and (InvoiceNo is null or InvoiceNo=0) and SelviFenGroupID=@SelviFenGroupID) select 1 else " & _
                " if exists (select * from cashwithdrawals where (InvoiceNo is null or InvoiceNo=0) and SelviFenGroupID=@SelviFenGroupID) select 1" & _
                " else if exists (select * from deposits where SelviFenID is null and SelviFenGroupID=@SelviFenGroupID) select 1 " & _
                " else select 0"
                SqlCmd.Parameters.AddWithValue("SelviFenGroupID", Me.SelviFenGroup.ID)
            End If
            SqlCon.Open()
            ' ExecuteScalar returns an Object; the comparison relies on Visual Basic converting it
            ' to a number at run time.
            If SqlCmd.ExecuteScalar > 0 Then
                SqlCon.Close()
                Return True
            End If
            SqlCon.Close()
            Return False
        End Using
    End Function

    ''' <summary>
    ''' Reports whether any order of type 0 belongs to the given group. A group ID of 0 returns
    ''' False without a query.
    ''' </summary>
    Public Shared Function HasParkedOrders(ByVal DtgId As Object) As Boolean
        If DtgId = 0 Then Return False
        Using con As New SqlClient.SqlConnection(Database.CurrentDatabase)
            Using cmd As New System.Data.SqlClient.SqlCommand("if exists (select 1 from orders where OrderType=0 and SelviFenGroupID=@DtgId) select 1 else select 0", con)
                cmd.Parameters.AddWithValue("DtgId", DtgId)
                con.Open()
                ' The query returns 1 or 0, so anything other than 1 falls through to False.
                If cmd.ExecuteScalar = 1 Then Return True
                Return False
            End Using
        End Using
    End Function


    ''' <summary>
    ''' Resets the sql connection of this object and its lines
    ''' </summary>
    Public Overrides Sub ResetSqlConnection()
        ' Each child line, currency and cash count is reset before the base object; reading the
        ' list properties loads any list not yet loaded.
        For Each dtl As SelviFenLine In SelviFenLines
            dtl.ResetSqlConnection()
        Next
        For Each dtl As SelviFenCurrency In Currencies
            dtl.ResetSqlConnection()
        Next
        For Each dtl As SelviFenCashCount In CashCounts
            dtl.ResetSqlConnection()
        Next
        MyBase.ResetSqlConnection()
    End Sub

#End Region
End Class
