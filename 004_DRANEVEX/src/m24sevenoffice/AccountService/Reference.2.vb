' Defines the data classes and asynchronous completion arguments for a SOAP account web service.
' XmlSerializer turns the data classes into XML elements, and back, in the namespace set on each
' class, with one child element per public property. The completion classes deliver the result of
' an asynchronous call to its handler. Each one stores the raw reply array, and its Result
' property checks for failure or cancellation before casting the single reply item to
' SaveResponse, EntryId, or an array of AccountData, TypeData, TaxCodeElement or
' AccountDataErrors. No property validates its value; each stores and returns exactly what it is
' given.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace m24sevenoffice.AccountService
    
    ''' <summary>
    ''' One tax code as carried in XML. AccountNo is the only member whose presence is controlled
    ''' separately. The other value-type members are always written, with 0 if never set, and the
    ''' string members are left out when Nothing.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://24sevenOffice.com/webservices")>  _
    Public Class TaxCodeElement
        
        Private taxIdField As Integer
        
        Private taxNoField As String
        
        Private taxNameField As String
        
        ''' <summary>
        ''' Decimal lets a rate such as 25.00 round-trip through XML text without binary
        ''' floating-point rounding.
        ''' </summary>
        Private taxRateField As Decimal
        
        ''' <summary>
        ''' Nullable, so a tax code with no account can be represented. Works together with
        ''' accountNoFieldSpecified, which decides whether the value is sent at all.
        ''' </summary>
        Private accountNoField As System.Nullable(Of Short)
        
        Private accountNoFieldSpecified As Boolean
        
        Public Property TaxId() As Integer
            Get
                Return Me.taxIdField
            End Get
            Set
                Me.taxIdField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Held as text here, while AccountData.TaxNo is an Integer, so relating the two needs a
        ''' conversion.
        ''' </summary>
        Public Property TaxNo() As String
            Get
                Return Me.taxNoField
            End Get
            Set
                Me.taxNoField = value
            End Set
        End Property
        
        Public Property TaxName() As String
            Get
                Return Me.taxNameField
            End Get
            Set
                Me.taxNameField = value
            End Set
        End Property
        
        Public Property TaxRate() As Decimal
            Get
                Return Me.taxRateField
            End Get
            Set
                Me.taxRateField = value
            End Set
        End Property
        
        ''' <summary>
        ''' IsNullable makes a Nothing value go out as an empty element marked xsi:nil instead of
        ''' being dropped. This happens only when AccountNoSpecified is True. With the flag False,
        ''' the element is left out whatever AccountNo holds.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property AccountNo() As System.Nullable(Of Short)
            Get
                Return Me.accountNoField
            End Get
            Set
                Me.accountNoField = value
            End Set
        End Property
        
        ''' <summary>
        ''' XmlSerializer treats a Boolean named after a property plus Specified as that property's
        ''' presence flag, and XmlIgnore keeps the flag itself out of the XML. Setting AccountNo
        ''' alone does not send it; the caller must also set this to True. When reading, the
        ''' serializer sets it True if an AccountNo element was present.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property AccountNoSpecified() As Boolean
            Get
                Return Me.accountNoFieldSpecified
            End Get
            Set
                Me.accountNoFieldSpecified = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' One type entry with id, title, entry series id and number. All four are always written, so
    ''' an unset integer goes out as 0 rather than being omitted.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://24sevenOffice.com/webservices")>  _
    Public Class TypeData
        
        Private typeIdField As Integer
        
        Private titleField As String
        
        Private entrySeriesIdField As Integer
        
        Private typeNoField As Integer
        
        Public Property TypeId() As Integer
            Get
                Return Me.typeIdField
            End Get
            Set
                Me.typeIdField = value
            End Set
        End Property
        
        Public Property Title() As String
            Get
                Return Me.titleField
            End Get
            Set
                Me.titleField = value
            End Set
        End Property
        
        Public Property EntrySeriesId() As Integer
            Get
                Return Me.entrySeriesIdField
            End Get
            Set
                Me.entrySeriesIdField = value
            End Set
        End Property
        
        Public Property TypeNo() As Integer
            Get
                Return Me.typeNoField
            End Get
            Set
                Me.typeNoField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' One account record. XmlInclude registers AccountDataErrors with the serializer, so an
    ''' element marked with xsi:type as that subclass may appear wherever AccountData is expected,
    ''' including inside an AccountData() reply. It is then read back as an AccountDataErrors
    ''' instance that callers can detect with TypeOf.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://24sevenOffice.com/webservices"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(AccountDataErrors))>  _
    Public Class AccountData
        
        ''' <summary>
        ''' Each field starts at the value its property declares through DefaultValueAttribute. As a
        ''' result, a freshly created AccountData serializes with none of these five elements
        ''' present.
        ''' </summary>
        Private accountIdField As Integer = 0
        
        Private accountNoField As Short = 0
        
        Private accountNameField As String = ""
        
        Private accountTaxField As Integer = 0
        
        Private taxNoField As Integer = 0
        
        ''' <summary>
        ''' XmlSerializer omits an element whose value equals the declared default. An AccountId of
        ''' 0 is therefore not written, and the receiver sees a missing element, not an explicit 0.
        ''' </summary>
        <System.ComponentModel.DefaultValueAttribute(0)>  _
        Public Property AccountId() As Integer
            Get
                Return Me.accountIdField
            End Get
            Set
                Me.accountIdField = value
            End Set
        End Property
        
        ''' <summary>
        ''' The default is given as a Short parsed from text, so the serializer compares it with the
        ''' Short property value and omits an AccountNo of 0. Short confines account numbers to
        ''' -32768 through 32767.
        ''' </summary>
        <System.ComponentModel.DefaultValueAttribute(GetType(Short), "0")>  _
        Public Property AccountNo() As Short
            Get
                Return Me.accountNoField
            End Get
            Set
                Me.accountNoField = value
            End Set
        End Property
        
        ''' <summary>
        ''' An empty name is omitted on output just as a Nothing name is, so the receiver cannot
        ''' tell the two apart.
        ''' </summary>
        <System.ComponentModel.DefaultValueAttribute("")>  _
        Public Property AccountName() As String
            Get
                Return Me.accountNameField
            End Get
            Set
                Me.accountNameField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Same rule as AccountId: an AccountTax of 0 is never sent.
        ''' </summary>
        <System.ComponentModel.DefaultValueAttribute(0)>  _
        Public Property AccountTax() As Integer
            Get
                Return Me.accountTaxField
            End Get
            Set
                Me.accountTaxField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Integer here, unlike the text TaxNo of TaxCodeElement. A value of 0 is omitted from the
        ''' XML.
        ''' </summary>
        <System.ComponentModel.DefaultValueAttribute(0)>  _
        Public Property TaxNo() As Integer
            Get
                Return Me.taxNoField
            End Get
            Set
                Me.taxNoField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Adds an Error value to every AccountData field. XmlSerializer writes base-class members
    ''' first, so the Error element follows the five inherited ones, which still obey their
    ''' default-value omission.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://24sevenOffice.com/webservices")>  _
    Public Class AccountDataErrors
        Inherits AccountData
        
        Private errorField As ErrorType
        
        ''' <summary>
        ''' Brackets are required because Error is a Visual Basic keyword; the XML element is still
        ''' named Error.
        ''' </summary>
        Public Property [Error]() As ErrorType
            Get
                Return Me.errorField
            End Get
            Set
                Me.errorField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Identifies an entry by date, sort number and entry number. None has a Specified flag or
    ''' default, so all three are always written, and an unset Date goes out as Date.MinValue.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://24sevenOffice.com/webservices")>  _
    Public Class EntryId
        
        Private dateField As Date
        
        Private sortNoField As Integer
        
        Private entryNoField As Integer
        
        ''' <summary>
        ''' Brackets are required because Date is a Visual Basic keyword; the element name stays
        ''' Date.
        ''' </summary>
        Public Property [Date]() As Date
            Get
                Return Me.dateField
            End Get
            Set
                Me.dateField = value
            End Set
        End Property
        
        Public Property SortNo() As Integer
            Get
                Return Me.sortNoField
            End Get
            Set
                Me.sortNoField = value
            End Set
        End Property
        
        Public Property EntryNo() As Integer
            Get
                Return Me.entryNoField
            End Get
            Set
                Me.entryNoField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Reply object delivered through SaveBundleListCompletedEventArgs. Type holds a ResponsType
    ''' value, and Description is free text that is left out of the XML when Nothing.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://24sevenOffice.com/webservices")>  _
    Public Class SaveResponse
        
        Private typeField As ResponsType
        
        Private descriptionField As String
        
        Public Property Type() As ResponsType
            Get
                Return Me.typeField
            End Get
            Set
                Me.typeField = value
            End Set
        End Property
        
        Public Property Description() As String
            Get
                Return Me.descriptionField
            End Get
            Set
                Me.descriptionField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' A set of values sent together as one object. Every value-type property is always written, so
    ''' an unset one goes out with its type's default rather than being omitted, for example
    ''' Threshold 0 or DueDate Date.MinValue. Only Comment, InvoiceOcr and BankAccountNo drop out of
    ''' the XML when Nothing.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://24sevenOffice.com/webservices")>  _
    Public Class DifferenceOptions
        
        Private thresholdField As Decimal
        
        Private accountIdField As Integer
        
        Private dueDateField As Date
        
        ''' <summary>
        ''' Separate from dueDateField: the two dates are stored and sent independently, and nothing
        ''' here relates one to the other.
        ''' </summary>
        Private dateField As Date
        
        Private currencyIdField As Integer
        
        ''' <summary>
        ''' Short limits CurrencyUnit to -32768 through 32767. It is stored independently of
        ''' CurrencyId and CurrencyRate, and nothing here checks that the three agree.
        ''' </summary>
        Private currencyUnitField As Short
        
        Private currencyRateField As Decimal
        
        Private commentField As String
        
        Private customerIdField As Integer
        
        ''' <summary>
        ''' Also a Short, with the same range limit as CurrencyUnit.
        ''' </summary>
        Private periodField As Short
        
        ''' <summary>
        ''' Guid is a value type and cannot be Nothing, so LinkId is written even when never
        ''' assigned.
        ''' </summary>
        Private linkIdField As System.Guid
        
        Private invoiceOcrField As String
        
        Private departmentIdField As Integer
        
        Private projectIdField As Integer
        
        Private bankAccountNoField As String
        
        Public Property Threshold() As Decimal
            Get
                Return Me.thresholdField
            End Get
            Set
                Me.thresholdField = value
            End Set
        End Property
        
        Public Property AccountId() As Integer
            Get
                Return Me.accountIdField
            End Get
            Set
                Me.accountIdField = value
            End Set
        End Property
        
        Public Property DueDate() As Date
            Get
                Return Me.dueDateField
            End Get
            Set
                Me.dueDateField = value
            End Set
        End Property
        
        Public Property [Date]() As Date
            Get
                Return Me.dateField
            End Get
            Set
                Me.dateField = value
            End Set
        End Property
        
        Public Property CurrencyId() As Integer
            Get
                Return Me.currencyIdField
            End Get
            Set
                Me.currencyIdField = value
            End Set
        End Property
        
        Public Property CurrencyUnit() As Short
            Get
                Return Me.currencyUnitField
            End Get
            Set
                Me.currencyUnitField = value
            End Set
        End Property
        
        Public Property CurrencyRate() As Decimal
            Get
                Return Me.currencyRateField
            End Get
            Set
                Me.currencyRateField = value
            End Set
        End Property
        
        Public Property Comment() As String
            Get
                Return Me.commentField
            End Get
            Set
                Me.commentField = value
            End Set
        End Property
        
        Public Property CustomerId() As Integer
            Get
                Return Me.customerIdField
            End Get
            Set
                Me.customerIdField = value
            End Set
        End Property
        
        Public Property Period() As Short
            Get
                Return Me.periodField
            End Get
            Set
                Me.periodField = value
            End Set
        End Property
        
        Public Property LinkId() As System.Guid
            Get
                Return Me.linkIdField
            End Get
            Set
                Me.linkIdField = value
            End Set
        End Property
        
        Public Property InvoiceOcr() As String
            Get
                Return Me.invoiceOcrField
            End Get
            Set
                Me.invoiceOcrField = value
            End Set
        End Property
        
        Public Property DepartmentId() As Integer
            Get
                Return Me.departmentIdField
            End Get
            Set
                Me.departmentIdField = value
            End Set
        End Property
        
        Public Property ProjectId() As Integer
            Get
                Return Me.projectIdField
            End Get
            Set
                Me.projectIdField = value
            End Set
        End Property
        
        Public Property BankAccountNo() As String
            Get
                Return Me.bankAccountNoField
            End Get
            Set
                Me.bankAccountNoField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Pairs a line Guid with a link Guid. Both are always written because neither can be Nothing.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://24sevenOffice.com/webservices")>  _
    Public Class LinkModel
        
        Private lineIdField As System.Guid
        
        Private linkIdField As System.Guid
        
        Public Property LineId() As System.Guid
            Get
                Return Me.lineIdField
            End Get
            Set
                Me.lineIdField = value
            End Set
        End Property
        
        Public Property LinkId() As System.Guid
            Get
                Return Me.linkIdField
            End Get
            Set
                Me.linkIdField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Carries the outcome of an asynchronous SaveBundleList call to its handler. The base class
    ''' holds the exception, the cancellation flag and the caller's userState.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class SaveBundleListCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Reply values in order; only index 0 is ever read.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend, so only code in the same assembly creates these arguments. The array reference
        ''' is stored as passed.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As SaveResponse
            Get
                ' RaiseExceptionIfNecessary throws a TargetInvocationException wrapping Error when
                ' the call failed, or an InvalidOperationException when it was cancelled. Result
                ' therefore never yields a value from a failed or cancelled call, and handlers
                ' should check Error and Cancelled before reading it.
                Me.RaiseExceptionIfNecessary
                ' CType throws InvalidCastException if results(0) is not a SaveResponse. A Nothing
                ' entry is returned as Nothing.
                Return CType(Me.results(0),SaveResponse)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Same pattern as SaveBundleListCompletedEventArgs, with an EntryId as the single reply item.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetEntryIdCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As EntryId
            Get
                Me.RaiseExceptionIfNecessary
                ' An EntryId whose fields the reply did not supply reads as the type defaults,
                ' such as Date.MinValue.
                Return CType(Me.results(0),EntryId)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Same pattern again, with an array of accounts as the reply item.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetAccountListCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As AccountData()
            Get
                Me.RaiseExceptionIfNecessary
                ' Array covariance lets this cast succeed even when elements are AccountDataErrors
                ' instances, which XmlInclude on AccountData allows. Callers must test each
                ' element's type to reach Error. The same array object is returned on every read,
                ' so changes made by one handler are visible to others.
                Return CType(Me.results(0),AccountData())
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Same pattern, with a TypeData array as the reply item.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetTypeListCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As TypeData()
            Get
                Me.RaiseExceptionIfNecessary
                ' The returned array is the stored one, not a copy; repeated reads repeat the
                ' failure check first.
                Return CType(Me.results(0),TypeData())
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Same pattern, with a TaxCodeElement array as the reply item.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetTaxCodeListCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As TaxCodeElement()
            Get
                Me.RaiseExceptionIfNecessary
                ' Elements read from XML have AccountNoSpecified True only where the reply
                ' contained an AccountNo element, so check that flag before trusting AccountNo.
                Return CType(Me.results(0),TaxCodeElement())
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Same pattern, with an AccountDataErrors array as the reply item.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class CheckAccountNoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As AccountDataErrors()
            Get
                Me.RaiseExceptionIfNecessary
                ' Each element carries the inherited account fields plus Error. Account fields the
                ' reply omitted read back as their defaults: 0, or an empty AccountName.
                Return CType(Me.results(0),AccountDataErrors())
            End Get
        End Property
    End Class
    
End Namespace
