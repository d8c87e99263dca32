' Completion delegates and message types of the authentication service proxy that no other file of the reference holds.
Namespace m24sevenoffice.Authenticate

    ''' <summary>
    ''' There are fourteen handler signatures, one per authentication operation. Each takes the
    ''' arguments type with the same name prefix, whose Result carries that operation's answer once
    ''' the call completes.
    ''' </summary>
    Public Delegate Sub LoginCompletedEventHandler(ByVal sender As Object, ByVal e As LoginCompletedEventArgs)
    Public Delegate Sub HasSessionCompletedEventHandler(ByVal sender As Object, ByVal e As HasSessionCompletedEventArgs)
    Public Delegate Sub GetIdentityCompletedEventHandler(ByVal sender As Object, ByVal e As GetIdentityCompletedEventArgs)
    Public Delegate Sub GetIdentitiesCompletedEventHandler(ByVal sender As Object, ByVal e As GetIdentitiesCompletedEventArgs)
    Public Delegate Sub SetIdentityCompletedEventHandler(ByVal sender As Object, ByVal e As SetIdentityCompletedEventArgs)
    Public Delegate Sub SetIdentityByIdCompletedEventHandler(ByVal sender As Object, ByVal e As SetIdentityByIdCompletedEventArgs)
    Public Delegate Sub GetIdentitiesWithCredentialCompletedEventHandler(ByVal sender As Object, ByVal e As GetIdentitiesWithCredentialCompletedEventArgs)
    Public Delegate Sub GetIdentitiesWithCredentialByServiceCompletedEventHandler(ByVal sender As Object, ByVal e As GetIdentitiesWithCredentialByServiceCompletedEventArgs)
    Public Delegate Sub AuthenticateClientCompletedEventHandler(ByVal sender As Object, ByVal e As AuthenticateClientCompletedEventArgs)
    Public Delegate Sub HaveSessionCompletedEventHandler(ByVal sender As Object, ByVal e As HaveSessionCompletedEventArgs)
    Public Delegate Sub AuthenticateCommunityCompletedEventHandler(ByVal sender As Object, ByVal e As AuthenticateCommunityCompletedEventArgs)
    Public Delegate Sub GetPassportListCompletedEventHandler(ByVal sender As Object, ByVal e As GetPassportListCompletedEventArgs)
    Public Delegate Sub ChoosePassportCompletedEventHandler(ByVal sender As Object, ByVal e As ChoosePassportCompletedEventArgs)
    Public Delegate Sub MyPassportCompletedEventHandler(ByVal sender As Object, ByVal e As MyPassportCompletedEventArgs)

    ''' <summary>
    ''' The serializer writes and reads these members by name in the namespace given. Community is
    ''' the first member, so a Credential whose Type was never set is sent as Community.
    ''' </summary>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://24sevenOffice.com/webservices")>
    Public Enum CredentialType
        Community
        Client
    End Enum

    ''' <summary>
    ''' Holds sign-in data for the service. Reference properties left as Nothing are left out of the
    ''' XML, while ApplicationId, Type and IdentityId are value types and are always written, set or
    ''' not.
    ''' </summary>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://24sevenOffice.com/webservices")>
    Public Class Credential
        Public Property ApplicationId As System.Guid
        Public Property Username As String
        Public Property Password As String
        Public Property Type As CredentialType
        Public Property IdentityId As System.Guid
    End Class

    ''' <summary>
    ''' One identity the signed-in user can act as. IsCurrent and IsDefault are separate flags, both
    ''' filled only from the service's answer and never by code in this file.
    ''' </summary>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://24sevenOffice.com/webservices")>
    Public Class Identity
        Public Property Id As System.Guid
        Public Property Name As String
        Public Property IsCurrent As Boolean
        Public Property IsDefault As Boolean
    End Class

    ''' <summary>
    ''' Holds the same three sign-in fields as Credential, without a credential kind or identity.
    ''' </summary>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://24sevenOffice.com/webservices")>
    Public Class AuthenticationItem
        Public Property ApplicationId As System.Guid
        Public Property Username As String
        Public Property Password As String
    End Class

    ''' <summary>
    ''' Element type of the passport list answer and the type of the MyPassport answer, both read
    ''' back through the arguments classes below.
    ''' </summary>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://24sevenOffice.com/webservices")>
    Public Class PassportItem
        Public Property Id As System.Guid
        Public Property Email As String
        Public Property Name As String
    End Class

    ''' <summary>
    ''' Each arguments class below keeps the proxy's result array, and its base holds the error, the
    ''' cancel flag and the caller's state. Result hands out the first array entry cast to the
    ''' operation's answer type.
    ''' </summary>
    Public Class GetIdentitiesWithCredentialCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' The array is kept by reference, not copied, so it is read as it stands when Result is
        ''' fetched.
        ''' </summary>
        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        ''' <summary>
        ''' An answer of Nothing comes back as Nothing, and an entry of any type other than
        ''' Identity() throws InvalidCastException.
        ''' </summary>
        Public ReadOnly Property Result() As Identity()
            Get
                ' Throws a TargetInvocationException wrapping Error when the call failed, or
                ' InvalidOperationException when it was cancelled. A handler must therefore check
                ' Error and Cancelled before reading Result.
                Me.RaiseExceptionIfNecessary
                ' Index 0 holds the operation's return value; an empty results array throws
                ' IndexOutOfRangeException here once the error check has passed.
                Return CType(Me.results(0), Identity())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Same shape as the class above, for the variant of the call that also names a service; the
    ''' answer is again an identity array.
    ''' </summary>
    Public Class GetIdentitiesWithCredentialByServiceCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Identity()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), Identity())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Boolean answer: CType turns an entry of Nothing into False, so a missing answer reads the
    ''' same as a refused client sign-in.
    ''' </summary>
    Public Class AuthenticateClientCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Answer to the session check; reading it after a failed call throws rather than yielding
    ''' False.
    ''' </summary>
    Public Class HaveSessionCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Same Boolean handling as the client sign-in above, for the community kind of sign-in.
    ''' </summary>
    Public Class AuthenticateCommunityCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The cast keeps the list as one array; an empty list and Nothing are different answers and
    ''' reach the handler as such.
    ''' </summary>
    Public Class GetPassportListCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As PassportItem()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), PassportItem())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Boolean answer of choosing a passport; False may come from the service or from an entry of
    ''' Nothing.
    ''' </summary>
    Public Class ChoosePassportCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Single passport rather than a list; the cast is to PassportItem, not PassportItem().
    ''' </summary>
    Public Class MyPassportCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As PassportItem
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), PassportItem)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Login answer as a String. The same two cases hold: a failed or cancelled call throws on
    ''' Result, and an entry of Nothing yields Nothing.
    ''' </summary>
    Public Class LoginCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), String)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Answer to HasSession, distinct from HaveSession above, though both deliver a Boolean the
    ''' same way.
    ''' </summary>
    Public Class HasSessionCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' One identity, cast without a copy, so the handler gets the object the proxy deserialized.
    ''' </summary>
    Public Class GetIdentityCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Identity
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), Identity)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Identity array of the plain identities call, built exactly like the two credential variants.
    ''' </summary>
    Public Class GetIdentitiesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Identity()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), Identity())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Boolean answer of setting the identity; CType also accepts a boxed String such as "True"
    ''' under the VB conversion rules.
    ''' </summary>
    Public Class SetIdentityCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Same as the class above, for setting an identity by its Id.
    ''' </summary>
    Public Class SetIdentityByIdCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), Boolean)
            End Get
        End Property
    End Class


End Namespace
