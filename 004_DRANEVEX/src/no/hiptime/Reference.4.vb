' Holds the reply objects the booking web service returns over SOAP, and the completion-argument
' classes that hand each asynchronous call's outcome to its event handler. Each reply class
' extends defaultResponse with one payload member, except valueObject, which carries a number, a
' text and an optional enum value; XmlSerializer fills their private backing fields through the
' public properties when a reply is read. Each completion-argument class takes the raw result
' array, any exception, the cancel flag and the caller's state object in its constructor. It
' passes the last three to AsyncCompletedEventArgs and exposes element 0 of the array as a typed
' Result, which rethrows a stored failure or cancellation before returning anything. Option Strict
' Off allows implicit narrowing and late binding in this file, though each Result still converts
' with an explicit CType.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace no.hiptime
    
    ''' <summary>
    ''' Reply type of the test call, read through testCompletedEventArgs. XmlTypeAttribute places
    ''' the type in the service's XML namespace so serialized replies match the schema. Serializable
    ''' also permits runtime serialization, and DebuggerStepThrough makes the debugger step over
    ''' these accessors.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9221.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.booking.obsatia.no/")>  _
    Public Class valueObject
        Inherits defaultResponse
        
        ''' <summary>
        ''' Integer with no matching Specified flag, so a reply that omits the number element leaves
        ''' it at 0, which cannot be told apart from an explicit 0.
        ''' </summary>
        Private numberField As Integer
        
        ''' <summary>
        ''' Stays Nothing when the reply has no text element at all; an empty element gives an empty
        ''' string instead.
        ''' </summary>
        Private textField As String
        
        ''' <summary>
        ''' Meaningful only while enumtestFieldSpecified is True; otherwise it keeps the enum's
        ''' default value.
        ''' </summary>
        Private enumtestField As eumThing
        
        ''' <summary>
        ''' Presence flag tied to enumtestField by XmlSerializer's convention of a member name
        ''' followed by Specified.
        ''' </summary>
        Private enumtestFieldSpecified As Boolean
        
        ''' <summary>
        ''' Form Unqualified makes the serializer read and write the number element by its plain
        ''' local name, without the type's namespace; with no ElementName given, the property name
        ''' is the element name.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property number() As Integer
            Get
                Return Me.numberField
            End Get
            Set
                Me.numberField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property text() As String
            Get
                Return Me.textField
            End Get
            Set
                Me.textField = value
            End Set
        End Property
        
        ''' <summary>
        ''' When serializing, this element is written only if enumtestSpecified is True. When
        ''' deserializing, the serializer sets enumtestSpecified to True if the element appears.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property enumtest() As eumThing
            Get
                Return Me.enumtestField
            End Get
            Set
                ' Assigning a value here does not mark it present. A caller that sends a
                ' valueObject must also set enumtestSpecified to True, or the value is left out of
                ' the XML.
                Me.enumtestField = value
            End Set
        End Property
        
        ''' <summary>
        ''' XmlIgnore keeps the flag itself out of the XML while the serializer still finds it by
        ''' name, so renaming either enumtest property breaks the pairing.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property enumtestSpecified() As Boolean
            Get
                Return Me.enumtestFieldSpecified
            End Get
            Set
                Me.enumtestFieldSpecified = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Reply of getBookingStatus, read through getBookingStatusCompletedEventArgs; it adds a single
    ''' bookingStatus payload to the inherited defaultResponse members.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9221.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.booking.obsatia.no/")>  _
    Public Class bookingStatusResp
        Inherits defaultResponse
        
        ''' <summary>
        ''' Nothing when the reply carries no bookingStatus element, so readers should test for
        ''' Nothing before using it.
        ''' </summary>
        Private bookingStatusField As bookingStatus
        
        ''' <summary>
        ''' The XML element name comes from this property's name because the attribute sets no
        ''' ElementName; renaming the property changes which element the serializer expects.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property bookingStatus() As bookingStatus
            Get
                Return Me.bookingStatusField
            End Get
            Set
                Me.bookingStatusField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Reply of getCategory, handed to callers by getCategoryCompletedEventArgs.Result; the
    ''' category payload sits beside the inherited defaultResponse members.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9221.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.booking.obsatia.no/")>  _
    Public Class categoryResp
        Inherits defaultResponse
        
        ''' <summary>
        ''' Left Nothing if the category element is missing from the reply.
        ''' </summary>
        Private categoryField As category
        
        ''' <summary>
        ''' Unqualified form: the category child element carries no namespace prefix in the XML.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property category() As category
            Get
                Return Me.categoryField
            End Get
            Set
                Me.categoryField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Reply of createOrUpdateBookingCompany, carrying only the integer identifier of the company
    ''' record.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9221.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.booking.obsatia.no/")>  _
    Public Class createOrUpdateBookingCompanyResp
        Inherits defaultResponse
        
        ''' <summary>
        ''' Value type with no Specified flag, so a reply lacking bookingCompanyid deserializes to
        ''' 0, the same as an explicit 0.
        ''' </summary>
        Private bookingCompanyidField As Integer
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property bookingCompanyid() As Integer
            Get
                Return Me.bookingCompanyidField
            End Get
            Set
                Me.bookingCompanyidField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Reply of getService, read through getServiceCompletedEventArgs; it is distinct from
    ''' createOrUpdateSerivceResp, which createOrUpdateService returns.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9221.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.booking.obsatia.no/")>  _
    Public Class serviceResp
        Inherits defaultResponse
        
        ''' <summary>
        ''' Nothing when the reply has no service element.
        ''' </summary>
        Private serviceField As service
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property service() As service
            Get
                Return Me.serviceField
            End Get
            Set
                Me.serviceField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Reply of getCustomer, read through getCustomerCompletedEventArgs.Result.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9221.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.booking.obsatia.no/")>  _
    Public Class customerResp
        Inherits defaultResponse
        
        ''' <summary>
        ''' Nothing when the customer element is absent, for example if the service sends only the
        ''' inherited defaultResponse data.
        ''' </summary>
        Private customerField As customer
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property customer() As customer
            Get
                Return Me.customerField
            End Get
            Set
                Me.customerField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Shared reply shape: eleven of the completion-argument classes here return it, including
    ''' those for createOrUpdateCustomer, updateBookingStatus, confirmTransferOk and
    ''' getDeletedWebserviceid. The same code can therefore read webserviceid from any of their
    ''' Result values.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9221.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.booking.obsatia.no/")>  _
    Public Class createOrUpdateItemResp
        Inherits defaultResponse
        
        ''' <summary>
        ''' Defaults to 0 when the element is absent; there is no Specified flag to tell that case
        ''' apart.
        ''' </summary>
        Private webserviceidField As Integer
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property webserviceid() As Integer
            Get
                Return Me.webserviceidField
            End Get
            Set
                Me.webserviceidField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Completion data for createOrUpdateServiceResource. Its constructor is Friend, so only code
    ''' in the same assembly can build one, and handlers can only read it.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class createOrUpdateServiceResourceCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Raw return values of the call. Only element 0 is ever read, and the array reference is
        ''' kept exactly as passed.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' exception, cancelled and userState go to AsyncCompletedEventArgs, which exposes them as
        ''' Error, Cancelled and UserState; results is kept here for Result.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Checked again on every read, with nothing cached. RaiseExceptionIfNecessary throws a
        ''' TargetInvocationException wrapping Error when the call failed, or an
        ''' InvalidOperationException when it was cancelled, before element 0 is touched.
        ''' </summary>
        Public ReadOnly Property Result() As createOrUpdateItemResp
            Get
                Me.RaiseExceptionIfNecessary
                ' CType turns Nothing into Nothing and throws InvalidCastException if element 0
                ' holds another type. The index also needs the array to have at least one element.
                Return CType(Me.results(0),createOrUpdateItemResp)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion data for getCustomer; Result yields a customerResp whose customer member may
    ''' still be Nothing.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getCustomerCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As customerResp
            Get
                ' For example, if the call failed with exception E, Error is E and this line
                ' throws a TargetInvocationException whose InnerException is E, so handlers
                ' usually test e.Error first.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),customerResp)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion data for getService; Result yields a serviceResp.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getServiceCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        ''' <summary>
        ''' userState is passed through unchanged as UserState, letting a handler match this
        ''' completion to the call that started it when several calls are in flight.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As serviceResp
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),serviceResp)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion data for updateBookingStatus. Its reply reuses createOrUpdateItemResp, not a
    ''' status-specific type.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class updateBookingStatusCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As createOrUpdateItemResp
            Get
                ' With Cancelled True and Error Nothing, this throws InvalidOperationException
                ' instead of returning a value.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),createOrUpdateItemResp)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion data for confirmTransferOk, also returning the shared createOrUpdateItemResp.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class confirmTransferOkCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As createOrUpdateItemResp
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),createOrUpdateItemResp)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion data for createOrUpdateBookingCompany; Result gives the reply whose
    ''' bookingCompanyid is 0 when the service omitted it.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class createOrUpdateBookingCompanyCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As createOrUpdateBookingCompanyResp
            Get
                Me.RaiseExceptionIfNecessary
                ' The cast targets createOrUpdateBookingCompanyResp exactly, so a plain
                ' defaultResponse in element 0 would raise InvalidCastException.
                Return CType(Me.results(0),createOrUpdateBookingCompanyResp)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion data for getCategory; Result yields a categoryResp.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getCategoryCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As categoryResp
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),categoryResp)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion data for getBookingStatus; Result yields a bookingStatusResp wrapping one
    ''' bookingStatus.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getBookingStatusCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As bookingStatusResp
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),bookingStatusResp)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion data for the test call, whose Result is the valueObject with its optional enum
    ''' value.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class testCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As valueObject
            Get
                Me.RaiseExceptionIfNecessary
                ' Check enumtestSpecified on the returned object before trusting enumtest, since
                ' an absent element leaves the enum at its default.
                Return CType(Me.results(0),valueObject)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion data for testCredentials, whose Result is typed as the base defaultResponse.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class testCredentialsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As defaultResponse
            Get
                Me.RaiseExceptionIfNecessary
                ' Because the reply classes here derive from defaultResponse, this cast also
                ' succeeds when element 0 holds one of those derived replies.
                Return CType(Me.results(0),defaultResponse)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion data for getDeletedWebserviceid, returning the shared createOrUpdateItemResp and
    ''' its webserviceid.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getDeletedWebserviceidCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As createOrUpdateItemResp
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),createOrUpdateItemResp)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion data for createOrUpdateCustomer; Result returns createOrUpdateItemResp, not
    ''' customerResp.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class createOrUpdateCustomerCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As createOrUpdateItemResp
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),createOrUpdateItemResp)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion data for createOrUpdateCategory, again returning createOrUpdateItemResp.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class createOrUpdateCategoryCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As createOrUpdateItemResp
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),createOrUpdateItemResp)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion data for createOrUpdateResource, returning createOrUpdateItemResp.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class createOrUpdateResourceCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As createOrUpdateItemResp
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),createOrUpdateItemResp)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion data for getAbsence; Result yields an absenceResp.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getAbsenceCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As absenceResp
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),absenceResp)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion data for createOrUpdateAbsenceCode, returning createOrUpdateItemResp.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class createOrUpdateAbsenceCodeCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As createOrUpdateItemResp
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),createOrUpdateItemResp)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion data for getBooking. Its Result type, bookingResp, is the same one
    ''' storeBookingCompletedEventArgs returns.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getBookingCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As bookingResp
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),bookingResp)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion data for getBookingStatusOnExtref, whose reply type lookupBookingResponse differs
    ''' from the bookingStatusResp that getBookingStatus returns.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getBookingStatusOnExtrefCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As lookupBookingResponse
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),lookupBookingResponse)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion data for triggerFullSyncFromWebservice; Result yields a syncTriggerResponse.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class triggerFullSyncFromWebserviceCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As syncTriggerResponse
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),syncTriggerResponse)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion data for getServiceResource; Result yields a serviceResourceResp.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getServiceResourceCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As serviceResourceResp
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),serviceResourceResp)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion data for createOrUpdateService. Its Result type is spelled
    ''' createOrUpdateSerivceResp and must be referred to by that exact name.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class createOrUpdateServiceCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As createOrUpdateSerivceResp
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),createOrUpdateSerivceResp)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion data for createOrUpdateCustomerNote, returning createOrUpdateItemResp.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class createOrUpdateCustomerNoteCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As createOrUpdateItemResp
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),createOrUpdateItemResp)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion data for getResource; Result yields a resourceResp.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getResourceCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As resourceResp
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),resourceResp)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion data for createOrUpdateOpeningHours, returning createOrUpdateItemResp.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class createOrUpdateOpeningHoursCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As createOrUpdateItemResp
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),createOrUpdateItemResp)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion data for deleteServiceResource; like testCredentials, it returns only the base
    ''' defaultResponse.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class deleteServiceResourceCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As defaultResponse
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),defaultResponse)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion data for createOrUpdateResourceAvailability, returning createOrUpdateItemResp.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class createOrUpdateResourceAvailabilityCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As createOrUpdateItemResp
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),createOrUpdateItemResp)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion data for createOrUpdateBooking. Its reply type createOrUpdateBookingResp is
    ''' separate from the shared createOrUpdateItemResp.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class createOrUpdateBookingCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As createOrUpdateBookingResp
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),createOrUpdateBookingResp)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion data for getHipCustomerLookupParameters; Result yields a hipCustomerLookupResp.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getHipCustomerLookupParametersCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As hipCustomerLookupResp
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),hipCustomerLookupResp)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion data for getAvailability; Result yields an availabilityResp.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getAvailabilityCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As availabilityResp
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),availabilityResp)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion data for storeBooking, sharing bookingResp with getBooking so one piece of code
    ''' can read the reply of either call.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class storeBookingCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As bookingResp
            Get
                Me.RaiseExceptionIfNecessary
                ' As in every class here, reading Result after a failed or cancelled call throws
                ' instead of returning Nothing.
                Return CType(Me.results(0),bookingResp)
            End Get
        End Property
    End Class
    
End Namespace
