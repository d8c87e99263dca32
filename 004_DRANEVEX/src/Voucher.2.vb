' Turns order lines into double-entry accounting vouchers, and prints, previews or exports them as
' an A4 journal listing. CalculateVouchersFromOrderLines walks an order line and its sub lines.
' GenerateVouchersFromOrderLines builds the sales, VAT, free-sale, rounding and posting-group
' vouchers for a single line. Every voucher goes through AddVoucher, which merges it into the
' caller's list when an equal voucher is already there. Amounts are signed, with negative meaning
' credit, and Debit, Credit and the Accounting* properties turn that sign into separate account
' columns and absolute values. VouchersPrintDocument renders the list page by page and keeps its
' read position and running totals in fields between OnPrintPage calls, while the three shared
' print methods differ only in how the output is delivered.
Imports C1.C1Pdf
Imports System.ComponentModel
Imports System.Drawing.Printing
Imports System.Windows.Forms

''' <summary>
''' One accounting posting line. Equal instances are summed together by AddVoucher, and sorting goes
''' by VoucherNo, AccountType, Account, then VoucherDate.
''' </summary>
Public Class Voucher
	Implements IComparable(Of Voucher)

#Region "Public fields"
	''' <summary>
	''' Given by the constructor; it is not part of Equals or CompareTo.
	''' </summary>
	Public VoucherOrigin As VoucherOriginEnum
	Public VoucherType As VoucherTypeEnum
	Public VoucherNo As Integer
	Public InvoiceNo As Integer
	Public VoucherDate As Date
	Public Currency As String
	Public CurrencyAmount As Decimal
	''' <summary>
	''' Sales vouchers carry the posting group's VAT id here, while -1 marks postings to a VAT
	''' account. VouchersPrintDocument leaves every voucher with a negative code out of its rows.
	''' </summary>
	Public VatCode As Integer
	Public VatPercentage As Decimal
	''' <summary>
	''' Filled from the posting group when a voucher goes to a free account, or when its VatCode
	''' ends up 0.
	''' </summary>
	Public FreeVatCode As String
	Public KidCode As String
	Public DueDate As Date?
	Public Customer As DRANEVEX.Customer
#End Region 'Public fields

#Region "Private fields"

	Private _AccountType As AccountTypeEnum
	''' <summary>
	''' Raw text. The Description property may append the currency amount, while Equals compares
	''' this raw value.
	''' </summary>
	Private mDescription As String
	''' <summary>
	''' Project, department and AcObject are stored as 0 whenever the matching SetupUI switch is
	''' off; see their setters.
	''' </summary>
	Private mProject As Integer
	Private mDepartment As Integer
	Private mAcObject As Integer
	Private _Account As Integer
	''' <summary>
	''' Signed net amount: positive values land in the debit column and negative ones in credit (see
	''' Debit/Credit).
	''' </summary>
	Private _Amount As Decimal
	Private _VatAmount As Decimal

#End Region 'Private fields

#Region "Public properties"

	Public Property Description() As String
		Get
			' Example: text "Salg", CurrencyAmount 12.5 and Currency "EUR" give "Salg(12.50 EUR)",
			' with the separators of the current culture's "n" format. A zero currency amount
			' returns the raw text unchanged.
			If CurrencyAmount <> 0 Then
				Return mDescription & "(" & CurrencyAmount.ToString("n") & " " & Currency & ")"
			Else
				Return mDescription
			End If
		End Get
		Set(ByVal value As String)
			mDescription = value
		End Set
	End Property

	Public Property Account() As Integer
		Get
			Return _Account
		End Get
		Set(ByVal value As Integer)
			_Account = value
		End Set
	End Property

	''' <summary>
	''' Returns Account for a debit posting, else 0. A zero net amount falls back to the sign of
	''' BrtoAmount, so Amount 0 with VatAmount -25 counts as credit, and Amount 0 with VatAmount 0
	''' counts as debit.
	''' </summary>
	Public ReadOnly Property Debit As Integer
		Get
			If Me.Amount < 0 OrElse (Me.Amount = 0 AndAlso Me.BrtoAmount < 0) Then
				Return 0
			Else
				Return Me.Account
			End If
		End Get
	End Property
	''' <summary>
	''' Uses the same test as Debit with the results swapped, so the two properties never both
	''' return the account.
	''' </summary>
	Public ReadOnly Property Credit As Integer
		Get
			If Me.Amount < 0 OrElse (Me.Amount = 0 AndAlso Me.BrtoAmount < 0) Then
				Return Me.Account
			Else
				Return 0
			End If
		End Get
	End Property

	''' <summary>
	''' Absolute values for the printed columns; the direction is shown by Debit/Credit instead of
	''' by the sign.
	''' </summary>
	Public ReadOnly Property AccountingAmount As Decimal
		Get
			Return Math.Abs(Amount)
		End Get
	End Property

	Public ReadOnly Property AccountingBrtoAmount As Decimal
		Get
			Return Math.Abs(BrtoAmount)
		End Get
	End Property
	Public ReadOnly Property AccountingCurrencyAmount As Decimal
		Get
			Return Math.Abs(CurrencyAmount)
		End Get
	End Property

	Public Property Amount() As Decimal
		Get
			Return _Amount
		End Get
		Set(ByVal value As Decimal)
			_Amount = value
		End Set
	End Property

	Public Property VatAmount() As Decimal
		Get
			Return _VatAmount
		End Get
		Set(ByVal value As Decimal)
			_VatAmount = value
		End Set
	End Property

	''' <summary>
	''' Gross amount, net plus VAT. Example: Amount -100 with VatAmount -25 gives -125, which is a
	''' credit.
	''' </summary>
	Public ReadOnly Property BrtoAmount() As Decimal
		Get
			Return Amount + VatAmount
		End Get
	End Property

	Public ReadOnly Property AccoutingVatAmount() As Decimal
		Get
			Return Math.Abs(VatAmount)
		End Get
	End Property

	Public Property AccountType As AccountTypeEnum
		Get
			Return _AccountType
		End Get
		Set(ByVal value As AccountTypeEnum)
			_AccountType = value
		End Set
	End Property

	Public Property Project() As Integer
		Get
			Return mProject
		End Get
		Set(ByVal value As Integer)
			' When SetupUI.GetPostProject() is false, 0 is stored whatever is assigned. The
			' project then takes part in Equals and in printing only while project posting is on.
			If SetupUI.GetPostProject() Then mProject = value Else mProject = 0
		End Set
	End Property

	Public Property Department() As Integer
		Get
			Return mDepartment
		End Get
		Set(ByVal value As Integer)
			' Same gating as Project, using the department switch.
			If SetupUI.GetPostDepartment() Then mDepartment = value Else mDepartment = 0
		End Set
	End Property

	Public Property AcObject() As Integer
		Get
			Return mAcObject
		End Get
		Set(ByVal value As Integer)
			' Same gating as Project, using the AcObject switch.
			If SetupUI.GetPostAcAbject Then mAcObject = value Else mAcObject = 0
		End Set
	End Property

#End Region 'Public properties

#Region "Constructors"

	''' <summary>
	''' Only the origin is set here; all amounts start at 0 and AccountType at the enum's zero
	''' value.
	''' </summary>
	Public Sub New(ByVal origin As VoucherOriginEnum)
		VoucherOrigin = origin
	End Sub

#End Region 'Constructors

