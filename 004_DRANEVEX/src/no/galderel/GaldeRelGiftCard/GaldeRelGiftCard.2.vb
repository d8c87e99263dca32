' Wraps a remote gift card and credit note SOAP service so callers can check balances, list cards,
' sell, issue, use and cancel through ordinary method calls. Each operation comes as a blocking
' function, which hands its arguments to the base class's Invoke and casts the first result. It
' also has a pair of Async subs, which hand the same arguments to InvokeAsync and later report the
' outcome through a matching Completed event. The endpoint is read from application settings at
' construction. The shadowed Url and UseDefaultCredentials properties share one flag that decides
' whether changing the URL should also switch default credentials off. No operation here relies on
' an earlier call on the same object; each request carries its own licence number, user and
' password.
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
    ''' The binding attribute names the SOAP binding this proxy uses. Every operation below is a
    ''' wrapped, literal document call whose action and whose request and response namespaces sit
    ''' under this same service namespace, so a namespace change on the server has to be mirrored in
    ''' every attribute.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="GaldeRelGiftCardSoap", [Namespace]:="http://giftcard-service.example/WebServices")>  _
    Public Class GaldeRelGiftCard
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Each completion callback field starts as Nothing, is bound to its private handler on the
        ''' first Async call of that operation, and is then reused by every later call.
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
        ''' True once a caller has assigned UseDefaultCredentials or when the starting URL was not
        ''' local. While it is False, the Url setter may switch default credentials off by itself
        ''' when the endpoint moves from local to remote.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            ' The endpoint comes from the project settings, and assigning through Me.Url runs the
            ' shadowed setter below rather than the base one.
            Me.Url = Global.DRANEVEX.My.MySettings.Default.DRANEVEX_no_galderel_GaldeRelGiftCard_GaldeRelGiftCard
            ' A local endpoint (localhost on port 1024 or above) gets the default credentials
            ' automatically. Any other endpoint marks the credential choice as explicit, so later
            ' URL changes leave it alone.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                ' Must come after the line above, because the shadowed UseDefaultCredentials
                ' setter has just set the flag to True. Resetting it records the credentials as
                ' chosen automatically rather than by a caller.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Hides the base Url so that changing the endpoint can also adjust the credential setting.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Credentials are dropped only when all three tests hold: the current URL is
                ' local, no caller has set the credential choice, and the new URL is not local.
                ' Moving from localhost port 8080 to a remote host turns them off. Moving from one
                ' local port to another, or any move after a caller has set UseDefaultCredentials,
                ' leaves them as they are. A URL the Uri class cannot parse throws from this test
                ' before anything is stored.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes the base property directly so the flag stays False; going through
                    ' Me.UseDefaultCredentials would mark the choice as explicit.
                    MyBase.UseDefaultCredentials = false
                End If
                ' The new URL is stored only after the test, because the test has to look at the
                ' old one.
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Hides the base property so that any assignment, True or False, is recorded as the
        ''' caller's own choice.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' From here on the Url setter no longer touches the credential setting.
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
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://giftcard-service.example/WebServices/CheckBalance", RequestNamespace:="http://giftcard-service.example/WebServices", ResponseNamespace:="http://giftcard-service.example/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CheckBalance(ByVal LicenceNo As Integer, ByVal GiftCardNo As String, ByVal User As String, ByVal Password As String) As GiftCardDetails
            ' Invoke finds the SOAP mapping through the method name string, which must equal this
            ' function's name. The array must list the arguments in the same order as the
            ' parameters, because they are matched by position. A fault returned by the server
            ' surfaces here as an exception.
            Dim results() As Object = Me.Invoke("CheckBalance", New Object() {LicenceNo, GiftCardNo, User, Password})
            ' The first element of the result array holds the deserialized return value, cast to
            ' the declared reply type.
            Return CType(results(0),GiftCardDetails)
        End Function
        
        '''<remarks/>
        Public Overloads Sub CheckBalanceAsync(ByVal LicenceNo As Integer, ByVal GiftCardNo As String, ByVal User As String, ByVal Password As String)
            ' Passing Nothing as userState means every call through this overload shares the same
            ' pending-call key in the base class. Starting a second one before the first finishes
            ' is rejected; use the overload below with distinct state objects for concurrent
            ' calls.
            Me.CheckBalanceAsync(LicenceNo, GiftCardNo, User, Password, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub CheckBalanceAsync(ByVal LicenceNo As Integer, ByVal GiftCardNo As String, ByVal User As String, ByVal Password As String, ByVal userState As Object)
            ' The delegate is created once and cached, so repeated calls reuse the same callback.
            If (Me.CheckBalanceOperationCompleted Is Nothing) Then
                Me.CheckBalanceOperationCompleted = AddressOf Me.OnCheckBalanceOperationCompleted
            End If
            ' Returns at once. When the call ends, the base class passes an
            ' InvokeCompletedEventArgs to the callback, posted through the synchronization context
            ' captured here, so a handler started from a UI thread runs on that thread.
            Me.InvokeAsync("CheckBalance", New Object() {LicenceNo, GiftCardNo, User, Password}, Me.CheckBalanceOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Runs once for each finished CheckBalance call, whether it succeeded, failed or was
        ''' cancelled.
        ''' </summary>
        Private Sub OnCheckBalanceOperationCompleted(ByVal arg As Object)
            ' CheckBalanceCompletedEvent is the hidden field behind the event. With no handler
            ' attached, the outcome, including any error, goes nowhere.
            If (Not (Me.CheckBalanceCompletedEvent) Is Nothing) Then
                ' The callback signature takes Object, so the argument is cast back to the type
                ' the base class passes in.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, error, cancel flag and user state are handed on unchanged, so a handler
                ' should check Error and Cancelled before reading the reply.
                RaiseEvent CheckBalanceCompleted(Me, New CheckBalanceCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://giftcard-service.example/WebServices/GetGiftCardList", RequestNamespace:="http://giftcard-service.example/WebServices", ResponseNamespace:="http://giftcard-service.example/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetGiftCardList(ByVal LicenceNo As Integer, ByVal User As String, ByVal Password As String) As GiftCardList
            ' No card number is sent here, only licence, user and password, and the reply is cast
            ' to GiftCardList.
            Dim results() As Object = Me.Invoke("GetGiftCardList", New Object() {LicenceNo, User, Password})
            Return CType(results(0),GiftCardList)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetGiftCardListAsync(ByVal LicenceNo As Integer, ByVal User As String, ByVal Password As String)
            ' Same shared Nothing user state as the other short overloads.
            Me.GetGiftCardListAsync(LicenceNo, User, Password, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetGiftCardListAsync(ByVal LicenceNo As Integer, ByVal User As String, ByVal Password As String, ByVal userState As Object)
            If (Me.GetGiftCardListOperationCompleted Is Nothing) Then
                Me.GetGiftCardListOperationCompleted = AddressOf Me.OnGetGiftCardListOperationCompleted
            End If
            ' The argument array must keep the same three-item order as the synchronous call.
            Me.InvokeAsync("GetGiftCardList", New Object() {LicenceNo, User, Password}, Me.GetGiftCardListOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetGiftCardListOperationCompleted(ByVal arg As Object)
            ' Without a subscriber the finished list request is not reported anywhere.
            If (Not (Me.GetGiftCardListCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetGiftCardListCompleted(Me, New GetGiftCardListCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://giftcard-service.example/WebServices/Sale", RequestNamespace:="http://giftcard-service.example/WebServices", ResponseNamespace:="http://giftcard-service.example/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Sale(ByVal licenceNo As Integer, ByVal giftCardNo As String, ByVal amount As Decimal, ByVal User As String, ByVal Password As String) As GiftCardSale
            ' The amount travels as a Decimal, so the client does no rounding before
            ' serialization. The order licence, card, amount, user, password must match the
            ' parameter list.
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
            ' The array is built the same way as in Sale, so both paths send identical requests.
            Me.InvokeAsync("Sale", New Object() {licenceNo, giftCardNo, amount, User, Password}, Me.SaleOperationCompleted, userState)
        End Sub
        
        Private Sub OnSaleOperationCompleted(ByVal arg As Object)
            ' A failed sale is reported only through the event's Error; with no handler it goes
            ' unseen.
            If (Not (Me.SaleCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SaleCompleted(Me, New SaleCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://giftcard-service.example/WebServices/Issue", RequestNamespace:="http://giftcard-service.example/WebServices", ResponseNamespace:="http://giftcard-service.example/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Issue(ByVal licenceNo As Integer, ByVal CreditNoteNo As String, ByVal amount As Decimal, ByVal User As String, ByVal Password As String) As CreditNoteIssue
            ' Same shape as Sale, but it carries a credit note number, and the reply is cast to
            ' CreditNoteIssue.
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
            ' userState is passed through untouched and comes back in the event args, so callers
            ' can tell overlapping issues apart.
            Me.InvokeAsync("Issue", New Object() {licenceNo, CreditNoteNo, amount, User, Password}, Me.IssueOperationCompleted, userState)
        End Sub
        
        Private Sub OnIssueOperationCompleted(ByVal arg As Object)
            If (Not (Me.IssueCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent IssueCompleted(Me, New IssueCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://giftcard-service.example/WebServices/UseCreditNote", RequestNamespace:="http://giftcard-service.example/WebServices", ResponseNamespace:="http://giftcard-service.example/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UseCreditNote(ByVal licenceNo As Integer, ByVal CreditNoteNo As String, ByVal User As String, ByVal Password As String, ByVal CheckValidDate As Boolean) As CreditNoteUse
            ' CheckValidDate is the only Boolean argument and is sent last, after the credentials,
            ' matching the parameter order.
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
            ' The Boolean keeps its final position in the array here as well.
            Me.InvokeAsync("UseCreditNote", New Object() {licenceNo, CreditNoteNo, User, Password, CheckValidDate}, Me.UseCreditNoteOperationCompleted, userState)
        End Sub
        
        Private Sub OnUseCreditNoteOperationCompleted(ByVal arg As Object)
            If (Not (Me.UseCreditNoteCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent UseCreditNoteCompleted(Me, New UseCreditNoteCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://giftcard-service.example/WebServices/CancelCreditNoteUse", RequestNamespace:="http://giftcard-service.example/WebServices", ResponseNamespace:="http://giftcard-service.example/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CancelCreditNoteUse(ByVal licenceNo As Integer, ByVal CreditNoteNo As String, ByVal CreditNoteId As Integer, ByVal User As String, ByVal Password As String) As CreditNoteCancelUse
            ' Cancelling a credit note use sends both the note number and the integer
            ' CreditNoteId, in that order.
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
            ' Both identifiers must stay in the same positions as in the synchronous call.
            Me.InvokeAsync("CancelCreditNoteUse", New Object() {licenceNo, CreditNoteNo, CreditNoteId, User, Password}, Me.CancelCreditNoteUseOperationCompleted, userState)
        End Sub
        
        Private Sub OnCancelCreditNoteUseOperationCompleted(ByVal arg As Object)
            If (Not (Me.CancelCreditNoteUseCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent CancelCreditNoteUseCompleted(Me, New CancelCreditNoteUseCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://giftcard-service.example/WebServices/Use", RequestNamespace:="http://giftcard-service.example/WebServices", ResponseNamespace:="http://giftcard-service.example/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Use(ByVal licenceNo As Integer, ByVal giftCardNo As String, ByVal amount As Decimal, ByVal User As String, ByVal Password As String) As GiftCardUse
            ' Same argument list as Sale, but the reply is cast to GiftCardUse.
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
            ' Uses its own cached callback, so Use and Sale completions never share a handler.
            Me.InvokeAsync("Use", New Object() {licenceNo, giftCardNo, amount, User, Password}, Me.UseOperationCompleted, userState)
        End Sub
        
        Private Sub OnUseOperationCompleted(ByVal arg As Object)
            If (Not (Me.UseCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent UseCompleted(Me, New UseCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://giftcard-service.example/WebServices/CancelUse", RequestNamespace:="http://giftcard-service.example/WebServices", ResponseNamespace:="http://giftcard-service.example/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CancelUse(ByVal licenceNo As Integer, ByVal transId As Integer, ByVal amount As Decimal, ByVal User As String, ByVal Password As String) As GiftCardCancelUse
            ' The earlier use is identified by the integer transId rather than by a card number,
            ' and the amount is sent with it.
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
            ' Same positional order as the synchronous CancelUse: licence, transId, amount, user,
            ' password.
            Me.InvokeAsync("CancelUse", New Object() {licenceNo, transId, amount, User, Password}, Me.CancelUseOperationCompleted, userState)
        End Sub
        
        Private Sub OnCancelUseOperationCompleted(ByVal arg As Object)
            If (Not (Me.CancelUseCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent CancelUseCompleted(Me, New CancelUseCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://giftcard-service.example/WebServices/CancelSale", RequestNamespace:="http://giftcard-service.example/WebServices", ResponseNamespace:="http://giftcard-service.example/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CancelSale(ByVal licenceNo As Integer, ByVal GiftCardId As Integer, ByVal User As String, ByVal Password As String) As GiftCardCancelSale
            ' The sold card is identified by the integer GiftCardId, and no amount is sent.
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
            ' As with the others, a second call with an identical userState while one is pending
            ' is refused by the base class.
            Me.InvokeAsync("CancelSale", New Object() {licenceNo, GiftCardId, User, Password}, Me.CancelSaleOperationCompleted, userState)
        End Sub
        
        Private Sub OnCancelSaleOperationCompleted(ByVal arg As Object)
            If (Not (Me.CancelSaleCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The handler receives the reply as a CancelSaleCompletedEventArgs built from the
                ' raw result array.
                RaiseEvent CancelSaleCompleted(Me, New CancelSaleCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Cancels only the pending call that was started with this same userState object; that
            ' call's Completed event still fires, with Cancelled set.
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Treats a URL as local when its host is localhost, in any letter case, and its port is
        ''' 1024 or above; Nothing or an empty string gives False.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' The Uri constructor throws UriFormatException for a relative or malformed string, so
            ' a bad URL fails here instead of returning False.
            Dim wsUri As System.Uri = New System.Uri(url)
            ' Default ports count too: an http URL on localhost with no port reports 80 and so is
            ' not local, while the same host on port 8080 is. A numeric loopback address does not
            ' pass the host-name test.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
End Namespace
