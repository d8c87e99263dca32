' Voucher is one ledger posting line, and this file both builds batches of them from order lines
' and prints those batches. CalculateVouchersFromOrderLines walks an order line and its sub-lines.
' Leaf lines go to GenerateVouchersFromOrderLines, which creates sales, VAT, VAT-free, rounding
' and extra postings. Every posting passes through AddVoucher, which merges entries whose key
' fields match under Equals, so one list becomes a collective batch. A negative Amount means
' credit and any other sign means debit. VouchersPrintDocument lays out columns on its first page
' and keeps row and summary positions between pages. Print, preview and GetPdf all drive the same
' document, and GetPdf captures it through a preview controller.
Imports System.ComponentModel
Imports System.Drawing.Printing
Imports DRANEVEX.Helper
Imports DRANEVEX.BusinessLogic
Imports DRANEVEX.DBHandler

''' <summary>
''' Ordered with CompareTo by voucher number, account type, account and date, and matched for
''' merging by Equals.
''' </summary>
Public Class Voucher
    Implements IComparable(Of Voucher)

    ''' <summary>
    ''' Set only through the constructor.
    ''' </summary>
    Public VoucherOrigin As VoucherOriginEnum
    Public VoucherType As VoucherTypeEnum

    Public VoucherNo As Integer
    Public InvoiceNo As Integer
    Public VoucherDate As Date
    Public Currency As String
    ''' <summary>
    ''' When nonzero, the getter of Description shows it, AddVoucher sums it, and it alone can keep
    ''' an otherwise zero posting from being dropped.
    ''' </summary>
    Public CurrencyAmount As Decimal
    ''' <summary>
    ''' Raw text without the currency suffix; Equals compares this field so that a currency amount
    ''' never splits otherwise identical postings.
    ''' </summary>
    Private mDescription As String
    Private mProject As Integer
    Private mDepartment As Integer
    Private mAcObject As Integer
    ''' <summary>
    ''' The getter appends the currency amount whenever it is nonzero. For example, with
    ''' mDescription "Sales", CurrencyAmount 12.5 and Currency "EUR" it returns "Sales(12.50 EUR)"
    ''' under a culture that uses a period for decimals, because the "n" format follows the current
    ''' culture.
    ''' </summary>
    Public Property Description As String
        Get
            If CurrencyAmount <> 0 Then
                Return mDescription + "(" + CurrencyAmount.ToString("n") + " " + Currency + ")"
            Else
                Return mDescription
            End If
        End Get
        Set(ByVal value As String)
            mDescription = value
        End Set
    End Property
    ''' <summary>
    ''' AddVoucher rejects zero with a WarningException, so every posting in a batch has a nonzero
    ''' account.
    ''' </summary>
    Public Property Account As Integer
    ''' <summary>
    ''' Exactly one of Debit and Credit returns the account; the other returns 0. Amount -100 gives
    ''' Debit 0. Amount 0 with VatAmount -25 makes BrtoAmount -25, so the gross sign decides and
    ''' this is also a credit. Amount 0 with VatAmount 0 counts as debit.
    ''' </summary>
    Public ReadOnly Property Debit() As Integer
        Get
            If Amount < 0 OrElse (Amount = 0 AndAlso BrtoAmount < 0) Then
                Return 0
            Else
                Return Account
            End If
        End Get
    End Property
    ''' <summary>
    ''' Mirror of Debit with the same test, so the printed Debit and Credit columns never both show
    ''' an account on one row.
    ''' </summary>
    Public ReadOnly Property Credit() As Integer
        Get
            If Amount < 0 OrElse (Amount = 0 AndAlso BrtoAmount < 0) Then
                Return Account
            Else
                Return 0
            End If
        End Get
    End Property
    ''' <summary>
    ''' Unsigned because Debit and Credit already carry the side; the report prints these values and
    ''' sums them per side.
    ''' </summary>
    Public ReadOnly Property AccountingAmount() As Decimal
        Get
            Return Math.Abs(Amount)
        End Get
    End Property
    Public ReadOnly Property AccountingBrtoAmount() As Decimal
        Get
            Return Math.Abs(BrtoAmount)
        End Get
    End Property
    Public ReadOnly Property AccountingCurrencyAmount() As Decimal
        Get
            Return Math.Abs(CurrencyAmount)
        End Get
    End Property
    Public Property Amount As Decimal
    Public Property VatAmount As Decimal
    ''' <summary>
    ''' Gross amount. For example, Amount -100 and VatAmount -25 give -125, and AccountingBrtoAmount
    ''' prints 125 in the credit side's total.
    ''' </summary>
    Public ReadOnly Property BrtoAmount As Decimal
        Get
            Return Amount + VatAmount
        End Get
    End Property
    Public ReadOnly Property AccoutingVatAmount() As Decimal
        Get
            Return Math.Abs(VatAmount)
        End Get
    End Property
    ''' <summary>
    ''' The generators set -1 on postings to a VAT account, and the report skips those rows. A value
    ''' of 0 makes the generators fill FreeVatCode from the posting group.
    ''' </summary>
    Public VatCode As Integer
    Public VatPercentage As Decimal
    Public FreeVatCode As String
    Public Property AccountType As AccountTypeEnum
    ''' <summary>
    ''' The setter stores 0 when the project setup flag is off. Because Equals compares the stored
    ''' value, postings that differ only in project then merge into one.
    ''' </summary>
    Public Property Project As Integer
        Get
            Return mProject
        End Get
        Set(ByVal value As Integer)
            If SetupUI.GetPostProject Then
                mProject = value
            Else
                mProject = 0
            End If
        End Set
    End Property
    ''' <summary>
    ''' Same rule as Project, driven by the department flag from SetupUI.
    ''' </summary>
    Public Property Department As Integer
        Get
            Return mDepartment
        End Get
        Set(ByVal value As Integer)
            If SetupUI.GetPostDepartment Then
                mDepartment = value
            Else
                mDepartment = 0
            End If
        End Set
    End Property
    ''' <summary>
    ''' Same rule as Project, driven by the object flag from SetupUI.
    ''' </summary>
    Public Property AcObject As Integer
        Get
            Return mAcObject
        End Get
        Set(ByVal value As Integer)
            If SetupUI.GetPostAcAbject Then
                mAcObject = value
            Else
                mAcObject = 0
            End If
        End Set
    End Property
    Public KidCode As String
    Public DueDate As Nullable(Of Date)
    Public Customer As Customer

    ''' <summary>
    ''' Only the origin is set here; all amounts and keys start at their defaults, so VatCode starts
    ''' at 0.
    ''' </summary>
    Public Sub New(origin As VoucherOriginEnum)
        VoucherOrigin = origin
    End Sub

    ''' <summary>
    ''' Defines the merge key that AddVoucher uses through List.IndexOf. Amounts are left out on
    ''' purpose, so that postings with equal keys are summed. AccountType, DueDate and Customer are
    ''' not part of the key, so a merged entry keeps the values of the first posting added.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        'Merk at alle felter må være sjekket herunder for at de skal bli med i samlebilagene.
        Dim v As Voucher = CType(obj, Voucher)
        If (Me.VoucherNo = v.VoucherNo _
            AndAlso Me.VoucherDate = v.VoucherDate _
            AndAlso mDescription = v.mDescription _
            AndAlso Me.Account = v.Account _
            AndAlso Me.VatCode = v.VatCode _
            AndAlso Me.VatPercentage = v.VatPercentage _
            AndAlso Me.KidCode = v.KidCode _
            AndAlso Me.Department = v.Department _
            AndAlso Me.Project = v.Project _
            AndAlso Me.AcObject = v.AcObject _
            AndAlso Me.Currency = v.Currency _
            AndAlso Me.FreeVatCode = v.FreeVatCode) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Sorts by voucher number, then account type, then account number, then date. Each inner
    ''' Select Case runs only when the previous key is equal.
    ''' </summary>
    Public Function CompareTo(other As Voucher) As Integer Implements IComparable(Of Voucher).CompareTo
        Dim r As Integer
        Select Case Me.VoucherNo.CompareTo(other.VoucherNo)
            Case 1
                r = 1
            Case -1
                r = -1
            Case 0
                Select Case Me.AccountType.CompareTo(other.AccountType)
                    Case 1
                        r = 1
                    Case -1
                        r = -1
                    Case 0
                        Select Case Me.Account.CompareTo(other.Account)
                            Case 1
                                r = 1
                            Case -1
                                r = -1
                            Case 0
                                r = Me.VoucherDate.CompareTo(other.VoucherDate)
                        End Select
                End Select
        End Select
        Return r
    End Function

    ''' <summary>
    ''' MemberwiseClone gives a shallow copy. The backing fields are copied directly, so the setup
    ''' flags are not applied again, and the Customer reference is shared with the original.
    ''' </summary>
    Public Function GetCopy() As Voucher
        Dim v As Voucher = CType(Me.MemberwiseClone(), Voucher)
        Return v
    End Function

    ''' <summary>
    ''' Adds a posting to a batch or folds it into an equal one. A posting whose Amount, VatAmount
    ''' and CurrencyAmount are all zero is ignored silently. When an equal posting already exists,
    ''' only its three amounts grow, and the item passed in is not stored.
    ''' </summary>
    Public Shared Sub AddVoucher(item As Voucher, vouchers As List(Of Voucher))
        If item.Amount = 0 AndAlso item.VatAmount = 0 AndAlso item.CurrencyAmount = 0 Then Exit Sub
        ' Thrown only after the all-zero check, so a zero posting without an account never raises
        ' this warning.
        If item.Account = 0 Then Throw New WarningException("Kan ikke legge til bilag uten kontonr: " & item.VoucherNo & " - " & item.VoucherDate.ToShortDateString & " - " & item.Description & " - " & item.BrtoAmount)

        ' IndexOf uses the overridden Equals and returns the first match, so each key appears at
        ' most once if every posting arrives through this method.
        Dim i As Integer = vouchers.IndexOf(item)
        If i >= 0 Then
            vouchers(i).Amount += item.Amount
            vouchers(i).VatAmount += item.VatAmount
            vouchers(i).CurrencyAmount += item.CurrencyAmount
        Else
            vouchers.Add(item)
        End If
    End Sub

    ''' <summary>
    ''' Component lines, comment lines and lines without sub-lines are posted directly. Any other
    ''' line is not posted itself. Each sub-line is posted recursively, and then only the gap
    ''' between the parent's totals and the sum of its children is posted, so the batch still adds
    ''' up to the parent. DeliveredFactor is passed on to the children.
    ''' </summary>
    Public Shared Sub CalculateVouchersFromOrderLines(ByRef OrderLine As OrderLine, ByRef Order As Order, VoucherNo As Integer, VoucherDate As Date, ByRef vouchers As List(Of Voucher), VoucherDescription As String, RoundingAccount As Integer, origin As VoucherOriginEnum, Optional ByVal DeliveredFactor As Decimal = 1D)
        If OrderLine.LineType = OrderLineTypeEnum.ComponentLine Or OrderLine.LineType = OrderLineTypeEnum.CommentLine OrElse OrderLine.SubOrderLines.Count = 0 Then
            GenerateVouchersFromOrderLines(OrderLine, Order, VoucherNo, VoucherDate, vouchers, VoucherDescription, RoundingAccount, origin, DeliveredFactor)
        Else
            ' Starts from the parent totals, and each child's amounts are subtracted. For example,
            ' a parent net of 100.00 with three children of 33.33 leaves 0.01 to post.
            Dim netAmountDiff As Decimal = OrderLine.NetAmount
            Dim vatVatAmount As Decimal = OrderLine.VatAmount
            Dim vatLine As OrderLine = Nothing
            Dim vatVatLine As OrderLine = Nothing
            ' Starting at -1 makes the first child win even when its amount is 0. Because this
            ' branch runs only when there is at least one sub-line, vatLine and vatVatLine are
            ' never Nothing after the loop.
            Dim vatAmountAmount As Decimal = -1
            Dim vatVatAmountAmount As Decimal = -1
            For Each l As OrderLine In OrderLine.SubOrderLines
                CalculateVouchersFromOrderLines(l, Order, VoucherNo, VoucherDate, vouchers, VoucherDescription, RoundingAccount, origin, DeliveredFactor)
                netAmountDiff -= l.NetAmount
                vatVatAmount -= l.VatAmount
                ' The strict comparison keeps the first child when two children have equal
                ' absolute amounts.
                If Math.Abs(l.NetAmount) > vatAmountAmount Then
                    vatAmountAmount = Math.Abs(l.NetAmount)
                    vatLine = l
                End If
                If Math.Abs(l.VatAmount) > vatVatAmountAmount Then
                    vatVatAmountAmount = Math.Abs(l.VatAmount)
                    vatVatLine = l
                End If
            Next
            ' Nothing is posted when the children already match the parent exactly.
            If netAmountDiff <> 0 OrElse vatVatAmount <> 0 Then
                ' Both differences take their posting group and dimensions from one child. That
                ' child has the largest VAT when there is a VAT difference, and the largest net
                ' amount otherwise.
                If vatVatAmount <> 0 Then
                    vatLine = vatVatLine
                Else
                    vatVatLine = vatLine
                End If
                ' Accounts and VAT id come from the chosen child's posting group at that child's
                ' VAT percentage.
                Dim vatVatAccount As Integer = vatLine.Article.PostingGroup.GetVatAccount(vatLine.VatPercentage)
                Dim vatVatID As Integer = vatLine.Article.PostingGroup.GetVatID(vatLine.VatPercentage)
                ' The VAT difference goes to the VAT account with the sign flipped, in the same
                ' way as sales postings. VatCode -1 keeps it off the printed rows.
                If vatVatAmount <> 0 Then
                    Dim vat As New Voucher(origin)
                    vat.VoucherNo = VoucherNo
                    vat.Department = vatVatLine.Department.DepartmentNo
                    vat.Project = vatVatLine.Project.ProjectNo
                    vat.AcObject = vatVatLine.AcObject.AcObjectNo
                    vat.VoucherDate = VoucherDate
                    vat.Description = VoucherDescription
                    vat.Amount = -vatVatAmount
                    vat.Account = vatVatAccount
                    vat.AccountType = AccountTypeEnum.CashBankOther
                    vat.VatCode = -1
                    If vat.Account = 0 Then Throw New WarningException("Kunne ikke legge til øresavrundingsbilag for mva diff mellom komponentvare og underlinjene (ordre id " & Order.ID & ", linje id " & OrderLine.ID & ")")
                    AddVoucher(vat, vouchers)
                End If
                ' The net difference is posted with the VAT difference as its VatAmount, so its
                ' gross figure includes both. For example, a net difference of 0.01 with no VAT
                ' difference gives Amount -0.01.
                Dim diffVoucher As New Voucher(origin)
                Dim diffAccount As Object = vatLine.Article.PostingGroup.GetAccount(vatLine.VatPercentage)
                diffVoucher.VoucherNo = VoucherNo
                diffVoucher.Department = vatLine.Department.DepartmentNo
                diffVoucher.Project = vatLine.Project.ProjectNo
                diffVoucher.AcObject = vatLine.AcObject.AcObjectNo
                diffVoucher.VoucherDate = VoucherDate
                diffVoucher.Description = VoucherDescription
                diffVoucher.Amount = -netAmountDiff
                diffVoucher.VatAmount = -vatVatAmount
                diffVoucher.Account = CInt(diffAccount)
                diffVoucher.VatCode = vatVatID
                diffVoucher.VatPercentage = vatLine.VatPercentage
                ' A VAT id of 0 from the posting group falls back to the group's free VAT code.
                If diffVoucher.VatCode = 0 Then diffVoucher.FreeVatCode = vatLine.Article.PostingGroup.FreeVatCode
                If diffVoucher.Account = 0 Then Throw New WarningException("Kunne ikke legge til øresavrundingsbilag for diff mellom komponentvare og underlinjene (ordre id " & Order.ID & ", linje id " & OrderLine.ID & ")")
                AddVoucher(diffVoucher, vouchers)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Posts one leaf order line. Amounts are negated, so a positive sale becomes a credit and a
    ''' negative line becomes a debit. Values scaled by DeliveredFactor are rounded to cents, and
    ''' their remainders are collected in roundingAmount, which is then posted as one rounding
    ''' voucher. The posting lines of the posting group are added last as balanced credit and debit
    ''' pairs.
    ''' </summary>
    Private Shared Sub GenerateVouchersFromOrderLines(ByRef OrderLine As OrderLine, ByRef Order As Order, VoucherNo As Integer, VoucherDate As Date, ByRef vouchers As List(Of Voucher), voucherDescription As String, RoundingAccount As Integer, origin As VoucherOriginEnum, Optional ByVal DeliveredFactor As Decimal = 1D)
        Dim v As Voucher
        Dim roundingAmount As Decimal
        If OrderLine.VatPercentage <> 0 Then
            ' The part of the net amount that carries VAT; any remainder (net minus vatBase) is
            ' posted further down as VAT-free sales.
            Dim vatBase As Decimal = PostingGroup.GetVatBase(OrderLine.NetAmount, OrderLine.Cost, OrderLine.VatBase)
            Dim postingAccount As Integer = OrderLine.Article.PostingGroup.GetAccount(OrderLine.VatPercentage)
            Dim postingVatAccount As Integer = OrderLine.Article.PostingGroup.GetVatAccount(OrderLine.VatPercentage)
            Dim postingVatID As Integer = OrderLine.Article.PostingGroup.GetVatID(OrderLine.VatPercentage)
            Dim postingFreeVatAccount As Integer = OrderLine.Article.PostingGroup.FreeAccount
            ' For credit orders the customer's posting accounts override the posting group. The
            ' VAT level account is used only when it is positive, and the free account only when
            ' the customer has one.
            If (Order.OrderType = OrderType.Credit) Then
                Dim vatLevelsAccount As Integer = OrderLine.Article.PostingGroup.GetVatLevel(OrderLine.VatPercentage, Order.GetCustomer.PostingFreeAccount, Order.GetCustomer.PostingAccount, Order.GetCustomer.PostingAccount2)
                If (vatLevelsAccount > 0) Then
                    postingAccount = vatLevelsAccount
                End If
                If (Order.GetCustomer.PostingFreeAccount > 0) Then
                    postingFreeVatAccount = Order.GetCustomer.PostingFreeAccount
                End If
            End If
            v = New Voucher(origin)
            v.VoucherNo = VoucherNo
            v.Department = OrderLine.Department.DepartmentNo
            v.Project = OrderLine.Project.ProjectNo
            v.AcObject = OrderLine.AcObject.AcObjectNo
            v.VoucherDate = VoucherDate
            v.Description = voucherDescription
            ' Example: vatBase 99.99 and factor 0.5 give -49.995. This rounds away from zero to
            ' -50.00, and the remainder 0.005 is added to roundingAmount.
            v.Amount = -vatBase
            If DeliveredFactor <> 1D Then
                v.Amount *= DeliveredFactor
            End If
            If v.Amount - Math.Round(v.Amount, 2, MidpointRounding.AwayFromZero) <> 0 Then
                roundingAmount += v.Amount - Math.Round(v.Amount, 2, MidpointRounding.AwayFromZero)
                v.Amount = Math.Round(v.Amount, 2, MidpointRounding.AwayFromZero)
            End If
            ' The VAT is stored on the sales posting so that its gross can be printed. Its cent
            ' remainder is not collected here; the VAT account posting below collects it from the
            ' same figure.
            v.VatAmount = -OrderLine.VatAmount
            If DeliveredFactor <> 1D Then
                v.VatAmount *= DeliveredFactor
            End If
            If v.VatAmount - Math.Round(v.VatAmount, 2, MidpointRounding.AwayFromZero) <> 0 Then
                v.VatAmount = Math.Round(v.VatAmount, 2, MidpointRounding.AwayFromZero)
            End If
            ' Normally vatBase has the same sign as the net amount, so v.Amount has the opposite
            ' sign and the posting goes to the sales account with its VAT code. When the signs
            ' match, including when both are zero, the amount is treated as VAT-free. Example: net
            ' 100 and vatBase 100 give -100 against a sign of +1, so the sales account is used.
            If Math.Sign(v.Amount) = Math.Sign(OrderLine.NetAmount) Then
                v.Account = postingFreeVatAccount
                v.FreeVatCode = OrderLine.Article.PostingGroup.FreeVatCode
            Else
                v.Account = postingAccount
                v.VatCode = postingVatID
                v.VatPercentage = OrderLine.VatPercentage
                If v.VatCode = 0 Then v.FreeVatCode = OrderLine.Article.PostingGroup.FreeVatCode
            End If
            ' The exception message names the posting group and VAT rate, so the missing setup can
            ' be found.
            If v.Account = 0 Then Throw New WarningException("Kunne ikke legge til bilag for salget, konto på hovedgruppe var 0 (Hovedgruppe " & OrderLine.Article.PostingGroup.Name & ", mva " & OrderLine.VatPercentage & ")")
            AddVoucher(v, vouchers)
            ' Posts the line's VAT to the VAT account. VatCode -1 marks it as a VAT posting, and
            ' the report skips it because the sales row already shows the VAT in its gross.
            v = New Voucher(origin)
            v.VoucherNo = VoucherNo
            v.Department = OrderLine.Department.DepartmentNo
            v.Project = OrderLine.Project.ProjectNo
            v.AcObject = OrderLine.AcObject.AcObjectNo
            v.VoucherDate = VoucherDate
            v.Description = voucherDescription
            v.Amount = -OrderLine.VatAmount
            If DeliveredFactor <> 1D Then
                v.Amount *= DeliveredFactor
            End If
            If v.Amount - Math.Round(v.Amount, 2, MidpointRounding.AwayFromZero) <> 0 Then
                roundingAmount += v.Amount - Math.Round(v.Amount, 2, MidpointRounding.AwayFromZero)
                v.Amount = Math.Round(v.Amount, 2, MidpointRounding.AwayFromZero)
            End If
            v.Account = postingVatAccount
            v.VatCode = -1
            If v.Account = 0 Then Throw New WarningException("Kunne ikke legge til bilag for mva, konto på mva satsen var 0 (Hovedgruppe " & OrderLine.Article.PostingGroup.Name & ", mva " & OrderLine.VatPercentage & ")")
            AddVoucher(v, vouchers)
            ' The VAT-free remainder of the net amount. For example, net 120 with vatBase 100
            ' leaves 20, which is posted as -20 to the free account.
            Dim roundingVoucher As Decimal = OrderLine.NetAmount - vatBase
            If roundingVoucher <> 0 Then
                v = New Voucher(origin)
                v.VoucherNo = VoucherNo
                v.Department = OrderLine.Department.DepartmentNo
                v.Project = OrderLine.Project.ProjectNo
                v.AcObject = OrderLine.AcObject.AcObjectNo
                v.VoucherDate = VoucherDate
                v.Description = voucherDescription
                v.Amount = -roundingVoucher
                If DeliveredFactor <> 1D Then
                    v.Amount *= DeliveredFactor
                End If
                If v.Amount - Math.Round(v.Amount, 2, MidpointRounding.AwayFromZero) <> 0 Then
                    roundingAmount += v.Amount - Math.Round(v.Amount, 2, MidpointRounding.AwayFromZero)
                    v.Amount = Math.Round(v.Amount, 2, MidpointRounding.AwayFromZero)
                End If
                v.Account = postingFreeVatAccount
                v.FreeVatCode = OrderLine.Article.PostingGroup.FreeVatCode
                If v.Account = 0 Then Throw New WarningException("Kunne ikke legge til bilag for grunnlag fritt salg, kontoen var 0 (Hovedgruppe " & OrderLine.Article.PostingGroup.Name & ", mva " & OrderLine.VatPercentage & ")")
                AddVoucher(v, vouchers)
            End If
        Else
            ' Lines with a VAT rate of 0 post the whole line amount to the free account. On credit
            ' orders the customer's free account is used when it has one.
            v = New Voucher(origin)
            v.VoucherNo = VoucherNo
            v.Department = OrderLine.Department.DepartmentNo
            v.Project = OrderLine.Project.ProjectNo
            v.AcObject = OrderLine.AcObject.AcObjectNo
            v.VoucherDate = VoucherDate
            v.Description = voucherDescription
            v.Amount = -OrderLine.Amount
            If DeliveredFactor <> 1D Then
                v.Amount *= DeliveredFactor
            End If
            roundingAmount += v.Amount - Math.Round(v.Amount, 2, MidpointRounding.AwayFromZero)
            If Order.OrderType = OrderType.Credit AndAlso Order.GetCustomer.PostingFreeAccount > 0 Then
                v.Account = Order.GetCustomer.PostingFreeAccount
            Else
                v.Account = OrderLine.Article.PostingGroup.FreeAccount
            End If
            v.FreeVatCode = OrderLine.Article.PostingGroup.FreeVatCode
            If v.Account = 0 Then Throw New WarningException("Kunne ikke legge til bilag for fritt salg, kontoen var 0 (Hovedgruppe " & OrderLine.Article.PostingGroup.Name & ", mva " & OrderLine.VatPercentage & ")")
            AddVoucher(v, vouchers)
        End If
        ' The collected remainders are posted only when they reach at least half a cent. For
        ' example, 0.005 plus 0.004 gives 0.009, which rounds to 0.01 and is posted, while 0.004
        ' alone rounds to 0.00 and nothing is posted. The remainder is the unrounded amount minus
        ' the rounded one, so posting it restores the exact total. It carries no department,
        ' project or object.
        If Math.Round(roundingAmount, 2, MidpointRounding.AwayFromZero) <> 0 Then
            v = New Voucher(origin)
            v.VoucherNo = VoucherNo
            v.VoucherDate = VoucherDate
            v.Description = voucherDescription
            v.Amount = Math.Round(roundingAmount, 2, MidpointRounding.AwayFromZero)
            v.Account = RoundingAccount
            v.AccountType = AccountTypeEnum.CashBankOther
            If v.Account = 0 Then Throw New WarningException("Kunne ikke legge til bilag for avrunding, kontoen var 0")
            AddVoucher(v, vouchers)
        End If
        ' Each posting line of the group at this VAT rate produces a pair: a credit of -lineAmount
        ' and a debit of +lineAmount. Together the pair always balances to zero.
        For Each pl As PostingGroupLine In OrderLine.Article.PostingGroup.GetPostingLines(OrderLine.VatPercentage)
            Dim lineAmount As Decimal
            Select Case pl.AmountField
                Case AmountField.Amount
                    lineAmount = OrderLine.NetAmount
                Case AmountField.Cost
                    lineAmount = OrderLine.Cost
                Case AmountField.Contribution
                    lineAmount = OrderLine.NetIncome
                Case AmountField.Factor
                    lineAmount = OrderLine.Count
                Case AmountField.Discount
                    ' Discount is the undiscounted value (net price times count) minus the net
                    ' amount.
                    lineAmount = OrderLine.NetPrice * OrderLine.Count - OrderLine.NetAmount
            End Select
            ' The factor scales the chosen field. For example, a cost of 40 with factor 0.5 posts
            ' -20 credit and +20 debit.
            lineAmount *= pl.Factor
            Dim postAccount As Integer
            ' The customer and supplier values stand for the order's customer number and the
            ' article's supplier number. Select Case tests those values first, then the 4000 to
            ' 4999 range.
            Select Case pl.Credit
                Case PostAccountEnum.Customer
                    postAccount = Order.GetCustomer.CustomerNo
                Case PostAccountEnum.Supplier
                    postAccount = OrderLine.Article.Supplier.SupplierNo
                ' A credit order redirects a 4000 to 4999 account to the customer's extra account
                ' only for a cost line with factor exactly 1 when the customer has such an
                ' account.
                Case 4000 To 4999
                    If Order.OrderType = OrderType.Credit AndAlso Order.GetCustomer.PostingExtraAccount > 0 AndAlso pl.AmountField = AmountField.Cost AndAlso pl.Factor = 1D Then
                        postAccount = Order.GetCustomer.PostingExtraAccount
                    Else
                        postAccount = pl.Credit
                    End If
                Case Else
                    postAccount = pl.Credit
            End Select
            v = New Voucher(origin)
            v.VoucherNo = VoucherNo
            v.Department = OrderLine.Department.DepartmentNo
            v.Project = OrderLine.Project.ProjectNo
            v.AcObject = OrderLine.AcObject.AcObjectNo
            v.VoucherDate = VoucherDate
            v.Description = voucherDescription
            ' Rounded to cents before DeliveredFactor is applied, and no remainder is collected
            ' for these postings.
            v.Amount = Math.Round(-lineAmount, 2, MidpointRounding.AwayFromZero)
            If DeliveredFactor <> 1D Then
                v.Amount *= DeliveredFactor
            End If
            v.Account = postAccount
            v.AccountType = AccountTypeEnum.CashBankOther
            If v.Account = 0 Then Throw New WarningException("Kunne ikke legge til bilag for ektraføring, kredit kontoen var 0 (Hovedgruppe " & OrderLine.Article.PostingGroup.Name & ", mva " & OrderLine.VatPercentage & ")")
            AddVoucher(v, vouchers)
            ' Same account resolution as the credit side, applied to the debit account of the
            ' posting line.
            Select Case pl.Debit
                Case PostAccountEnum.Customer
                    postAccount = Order.GetCustomer.CustomerNo
                Case PostAccountEnum.Supplier
                    postAccount = OrderLine.Article.Supplier.SupplierNo
                Case 4000 To 4999
                    If Order.OrderType = OrderType.Credit AndAlso Order.GetCustomer.PostingExtraAccount > 0 AndAlso pl.AmountField = AmountField.Cost AndAlso pl.Factor = 1D Then
                        postAccount = Order.GetCustomer.PostingExtraAccount
                    Else
                        postAccount = pl.Debit
                    End If
                Case Else
                    postAccount = pl.Debit
            End Select
            v = New Voucher(origin)
            v.VoucherNo = VoucherNo
            v.Department = OrderLine.Department.DepartmentNo
            v.Project = OrderLine.Project.ProjectNo
            v.AcObject = OrderLine.AcObject.AcObjectNo
            v.VoucherDate = VoucherDate
            v.Description = voucherDescription
            v.Amount = Math.Round(lineAmount, 2, MidpointRounding.AwayFromZero)
            If DeliveredFactor <> 1D Then
                v.Amount *= DeliveredFactor
            End If
            v.Account = postAccount
            v.AccountType = AccountTypeEnum.CashBankOther
            If v.Account = 0 Then Throw New WarningException("Kunne ikke legge til bilag for ektraføring, debit kontoen var 0 (Hovedgruppe " & OrderLine.Article.PostingGroup.Name & ", mva " & OrderLine.VatPercentage & ")")
            AddVoucher(v, vouchers)
        Next
    End Sub

    ''' <summary>
    ''' Prints straight to the chosen printer; Using disposes the document and its print settings
    ''' afterwards.
    ''' </summary>
    Public Shared Sub PrintVouchersA4(printer As String, vouchers As List(Of Voucher), heading As String)
        Using doc As New VouchersPrintDocument(printer, vouchers, heading)
            doc.Print()
        End Using
    End Sub
    ''' <summary>
    ''' The dialog takes the full working-area height, and its width follows the A4 ratio of 827 by
    ''' 1169 hundredths of an inch. For example, a height of 1040 gives 1040 / 1169 * 827, about
    ''' 735.7, which CInt makes 736. The result is then capped to the screen width.
    ''' </summary>
    Public Shared Sub PreviewVouchersA4(printer As String, vouchers As List(Of Voucher), heading As String)
        Using dlg As New PrintPreviewDialog()
            Using doc As New VouchersPrintDocument(printer, vouchers, heading)
                dlg.Document = doc
                dlg.StartPosition = FormStartPosition.CenterScreen
                dlg.Height = My.Computer.Screen.WorkingArea.Height
                dlg.Width = CInt(dlg.Height / 1169.0R * 827)
                If dlg.Width > My.Computer.Screen.WorkingArea.Width Then
                    dlg.Width = My.Computer.Screen.WorkingArea.Width
                End If
                dlg.Name = "Bilag"
                dlg.PrintPreviewControl.Zoom = 1
                dlg.PrintPreviewControl.AutoZoom = True
                dlg.ShowDialog()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Prints through a PreviewPrintController, which renders every page into memory without
    ''' sending anything to a printer. Each page image is then stretched over one PDF page of the
    ''' same paper kind and orientation. Returns Nothing when no page was produced.
    ''' DefaultPageSettings is read after Print, so it reflects the A4 portrait setup made in
    ''' OnBeginPrint.
    ''' </summary>
    Public Shared Function GetPdf(printer As String, vouchers As List(Of Voucher), heading As String) As C1.C1Pdf.C1PdfDocument
        Using doc As New VouchersPrintDocument(printer, vouchers, heading)
            Dim printController As PreviewPrintController = New PreviewPrintController()
            doc.PrintController = printController
            doc.Print()
            Dim pages As System.Drawing.Printing.PreviewPageInfo() = printController.GetPreviewPageInfo()
            If pages.Length > 0 Then
                Dim pdf As New C1.C1Pdf.C1PdfDocument(doc.DefaultPageSettings.PaperSize.Kind, doc.DefaultPageSettings.Landscape)
                pdf.FontType = C1.C1Pdf.FontTypeEnum.Embedded
                pdf.DrawImage(pages(0).Image, pdf.PageRectangle)
                For i As Integer = 1 To pages.Length - 1
                    pdf.NewPage()
                    pdf.DrawImage(pages(i).Image, pdf.PageRectangle)
                Next
                Return pdf
            Else
                Return Nothing
            End If
        End Using
    End Function

    ''' <summary>
    ''' Keeps position state between OnPrintPage calls so that rows and the account summary continue
    ''' on the next page. OnBeginPrint resets the counters for each print run. The column layout is
    ''' measured once per instance and reused.
    ''' </summary>
    Public Class VouchersPrintDocument
        Inherits System.Drawing.Printing.PrintDocument

        Private mVouchers As List(Of Voucher)
        Private mCreditTotal As Decimal
        Private mDebitTotal As Decimal
        ''' <summary>
        ''' Index of the next voucher to consider; it survives page breaks.
        ''' </summary>
        Private mCurrentPos As Integer
        ''' <summary>
        ''' Index into the sorted summary keys of the next summary row; 0 also means the debit and
        ''' credit totals are still due.
        ''' </summary>
        Private mCurrentSummaryPos As Integer
        Private mCurrentPageNo As Integer
        Private mSetup As Setup
        Private mHeading As String

        Private mStdFont As Font
        Private mBldFont As Font
        Private mLrgFont As Font
        Private mCenter As StringFormat
        Private mRight As StringFormat

        ''' <summary>
        ''' The Pos fields of department, project and object also act as flags. Measuring sets them
        ''' to 1 when any voucher has such a value, and they are then replaced by x positions. A
        ''' value of 0 hides the column.
        ''' </summary>
        Private mDebetWidth As Single
        Private mDebetPos As Single
        Private mCreditWidth As Single
        Private mCreditPos As Single
        Private mVoucherNoWidth As Single
        Private mVatCodeWidth As Single
        Private mVatCodePos As Single
        Private mAmountWidth As Single
        Private mBrtoAmountWidth As Single
        Private mAmountPos As Single
        Private mBrtoAmountPos As Single
        Private mDepartmentWidth As Single
        Private mDepartmentPos As Single
        Private mProjectWidth As Single
        Private mProjectPos As Single
        Private mAcObjectWidth As Single
        Private mAcObjectPos As Single
        Private mDescriptionWidth As Single
        ''' <summary>
        ''' The date column has a fixed width; every other width is measured.
        ''' </summary>
        Private mDateWidth As Single = 80.0F
        ''' <summary>
        ''' Per-account sums of printed rows. Customer-type postings are grouped under key -1. The
        ''' dictionary is sorted, so that key prints before any positive account number.
        ''' </summary>
        Private mAccountSummary As New SortedDictionary(Of Integer, Sum)

        Private Class Sum
            Public Property BrtoAmount As Decimal
            Public Property Amount As Decimal
        End Class

        ''' <summary>
        ''' Printer choice: the argument if not empty, else the printer in Setup, else the system
        ''' default. Any printer that is not valid raises a warning.
        ''' </summary>
        Public Sub New(printer As String, vouchers As List(Of Voucher), heading As String)
            If mSetup Is Nothing Then
                mSetup = New Setup
            End If
            If printer <> String.Empty Then
                PrinterSettings.PrinterName = printer
            ElseIf mSetup.Printer <> String.Empty Then
                PrinterSettings.PrinterName = mSetup.Printer
            End If
            If Not PrinterSettings.IsValid Then Throw New WarningException("Ugyldig skriver:" + PrinterSettings.PrinterName)

            mStdFont = New Font("Calibri", 11, FontStyle.Regular)
            ' GDI+ substitutes another family when Calibri is not installed, and Font.Name reports
            ' the substitute, so this check switches to Arial at a slightly smaller size.
            If mStdFont.Name <> "Calibri" Then
                mStdFont = New Font("Arial", 10, FontStyle.Regular)
            End If

            mBldFont = New Font("Calibri", 11, FontStyle.Bold)
            If mBldFont.Name <> "Calibri" Then
                mBldFont = New Font("Arial", 10, FontStyle.Bold)
            End If

            mLrgFont = New Font("Calibri", 16, FontStyle.Regular)
            If mLrgFont.Name <> "Calibri" Then
                mLrgFont = New Font("Arial", 15, FontStyle.Regular)
            End If

            mCenter = New StringFormat()
            mCenter.Alignment = StringAlignment.Center
            mCenter.FormatFlags = StringFormatFlags.NoWrap

            mRight = New StringFormat()
            mRight.Alignment = StringAlignment.Far
            ' Unlike mCenter, right-aligned text may wrap within its rectangle.
            mRight.FormatFlags = 0

            mVouchers = vouchers
            mHeading = heading
        End Sub

        ''' <summary>
        ''' Runs before the first page of each print run. It resets totals, positions and the
        ''' summary, so the same document can be printed again, for example from the preview dialog.
        ''' The paper is forced to A4 portrait with margins of 40 hundredths of an inch, and drawing
        ''' origins at the margins.
        ''' </summary>
        Protected Overrides Sub OnBeginPrint(ByVal e As System.Drawing.Printing.PrintEventArgs)
            mCreditTotal = 0
            mDebitTotal = 0
            mCurrentPageNo = 0
            mCurrentPos = 0
            mCurrentSummaryPos = 0
            mAccountSummary.Clear()
            DefaultPageSettings.Margins = New Printing.Margins(40, 40, 40, 40)
            Me.OriginAtMargins = True
            ' Prefers an A4 size that the printer reports and falls back to a custom 827 by 1169
            ' size marked as A4.
            If DefaultPageSettings.PaperSize.Kind <> Drawing.Printing.PaperKind.A4 Then
                For Each ps As PaperSize In PrinterSettings.PaperSizes
                    If ps.Kind = PaperKind.A4 Then
                        DefaultPageSettings.PaperSize = ps
                        Exit For
                    End If
                Next
                If DefaultPageSettings.PaperSize.Kind <> PaperKind.A4 Then
                    DefaultPageSettings.PaperSize = New PaperSize("A4", 827, 1169)
                    DefaultPageSettings.PaperSize.RawKind = CType(Drawing.Printing.PaperKind.A4, Integer)
                End If
            End If
            If DefaultPageSettings.Landscape Then
                DefaultPageSettings.Landscape = False
            End If
        End Sub

        Protected Overrides Sub OnPrintPage(e As System.Drawing.Printing.PrintPageEventArgs)
            ' In preview the output is shifted by the printer's hard margins, so previewed pages
            ' line up with printed ones when OriginAtMargins is set.
            If PrintController.IsPreview Then
                e.Graphics.TranslateTransform(e.PageSettings.HardMarginX, e.PageSettings.HardMarginY)
            End If
            Dim x As Integer = 0
            Dim w As Integer = e.MarginBounds.Width
            ' A width of 0 means this instance has not been laid out yet. Header texts and all
            ' voucher values are measured, and each column gets the widest of them. The layout is
            ' kept for later pages and later print runs.
            If mAmountWidth = 0 Then
                mVatCodeWidth = e.Graphics.MeasureString("Mva", mBldFont).Width
                mAmountWidth = e.Graphics.MeasureString("Beløp", mBldFont).Width
                mBrtoAmountWidth = e.Graphics.MeasureString("Netto", mBldFont).Width
                mVoucherNoWidth = e.Graphics.MeasureString("Bilag", mBldFont).Width
                mDepartmentWidth = e.Graphics.MeasureString("Avd", mBldFont).Width
                mProjectWidth = e.Graphics.MeasureString("Pro", mBldFont).Width
                mAcObjectWidth = e.Graphics.MeasureString("Obj", mBldFont).Width
                mDebetWidth = e.Graphics.MeasureString("Debet", mBldFont).Width
                mCreditWidth = e.Graphics.MeasureString("Kredit", mBldFont).Width

                For Each v As Voucher In mVouchers
                    If v.Department > 0 Then
                        mDepartmentPos = 1
                        Dim vd As Single = e.Graphics.MeasureString(v.Department.ToString, mStdFont).Width
                        If vd > mDepartmentWidth Then
                            mDepartmentWidth = vd
                        End If
                    End If
                    If v.Project > 0 Then
                        mProjectPos = 1
                        Dim vd As Single = e.Graphics.MeasureString(v.Project.ToString, mStdFont).Width
                        If vd > mProjectWidth Then
                            mProjectWidth = vd
                        End If
                    End If
                    If v.AcObject > 0 Then
                        mAcObjectPos = 1
                        Dim vd As Single = e.Graphics.MeasureString(v.AcObject.ToString, mStdFont).Width
                        If vd > mAcObjectWidth Then
                            mAcObjectWidth = vd
                        End If
                    End If
                    Dim va As Single = e.Graphics.MeasureString(v.Amount.ToString("n"), mStdFont).Width
                    If va > mAmountWidth Then
                        mAmountWidth = va
                    End If
                    Dim vb As Single = e.Graphics.MeasureString(v.BrtoAmount.ToString("n"), mStdFont).Width
                    If vb > mBrtoAmountWidth Then
                        mBrtoAmountWidth = vb
                    End If
                    Dim vc As Single = e.Graphics.MeasureString(v.VoucherNo.ToString, mStdFont).Width
                    If vc > mVoucherNoWidth Then
                        mVoucherNoWidth = vc
                    End If
                    Dim vf As Single = e.Graphics.MeasureString(v.Credit.ToString, mStdFont).Width
                    If vf > mCreditWidth Then
                        mCreditWidth = vf
                    End If
                    Dim vg As Single = e.Graphics.MeasureString(v.Debit.ToString, mStdFont).Width
                    If vg > mDebetWidth Then
                        mDebetWidth = vg
                    End If
                    Dim ve As Single = e.Graphics.MeasureString(v.VatPercentage.ToString("0.#'%'"), mStdFont).Width
                    If ve > mVatCodeWidth Then
                        mVatCodeWidth = ve
                    End If
                Next
                ' Columns are placed right to left from the margin width with gaps of 10. For
                ' example, with w 747 and an amount width of 60, the amount column starts at 687;
                ' a VAT width of 40 then puts the VAT column at 637.
                mAmountPos = w - mAmountWidth
                mVatCodePos = mAmountPos - 10 - mVatCodeWidth
                mBrtoAmountPos = mVatCodePos - 10 - mBrtoAmountWidth
                mCreditPos = mBrtoAmountPos - 10 - mCreditWidth
                mDebetPos = mCreditPos - 10 - mDebetWidth
                ' The text column starts after the voucher number, a gap of 10, the date and
                ' another gap of 10. The remaining 10 of the 30 leaves a gap before the debit
                ' column.
                mDescriptionWidth = mDebetPos - 30 - mVoucherNoWidth - mDateWidth
                ' Optional columns are inserted left of Debit in the order object, project,
                ' department. Each one takes its width plus a gap away from the description.
                If mAcObjectPos > 0 Then
                    mAcObjectPos = mDebetPos - 10 - mAcObjectWidth
                    mDescriptionWidth -= mAcObjectWidth + 10
                End If
                If mProjectPos > 0 Then
                    mProjectPos = If(mAcObjectPos > 0, mAcObjectPos, mDebetPos) - 10 - mProjectWidth
                    mDescriptionWidth -= mProjectWidth + 10
                End If
                If mDepartmentPos > 0 Then
                    mDepartmentPos = If(mProjectPos > 0, mProjectPos, If(mAcObjectPos > 0, mAcObjectPos, mDebetPos)) - 10 - mDepartmentWidth
                    mDescriptionWidth -= mDepartmentWidth + 10
                End If
            End If

            ' The logo is drawn 80 high with its aspect kept. Any logo wider than 280 is set to
            ' 260 wide and its height is recalculated; for example, 400 by 100 becomes 260 by 65.
            Dim logo As Image = mSetup.Logo
            Dim y As Integer = 0
            Dim ymax As Single = e.MarginBounds.Height
            Dim logoHeight As Integer = 80
            If logo IsNot Nothing Then
                Dim logoWidth As Integer = CInt(logoHeight * logo.Width / logo.Height)
                If logoWidth > 280 Then
                    logoWidth = 260
                    logoHeight = CInt(logoWidth * logo.Height / logo.Width)
                End If
                Dim logoX As Integer = 0
                e.Graphics.DrawImage(logo, New RectangleF(logoX, y, logoWidth, logoHeight))
            End If
            If String.IsNullOrEmpty(mSetup.Name2) Then
                e.Graphics.DrawString(mSetup.Name, mStdFont, Brushes.Black, New RectangleF(x, y, w, mStdFont.GetHeight(e.Graphics)), mCenter)
            Else
                e.Graphics.DrawString(mSetup.Name + ", " + mSetup.Name2, mStdFont, Brushes.Black, New RectangleF(x, y, w, mStdFont.GetHeight(e.Graphics)), mCenter)
            End If
            y += mStdFont.GetHeight(e.Graphics)
            e.Graphics.DrawString(mSetup.MailingAddress + ", " + mSetup.MailingZip + " " + mSetup.MailingCity, mStdFont, Brushes.Black, New RectangleF(x, y, w, mStdFont.GetHeight(e.Graphics)), mCenter)
            y += mStdFont.GetHeight(e.Graphics)
            Dim line2 As String = Nothing
            If Not String.IsNullOrEmpty(mSetup.Telephone) Then line2 = "Tlf: " + mSetup.Telephone
            If Not String.IsNullOrEmpty(mSetup.CompanyEmail) Then
                If String.IsNullOrEmpty(line2) Then
                    line2 = mSetup.CompanyEmail
                Else
                    line2 += " - " + mSetup.CompanyEmail
                End If
            End If
            e.Graphics.DrawString(line2, mStdFont, Brushes.Black, New RectangleF(x, y, w, mStdFont.GetHeight(e.Graphics)), mCenter)
            y += mStdFont.GetHeight(e.Graphics)
            e.Graphics.DrawString("Org.nr: " + mSetup.CompanyNo, mStdFont, Brushes.Black, New RectangleF(x, y, w, mStdFont.GetHeight(e.Graphics)), mCenter)
            y += mStdFont.GetHeight(e.Graphics)
            ' The header block is at least as tall as the logo plus 10, so the rule line never
            ' cuts through the logo.
            If logoHeight + 10 > y Then
                y = logoHeight + 10
            End If
            e.Graphics.DrawLine(Pens.Black, x, y, w, y)
            y += 1
            ' Remembered so the page number can be drawn at the end, once HasMorePages is known.
            Dim yHdrMax As Integer = y
            e.Graphics.DrawString(Now.ToShortDateString, mStdFont, Brushes.Black, CSng(x), CSng(y))
            e.Graphics.DrawString(Now.ToShortTimeString, mStdFont, Brushes.Black, CSng(x), y + mStdFont.GetHeight(e.Graphics))

            e.Graphics.DrawString(mHeading, mLrgFont, Brushes.Black, New RectangleF(x, y, w, mLrgFont.GetHeight(e.Graphics)), mCenter)
            y += mLrgFont.GetHeight(e.Graphics)
            e.Graphics.DrawString("Regnskapsbunt", mLrgFont, Brushes.Black, New RectangleF(x, y, w, mLrgFont.GetHeight(e.Graphics)), mCenter)
            y += mLrgFont.GetHeight(e.Graphics) + 10

            e.Graphics.DrawLine(Pens.Black, x, y, w, y)
            y += 3

            e.Graphics.DrawString("Bilag", mBldFont, Brushes.Black, New RectangleF(x, y, mVoucherNoWidth, mBldFont.GetHeight(e.Graphics)))
            e.Graphics.DrawString("Dato", mBldFont, Brushes.Black, New RectangleF(x + mVoucherNoWidth + 10, y, mDateWidth, mBldFont.GetHeight(e.Graphics)))
            e.Graphics.DrawString("Tekst", mBldFont, Brushes.Black, New RectangleF(x + mVoucherNoWidth + 20 + mDateWidth, y, mDescriptionWidth, mBldFont.GetHeight(e.Graphics)))

            If mDepartmentPos > 0 Then
                e.Graphics.DrawString("Avd", mBldFont, Brushes.Black, New RectangleF(mDepartmentPos, y, mDepartmentWidth, mBldFont.GetHeight(e.Graphics)), mRight)
            End If
            If mProjectPos > 0 Then
                e.Graphics.DrawString("Pro", mBldFont, Brushes.Black, New RectangleF(mProjectPos, y, mProjectWidth, mBldFont.GetHeight(e.Graphics)), mRight)
            End If
            If mAcObjectPos > 0 Then
                e.Graphics.DrawString("Obj", mBldFont, Brushes.Black, New RectangleF(mAcObjectPos, y, mAcObjectWidth, mBldFont.GetHeight(e.Graphics)), mRight)
            End If

            e.Graphics.DrawString("Debet", mBldFont, Brushes.Black, New RectangleF(mDebetPos, y, mDebetWidth, mBldFont.GetHeight(e.Graphics)), mRight)
            e.Graphics.DrawString("Kredit", mBldFont, Brushes.Black, New RectangleF(mCreditPos, y, mCreditWidth, mBldFont.GetHeight(e.Graphics)), mRight)
            e.Graphics.DrawString("Beløp", mBldFont, Brushes.Black, New RectangleF(mBrtoAmountPos, y, mBrtoAmountWidth, mBldFont.GetHeight(e.Graphics)), mRight)
            e.Graphics.DrawString("Mva", mBldFont, Brushes.Black, New RectangleF(mVatCodePos, y, mVatCodeWidth, mBldFont.GetHeight(e.Graphics)), mRight)
            e.Graphics.DrawString("Netto", mBldFont, Brushes.Black, New RectangleF(mAmountPos, y, mAmountWidth, mBldFont.GetHeight(e.Graphics)), mRight)
            y += mBldFont.GetHeight(e.Graphics)
            e.Graphics.DrawLine(Pens.Black, x, y, w, y)
            Dim yVchMax As Integer = y + 5
            y = yVchMax
            ' Rows with a negative VatCode are skipped without using space. When fewer than 15
            ' units remain, the loop stops and mCurrentPos keeps the next row for the following
            ' page.
            While mCurrentPos < mVouchers.Count
                If mVouchers(mCurrentPos).VatCode >= 0 Then
                    If y + 15 >= ymax Then
                        Exit While
                    End If
                    ' Totals add up the unsigned gross per side, and only for rows that were
                    ' actually printed.
                    If mVouchers(mCurrentPos).Debit > 0 Then
                        mDebitTotal += mVouchers(mCurrentPos).AccountingBrtoAmount
                    End If
                    If mVouchers(mCurrentPos).Credit > 0 Then
                        mCreditTotal += mVouchers(mCurrentPos).AccountingBrtoAmount
                    End If
                    Dim s As Sum
                    ' Customer-type accounts share the summary key -1. All other postings are
                    ' summed per account number with their signed amounts.
                    If mVouchers(mCurrentPos).AccountType <> AccountTypeEnum.Customer Then
                        If Not mAccountSummary.TryGetValue(mVouchers(mCurrentPos).Account, s) Then
                            s = New Sum
                            mAccountSummary.Add(mVouchers(mCurrentPos).Account, s)
                        End If
                    Else
                        If Not mAccountSummary.TryGetValue(-1, s) Then
                            s = New Sum
                            mAccountSummary.Add(-1, s)
                        End If
                    End If
                    s.Amount += mVouchers(mCurrentPos).Amount
                    s.BrtoAmount += mVouchers(mCurrentPos).BrtoAmount

                    e.Graphics.DrawString(CStr(mVouchers(mCurrentPos).VoucherNo), mStdFont, Brushes.Black, New RectangleF(x, y, mVoucherNoWidth, mStdFont.GetHeight(e.Graphics)), mRight)
                    e.Graphics.DrawString(mVouchers(mCurrentPos).VoucherDate.ToShortDateString, mStdFont, Brushes.Black, New RectangleF(x + mVoucherNoWidth + 10, y, mDateWidth, mStdFont.GetHeight(e.Graphics)), mRight)
                    e.Graphics.DrawString(mVouchers(mCurrentPos).Description, mStdFont, Brushes.Black, New RectangleF(x + mVoucherNoWidth + 20 + mDateWidth, y, mDescriptionWidth, mStdFont.GetHeight(e.Graphics)))
                    If mVouchers(mCurrentPos).Department > 0 Then
                        e.Graphics.DrawString(CStr(mVouchers(mCurrentPos).Department), mStdFont, Brushes.Black, New RectangleF(mDepartmentPos, y, mDepartmentWidth, mStdFont.GetHeight(e.Graphics)), mRight)
                    End If
                    If mVouchers(mCurrentPos).Project > 0 Then
                        e.Graphics.DrawString(CStr(mVouchers(mCurrentPos).Project), mStdFont, Brushes.Black, New RectangleF(mProjectPos, y, mProjectWidth, mStdFont.GetHeight(e.Graphics)), mRight)
                    End If
                    If mVouchers(mCurrentPos).AcObject > 0 Then
                        e.Graphics.DrawString(CStr(mVouchers(mCurrentPos).AcObject), mStdFont, Brushes.Black, New RectangleF(mAcObjectPos, y, mAcObjectWidth, mStdFont.GetHeight(e.Graphics)), mRight)
                    End If
                    e.Graphics.DrawString(CStr(mVouchers(mCurrentPos).Debit), mStdFont, Brushes.Black, New RectangleF(mDebetPos, y, mDebetWidth, mStdFont.GetHeight(e.Graphics)), mRight)
                    e.Graphics.DrawString(CStr(mVouchers(mCurrentPos).Credit), mStdFont, Brushes.Black, New RectangleF(mCreditPos, y, mCreditWidth, mStdFont.GetHeight(e.Graphics)), mRight)
                    e.Graphics.DrawString(mVouchers(mCurrentPos).AccountingBrtoAmount.ToString("n"), mStdFont, Brushes.Black, New RectangleF(mBrtoAmountPos, y, mBrtoAmountWidth, mStdFont.GetHeight(e.Graphics)), mRight)
                    e.Graphics.DrawString(mVouchers(mCurrentPos).VatPercentage.ToString("0.#'%'"), mStdFont, Brushes.Black, New RectangleF(mVatCodePos, y, mVatCodeWidth, mStdFont.GetHeight(e.Graphics)), mRight)
                    e.Graphics.DrawString(mVouchers(mCurrentPos).AccountingAmount.ToString("n"), mStdFont, Brushes.Black, New RectangleF(mAmountPos, y, mAmountWidth, mStdFont.GetHeight(e.Graphics)), mRight)
                    y += mStdFont.GetHeight(e.Graphics)
                    mCurrentPos += 1
                Else
                    mCurrentPos += 1
                End If
            End While
            e.Graphics.DrawLine(Pens.Black, x, y, w, y)
            y += 5
            ' Totals and summary start only after every row has been printed. Totals are drawn
            ' while no summary row has been printed yet.
            If mCurrentPos >= mVouchers.Count Then
                If y + mStdFont.GetHeight(e.Graphics) <= ymax Then
                    If mCurrentSummaryPos = 0 Then
                        e.Graphics.DrawString("Sum debet/kredit", mStdFont, Brushes.Black, New RectangleF(mCreditPos - 420, y, 300, mStdFont.GetHeight(e.Graphics)), mRight)
                        e.Graphics.DrawString(mDebitTotal.ToString("n"), mStdFont, Brushes.Black, New RectangleF(mCreditPos - 110, y, 100, mStdFont.GetHeight(e.Graphics)), mRight)
                        e.Graphics.DrawString(mCreditTotal.ToString("n"), mStdFont, Brushes.Black, New RectangleF(mCreditPos, y, 100, mStdFont.GetHeight(e.Graphics)))
                        y += mStdFont.GetHeight(e.Graphics)
                        e.Graphics.DrawLine(Pens.Black, x, y, w, y)
                        y += 5
                    End If
                Else
                    e.HasMorePages = True
                End If
                ' The summary header is drawn only when it and at least one row fit. Otherwise the
                ' page ends and the summary starts on the next page.
                If (y + mBldFont.GetHeight(e.Graphics) + mStdFont.GetHeight(e.Graphics) <= ymax) Then
                    e.Graphics.DrawString("Konto", mBldFont, Brushes.Black, New RectangleF(CSng((e.MarginBounds.Width / 2) - 150), CSng(y), 100, mStdFont.GetHeight(e.Graphics)))
                    e.Graphics.DrawString("Brutto", mBldFont, Brushes.Black, New RectangleF(CSng((e.MarginBounds.Width / 2) - 50), CSng(y), 100, mStdFont.GetHeight(e.Graphics)), mRight)
                    e.Graphics.DrawString("Netto", mBldFont, Brushes.Black, New RectangleF(CSng((e.MarginBounds.Width / 2) + 50), CSng(y), 100, mStdFont.GetHeight(e.Graphics)), mRight)
                    y += mBldFont.GetHeight(e.Graphics)
                    ' The sorted keys are copied on every page, so mCurrentSummaryPos keeps
                    ' pointing into the same ascending order.
                    Dim k(0 To mAccountSummary.Count - 1) As Integer
                    mAccountSummary.Keys.CopyTo(k, 0)
                    While mCurrentSummaryPos < mAccountSummary.Count
                        If y + mStdFont.GetHeight(e.Graphics) <= ymax Then
                            If k(mCurrentSummaryPos) = -1 Then
                                e.Graphics.DrawString("Kundeposter", mStdFont, Brushes.Black, New RectangleF(CSng((e.MarginBounds.Width / 2) - 150), y, 100, mStdFont.GetHeight(e.Graphics)))
                            Else
                                e.Graphics.DrawString(CStr(k(mCurrentSummaryPos)), mStdFont, Brushes.Black, New RectangleF(CSng((e.MarginBounds.Width / 2) - 150), CSng(y), 100, mStdFont.GetHeight(e.Graphics)))
                            End If
                            e.Graphics.DrawString(mAccountSummary.Item(k(mCurrentSummaryPos)).BrtoAmount.ToString("n"), mStdFont, Brushes.Black, New RectangleF(CSng((e.MarginBounds.Width / 2) - 50), y, 100, mStdFont.GetHeight(e.Graphics)), mRight)
                            e.Graphics.DrawString(mAccountSummary.Item(k(mCurrentSummaryPos)).Amount.ToString("n"), mStdFont, Brushes.Black, New RectangleF(CSng((e.MarginBounds.Width / 2) + 50), y, 100, mStdFont.GetHeight(e.Graphics)), mRight)
                            y += mStdFont.GetHeight(e.Graphics)
                            mCurrentSummaryPos += 1
                        Else
                            e.HasMorePages = True
                            Exit While
                        End If
                    End While
                Else
                    e.HasMorePages = True
                End If
            Else
                e.HasMorePages = True
            End If
            ' The total page count is known only on the last page, so only that page shows "of n";
            ' earlier pages show their number alone.
            mCurrentPageNo += 1
            If e.HasMorePages Then
                e.Graphics.DrawString("Side " & mCurrentPageNo.ToString, mStdFont, Brushes.Black, New RectangleF(w - 150, yHdrMax, 150, mStdFont.GetHeight(e.Graphics)), mRight)
            Else
                e.Graphics.DrawString("Side " & mCurrentPageNo.ToString & " av " & mCurrentPageNo.ToString, mStdFont, Brushes.Black, New RectangleF(w - 150, yHdrMax, 150, mStdFont.GetHeight(e.Graphics)), mRight)
            End If
        End Sub
    End Class

End Class
