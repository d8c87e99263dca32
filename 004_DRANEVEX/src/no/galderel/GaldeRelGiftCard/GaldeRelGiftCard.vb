' Wraps a remote SOAP gift card and credit note service: each blocking method sends one request
' and returns its typed reply, and each Async overload starts the same request and reports later
' through a completion event. Parameters are packed into an object array in declaration order,
' passed with the operation name to the base class's Invoke or InvokeAsync, and the reply's first
' element is cast to the result type. The endpoint comes from application settings, and a private
' flag records whether default Windows credentials were set by a caller or only assumed for a
' localhost service, so that moving to another address can drop them.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace no.galderel.GaldeRelGiftCard
    
    ''' <summary>
    ''' The binding attribute ties this class to the service's SOAP binding and XML namespace; the
    ''' base SoapHttpClientProtocol does the HTTP transport and XML serialization, so an instance
    ''' holds one endpoint URL, its credential settings and the table of pending asynchronous calls.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="GaldeRelGiftCardSoap", [Namespace]:="http://GaldeRel.no/WebServices")>  _
    Public Class GaldeRelGiftCard
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Cached completion callbacks, one per operation, created on the first Async call of that
        ''' operation and reused afterwards; each points at the matching private completion method
        ''' that turns the raw result into that operation's event.
        ''' </summary>
        Private CheckBalanceOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetGiftCardListOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SaleOperationCompleted As System.Threading.SendOrPostCallback
        
        Private IssueOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UseCreditNoteOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CancelCreditNoteUseOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UseOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CancelUseOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CancelSaleOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True once a caller has set UseDefaultCredentials, or whenever the constructor saw a
        ''' non-localhost URL; it stays False only while default credentials were switched on
        ''' automatically for a localhost service, and only then does the Url setter switch them off
        ''' again.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            ' Assigning through the shadowing Url property rather than MyBase.Url runs the
            ' credential check in its setter; the address is the application setting for this
            ' service, so a different endpoint needs a settings change or a later Url assignment.
            Me.Url = Global.DRANEVEX.My.MySettings.Default.DRANEVEX_no_galderel_GaldeRelGiftCard_GaldeRelGiftCard
            ' A service on localhost at port 1024 or above gets the current Windows credentials by
            ' default; any other address leaves credentials to the caller.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                ' The shadowing UseDefaultCredentials setter marks the choice as explicit, so the
                ' flag is cleared right after it; without this reset the Url setter would never
                ' undo the automatic choice when the client is later pointed at a remote host.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows the base Url so every address change passes through the credential check below
        ''' before reaching the protocol.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Credentials are switched off only when all three hold: the old address was
                ' localhost, default credentials were turned on automatically rather than by a
                ' caller, and the new address is not localhost. For example, moving from a
                ' localhost URL on port 8080 to a remote host clears them, while the same move
                ' after a caller set UseDefaultCredentials keeps them.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Written on MyBase so the explicit flag stays False; this is an automatic
                    ' change, not a caller's choice.
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Shadows the base property only to record that a caller made the choice, which stops the
        ''' Url setter from overriding it later.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' Any assignment, even of the value already in effect, counts as explicit, and
                ' nothing but the constructor clears the flag, so the automatic switch-off in the
                ' Url setter is disabled for the rest of this instance's life.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        '''<remarks/>
        Public Event CheckBalanceCompleted As CheckBalanceCompletedEventHandler
        
        '''<remarks/>
        Public Event GetGiftCardListCompleted As GetGiftCardListCompletedEventHandler
        
        '''<remarks/>
        Public Event SaleCompleted As SaleCompletedEventHandler
        
        '''<remarks/>
        Public Event IssueCompleted As IssueCompletedEventHandler
        
        '''<remarks/>
        Public Event UseCreditNoteCompleted As UseCreditNoteCompletedEventHandler
        
        '''<remarks/>
        Public Event CancelCreditNoteUseCompleted As CancelCreditNoteUseCompletedEventHandler
        
        '''<remarks/>
        Public Event UseCompleted As UseCompletedEventHandler
        
        '''<remarks/>
        Public Event CancelUseCompleted As CancelUseCompletedEventHandler
        
        '''<remarks/>
        Public Event CancelSaleCompleted As CancelSaleCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.no/WebServices/CheckBalance", RequestNamespace:="http://GaldeRel.no/WebServices", ResponseNamespace:="http://GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CheckBalance(ByVal LicenceNo As Integer, ByVal GiftCardNo As String, ByVal User As String, ByVal Password As String) As GiftCardDetails
            ' Invoke looks up this method's SOAP metadata by the given name and serializes the
            ' array items in order against its parameters, so the array must list them exactly as
            ' the method declares them; the call blocks until the reply arrives, and a SOAP fault
            ' or transport failure surfaces here as an exception.
            Dim results() As Object = Me.Invoke("CheckBalance", New Object() {LicenceNo, GiftCardNo, User, Password})
            ' With wrapped parameter style the reply's first item is the operation's return value,
            ' cast here to the type declared for it.
            Return CType(results(0),GiftCardDetails)
        End Function
        
        '''<remarks/>
        Public Overloads Sub CheckBalanceAsync(ByVal LicenceNo As Integer, ByVal GiftCardNo As String, ByVal User As String, ByVal Password As String)
            ' Convenience overload with no state object; the completion event then reports Nothing
            ' as its UserState.
            Me.CheckBalanceAsync(LicenceNo, GiftCardNo, User, Password, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub CheckBalanceAsync(ByVal LicenceNo As Integer, ByVal GiftCardNo As String, ByVal User As String, ByVal Password As String, ByVal userState As Object)
            ' Created lazily and kept in the field, so repeated calls reuse one delegate instead
            ' of allocating a new one each time.
            If (Me.CheckBalanceOperationCompleted Is Nothing) Then
                Me.CheckBalanceOperationCompleted = AddressOf Me.OnCheckBalanceOperationCompleted
            End If
            ' Returns at once; the request runs in the background and the cached callback is later
            ' posted with an InvokeCompletedEventArgs through the synchronization context captured
            ' when the call started, which in a Windows Forms app is the UI thread that made the
            ' call. The base class keys outstanding calls by userState, so overlapping calls need
            ' distinct state objects.
            Me.InvokeAsync("CheckBalance", New Object() {LicenceNo, GiftCardNo, User, Password}, Me.CheckBalanceOperationCompleted, userState)
        End Sub
        
        Private Sub OnCheckBalanceOperationCompleted(ByVal arg As Object)
            ' CheckBalanceCompletedEvent is the hidden backing delegate Visual Basic creates for
            ' the event; when nobody has subscribed, the reply, including any error, is discarded
            ' without notice.
            If (Not (Me.CheckBalanceCompletedEvent) Is Nothing) Then
                ' The argument is the InvokeCompletedEventArgs built by the base class, holding
                ' the raw result array, any exception, the cancelled flag and the caller's state.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results is handed over as the raw array so the subscriber reads the typed reply
                ' from it; when the call failed, Error carries the exception instead.
                RaiseEvent CheckBalanceCompleted(Me, New CheckBalanceCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.no/WebServices/GetGiftCardList", RequestNamespace:="http://GaldeRel.no/WebServices", ResponseNamespace:="http://GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetGiftCardList(ByVal LicenceNo As Integer, ByVal User As String, ByVal Password As String) As GiftCardList
            ' Lists cards for a licence with no card number in the request; the reply is a single
            ' list object rather than an array, cast like the other operations.
            Dim results() As Object = Me.Invoke("GetGiftCardList", New Object() {LicenceNo, User, Password})
            Return CType(results(0),GiftCardList)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetGiftCardListAsync(ByVal LicenceNo As Integer, ByVal User As String, ByVal Password As String)
            ' Delegates to the full overload with Nothing as userState, as every short Async
            ' overload here does.
            Me.GetGiftCardListAsync(LicenceNo, User, Password, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetGiftCardListAsync(ByVal LicenceNo As Integer, ByVal User As String, ByVal Password As String, ByVal userState As Object)
            If (Me.GetGiftCardListOperationCompleted Is Nothing) Then
                Me.GetGiftCardListOperationCompleted = AddressOf Me.OnGetGiftCardListOperationCompleted
            End If
            ' Same flow as CheckBalanceAsync: three parameters in declaration order, completion
            ' through the cached delegate.
            Me.InvokeAsync("GetGiftCardList", New Object() {LicenceNo, User, Password}, Me.GetGiftCardListOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetGiftCardListOperationCompleted(ByVal arg As Object)
            ' Skips building event args entirely when no handler is attached.
            If (Not (Me.GetGiftCardListCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetGiftCardListCompleted(Me, New GetGiftCardListCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.no/WebServices/Sale", RequestNamespace:="http://GaldeRel.no/WebServices", ResponseNamespace:="http://GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Sale(ByVal licenceNo As Integer, ByVal giftCardNo As String, ByVal amount As Decimal, ByVal User As String, ByVal Password As String) As GiftCardSale
            ' The amount is a Decimal and is serialized as one, so no floating-point rounding is
            ' introduced on the client before it reaches the service.
            Dim results() As Object = Me.Invoke("Sale", New Object() {licenceNo, giftCardNo, amount, User, Password})
            Return CType(results(0),GiftCardSale)
        End Function
        
        '''<remarks/>
        Public Overloads Sub SaleAsync(ByVal licenceNo As Integer, ByVal giftCardNo As String, ByVal amount As Decimal, ByVal User As String, ByVal Password As String)
            Me.SaleAsync(licenceNo, giftCardNo, amount, User, Password, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub SaleAsync(ByVal licenceNo As Integer, ByVal giftCardNo As String, ByVal amount As Decimal, ByVal User As String, ByVal Password As String, ByVal userState As Object)
            If (Me.SaleOperationCompleted Is Nothing) Then
                Me.SaleOperationCompleted = AddressOf Me.OnSaleOperationCompleted
            End If
            ' The userState given here comes back unchanged in SaleCompleted, which is how a
            ' caller running several sales at once can tell which reply belongs to which card.
            Me.InvokeAsync("Sale", New Object() {licenceNo, giftCardNo, amount, User, Password}, Me.SaleOperationCompleted, userState)
        End Sub
        
        Private Sub OnSaleOperationCompleted(ByVal arg As Object)
            If (Not (Me.SaleCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SaleCompleted(Me, New SaleCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.no/WebServices/Issue", RequestNamespace:="http://GaldeRel.no/WebServices", ResponseNamespace:="http://GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Issue(ByVal licenceNo As Integer, ByVal CreditNoteNo As String, ByVal amount As Decimal, ByVal User As String, ByVal Password As String) As CreditNoteIssue
            ' Issue names its identifier CreditNoteNo but is otherwise packed exactly like Sale:
            ' licence, number, amount, user, password.
            Dim results() As Object = Me.Invoke("Issue", New Object() {licenceNo, CreditNoteNo, amount, User, Password})
            Return CType(results(0),CreditNoteIssue)
        End Function
        
        '''<remarks/>
        Public Overloads Sub IssueAsync(ByVal licenceNo As Integer, ByVal CreditNoteNo As String, ByVal amount As Decimal, ByVal User As String, ByVal Password As String)
            Me.IssueAsync(licenceNo, CreditNoteNo, amount, User, Password, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub IssueAsync(ByVal licenceNo As Integer, ByVal CreditNoteNo As String, ByVal amount As Decimal, ByVal User As String, ByVal Password As String, ByVal userState As Object)
            If (Me.IssueOperationCompleted Is Nothing) Then
                Me.IssueOperationCompleted = AddressOf Me.OnIssueOperationCompleted
            End If
            ' The operation name string must match the name of the blocking Issue method, since
            ' InvokeAsync looks up the SOAP metadata by it.
            Me.InvokeAsync("Issue", New Object() {licenceNo, CreditNoteNo, amount, User, Password}, Me.IssueOperationCompleted, userState)
        End Sub
        
        Private Sub OnIssueOperationCompleted(ByVal arg As Object)
            If (Not (Me.IssueCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent IssueCompleted(Me, New IssueCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.no/WebServices/UseCreditNote", RequestNamespace:="http://GaldeRel.no/WebServices", ResponseNamespace:="http://GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UseCreditNote(ByVal licenceNo As Integer, ByVal CreditNoteNo As String, ByVal User As String, ByVal Password As String, ByVal CheckValidDate As Boolean) As CreditNoteUse
            ' CheckValidDate travels as the last request parameter, after the credentials,
            ' matching its position in the method signature.
            Dim results() As Object = Me.Invoke("UseCreditNote", New Object() {licenceNo, CreditNoteNo, User, Password, CheckValidDate})
            Return CType(results(0),CreditNoteUse)
        End Function
        
        '''<remarks/>
        Public Overloads Sub UseCreditNoteAsync(ByVal licenceNo As Integer, ByVal CreditNoteNo As String, ByVal User As String, ByVal Password As String, ByVal CheckValidDate As Boolean)
            Me.UseCreditNoteAsync(licenceNo, CreditNoteNo, User, Password, CheckValidDate, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub UseCreditNoteAsync(ByVal licenceNo As Integer, ByVal CreditNoteNo As String, ByVal User As String, ByVal Password As String, ByVal CheckValidDate As Boolean, ByVal userState As Object)
            If (Me.UseCreditNoteOperationCompleted Is Nothing) Then
                Me.UseCreditNoteOperationCompleted = AddressOf Me.OnUseCreditNoteOperationCompleted
            End If
            Me.InvokeAsync("UseCreditNote", New Object() {licenceNo, CreditNoteNo, User, Password, CheckValidDate}, Me.UseCreditNoteOperationCompleted, userState)
        End Sub
        
        Private Sub OnUseCreditNoteOperationCompleted(ByVal arg As Object)
            If (Not (Me.UseCreditNoteCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Each completion method builds its own event-args type so subscribers get a typed
                ' reply; the four pieces copied from invokeArgs are the same for every operation.
                RaiseEvent UseCreditNoteCompleted(Me, New UseCreditNoteCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.no/WebServices/CancelCreditNoteUse", RequestNamespace:="http://GaldeRel.no/WebServices", ResponseNamespace:="http://GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CancelCreditNoteUse(ByVal licenceNo As Integer, ByVal CreditNoteNo As String, ByVal CreditNoteId As Integer, ByVal User As String, ByVal Password As String) As CreditNoteCancelUse
            ' Cancelling a credit note use takes both the note number and an integer id, sent in
            ' that order.
            Dim results() As Object = Me.Invoke("CancelCreditNoteUse", New Object() {licenceNo, CreditNoteNo, CreditNoteId, User, Password})
            Return CType(results(0),CreditNoteCancelUse)
        End Function
        
        '''<remarks/>
        Public Overloads Sub CancelCreditNoteUseAsync(ByVal licenceNo As Integer, ByVal CreditNoteNo As String, ByVal CreditNoteId As Integer, ByVal User As String, ByVal Password As String)
            Me.CancelCreditNoteUseAsync(licenceNo, CreditNoteNo, CreditNoteId, User, Password, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub CancelCreditNoteUseAsync(ByVal licenceNo As Integer, ByVal CreditNoteNo As String, ByVal CreditNoteId As Integer, ByVal User As String, ByVal Password As String, ByVal userState As Object)
            If (Me.CancelCreditNoteUseOperationCompleted Is Nothing) Then
                Me.CancelCreditNoteUseOperationCompleted = AddressOf Me.OnCancelCreditNoteUseOperationCompleted
            End If
            Me.InvokeAsync("CancelCreditNoteUse", New Object() {licenceNo, CreditNoteNo, CreditNoteId, User, Password}, Me.CancelCreditNoteUseOperationCompleted, userState)
        End Sub
        
        Private Sub OnCancelCreditNoteUseOperationCompleted(ByVal arg As Object)
            If (Not (Me.CancelCreditNoteUseCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent CancelCreditNoteUseCompleted(Me, New CancelCreditNoteUseCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.no/WebServices/Use", RequestNamespace:="http://GaldeRel.no/WebServices", ResponseNamespace:="http://GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Use(ByVal licenceNo As Integer, ByVal giftCardNo As String, ByVal amount As Decimal, ByVal User As String, ByVal Password As String) As GiftCardUse
            ' Use sends a card number and amount, while CancelUse below identifies the earlier use
            ' by transId instead of a card number.
            Dim results() As Object = Me.Invoke("Use", New Object() {licenceNo, giftCardNo, amount, User, Password})
            Return CType(results(0),GiftCardUse)
        End Function
        
        '''<remarks/>
        Public Overloads Sub UseAsync(ByVal licenceNo As Integer, ByVal giftCardNo As String, ByVal amount As Decimal, ByVal User As String, ByVal Password As String)
            Me.UseAsync(licenceNo, giftCardNo, amount, User, Password, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub UseAsync(ByVal licenceNo As Integer, ByVal giftCardNo As String, ByVal amount As Decimal, ByVal User As String, ByVal Password As String, ByVal userState As Object)
            If (Me.UseOperationCompleted Is Nothing) Then
                Me.UseOperationCompleted = AddressOf Me.OnUseOperationCompleted
            End If
            Me.InvokeAsync("Use", New Object() {licenceNo, giftCardNo, amount, User, Password}, Me.UseOperationCompleted, userState)
        End Sub
        
        Private Sub OnUseOperationCompleted(ByVal arg As Object)
            If (Not (Me.UseCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent UseCompleted(Me, New UseCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.no/WebServices/CancelUse", RequestNamespace:="http://GaldeRel.no/WebServices", ResponseNamespace:="http://GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CancelUse(ByVal licenceNo As Integer, ByVal transId As Integer, ByVal amount As Decimal, ByVal User As String, ByVal Password As String) As GiftCardCancelUse
            ' The amount is sent alongside transId; this client passes both to the service
            ' unchanged.
            Dim results() As Object = Me.Invoke("CancelUse", New Object() {licenceNo, transId, amount, User, Password})
            Return CType(results(0),GiftCardCancelUse)
        End Function
        
        '''<remarks/>
        Public Overloads Sub CancelUseAsync(ByVal licenceNo As Integer, ByVal transId As Integer, ByVal amount As Decimal, ByVal User As String, ByVal Password As String)
            Me.CancelUseAsync(licenceNo, transId, amount, User, Password, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub CancelUseAsync(ByVal licenceNo As Integer, ByVal transId As Integer, ByVal amount As Decimal, ByVal User As String, ByVal Password As String, ByVal userState As Object)
            If (Me.CancelUseOperationCompleted Is Nothing) Then
                Me.CancelUseOperationCompleted = AddressOf Me.OnCancelUseOperationCompleted
            End If
            Me.InvokeAsync("CancelUse", New Object() {licenceNo, transId, amount, User, Password}, Me.CancelUseOperationCompleted, userState)
        End Sub
        
        Private Sub OnCancelUseOperationCompleted(ByVal arg As Object)
            If (Not (Me.CancelUseCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent CancelUseCompleted(Me, New CancelUseCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://GaldeRel.no/WebServices/CancelSale", RequestNamespace:="http://GaldeRel.no/WebServices", ResponseNamespace:="http://GaldeRel.no/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CancelSale(ByVal licenceNo As Integer, ByVal GiftCardId As Integer, ByVal User As String, ByVal Password As String) As GiftCardCancelSale
            ' CancelSale identifies the sale by the integer GiftCardId rather than the card number
            ' string that Sale took.
            Dim results() As Object = Me.Invoke("CancelSale", New Object() {licenceNo, GiftCardId, User, Password})
            Return CType(results(0),GiftCardCancelSale)
        End Function
        
        '''<remarks/>
        Public Overloads Sub CancelSaleAsync(ByVal licenceNo As Integer, ByVal GiftCardId As Integer, ByVal User As String, ByVal Password As String)
            Me.CancelSaleAsync(licenceNo, GiftCardId, User, Password, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub CancelSaleAsync(ByVal licenceNo As Integer, ByVal GiftCardId As Integer, ByVal User As String, ByVal Password As String, ByVal userState As Object)
            If (Me.CancelSaleOperationCompleted Is Nothing) Then
                Me.CancelSaleOperationCompleted = AddressOf Me.OnCancelSaleOperationCompleted
            End If
            Me.InvokeAsync("CancelSale", New Object() {licenceNo, GiftCardId, User, Password}, Me.CancelSaleOperationCompleted, userState)
        End Sub
        
        Private Sub OnCancelSaleOperationCompleted(ByVal arg As Object)
            If (Not (Me.CancelSaleCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent CancelSaleCompleted(Me, New CancelSaleCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' The base CancelAsync is protected; shadowing it here makes it public, so callers can
            ' cancel the pending call that was started with this userState.
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Decides whether an address counts as a local service: a localhost host name, in any
        ''' letter case, on a port of 1024 or more.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' A missing address counts as not local instead of being parsed.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' Any other string must be an absolute URI, since the Uri constructor throws on a
            ' relative or malformed one, and that exception propagates out of the Url setter or
            ' the constructor.
            Dim wsUri As System.Uri = New System.Uri(url)
            ' A URL without an explicit port takes its scheme's default, so a plain http localhost
            ' address has port 80 and is not treated as local, while localhost on port 8080 is; a
            ' loopback address written as an IP number fails the host-name test.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
End Namespace
