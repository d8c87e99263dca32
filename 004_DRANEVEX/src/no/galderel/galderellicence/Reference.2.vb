' Data classes and asynchronous completion arguments for a client of an XML web service built on
' System.Web.Services. RelayServerInfo, LicenceInfo and AccountingServerInfo are plain property
' bags. XmlSerializer fills them from response elements in the namespace named on each class, and
' their only state is their private backing fields. No property validates, trims or converts a
' value. The seven CompletedEventArgs classes carry the outcome of an asynchronous call: code in
' the same assembly builds each one from a result array, an exception, a cancel flag and user
' state. Result then rethrows any failure before casting element 0 to that operation's return
' type.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace no.galderel.galderellicence

    ''' <summary>
    ''' Endpoint pair returned by the service. XmlSerializer maps each public read/write property to
    ''' a child element named after that property, so renaming IpAddress or Port changes the XML the
    ''' class reads and writes. Serializable also lets an instance be binary-serialized through its
    ''' private fields.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://licence.example/WebServices")>  _
    Public Class RelayServerInfo

        ''' <summary>
        ''' Held as plain text. Nothing checks that it is a valid address, and it stays Nothing when
        ''' the response omits the element.
        ''' </summary>
        Private ipAddressField As String

        ''' <summary>
        ''' The Integer default of 0 remains when the element is missing, so an absent port reads as
        ''' 0. There is no range check, so a value outside 0 to 65535 passes through unchanged.
        ''' </summary>
        Private portField As Integer

        Public Property IpAddress() As String
            Get
                Return Me.ipAddressField
            End Get
            Set
                Me.ipAddressField = value
            End Set
        End Property

        Public Property Port() As Integer
            Get
                Return Me.portField
            End Get
            Set
                Me.portField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Licence record returned by the service. Every field has a matching pass-through property, so
    ''' any meaning given to these values, such as limits, flags or expiry, comes from the code that
    ''' reads them. Adding a property adds an expected element. XmlSerializer skips response
    ''' elements that match no property instead of failing.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://licence.example/WebServices")>  _
    Public Class LicenceInfo

        ''' <summary>
        ''' String members stay Nothing when their element is absent and become an empty string when
        ''' the element is present but empty, so readers have to handle both cases.
        ''' </summary>
        Private licenceNoField As String

        ''' <summary>
        ''' Date is a value type, so a response without this element leaves Date.MinValue rather
        ''' than Nothing. A comparison against the current date would therefore treat a missing
        ''' expiry as long past.
        ''' </summary>
        Private expireDateField As Date

        ''' <summary>
        ''' Users, HandHeldCount and Waiters are plain Integers with no bounds here. An omitted
        ''' element reads as 0, and a negative value is kept as sent.
        ''' </summary>
        Private usersField As Integer

        Private licenceNameField As String

        Private subNameField As String

        Private addressField As String

        Private zipField As String

        Private cityField As String

        Private companyNoField As String

        ''' <summary>
        ''' LicenceCode, LicenceCode2 and LicenceCode3 are three independent strings. This class
        ''' neither links them nor checks their format.
        ''' </summary>
        Private licenceCodeField As String

        Private handHeldCountField As Integer

        ''' <summary>
        ''' Distribution, LightVersion, ALTALIOService and ProVersion default to False when their
        ''' elements are absent, so a missing flag and an explicit false look the same to callers.
        ''' </summary>
        Private distributionField As Boolean

        Private licenceCode2Field As String

        Private distributorField As String

        Private distributorWebField As String

        Private distributorEmailField As String

        Private distributorPhoneField As String

        ''' <summary>
        ''' Holds the image bytes carried inline in the response. DistributorLogoUrl, by contrast,
        ''' is only a string, and either member can be Nothing independently of the other.
        ''' </summary>
        Private distributorLogoField() As Byte

        Private distributorsOfficeSupplyUrlField As String

        Private distributorLogoUrlField As String

        ''' <summary>
        ''' Numeric identifier kept beside the Distributor name string. It reads as 0 when the
        ''' element is absent.
        ''' </summary>
        Private distributorIdField As Integer

        ''' <summary>
        ''' LightVersion and ProVersion are separate Booleans, so both can be True at once. This
        ''' class does not choose between them.
        ''' </summary>
        Private lightVersionField As Boolean

        Private infoPageUrlField As String

        Private waitersField As Integer

        Private altaLioServiceField As Boolean

        Private proVersionField As Boolean

        Private licenceCode3Field As String

        Public Property LicenceNo() As String
            Get
                Return Me.licenceNoField
            End Get
            Set
                Me.licenceNoField = value
            End Set
        End Property

        Public Property ExpireDate() As Date
            Get
                Return Me.expireDateField
            End Get
            Set
                Me.expireDateField = value
            End Set
        End Property

        Public Property Users() As Integer
            Get
                Return Me.usersField
            End Get
            Set
                Me.usersField = value
            End Set
        End Property

        Public Property LicenceName() As String
            Get
                Return Me.licenceNameField
            End Get
            Set
                Me.licenceNameField = value
            End Set
        End Property

        Public Property SubName() As String
            Get
                Return Me.subNameField
            End Get
            Set
                Me.subNameField = value
            End Set
        End Property

        Public Property Address() As String
            Get
                Return Me.addressField
            End Get
            Set
                Me.addressField = value
            End Set
        End Property

        Public Property Zip() As String
            Get
                Return Me.zipField
            End Get
            Set
                Me.zipField = value
            End Set
        End Property

        Public Property City() As String
            Get
                Return Me.cityField
            End Get
            Set
                Me.cityField = value
            End Set
        End Property

        Public Property CompanyNo() As String
            Get
                Return Me.companyNoField
            End Get
            Set
                Me.companyNoField = value
            End Set
        End Property

        Public Property LicenceCode() As String
            Get
                Return Me.licenceCodeField
            End Get
            Set
                Me.licenceCodeField = value
            End Set
        End Property

        Public Property HandHeldCount() As Integer
            Get
                Return Me.handHeldCountField
            End Get
            Set
                Me.handHeldCountField = value
            End Set
        End Property

        Public Property Distribution() As Boolean
            Get
                Return Me.distributionField
            End Get
            Set
                Me.distributionField = value
            End Set
        End Property

        Public Property LicenceCode2() As String
            Get
                Return Me.licenceCode2Field
            End Get
            Set
                Me.licenceCode2Field = value
            End Set
        End Property

        Public Property Distributor() As String
            Get
                Return Me.distributorField
            End Get
            Set
                Me.distributorField = value
            End Set
        End Property

        Public Property DistributorWeb() As String
            Get
                Return Me.distributorWebField
            End Get
            Set
                Me.distributorWebField = value
            End Set
        End Property

        Public Property DistributorEmail() As String
            Get
                Return Me.distributorEmailField
            End Get
            Set
                Me.distributorEmailField = value
            End Set
        End Property

        Public Property DistributorPhone() As String
            Get
                Return Me.distributorPhoneField
            End Get
            Set
                Me.distributorPhoneField = value
            End Set
        End Property

        ''' <summary>
        ''' The base64Binary data type makes the serializer write the array as Base64 text and
        ''' decode it again on read. Every 3 bytes become 4 characters, so a 300-byte logo travels
        ''' as 400 characters. An empty array gives an empty element, while Nothing leaves the
        ''' element out.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")>  _
        Public Property DistributorLogo() As Byte()
            Get
                Return Me.distributorLogoField
            End Get
            Set
                Me.distributorLogoField = value
            End Set
        End Property

        Public Property DistributorsOfficeSupplyUrl() As String
            Get
                Return Me.distributorsOfficeSupplyUrlField
            End Get
            Set
                Me.distributorsOfficeSupplyUrlField = value
            End Set
        End Property

        Public Property DistributorLogoUrl() As String
            Get
                Return Me.distributorLogoUrlField
            End Get
            Set
                Me.distributorLogoUrlField = value
            End Set
        End Property

        Public Property DistributorId() As Integer
            Get
                Return Me.distributorIdField
            End Get
            Set
                Me.distributorIdField = value
            End Set
        End Property

        Public Property LightVersion() As Boolean
            Get
                Return Me.lightVersionField
            End Get
            Set
                Me.lightVersionField = value
            End Set
        End Property

        Public Property InfoPageUrl() As String
            Get
                Return Me.infoPageUrlField
            End Get
            Set
                Me.infoPageUrlField = value
            End Set
        End Property

        Public Property Waiters() As Integer
            Get
                Return Me.waitersField
            End Get
            Set
                Me.waitersField = value
            End Set
        End Property

        Public Property ALTALIOService() As Boolean
            Get
                Return Me.altaLioServiceField
            End Get
            Set
                Me.altaLioServiceField = value
            End Set
        End Property

        Public Property ProVersion() As Boolean
            Get
                Return Me.proVersionField
            End Get
            Set
                Me.proVersionField = value
            End Set
        End Property

        Public Property LicenceCode3() As String
            Get
                Return Me.licenceCode3Field
            End Get
            Set
                Me.licenceCode3Field = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Integration settings grouped by a name prefix on each property: client identifiers, secrets,
    ''' redirect URIs, token URIs, auth paths and API base URLs. Every value is a string passed
    ''' through unchanged. Joining URLs, encoding and checking values are therefore left to whoever
    ''' consumes them.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://licence.example/WebServices")>  _
    Public Class AccountingServerInfo

        Private eAccountingClientField As String

        ''' <summary>
        ''' Secret values arrive as plain strings and sit in ordinary fields. Because the class is
        ''' Serializable, binary serialization of an instance carries them along with the other
        ''' fields.
        ''' </summary>
        Private eAccountingSecretField As String

        Private eAccountingRedirectUriField As String

        Private eAccountingTokenUriField As String

        Private eAccountingAuthPathField As String

        Private eAccountingApiBaseUrlField As String

        Private altalioBaseUrlField As String

        Private altalioEndpointField As String

        Private uniClientField As String

        Private uniSecretField As String

        Private uniRedirectUriField As String

        Private uniTokenUriField As String

        Private uniAuthPathField As String

        Private uniApiBaseUrlField As String

        Private uniRedirectUriAltalioField As String

        ''' <summary>
        ''' This field and the next two auth-path fields have no client, secret or token-URI fields
        ''' of their own in this class, unlike the prefix groups around them.
        ''' </summary>
        Private dnbAuthPathField As String

        Private srAuthPathField As String

        Private eikaAuthPathField As String

        Private fikenClientField As String

        Private fikenSecretField As String

        Private fikenRedirectUriField As String

        Private fikenTokenUriField As String

        Private fikenAuthPathField As String

        Private fikenApiBaseUrlField As String

        Private fikenRedirectUriAltalioField As String

        ''' <summary>
        ''' A single key string, with no matching client, secret or URI members in this class.
        ''' </summary>
        Private powerOfficeGoApplicationKeyField As String

        ''' <summary>
        ''' The element name is taken from the property name exactly, lower-case first letter
        ''' included. Changing the case of this group's names changes which elements the serializer
        ''' expects.
        ''' </summary>
        Public Property eAccountingClient() As String
            Get
                Return Me.eAccountingClientField
            End Get
            Set
                Me.eAccountingClientField = value
            End Set
        End Property

        Public Property eAccountingSecret() As String
            Get
                Return Me.eAccountingSecretField
            End Get
            Set
                Me.eAccountingSecretField = value
            End Set
        End Property

        Public Property eAccountingRedirectUri() As String
            Get
                Return Me.eAccountingRedirectUriField
            End Get
            Set
                Me.eAccountingRedirectUriField = value
            End Set
        End Property

        Public Property eAccountingTokenUri() As String
            Get
                Return Me.eAccountingTokenUriField
            End Get
            Set
                Me.eAccountingTokenUriField = value
            End Set
        End Property

        Public Property eAccountingAuthPath() As String
            Get
                Return Me.eAccountingAuthPathField
            End Get
            Set
                Me.eAccountingAuthPathField = value
            End Set
        End Property

        Public Property eAccountingApiBaseUrl() As String
            Get
                Return Me.eAccountingApiBaseUrlField
            End Get
            Set
                Me.eAccountingApiBaseUrlField = value
            End Set
        End Property

        ''' <summary>
        ''' The ALTALIO base URL and endpoint are separate strings. Joining them with the correct
        ''' separator is left to the caller.
        ''' </summary>
        Public Property AltalioBaseUrl() As String
            Get
                Return Me.altalioBaseUrlField
            End Get
            Set
                Me.altalioBaseUrlField = value
            End Set
        End Property

        Public Property AltalioEndpoint() As String
            Get
                Return Me.altalioEndpointField
            End Get
            Set
                Me.altalioEndpointField = value
            End Set
        End Property

        Public Property UniClient() As String
            Get
                Return Me.uniClientField
            End Get
            Set
                Me.uniClientField = value
            End Set
        End Property

        Public Property UniSecret() As String
            Get
                Return Me.uniSecretField
            End Get
            Set
                Me.uniSecretField = value
            End Set
        End Property

        Public Property UniRedirectUri() As String
            Get
                Return Me.uniRedirectUriField
            End Get
            Set
                Me.uniRedirectUriField = value
            End Set
        End Property

        Public Property UniTokenUri() As String
            Get
                Return Me.uniTokenUriField
            End Get
            Set
                Me.uniTokenUriField = value
            End Set
        End Property

        Public Property UniAuthPath() As String
            Get
                Return Me.uniAuthPathField
            End Get
            Set
                Me.uniAuthPathField = value
            End Set
        End Property

        Public Property UniApiBaseUrl() As String
            Get
                Return Me.uniApiBaseUrlField
            End Get
            Set
                Me.uniApiBaseUrlField = value
            End Set
        End Property

        ''' <summary>
        ''' The Altalio variants of the redirect URIs are separate elements from UniRedirectUri and
        ''' FikenRedirectUri, so one can be filled while the other is empty.
        ''' </summary>
        Public Property UniRedirectUriAltalio() As String
            Get
                Return Me.uniRedirectUriAltalioField
            End Get
            Set
                Me.uniRedirectUriAltalioField = value
            End Set
        End Property

        Public Property DnbAuthPath() As String
            Get
                Return Me.dnbAuthPathField
            End Get
            Set
                Me.dnbAuthPathField = value
            End Set
        End Property

        Public Property SrAuthPath() As String
            Get
                Return Me.srAuthPathField
            End Get
            Set
                Me.srAuthPathField = value
            End Set
        End Property

        Public Property EikaAuthPath() As String
            Get
                Return Me.eikaAuthPathField
            End Get
            Set
                Me.eikaAuthPathField = value
            End Set
        End Property

        Public Property FikenClient() As String
            Get
                Return Me.fikenClientField
            End Get
            Set
                Me.fikenClientField = value
            End Set
        End Property

        Public Property FikenSecret() As String
            Get
                Return Me.fikenSecretField
            End Get
            Set
                Me.fikenSecretField = value
            End Set
        End Property

        Public Property FikenRedirectUri() As String
            Get
                Return Me.fikenRedirectUriField
            End Get
            Set
                Me.fikenRedirectUriField = value
            End Set
        End Property

        Public Property FikenTokenUri() As String
            Get
                Return Me.fikenTokenUriField
            End Get
            Set
                Me.fikenTokenUriField = value
            End Set
        End Property

        Public Property FikenAuthPath() As String
            Get
                Return Me.fikenAuthPathField
            End Get
            Set
                Me.fikenAuthPathField = value
            End Set
        End Property

        Public Property FikenApiBaseUrl() As String
            Get
                Return Me.fikenApiBaseUrlField
            End Get
            Set
                Me.fikenApiBaseUrlField = value
            End Set
        End Property

        Public Property FikenRedirectUriAltalio() As String
            Get
                Return Me.fikenRedirectUriAltalioField
            End Get
            Set
                Me.fikenRedirectUriAltalioField = value
            End Set
        End Property

        Public Property PowerOfficeGoApplicationKey() As String
            Get
                Return Me.powerOfficeGoApplicationKeyField
            End Get
            Set
                Me.powerOfficeGoApplicationKeyField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Outcome of the asynchronous relay-server lookup. The base AsyncCompletedEventArgs keeps the
    ''' error, the cancel flag and the user state, and this subclass adds only the raw result array.
    ''' Because the constructor is Friend, only code in the same assembly can create an instance.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetRelayServerInfoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' Object array holding the operation's return values. Result reads only index 0.
        ''' </summary>
        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' Keeps the caller's array reference rather than a copy, so any later change to that
            ' array by its creator shows through Result.
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As RelayServerInfo
            Get
                ' RaiseExceptionIfNecessary throws a TargetInvocationException that wraps Error
                ' when the call failed, and an InvalidOperationException when it was cancelled. A
                ' failed or cancelled call therefore throws here instead of returning whatever
                ' results holds. Error, Cancelled and UserState can still be read without
                ' throwing.
                Me.RaiseExceptionIfNecessary
                ' Requires results to have at least one element holding a RelayServerInfo or
                ' Nothing. An empty array throws IndexOutOfRangeException, and an element of any
                ' other type throws InvalidCastException.
                Return CType(Me.results(0),RelayServerInfo)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Same pattern as the relay-server arguments above, with the result typed as
    ''' AccountingServerInfo.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetAccoutingServerInfoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As AccountingServerInfo
            Get
                ' Must run before the cast. On an error or a cancellation, reading Result throws
                ' instead of exposing a partly filled settings object.
                Me.RaiseExceptionIfNecessary
                ' Element 0 must be an AccountingServerInfo or Nothing, and the same index and
                ' cast rules apply as for the relay-server result.
                Return CType(Me.results(0),AccountingServerInfo)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion data for RegisterALTALIOStatistics, whose return value is a Guid.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class RegisterALTALIOStatisticsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        ''' <summary>
        ''' Unlike the other Result properties, this one returns a value type, so callers always
        ''' receive a Guid instance, never a Nothing reference.
        ''' </summary>
        Public ReadOnly Property Result() As System.Guid
            Get
                Me.RaiseExceptionIfNecessary
                ' CType unboxes the Guid held as Object in element 0. Any other type in that slot
                ' throws InvalidCastException.
                Return CType(Me.results(0),System.Guid)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for the licence request. Result hands back the LicenceInfo described
    ''' above, with all its absent-element defaults.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetLicenceCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As LicenceInfo
            Get
                ' Throws before the cast, so handlers that read Result must expect an exception on
                ' failed or cancelled requests. They can check Error or Cancelled first to avoid
                ' it.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),LicenceInfo)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for power-user registration. The result type is declared outside this
    ''' file, and Result only casts element 0 to it.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class RegisterAsPowerUserCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As RegisterAsPowerUserResult
            Get
                Me.RaiseExceptionIfNecessary
                ' Element 0 must be a RegisterAsPowerUserResult or Nothing, or the cast throws
                ' InvalidCastException.
                Return CType(Me.results(0),RegisterAsPowerUserResult)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Unregistration reports through the same RegisterAsPowerUserResult type as registration. A
    ''' handler written for one result can therefore read the other.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class UnregisterAsPowerUserCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As RegisterAsPowerUserResult
            Get
                Me.RaiseExceptionIfNecessary
                ' Same cast as in the registration arguments. The two classes differ only in name,
                ' which keeps their completion events distinct.
                Return CType(Me.results(0),RegisterAsPowerUserResult)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion arguments for power-user login. Its result type is LoginPowerUserResult, which is
    ''' separate from the type used by register and unregister.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class LoginAsPowerUserCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As LoginPowerUserResult
            Get
                Me.RaiseExceptionIfNecessary
                ' Cast of element 0 to LoginPowerUserResult. It runs only after
                ' RaiseExceptionIfNecessary has let the call through as neither failed nor
                ' cancelled.
                Return CType(Me.results(0),LoginPowerUserResult)
            End Get
        End Property
    End Class
End Namespace
