' Represents one payment line on a sales order and stores it in the CashPayments table through the
' ObjectBase hooks ClearMe, InitMe, FetchMe, SaveMe and DeleteMe. The integer CashPaymentType code
' picks the kind of payment: zero and the listed negative codes are built-in kinds, any other code
' is looked up as an ITUCard, and -14 marks a custom method whose ID is held in IntRef. Related
' Order, SerialNumber, Currency, card and custom-method objects are created lazily from stored IDs
' the first time they are needed. Shared helpers turn a bare type code into a display name for a
' culture, and total tips per employee and per group over a period.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Globalization
Imports PELLANOR

<ALTALIOClassAttribute("Name,Amount,SerialNumber.SerialNumber,Currency,CurrencyAmount", "ID")>
Public Class CashPayment
    Inherits ObjectBase
    Implements IChild

    ''' <summary>
    ''' CashPaymentType codes under the names the reports use: cash and the cash machine are the
    ''' PaymentTypeEnum codes; a sum charged to the customer's account (Credit, AdditionalCharge) and a
    ''' refund to a card through the Bambora terminal are types this version makes no payment of.
    ''' </summary>
    Public Enum CashPaymentTypeEnum
        Cash = PaymentTypeEnum.Cash
        CashMachine = PaymentTypeEnum.CashMachine
        Credit = -15
        AdditionalCharge = Credit
        BamboraRefund = -16
    End Enum
    
    Private mItuOptionalData As String
    Private mIntRef As Integer
    Private mStringRef As String
    Private mSerialNumber As SerialNumber
    ''' <summary>
    ''' ID of the linked serial number as read from the database; it is used to build mSerialNumber
    ''' on first access and is written back when mSerialNumber was never loaded.
    ''' </summary>
    Private mRefID As Integer
    ''' <summary>
    ''' Raw stored type code; the CashPaymentType property can report a different value for custom
    ''' methods.
    ''' </summary>
    Private mCashPaymentType As Integer
    Private mAmount As Decimal
    Private mITUCard As ITUCard
    Private mOrder As Order
    Private mOrderID As Integer
    Private mCurrencyID As Integer
    Private mCurrency As Currency
    Private mCurrencyAmount As Decimal
    Private mCreditNoteID As Integer
    Private mTip As Decimal
    Private mSurcharge As Decimal
    Private mCustomPaymentMethod As CustomPaymentMethod
    
    Public Sub New()
        MyBase.New()
        
        Init()
    End Sub
    
    ''' <summary>
    ''' Loads the payment with this ID, or falls back to a blank object when ID is 0 or no row
    ''' matches.
    ''' </summary>
    Public Sub New(ByVal ID As Integer)
        MyBase.New()
        
        ' FetchMe gets Nothing as its reader, so it runs its own query, and CloseReader is True
        ' because only one row is wanted.
        If ID = 0 OrElse Not FetchMe(Nothing, "CashPaymentID=" & CStr(ID), True) Then
            Init()
        End If
    End Sub
    
    Public Sub New(ByVal Order As Order)
        MyBase.New()
        
        Init()
        ' The order is attached without SetIsChanged, so an object built this way is not marked as
        ' changed.
        Me.mOrder = Order
    End Sub
    
    Public Sub New(ByVal CashPaymentType As Integer, ByVal Amount As Decimal, ByVal Order As Order)
        MyBase.New()
        
        Init()
        Me.mCashPaymentType = CashPaymentType
        Me.mAmount = Amount
        Me.mOrder = Order
        SetIsChanged(True)
    End Sub
    
    Public Sub New(ByVal CashPaymentType As Integer, ByVal Amount As Decimal, _
                   ByVal Order As Order, ByVal SerialNumber As SerialNumber)
        ' The chained constructor already marks the object changed, so only the serial number is
        ' added here.
        Me.New(CashPaymentType, Amount, Order)
        Me.mSerialNumber = SerialNumber
    End Sub
    
    Public Sub New(ByVal CashPaymentType As Integer, ByVal Order As Order, ByVal CurrencyID As Integer, ByVal CurrencyAmount As Decimal)
        MyBase.New()
        
        Init()
        Me.mCashPaymentType = CashPaymentType
        Me.mOrder = Order
        ' mCurrencyID must be set before the next line, because the Currency property builds its
        ' Currency object from this ID on first access.
        Me.mCurrencyID = CurrencyID
        Me.mCurrencyAmount = CurrencyAmount
        ' Converts the foreign amount to the local amount, rounded to two decimals with halves
        ' away from zero; for example 10 units at rate 125.37 per 100 units gives 1253.7 / 100 =
        ' 12.537, which becomes 12.54.
        Me.mAmount = Decimal.Round((CurrencyAmount * Currency.ExchangeRate) / Currency.ExchangeUnit, 2, MidpointRounding.AwayFromZero)
        SetIsChanged(True)
    End Sub

    ''' <summary>
    ''' The optional Tip defaults to Nothing, which for a Decimal is 0.
    ''' </summary>
    Public Sub New(ByVal cashPaymentType As Integer, ByVal order As Order, ByVal amount As Decimal, ByVal stringRef As String, ByVal intRef As Integer, _
                   Optional ByVal Tip As Decimal = Nothing, Optional ByVal ituOptionalData As String = Nothing, Optional ByVal surcharge As Decimal = 0)
        MyBase.New()

        Init()
        Me.mCashPaymentType = cashPaymentType
        Me.mAmount = amount
        Me.mTip = Tip
        Me.mSurcharge = surcharge
        Me.mOrder = order
        Me.mStringRef = stringRef
        Me.mIntRef = intRef
        ' Not part of the CashPayments row; SaveMe stores it separately as an external reference
        ' keyed by the new payment ID.
        Me.mItuOptionalData = ituOptionalData
        SetIsChanged(True)
    End Sub
    
    Public Property CashPaymentType() As Integer
        Get
            ' Custom methods (-14) report -100 minus their method ID, so each custom method gets
            ' its own code; IntRef 3 gives -103, which the shared GetLocalizedName maps back with
            ' -(-103) - 100 = 3.
            If mCashPaymentType = -14 Then
                Return -100 - mIntRef
            Else
                Return mCashPaymentType
            End If
        End Get
        Set(ByVal Value As Integer)
            ' The setter stores Value unchanged and does not undo the -14 mapping of the getter.
            ' Notifications are raised only when ChangeProperty reports a change.
            If ChangeProperty(mCashPaymentType, Value) Then
                ' A card object that is already loaded is refetched with the stored type code, so
                ' Name follows the new type.
                If Not (mITUCard Is Nothing) Then mITUCard.Fetch("BBSID=" & mCashPaymentType)
                OnPropertyChange("CashPaymentType")
                ' Name depends on the type code, so its change is raised as well.
                OnPropertyChange("Name")
            End If
        End Set
    End Property
    
    <ALTALIOAttribute(PropertyType.DecimalType, "n", 70, "Beløp")>
    Public Property Amount() As Decimal
        Get
            Return mAmount
        End Get
        Set(ByVal Value As Decimal)
            If ChangeProperty(mAmount, Value) Then OnPropertyChange("Amount")
        End Set
    End Property
    
    <ALTALIOAttribute(PropertyType.DecimalType, "", 100, "Type")>
    Public ReadOnly Property Name() As String
        Get
            ' Codes -9 to 0 and -10 to -13 map to fixed PaymentTypeEnum labels in the current
            ' culture. Some labels get a suffix: StringRef for -10 and -11, the serial number for
            ' -3, and the credit note ID for -2. Any unlisted code goes to Case Else and is loaded
            ' as an ITUCard.
            Select Case mCashPaymentType
                Case -14
                    ' The custom method is loaded once from IntRef and cached for later reads.
                    If mCustomPaymentMethod Is Nothing Then mCustomPaymentMethod = New CustomPaymentMethod(mIntRef)
                    Return mCustomPaymentMethod.Name & " " & StringRef
                Case -13
                    Return TypeDescriptor.GetConverter(GetType(PaymentTypeEnum)).ConvertToString(PaymentTypeEnum.mCash)
                Case -12
                    Return TypeDescriptor.GetConverter(GetType(PaymentTypeEnum)).ConvertToString(PaymentTypeEnum.Booking)
                Case -11
                    Return TypeDescriptor.GetConverter(GetType(PaymentTypeEnum)).ConvertToString(PaymentTypeEnum.ALTALIOCreditNote) & " " & StringRef
                Case -10
                    Return TypeDescriptor.GetConverter(GetType(PaymentTypeEnum)).ConvertToString(PaymentTypeEnum.ALTALIOGiftCard) & " " & StringRef
                Case -9
                    Return TypeDescriptor.GetConverter(GetType(PaymentTypeEnum)).ConvertToString(PaymentTypeEnum.Rounding)
                Case -7, -8
                    Return TypeDescriptor.GetConverter(GetType(PaymentTypeEnum)).ConvertToString(PaymentTypeEnum.CashMachine)
                Case -6
                    Return TypeDescriptor.GetConverter(GetType(PaymentTypeEnum)).ConvertToString(PaymentTypeEnum.EGiftCard)
                Case -5
                    ' Shows the foreign amount, its ISO code and the rate actually paid per
                    ' ExchangeUnit. For example, 950 paid as 100 units with ExchangeUnit 1 shows
                    ' rate 9.50. A CurrencyAmount of zero makes the Decimal division throw
                    ' DivideByZeroException.
                    Return String.Format("{0} {1} ({2:n})", mCurrencyAmount, Currency.ISO, mAmount / mCurrencyAmount * Currency.ExchangeUnit)
                Case -4
                    Return TypeDescriptor.GetConverter(GetType(PaymentTypeEnum)).ConvertToString(PaymentTypeEnum.Check)
                Case -3
                    ' Reading SerialNumber here creates and caches the serial number object from
                    ' mRefID if it is not loaded yet.
                    Return TypeDescriptor.GetConverter(GetType(PaymentTypeEnum)).ConvertToString(PaymentTypeEnum.GiftCard) & " " & SerialNumber.SerialNumber
                Case -2
                    If mCreditNoteID <> 0 Then
                        Return TypeDescriptor.GetConverter(GetType(PaymentTypeEnum)).ConvertToString(PaymentTypeEnum.CreditVoucher) & " " & mCreditNoteID
                    Else
                        Return TypeDescriptor.GetConverter(GetType(PaymentTypeEnum)).ConvertToString(PaymentTypeEnum.CreditVoucher)
                    End If
                Case -1
                    Return TypeDescriptor.GetConverter(GetType(PaymentTypeEnum)).ConvertToString(PaymentTypeEnum.Cash)
                Case 0
                    Return TypeDescriptor.GetConverter(GetType(PaymentTypeEnum)).ConvertToString(PaymentTypeEnum.BankCard)

                Case Else
                    ' The card object is cached, so later reads of Name do not query again.
                    If mITUCard Is Nothing Then mITUCard = New ITUCard(mCashPaymentType, True)
                    Return mITUCard.Name
            End Select
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.DecimalType, "", 100, "Nettobeløp")>
    Public ReadOnly Property NetAmount() As Decimal
        Get
            ' Amount includes the tip, so the net is Amount minus Tip; Amount 500 with Tip 50
            ' gives 450. Surcharge is not subtracted.
            Return Amount - Tip
        End Get
    End Property
    
    <ALTALIOAttribute(PropertyType.ObjectType, "", 100, "Ordre")>
    Public ReadOnly Property Order() As Order
        Get
            ' An order ID of 0 (not yet loaded or set) still creates an Order object, built from
            ' that 0.
            If mOrder Is Nothing Then mOrder = New Order(mOrderID)
            Return mOrder
        End Get
    End Property
    
    <ALTALIOAttribute(PropertyType.ObjectType, "", 100, "SerieNr")>
    Public ReadOnly Property SerialNumber() As SerialNumber
        Get
            If mSerialNumber Is Nothing Then
                mSerialNumber = New SerialNumber(mRefID)
                ' A later ID change on the serial number marks this payment as changed, so the new
                ' RefID gets saved.
                AddHandler mSerialNumber.IdChanged, AddressOf SerialNumberIDChanged
            End If
            Return mSerialNumber
        End Get
    End Property
    
    <ALTALIOAttribute(PropertyType.ObjectType, "", 100, "Valuta")>
    Public ReadOnly Property Currency() As Currency
        Get
            If mCurrency Is Nothing Then
                mCurrency = New Currency(mCurrencyID)
                ' The currency reuses the same handler, so a new currency ID also marks the
                ' payment as changed.
                AddHandler mCurrency.IdChanged, AddressOf SerialNumberIDChanged
            End If
            Return mCurrency
        End Get
    End Property
    
    <ALTALIOAttribute(PropertyType.DecimalType, "n", 70, "Valutabeløp")>
    Public Property CurrencyAmount() As Decimal
        Get
            Return mCurrencyAmount
        End Get
        Set(ByVal Value As Decimal)
            If ChangeProperty(mCurrencyAmount, Value) Then OnPropertyChange("CurrencyAmount")
        End Set
    End Property
    
    <ALTALIOAttribute(PropertyType.DecimalType, "", 100, "Tilgodelappnr.")>
    Public Property CreditNoteID() As Integer
        Get
            Return mCreditNoteID
        End Get
        Set(ByVal Value As Integer)
            If ChangeProperty(mCreditNoteID, Value) Then OnPropertyChange("CreditNoteID")
        End Set
    End Property
    
    <ALTALIOAttribute(PropertyType.DecimalType, "", 100, "Tekstreferanse")>
    Public Property StringRef() As String
        Get
            Return mStringRef
        End Get
        Set(ByVal Value As String)
            If ChangeProperty(mStringRef, Value) Then OnPropertyChange("StringRef")
        End Set
    End Property
    
    <ALTALIOAttribute(PropertyType.DecimalType, "", 100, "Tallreferanse")>
    Public Property IntRef() As Integer
        Get
            Return mIntRef
        End Get
        Set(ByVal Value As Integer)
            If ChangeProperty(mIntRef, Value) Then OnPropertyChange("IntRef")
        End Set
    End Property
    
    <ALTALIOAttribute(PropertyType.DecimalType, "", 100, "Tips")>
    Public Property Tip() As Decimal
        Get
            Return mTip
        End Get
        Set(ByVal Value As Decimal)
            If ChangeProperty(mTip, Value) Then OnPropertyChange("Tip")
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.DecimalType, "", 100, "Surcharge")>
    Public Property Surcharge() As Decimal
        Get
            Return mSurcharge
        End Get
        Set(ByVal Value As Decimal)
            If ChangeProperty(mSurcharge, Value) Then OnPropertyChange("Surcharge")
        End Set
    End Property

    Protected Overrides Sub ClearMe()
        ' Assigning Nothing sets each value-type field to its default of 0.
        mCashPaymentType = Nothing
        mTip = Nothing
        mSurcharge = Nothing
        mAmount = Nothing
        mRefID = Nothing
        mIntRef = Nothing
        ' StringRef is reset to an empty string, the same value InitMe and FetchMe use.
        mStringRef = String.Empty
        mCurrencyID = Nothing
        mCreditNoteID = Nothing
        mCurrencyAmount = Nothing
        mItuOptionalData = Nothing
        ' Loaded child objects are cleared in place rather than dropped, so the IdChanged handlers
        ' attached to them stay attached.
        If Not (mCurrency Is Nothing) Then mCurrency.Clear()
        If Not (mSerialNumber Is Nothing) Then mSerialNumber.Clear()
        If Not (mITUCard Is Nothing) Then mITUCard.Clear()
    End Sub
    
    Protected Overrides Sub DeleteMe()
        ' Reading SerialNumber creates the object from mRefID if needed, so Delete is called on it
        ' even when it was never loaded before. It is deleted before the payment row.
        SerialNumber.Delete()
        If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
        Dim Cmd As SqlClient.SqlCommand
        Cmd = SqlCon.CreateCommand
        Cmd.Parameters.AddWithValue("CashPaymentID", mID)
        Cmd.CommandText = "delete from CashPayments where CashPaymentID=@CashPaymentID"
        Try
            Cmd.ExecuteNonQuery()
        Catch ex As SqlClient.SqlException
            ' SQL Server error 547 is a constraint conflict. It is turned into a WarningException
            ' that names this payment and the table that still refers to it; any other SQL error
            ' is rethrown unchanged.
            If ex.Number = 547 Then
                Throw New WarningException(String.Format(My.Resources.LocalizedStrings.SharedStrings_CannotDeleteForeignKey, Me.Name, PELLANOR.Database.GetTableNameFromError(ex.Message)))
            Else
                Throw
            End If
        Finally
            ' The shared connection is closed whether or not the delete succeeded.
            SqlCon.Close()
        End Try
    End Sub
    
    ''' <summary>
    ''' Reads the next row from SqlReader into the fields. If no reader is given, it opens one over
    ''' CashPayments, filtered by Filter. It returns False, after closing the reader, when no row is
    ''' left.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal Filter As String, ByVal CloseReader As Boolean) As Boolean
        If SqlReader Is Nothing Then
            Dim Cmd As SqlClient.SqlCommand
            Cmd = SqlCon.CreateCommand
            Cmd.CommandText = "Select CashPaymentID, CashPaymentType, Amount, OrderID, RefID, CurrencyID, " & "CurrencyAmount, CreditNoteID, IntRef, StringRef, Tip, Surcharge " & _
                "from CashPayments"
            ' Filter is added as raw SQL after WHERE; an empty filter queries the whole table and
            ' loads only its first row.
            If Filter <> "" Then Cmd.CommandText &= " where " & Filter
            If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
            ' CloseConnection makes closing this reader also close the shared connection.
            SqlReader = Cmd.ExecuteReader(CommandBehavior.CloseConnection)
        End If
        If SqlReader.Read Then
            ' The ordinals match the column order of the SELECT above, so a change to that column
            ' list must be matched here. Nullable columns fall back to 0, Nothing or an empty
            ' string.
            mID = SqlReader.GetInt32(0)
            mCashPaymentType = SqlReader.GetInt32(1)
            mAmount = SqlReader.GetDecimal(2)
            mOrderID = SqlReader.GetInt32(3)
            If SqlReader.IsDBNull(4) Then mRefID = 0 Else mRefID = SqlReader.GetInt32(4)
            If SqlReader.IsDBNull(5) Then mCurrencyID = 0 Else mCurrencyID = SqlReader.GetInt32(5)
            If SqlReader.IsDBNull(6) Then mCurrencyAmount = Nothing Else mCurrencyAmount = SqlReader.GetDecimal(6)
            If SqlReader.IsDBNull(7) Then mCreditNoteID = 0 Else mCreditNoteID = SqlReader.GetInt32(7)
            If SqlReader.IsDBNull(8) Then mIntRef = 0 Else mIntRef = SqlReader.GetInt32(8)
            If SqlReader.IsDBNull(9) Then mStringRef = String.Empty Else mStringRef = SqlReader.GetString(9)
            If SqlReader.IsDBNull(10) Then mTip = Nothing Else mTip = SqlReader.GetDecimal(10)
            mSurcharge = SqlReader.GetDecimal(11)
            ' When fill passes in a shared reader, CloseReader is False, so the caller can keep
            ' reading the rows of the other payments for the same order.
            If CloseReader Then SqlReader.Close()
            If Not (mSerialNumber Is Nothing) Then
                ' Child objects that are already loaded are pointed at the new IDs rather than
                ' replaced.
                mSerialNumber.ID = mRefID
            End If
            If Not (mCurrency Is Nothing) Then
                mCurrency.ID = mCurrencyID
            End If
            If Not (mOrder Is Nothing) AndAlso mOrderID <> mOrder.ID Then
            End If
            ' A freshly loaded object is marked loaded, unchanged and valid, and then raises the
            ' ID change and a change notification for all properties (empty name).
            MyBase.SetObjectState(IObjectBase.ObjectStateEnum.csLoaded)
            SetIsChanged(False)
            SetIsValid(True)
            OnIdChanged()
            OnPropertyChange(String.Empty)
            Return True
        Else
            SqlReader.Close()
            Return False
        End If
    End Function
    
    Protected Overrides Sub InitMe()
        ' Sets the key column name for this table; it matches the column used in the ID filter,
        ' the delete and the update.
        mSqlId = "CashPaymentID"
        mStringRef = String.Empty
    End Sub
    
    Protected Overrides Sub SaveMe()
        ' The payment must belong to an order whose ID is above 0, and it must be valid; otherwise
        ' a WarningException is thrown and nothing is written.
        If ISNullID(mOrder, mOrderID) > 0 Then
            If IsValid Then
                If SqlCon.State = ConnectionState.Closed Then SqlCon.Open()
                Dim Cmd As SqlClient.SqlCommand = SqlCon.CreateCommand
                Cmd.Parameters.AddWithValue("CashPaymentType", mCashPaymentType)
                Cmd.Parameters.AddWithValue("Amount", mAmount)
                Cmd.Parameters.AddWithValue("OrderID", ISNullID(mOrder, mOrderID))
                Cmd.Parameters.AddWithValue("RefID", ISNullID(mSerialNumber, mRefID))
                ' CurrencyID goes through IsNullIDDB rather than ISNullID, unlike OrderID and
                ' RefID.
                Cmd.Parameters.AddWithValue("CurrencyID", IsNullIDDB(mCurrency, mCurrencyID))
                Cmd.Parameters.AddWithValue("CurrencyAmount", mCurrencyAmount)
                Cmd.Parameters.AddWithValue("CreditNoteID", mCreditNoteID)
                Cmd.Parameters.AddWithValue("IntRef", mIntRef)
                Cmd.Parameters.AddWithValue("StringRef", mStringRef)
                Cmd.Parameters.AddWithValue("Tip", mTip)
                Cmd.Parameters.AddWithValue("Surcharge", mSurcharge)
                ' An ID of 0 means the row is new. The INSERT returns the new identity through
                ' OUTPUT inserted.CashPaymentID in the same round trip, and that value is stored
                ' as mID.
                If mID = 0 Then
                    Cmd.CommandText = "Insert into CashPayments " & _
                        "(CashPaymentType, Amount, OrderID, RefID, CurrencyID, CurrencyAmount, CreditNoteID, IntRef, StringRef, Tip, Surcharge) " & _
                        "output inserted.CashPaymentID values (@CashPaymentType, @Amount, @OrderID, @RefID, @CurrencyID, " & _
                        "@CurrencyAmount, @CreditNoteID, @IntRef, @StringRef, @Tip, @Surcharge)"
                    ChangeProperty(mID, Convert.ToInt32(Cmd.ExecuteScalar))
                    OnIdChanged()
                Else
                    ' The key parameter is added only for the UPDATE, because the INSERT does not
                    ' use it.
                    Cmd.Parameters.AddWithValue("CashPaymentID", mID)
                    Cmd.CommandText = "Update CashPayments set CashPaymentType=@CashPaymentType, Amount=@Amount, " & _
                      "OrderID=@OrderID, RefID=@RefID, CurrencyID=@CurrencyID, CurrencyAmount=@CurrencyAmount, CreditNoteID=@CreditNoteID, " & _
                      "IntRef=@IntRef, StringRef=@StringRef, Tip=@Tip, Surcharge=@Surcharge where CashPaymentID=@CashPaymentID"
                    Cmd.ExecuteNonQuery()
                End If
                SqlCon.Close()
                ' This step comes after the insert because it needs the final mID. A gift-card
                ' serial number of type PaymentGift that has no InID yet is linked to this
                ' payment, and then its changes are accepted.
                If Not (mSerialNumber Is Nothing) AndAlso mSerialNumber.SerialNumber <> String.Empty Then
                    If mSerialNumber.InType = SerialNumberInType.PaymentGift AndAlso mSerialNumber.InID = 0 Then
                        mSerialNumber.InID = mID
                    End If
                    mSerialNumber.AcceptChanges()
                End If
                ' The optional data is stored only when it is not blank, and it is keyed by the
                ' saved payment ID.
                If Not String.IsNullOrWhiteSpace(mItuOptionalData) Then ExternalReferences.AddReference(ReferenceType.ItuOptionalData, mItuOptionalData, mID)
            Else
                Throw New WarningException("Betalingen er ikke gyldig")
            End If
        Else
            Throw New WarningException("Betalingen hører ikke til noen ordre")
        End If
    End Sub
    
    Public Function fill(ByRef Reader As SqlDataReader, ByVal Parent As IObjectBase) As Boolean Implements IChild.fill
        ' Loads one payment belonging to Parent from a reader shared across an order's payments;
        ' the reader is not closed so the caller can keep reading the rows that follow.
        Return FetchMe(Reader, "OrderID=" & CStr(Parent.ID), False)
    End Function
    
    ''' <summary>
    ''' Handles ID changes from both the serial number and the currency, and marks this payment
    ''' changed so that SaveMe writes the new reference IDs.
    ''' </summary>
    Private Sub SerialNumberIDChanged(ByVal sender As Object, ByVal e As IdChangedEventArgs)
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.csChanged)
    End Sub

    ''' <summary>
    ''' True for every positive type code and for -9, and for -13 only when StringRef is not empty;
    ''' all other codes return False.
    ''' </summary>
    Public Function IsIntegratedPayment() As Boolean
        Select Case mCashPaymentType
            Case Is > 0
                Return True
            Case -9
                Return True
            Case -13
                If String.IsNullOrEmpty(mStringRef) Then
                    Return False
                Else
                    Return True
                End If
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Same mapping as Name but with labels in the given culture. The -14, -5 and Case Else
    ''' branches ignore culture and return the same text as Name.
    ''' </summary>
    Public Function GetLocalizedName(ByVal culture As CultureInfo) As String
        Select Case mCashPaymentType
            Case -14
                Return Name
            Case -13
                Return TypeDescriptor.GetConverter(GetType(PaymentTypeEnum)).ConvertToString(Nothing, culture, PaymentTypeEnum.mCash)
            Case -12
                Return TypeDescriptor.GetConverter(GetType(PaymentTypeEnum)).ConvertToString(Nothing, culture, PaymentTypeEnum.Booking)
            Case -11
                Return TypeDescriptor.GetConverter(GetType(PaymentTypeEnum)).ConvertToString(Nothing, culture, PaymentTypeEnum.ALTALIOCreditNote) & " " & StringRef
            Case -10
                Return TypeDescriptor.GetConverter(GetType(PaymentTypeEnum)).ConvertToString(Nothing, culture, PaymentTypeEnum.ALTALIOGiftCard) & " " & StringRef
            Case -9
                Return TypeDescriptor.GetConverter(GetType(PaymentTypeEnum)).ConvertToString(Nothing, culture, PaymentTypeEnum.Rounding)
            Case -7, -8
                Return TypeDescriptor.GetConverter(GetType(PaymentTypeEnum)).ConvertToString(Nothing, culture, PaymentTypeEnum.CashMachine)
            Case -6
                Return TypeDescriptor.GetConverter(GetType(PaymentTypeEnum)).ConvertToString(Nothing, culture, PaymentTypeEnum.EGiftCard)
            Case -5
                Return String.Format("{0} {1} ({2:n})", mCurrencyAmount, Currency.ISO, mAmount / mCurrencyAmount * Currency.ExchangeUnit)
            Case -4
                Return TypeDescriptor.GetConverter(GetType(PaymentTypeEnum)).ConvertToString(Nothing, culture, PaymentTypeEnum.Check)
            Case -3
                Return TypeDescriptor.GetConverter(GetType(PaymentTypeEnum)).ConvertToString(Nothing, culture, PaymentTypeEnum.GiftCard) & " " & SerialNumber.SerialNumber
            Case -2
                If mCreditNoteID <> 0 Then
                    Return TypeDescriptor.GetConverter(GetType(PaymentTypeEnum)).ConvertToString(Nothing, culture, PaymentTypeEnum.CreditVoucher) & " " & mCreditNoteID
                Else
                    Return TypeDescriptor.GetConverter(GetType(PaymentTypeEnum)).ConvertToString(Nothing, culture, PaymentTypeEnum.CreditVoucher)
                End If
            Case -1
                Return TypeDescriptor.GetConverter(GetType(PaymentTypeEnum)).ConvertToString(Nothing, culture, PaymentTypeEnum.Cash)
            Case 0
                Return TypeDescriptor.GetConverter(GetType(PaymentTypeEnum)).ConvertToString(Nothing, culture, PaymentTypeEnum.BankCard)
            Case Else
                If mITUCard Is Nothing Then mITUCard = New ITUCard(mCashPaymentType, True)
                Return mITUCard.Name
        End Select
    End Function

    ''' <summary>
    ''' Maps a bare type code, including the -100-minus-ID codes made by the CashPaymentType getter,
    ''' to a generic label for a culture. Unlike the instance version it adds no references, and -5
    ''' gives the Currency label.
    ''' </summary>
    Public Shared Function GetLocalizedName(ByVal cashPaymentType As Integer, ByVal culture As CultureInfo) As String
        Select Case cashPaymentType
            Case Is < -100
                ' Recovers the custom method ID from the code; -103 gives 103 - 100 = 3. A blank
                ' method name falls back to the generic custom-method label.
                Dim customMethod As New CustomPaymentMethod(cashPaymentType * -1 - 100)
                If String.IsNullOrWhiteSpace(customMethod.Name) Then
                    Return TypeDescriptor.GetConverter(GetType(PaymentTypeEnum)).ConvertToString(Nothing, culture, PaymentTypeEnum.CustomPaymentMethod)
                Else
                    Return customMethod.Name
                End If
            Case -14
                Return TypeDescriptor.GetConverter(GetType(PaymentTypeEnum)).ConvertToString(Nothing, culture, PaymentTypeEnum.CustomPaymentMethod)
            Case -13
                Return TypeDescriptor.GetConverter(GetType(PaymentTypeEnum)).ConvertToString(Nothing, culture, PaymentTypeEnum.mCash)
            Case -12
                Return TypeDescriptor.GetConverter(GetType(PaymentTypeEnum)).ConvertToString(Nothing, culture, PaymentTypeEnum.Booking)
            Case -11
                Return TypeDescriptor.GetConverter(GetType(PaymentTypeEnum)).ConvertToString(Nothing, culture, PaymentTypeEnum.ALTALIOCreditNote)
            Case -10
                Return TypeDescriptor.GetConverter(GetType(PaymentTypeEnum)).ConvertToString(Nothing, culture, PaymentTypeEnum.ALTALIOGiftCard)
            Case -9
                Return TypeDescriptor.GetConverter(GetType(PaymentTypeEnum)).ConvertToString(Nothing, culture, PaymentTypeEnum.Rounding)
            Case -7, -8
                Return TypeDescriptor.GetConverter(GetType(PaymentTypeEnum)).ConvertToString(Nothing, culture, PaymentTypeEnum.CashMachine)
            Case -6
                Return TypeDescriptor.GetConverter(GetType(PaymentTypeEnum)).ConvertToString(Nothing, culture, PaymentTypeEnum.EGiftCard)
            Case -5
                Return TypeDescriptor.GetConverter(GetType(PaymentTypeEnum)).ConvertToString(Nothing, culture, PaymentTypeEnum.Currency)
            Case -4
                Return TypeDescriptor.GetConverter(GetType(PaymentTypeEnum)).ConvertToString(Nothing, culture, PaymentTypeEnum.Check)
            Case -3
                Return TypeDescriptor.GetConverter(GetType(PaymentTypeEnum)).ConvertToString(Nothing, culture, PaymentTypeEnum.GiftCard)
            Case -2
                Return TypeDescriptor.GetConverter(GetType(PaymentTypeEnum)).ConvertToString(Nothing, culture, PaymentTypeEnum.CreditVoucher)
            Case -1
                Return TypeDescriptor.GetConverter(GetType(PaymentTypeEnum)).ConvertToString(Nothing, culture, PaymentTypeEnum.Cash)
            Case 0
                Return TypeDescriptor.GetConverter(GetType(PaymentTypeEnum)).ConvertToString(Nothing, culture, PaymentTypeEnum.BankCard)
            Case Else
                Dim card As New ITUCard(cashPaymentType, True)
                ' A card code whose card has no name is shown with the generic bank card label.
                If String.IsNullOrWhiteSpace(card.Name) Then
                    Return TypeDescriptor.GetConverter(GetType(PaymentTypeEnum)).ConvertToString(Nothing, culture, PaymentTypeEnum.BankCard)
                Else
                    Return card.Name
                End If
        End Select
    End Function

    ''' <summary>
    ''' Sums tips by group and by employee for orders whose invoice date falls between the two
    ''' times, with both ends included by BETWEEN. It opens its own connection instead of the shared
    ''' one, and a failure to open is wrapped in a WarningException.
    ''' </summary>
    Public Shared Function GetExtra(fromDateTime As Date, toDateTime As Date) As ExtraAmount
        Dim tips As New Dictionary(Of Integer, Decimal)
        Dim tipsSeller As New Dictionary(Of Integer, Decimal)
        Using cn As New SqlConnection(PELLANOR.Database.CurrentDatabase)
            Try
                cn.Open()
            Catch ex As Exception
                Throw New WarningException("Kunne ikke åpne SQL", ex)
            End Try
            Using Cmd = cn.CreateCommand
                Cmd.Parameters.AddWithValue("start", fromDateTime)
                Cmd.Parameters.AddWithValue("stop", toDateTime)
                ' Only rows with a non-zero tip are read. SQL groups them by employee and group,
                ' and the loop then folds each row into both dictionaries.
                Cmd.CommandText = "select employeeid, SelviFenGroupID, sum(cashpayments.tip) " & _
                    "from cashpayments " & _
                    "inner join orders on cashpayments.orderid=orders.orderid " & _
                    "where tip<>0 and orders.invoicedate between @start and @stop " & _
                    "group by employeeid, SelviFenGroupID"
                Using dr = Cmd.ExecuteReader
                    While dr.Read
                        ' Each row adds its sum to its group and to its employee. For example,
                        ' rows (employee 1, group 2, 30) and (employee 4, group 2, 20) give group
                        ' 2 a total of 50, employee 1 a total of 30 and employee 4 a total of 20.
                        If tips.ContainsKey(dr.GetInt32(1)) Then
                            tips(dr.GetInt32(1)) += dr.GetDecimal(2)
                        Else
                            tips(dr.GetInt32(1)) = dr.GetDecimal(2)
                        End If
                        If tipsSeller.ContainsKey(dr.GetInt32(0)) Then
                            tipsSeller(dr.GetInt32(0)) += dr.GetDecimal(2)
                        Else
                            tipsSeller(dr.GetInt32(0)) = dr.GetDecimal(2)
                        End If
                    End While
                End Using
            End Using
        End Using
        Return New ExtraAmount(tips, tipsSeller)
    End Function
End Class
