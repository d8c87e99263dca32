' Passes the outcome of an asynchronous SendV2 call to its completion handler, storing the proxy's
' raw results array and exposing its first element as a typed SendV2Result.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace no.galderel.www
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class SendV2CompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As SendV2Result
            Get
                ' Called before the array is read, so a failed or cancelled call throws here
                ' instead of returning a partial result.
                Me.RaiseExceptionIfNecessary
                ' Only element zero is read.
                Return CType(Me.results(0),SendV2Result)
            End Get
        End Property
    End Class
End Namespace
