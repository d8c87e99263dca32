' Result carriers for the asynchronous calls of a webshop web service client, one class per
' operation. Each is built from the object array that the call returned, plus its error, its
' cancellation flag and the caller's state. Reading Result first calls RaiseExceptionIfNecessary,
' so a failed or cancelled call throws instead of yielding a value; otherwise Result casts the
' first array element to the operation's return type. The constructors are Friend, so only code in
' this assembly creates these objects, and each object keeps its array untouched until Result is
' read.
Namespace no.obsatia.webshop
    
    ''' <summary>
    ''' Outcome of a getCreditApplicants call, whose value is a creditApplicantsReturn;
    ''' DebuggerStepThrough makes the debugger step over these members.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getCreditApplicantsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Returned values held as untyped objects; Result reads only element 0.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' Hands the error, the cancellation flag and the user state to
            ' AsyncCompletedEventArgs, which exposes them as Error, Cancelled and UserState for
            ' RaiseExceptionIfNecessary to check.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As creditApplicantsReturn
            Get
                ' A cancelled call throws InvalidOperationException, and a failed one throws
                ' TargetInvocationException wrapping Error, so the cast below runs only on
                ' success.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),creditApplicantsReturn)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Outcome of getWelcomeMailTemplate, exposing the returned mailTemplate.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getWelcomeMailTemplateCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' Stores the array reference itself, not a copy, so a later change to that array shows
            ' through Result.
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As mailTemplate
            Get
                Me.RaiseExceptionIfNecessary
                ' CType throws InvalidCastException if element 0 is not a mailTemplate, and a
                ' Nothing element comes back as Nothing.
                Return CType(Me.results(0),mailTemplate)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Outcome of getAllPaymentTypes; Result yields a getPaymentTypesResponse.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getAllPaymentTypesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As getPaymentTypesResponse
            Get
                Me.RaiseExceptionIfNecessary
                ' A Nothing or empty results array makes this line throw NullReferenceException or
                ' IndexOutOfRangeException before any cast takes place.
                Return CType(Me.results(0),getPaymentTypesResponse)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Outcome of greet, whose value is a plain String.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class greetCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                ' CType from Object to String converts by Visual Basic rules rather than only
                ' casting, so a non-string element becomes its text and Nothing stays Nothing.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Outcome of sendArticle, yielding the insertUpdateResponse type that many operations in this
    ''' namespace share.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class sendArticleCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' Error, Cancelled and UserState are fixed by this base call and are read-only
            ' afterwards, so what Result does cannot change after construction.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As insertUpdateResponse
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),insertUpdateResponse)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Outcome of getReceiptURL, whose value is a String.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getReceiptURLCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                ' A Nothing element yields Nothing rather than an empty string, so a missing
                ' receipt address arrives as Nothing.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Outcome of updateStockCount, reported as an insertUpdateResponse.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class updateStockCountCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As insertUpdateResponse
            Get
                ' The check runs on every read, so each access of Result after a failure throws
                ' again, not only the first one.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),insertUpdateResponse)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Outcome of removeAricle, yielding an insertUpdateResponse.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class removeAricleCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Set only in the constructor; no member exposes the array itself, so Result is the only
        ''' way to reach its contents.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As insertUpdateResponse
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),insertUpdateResponse)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Outcome of sendDiscount, reported as an insertUpdateResponse.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class sendDiscountCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' userState is the token the caller gave when it started the call, which lets a
            ' handler tell overlapping calls apart.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As insertUpdateResponse
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),insertUpdateResponse)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Outcome of creditOrder, the one operation here whose value is an updateOrderResponse.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class creditOrderCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As updateOrderResponse
            Get
                Me.RaiseExceptionIfNecessary
                ' Casts to updateOrderResponse, so element 0 must hold that type, and not
                ' insertUpdateResponse, or the cast throws.
                Return CType(Me.results(0),updateOrderResponse)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Outcome of sendArticleGroup, yielding an insertUpdateResponse.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class sendArticleGroupCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As insertUpdateResponse
            Get
                ' On a cancelled call this throws even if results holds data, because the
                ' cancellation check comes before any element is read.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),insertUpdateResponse)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Outcome of sendProductLine, reported as an insertUpdateResponse.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class sendProductLineCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' The exception given here is the one that Result later wraps and rethrows; Nothing
            ' means the call succeeded.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As insertUpdateResponse
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),insertUpdateResponse)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Outcome of getArticleURL, whose value is a String.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getArticleURLCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                ' The string comes out as it was returned, with no check that it is a well-formed
                ' address.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Outcome of getOrderInfoURL, whose value is a String.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getOrderInfoURLCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                ' Reads of Error, Cancelled or UserState do not throw; only Result runs this
                ' check, so a handler can inspect a failure without catching.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Outcome of sendCustomerGroup, yielding an insertUpdateResponse.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class sendCustomerGroupCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' The array is kept unchecked; a wrong or missing element surfaces only when Result is
            ' read.
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As insertUpdateResponse
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),insertUpdateResponse)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Outcome of sendCustomerInfo, reported as an insertUpdateResponse.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class sendCustomerInfoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As insertUpdateResponse
            Get
                Me.RaiseExceptionIfNecessary
                ' Element 0 must be an insertUpdateResponse or Nothing; any other type makes CType
                ' throw InvalidCastException.
                Return CType(Me.results(0),insertUpdateResponse)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Outcome of changeOrderLine, yielding an insertUpdateResponse rather than the
    ''' updateOrderResponse that creditOrder returns.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class changeOrderLineCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As insertUpdateResponse
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),insertUpdateResponse)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Outcome of sendSizeColor, reported as an insertUpdateResponse.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class sendSizeColorCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As insertUpdateResponse
            Get
                ' A failed call surfaces here as TargetInvocationException, whose InnerException
                ' holds the original error.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),insertUpdateResponse)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Outcome of getStatus, whose value is a status object.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class getStatusCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As status
            Get
                Me.RaiseExceptionIfNecessary
                ' Casts element 0 to status, so a response of another shape fails here and not
                ' where the call was made.
                Return CType(Me.results(0),status)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Outcome of createWebshop, the one operation here whose value is a
    ''' createDeltasWebshopResponse.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class createWebshopCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As createDeltasWebshopResponse
            Get
                Me.RaiseExceptionIfNecessary
                ' Only the first element is returned; any further elements in results are never
                ' exposed.
                Return CType(Me.results(0),createDeltasWebshopResponse)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Outcome of removeArticle, a separate class from removeAricleCompletedEventArgs, though both
    ''' yield an insertUpdateResponse.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class removeArticleCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As insertUpdateResponse
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),insertUpdateResponse)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Outcome of sendManufacturer, reported as an insertUpdateResponse.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class sendManufacturerCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As insertUpdateResponse
            Get
                Me.RaiseExceptionIfNecessary
                ' The cast is reached only after the call was confirmed to be neither cancelled
                ' nor failed.
                Return CType(Me.results(0),insertUpdateResponse)
            End Get
        End Property
    End Class
    
End Namespace
