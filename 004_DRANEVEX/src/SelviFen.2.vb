' Holds one till settlement row from the SelviFens table and exposes its amounts, derived totals
' and related lists to data-bound views. The record is loaded and saved through SqlClient, with a
' RowVersion check on update. Stored amounts change through the Set methods or a few editable
' properties, and each one raises notifications for itself and for any total built from it. Card
' lines, currencies and cash counts are created lazily and wired to handlers that re-validate the
' record and flag it changed. Orders, withdrawals and deposits are lazy lists filtered on this
' record's ID, and GrabNewItems writes that ID into unassigned rows, so a new record is saved
' first.
Imports System.ComponentModel
Imports PELLANOR
<ALTALIOClassAttribute("DateTime,Employee.Name,CountedCash", "DateTime")> _
Public Class SelviFen
    Inherits ObjectBase
    Implements IDataErrorInfo

    Private mComment As String
    ''' <summary>
    ''' Filled once by BankPayments from the loaded orders' CashPayments. It is emptied by ClearMe.
    ''' </summary>
    Private mBankPayments As SmartList(Of CashPayment)
    Private mSelviFenGroupID As Integer
    ''' <summary>
    ''' Taken from Cache(Of SelviFenGroup) by mSelviFenGroupID on first access; until then only the
    ''' stored ID is known.
    ''' </summary>
    Private mSelviFenGroup As SelviFenGroup
    ''' <summary>
    ''' Chooses between the two formulas in CorrectSalesCash and is persisted in the
    ''' UseCalculatedValues column.
    ''' </summary>
    Private mUseCalculatedValues As Boolean
    Private mDeposits As SmartList(Of Deposit)
    Private mCashWithDrawals As SmartList(Of CashWithdrawal)
    Private mOrders As SmartList(Of Order)
    Private mPostingDate As Date
    ''' <summary>
    ''' Nothing means not yet computed; GiftCardSales fills it on first read and returns the stored
    ''' value afterwards.
    ''' </summary>
    Private mGiftCardSales As Decimal?
    Private mRoundingAmount As Decimal
    Private mSentToBooking As Decimal
    Private mMobile_mCash As Decimal
    Private mExtraAmount As Decimal
    Private mExtraAmountCash As Decimal
    Private mExtraAmountIntegrated As Decimal
    Private mLoadEPurseCards As Decimal
    Private mAccountingJournalNo As Integer
    Private mCreditAmount As Decimal
    ''' <summary>
    ''' Created lazily from mEmployeeID; ValidateMe checks both, and SaveMe passes both to
    ''' IsNullIDDB.
    ''' </summary>
    Private mEmployee As Employee
    Private mEmployeeID As Integer
    Private mDateTime As Date
    Private mCashSpecificationNo As Integer
    Private mRecieptText As String
    Private mBalance As Decimal
    Private mChange As Decimal
    Private mSalesBank As Decimal
    Private mSalesCash As Decimal
    Private mCountedCash As Decimal
    Private mCashMachineAmount As Decimal
    Private mGiftAmount As Decimal
    Private mCheckAmount As Decimal
    Private mReturnAmount As Decimal
    Private mSelviFenLines As SmartList(Of SelviFenLine)
    Private mCashCounts As SmartList(Of SelviFenCashCount)
    Private mCurrencies As SmartList(Of SelviFenCurrency)
    ''' <summary>
    ''' Newline-separated validation messages rebuilt by ValidateMe; an empty string means the
    ''' record is valid.
    ''' </summary>
    Private mError As String

#Region "Constructor"
    ''' <summary>
    ''' Creates a new, unsaved record through Init, with empty texts and the current time for both
    ''' dates.
    ''' </summary>
    Public Sub New()
        MyBase.Init()
    End Sub
    ''' <summary>
    ''' Loads the row whose SelviFenID equals ID through Fetch. When ID is 0 or no row matches, the
    ''' object is initialised as a new record instead, so the caller gets a usable object either
    ''' way.
    ''' </summary>
    Public Sub New(ByVal ID As Integer)
        If ID = 0 OrElse Not Fetch("SelviFenID=" & ID) Then
            MyBase.Init()
        End If
    End Sub
#End Region

#Region "Members"
    <ALTALIOAttribute(PropertyType.Propertyobject, "", 100, "Medarbeider", True)> _
    Public ReadOnly Property Employee() As Employee
        Get
            ' Built on first access from mEmployeeID. The IdChanged handler makes a change of
            ' employee re-run validation and flag the record as changed.
            If mEmployee Is Nothing Then
                mEmployee = New Employee(mEmployeeID)
                AddHandler mEmployee.IdChanged, AddressOf ChildrenIdChanged
            End If
            Return mEmployee
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.String, "g", 100, "Tidspunkt", True)> _
Public ReadOnly Property DateTime() As Date
        Get
            Return mDateTime
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.String, "d", 100, "Posteringsdato")> _
    Public ReadOnly Property PostingDate() As Date
        Get
            Return mPostingDate
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.String, "", 100, "Oppgjørs nr")> _
    Public ReadOnly Property CashSpecificationNo() As Integer
        Get
            Return mCashSpecificationNo
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.String, "n", 100, "Veksel")> _
Public ReadOnly Property Change() As Decimal
        Get
            Return mChange
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.String, "n", 100, "Salg bank")> _
Public ReadOnly Property SalesBank() As Decimal
        Get
            Return mSalesBank
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.String, "n", 100, "Salg kontant")> _
Public ReadOnly Property SalesCash() As Decimal
        Get
            Return mSalesCash
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.String, "n", 100, "Opptalt", False, True, True)> _
    Public Property CountedCash() As Decimal
        Get
            Return mCountedCash
        End Get
        Set(ByVal Value As Decimal)
            ' Difference is derived from mCountedCash, so its notification is raised too and bound
            ' displays refresh the difference as the count changes.
            If ChangeProperty(mCountedCash, Value) Then
                OnPropertyChange("CountedCash")
                OnPropertyChange("Difference")
            End If
        End Set
    End Property
    <ALTALIOAttribute(PropertyType.String, "n", 100, "Betalingsautomat")> _
