' Holds the data classes that XmlSerializer maps to and from the authentication web service's XML
' types, and the event-argument classes that carry results of asynchronous operations. A Passport
' holds an array of Identity objects, and each Identity nests a User, a Client and an array of
' Server records, so one response deserializes into a whole tree. Token and Credential are small
' flat types made only of GUIDs and strings. Each CompletedEventArgs class keeps the raw object
' array handed to it and, when Result is read, first rethrows any stored error or cancellation and
' then casts element zero to the type that operation returns. All properties are plain field
' wrappers with no checks, so whatever is assigned, Nothing included, is what gets serialized.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace com.m24sevenoffice.AuthenticateService
    
    ''' <summary>
    ''' The XmlTypeAttribute namespace ties this class to the service schema, so the class and
    ''' property names become the XML names and must stay matched to what the service sends and
    ''' expects.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://24sevenOffice.com/webservices")>  _
    Public Class Token
        
        ''' <summary>
        ''' Guid is a value type, so this is never Nothing; an unset token still carries the default
        ''' Guid, and XmlSerializer writes it because no DefaultValueAttribute suppresses it.
        ''' </summary>
        Private applicationIdField As System.Guid
        
        ''' <summary>
        ''' Serialized as its own element next to ApplicationId, each GUID in its standard text
        ''' form.
        ''' </summary>
        Private idField As System.Guid
        
        '''<remarks/>
        Public Property ApplicationId() As System.Guid
            Get
                Return Me.applicationIdField
            End Get
            Set
                Me.applicationIdField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Id() As System.Guid
            Get
                Return Me.idField
            End Get
            Set
                Me.idField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://24sevenOffice.com/webservices")>  _
    Public Class Credential
        
        ''' <summary>
        ''' Credential carries GUID identifiers next to the username and password, and XmlSerializer
        ''' writes every one of its four properties in the order they are declared.
        ''' </summary>
        Private applicationIdField As System.Guid
        
        Private identityIdField As System.Guid
        
        ''' <summary>
        ''' Unlike the GUID fields, the string fields can be Nothing; XmlSerializer then leaves the
        ''' element out rather than sending an empty one.
        ''' </summary>
        Private passwordField As String
        
        ''' <summary>
        ''' No trimming or validation happens here, so the text set on Username is sent exactly as
        ''' given.
        ''' </summary>
        Private usernameField As String
        
        '''<remarks/>
        Public Property ApplicationId() As System.Guid
            Get
                Return Me.applicationIdField
            End Get
            Set
                Me.applicationIdField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property IdentityId() As System.Guid
            Get
                Return Me.identityIdField
            End Get
            Set
                Me.identityIdField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Password() As String
            Get
                Return Me.passwordField
            End Get
            Set
                Me.passwordField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Username() As String
            Get
                Return Me.usernameField
            End Get
            Set
                Me.usernameField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://24sevenOffice.com/webservices")>  _
    Public Class Server
        
        ''' <summary>
        ''' Both Server values are plain integers that default to 0 and are always written, so a
        ''' zero Id cannot be told apart from an Id that was never set.
        ''' </summary>
        Private idField As Integer
        
        ''' <summary>
        ''' Only the integer is stored; this class gives no meaning to particular Type values.
        ''' </summary>
        Private typeField As Integer
        
        '''<remarks/>
        Public Property Id() As Integer
            Get
                Return Me.idField
            End Get
            Set
                Me.idField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Type() As Integer
            Get
                Return Me.typeField
            End Get
            Set
                Me.typeField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://24sevenOffice.com/webservices")>  _
    Public Class Client
        
        ''' <summary>
        ''' Client uses a 64-bit Id, unlike Server and User, so values above Integer.MaxValue fit
        ''' here without overflow.
        ''' </summary>
        Private idField As Long
        
        ''' <summary>
        ''' A Nothing name is omitted from the XML, and a missing element leaves Nothing after
        ''' deserialization.
        ''' </summary>
        Private nameField As String
        
        '''<remarks/>
        Public Property Id() As Long
            Get
                Return Me.idField
            End Get
            Set
                Me.idField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Name() As String
            Get
                Return Me.nameField
            End Get
            Set
                Me.nameField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://24sevenOffice.com/webservices")>  _
    Public Class User
        
        ''' <summary>
        ''' The initializer matches the DefaultValueAttribute of -2147483648 on ContactId, so
        ''' XmlSerializer skips the element while the value is unchanged. For example, ContactId = 5
        ''' writes an element, but an untouched User writes none. When no element arrives, the field
        ''' keeps Integer.MinValue, which works as the marker for no value. Change the initializer
        ''' and the attribute together, or round trips stop agreeing.
        ''' </summary>
        Private contactIdField As Integer = Integer.MinValue
        
        ''' <summary>
        ''' No default applies to Id, so it is always written, even when unset.
        ''' </summary>
        Private idField As System.Guid
        
        ''' <summary>
        ''' Starting at "" with DefaultValueAttribute("") means an empty Name is omitted on output.
        ''' A missing Name element reads back as "", not Nothing.
        ''' </summary>
        Private nameField As String = ""
        
        ''' <summary>
        ''' Follows the same Integer.MinValue convention as ContactId: it is omitted when unchanged
        ''' and restored to that value when the element is absent.
        ''' </summary>
        Private employeeIdField As Integer = Integer.MinValue
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute(-2147483648)>  _
        Public Property ContactId() As Integer
            Get
                Return Me.contactIdField
            End Get
            Set
                Me.contactIdField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Id() As System.Guid
            Get
                Return Me.idField
            End Get
            Set
                Me.idField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute("")>  _
        Public Property Name() As String
            Get
                Return Me.nameField
            End Get
            Set
                Me.nameField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute(-2147483648)>  _
        Public Property EmployeeId() As Integer
            Get
                Return Me.employeeIdField
            End Get
            Set
                Me.employeeIdField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://24sevenOffice.com/webservices")>  _
    Public Class Identity
        
        ''' <summary>
        ''' Identity collects the user, client, flags and servers for one identity; a Passport holds
        ''' several of these in its Identities array.
        ''' </summary>
        Private idField As System.Guid
        
        ''' <summary>
        ''' Nested objects serialize as child elements in the service namespace. If User or Client
        ''' is Nothing, that child element is left out entirely.
        ''' </summary>
        Private userField As User
        
        Private clientField As Client
        
        ''' <summary>
        ''' IsCurrent, IsDefault and IsProtected have no DefaultValueAttribute, so False is written
        ''' explicitly for each, unlike IsDisabled below.
        ''' </summary>
        Private isCurrentField As Boolean
        
        Private isDefaultField As Boolean
        
        Private isProtectedField As Boolean
        
        ''' <summary>
        ''' Serialized as a wrapper element with one Server child per entry. Nothing leaves out the
        ''' wrapper, while an empty array writes an empty wrapper, so callers should handle both
        ''' Nothing and a length of zero after reading.
        ''' </summary>
        Private serversField() As Server
        
        ''' <summary>
        ''' Starts False to match DefaultValueAttribute(false), so XmlSerializer writes IsDisabled
        ''' only when it is True. A missing element reads back as False.
        ''' </summary>
        Private isDisabledField As Boolean = False
        
        '''<remarks/>
        Public Property Id() As System.Guid
            Get
                Return Me.idField
            End Get
            Set
                Me.idField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property User() As User
            Get
                Return Me.userField
            End Get
            Set
                Me.userField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Client() As Client
            Get
                Return Me.clientField
            End Get
            Set
                Me.clientField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property IsCurrent() As Boolean
            Get
                Return Me.isCurrentField
            End Get
            Set
                Me.isCurrentField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property IsDefault() As Boolean
            Get
                Return Me.isDefaultField
            End Get
            Set
                Me.isDefaultField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property IsProtected() As Boolean
            Get
                Return Me.isProtectedField
            End Get
            Set
                Me.isProtectedField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Servers() As Server()
            Get
                Return Me.serversField
            End Get
            Set
                Me.serversField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.ComponentModel.DefaultValueAttribute(false)>  _
        Public Property IsDisabled() As Boolean
            Get
                Return Me.isDisabledField
            End Get
            Set
                Me.isDisabledField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://24sevenOffice.com/webservices")>  _
    Public Class Passport
        
        ''' <summary>
        ''' Passport is the root object returned when a token is authenticated; its Identities array
        ''' links to the rest of the tree.
        ''' </summary>
        Private idField As System.Guid
        
        Private emailField As String
        
        ''' <summary>
        ''' Can be Nothing when the response has no Identities element, so check it before
        ''' iterating.
        ''' </summary>
        Private identitiesField() As Identity
        
        ''' <summary>
        ''' Stored as an opaque string; nothing in this class parses it or checks its format.
        ''' </summary>
        Private sessionIdField As String
        
        '''<remarks/>
        Public Property Id() As System.Guid
            Get
                Return Me.idField
            End Get
            Set
                Me.idField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Email() As String
            Get
                Return Me.emailField
            End Get
            Set
                Me.emailField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Identities() As Identity()
            Get
                Return Me.identitiesField
            End Get
            Set
                Me.identitiesField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property SessionId() As String
            Get
                Return Me.sessionIdField
            End Get
            Set
                Me.sessionIdField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class AuthenticateByTokenCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Receives the object array from the completed operation. Result reads only index 0, so
        ''' any further elements are ignored.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Passing exception, cancelled and userState to the base constructor is what lets
        ''' RaiseExceptionIfNecessary decide later whether Result may be read. The constructor is
        ''' Friend, so only code in this assembly can build these arguments.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Passport
            Get
                ' This must run before indexing results. If the operation failed it throws a
                ' TargetInvocationException wrapping the error, and if it was cancelled it throws
                ' InvalidOperationException, so a failed call never reaches results(0).
                Me.RaiseExceptionIfNecessary
                ' A Nothing element casts to a Nothing Passport without error, while an element of
                ' another type throws InvalidCastException.
                Return CType(Me.results(0),Passport)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class HasSessionCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Same pattern as the other argument classes, but here the single meaningful element is a
        ''' Boolean.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Event handlers get the userState given back through the base class, so they can match a
        ''' completion to the call that started it.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Boolean
            Get
                ' Reading Result after a failure or cancellation throws here, so handlers should
                ' check Error and Cancelled before reading it.
                Me.RaiseExceptionIfNecessary
                ' The VB conversion turns Nothing into False and also accepts convertible values
                ' such as the string "True", so a missing element reads as False rather than
                ' throwing.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetIdentityCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' This array holds one Identity at index 0 once the operation succeeds.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' The error and cancellation state lives only in the base class; this class adds just
            ' the results array.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Identity
            Get
                ' Guards the cast below, so a failed or cancelled operation is reported as an
                ' exception instead of a bad cast or an index error.
                Me.RaiseExceptionIfNecessary
                ' Returns the shared Identity object from the array, with no copy, so changes made
                ' by a handler show up to anyone else holding that array.
                Return CType(Me.results(0),Identity)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetIdentitiesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' This is the first of the classes whose result is a whole array of identities rather than
        ''' one object.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Identity()
            Get
                ' When this throws, the original service error is the InnerException of the
                ' TargetInvocationException.
                Me.RaiseExceptionIfNecessary
                ' An array cast: Nothing yields Nothing, and an array of any other element type
                ' throws InvalidCastException.
                Return CType(Me.results(0),Identity())
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class SetIdentityCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Like HasSession, the result is a Boolean kept boxed at index 0 until Result is read.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Boolean
            Get
                ' Rethrows any stored failure before the Boolean is unboxed.
                Me.RaiseExceptionIfNecessary
                ' A Nothing element converts to False here, so a missing value looks the same as
                ' an explicit False.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class SetIdentityByIdCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Mirrors SetIdentityCompletedEventArgs exactly; only the operation it reports differs.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Boolean
            Get
                ' A cancelled operation throws InvalidOperationException here instead of returning
                ' a value.
                Me.RaiseExceptionIfNecessary
                ' Uses the same conversion rule as the other Boolean results, so Nothing becomes
                ' False.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetIdentitiesWithCredentialCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds the identity array returned for a credential-based lookup.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Identity()
            Get
                ' Throws for errors and cancellations before the array is touched.
                Me.RaiseExceptionIfNecessary
                ' May return Nothing or an empty array, and callers must handle both.
                Return CType(Me.results(0),Identity())
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetIdentitiesWithCredentialByServiceCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Same shape as the credential variant above; the array at index 0 is the only value read.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Identity()
            Get
                ' The error check comes first, so a failed call never reaches results(0).
                Me.RaiseExceptionIfNecessary
                ' A Nothing element passes through as a Nothing array, so check for Nothing before
                ' looping.
                Return CType(Me.results(0),Identity())
            End Get
        End Property
    End Class
    
End Namespace