#Region "Public methods"

	''' <summary>
	''' Serves as the merge key for AddVoucher through List.IndexOf. Amounts, AccountType,
	''' InvoiceNo, DueDate, Customer and origin are not compared, so vouchers that differ only in
	''' those fields count as the same posting. The raw mDescription is compared, not the
	''' currency-decorated Description.
	''' </summary>
	Public Overrides Function Equals(ByVal obj As Object) As Boolean
		Dim o As Voucher = obj
		If Me.VoucherNo = o.VoucherNo AndAlso _
			Me.VoucherDate = o.VoucherDate AndAlso _
			Me.mDescription = o.mDescription AndAlso _
			Me.Account = o.Account AndAlso _
			Me.VatCode = o.VatCode AndAlso _
			Me.VatPercentage = o.VatPercentage AndAlso _
			Me.KidCode = o.KidCode AndAlso _
			Me.Department = o.Department AndAlso _
			Me.Project = o.Project AndAlso _
			Me.AcObject = o.AcObject AndAlso _
			Me.Currency = o.Currency AndAlso _
			Me.FreeVatCode = o.FreeVatCode Then Return True
		Return False
	End Function

	''' <summary>
	''' Each level is consulted only when the earlier ones are equal. Example: two vouchers with
	''' VoucherNo 7 and the same AccountType sort by account, so 1500 comes before 3000; equal
	''' accounts then sort by date.
	''' </summary>
	Public Function CompareTo(other As Voucher) As Integer Implements IComparable(Of Voucher).CompareTo
		Dim r = Me.VoucherNo.CompareTo(other.VoucherNo)
		Select Case r
			Case -1
				Return -1
			Case 1
				Return 1
			Case 0
				r = Me.AccountType.CompareTo(other.AccountType)
				Select Case r
					Case 0
						r = Me.Account.CompareTo(other.Account)
						Select Case r
							Case 0
								Return Me.VoucherDate.CompareTo(other.VoucherDate)
							Case 1
								Return 1
							Case -1
								Return -1
						End Select
					Case 1
						Return 1
					Case -1
						Return -1
				End Select
		End Select
		Return 0
	End Function

	''' <summary>
	''' MemberwiseClone is shallow: the copy shares the Customer reference, while the amounts and
	''' codes are independent values.
	''' </summary>
	Public Function GetCopy() As Voucher
		Return MemberwiseClone()
	End Function

#End Region 'Public methods

#Region "Public shared methods"

	''' <summary>
	''' Adds item to vouchers or folds it into an equal entry already there. All-zero items are
	''' dropped silently and a zero account raises a WarningException. On a match, Amount, VatAmount
	''' and CurrencyAmount are added onto the existing entry and item itself is not kept. Example:
	''' two vouchers for account 3000 with the same number, date, text and codes, holding -80 and
	''' -20, end up as one entry of -100.
	''' </summary>
	Public Shared Sub AddVoucher(ByVal item As Voucher, ByVal vouchers As List(Of Voucher))
		If item.Amount = 0 AndAlso item.VatAmount = 0 AndAlso item.CurrencyAmount = 0 Then Return
		If item.Account = 0 Then Throw New WarningException("Kan ikke legge til bilag uten kontonr: " & item.VoucherNo & " - " & item.VoucherDate.ToShortDateString() & " - " & item.Description & " - " & item.BrtoAmount)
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
	''' Entry point for posting one order line. The ByRef parameters are not reassigned here, and
	''' the caller's vouchers list only grows through AddVoucher.
	''' </summary>
	Public Shared Sub CalculateVouchersFromOrderLines(ByRef OrderLine As OrderLine, ByRef Order As Order, ByVal VoucherNo As Integer, _
																										ByVal VoucherDate As Date, ByRef vouchers As List(Of Voucher), ByVal VoucherDescription As String, ByVal RoundingAccount As Integer, _
																										ByVal origin As VoucherOriginEnum, _
																										Optional ByVal DeliveredFactor As Decimal = 1)

		' Component line types and lines without sub lines are posted directly. Any other line
		' with sub lines has each child posted recursively, and only the gap between its own
		' totals and the children's sum is posted here.
		If OrderLine.LineType = LineType.Komponentvare Or OrderLine.LineType = LineType.KomponentTilbud OrElse OrderLine.SubOrderLines.Count = 0 Then
			GenerateVouchersFromOrderLines(OrderLine, Order, VoucherNo, VoucherDate, vouchers, VoucherDescription, RoundingAccount, origin, DeliveredFactor)
		Else
			' Starts from the parent's totals and subtracts each child's. Example: a parent net of
			' 100.00 with three children of 33.33 leaves 0.01.
			Dim ParentAmount As Decimal = OrderLine.NetAmount
			Dim ParentVatAmount As Decimal = OrderLine.VatAmount
			Dim VatSourceLine As OrderLine = Nothing
			Dim SourceOfVatAmount As OrderLine = Nothing
			' Starting at -1 makes the first child win even when its amount is 0, so both source
			' lines are always set in this branch, which only runs when there are children.
			Dim MaxAmount As Decimal = -1
			Dim MaxVatAmount As Decimal = -1
			For Each childOrderLine As OrderLine In OrderLine.SubOrderLines
				CalculateVouchersFromOrderLines(childOrderLine, Order, VoucherNo, VoucherDate, vouchers, VoucherDescription, RoundingAccount, origin, DeliveredFactor)
				ParentAmount -= childOrderLine.NetAmount
				ParentVatAmount -= childOrderLine.VatAmount

				' Tracks the child with the largest absolute net amount and, separately, the one
				' with the largest absolute VAT; on a tie the earlier child is kept.
				If Math.Abs(childOrderLine.NetAmount) > MaxAmount Then
					MaxAmount = Math.Abs(childOrderLine.NetAmount)
					VatSourceLine = childOrderLine
				End If

				If Math.Abs(childOrderLine.VatAmount) > MaxVatAmount Then
					MaxVatAmount = Math.Abs(childOrderLine.VatAmount)
					SourceOfVatAmount = childOrderLine
				End If
			Next

			' Nothing is posted when the children add up exactly to the parent.
			If ParentAmount <> 0 OrElse ParentVatAmount <> 0 Then
				'post the diff of the component net amount and the sum of subline net amounts
				Dim v As Voucher
				' When there is a VAT gap, the child with the largest VAT supplies the account,
				' dimensions and rate; otherwise the child with the largest net does. After this
				' If, both variables point to the same line.
				If ParentVatAmount <> 0 Then
					VatSourceLine = SourceOfVatAmount
				Else
					SourceOfVatAmount = VatSourceLine
				End If
				Dim Account As Integer = VatSourceLine.Article.PostingGroup.GetVatAccount(VatSourceLine.VatPercentage)
				Dim VatID As Integer = VatSourceLine.Article.PostingGroup.GetVatID(VatSourceLine.VatPercentage)
				' The VAT gap goes to the rate's VAT account with VatCode -1, like the ordinary
				' VAT voucher in GenerateVouchersFromOrderLines.
				If ParentVatAmount <> 0 Then
					'pre the diff of the vat amounts
					v = New Voucher(origin)
					v.VoucherNo = VoucherNo
					v.Department = SourceOfVatAmount.Department.DepartmentNo
					v.Project = SourceOfVatAmount.Project.ProjectNo
					v.AcObject = SourceOfVatAmount.AcObject.AcObjectNo
					v.VoucherDate = VoucherDate
					v.Description = VoucherDescription
					v.Amount = -ParentVatAmount
					v.Account = Account
					v.AccountType = AccountTypeEnum.CashBankOther
					v.VatCode = -1
					If v.Account = 0 Then Throw New WarningException("Kunne ikke legge til øresavrundingsbilag for mva diff mellom komponentvare og underlinjene (ordre id " & Order.ID & ", linje id " & OrderLine.ID & ")")
					AddVoucher(v, vouchers)
				End If

				' The net gap, carrying the VAT gap as its VatAmount, goes to the source child's
				' sales account with the same sign convention as the children's sales vouchers.
				' Example: a gap of 0.01 gives Amount -0.01.
				v = New Voucher(origin)
				Dim PostingAccount As Object = VatSourceLine.Article.PostingGroup.GetAccount(VatSourceLine.VatPercentage)
				v.VoucherNo = VoucherNo
				v.Department = VatSourceLine.Department.DepartmentNo
				v.Project = VatSourceLine.Project.ProjectNo
				v.AcObject = VatSourceLine.AcObject.AcObjectNo
				v.VoucherDate = VoucherDate
				v.Description = VoucherDescription
				v.Amount = -ParentAmount
				v.VatAmount = -ParentVatAmount
				v.Account = PostingAccount
				v.VatCode = VatID
				v.VatPercentage = VatSourceLine.VatPercentage
				If v.VatCode = 0 Then v.FreeVatCode = VatSourceLine.Article.PostingGroup.FreeVatCode
				If v.Account = 0 Then Throw New WarningException("Kunne ikke legge til øresavrundingsbilag for diff mellom komponentvare og underlinjene (ordre id " & Order.ID & ", linje id " & OrderLine.ID & ")")
				AddVoucher(v, vouchers)
			End If
		End If
	End Sub

	''' <summary>
	''' Builds the vouchers for one order line: sales on the VAT base, VAT, a free-sale remainder,
	''' collected rounding, and the extra postings defined by the posting group. DeliveredFactor
	''' scales every amount, and the sub-cent parts it creates on the sales, VAT and free-sale
	''' amounts are gathered and posted once to RoundingAccount.
	''' </summary>
	Private Shared Sub GenerateVouchersFromOrderLines(ByRef OrderLine As OrderLine, ByRef Order As Order, ByVal VoucherNo As Integer, _
																										ByVal VoucherDate As Date, ByRef vouchers As List(Of Voucher), ByVal voucherDescription As String, ByVal RoundingAccount As Integer, _
																										ByVal origin As VoucherOriginEnum, _
																										Optional ByVal DeliveredFactor As Decimal = 1)
		Dim v As Voucher
		' Sum of the sub-cent parts cut off the amounts below; it starts at 0 on each call.
		Dim OrderLineRoundingDiff As Decimal

		' Lines with a VAT rate get split postings; zero-rate lines get a single free-sale voucher
		' in the Else branch.
		If OrderLine.VatPercentage <> 0 Then

			' Share of the net amount that the sales voucher carries; any remainder up to
			' NetAmount is posted to the free account further down.
			Dim VoucherBaseAmount As Decimal = PostingGroup.GetVatBase(OrderLine.NetAmount, OrderLine.Cost, OrderLine.VatBase)
			Dim PostingAccount As Integer = OrderLine.Article.PostingGroup.GetAccount(OrderLine.VatPercentage)
			Dim VatAccount As Integer = OrderLine.Article.PostingGroup.GetVatAccount(OrderLine.VatPercentage)
			Dim VatID As Integer = OrderLine.Article.PostingGroup.GetVatID(OrderLine.VatPercentage)
			Dim FreeAccount As Integer = OrderLine.Article.PostingGroup.FreeAccount
			' On credit orders the customer's own accounts replace the group's. A positive
			' GetVatLevel result replaces the sales account, and a positive PostingFreeAccount
			' replaces the free account.
			If Order.OrderType = OrderType.Credit Then
				Dim accountInherit As Integer = OrderLine.Article.PostingGroup.GetVatLevel(OrderLine.VatPercentage, Order.GetCustomer().PostingFreeAccount, Order.GetCustomer().PostingAccount, Order.GetCustomer().PostingAccount2)
				If accountInherit > 0 Then PostingAccount = accountInherit
				If Order.GetCustomer().PostingFreeAccount > 0 Then FreeAccount = Order.GetCustomer().PostingFreeAccount
			End If

			v = New Voucher(origin)
			v.VoucherNo = VoucherNo
			v.Department = OrderLine.Department.DepartmentNo
			v.Project = OrderLine.Project.ProjectNo
			v.AcObject = OrderLine.AcObject.AcObjectNo
			v.VoucherDate = VoucherDate
			v.Description = voucherDescription
			' Example: a base of 100 with DeliveredFactor 1/3 gives -33.3333…, which is posted as
			' -33.33 while -0.0033… is added to OrderLineRoundingDiff.
			v.Amount = -VoucherBaseAmount
			If DeliveredFactor <> 1 Then v.Amount *= DeliveredFactor
			If v.Amount - Math.Round(v.Amount, 2, MidpointRounding.AwayFromZero) <> 0D Then
				OrderLineRoundingDiff += v.Amount - Math.Round(v.Amount, 2, MidpointRounding.AwayFromZero)
				v.Amount = Math.Round(v.Amount, 2, MidpointRounding.AwayFromZero)
			End If
			v.VatAmount = -OrderLine.VatAmount
			If DeliveredFactor <> 1 Then v.VatAmount *= DeliveredFactor
			' The VAT carried on the sales voucher is rounded without collecting its remainder;
			' that same figure is collected once, when the VAT voucher below is rounded.
			If v.VatAmount - Math.Round(v.VatAmount, 2, MidpointRounding.AwayFromZero) <> 0.0 Then v.VatAmount = Math.Round(v.VatAmount, 2, MidpointRounding.AwayFromZero)
			' Example: net 100 with base 100 gives Amount -100; the signs differ, so the sales
			' account with its VAT code is used. The free account is chosen when the posted amount
			' has the same sign as NetAmount, as with a base of -20 on a net of 100, or when both
			' are 0.
			If Math.Sign(v.Amount) = Math.Sign(OrderLine.NetAmount) Then
				v.Account = FreeAccount
				v.FreeVatCode = OrderLine.Article.PostingGroup.FreeVatCode
			Else
				v.Account = PostingAccount
				v.VatCode = VatID
				v.VatPercentage = OrderLine.VatPercentage
				If v.VatCode = 0 Then v.FreeVatCode = OrderLine.Article.PostingGroup.FreeVatCode
			End If
			If v.Account = 0 Then Throw New WarningException("Kunne ikke legge til bilag for salget, konto på hovedgruppe var 0 (Hovedgruppe " & OrderLine.Article.PostingGroup.Name & ", mva " & OrderLine.VatPercentage & ")")
			AddVoucher(v, vouchers)

			' VAT voucher on the rate's VAT account. VatCode -1 keeps it out of the printed rows,
			' whose Brutto column already shows the VAT through the sales voucher's VatAmount.
			v = New Voucher(origin)
			v.VoucherNo = VoucherNo
			v.Department = OrderLine.Department.DepartmentNo
			v.Project = OrderLine.Project.ProjectNo
			v.AcObject = OrderLine.AcObject.AcObjectNo
			v.VoucherDate = VoucherDate
			v.Description = voucherDescription
			v.Amount = -OrderLine.VatAmount
			If DeliveredFactor <> 1 Then v.Amount *= DeliveredFactor
			If v.Amount - Math.Round(v.Amount, 2, MidpointRounding.AwayFromZero) <> 0D Then
				OrderLineRoundingDiff += v.Amount - Math.Round(v.Amount, 2, MidpointRounding.AwayFromZero)
				v.Amount = Math.Round(v.Amount, 2, MidpointRounding.AwayFromZero)
			End If
			v.Account = VatAccount
			v.VatCode = -1
			If v.Account = 0 Then Throw New WarningException("Kunne ikke legge til bilag for mva, konto på mva satsen var 0 (Hovedgruppe " & OrderLine.Article.PostingGroup.Name & ", mva " & OrderLine.VatPercentage & ")")
			AddVoucher(v, vouchers)

			' Example: net 100 with base 80 leaves 20, which is posted as -20 to the free account
			' beside the -80 sales voucher.
			Dim VoucherDiff As Decimal = OrderLine.NetAmount - VoucherBaseAmount
			If VoucherDiff <> 0 Then
				v = New Voucher(origin)
				v.VoucherNo = VoucherNo
				v.Department = OrderLine.Department.DepartmentNo
				v.Project = OrderLine.Project.ProjectNo
				v.AcObject = OrderLine.AcObject.AcObjectNo
				v.VoucherDate = VoucherDate
				v.Description = voucherDescription
				v.Amount = -VoucherDiff
				If DeliveredFactor <> 1 Then v.Amount *= DeliveredFactor
				If v.Amount - Math.Round(v.Amount, 2, MidpointRounding.AwayFromZero) <> 0D Then
					OrderLineRoundingDiff += v.Amount - Math.Round(v.Amount, 2, MidpointRounding.AwayFromZero)
					v.Amount = Math.Round(v.Amount, 2, MidpointRounding.AwayFromZero)
				End If
				v.Account = FreeAccount
				v.FreeVatCode = OrderLine.Article.PostingGroup.FreeVatCode
				If v.Account = 0 Then Throw New WarningException("Kunne ikke legge til bilag for grunnlag fritt salg, kontoen var 0 (Hovedgruppe " & OrderLine.Article.PostingGroup.Name & ", mva " & OrderLine.VatPercentage & ")")
				AddVoucher(v, vouchers)
			End If

		Else
			' Zero-rate line: the whole OrderLine.Amount goes to the free account, and on credit
			' orders the customer's free account takes precedence.
			v = New Voucher(origin)
			v.VoucherNo = VoucherNo
			v.Department = OrderLine.Department.DepartmentNo
			v.Project = OrderLine.Project.ProjectNo
			v.AcObject = OrderLine.AcObject.AcObjectNo
			v.VoucherDate = VoucherDate
			v.Description = voucherDescription
			v.Amount = -OrderLine.Amount
			If DeliveredFactor <> 1 Then v.Amount *= DeliveredFactor
			' Adds the scaled amount's sub-cent remainder to the rounding total.
			OrderLineRoundingDiff += v.Amount - Math.Round(v.Amount, 2, MidpointRounding.AwayFromZero)
			If Order.OrderType = OrderType.Credit AndAlso Order.GetCustomer().PostingFreeAccount > 0 Then
				v.Account = Order.GetCustomer().PostingFreeAccount
			Else
				v.Account = OrderLine.Article.PostingGroup.FreeAccount
			End If
			v.FreeVatCode = OrderLine.Article.PostingGroup.FreeVatCode
			If v.Account = 0 Then Throw New WarningException("Kunne ikke legge til bilag for fritt salg, kontoen var 0 (Hovedgruppe " & OrderLine.Article.PostingGroup.Name & ", mva " & OrderLine.VatPercentage & ")")
			AddVoucher(v, vouchers)
		End If

		' The collected remainders are posted once per order line to RoundingAccount when they
		' round to at least 0.01. Example: -0.0033 and -0.0033 sum to -0.0066, posted as -0.01.
		' The voucher has no department, project or AcObject, so AddVoucher merges it with other
		' rounding vouchers of the same number, date and text.
		If Math.Round(OrderLineRoundingDiff, 2, MidpointRounding.AwayFromZero) <> 0 Then
			v = New Voucher(origin)
			v.VoucherNo = VoucherNo
			v.VoucherDate = VoucherDate
			v.Description = voucherDescription
			v.Amount = Math.Round(OrderLineRoundingDiff, 2, MidpointRounding.AwayFromZero)
			v.Account = RoundingAccount
			v.AccountType = AccountTypeEnum.CashBankOther
			If v.Account = 0 Then Throw New WarningException("Kunne ikke legge til bilag for avrunding, kontoen var 0")
			AddVoucher(v, vouchers)
		End If

		' Each posting line of the group for this VAT rate gives a balanced pair: the chosen
		' amount times Factor is credited to one account and debited to the other.
		For Each PostingGroupLine In OrderLine.Article.PostingGroup.GetPostingLines(OrderLine.VatPercentage)
			Dim PostingAccount As Integer
			Dim Amount As Decimal
			' Example: AmountField Cost with Cost 50 and Factor 1 gives Amount 50, so the credit
			' account receives -50 and the debit account +50.
			Select Case PostingGroupLine.AmountField
				Case AmountField.Amount
					Amount = OrderLine.NetAmount
				Case AmountField.Cost
					Amount = OrderLine.Cost
				Case AmountField.Contribution
					Amount = OrderLine.NetIncome
				Case AmountField.Factor
					Amount = OrderLine.Count
				Case AmountField.Discount
					' Discount is NetPrice × Count less NetAmount.
					Amount = OrderLine.NetPrice * OrderLine.Count - OrderLine.NetAmount
			End Select
			Amount = Amount * PostingGroupLine.Factor

			' Codes 1 and 2 stand for the order's customer number and the article's supplier
			' number. Codes 4000–4999 are used as given, unless a credit order's customer has a
			' PostingExtraAccount and the line posts Cost at factor 1. Any other code is the
			' account itself.
			Select Case PostingGroupLine.Credit
				Case 1
					PostingAccount = Order.GetCustomer.CustomerNo
				Case 2
					PostingAccount = OrderLine.Article.Supplier.SupplierNo
				Case 4000 To 4999
					If Order.OrderType = OrderType.Credit AndAlso Order.GetCustomer().PostingExtraAccount > 0 AndAlso PostingGroupLine.AmountField = AmountField.Cost AndAlso PostingGroupLine.Factor = 1 Then
						PostingAccount = Order.GetCustomer().PostingExtraAccount
					Else
						PostingAccount = PostingGroupLine.Credit
					End If
				Case Else
					PostingAccount = PostingGroupLine.Credit
			End Select
			v = New Voucher(origin)
			v.VoucherNo = VoucherNo
			v.Department = OrderLine.Department.DepartmentNo
			v.Project = OrderLine.Project.ProjectNo
			v.AcObject = OrderLine.AcObject.AcObjectNo
			v.VoucherDate = VoucherDate
			v.Description = voucherDescription
			' The credit half is the negated amount, rounded to cents before DeliveredFactor is
			' applied.
			v.Amount = Math.Round(-Amount, 2, MidpointRounding.AwayFromZero)
			If DeliveredFactor <> 1 Then v.Amount *= DeliveredFactor
			v.Account = PostingAccount
			v.AccountType = AccountTypeEnum.CashBankOther
			If v.Account = 0 Then Throw New WarningException("Kunne ikke legge til bilag for ektraføring, kredit kontoen var 0 (Hovedgruppe " & OrderLine.Article.PostingGroup.Name & ", mva " & OrderLine.VatPercentage & ")")
			AddVoucher(v, vouchers)

			' The debit side resolves its code with the same rules as the credit side.
			Select Case PostingGroupLine.Debit
				Case 1
					PostingAccount = Order.GetCustomer.CustomerNo
				Case 2
					PostingAccount = OrderLine.Article.Supplier.SupplierNo
				Case 4000 To 4999
					If Order.OrderType = OrderType.Credit AndAlso Order.GetCustomer().PostingExtraAccount > 0 AndAlso PostingGroupLine.AmountField = AmountField.Cost AndAlso PostingGroupLine.Factor = 1 Then
						PostingAccount = Order.GetCustomer().PostingExtraAccount
					Else
						PostingAccount = PostingGroupLine.Debit
					End If
				Case Else
					PostingAccount = PostingGroupLine.Debit
			End Select
			v = New Voucher(origin)
			v.VoucherNo = VoucherNo
			v.Department = OrderLine.Department.DepartmentNo
			v.Project = OrderLine.Project.ProjectNo
			v.AcObject = OrderLine.AcObject.AcObjectNo
			v.VoucherDate = VoucherDate
			v.Description = voucherDescription
			v.Amount = Math.Round(Amount, 2, MidpointRounding.AwayFromZero)
			If DeliveredFactor <> 1 Then v.Amount *= DeliveredFactor
			v.Account = PostingAccount
			v.AccountType = AccountTypeEnum.CashBankOther
			If v.Account = 0 Then Throw New WarningException("Kunne ikke legge til bilag for ektraføring, debit kontoen var 0 (Hovedgruppe " & OrderLine.Article.PostingGroup.Name & ", mva " & OrderLine.VatPercentage & ")")
			AddVoucher(v, vouchers)
		Next
	End Sub

	''' <summary>
	''' Prints directly to the chosen printer; the document is disposed once Print returns.
	''' </summary>
	Public Shared Sub PrintVouchersA4(ByVal printer As String, ByVal vouchers As List(Of Voucher), ByVal heading As String)
		Using p As New VouchersPrintDocument(printer, vouchers, heading)
			p.Print()
		End Using
	End Sub

	''' <summary>
	''' The preview window fills the working-area height and uses the A4 width-to-height ratio of
	''' 827:1169. Example: a working area 1000 high gives a width of about 707, cut back to the
	''' screen width if that is narrower.
	''' </summary>
	Public Shared Sub PreviewVouchersA4(ByVal printer As String, ByVal vouchers As List(Of Voucher), ByVal heading As String)
		Using d As New PrintPreviewDialog
			Using vp As New VouchersPrintDocument(printer, vouchers, heading)
				d.Document = vp
				d.StartPosition = FormStartPosition.CenterScreen
				d.Height = My.Computer.Screen.WorkingArea.Height
				d.Width = d.Height / 1169 * 827
				If d.Width > My.Computer.Screen.WorkingArea.Width Then d.Width = My.Computer.Screen.WorkingArea.Width
				d.Name = "Bilag"
				d.PrintPreviewControl.Zoom = 1
				d.PrintPreviewControl.AutoZoom = True
				d.ShowDialog()
			End Using
		End Using
	End Sub

	''' <summary>
	''' Renders through a PreviewPrintController, so nothing reaches the printer, then places each
	''' page image full-size on its own PDF page. Returns Nothing when no pages were produced. Page
	''' size and orientation come from DefaultPageSettings, which OnBeginPrint sets to A4 portrait
	''' during Print.
	''' </summary>
	Public Shared Function GetPdf(ByVal printer As String, ByVal vouchers As List(Of Voucher), ByVal heading As String) As C1.C1Pdf.C1PdfDocument
		Using d As New VouchersPrintDocument(printer, vouchers, heading)
			Dim vpc As New Printing.PreviewPrintController
			d.PrintController = vpc
			d.Print()
			Dim ppi As Printing.PreviewPageInfo() = vpc.GetPreviewPageInfo
			If ppi.Length() > 0 Then
				Dim c1pdf As New C1PdfDocument(d.DefaultPageSettings.PaperSize.Kind, d.DefaultPageSettings.Landscape)
				c1pdf.FontType = FontTypeEnum.Embedded
				c1pdf.DrawImage(ppi(0).Image, c1pdf.PageRectangle)
				For p As Int32 = 1 To ppi.Length - 1
					c1pdf.NewPage()
					c1pdf.DrawImage(ppi(p).Image, c1pdf.PageRectangle)
				Next
				Return c1pdf
			Else
				Return Nothing
			End If
		End Using
	End Function

	''' <summary>
	''' Lays out the voucher rows, then the debit/credit totals and the per-account sums, over as
	''' many A4 pages as needed. Positions in the voucher list and in the summary live in fields, so
	''' each OnPrintPage call continues where the previous page stopped.
	''' </summary>
	Public Class VouchersPrintDocument
		Inherits Printing.PrintDocument

		''' <summary>
		''' Running signed totals for one summary key.
		''' </summary>
		Private Class Sum
			Public Property BrtoAmount As Decimal
			Public Property Amount As Decimal
		End Class
#Region "Private fileds"

		Private mVouchers As List(Of Voucher)
		Private mCreditTotal As Decimal
		Private mDebitTotal As Decimal
		''' <summary>
		''' Index of the next voucher row and of the next summary row. Both survive between pages
		''' and are reset in OnBeginPrint.
		''' </summary>
		Private mCurrentPos As Integer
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
		''' Column widths and x positions, measured on the first page. The department, project and
		''' AcObject positions are first set to 1 as a flag that some voucher uses the column, and
		''' are then replaced by the real x; 0 hides the column.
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
		Private mAcObjectWidth As single
		Private mAcObjectPos As single
		Private mDescriptionWidth As Single
		''' <summary>
		''' The date column has a fixed width instead of a measured one.
		''' </summary>
		Private mDateWidth As Single = 80

		''' <summary>
		''' Per-account totals for the summary, keyed by account number; customer-type vouchers
		''' share the key -1.
		''' </summary>
		Private mAccountSummary As Dictionary(Of Integer, Sum) = New Dictionary(Of Integer, Sum)

#End Region 'Private fileds

#Region "Public constructors"

		Public Sub New(ByVal printer As String, ByVal vouchers As List(Of Voucher), ByVal heading As String)

			' mSetup has no initializer, so a new Setup is always created here.
			If mSetup Is Nothing Then
				mSetup = New Setup
			End If

			' The printer is taken from the argument first, then from the setup's printer,
			' otherwise the system default that PrinterSettings started with is kept.
			If printer <> String.Empty Then
				PrinterSettings.PrinterName = printer
			ElseIf mSetup.Printer <> String.Empty Then
				PrinterSettings.PrinterName = mSetup.Printer
			End If
			If Not PrinterSettings.IsValid Then Throw New WarningException("Ugyldig skriver:" & PrinterSettings.PrinterName)

			' When Calibri is not installed, the created Font reports another family name, which
			' triggers the Arial fallback one point smaller.
			mStdFont = New Font("Calibri", 11, FontStyle.Regular)
			If mStdFont.Name <> "Calibri" Then mStdFont = New Font("Arial", 10, FontStyle.Regular)
			mBldFont = New Font("Calibri", 11, FontStyle.Bold)
			If mBldFont.Name <> "Calibri" Then mBldFont = New Font("Arial", 10, FontStyle.Bold)
			mLrgFont = New Font("Calibri", 16, FontStyle.Regular)
			If mLrgFont.Name <> "Calibri" Then mLrgFont = New Font("Arial", 15, FontStyle.Regular)
			mCenter = New StringFormat
			mCenter.Alignment = StringAlignment.Center
			mCenter.FormatFlags = StringFormatFlags.NoWrap
			mRight = New StringFormat
			mRight.Alignment = StringAlignment.Far
			mRight.FormatFlags = 0
			mVouchers = vouchers
			mHeading = heading
		End Sub
#End Region 'Public constructors

#Region "Protected methods"

		''' <summary>
		''' Resets the paging state so the same document can be printed or previewed again. Column
		''' widths are not reset and are measured only once per document instance.
		''' </summary>
		Protected Overrides Sub OnBeginPrint(e As Printing.PrintEventArgs)
			mCreditTotal = 0
			mDebitTotal = 0
			mCurrentPageNo = 0
			mCurrentPos = 0
			mCurrentSummaryPos = 0
			mAccountSummary.Clear()
			' Margins are in hundredths of an inch. With OriginAtMargins the page graphics start
			' at the top-left margin, so layout coordinates begin at 0.
			Me.DefaultPageSettings.Margins = New Printing.Margins(40, 40, 40, 40)
			Me.OriginAtMargins = True
			' Prefers the printer's own A4 entry; if the printer has none, a custom 827 × 1169
			' size, A4 in hundredths of an inch, is used.
			If Me.DefaultPageSettings.PaperSize.Kind <> PaperKind.A4 Then
				For Each size As Printing.PaperSize In Me.PrinterSettings.PaperSizes
					If size.Kind = PaperKind.A4 Then
						Me.DefaultPageSettings.PaperSize = size
						Exit For
					End If
				Next
				If Me.DefaultPageSettings.PaperSize.Kind <> PaperKind.A4 Then
					Me.DefaultPageSettings.PaperSize = New PaperSize("A4", 827, 1169)
					Me.DefaultPageSettings.PaperSize.RawKind = PaperKind.A4
				End If
			End If
			If Me.DefaultPageSettings.Landscape Then Me.DefaultPageSettings.Landscape = False
		End Sub

		Protected Overrides Sub OnPrintPage(ByVal e As System.Drawing.Printing.PrintPageEventArgs)
			' In preview the drawing is shifted by the hard margins; printed pages are drawn as
			' given.
			If PrintController.IsPreview Then
				'Adjust to hardmargin
				e.Graphics.TranslateTransform(e.PageSettings.HardMarginX, e.PageSettings.HardMarginY)
			End If
			Dim borderWidth As Integer = 0
			Dim textWidth As Integer = e.MarginBounds.Width
			' First page only: measure each header and the widest value in every column, then lay
			' the columns out from the right edge leftward with 10-unit gaps. Example: with
			' textWidth 747 and a rightmost column 60 wide, that column starts at 687, and a
			' 30-wide Mva column then starts at 647.
			If mAmountWidth = 0 Then
				mVatCodeWidth = e.Graphics.MeasureString("Mva", mBldFont).Width
				mAmountWidth = e.Graphics.MeasureString("Beløp", mBldFont).Width
				mBrtoAmountWidth = e.Graphics.MeasureString("Netto", mBldFont).Width
				mVoucherNoWidth = e.Graphics.MeasureString("Bilag", mBldFont).Width
				mDepartmentWidth = e.Graphics.MeasureString("Avd", mBldFont).Width
				mProjectWidth= e.Graphics.MeasureString ("Pro",mBLdFont).Width
				mAcObjectWidth= e.Graphics.MeasureString ("Obj",mBLdFont).Width
				mDebetWidth = e.Graphics.MeasureString("Debet", mBldFont).Width
				mCreditWidth = e.Graphics.MeasureString("Kredit", mBldFont).Width
				For Each v As Voucher In mVouchers
					If v.Department > 0 Then
						mDepartmentPos = 1
						Dim width As Single = e.Graphics.MeasureString(v.Department.ToString(), mStdFont).Width
						If width > mDepartmentWidth Then mDepartmentWidth = width
					End If
					If v.Project > 0 Then
						mProjectPos = 1
						Dim width As Single = e.Graphics.MeasureString(v.Project.ToString(), mStdFont).Width
						If width > mProjectWidth Then mProjectWidth = width
					End If
					If v.AcObject > 0 Then
						mAcObjectPos = 1
						Dim width As Single = e.Graphics.MeasureString(v.AcObject.ToString(), mStdFont).Width
						If width > mAcObjectWidth Then mAcObjectWidth = width
					End If
					Dim width2 As Single = e.Graphics.MeasureString(v.Amount.ToString("n"), mStdFont).Width
					If width2 > mAmountWidth Then mAmountWidth = width2
					Dim width3 As Single = e.Graphics.MeasureString(v.BrtoAmount.ToString("n"), mStdFont).Width
					If width3 > mBrtoAmountWidth Then mBrtoAmountWidth = width3
					Dim width4 As Single = e.Graphics.MeasureString(v.VoucherNo.ToString(), mStdFont).Width
					If width4 > mVoucherNoWidth Then mVoucherNoWidth = width4
					Dim width5 As Single = e.Graphics.MeasureString(v.Credit.ToString(), mStdFont).Width
					If width5 > mCreditWidth Then mCreditWidth = width5
					Dim width6 As Single = e.Graphics.MeasureString(v.Debit.ToString(), mStdFont).Width
					If width6 > mDebetWidth Then mDebetWidth = width6
					Dim width7 As Single = e.Graphics.MeasureString(v.VatPercentage.ToString("0.#'%'"), mStdFont).Width
					If width7 > mVatCodeWidth Then mVatCodeWidth = width7
				Next
				mAmountPos = textWidth - mAmountWidth
				mVatCodePos = mAmountPos - 10 - mVatCodeWidth
				mBrtoAmountPos = mVatCodePos - 10 - mBrtoAmountWidth
				mCreditPos = mBrtoAmountPos - 10 - mCreditWidth
				mDebetPos = mCreditPos - 10 - mDebetWidth
				' The description gets whatever is left after the voucher number, the fixed date
				' width and 30 units of gaps; optional columns placed next reduce it further.
				mDescriptionWidth = mDebetPos - 30 - mVoucherNoWidth - mDatewidth
				If mAcObjectPos > 0 Then
					mAcObjectPos = mDebetPos - 10 - mAcObjectWidth
					mDescriptionWidth -= (mAcObjectWidth - 10)
				End If
				If mProjectPos > 0 Then
					' Each optional column sits left of the nearest visible column to its right:
					' Obj beside Debet, Pro beside Obj or Debet, Avd beside Pro, Obj or Debet.
					mProjectPos = If(mAcObjectPos > 0, mAcObjectPos, mDebetPos) - 10 - mProjectWidth
					mDescriptionWidth -= (mProjectWidth - 10)
				End If
				If mDepartmentPos > 0 Then
					mDepartmentPos = If(mProjectPos > 0, mProjectPos, If(mAcObjectPos > 0, mAcObjectPos, mDebetPos)) - 10 - mDepartmentWidth
					mDescriptionWidth -= (mDepartmentWidth - 10)
				End If
			End If

			Dim pic = mSetup.Logo
			Dim y As Integer = 0
			Dim contentHeight As Single = e.MarginBounds.Height
			' The logo is drawn 80 high with its aspect ratio kept; a width over 280 is reduced to
			' 260 and the height is recomputed. Example: a 400×100 image would be 320 wide, so it
			' is drawn 260 × 65.
			Dim logoHeight As Integer = 80
			If Not pic Is Nothing Then
				Dim logoWidth As Integer = logoHeight * pic.Width / pic.Height
				If logoWidth > 280 Then
					logoWidth = 260
					logoHeight = logoWidth * pic.Height / pic.Width
				End If
				Dim logoPos As Integer = 0
				e.Graphics.DrawImage(pic, New RectangleF(logoPos, y, logoWidth, logoHeight))
			End If
			' Company details are centred across the full text width, one line each.
			If String.IsNullOrEmpty(mSetup.Name2) Then
				e.Graphics.DrawString(mSetup.Name, mStdFont, Brushes.Black, New RectangleF(borderWidth, y, textWidth, mStdFont.GetHeight(e.Graphics)), mCenter)
			Else
				e.Graphics.DrawString(mSetup.Name & ", " & mSetup.Name2, mStdFont, Brushes.Black, New RectangleF(borderWidth, y, textWidth, mStdFont.GetHeight(e.Graphics)), mCenter)
			End If
			y += mStdFont.GetHeight(e.Graphics)
			e.Graphics.DrawString(mSetup.MailingAddress & ", " & mSetup.MailingZip & " " & mSetup.MailingCity, mStdFont, Brushes.Black, New RectangleF(borderWidth, y, textWidth, mStdFont.GetHeight(e.Graphics)), mCenter)
			y += mStdFont.GetHeight(e.Graphics)
			' Phone and email share one line, joined with " - " when both are present.
			Dim lineSetup As String = Nothing
			If Not String.IsNullOrEmpty(mSetup.Telephone) Then lineSetup = "Tlf: " & mSetup.Telephone
			If Not String.IsNullOrEmpty(mSetup.CompanyEmail) Then
				If String.IsNullOrEmpty(lineSetup) Then
					lineSetup = mSetup.CompanyEmail
				Else
					lineSetup &= " - " & mSetup.CompanyEmail
				End If
			End If
			e.Graphics.DrawString(lineSetup, mStdFont, Brushes.Black, New RectangleF(borderWidth, y, textWidth, mStdFont.GetHeight(e.Graphics)), mCenter)
			y += mStdFont.GetHeight(e.Graphics)
			e.Graphics.DrawString("Org.nr: " & mSetup.CompanyNo, mStdFont, Brushes.Black, New RectangleF(borderWidth, y, textWidth, mStdFont.GetHeight(e.Graphics)), mCenter)
			y += mStdFont.GetHeight(e.Graphics)

			' Moves the rule below the logo when the logo is taller than the centred text lines.
			If logoHeight + 10 > y Then y = logoHeight + 10
			e.Graphics.DrawLine(Pens.Black, borderWidth, y, textWidth, y)
			y += 1
			' Kept so the page number can be drawn on this line once the page's content is known.
			Dim line1Y As Integer = y
			e.Graphics.DrawString(Now.ToShortDateString, mStdFont, Brushes.Black, borderWidth, y)
			e.Graphics.DrawString(Now.ToShortTimeString, mStdFont, Brushes.Black, borderWidth, y + mStdFont.GetHeight(e.Graphics))
			e.Graphics.DrawString(mHeading, mLrgFont, Brushes.Black, New RectangleF(borderWidth, y, textWidth, mLrgFont.GetHeight(e.Graphics)), mCenter)
			y += mLrgFont.GetHeight(e.Graphics)
			e.Graphics.DrawString("Regnskapsbunt", mLrgFont, Brushes.Black, New RectangleF(borderWidth, y, textWidth, mLrgFont.GetHeight(e.Graphics)), mCenter)
			y += mLrgFont.GetHeight(e.Graphics) + 10
			e.Graphics.DrawLine(Pens.Black, borderWidth, y, textWidth, y)
			y += 3

			e.Graphics.DrawString("Bilag", mBldFont, Brushes.Black, New RectangleF(borderWidth, y, mVoucherNoWidth, mBldFont.GetHeight(e.Graphics)))
			e.Graphics.DrawString("Dato", mBldFont, Brushes.Black, New RectangleF(borderWidth + mVoucherNoWidth + 10, y, mDatewidth, mBldFont.GetHeight(e.Graphics)))
			e.Graphics.DrawString("Tekst", mBldFont, Brushes.Black, New RectangleF(borderWidth + mVoucherNoWidth + 20+mDateWidth, y, mDescriptionWidth, mBldFont.GetHeight(e.Graphics)))
			If mDepartmentPos > 0 Then e.Graphics.DrawString("Avd", mBldFont, Brushes.Black, New RectangleF(mDepartmentPos, y, mDepartmentWidth, mBldFont.GetHeight(e.Graphics)), mRight)
			If mProjectPos > 0 Then e.Graphics.DrawString("Pro", mBldFont, Brushes.Black, New RectangleF(mProjectPos, y, mProjectWidth, mBldFont.GetHeight(e.Graphics)), mRight)
			If mAcObjectPos > 0 Then e.Graphics.DrawString("Obj", mBldFont, Brushes.Black, New RectangleF(mAcObjectPos, y, mAcObjectWidth, mBldFont.GetHeight(e.Graphics)), mRight)
			e.Graphics.DrawString("Debet", mBldFont, Brushes.Black, New RectangleF(mDebetPos, y, mDebetWidth, mBldFont.GetHeight(e.Graphics)), mRight)
			e.Graphics.DrawString("Kredit", mBldFont, Brushes.Black, New RectangleF(mCreditPos, y, mCreditWidth, mBldFont.GetHeight(e.Graphics)), mRight)
			e.Graphics.DrawString("Beløp", mBldFont, Brushes.Black, New RectangleF(mBrtoAmountPos, y, mBrtoAmountWidth, mBldFont.GetHeight(e.Graphics)), mRight)
			e.Graphics.DrawString("Mva", mBldFont, Brushes.Black, New RectangleF(mVatCodePos, y, mVatCodeWidth, mBldFont.GetHeight(e.Graphics)), mRight)
			e.Graphics.DrawString("Netto", mBldFont, Brushes.Black, New RectangleF(mAmountPos, y, mAmountWidth, mBldFont.GetHeight(e.Graphics)), mRight)

			y += mBldFont.GetHeight(e.Graphics)
			e.Graphics.DrawLine(Pens.Black, borderWidth, y, textWidth, y)
			y += 5
			' Vouchers with a negative VatCode are skipped without drawing. Each printed row needs
			' y + 15 to stay below the content height; otherwise the loop stops and mCurrentPos
			' keeps the row for the next page.
			Do While mCurrentPos < mVouchers.Count
				If mVouchers(mCurrentPos).VatCode >= 0 Then
					If y + 15 < contentHeight Then
						' Totals grow as rows are drawn, so they are complete only after the last
						' row. That is why the totals and the summary wait for mCurrentPos to
						' reach the end.
						If mVouchers(mCurrentPos).Debit > 0 Then mDebitTotal += mVouchers(mCurrentPos).AccountingBrtoAmount
						If mVouchers(mCurrentPos).Credit > 0 Then mCreditTotal += mVouchers(mCurrentPos).AccountingBrtoAmount
						Dim s As Sum
						' Customer-type vouchers are pooled under key -1 and all others under
						' their account number; the summary keeps signs, while the rows show
						' absolute values.
						If mVouchers(mCurrentPos).AccountType <> AccountTypeEnum.Customer Then
							If Not mAccountSummary.TryGetValue(mVouchers(mCurrentPos).Account, s) Then
								s = New Sum
								mAccountSummary.Add(mVouchers(mCurrentPos).Account, s)
							End If
						ElseIf Not mAccountSummary.TryGetValue(-1, s) Then
							s = New Sum
							mAccountSummary.Add(-1, s)
						End If
						s.Amount += mVouchers(mCurrentPos).Amount
						s.BrtoAmount += mVouchers(mCurrentPos).BrtoAmount
						'print voucher:

						e.Graphics.DrawString(mVouchers(mCurrentPos).VoucherNo, mStdFont, Brushes.Black, New RectangleF(borderWidth, y, mVoucherNoWidth, mStdFont.GetHeight(e.Graphics)), mRight)
						e.Graphics.DrawString(mVouchers(mCurrentPos).VoucherDate.ToShortDateString(), mStdFont, Brushes.Black, New RectangleF(borderWidth + mVoucherNoWidth + 10, y, mDateWidth, mStdFont.GetHeight(e.Graphics)), mRight)
						e.Graphics.DrawString(mVouchers(mCurrentPos).Description, mStdFont, Brushes.Black, New RectangleF(borderWidth + mVoucherNoWidth + 20+mDateWidth, y, mDescriptionWidth, mStdFont.GetHeight(e.Graphics)))
						If mVouchers(mCurrentPos).Department > 0 Then e.Graphics.DrawString(mVouchers(mCurrentPos).Department, mStdFont, Brushes.Black, New RectangleF(mDepartmentPos, y, mDepartmentWidth, mStdFont.GetHeight(e.Graphics)), mRight)
						If mVouchers(mCurrentPos).Project > 0 Then e.Graphics.DrawString(mVouchers(mCurrentPos).Project, mStdFont, Brushes.Black, New RectangleF(mProjectPos, y, mProjectWidth, mStdFont.GetHeight(e.Graphics)), mRight)
						If mVouchers(mCurrentPos).AcObject > 0 Then e.Graphics.DrawString(mVouchers(mCurrentPos).AcObject, mStdFont, Brushes.Black, New RectangleF(mAcObjectPos, y, mAcObjectWidth, mStdFont.GetHeight(e.Graphics)), mRight)
						e.Graphics.DrawString(mVouchers(mCurrentPos).Debit, mStdFont, Brushes.Black, New RectangleF(mDebetPos, y, mDebetWidth, mStdFont.GetHeight(e.Graphics)), mRight)
						e.Graphics.DrawString(mVouchers(mCurrentPos).Credit, mStdFont, Brushes.Black, New RectangleF(mCreditPos, y, mCreditWidth, mStdFont.GetHeight(e.Graphics)), mRight)
						e.Graphics.DrawString(mVouchers(mCurrentPos).AccountingBrtoAmount.ToString("n"), mStdFont, Brushes.Black, New RectangleF(mBrtoAmountPos, y, mBrtoAmountWidth, mStdFont.GetHeight(e.Graphics)), mRight)
						e.Graphics.DrawString(mVouchers(mCurrentPos).VatPercentage.ToString("0.#'%'"), mStdFont, Brushes.Black, New RectangleF(mVatCodePos, y, mVatCodeWidth, mStdFont.GetHeight(e.Graphics)), mRight)
						e.Graphics.DrawString(mVouchers(mCurrentPos).AccountingAmount.ToString("n"), mStdFont, Brushes.Black, New RectangleF(mAmountPos, y, mAmountWidth, mStdFont.GetHeight(e.Graphics)), mRight)
						y += mStdFont.GetHeight(e.Graphics)
						mCurrentPos += 1
					Else
						Exit Do
					End If
				Else
					mCurrentPos += 1
				End If
			Loop
			e.Graphics.DrawLine(Pens.Black, borderWidth, y, textWidth, y)
			y += 5
			' The debit/credit total is drawn only before any summary row has been printed, so a
			' summary that spills over pages does not repeat it. If the total does not fit,
			' another page is requested, and it is retried there because mCurrentSummaryPos is
			' still 0.
			If mCurrentPos >= mVouchers.Count Then
				If y + mStdFont.GetHeight(e.Graphics) <= contentHeight Then
					If mCurrentSummaryPos = 0 Then
						e.Graphics.DrawString("Sum debet/kredit", mStdFont, Brushes.Black, New RectangleF(mCreditPos - 420, y, 300, mStdFont.GetHeight(e.Graphics)), mRight)
						e.Graphics.DrawString(mDebitTotal.ToString("n"), mStdFont, Brushes.Black, New RectangleF(mCreditPos - 110, y, 100, mStdFont.GetHeight(e.Graphics)), mRight)
						e.Graphics.DrawString(mCreditTotal.ToString("n"), mStdFont, Brushes.Black, New RectangleF(mCreditPos, y, 100, mStdFont.GetHeight(e.Graphics)))
						y += mStdFont.GetHeight(e.Graphics)
						e.Graphics.DrawLine(Pens.Black, borderWidth, y, textWidth, y)
						y += 5
					End If
				Else
					e.HasMorePages = True
				End If
				' The summary header plus at least one row must fit; the header is repeated on
				' each page the summary spans.
				If y + mBldFont.GetHeight(e.Graphics) + mStdFont.GetHeight(e.Graphics) <= contentHeight Then
					e.Graphics.DrawString("Konto", mBldFont, Brushes.Black, New RectangleF((e.MarginBounds.Width / 2) - 150, y, 100, mStdFont.GetHeight(e.Graphics)))
					e.Graphics.DrawString("Brutto", mBldFont, Brushes.Black, New RectangleF((e.MarginBounds.Width / 2) - 50, y, 100, mStdFont.GetHeight(e.Graphics)), mRight)
					e.Graphics.DrawString("Netto", mBldFont, Brushes.Black, New RectangleF((e.MarginBounds.Width / 2) + 50, y, 100, mStdFont.GetHeight(e.Graphics)), mRight)
					y += mBldFont.GetHeight(e.Graphics)
					' A snapshot of the keys is taken on every page. The dictionary no longer
					' changes once all rows are printed, so indexing by mCurrentSummaryPos stays
					' consistent from page to page.
					Dim accountSummaryKeys(mAccountSummary.Count - 1) As Integer
					mAccountSummary.Keys.CopyTo(accountSummaryKeys, 0)
					Do While mCurrentSummaryPos < mAccountSummary.Count
						If y + mStdFont.GetHeight(e.Graphics) <= contentHeight Then
							' Key -1 is the pooled customer total and gets a text label instead of
							' an account number.
							If accountSummaryKeys(mCurrentSummaryPos) = -1 Then
								e.Graphics.DrawString("Kundeposter", mStdFont, Brushes.Black, New RectangleF((e.MarginBounds.Width / 2) - 150, y, 100, mStdFont.GetHeight(e.Graphics)))
							Else
								e.Graphics.DrawString(accountSummaryKeys(mCurrentSummaryPos), mStdFont, Brushes.Black, New RectangleF((e.MarginBounds.Width / 2) - 150, y, 100, mStdFont.GetHeight(e.Graphics)))
							End If
							e.Graphics.DrawString(mAccountSummary(accountSummaryKeys(mCurrentSummaryPos)).BrtoAmount.ToString("n"), mStdFont, Brushes.Black, New RectangleF((e.MarginBounds.Width / 2) - 50, y, 100, mStdFont.GetHeight(e.Graphics)), mRight)
							e.Graphics.DrawString(mAccountSummary(accountSummaryKeys(mCurrentSummaryPos)).Amount.ToString("n"), mStdFont, Brushes.Black, New RectangleF((e.MarginBounds.Width / 2) + 50, y, 100, mStdFont.GetHeight(e.Graphics)), mRight)
							y += mStdFont.GetHeight(e.Graphics)
							mCurrentSummaryPos += 1
						Else
							e.HasMorePages = True
							Exit Do
						End If
					Loop
				Else
					e.HasMorePages = True
				End If

			Else
				' Voucher rows remain, so this page ends here.
				e.HasMorePages = True
			End If

			' The page count is unknown until the last page, so only the final page shows the
			' "Side n av n" form, using its own number as the total.
			mCurrentPageNo += 1
			If e.HasMorePages Then
				e.Graphics.DrawString("Side " & mCurrentPageNo, mStdFont, Brushes.Black, New RectangleF(textWidth - 150, line1Y, 150, mStdFont.GetHeight(e.Graphics)), mRight)
			Else
				e.Graphics.DrawString("Side " & mCurrentPageNo & " av " & mCurrentPageNo, mStdFont, Brushes.Black, New RectangleF(textWidth - 150, line1Y, 150, mStdFont.GetHeight(e.Graphics)), mRight)
			End If
		End Sub

#End Region 'Protected methods

	End Class

#End Region 'Public shared methods

End Class