Public ReadOnly Property CashMachineAmount() As Decimal
        Get
            Return mCashMachineAmount
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.List, "", 120, "Kort spesifikasjoner", False, True, True)> _
    Public ReadOnly Property SelviFenLines() As SmartList(Of SelviFenLine)
        Get
            ' Created on first access with this object as owner. ListChanged, IsChangedChanged and
            ' IsValidChanged all feed back into the parent's change state and validation.
            If mSelviFenLines Is Nothing Then
                mSelviFenLines = New SmartList(Of SelviFenLine)(Me)
                AddHandler mSelviFenLines.ListChanged, AddressOf ListChanged
                AddHandler mSelviFenLines.IsChangedChanged, AddressOf LinesChangedChanged
                AddHandler mSelviFenLines.IsValidChanged, AddressOf LinesValidChanged
            End If
            Return mSelviFenLines
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.List, "", 140, "Valuta spesifikasjoner", False, True, True)> _
Public ReadOnly Property Currencies() As SmartList(Of SelviFenCurrency)
        Get
            ' Unlike SelviFenLines and CashCounts, no ListChanged handler is attached, so changes
            ' reach the parent only through IsChangedChanged and IsValidChanged.
            If mCurrencies Is Nothing Then
                mCurrencies = New SmartList(Of SelviFenCurrency)(Me)
                AddHandler mCurrencies.IsChangedChanged, AddressOf LinesChangedChanged
                AddHandler mCurrencies.IsValidChanged, AddressOf LinesValidChanged
            End If
            Return mCurrencies
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.List, "", 80, "Ordre", True)> _
Public Property Orders() As SmartList(Of Order)
        Get
            ' Orders belong to this record when their InvoiceNo equals its ID and their Ordertype
            ' is 1. For an unsaved record mID is 0, so the filter reads InvoiceNo=0, which
            ' GrabNewItems treats as unassigned.
            If mOrders Is Nothing Then
                mOrders = New SmartList(Of Order)("InvoiceNo=" & mID & " and Ordertype=1")
            End If
            Return mOrders
        End Get
        Set(ByVal value As SmartList(Of Order))
            ' Replaces the list as a whole; GiftCardSales and BankPayments values already computed
            ' from the earlier list are kept.
            mOrders = value
        End Set
    End Property
    <ALTALIOAttribute(PropertyType.String, "", 100, "Terminal utskrift")> _
Public ReadOnly Property RecieptText() As String
        Get
            Return mRecieptText
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.String, "n", 100, "Gavekort")> _
Public ReadOnly Property GiftAmount() As Decimal
        Get
            Return mGiftAmount
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.String, "n", 100, "Påfylling el.gavekort")> _
Public ReadOnly Property LoadEPurseCards() As Decimal
        Get
            Return mLoadEPurseCards
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.String, "n", 100, "Tilgodelapp")> _
Public ReadOnly Property ReturnAmount() As Decimal
        Get
            Return mReturnAmount
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.String, "n", 100, "Forrige beholdning")> _
Public ReadOnly Property Balance() As Decimal
        Get
            Return mBalance
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.String, "n", 100, "Sum betalingskort")> _
Public ReadOnly Property SumLineAmounts() As Decimal
        Get
            ' Sums Amount over the card lines; an empty list gives 0, and reading this creates the
            ' list if needed.
            Dim Sum As Decimal
            For i As Integer = 0 To SelviFenLines.Count - 1
                Sum += SelviFenLines(i).Amount
            Next
            Return Sum
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.String, "n", 100, "Sum valuta")> _
Public ReadOnly Property SumCurrencies() As Decimal
        Get
            Dim Sum As Decimal
            For i As Integer = 0 To Currencies.Count - 1
                Sum += Currencies(i).Amount
            Next
            Return Sum
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.String, "n", 100, "Beregnet kontantendring")> _
Public ReadOnly Property CorrectSalesCash() As Decimal
        Get
            If mUseCalculatedValues Then
                Return mSalesCash + ExtraAmountTotal
            Else
                Return mSalesCash + mSalesBank - SumLineAmounts + ExtraAmountTotal
            End If
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.String, "n", 100, "Beregnet beholdning")> _
Public ReadOnly Property CalculatedNewBalance() As Decimal
        Get
            ' Previous balance plus the corrected cash change; for example, Balance 200 with
            ' CorrectSalesCash 1080 gives 1280.
            Return mBalance + CorrectSalesCash
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.String, "n", 100, "Differanse")> _
Public ReadOnly Property Difference() As Decimal
        Get
            ' Positive when more cash was counted than expected: CountedCash 1300 against a
            ' calculated 1280 gives 20, and 1250 gives -30.
            Return mCountedCash - CalculatedNewBalance
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.String, "", 100, "Journalnr")> _
Public ReadOnly Property AccountingJournalNo() As Integer
        Get
            Return mAccountingJournalNo
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.String, "n", 100, "Utskrevne tilgodelapper")> _
Public ReadOnly Property CreditAmount() As Decimal
        Get
            Return mCreditAmount
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.String, "n", 100, "Avrunding")> _
Public ReadOnly Property RoundingAmount() As Decimal
        Get
            Return mRoundingAmount
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.String, "n", 100, "Omsetning")> _
Public ReadOnly Property TotalCashSales() As Decimal
        Get
            ' S totals withdrawals, D deposits and V currency amounts. Withdrawals and currencies
            ' are added and deposits subtracted, on top of the listed stored amounts, with
            ' CreditAmount subtracted. Reading this loads the withdrawal, deposit and currency
            ' lists if they are not loaded yet.
            Dim S, D, V As Decimal
            For Each wd As CashWithdrawal In CashWithDrawals
                S += wd.Amount
            Next
            For Each dep As Deposit In Deposits
                D += dep.Amount
            Next
            For Each c As SelviFenCurrency In Currencies
                V += c.Amount
            Next
            Return mCashMachineAmount + mSalesCash + mSalesBank + mGiftAmount + mReturnAmount + mCheckAmount - mCreditAmount + mRoundingAmount + mSentToBooking + mMobile_mCash + S - D + V + mLoadEPurseCards
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.String, "n", 100, "Satt på rom")> _
Public ReadOnly Property SentToBooking() As Decimal
        Get
            Return mSentToBooking
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.String, "n", 100, "Mobilbetaling")> _
Public ReadOnly Property Mobile_mCash() As Decimal
        Get
            Return mMobile_mCash
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.String, "n", 100, "Tips bank")> _
Public Property ExtraAmount() As Decimal
        Get
            Return mExtraAmount
        End Get
        Set(ByVal value As Decimal)
            ' ExtraAmount feeds ExtraAmountTotal, which in turn feeds CorrectSalesCash,
            ' CalculatedNewBalance and Difference, so each of those is notified as well.
            If ChangeProperty(mExtraAmount, value) Then
                OnPropertyChange("ExtraAmount")
                OnPropertyChange("CorrectSalesCash")
                OnPropertyChange("ExtraAmountTotal")
                OnPropertyChange("Difference")
                OnPropertyChange("CalculatedNewBalance")
            End If
        End Set
    End Property
    <ALTALIOAttribute(PropertyType.String, "n", 100, "Tips kontanter")> _
