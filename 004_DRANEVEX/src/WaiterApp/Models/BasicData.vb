' Gathers all the basic data the app downloads into one object: staff, three article group levels,
' line rules, articles, menu groups, menus, the take-away flag and the machine groups in use.
Imports DRANEVEX.WaiterApp.Models

Namespace WaiterApp.Models
Public Class BasicData
    Public Property Employees As List(Of Employee)
    Public Property ArticleGroup1s As List(Of ArticleGroup1)
    Public Property ArticleGroup2s As List(Of ArticleGroup2)
    Public Property ArticleGroup3s As List(Of ArticleGroup3)
    Public Property OrderLineRules As List(Of OrderLineRule)
    Public Property Articles As List(Of Article)
    Public Property MenuGroups As List(Of MenuGroup)

    Public Property TakeAwaySupported As Boolean

    ''' <summary>
    ''' This is the only member with an initial value, so it is an empty dictionary when not set,
    ''' while every list stays Nothing.
    ''' </summary>
    Public Property MachineGroupsInUse As New Dictionary(Of Integer, String)


    Public Property Menus As List(Of Menu)

End Class
End Namespace
