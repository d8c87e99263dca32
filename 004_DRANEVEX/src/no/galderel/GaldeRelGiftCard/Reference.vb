' Defines the data shapes exchanged with a gift card and credit note web service, plus the event
' argument types that deliver the results of its asynchronous calls. Each response class is a
' plain property bag. XmlSerializer maps its public read/write properties to XML elements, and a
' private field backs each property. Every response class except GiftCardTransaction carries an
' integer Result and an ErrorMessage string beside its payload. Responses nest: GiftCardList holds
' GiftCardDetails, which in turn hold GiftCardTransaction entries. Each completed-event-args class
' keeps the object array from a finished call and returns its first element as the typed response,
' after checking for an error or cancellation.
Namespace no.galderel.GaldeRelGiftCard
    
    ''' <summary>
    ''' Describes one gift card, either as the payload of a balance check or as an entry inside
    ''' GiftCardList. The XmlType attribute puts the type in the service's XML namespace, and
    ''' XmlSerializer matches incoming elements against that namespace, so changing the string stops
    ''' responses from binding. Serializable permits runtime serialization, and DebuggerStepThrough
    ''' makes the debugger step over the trivial accessors below.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://GaldeRel.no/WebServices")>  _
    Public Class GiftCardDetails
        
        ''' <summary>
        ''' Integer status of the call, exactly as the service sent it. No particular value is given
        ''' a meaning here, so callers decide how to read it. It defaults to 0 when the element is
        ''' missing, and that cannot be told apart from a 0 that was actually sent.
        ''' </summary>
        Private resultField As Integer
        
        ''' <summary>
        ''' Error text from the service. XmlSerializer leaves it Nothing when the element is absent,
        ''' so test for Nothing as well as for an empty string.
        ''' </summary>
        Private errorMessageField As String
        
        ''' <summary>
        ''' The card number is kept as a String, so leading zeros and any non-digit characters
        ''' survive serialization unchanged.
        ''' </summary>
        Private giftCardNoField As String
        
        ''' <summary>
        ''' Numeric card type. Being a value type, it reads 0 when the response omits it.
        ''' </summary>
        Private giftCardTypeIdField As Integer
        
        Private nameField As String
        
        ''' <summary>
        ''' Decimal serializes as xs:decimal, which keeps amounts free of the binary rounding that
        ''' Double would introduce.
        ''' </summary>
        Private initialAmountField As Decimal
        
        Private currentAmountField As Decimal
        
        ''' <summary>
        ''' Nullable so that "no date sent" can be held separately from any real date. Nothing means
        ''' the service supplied none.
        ''' </summary>
        Private validUntilField As System.Nullable(Of Date)
        
        ''' <summary>
        ''' XmlSerializer reads this array from a wrapper element with one child per
        ''' GiftCardTransaction. It stays Nothing when the wrapper is missing, so check for Nothing
        ''' before looping over it.
        ''' </summary>
        Private transactionsField() As GiftCardTransaction
        
        '''<remarks/>
        Public Property Result() As Integer
            Get
                ' Every accessor in these classes only reads or writes its backing field, with no
                ' validation. Any value, including negative amounts or Nothing, round-trips
                ' unchanged.
                Return Me.resultField
            End Get
            Set(value As Integer)
                Me.resultField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property ErrorMessage() As String
            Get
                Return Me.errorMessageField
            End Get
            Set(value As String)
                Me.errorMessageField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property GiftCardNo() As String
            Get
                Return Me.giftCardNoField
            End Get
            Set(value As String)
                Me.giftCardNoField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property GiftCardTypeId() As Integer
            Get
                Return Me.giftCardTypeIdField
            End Get
            Set(value As Integer)
                Me.giftCardTypeIdField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Name() As String
            Get
                Return Me.nameField
            End Get
            Set(value As String)
                Me.nameField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property InitialAmount() As Decimal
            Get
                Return Me.initialAmountField
            End Get
            Set(value As Decimal)
                Me.initialAmountField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property CurrentAmount() As Decimal
            Get
                Return Me.currentAmountField
            End Get
            Set(value As Decimal)
                Me.currentAmountField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property ValidUntil() As System.Nullable(Of Date)
            Get
                ' IsNullable makes XmlSerializer write an element marked xsi:nil when the value is
                ' Nothing, rather than leaving the element out. It also reads such a nil element
                ' back as Nothing.
                Return Me.validUntilField
            End Get
            Set(value As System.Nullable(Of Date))
                Me.validUntilField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Transactions() As GiftCardTransaction()
            Get
                ' Returns the stored array itself rather than a copy, so changes a caller makes to
                ' its elements are visible to every other holder of this object.
                Return Me.transactionsField
            End Get
            Set(value As GiftCardTransaction())
                Me.transactionsField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://GaldeRel.no/WebServices")>  _
    Public Class GiftCardTransaction
        
        ''' <summary>
        ''' One entry in a card's history: a timestamp, a licence name and an amount. It has no
        ''' Result or ErrorMessage, and in this namespace it appears only nested inside
        ''' GiftCardDetails. Because the Date field is not nullable, a missing timestamp reads as
        ''' Date.MinValue.
        ''' </summary>
        Private dateTimeField As Date
        
        Private licenceNameField As String
        
        ''' <summary>
        ''' No sign convention is enforced, so the amount holds whatever value the service sent.
        ''' </summary>
        Private amountField As Decimal
        
        '''<remarks/>
        Public Property DateTime() As Date
            Get
                ' Inside this class an unqualified DateTime resolves to this property rather than
                ' to the System.DateTime type. Code added here must write Date or System.DateTime
                ' to reach the type.
                Return Me.dateTimeField
            End Get
            Set(value As Date)
                Me.dateTimeField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property LicenceName() As String
            Get
                Return Me.licenceNameField
            End Get
            Set(value As String)
                Me.licenceNameField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Amount() As Decimal
            Get
                Return Me.amountField
            End Get
            Set(value As Decimal)
                Me.amountField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://GaldeRel.no/WebServices")>  _
    Public Class GiftCardCancelSale
        
        ''' <summary>
        ''' Response to cancelling a sale. The outcome is reported only through the status code and
        ''' the error text.
        ''' </summary>
        Private resultField As Integer
        
        Private errorMessageField As String
        
        '''<remarks/>
        Public Property Result() As Integer
            Get
                Return Me.resultField
            End Get
            Set(value As Integer)
                Me.resultField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property ErrorMessage() As String
            Get
                Return Me.errorMessageField
            End Get
            Set(value As String)
                Me.errorMessageField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://GaldeRel.no/WebServices")>  _
    Public Class GiftCardCancelUse
        
        ''' <summary>
        ''' Response to cancelling a card use: the card number plus four Decimal amounts. The class
        ''' checks no arithmetic relation between InitialAmount, PreviousAmount, Amount and
        ''' CurrentAmount; they are simply the values the service returned.
        ''' </summary>
        Private resultField As Integer
        
        Private errorMessageField As String
        
        Private giftCardNoField As String
        
        Private initialAmountField As Decimal
        
        ''' <summary>
        ''' Like the other amounts, this defaults to 0 when its element is absent, so a missing
        ''' value looks the same as a real zero.
        ''' </summary>
        Private previousAmountField As Decimal
        
        Private amountField As Decimal
        
        Private currentAmountField As Decimal
        
        '''<remarks/>
        Public Property Result() As Integer
            Get
                Return Me.resultField
            End Get
            Set(value As Integer)
                Me.resultField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property ErrorMessage() As String
            Get
                Return Me.errorMessageField
            End Get
            Set(value As String)
                Me.errorMessageField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property GiftCardNo() As String
            Get
                Return Me.giftCardNoField
            End Get
            Set(value As String)
                ' A Nothing card number is written as an omitted element rather than an empty one,
                ' because this property carries no IsNullable setting.
                Me.giftCardNoField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property InitialAmount() As Decimal
            Get
                Return Me.initialAmountField
            End Get
            Set(value As Decimal)
                Me.initialAmountField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property PreviousAmount() As Decimal
            Get
                Return Me.previousAmountField
            End Get
            Set(value As Decimal)
                Me.previousAmountField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Amount() As Decimal
            Get
                Return Me.amountField
            End Get
            Set(value As Decimal)
                Me.amountField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property CurrentAmount() As Decimal
            Get
                Return Me.currentAmountField
            End Get
            Set(value As Decimal)
                Me.currentAmountField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://GaldeRel.no/WebServices")>  _
    Public Class GiftCardUse
        
        ''' <summary>
        ''' Response to using a card. It has the same amount fields as GiftCardCancelUse plus an
        ''' integer ID. The two remain distinct XML types, so XmlSerializer will not bind one's
        ''' element to the other even though their fields overlap.
        ''' </summary>
        Private resultField As Integer
        
        Private errorMessageField As String
        
        ''' <summary>
        ''' Integer identifier returned by the service; it reads 0 if the element is missing.
        ''' </summary>
        Private idField As Integer
        
        Private giftCardNoField As String
        
        Private initialAmountField As Decimal
        
        Private previousAmountField As Decimal
        
        Private amountField As Decimal
        
        Private currentAmountField As Decimal
        
        '''<remarks/>
        Public Property Result() As Integer
            Get
                Return Me.resultField
            End Get
            Set(value As Integer)
                Me.resultField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property ErrorMessage() As String
            Get
                Return Me.errorMessageField
            End Get
            Set(value As String)
                Me.errorMessageField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property ID() As Integer
            Get
                ' XmlSerializer takes the element name from the property name and matches it
                ' case-sensitively. The name must therefore stay ID, in capitals, to pick up the
                ' value from the response.
                Return Me.idField
            End Get
            Set(value As Integer)
                Me.idField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property GiftCardNo() As String
            Get
                Return Me.giftCardNoField
            End Get
            Set(value As String)
                Me.giftCardNoField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property InitialAmount() As Decimal
            Get
                Return Me.initialAmountField
            End Get
            Set(value As Decimal)
                Me.initialAmountField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property PreviousAmount() As Decimal
            Get
                Return Me.previousAmountField
            End Get
            Set(value As Decimal)
                Me.previousAmountField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Amount() As Decimal
            Get
                Return Me.amountField
            End Get
            Set(value As Decimal)
                Me.amountField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property CurrentAmount() As Decimal
            Get
                ' As with the other amounts, the setter accepts any Decimal, so the service's
                ' value for the remaining balance is stored without being checked against the
                ' fields above.
                Return Me.currentAmountField
            End Get
            Set(value As Decimal)
                Me.currentAmountField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://GaldeRel.no/WebServices")>  _
    Public Class CreditNoteCancelUse
        
        ''' <summary>
        ''' Response to cancelling a credit note use. Like GiftCardCancelSale, it reports only
        ''' status and error text.
        ''' </summary>
        Private resultField As Integer
        
        Private errorMessageField As String
        
        '''<remarks/>
        Public Property Result() As Integer
            Get
                Return Me.resultField
            End Get
            Set(value As Integer)
                Me.resultField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property ErrorMessage() As String
            Get
                Return Me.errorMessageField
            End Get
            Set(value As String)
                Me.errorMessageField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://GaldeRel.no/WebServices")>  _
    Public Class CreditNoteUse
        
        ''' <summary>
        ''' Response to using a credit note. It identifies the note both by an integer id and by a
        ''' string number, along with the amount involved.
        ''' </summary>
        Private resultField As Integer
        
        Private errorMessageField As String
        
        Private creditNoteIdField As Integer
        
        ''' <summary>
        ''' Kept as a String, like the gift card numbers, so any formatting of the note number
        ''' passes through intact.
        ''' </summary>
        Private creditNoteNoField As String
        
        ''' <summary>
        ''' Decimal amount taken from the response without any range or sign check.
        ''' </summary>
        Private amountField As Decimal
        
        '''<remarks/>
        Public Property Result() As Integer
            Get
                Return Me.resultField
            End Get
            Set(value As Integer)
                Me.resultField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property ErrorMessage() As String
            Get
                Return Me.errorMessageField
            End Get
            Set(value As String)
                Me.errorMessageField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property CreditNoteId() As Integer
            Get
                Return Me.creditNoteIdField
            End Get
            Set(value As Integer)
                Me.creditNoteIdField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property CreditNoteNo() As String
            Get
                Return Me.creditNoteNoField
            End Get
            Set(value As String)
                Me.creditNoteNoField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Amount() As Decimal
            Get
                Return Me.amountField
            End Get
            Set(value As Decimal)
                Me.amountField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://GaldeRel.no/WebServices")>  _
    Public Class CreditNoteIssue
        
        ''' <summary>
        ''' Response to issuing a credit note. It gives the note's name, its string number, its
        ''' integer id and an optional validity date.
        ''' </summary>
        Private resultField As Integer
        
        Private errorMessageField As String
        
        Private nameField As String
        
        Private creditNoteNoField As String
        
        ''' <summary>
        ''' Nullable for the same reason as in GiftCardDetails: Nothing means the service sent no
        ''' date.
        ''' </summary>
        Private validUntilField As System.Nullable(Of Date)
        
        Private creditNoteIdField As Integer
        
        '''<remarks/>
        Public Property Result() As Integer
            Get
                Return Me.resultField
            End Get
            Set(value As Integer)
                Me.resultField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property ErrorMessage() As String
            Get
                Return Me.errorMessageField
            End Get
            Set(value As String)
                Me.errorMessageField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Name() As String
            Get
                Return Me.nameField
            End Get
            Set(value As String)
                Me.nameField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property CreditNoteNo() As String
            Get
                Return Me.creditNoteNoField
            End Get
            Set(value As String)
                Me.creditNoteNoField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property ValidUntil() As System.Nullable(Of Date)
            Get
                ' With IsNullable set, a missing date round-trips as an explicit nil element.
                ' Callers must handle Nothing before using .Value, which throws
                ' InvalidOperationException on an empty Nullable.
                Return Me.validUntilField
            End Get
            Set(value As System.Nullable(Of Date))
                Me.validUntilField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property CreditNoteId() As Integer
            Get
                ' Integer id that defaults to 0 when the element is absent, so 0 alone does not
                ' prove an id was issued.
                Return Me.creditNoteIdField
            End Get
            Set(value As Integer)
                Me.creditNoteIdField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://GaldeRel.no/WebServices")>  _
    Public Class GiftCardSale
        
        ''' <summary>
        ''' Response to selling a gift card. It has the same shape as CreditNoteIssue, but with gift
        ''' card names. Because the two are separate XML types, one cannot stand in for the other
        ''' even though their fields match one for one.
        ''' </summary>
        Private resultField As Integer
        
        Private errorMessageField As String
        
        Private nameField As String
        
        Private giftCardNoField As String
        
        Private validUntilField As System.Nullable(Of Date)
        
        Private giftCardIdField As Integer
        
        '''<remarks/>
        Public Property Result() As Integer
            Get
                Return Me.resultField
            End Get
            Set(value As Integer)
                Me.resultField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property ErrorMessage() As String
            Get
                Return Me.errorMessageField
            End Get
            Set(value As String)
                Me.errorMessageField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Name() As String
            Get
                Return Me.nameField
            End Get
            Set(value As String)
                Me.nameField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property GiftCardNo() As String
            Get
                Return Me.giftCardNoField
            End Get
            Set(value As String)
                Me.giftCardNoField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property ValidUntil() As System.Nullable(Of Date)
            Get
                ' Read Value only after checking HasValue, since a card sold without a date comes
                ' back as Nothing.
                Return Me.validUntilField
            End Get
            Set(value As System.Nullable(Of Date))
                Me.validUntilField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property GiftCardId() As Integer
            Get
                ' Integer gift card id from the response, with 0 as the default when the element
                ' is missing.
                Return Me.giftCardIdField
            End Get
            Set(value As Integer)
                Me.giftCardIdField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://GaldeRel.no/WebServices")>  _
    Public Class GiftCardList
        
        ''' <summary>
        ''' Response to a list request: a status code, error text and an array of GiftCardDetails.
        ''' Each entry in the array also carries its own Result and ErrorMessage.
        ''' </summary>
        Private resultField As Integer
        
        Private errorMessageField As String
        
        ''' <summary>
        ''' Stays Nothing when the response has no GiftCards wrapper element, while an empty wrapper
        ''' yields an array of length zero. Code that reads it should handle both cases.
        ''' </summary>
        Private giftCardsField() As GiftCardDetails
        
        '''<remarks/>
        Public Property Result() As Integer
            Get
                Return Me.resultField
            End Get
            Set(value As Integer)
                Me.resultField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property ErrorMessage() As String
            Get
                Return Me.errorMessageField
            End Get
            Set(value As String)
                Me.errorMessageField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property GiftCards() As GiftCardDetails()
            Get
                ' Hands out the stored array by reference, so replacing an element through the
                ' result alters this list object.
                Return Me.giftCardsField
            End Get
            Set(value As GiftCardDetails())
                Me.giftCardsField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class CheckBalanceCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Raw results of a finished CheckBalance call, stored as the untyped array the
        ''' asynchronous machinery provides and read back by Result below.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend means only code in this assembly can create instances. The base constructor
        ''' stores the exception, cancelled flag and user state, which AsyncCompletedEventArgs
        ''' exposes as Error, Cancelled and UserState.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As GiftCardDetails
            Get
                ' RaiseExceptionIfNecessary throws in two cases. If Error is set, it throws a
                ' TargetInvocationException wrapping that error. If Cancelled is true, it throws
                ' an InvalidOperationException. Result therefore never returns a value from a
                ' failed or cancelled call. Check Error and Cancelled first to avoid the throw.
                Me.RaiseExceptionIfNecessary
                ' Element 0 holds the operation's return value. CType throws InvalidCastException
                ' if that element is some other type, and an empty array makes this index fail.
                Return CType(Me.results(0),GiftCardDetails)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetGiftCardListCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Same structure as CheckBalanceCompletedEventArgs, but its first element is expected to
        ''' be a GiftCardList.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As GiftCardList
            Get
                ' Throws instead of returning when the list call failed or was cancelled, so event
                ' handlers must inspect Error before reading Result.
                Me.RaiseExceptionIfNecessary
                ' A GiftCardList is returned even when its Result signals a service-side problem.
                ' Only transport errors and cancellation throw here, so the list's own Result and
                ' ErrorMessage still need checking.
                Return CType(Me.results(0),GiftCardList)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class SaleCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As GiftCardSale
            Get
                ' Same guard as in the other completed-event types: an error or cancellation
                ' throws before the cast is attempted.
                Me.RaiseExceptionIfNecessary
                ' Returns the GiftCardSale in element 0. A successful call gives a typed object
                ' whose Result and ErrorMessage must still be inspected.
                Return CType(Me.results(0),GiftCardSale)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class IssueCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As CreditNoteIssue
            Get
                ' Throws when the issue call failed or was cancelled, rather than returning
                ' Nothing.
                Me.RaiseExceptionIfNecessary
                ' Casts element 0 to CreditNoteIssue. Any other type there raises
                ' InvalidCastException.
                Return CType(Me.results(0),CreditNoteIssue)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class UseCreditNoteCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As CreditNoteUse
            Get
                ' The same error-or-cancelled check applies before the credit note use result can
                ' be read.
                Me.RaiseExceptionIfNecessary
                ' Element 0 carries the CreditNoteUse. Service-reported problems arrive inside it,
                ' not as exceptions.
                Return CType(Me.results(0),CreditNoteUse)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class CancelCreditNoteUseCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As CreditNoteCancelUse
            Get
                ' Reading Result after a cancelled call raises InvalidOperationException, so
                ' inspect Cancelled first in cancellation paths.
                Me.RaiseExceptionIfNecessary
                ' Element 0 is cast to CreditNoteCancelUse, whose only content is the status code
                ' and error text.
                Return CType(Me.results(0),CreditNoteCancelUse)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class UseCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As GiftCardUse
            Get
                ' As in the other completed-event types, a transport error surfaces here wrapped
                ' in a TargetInvocationException.
                Me.RaiseExceptionIfNecessary
                ' Returns the GiftCardUse in element 0, including its ID and amount fields, once
                ' the error and cancellation checks pass.
                Return CType(Me.results(0),GiftCardUse)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class CancelUseCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As GiftCardCancelUse
            Get
                ' The guard runs on every read of Result, so reading it twice after a failure
                ' throws twice.
                Me.RaiseExceptionIfNecessary
                ' Casts element 0 to GiftCardCancelUse. The amounts it carries are passed through
                ' exactly as received.
                Return CType(Me.results(0),GiftCardCancelUse)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class CancelSaleCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As GiftCardCancelSale
            Get
                ' Throws for a failed or cancelled cancel-sale call before any cast is attempted.
                Me.RaiseExceptionIfNecessary
                ' Returns element 0 as GiftCardCancelSale. Its Result and ErrorMessage describe
                ' the service's outcome.
                Return CType(Me.results(0),GiftCardCancelSale)
            End Get
        End Property
    End Class
    
End Namespace