Public Property ExtraAmountCash() As Decimal
        Get
            Return mExtraAmountCash
        End Get
        Set(ByVal value As Decimal)
            ' Uses the same notification chain as ExtraAmount, since cash tips are part of
            ' ExtraAmountTotal.
            If ChangeProperty(mExtraAmountCash, value) Then
                OnPropertyChange("ExtraAmountCash")
                OnPropertyChange("CorrectSalesCash")
                OnPropertyChange("ExtraAmountTotal")
                OnPropertyChange("Difference")
                OnPropertyChange("CalculatedNewBalance")
            End If
        End Set
    End Property
    <ALTALIOAttribute(PropertyType.String, "n", 100, "Tips andre enheter")> _
    Public ReadOnly Property ExtraAmountIntegrated() As Decimal
        Get
            Return mExtraAmountIntegrated
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.String, "n", 100, "Tips totalt")> _
Public ReadOnly Property ExtraAmountTotal() As Decimal
        Get
            ' Bank, cash and integrated tips added together, for example 20 + 10 + 0 = 30. This is
            ' the tip total used by CorrectSalesCash.
            Return mExtraAmount + mExtraAmountCash + mExtraAmountIntegrated
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.List, "", 150, "Uttak/innskudd i kasse", True)> _
Public Property CashWithDrawals() As SmartList(Of CashWithdrawal)
        Get
            If mCashWithDrawals Is Nothing Then
                ' Withdrawals link through InvoiceNo like orders, but without an order-type
                ' condition.
                mCashWithDrawals = New SmartList(Of CashWithdrawal)("InvoiceNo=" & mID)
            End If
            Return mCashWithDrawals
        End Get
        Set(ByVal Value As SmartList(Of CashWithdrawal))
            mCashWithDrawals = Value
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.String, "n", 100, "Salg gavekort")> _
Public ReadOnly Property GiftCardSales() As Decimal
        Get
            ' Computed once on first read and kept in the nullable field; later reads return the
            ' stored value.
            If mGiftCardSales Is Nothing Then
                ' When neither gift card article ID is configured, the total is 0 and no orders
                ' are loaded. Otherwise each order line whose article matches either ID adds its
                ' Amount.
                If Setup.SharedGiftCardArticleId <> 0 OrElse Setup.SharedCentralizedGiftCardId <> 0 Then
                    Dim Sum As Decimal = 0.0
                    For Each o As Order In Orders
                        For Each ol As OrderLine In o.OrderLines
                            If ol.Article.ID = Setup.SharedGiftCardArticleId OrElse ol.Article.ID = Setup.SharedCentralizedGiftCardId Then
                                Sum += ol.Amount
                            End If
                        Next
                    Next
                    mGiftCardSales = Sum
                Else
                    mGiftCardSales = 0
                End If
            End If
            Return mGiftCardSales
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.List, "", 100, "Innbetalinger", True)> _
    Public Property Deposits() As SmartList(Of Deposit)
        Get
            If mDeposits Is Nothing Then
                ' Deposits link through SelviFenID, not InvoiceNo.
                mDeposits = New SmartList(Of Deposit)("SelviFenID=" & mID)
            End If
            Return mDeposits
        End Get
        Set(ByVal value As SmartList(Of Deposit))
            mDeposits = value
        End Set
    End Property
    <ALTALIOAttribute(PropertyType.String, "n", 70, "Sum ordre")> _
Public ReadOnly Property SumOrders() As Decimal
        Get
            Dim Sum As Decimal = 0
            ' Loads Orders on first use; with no orders the sum is 0.
            For Each o As Order In Orders
                Sum += o.Amount
            Next
            Return Sum
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.String, "", 70, "Antall ordre")> _
Public ReadOnly Property CountOrders() As Integer
        Get
            Return Orders.Count
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.String, "n", 100, "Sjekk/remisse")> _
Public ReadOnly Property CheckAmount() As Decimal
        Get
            Return mCheckAmount
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.String, "", 40, "Bruk kvitt.verdier")> _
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
    <ALTALIOAttribute(PropertyType.Propertyobject, "", 110, "Dagsoppgjørsgruppe", True)> _
   Public ReadOnly Property SelviFenGroup() As SelviFenGroup
        Get
            ' Loaded from the shared cache by mSelviFenGroupID on first access and hooked to
            ' IdChanged in the same way as Employee.
            If mSelviFenGroup Is Nothing Then
                mSelviFenGroup = Cache(Of SelviFenGroup).GetID(mSelviFenGroupID)
                AddHandler mSelviFenGroup.IdChanged, AddressOf ChildrenIdChanged
            End If
            Return mSelviFenGroup
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.List, "", 130, "Bankkort betalinger", True)> _
    Public ReadOnly Property BankPayments() As SmartList(Of CashPayment)
        Get
            ' Collected once from the orders' CashPayments, keeping payments whose CashPaymentType
            ' is zero or positive and leaving out negative types. The list is not rebuilt when
            ' Orders changes later.
            If mBankPayments Is Nothing Then
                mBankPayments = New SmartList(Of CashPayment)
                For Each Ordr As Order In Me.Orders
                    For Each C As CashPayment In Ordr.CashPayments
                        If Not (C.CashPaymentType < 0) Then
                            mBankPayments.Add(C)
                        End If
                    Next
                Next
            End If
            Return mBankPayments
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.List, "", 120, "Opptalte valører", False, True, True)> _
   Public ReadOnly Property CashCounts() As SmartList(Of SelviFenCashCount)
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


#End Region

#Region " Public methods "
    <ALTALIOAttribute(PropertyType.String, "", 100, "Kommentar")> _
