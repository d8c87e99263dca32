Namespace no.obsatia.webshop

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.18408")> _
    Public Delegate Sub sendCustomerFileCompletedEventHandler(ByVal sender As Object, ByVal e As sendCustomerFileCompletedEventArgs)

End Namespace
