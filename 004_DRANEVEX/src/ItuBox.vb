''' <summary>
''' Carry data between card-payment code and its callers as argument objects: a line of display
''' text, text to print with a flag, a request for input with a description, a value and its type,
''' and the outcome of an operation with amounts, card details, receipts, an error message and
''' per-card totals. Every class here is a plain holder whose properties store and return their
''' value unchanged, with no validation. Unset strings and lists therefore read as Nothing, numbers
''' as zero and flags as False. Nothing in these classes raises events; whatever code fills them
''' does that.
''' </summary>
Public Class ItuDisplayEventArgs
    Inherits EventArgs
    ''' <summary>
    ''' A public field rather than a property, so callers read and write it directly and no setter
    ''' sees the change.
    ''' </summary>
    Public text As String
End Class

''' <summary>
''' Unlike the other argument classes here it does not inherit EventArgs, and its two values are
''' independent of each other.
''' </summary>
Public Class ItuPrintEventArgs
    Private _CashierReceipt As Boolean
    Public Property CashierReceipt() As Boolean
        Get
            Return _CashierReceipt
        End Get
        Set(ByVal value As Boolean)
            _CashierReceipt = value
        End Set
    End Property
    Private _Text As String
    Public Property Text() As String
        Get
            Return _Text
        End Get
        Set(ByVal value As String)
            _Text = value
        End Set
    End Property
End Class

Public Class InputWantedEventArgs
    Inherits EventArgs
    Private _Description As String
    Public Property Description() As String
        Get
            Return _Description
        End Get
        Set(ByVal value As String)
            _Description = value
        End Set
    End Property
    Private _Value As String
    Public Property Value() As String
        Get
            Return _Value
        End Get
        Set(ByVal Value As String)
            ' Because VB names ignore case, the parameter Value shadows the property of the same
            ' name inside this setter, so the line stores the incoming value in the field and does
            ' not call the property again.
            _Value = Value
        End Set
    End Property

    ''' <summary>
    ''' Holds the enum's zero value until something assigns it.
    ''' </summary>
    Private _ValueType As InputWantedValueType
    Public Property ValueType() As InputWantedValueType
        Get
            Return _ValueType
        End Get
        Set(ByVal value As InputWantedValueType)
            _ValueType = value
        End Set
    End Property
End Class

Public Class ItuResultEventArgs
    Inherits EventArgs
    Private _Success As Boolean
    Public Property Success() As Boolean
        Get
            Return _Success
        End Get
        Set(ByVal value As Boolean)
            _Success = value
        End Set
    End Property
    ''' <summary>
    ''' Holds the enum's zero value until set, just like ValueType above.
    ''' </summary>
    Private _AccumulatorUpdate As ITUFormAccumulatorUpdateEnum
    Public Property AccumulatorUpdate() As ITUFormAccumulatorUpdateEnum
        Get
            Return _AccumulatorUpdate
        End Get
        Set(ByVal value As ITUFormAccumulatorUpdateEnum)
            _AccumulatorUpdate = value
        End Set
    End Property
    Private _CardIssuer As Integer
    Public Property CardIssuer() As Integer
        Get
            Return _CardIssuer
        End Get
        Set(ByVal value As Integer)
            _CardIssuer = value
        End Set
    End Property
    Private _CardName As String
    Public Property CardName() As String
        Get
            Return _CardName
        End Get
        Set(ByVal value As String)
            _CardName = value
        End Set
    End Property
    Private _Aid As String
    Public Property Aid() As String
        Get
            Return _Aid
        End Get
        Set(ByVal value As String)
            _Aid = value
        End Set
    End Property
    ''' <summary>
    ''' Amount, Extra and SurCharge are stored separately; none is derived from or added to another
    ''' here.
    ''' </summary>
    Private _Extra As Decimal
    Public Property Extra() As Decimal
        Get
            Return _Extra
        End Get
        Set(ByVal value As Decimal)
            _Extra = value
        End Set
    End Property
    Private _SurCharge As Decimal
    Public Property SurCharge() As Decimal
        Get
            Return _SurCharge
        End Get
        Set(ByVal value As Decimal)
            _SurCharge = value
        End Set
    End Property
    Private _SignatureRequired As Boolean
    Public Property SignatureRequired() As Boolean
        Get
            Return _SignatureRequired
        End Get
        Set(ByVal value As Boolean)
            _SignatureRequired = value
        End Set
    End Property
    Private _Amount As Decimal
    Public Property Amount() As Decimal
        Get
            Return _Amount
        End Get
        Set(ByVal value As Decimal)
            _Amount = value
        End Set
    End Property
    Private _InternalReference As String
    Public Property InternalReference() As String
        Get
            Return _InternalReference
        End Get
        Set(ByVal value As String)
            _InternalReference = value
        End Set
    End Property
    Private _ErrorMessage As String
    Public Property ErrorMessage() As String
        Get
            Return _ErrorMessage
        End Get
        Set(ByVal value As String)
            _ErrorMessage = value
        End Set
    End Property
    ''' <summary>
    ''' Each receipt is kept as a single string exactly as assigned.
    ''' </summary>
    Private _CustomerReceipt As String
    Public Property CustomerReceipt() As String
        Get
            Return _CustomerReceipt
        End Get
        Set(ByVal value As String)
            _CustomerReceipt = value
        End Set
    End Property

    Private _MerchantReceipt As String
    Public Property MerchantReceipt() As String
        Get
            Return _MerchantReceipt
        End Get
        Set(ByVal value As String)
            _MerchantReceipt = value
        End Set
    End Property

    ''' <summary>
    ''' The setter keeps the list reference it is given, so later changes to that list show through
    ''' this property; it starts as Nothing, so readers must check before iterating.
    ''' </summary>
    Private _CardTotals As List(Of ItuCardTotal)
    Public Property CardTotals() As List(Of ItuCardTotal)
        Get
            Return _CardTotals
        End Get
        Set(ByVal value As List(Of ItuCardTotal))
            _CardTotals = value
        End Set
    End Property

    Private _OptionalData As String
    Public Property OptionalData() As String
        Get
            Return _OptionalData
        End Get
        Set(ByVal value As String)
            _OptionalData = value
        End Set
    End Property
End Class

''' <summary>
''' Element type of ItuResultEventArgs.CardTotals, pairing an issuer number and name with an amount;
''' no summing or grouping happens in this class.
''' </summary>
Public Class ItuCardTotal
    Private _CardIssuer As Integer
    Public Property CardIssuer() As Integer
        Get
            Return _CardIssuer
        End Get
        Set(ByVal value As Integer)
            _CardIssuer = value
        End Set
    End Property
    Private _CardName As String
    Public Property CardName() As String
        Get
            Return _CardName
        End Get
        Set(ByVal value As String)
            _CardName = value
        End Set
    End Property
    Private _TotalAmount As Decimal
    Public Property TotalAmount() As Decimal
        Get
            Return _TotalAmount
        End Get
        Set(ByVal value As Decimal)
            _TotalAmount = value
        End Set
    End Property
End Class