Public Property Comment() As String
        Get
            Return mComment
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mComment, value) Then
                OnPropertyChange("Comment")
            End If
        End Set
    End Property
    ''' <summary>
    ''' The read-only properties are changed through these Set methods. Each raises its notification
    ''' only when ChangeProperty reports a change.
    ''' </summary>
    Public Sub SetDateTime(ByVal value As Date)
        If ChangeProperty(mDateTime, value) Then OnPropertyChange("DateTime")
    End Sub
    Public Sub SetPostingDate(ByVal value As Date)
        If ChangeProperty(mPostingDate, value) Then OnPropertyChange("PostingDate")
    End Sub
    Public Sub SetCashSpecificationNo(ByVal value As Integer)
        If ChangeProperty(mCashSpecificationNo, value) Then OnPropertyChange("CashSpecificationNo")
    End Sub
    Public Sub SetChange(ByVal value As Decimal)
        If ChangeProperty(mChange, value) Then OnPropertyChange("Change")
    End Sub
    Public Sub SetSalesBank(ByVal value As Decimal)
        If ChangeProperty(mSalesBank, value) Then OnPropertyChange("SalesBank")
    End Sub
    ''' <summary>
    ''' Integrated tips feed ExtraAmountTotal, so the same derived totals are notified as for the
    ''' ExtraAmount setter.
    ''' </summary>
    Public Sub SetExtraAmountIntegrated(ByVal value As Decimal)
        If ChangeProperty(mExtraAmountIntegrated, value) Then
            OnPropertyChange("ExtraAmountIntegrated")
            OnPropertyChange("CorrectSalesCash")
            OnPropertyChange("ExtraAmountTotal")
            OnPropertyChange("Difference")
            OnPropertyChange("CalculatedNewBalance")
        End If
    End Sub
    Public Sub SetSalesCash(ByVal value As Decimal)
        If ChangeProperty(mSalesCash, value) Then OnPropertyChange("SalesCash")
    End Sub
    Public Sub SetCashMachineAmount(ByVal value As Decimal)
        If ChangeProperty(mCashMachineAmount, value) Then OnPropertyChange("CashMachineAmount")
    End Sub
    Public Sub SetRecieptText(ByVal value As String)
        If ChangeProperty(mRecieptText, value) Then OnPropertyChange("RecieptText")
    End Sub
    Public Sub SetGiftAmount(ByVal value As Decimal)
        If ChangeProperty(mGiftAmount, value) Then OnPropertyChange("GiftAmount")
    End Sub
    Public Sub SetLoadEPurseCards(ByVal value As Decimal)
        If ChangeProperty(mLoadEPurseCards, value) Then OnPropertyChange("LoadEPurseCards")
    End Sub
    Public Sub SetReturnAmount(ByVal value As Decimal)
        If ChangeProperty(mReturnAmount, value) Then OnPropertyChange("ReturnAmount")
    End Sub
    Public Sub SetBalance(ByVal value As Decimal)
        If ChangeProperty(mBalance, value) Then OnPropertyChange("Balance")
    End Sub
    Public Sub SetAccountingJournalNo(ByVal value As Integer)
        If ChangeProperty(mAccountingJournalNo, value) Then OnPropertyChange("AccountingJournalNo")
    End Sub
    Public Sub SetCreditAmount(ByVal value As Decimal)
        If ChangeProperty(mCreditAmount, value) Then OnPropertyChange("CreditAmount")
    End Sub
    Public Sub SetRoundingAmount(ByVal value As Decimal)
        If ChangeProperty(mRoundingAmount, value) Then OnPropertyChange("RoundingAmount")
    End Sub
    Public Sub SetSentToBooking(ByVal value As Decimal)
        If ChangeProperty(mSentToBooking, value) Then OnPropertyChange("SentToBooking")
    End Sub
    Public Sub SetMobile_mCash(ByVal value As Decimal)
        If ChangeProperty(mMobile_mCash, value) Then OnPropertyChange("Mobile_mCash")
    End Sub
    Public Sub SetCheckAmount(ByVal value As Decimal)
        If ChangeProperty(mCheckAmount, value) Then OnPropertyChange("CheckAmount")
    End Sub
#End Region

