' Holds the XML-serializable e-mail address types and the event-argument classes that deliver the
' outcome of asynchronous service calls to their completion handlers. Each event-args class keeps
' the raw results array handed to its Friend constructor and forwards the error, cancellation flag
' and caller state to AsyncCompletedEventArgs. It exposes a typed Result property that first calls
' RaiseExceptionIfNecessary and only then casts element zero. A handler should therefore check
' Error and Cancelled before reading Result, or be ready to catch. EmailAddresses groups five
' EmailAddress slots, and each slot is a triple of description, name and value strings.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace m24sevenoffice.CompanyService
    
    ''' <summary>
    ''' Five independent address slots, any of which may be Nothing, and nothing here ties Primary
    ''' to the others. The XmlType attribute puts the type in the service's XML namespace so that
    ''' XmlSerializer reads and writes elements the service expects, and DebuggerStepThrough makes
    ''' the debugger skip these accessors.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://24sevenOffice.com/webservices")>  _
    Public Class EmailAddresses
        
        ''' <summary>
        ''' XmlSerializer leaves out the element for a Nothing reference member by default, so unset
        ''' slots are simply absent from the outgoing XML.
        ''' </summary>
        Private homeField As EmailAddress
        
        Private invoiceField As EmailAddress
        
        Private primaryField As EmailAddress
        
        Private workField As EmailAddress
        
        Private alternativeField As EmailAddress
        
        ''' <summary>
        ''' Stores and returns the object exactly as given, with no copy or check, so assigning
        ''' Nothing clears the slot and later changes to the assigned object show through here.
        ''' </summary>
        Public Property Home() As EmailAddress
            Get
                Return Me.homeField
            End Get
            Set
                Me.homeField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Kept apart from Primary; the code never falls back from one slot to another when one is
        ''' empty.
        ''' </summary>
        Public Property Invoice() As EmailAddress
            Get
                Return Me.invoiceField
            End Get
            Set
                Me.invoiceField = value
            End Set
        End Property
        
        Public Property Primary() As EmailAddress
            Get
                Return Me.primaryField
            End Get
            Set
                Me.primaryField = value
            End Set
        End Property
        
        Public Property Work() As EmailAddress
            Get
                Return Me.workField
            End Get
            Set
                Me.workField = value
            End Set
        End Property
        
        Public Property Alternative() As EmailAddress
            Get
                Return Me.alternativeField
            End Get
            Set
                Me.alternativeField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' A single address entry whose three strings are stored and serialized unchanged; Value gets
    ''' no format check, so an empty or malformed address goes out as it stands.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://24sevenOffice.com/webservices")>  _
    Public Class EmailAddress
        
        Private descriptionField As String
        
        Private nameField As String
        
        ''' <summary>
        ''' Holds the address text itself, while descriptionField and nameField hold labels about
        ''' it.
        ''' </summary>
        Private valueField As String
        
        Public Property Description() As String
            Get
                Return Me.descriptionField
            End Get
            Set
                Me.descriptionField = value
            End Set
        End Property
        
        Public Property Name() As String
            Get
                Return Me.nameField
            End Get
            Set
                Me.nameField = value
            End Set
        End Property
        
        ''' <summary>
        ''' The property is named Value, but inside its Set block the implicit parameter value takes
        ''' precedence because Visual Basic names ignore case. So the assignment below stores the
        ''' incoming argument and does not read the property.
        ''' </summary>
        Public Property Value() As String
            Get
                Return Me.valueField
            End Get
            Set
                Me.valueField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Carries the outcome of an asynchronous relation delete. The Result property is the one way
    ''' to reach the returned Relation array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class DeleteRelationsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' The raw results array from the call; only element zero is ever read.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend, so only code in this assembly builds these objects. Passing exception, cancelled
        ''' and userState to the base sets Error, Cancelled and UserState, and UserState lets a
        ''' caller running several calls at once match each completion to its start.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As Relation()
            Get
                ' Throws a TargetInvocationException wrapping Error when Error is set, or an
                ' InvalidOperationException when Cancelled is true, so the cast below runs only
                ' for a completed call.
                Me.RaiseExceptionIfNecessary
                ' If element zero is Nothing the result is Nothing. If results itself is Nothing
                ' or empty this line throws, and if element zero holds another type CType raises
                ' InvalidCastException.
                Return CType(Me.results(0),Relation())
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Same pattern as the relation delete, but the single result is cast to a Company array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class DeleteCompaniesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As Company()
            Get
                Me.RaiseExceptionIfNecessary
                ' Returns the Company array the service sent back, after the error and
                ' cancellation check above.
                Return CType(Me.results(0),Company())
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion data for a relation save; it hands back a Relation array just as the delete
    ''' wrapper does.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class SaveRelationsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As Relation()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Relation())
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion data for deleting company maps, cast to a CompanyMap array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class DeleteMapsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As CompanyMap()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),CompanyMap())
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion data for saving company maps, with the same CompanyMap array result type as the
    ''' delete wrapper above.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class SaveMapsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As CompanyMap()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),CompanyMap())
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Unlike most wrappers here, the result is one PageOfSyncCompany object rather than an array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetCompanySyncListCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As PageOfSyncCompany
            Get
                Me.RaiseExceptionIfNecessary
                ' A failed or cancelled call throws in the line above, so Nothing here means the
                ' call completed but element zero held no page.
                Return CType(Me.results(0),PageOfSyncCompany)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion data for a company fetch, returning a Company array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetCompaniesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As Company()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Company())
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion data for a category fetch, returning a Category array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetCategoriesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As Category()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Category())
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion data for a category save, returning a Category array like the fetch.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class SaveCategoriesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As Category()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Category())
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' The result is an Integer array, not objects, so the stored array must really be Integer(); a
    ''' boxed array of another numeric type fails the cast.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetCustomerCategoriesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As Integer()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Integer())
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion data for an industry fetch. KeyValuePair here is a non-generic type, so it is not
    ''' System.Collections.Generic.KeyValuePair(Of TKey, TValue).
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetIndustriesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As KeyValuePair()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),KeyValuePair())
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' The result is itself an array of APIException objects, separate from the Error property.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class SaveCustomerCategoriesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As APIException()
            Get
                ' RaiseExceptionIfNecessary reacts only to Error and Cancelled, not to entries in
                ' the APIException array, so a handler must inspect that array itself.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),APIException())
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Same shape as the customer-category save: the Result array of APIException objects is
    ''' returned as data and never thrown.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class DeleteCustomerCategoriesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As APIException()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),APIException())
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion data for the customer category tree, which arrives as a flat KeyValuePair array;
    ''' any nesting has to be read from the entries themselves.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetCustomerCategoryTreeCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As KeyValuePair()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),KeyValuePair())
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion data for a company save, returning a Company array like the fetch and delete
    ''' wrappers.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class SaveCompaniesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As Company()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Company())
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion data for a status fetch, returning the same non-generic KeyValuePair array type
    ''' as the industry lookup.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetStatusesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As KeyValuePair()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),KeyValuePair())
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion data for a group fetch, returning a Group array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetCRMGroupsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Reading this after a cancelled call throws InvalidOperationException, not a service
        ''' error, so handlers that catch only service faults should test Cancelled first.
        ''' </summary>
        Public ReadOnly Property Result() As Group()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Group())
            End Get
        End Property
    End Class
    
End Namespace
