' Completion delegates and answer types of the account service proxy that no other file of the reference holds.
Namespace m24sevenoffice.AccountService

    ''' <summary>
    ''' These are handler signatures for the account service's completed calls, one per operation,
    ''' each taking its own arguments type.
    ''' </summary>
    Public Delegate Sub SaveBundleListCompletedEventHandler(ByVal sender As Object, ByVal e As SaveBundleListCompletedEventArgs)
    Public Delegate Sub GetEntryIdCompletedEventHandler(ByVal sender As Object, ByVal e As GetEntryIdCompletedEventArgs)
    Public Delegate Sub GetAccountListCompletedEventHandler(ByVal sender As Object, ByVal e As GetAccountListCompletedEventArgs)
    Public Delegate Sub GetTypeListCompletedEventHandler(ByVal sender As Object, ByVal e As GetTypeListCompletedEventArgs)
    Public Delegate Sub GetTaxCodeListCompletedEventHandler(ByVal sender As Object, ByVal e As GetTaxCodeListCompletedEventArgs)
    Public Delegate Sub CheckAccountNoCompletedEventHandler(ByVal sender As Object, ByVal e As CheckAccountNoCompletedEventArgs)

    ''' <summary>
    ''' The XML serializer writes and reads these members by name in the given namespace. A member
    ''' renamed or respelled, DublicateData included, no longer matches an incoming value, and
    ''' reading that value fails.
    ''' </summary>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://24sevenOffice.com/webservices")>
    Public Enum ResponsType
        Ok
        NotSaved
        NotAuthenticated
        Exception
        DublicateData
        DataAlreadySaved
        SystemError
    End Enum

    ''' <summary>
    ''' Code and Description are strings; one the service leaves out stays Nothing after reading.
    ''' </summary>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://24sevenOffice.com/webservices")>
    Public Class ErrorType
        Public Property Code As String
        Public Property Description As String
    End Class

End Namespace