#Region " Protected methods "
    ''' <summary>
    ''' Resets amounts, flags and numbers to zero, texts to empty and both dates to the current
    ''' time. Lists that were already created are emptied; lists not yet created stay unset.
    ''' </summary>
    Protected Overrides Sub ClearMe()
        mChange = 0
        mSalesBank = 0
        mLoadEPurseCards = 0
        mSalesCash = 0
        mCountedCash = 0
        mBalance = 0
        mGiftAmount = 0
        mReturnAmount = 0
        mCashSpecificationNo = 0
        mCheckAmount = 0
        mCreditAmount = 0
        mCashMachineAmount = 0
        mSelviFenGroupID = 0
        mUseCalculatedValues = False
        mAccountingJournalNo = 0
        mRoundingAmount = 0
        mSentToBooking = 0
        mMobile_mCash = 0
        mExtraAmount = 0
        mExtraAmountCash = 0
        mExtraAmountIntegrated = 0
        mRecieptText = String.Empty
        mComment = String.Empty
        mDateTime = Now
        mPostingDate = Now
        If mOrders IsNot Nothing Then mOrders.Clear()
        If mBankPayments IsNot Nothing Then mBankPayments.Clear()
        If mSelviFenGroup IsNot Nothing Then mSelviFenGroup.Clear()
        If mDeposits IsNot Nothing Then mDeposits.Clear()
        If mCashWithDrawals IsNot Nothing Then mCashWithDrawals.Clear()
        If mSelviFenLines IsNot Nothing Then mSelviFenLines.Clear()
        If mCashCounts IsNot Nothing Then mCashCounts.Clear()
        ' Re-validation sets IsValid to match the cleared state.
        ValidateMe()
    End Sub
    Protected Overrides Sub DeleteMe()
        ' Each child list gets MarkItemsDeleted and then AcceptChanges before the parent row is
        ' deleted. Reading these properties creates empty lists when none were loaded.
        SelviFenLines.MarkItemsDeleted()
        SelviFenLines.AcceptChanges()
        CashCounts.MarkItemsDeleted()
        CashCounts.AcceptChanges()
        Currencies.MarkItemsDeleted()
        Currencies.AcceptChanges()
        ' The connection is opened only if it is closed, and the Finally block closes it again
        ' whatever the outcome.
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Dim SqlCom As SqlClient.SqlCommand = SqlCon.CreateCommand
        SqlCom.Parameters.AddWithValue("SelviFenID", mID)
        SqlCom.CommandText = "Delete from SelviFens " & _
          "where SelviFenID=@SelviFenID"
        Try
            SqlCom.ExecuteNonQuery()
        Catch e As SqlClient.SqlException
            ' SQL Server error 547 is a constraint conflict. It becomes a WarningException naming
            ' the referencing table, taken from the error message; other SQL errors are rethrown
            ' unchanged.
            If e.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, _
                  String.Empty, PELLANOR.Database.GetTableNameFromError(e.Message)))
            Else
                Throw
            End If
        Finally
            SqlCon.Close()
        End Try
    End Sub
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        ' With no reader passed in, the query selects the columns in a fixed order. The ordinals
        ' read below depend on that order, so a new column must be added in the same position in
        ' both places.
        If SqlReader Is Nothing Then
            Dim SqlCom As SqlClient.SqlCommand = SqlCon.CreateCommand
            SqlCom.CommandText = "Select SelviFenID, Change, SalesBank, SalesCash, CountedCash, ReceiptText, Balance, " & _
              "GiftAmount, ReturnAmount, CashSpecificationNo, DateTime, EmployeeID, CreditAmount, AccountingJournalNo, " & _
              "RoundingAmount, Postingdate, CheckAmount, UseCalculatedValues, SelviFenGroupID, LoadEPurseCards, " & _
              "CashMachineAmount, RowVersion, SentToBooking, Mobile_mCash, Comment, ExtraAmount, ExtraAmountCash, ExtraAmountIntegrated " & _
              "from SelviFens"
            ' Filter is appended after WHERE as SQL text; for example, the ID constructor passes
            ' "SelviFenID=" followed by the ID.
            If Filter <> "" Then
                SqlCom.CommandText &= " where " & Filter
            End If
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            ' CloseConnection makes closing the reader close SqlCon as well.
            SqlReader = SqlCom.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        ' Applies only the row at the reader's current position. When no row is left, the reader
        ' is closed and False is returned.
        If SqlReader.Read Then
            mID = SqlReader(0)
            mChange = IsNull(SqlReader(1), 0)
            mSalesBank = IsNull(SqlReader(2), 0)
            mSalesCash = IsNull(SqlReader(3), 0)
            mCountedCash = IsNull(SqlReader(4), 0)
            mRecieptText = IsNull(SqlReader(5), String.Empty)
            mBalance = IsNull(SqlReader(6), 0)
            mGiftAmount = IsNull(SqlReader(7), 0)
            mReturnAmount = IsNull(SqlReader(8), 0)
            mCashSpecificationNo = IsNull(SqlReader(9), 0)
            ' A NULL DateTime falls back to the current time.
            mDateTime = IsNull(SqlReader(10), Now)
            mEmployeeID = IsNull(SqlReader(11), 0)
            mCreditAmount = IsNull(SqlReader(12), 0)
            mAccountingJournalNo = IsNull(SqlReader(13), 0)
            mRoundingAmount = IsNull(SqlReader(14), 0)
            ' A NULL posting date takes the DateTime just read at ordinal 10, which is why
            ' mDateTime is assigned before this line.
            mPostingDate = IsNull(SqlReader(15), mDateTime)
            mCheckAmount = IsNull(SqlReader(16), 0)
            mUseCalculatedValues = IsNull(SqlReader(17), False)
            mSelviFenGroupID = IsNull(SqlReader(18), 0)
            mLoadEPurseCards = IsNull(SqlReader(19), 0)
            mCashMachineAmount = IsNull(SqlReader(20), 0)
            ' Kept for the RowVersion match in the UPDATE in SaveMe.
            mRowVersion = SqlReader(21)
            mSentToBooking = IsNull(SqlReader(22), 0)
            mMobile_mCash = IsNull(SqlReader(23), 0)
            mComment = IsNull(SqlReader(24), String.Empty)
            ' A NULL in either tip column becomes 0.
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

            ' When CloseReader is False the reader stays open, so a caller stepping through
            ' several rows can keep using it.
            If CloseReader Then SqlReader.Close()

            ' Only child objects that were already created are refreshed here; the others load
            ' lazily on first access using the new values.
            If mSelviFenLines IsNot Nothing Then mSelviFenLines.Fill(Me)
            If mCurrencies IsNot Nothing Then mCurrencies.Fill(Me)
            ' The existing Employee object is given the new ID rather than replaced, so its
            ' IdChanged handler stays attached.
            If mEmployee IsNot Nothing Then mEmployee.ID = mEmployeeID
            If mSelviFenGroup IsNot Nothing Then mSelviFenGroup = Cache(Of SelviFenGroup).GetID(mSelviFenGroupID)
            If mCashCounts IsNot Nothing Then mCashCounts.Fill(Me)
            ' After all fields and children are loaded, the record is marked existing and
            ' unchanged and re-validated. The ID and property-change events are then raised so
            ' bound views refresh.
            SetObjectState(IObjectBase.ObjectStateEnum.Existing)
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
        ' A new record gets empty texts and the current time for both dates, while numbers keep
        ' their zero defaults. Validation then fails until an employee is set, because both
        ' mEmployeeID and mEmployee are empty.
        mRecieptText = String.Empty
        mComment = String.Empty
        mDateTime = Now
        mPostingDate = Now
        ValidateMe()
    End Sub
    Protected Overrides Sub SaveMe()
        ' An invalid record is not written; the Else branch throws a WarningException carrying
        ' mError instead.
        If IsValid Then
            Dim SqlCom As SqlClient.SqlCommand = SqlCon.CreateCommand
            SqlCom.Parameters.AddWithValue("Change", mChange)
            SqlCom.Parameters.AddWithValue("SalesBank", mSalesBank)
            SqlCom.Parameters.AddWithValue("SalesCash", mSalesCash)
            SqlCom.Parameters.AddWithValue("CountedCash", mCountedCash)
            ' Right keeps the last 2000 characters of the terminal text, so a 2500-character text
            ' loses its first 500.
            SqlCom.Parameters.AddWithValue("ReceiptText", Right(mRecieptText, 2000))
            SqlCom.Parameters.AddWithValue("Balance", mBalance)
            SqlCom.Parameters.AddWithValue("GiftAmount", mGiftAmount)
            SqlCom.Parameters.AddWithValue("ReturnAmount", mReturnAmount)
            SqlCom.Parameters.AddWithValue("CashSpecificationNo", mCashSpecificationNo)
            SqlCom.Parameters.AddWithValue("DateTime", mDateTime)
            SqlCom.Parameters.AddWithValue("EmployeeID", IsNullIDDB(mEmployee, mEmployeeID))
            SqlCom.Parameters.AddWithValue("CreditAmount", mCreditAmount)
            SqlCom.Parameters.AddWithValue("AccountingJournalNo", mAccountingJournalNo)
            SqlCom.Parameters.AddWithValue("RoundingAmount", mRoundingAmount)
            SqlCom.Parameters.AddWithValue("PostingDate", mPostingDate)
            SqlCom.Parameters.AddWithValue("CheckAmount", mCheckAmount)
            SqlCom.Parameters.AddWithValue("UseCalculatedValues", mUseCalculatedValues)
            SqlCom.Parameters.AddWithValue("SelviFenGroupID", IsNullIDDB(mSelviFenGroup, mSelviFenGroupID))
            SqlCom.Parameters.AddWithValue("LoadEPurseCards", mLoadEPurseCards)
            SqlCom.Parameters.AddWithValue("CashMachineAmount", mCashMachineAmount)
            SqlCom.Parameters.AddWithValue("SentToBooking", mSentToBooking)
            SqlCom.Parameters.AddWithValue("Mobile_mCash", mMobile_mCash)
            SqlCom.Parameters.AddWithValue("Comment", mComment)
            SqlCom.Parameters.AddWithValue("ExtraAmount", mExtraAmount)
            SqlCom.Parameters.AddWithValue("ExtraAmountCash", mExtraAmountCash)
            SqlCom.Parameters.AddWithValue("ExtraAmountIntegrated", mExtraAmountIntegrated)
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            ' An mID of 0 means the row does not exist yet. The INSERT's OUTPUT clause returns the
            ' new SelviFenID and RowVersion in the same round trip.
            If mID = 0 Then
                SqlCom.CommandText = "Insert into SelviFens " & _
                  "(Change, SalesBank, SalesCash, CountedCash, ReceiptText, Balance, GiftAmount, ReturnAmount, " & _
                  "CashSpecificationNo, DateTime, EmployeeID, CreditAmount, AccountingJournalNo, RoundingAmount, " & _
                  "PostingDate, CheckAmount, UseCalculatedValues, SelviFenGroupID, LoadEPurseCards, CashMachineAmount, SentToBooking, " & _
                  "Mobile_mCash, Comment, ExtraAmount, ExtraAmountCash, ExtraAmountIntegrated) " & _
                  "output inserted.SelviFenID, inserted.RowVersion values (@Change, @SalesBank, @SalesCash, " & _
                  "@CountedCash, @ReceiptText, @Balance, @GiftAmount, @ReturnAmount, @CashSpecificationNo, " & _
                  "@DateTime, @EmployeeID, @CreditAmount, @AccountingJournalNo, @RoundingAmount, @PostingDate, " & _
                  "@CheckAmount, @UseCalculatedValues, @SelviFenGroupID, @LoadEPurseCards, @CashMachineAmount, " & _
                  "@SentToBooking, @Mobile_mCash, @Comment, @ExtraAmount, @ExtraAmountCash, @ExtraAmountIntegrated)"
                Using SqlReader As SqlClient.SqlDataReader = SqlCom.ExecuteReader
                    SqlReader.Read()
                    ' The new ID goes through ChangeProperty, and OnIdChanged is raised once the
                    ' reader is disposed.
                    ChangeProperty(mID, SqlReader.GetInt32(0))
                    mRowVersion = SqlReader(1)
                End Using
                OnIdChanged()
            Else
                ' The UPDATE matches on both the ID and the RowVersion read earlier. If the row
                ' has changed since, no row matches, OUTPUT returns nothing and ExecuteScalar
                ' gives Nothing.
                SqlCom.Parameters.AddWithValue("SelviFenID", mID)
                SqlCom.Parameters.AddWithValue("RowVersion", mRowVersion)
                SqlCom.CommandText = "Update SelviFens set " & _
                    "Change=@Change, SalesBank=@SalesBank, SalesCash=@SalesCash, CountedCash=@CountedCash, " & _
                    "ReceiptText=@ReceiptText, Balance=@Balance, GiftAmount=@GiftAmount, " & _
                    "ReturnAmount=@ReturnAmount, CashSpecificationNo=@CashSpecificationNo, " & _
                    "DateTime=@DateTime, EmployeeID=@EmployeeID, CreditAmount=@CreditAmount, " & _
                    "AccountingJournalNo=@AccountingJournalNo, RoundingAmount=@RoundingAmount, " & _
                    "PostingDate=@PostingDate, CheckAmount=@CheckAmount, UseCalculatedValues=@UseCalculatedValues, " & _
                    "SelviFenGroupID=@SelviFenGroupID, LoadEPurseCards=@LoadEPurseCards, " & _
                    "CashMachineAmount=@CashMachineAmount, SentToBooking=@SentToBooking, Mobile_mCash=@Mobile_mCash, " & _
                    "Comment=@Comment, ExtraAmount=@ExtraAmount, ExtraAmountCash=@ExtraAmountCash, " & _
                    "ExtraAmountIntegrated=@ExtraAmountIntegrated output inserted.RowVersion where SelviFenID=@SelviFenID " & _
                    "and RowVersion=@RowVersion"
                Dim o = SqlCom.ExecuteScalar
                ' A mismatched RowVersion surfaces as a WarningException, and the values held in
                ' memory are left as they are.
                If o Is Nothing Then
                    SqlCon.Close()
                    Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_ChangedByOtherUser, GetClassName))
                End If
                ' The new RowVersion replaces the old one, so the next save compares against it.
                mRowVersion = o
            End If
            SqlCon.Close()
            ' Child lists are passed to AcceptChanges only after the parent row is written, and
            ' only if they were created.
            If mSelviFenLines IsNot Nothing Then mSelviFenLines.AcceptChanges()
            If mCurrencies IsNot Nothing Then mCurrencies.AcceptChanges()
            If mCashCounts IsNot Nothing Then mCashCounts.AcceptChanges()
        Else
            ' The fixed text is followed directly by mError, which starts with a newline when only
            ' list errors were found.
            Throw New WarningException("Oppgjøret er ikke gyldig" & mError)
        End If
    End Sub
    ''' <summary>
    ''' Builds mError from scratch. A missing employee (no stored ID and no loaded employee with an
    ''' ID) sets the first message, and an invalid card or currency list each adds a line. Cash
    ''' counts are not checked, and IsValid follows whether any message was produced.
    ''' </summary>
    Protected Sub ValidateMe()
        mError = String.Empty
        If mEmployeeID = 0 Then
            If mEmployee Is Nothing OrElse mEmployee.ID = 0 Then
                mError = "Du må angi medarbeider"
            End If
        End If
        If mSelviFenLines IsNot Nothing AndAlso Not mSelviFenLines.IsValid Then mError &= vbNewLine & "Noe er galt med kort spesifikasjonene"
        If mCurrencies IsNot Nothing AndAlso Not mCurrencies.IsValid Then mError &= vbNewLine & "Noe er galt med valuta spesifikasjonene"
        If mError = String.Empty Then
            SetIsValid(True)
        Else
            SetIsValid(False)
        End If
    End Sub
#End Region

#Region "Event Handlers"
    Protected Sub ListChanged(ByVal sender As Object, ByVal e As ListChangedEventArgs)
        ' ListChangedType values up to ItemChanged are Reset, ItemAdded, ItemDeleted, ItemMoved
        ' and ItemChanged; property-descriptor notifications are ignored.
        If e.ListChangedType <= ListChangedType.ItemChanged Then
            OnPropertyChange(String.Empty)
            SetObjectState(IObjectBase.ObjectStateEnum.DeletedNew)
        End If
    End Sub
    ''' <summary>
    ''' Any change reported by a child list marks the whole record as changed.
    ''' </summary>
    Protected Sub LinesChangedChanged(ByVal sender As Object, ByVal e As IsChangedChangedEventArgs)
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.DeletedNew)
    End Sub
    ''' <summary>
    ''' A child list's validity change re-runs the parent's validation, so mError and IsValid
    ''' include it.
    ''' </summary>
    Protected Sub LinesValidChanged(ByVal sedner As Object, ByVal e As IsValidChangedEventArgs)
        ValidateMe()
    End Sub
    ''' <summary>
    ''' Raised when the Employee or SelviFenGroup object gets a new ID. It re-validates, since the
    ''' employee check depends on this, flags the record changed and raises a notification with an
    ''' empty property name.
    ''' </summary>
    Protected Sub ChildrenIdChanged(ByVal sender As Object, ByVal e As IdChangedEventArgs)
        ValidateMe()
        SetIsChanged(True)
        OnPropertyChange(String.Empty)
    End Sub
#End Region

#Region "Data Error Info"
    Default Public ReadOnly Property Item(ByVal columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            ' Per-column errors are not reported; all messages come through Error.
            Return String.Empty
        End Get
    End Property
    Public ReadOnly Property [Error]() As String Implements IDataErrorInfo.Error
        Get
            Return mError
        End Get
    End Property
#End Region

#Region "Shared/Static"
    Public Overrides Sub MakeCopy()
        ' Each child in the card lines, currencies and cash counts is copied before the base copy
        ' of the record itself. Reading these properties creates the lists if needed.
        For Each dtl As SelviFenLine In SelviFenLines
            dtl.MakeCopy()
        Next
        For Each dtc As SelviFenCurrency In Currencies
            dtc.MakeCopy()
        Next
        For Each dtcc As SelviFenCashCount In CashCounts
            dtcc.MakeCopy()
        Next
        MyBase.MakeCopy()
    End Sub
   
    Public Function GetLastSelviFenDateTime() As Date?
        Dim SqlCom As SqlClient.SqlCommand = SqlCon.CreateCommand
        ' Finds the latest DateTime of another record that is earlier than this one, in the same
        ' group or among records with no group when this one has none.
        Dim dtgid As Integer = ISNullID(mSelviFenGroup, mSelviFenGroupID)
        If dtgid > 0 Then
            SqlCom.CommandText = "Select max(DateTime) from SelviFens where datetime<@DateTime and SelviFenGroupId=@SelvifenGroupId and selvifenid<>@id"
            SqlCom.Parameters.AddWithValue("SelviFenGroupId", dtgid)
        Else
            ' With no group, the SelviFenGroupId IS NULL form is used, because a comparison with =
            ' NULL matches no rows in SQL.
            SqlCom.CommandText = "Select max(DateTime) from SelviFens where datetime<@DateTime and SelviFenGroupId is null and selvifenid<>@id"
        End If
        ' The comparison time is cut to the whole minute: 10:42:37 becomes 10:42:00, so a record
        ' at 10:42:10 is not counted.
        SqlCom.Parameters.AddWithValue("DateTime", New Date(mDateTime.Year, mDateTime.Month, mDateTime.Day, mDateTime.Hour, mDateTime.Minute, 0))
        SqlCom.Parameters.AddWithValue("Id", mID)
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Dim o As Object = SqlCom.ExecuteScalar
        SqlCon.Close()
        ' MAX over no rows yields NULL, which is returned as Nothing.
        If o Is DBNull.Value Then
            Return Nothing
        Else
            Return o
        End If
    End Function
    ''' <summary>
    ''' Takes the time, the record to exclude and the group ID directly, and opens its own
    ''' connection. Unlike the instance method, the time is used as given and the group is compared
    ''' with =, so a group ID of 0 matches only rows stored with 0.
    ''' </summary>
    Public Shared Function GetLastSelviFenDateTime(ByVal dt As Date, ByVal id As Integer, ByVal dtgId As Integer) As Date?
        Using SqlCon As New SqlClient.SqlConnection(PELLANOR.Database.CurrentDatabase)
            Using SqlCom As New SqlClient.SqlCommand("Select max(DateTime) from SelviFens where datetime<@DateTime and " _
                & "SelviFenGroupId=@DtgId and selvifenid<>@id", SqlCon)
                SqlCom.Parameters.AddWithValue("DateTime", dt)
                SqlCom.Parameters.AddWithValue("DtgId", dtgId)
                SqlCom.Parameters.AddWithValue("id", id)
                SqlCon.Open()
                Dim o As Object = SqlCom.ExecuteScalar
                If o Is DBNull.Value Then
                    Return Nothing
                Else
                    Return CType(o, Date)
                End If
            End Using
        End Using
    End Function
    ''' <summary>
    ''' Returns the highest CashSpecificationNo above 0 among rows whose AccountingJournalNo is 0
    ''' and whose posting date is on or before dt's day. Returns Nothing when no row qualifies.
    ''' </summary>
    Public Shared Function GetLastCashSpecificationNo(ByVal dt As Date) As Integer?
        Using SqlCon As New SqlClient.SqlConnection(PELLANOR.Database.CurrentDatabase)
            Using SqlCom As New SqlClient.SqlCommand("Select max(CashSpecificationNo) from SelviFens where CashSpecificationNo>0 And " _
                & "accountingjournalno=0 And postingdate<@DateTime", SqlCon)
                ' AddDays(1).Date turns 14:30 on one day into midnight at the start of the next,
                ' so the < comparison covers the whole of dt's day.
                SqlCom.Parameters.AddWithValue("DateTime", dt.AddDays(1).Date)
                SqlCon.Open()
                Dim o As Object = SqlCom.ExecuteScalar
                If o Is DBNull.Value Then
                    Return Nothing
                Else
                    Return CType(o, Integer)
                End If
            End Using
        End Using
    End Function
    ''' <summary>
    ''' Claims every unassigned item for this settlement: type 1 orders and withdrawals through
    ''' InvoiceNo, deposits through SelviFenID. Only items in the same SelviFenGroup qualify, or
    ''' only items with no group when this settlement has none.
    ''' </summary>
    Public Sub GrabNewItems()
        ' Items are accepted only while CashSpecificationNo is 0; a nonzero number leads to the
        ' WarningException in the Else branch.
        If mCashSpecificationNo = 0 Then
            If mID = 0 Then 'New order has to be saved first
                ' The updates below write mID into other tables, so the record needs an ID first.
                ' An invalid record cannot be saved and is rejected together with its error text.
                If Not mIsValid Then
                    Throw New WarningException("Kan ikke tilordre ordre til et ugyldig dagsoppgjør" & vbNewLine & "(" & mError & ")")
                Else
                    Save()
                End If
            End If
            ' Uses its own connection rather than SqlCon and sends the three UPDATE statements as
            ' one batch.
            Using SqlCon As New SqlClient.SqlConnection(PELLANOR.Database.CurrentDatabase)
                Using SqlCom As SqlClient.SqlCommand = SqlCon.CreateCommand
                    If SelviFenGroup.ID > 0 Then
                        ' Only the orders UPDATE has an OUTPUT clause, so the reader returns one
                        ' row per claimed order with its ID, previous RowVersion and new
                        ' RowVersion.
                        SqlCom.CommandText = "update orders set InvoiceNo=@id output inserted.OrderID, deleted.rowversion, " _
                            & "inserted.RowVersion where (InvoiceNo is null or InvoiceNo=0) And OrderType=1 and " _
                            & "SelviFenGroupID=@SelviFenGroupID;update cashwithdrawals set InvoiceNo=@id where (InvoiceNo is null or InvoiceNo=0) and " _
                            & "SelviFenGroupID=@SelviFenGroupID;update deposits set SelviFenID=@id where SelviFenID is null and SelviFenGroupID=@SelviFenGroupID"
                        SqlCom.Parameters.AddWithValue("SelviFenGroupID", SelviFenGroup.ID)
                    Else
                        SqlCom.CommandText = "update orders set invoiceno=@id output inserted.OrderID, deleted.rowversion, " _
                            & "inserted.RowVersion where (InvoiceNo is null or InvoiceNo=0) And OrderType=1 and " _
                            & "SelviFenGroupID is null;update cashwithdrawals set InvoiceNo=@id where (InvoiceNo is null or InvoiceNo=0) and " _
                            & "SelviFenGroupID is null;update deposits set SelviFenID=@id where SelviFenID is null and SelviFenGroupID is null"
                    End If
                    SqlCom.Parameters.AddWithValue("Id", mID)
                    SqlCon.Open()
                    Using SqlReader As SqlClient.SqlDataReader = SqlCom.ExecuteReader
                        Do While SqlReader.Read
                            ' Passes each claimed order's ID with its old and new RowVersion to
                            ' ObjectVerification.Update.
                            ObjectVerification.Update(ObjectVerification.ObjectType.Order, SqlReader.GetInt32(0), SqlReader.GetValue(1), SqlReader.GetValue(2))
                        Loop
                    End Using
                End Using
            End Using
            ' Only the orders list is refilled, and only if it was already loaded; loaded
            ' withdrawal and deposit lists keep their earlier contents.
            If mOrders IsNot Nothing Then mOrders.Fill("InvoiceNo=" & mID & " and Ordertype=1")
        Else
            Throw New WarningException("Kan ikke tilordre ordre til et godkjent dagsoppgjør")
        End If
    End Sub
    ''' <summary>
    ''' Checks, with the same conditions GrabNewItems uses, whether any unassigned type 1 order,
    ''' withdrawal or deposit exists. The IF EXISTS chain returns 1 at the first hit and 0
    ''' otherwise. A record without an ID returns False without querying.
    ''' </summary>
    Public Function HasNewItems() As Boolean
        If mID = 0 Then
            Return False
        Else
            Using SqlCon As New SqlClient.SqlConnection(PELLANOR.Database.CurrentDatabase)
                Dim SqlCom As SqlClient.SqlCommand = SqlCon.CreateCommand
                ' A group ID of 0 selects the IS NULL form of the query.
                If SelviFenGroup.ID = 0 Then
                    SqlCom.CommandText = "if exists (select * from orders where OrderType=1 and " _
                        & "(InvoiceNo is null or InvoiceNo=0) and SelviFenGroupID is null) " _
                        & "select 1 else if exists (select * from cashwithdrawals " _
                        & "where (InvoiceNo is null or InvoiceNo=0) and SelviFenGroupID is null) " _
                        & "select 1 else if exists (select * from deposits " _
                        & "where SelviFenID is null and SelviFenGroupID is null) select 1 else select 0"

                Else
                    SqlCom.CommandText = "if exists (select * from orders where OrderType=1 and " _
                        & "(InvoiceNo is null or InvoiceNo=0) and SelviFenGroupID=@SelviFenGroupID) " _
                        & "select 1 else if exists (select * from cashwithdrawals " _
                        & "where (InvoiceNo is null or InvoiceNo=0) and SelviFenGroupID=@SelviFenGroupID) " _
                        & "select 1 else if exists (select * from deposits " _
                        & "where SelviFenID is null and SelviFenGroupID=@SelviFenGroupID) select 1 else select 0"
                    SqlCom.Parameters.AddWithValue("SelviFenGroupID", SelviFenGroup.ID)
                End If
                SqlCon.Open()
                ' ExecuteScalar returns 1 or 0 from the batch as an Object, which is converted for
                ' the comparison.
                If SqlCom.ExecuteScalar > 0 Then
                    SqlCon.Close()
                    Return True
                End If
                SqlCon.Close()
            End Using
            Return False
        End If
    End Function
    ''' <summary>
    ''' Reports whether any OrderType 0 orders exist in the given group. A group ID of 0 returns
    ''' False without a query.
    ''' </summary>
    Public Shared Function HasParkedOrders(ByVal DtgId) As Boolean
        If DtgId = 0 Then Return False
        Using SqlCon As New SqlClient.SqlConnection(PELLANOR.Database.CurrentDatabase)
            Using SqlCom As New SqlClient.SqlCommand("if exists (select 1 from orders where OrderType=0 and SelviFenGroupID=@DtgId) select 1 else select 0", SqlCon)
                SqlCom.Parameters.AddWithValue("DtgId", DtgId)
                SqlCon.Open()
                If SqlCom.ExecuteScalar = 1 Then
                    Return True
                Else
                    Return False
                End If
            End Using
        End Using
    End Function

    Public Overrides Sub ResetSqlConnection()
        ' Each child in the three lists resets its connection before the record's own, and lists
        ' not yet created are created by these reads.
        For Each line As SelviFenLine In SelviFenLines
            line.ResetSqlConnection()
        Next
        For Each line As SelviFenCurrency In Currencies
            line.ResetSqlConnection()
        Next
        For Each line As SelviFenCashCount In CashCounts
            line.ResetSqlConnection()
        Next
        MyBase.ResetSqlConnection()
    End Sub
#End Region

End Class
