' Plain data holders for the menu and article catalogue. Article carries one item's price,
' optional group and rule ids, and its lists of alternatives, size/colours and barcodes. BasicData
' gathers employees, groups, rules, articles, menus and machine groups into one object.
Imports System.ComponentModel.DataAnnotations
Imports JSWC.Framework
Imports JSWC.Framework.Support.Db.Linq2
Imports JSWC.Framework.Support.System
Imports tph.Enum
Imports DRANEVEX.Database.Linq


Namespace WaiterApp.Models
    Public Class Article

        Property Id As Integer
        Property ArticleNo As String
        Property Name As String
        Property Price As Decimal
        Property AlternativeVatPrice As Decimal
        Property DoNotAskForPrice As Boolean
        Property AutoShowAlternatives As Boolean
        ''' <summary>
        ''' Each of the three group ids is nullable, so an article may have no value for any of
        ''' them.
        ''' </summary>
        Property ArticleGroup1Id As Integer?
        Property ArticleGroup2Id As Integer?
        Property ArticleGroup3Id As Integer?
        Property OrderLineRuleId As Integer?
        Property Alternatives As List(Of Alternative)
        Property SizeColors As List(Of SizeColor)
        Property Barcodes As List(Of Barcode)
        Property Status As Integer?


    End Class

    Public Class BasicData
        Property Employees As List(Of Employee)
        Property ArticleGroup1s As List(Of ArticleGroup1)
        Property ArticleGroup2s As List(Of ArticleGroup2)
        Property ArticleGroup3s As List(Of ArticleGroup3)
        Property OrderLineRules As List(Of OrderLineRule)
        Property Articles As List(Of Article)
        Property MenuGroups As List(Of MenuGroup)

        Property TakeAwaySupported As Boolean

        ''' <summary>
        ''' Starts as an empty dictionary, so it is not Nothing on a new instance, unlike the List
        ''' properties, which stay Nothing until assigned.
        ''' </summary>
        Property MachineGroupsInUse As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)

        Property Menus As List(Of Menu)

    End Class

End Namespace
