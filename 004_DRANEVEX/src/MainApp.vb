' Defines the data carried between the back office relay server and the waiter handhelds. Orders
' and their lines are tagged for protobuf-net so they serialize compactly, while each open table
' flattens to one tab-separated text line. Status messages go through a small helper bound to one
' receiver id, and an event argument lets a handler supply an access list. The waiter models
' describe employees with their rights, menus built from groups of articles, and articles with
' their group, rule, size-colour and barcode links.
Partial Public Class RelayServer

    Partial Public Class OrderSerializer
        ''' <summary>
        ''' protobuf-net identifies fields by these tag numbers, not by name, so renumbering them
        ''' breaks decoding of orders already encoded with the old tags.
        ''' </summary>
        <ProtoBuf.ProtoMember(6)> Public Property UniqueOrderId As String
        <ProtoBuf.ProtoMember(7)> Public Property OrderLines As List(Of OrderLineSerializer)
    End Class

    <ProtoBuf.ProtoContract>
    Public Class OrderLineSerializer
        <ProtoBuf.ProtoMember(1)> Public Property ArticleId As Integer
        <ProtoBuf.ProtoMember(2)> Public Property SizeColorId As Integer
        ''' <summary>
        ''' Count is Decimal, so a line can hold a fractional quantity such as 0.5.
        ''' </summary>
        <ProtoBuf.ProtoMember(3)> Public Property Count As Decimal
        <ProtoBuf.ProtoMember(4)> Public Property [DateTime] As Date
    End Class

    Public Class Table
        Public Reference As String
        Public Employee As String
        Public LastActivity As Date
        Public GrossAmount As Decimal '---- brutto belob
        Public Overrides Function ToString() As String
            ' Invariant culture and the sortable "s" pattern make the output the same on every
            ' machine: an amount of 125.5 is written as 125.5, never 125,5, and the time carries
            ' no offset.
            Return Reference & vbTab & Employee & vbTab & LastActivity.ToString("s") & vbTab & GrossAmount.ToString(Globalization.NumberFormatInfo.InvariantInfo)
        End Function
    End Class

    Private Class TurnOver
        Public Property Name As String
        Public Property Count1 As Long
        Public Property Amount1 As Decimal
        Public Property Amount2 As Decimal
        Public Property Amount3 As Decimal
    End Class

    Private Class StatusUpdater
        Private mIdToSendStatus As Integer
        ''' <summary>
        ''' The receiver id is stored once, so every SendStatus call on this instance reaches the
        ''' same target.
        ''' </summary>
        Public Sub New(idToSendStatus As Integer)
            mIdToSendStatus = idToSendStatus
        End Sub
        Public Sub SendStatus(status As String)
            ' Each status is sent with the fixed code 255 as its first argument.
            mRelayService.Send(255, status, mIdToSendStatus)
        End Sub
    End Class

    Public Delegate Sub StopServerMessageEventHandler(value As String)

End Class
Public Class GetAccessListEventArgs
    Inherits EventArgs
    ''' <summary>
    ''' This list is not initialised here, so it stays Nothing until a handler assigns one.
    ''' </summary>
    Property AccessList As List(Of String)
End Class

Namespace WaiterApp.Models
Public Class Employee
    Public Property Id As Integer
    Public Property Name As String
    Public Property PasswordHash As String
    Public Property Active As Boolean
    Public Property Rights As EmployeeRights
End Class

Public Class EmployeeRights
    Public Property CanChangePrice As Boolean
    Public Property CanChangeDiscount As Boolean
    Public Property DenyDelete As DenyDeleteEnum
    Public Property DenyReturn As Boolean
    Public Property DenyOpen As Boolean
End Class

Public Class MenuGroupArticle
    Public Property Id As Integer
    Public Property Color As Integer
    Public Property Size As Integer
    ''' <summary>
    ''' SortOrder is text here, so ordering by it compares characters: "10" comes before "9".
    ''' </summary>
    Public Property SortOrder As String
End Class

Public Class MenuGroup
    Public Property Id As Integer
    Public Property Name As String
    Public Property SortOrder As String
    Public Property Articles As List(Of MenuGroupArticle)
End Class

Public Class Menu
    Public Property Id As Integer
    Public Property Name As String
    Public Property SortOrder As String
    Public Property MenuGroups As List(Of MenuGroup)
End Class

Public Class Alternative
    Public Property Id As Integer
    Public Property Name As String
    ''' <summary>
    ''' Nothing means no adjustment is recorded, and callers can tell that apart from an explicit 0.
    ''' </summary>
    Public Property PriceAdjustment As Decimal?
End Class

Public Class SizeColor
    Public Property Id As Integer
    Public Property Name As String
    Public Property Barcodes As List(Of Barcode)
End Class

Public Class Barcode
    Public Property Code As String
End Class

Public Class ArticleGroup1
    Public Property Id As Integer
    Public Property Name As String
    Public Property Alternatives As List(Of Alternative)
End Class

Public Class ArticleGroup2
    Public Property Id As Integer
    Public Property Name As String
End Class

Public Class ArticleGroup3
    Public Property Id As Integer
    Public Property Name As String
End Class

Public Class OrderLineRule
    Public Property Id As Integer
    Public Property Name As String
    Public Property SortOrder As Integer
End Class

Public Class Article
    Public Property Id As Integer
    Public Property ArticleNo As String
    Public Property Name As String
    Public Property Price As Decimal
    Public Property AlternativeVatPrice As Decimal
    Public Property DoNotAskForPrice As Boolean
    Public Property AutoShowAlternatives As Boolean
    ''' <summary>
    ''' Nothing means the article belongs to no group at this level.
    ''' </summary>
    Public Property ArticleGroup1Id As Integer?
    Public Property ArticleGroup2Id As Integer?
    Public Property ArticleGroup3Id As Integer?
    Public Property OrderLineRuleId As Integer?
    Public Property Alternatives As List(Of Alternative)
    Public Property SizeColors As List(Of SizeColor)
    Public Property Barcodes As List(Of Barcode)
    Public Property Status As Integer?
End Class

End Namespace
