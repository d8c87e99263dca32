' Holds the XML-serializable email types and the completion arguments for the company service's
' asynchronous calls. EmailAddresses groups five EmailAddress entries by role (home, invoice,
' primary, work, alternative), and each EmailAddress holds a description, name and value that the
' XmlSerializer writes as elements in the service namespace. Every CompletedEventArgs class takes
' the object array returned by an asynchronous SOAP call and passes the error, cancel flag and
' user state to AsyncCompletedEventArgs. Each exposes a typed Result. Reading Result first
' rethrows any failure or cancellation, then casts the first array slot to that operation's return
' type.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace m24sevenoffice.CompanyService
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://24sevenOffice.com/webservices")>  _
    Partial Public Class EmailAddresses
        
        ''' <summary>
        ''' Each of the five slots is independent, and an unset slot stays Nothing; the
        ''' XmlSerializer omits a Nothing property when writing, so a partly filled set is valid to
        ''' send.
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
        ''' Invoice and Primary are separate slots, so setting one never changes the other.
        ''' Assigning the same EmailAddress instance to both makes them share it, so a later edit
        ''' through either slot shows in both.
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
        
        ''' <summary>
        ''' Alternative follows the same rules as the other slots: reference storage, Nothing until
        ''' assigned, and no check against the other four.
        ''' </summary>
        Public Property Alternative() As EmailAddress
            Get
                Return Me.alternativeField
            End Get
            Set
                Me.alternativeField = value
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://24sevenOffice.com/webservices")>  _
    Partial Public Class EmailAddress
        
        ''' <summary>
        ''' All three properties are plain strings with no validation, so empty or Nothing values
        ''' pass through unchanged to the serialized request.
        ''' </summary>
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
        ''' Inside this setter the keyword value is the incoming argument rather than the property,
        ''' because the setter parameter shadows the property name; the field prefix on
        ''' Me.valueField keeps the two apart.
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
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Partial Class DeleteRelationsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Friend, so only code in this assembly can build one. The base class stores exception,
        ''' cancelled and userState, while results keeps the raw reply array for Result to unpack.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' RaiseExceptionIfNecessary throws a TargetInvocationException wrapping Error when the
        ''' call failed, or InvalidOperationException when it was cancelled. Only a successful call
        ''' reaches the cast. The cast yields Nothing if slot 0 is empty and throws
        ''' InvalidCastException if it holds another type.
        ''' </summary>
        Public ReadOnly Property Result() As Relation()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Relation())
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Partial Class DeleteCompaniesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Same construction as every other args class here: the reply array is kept whole, and
        ''' only its first element is ever read.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Returns the Company array from slot 0 only after the error and cancel checks pass.
        ''' Reading Result on a failed call throws instead of returning Nothing, so handlers should
        ''' check Error or Cancelled first.
        ''' </summary>
        Public ReadOnly Property Result() As Company()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Company())
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Partial Class SaveRelationsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Stores the reply array unchanged; Result reads element 0 without checking its length, so
        ''' an empty array would throw IndexOutOfRangeException.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' A Relation array again, gated by the same error and cancel check as the delete variant
        ''' above.
        ''' </summary>
        Public ReadOnly Property Result() As Relation()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Relation())
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Partial Class DeleteMapsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Construction mirrors the other args classes; nothing here inspects the reply until
        ''' Result is read.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Yields a CompanyMap array after RaiseExceptionIfNecessary. A Nothing reply stays Nothing
        ''' instead of becoming an empty array.
        ''' </summary>
        Public ReadOnly Property Result() As CompanyMap()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),CompanyMap())
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Partial Class SaveMapsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Same pattern: the base class holds the status fields, and results holds the payload.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' The same CompanyMap array cast as for the delete call, with the same order: the
        ''' exception check comes before the cast.
        ''' </summary>
        Public ReadOnly Property Result() As CompanyMap()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),CompanyMap())
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Partial Class GetCompanySyncListCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' The reply array is stored as given, and only element 0 is used for the page object.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Unlike most neighbours, this returns one PageOfSyncCompany object rather than an array,
        ''' so callers unpack its contents from that single object.
        ''' </summary>
        Public ReadOnly Property Result() As PageOfSyncCompany
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),PageOfSyncCompany)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Partial Class GetCompaniesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Same constructor contract as the other args classes in this namespace.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Checks for error or cancellation, then casts slot 0 to a Company array. A wrong payload
        ''' type surfaces as InvalidCastException from this getter, not when the event is raised.
        ''' </summary>
        Public ReadOnly Property Result() As Company()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Company())
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Partial Class GetCategoriesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Keeps the raw results for Result; the base constructor records whether the call was
        ''' cancelled.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Returns a Category array from the reply; repeated reads cast the same stored element
        ''' again and return the same array instance.
        ''' </summary>
        Public ReadOnly Property Result() As Category()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Category())
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Partial Class SaveCategoriesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Same constructor contract: exception, cancel flag and user state go to the base class.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Same Category array cast as the read variant, after the exception check.
        ''' </summary>
        Public ReadOnly Property Result() As Category()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Category())
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Partial Class GetCustomerCategoriesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Stores the reply for Result; nothing is converted until the getter runs.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' An Integer array is a reference type, so a missing reply still yields Nothing rather
        ''' than an empty array; callers should test for Nothing before using Length.
        ''' </summary>
        Public ReadOnly Property Result() As Integer()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Integer())
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Partial Class GetIndustriesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Same construction as the rest; the user state passed in is what the caller supplied when
        ''' starting the call.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' KeyValuePair here is the non-generic type with that name, not the generic framework
        ''' structure, so the cast targets that array type exactly.
        ''' </summary>
        Public ReadOnly Property Result() As KeyValuePair()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),KeyValuePair())
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Partial Class SaveCustomerCategoriesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Keeps the reply so Result can return the per-item outcome array.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' APIException entries arrive as data in the reply, not as thrown exceptions. Result
        ''' throws only for transport failure or cancellation, so item-level problems must be read
        ''' from the returned array.
        ''' </summary>
        Public ReadOnly Property Result() As APIException()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),APIException())
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Partial Class DeleteCustomerCategoriesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Construction matches the other args classes.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Same as the save variant: failures listed in the APIException array do not make this
        ''' getter throw.
        ''' </summary>
        Public ReadOnly Property Result() As APIException()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),APIException())
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Partial Class GetCustomerCategoryTreeCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Stores results unchanged for later casting.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' The tree comes back as a flat KeyValuePair array; this getter does no reshaping, so any
        ''' hierarchy must be rebuilt from the pair contents.
        ''' </summary>
        Public ReadOnly Property Result() As KeyValuePair()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),KeyValuePair())
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Partial Class SaveCompaniesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Same constructor contract as the others.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Yields the Company array that came back from the save after the error and cancel check.
        ''' Whatever the service changed in it arrives as new objects, not as updates to the ones
        ''' sent.
        ''' </summary>
        Public ReadOnly Property Result() As Company()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Company())
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Partial Class GetStatusesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Keeps the raw reply array for Result.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Returns statuses as a KeyValuePair array, with the same Nothing and InvalidCastException
        ''' behaviour as the other casts.
        ''' </summary>
        Public ReadOnly Property Result() As KeyValuePair()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),KeyValuePair())
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Partial Class GetCRMGroupsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Last args class here, built the same way as the others.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Casts slot 0 to a Group array once RaiseExceptionIfNecessary has passed.
        ''' </summary>
        Public ReadOnly Property Result() As Group()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Group())
            End Get
        End Property
    End Class
    
End Namespace
