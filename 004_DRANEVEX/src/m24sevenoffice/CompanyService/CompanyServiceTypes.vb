' Completion delegates and message types of the company service proxy that no other file of the reference holds.
Namespace m24sevenoffice.CompanyService

    ''' <summary>
    ''' Each delegate is the handler type of one asynchronous operation of the company service
    ''' proxy. It takes the sender and that operation's own completion-argument type, so a handler
    ''' written for one operation cannot be attached to another operation's completed event.
    ''' </summary>
    Public Delegate Sub DeleteRelationsCompletedEventHandler(ByVal sender As Object, ByVal e As DeleteRelationsCompletedEventArgs)
    Public Delegate Sub DeleteCompaniesCompletedEventHandler(ByVal sender As Object, ByVal e As DeleteCompaniesCompletedEventArgs)
    Public Delegate Sub SaveRelationsCompletedEventHandler(ByVal sender As Object, ByVal e As SaveRelationsCompletedEventArgs)
    Public Delegate Sub DeleteMapsCompletedEventHandler(ByVal sender As Object, ByVal e As DeleteMapsCompletedEventArgs)
    Public Delegate Sub SaveMapsCompletedEventHandler(ByVal sender As Object, ByVal e As SaveMapsCompletedEventArgs)
    Public Delegate Sub GetCompanySyncListCompletedEventHandler(ByVal sender As Object, ByVal e As GetCompanySyncListCompletedEventArgs)
    Public Delegate Sub GetCompaniesCompletedEventHandler(ByVal sender As Object, ByVal e As GetCompaniesCompletedEventArgs)
    Public Delegate Sub GetCategoriesCompletedEventHandler(ByVal sender As Object, ByVal e As GetCategoriesCompletedEventArgs)
    Public Delegate Sub SaveCategoriesCompletedEventHandler(ByVal sender As Object, ByVal e As SaveCategoriesCompletedEventArgs)
    Public Delegate Sub GetCustomerCategoriesCompletedEventHandler(ByVal sender As Object, ByVal e As GetCustomerCategoriesCompletedEventArgs)
    Public Delegate Sub GetIndustriesCompletedEventHandler(ByVal sender As Object, ByVal e As GetIndustriesCompletedEventArgs)
    Public Delegate Sub SaveCustomerCategoriesCompletedEventHandler(ByVal sender As Object, ByVal e As SaveCustomerCategoriesCompletedEventArgs)
    Public Delegate Sub DeleteCustomerCategoriesCompletedEventHandler(ByVal sender As Object, ByVal e As DeleteCustomerCategoriesCompletedEventArgs)
    Public Delegate Sub GetCustomerCategoryTreeCompletedEventHandler(ByVal sender As Object, ByVal e As GetCustomerCategoryTreeCompletedEventArgs)
    Public Delegate Sub SaveCompaniesCompletedEventHandler(ByVal sender As Object, ByVal e As SaveCompaniesCompletedEventArgs)
    Public Delegate Sub GetStatusesCompletedEventHandler(ByVal sender As Object, ByVal e As GetStatusesCompletedEventArgs)
    Public Delegate Sub GetCRMGroupsCompletedEventHandler(ByVal sender As Object, ByVal e As GetCRMGroupsCompletedEventArgs)

    ''' <summary>
    ''' XmlSerializer writes an enumeration member by its name, so renaming a member here changes
    ''' the text sent to and expected from the service and breaks the round trip.
    ''' </summary>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://24sevenOffice.com/webservices")>
    Public Enum CompanyType
        ''' <summary>
        ''' None is 0, the default of any CompanyType field, so an object whose type was never set
        ''' serialises as None.
        ''' </summary>
        None
        Consumer
        Business
        Supplier
    End Enum

    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://24sevenOffice.com/webservices")>
    Public Enum DistributionMethod
        ''' <summary>
        ''' Unchanged is 0 and is therefore what an unset DistributionMethod field sends.
        ''' </summary>
        Unchanged
        Print
        EMail
        ElectronicInvoice
    End Enum

    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://24sevenOffice.com/webservices")>
    Public Enum CurrencyType
        ''' <summary>
        ''' With one member, every CurrencyType value serialises as LOCAL, and XmlSerializer throws
        ''' when the service answers with any other text.
        ''' </summary>
        LOCAL
    End Enum

    ''' <summary>
    ''' All members are strings, so XmlSerializer leaves out the element of any property left
    ''' Nothing instead of sending an empty one.
    ''' </summary>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://24sevenOffice.com/webservices")>
    Public Class Address
        Public Property Street As String
        Public Property State As String
        Public Property PostalCode As String
        Public Property PostalArea As String
        Public Property Name As String
        Public Property City As String
        Public Property Country As String
    End Class

    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://24sevenOffice.com/webservices")>
    Public Class PhoneNumber
        Public Property Description As String
        Public Property Value As String
    End Class

    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://24sevenOffice.com/webservices")>
    Public Class GroupMember
        ''' <summary>
        ''' Id is a value type with no Specified companion, so it is always written and goes out as
        ''' 0 when not set.
        ''' </summary>
        Public Property Id As Integer
        ''' <summary>
        ''' Type is a plain string, so the proxy passes whatever text the service uses without
        ''' checking it.
        ''' </summary>
        Public Property Type As String
    End Class

    ''' <summary>
    ''' A key and its text as the service sends them; inside this namespace it stands before the
    ''' generic System.Collections.Generic.KeyValuePair.
    ''' </summary>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://24sevenOffice.com/webservices")>
    Public Class KeyValuePair
        ''' <summary>
        ''' Key is likewise always written, as 0 when unset, while a Value left Nothing is omitted
        ''' from the element.
        ''' </summary>
        Public Property Key As Integer
        Public Property Value As String
    End Class

End Namespace
