' Declares the data shapes exchanged with clients as XML bodies. XmlSerializer writes and reads
' each public field as an element named after it, so renaming a field changes the wire format.
' Login, Order, WaiterSetup, WaiterMessage, Resend and lists of Message are parsed from request
' bodies, while lists of User, Category, Article, MenuGroup, Alternative, Rule, Favourite and
' Message, plus LoginResult, Order and WaiterSetup, are serialized into replies. LastPacket is
' private and only held in memory as the reply cache.
Imports System.Xml.Serialization
Imports System.Collections.Generic

Partial Public Class Altalio
    ''' <summary>
    ''' HasPassword tells the login screen whether to ask for a password without sending it.
    ''' </summary>
    Public Class User
        Public ID As Integer
        Public Name As String
        Public HasPassword As Boolean

        ''' <summary>
        ''' XmlSerializer needs a public parameterless constructor to create instances.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(ByVal id As Integer, ByVal name As String, ByVal hasPassword As Boolean)
            Me.ID = id
            Me.Name = name
            Me.HasPassword = hasPassword
        End Sub
    End Class

    ''' <summary>
    ''' Parsed from a login request. Password is compared by exact string equality with the
    ''' employee's, Locale picks the reply language for this key, and a missing Version is refused.
    ''' </summary>
    Public Class Login
        Public ID As Integer 'EmployeeID
        Public Password As String
        Public Locale As String
        Public Version As String
    End Class

    Public Class LoginResult
        Public ID As Integer
        Public LoggedIn As Boolean
        ''' <summary>
        ''' Set at construction, so each reply carries the service's assembly version.
        ''' </summary>
        Public Version As String = My.Application.Info.Version.ToString
        ''' <summary>
        ''' Sent with Active False; nothing in the service sets it.
        ''' </summary>
        Public ParkOnRoom As New ParkOnRoom
        Public Receipt As Boolean

        Public Sub New()
        End Sub

        Public Sub New(ByVal id As Integer, ByVal loggedIn As Boolean, ByVal receipt As Boolean)
            Me.ID = id
            Me.LoggedIn = loggedIn
            Me.Receipt = receipt
        End Sub
    End Class

    Public Class Favourite
        Public ArticleId As Integer

        Public Sub New()
        End Sub

        Public Sub New(ByVal articleId As Integer)
            Me.ArticleId = articleId
        End Sub
    End Class

    ''' <summary>
    ''' Used both ways: SendOrder fills it from a stored order, while ReceiveOrder, ReceivePayment
    ''' and SplitOrder read it. Id -1337 tells ReceivePayment to build a new order. Amount must
    ''' equal the server's total where it is checked, and Receipt asks for a printed receipt.
    ''' </summary>
    Public Class Order
        Public Id As Integer
        Public EmployeeId As Integer
        Public Reference As String
        Public OrderLines As List(Of OrderLine)
        Public Amount As Decimal
        Public Payments As List(Of Payment)
        Public Receipt As Boolean
        Public Info As String
    End Class

    Public Class Payment
        ''' <summary>
        ''' Compared with PaymentTypeEnum; only Cash and BankCard are accepted.
        ''' </summary>
        Public PaymentType As Integer
        Public Amount As Decimal
    End Class

    Public Class OrderLine
        ''' <summary>
        ''' 0 marks a line the server should create; any other value must name a line of the order.
        ''' </summary>
        Public OrderlineId As Integer
        Public ArticleId As Integer
        Public Count As Decimal
        Public Amount As Decimal
        Public Alternatives As List(Of Alternative)
        Public RuleId As Integer
        Public Info As String

        Public Sub New() 'First one is parameterless so that standard serialization can create it from XML_xsd
        End Sub

        Public Sub New(ByVal orderlineId As Integer, ByVal articleId As Integer, ByVal count As Decimal, ByVal ruleId As Integer, ByVal Amount As Decimal, ByVal alternatives As List(Of Alternative), ByVal info As String)
            Me.ArticleId = articleId
            Me.Count = count
            Me.Alternatives = alternatives
            Me.RuleId = ruleId
            Me.OrderlineId = orderlineId
            Me.Amount = Amount
            Me.Info = info
        End Sub

    End Class

    ''' <summary>
    ''' ArticleId is 0 for layout-only %y entries. SortOrder is Line * 10 + Position from the
    ''' layout, and MenuGroupId is the layout page.
    ''' </summary>
    Public Class Article
        Public ArticleId As Integer
        Public ArticleNo As String
        Public Name As String
        Public Price As Decimal
        Public AutoAlternatives As Boolean
        Public Category1 As Integer
        Public Category2 As Integer
        Public Category3 As Integer
        Public MenuGroupId As Integer
        Public RuleId As Integer
        Public SortOrder As Integer
    End Class

    Public Class MenuGroup

        Public Sub New() 'First one is parameterless so that standard serialization can create it from XML_xsd
        End Sub

        Public Sub New(ByVal id As Integer, ByVal name As String)
            Me.Id = id
            Me.Name = name
        End Sub

        Public Id As Integer
        Public Name As String
    End Class

    Public Class Rule

        Public Sub New() 'First one is parameterless so that standard serialization can create it from XML_xsd
        End Sub

        Public Sub New(ByVal id As Integer, ByVal name As String, ByVal alternativePrice As Boolean)
            Me.Id = id
            Me.Name = name
            Me.AlternativePrice = alternativePrice
        End Sub

        Public Id As Integer
        Public Name As String
        Public AlternativePrice As Boolean
    End Class

    ''' <summary>
    ''' Either ArticleId or CategoryId is set, never both: ArticleId for an article's own
    ''' alternative, CategoryId for one taken from its main group. PriceAdjustment must equal the
    ''' stored price change when an order is sent.
    ''' </summary>
    Public Class Alternative
        Public Id As Integer
        Public Name As String
        Public PriceAdjustment As Decimal
        Public ArticleId As Integer
        Public CategoryId As Integer

        Public Sub New() 'First one is parameterless so that standard serialization can create it from XML_xsd
        End Sub

        Public Sub New(ByVal id As Integer, ByVal name As String, ByVal priceAdjustment As Decimal, ByVal articleId As Integer, ByVal categoryId As Integer)
            Me.Id = id
            Me.Name = name
            Me.PriceAdjustment = priceAdjustment
            Me.ArticleId = articleId
            Me.CategoryId = categoryId
        End Sub
    End Class

    Public Class Category

        Public Sub New() 'First one is parameterless so that standard serialization can create it from XML_xsd
        End Sub

        Public Sub New(ByVal id As Integer, ByVal name As String, ByVal level As Integer)
            Me.Id = id
            Me.Name = name
            Me.Level = level
        End Sub

        Public Id As Integer
        Public Name As String
        ''' <summary>
        ''' 1, 2 or 3 for the three article group tables.
        ''' </summary>
        Public Level As Integer
    End Class

    Public Class Resend
        ''' <summary>
        ''' Command byte of the reply to replay, looked up under the request's key.
        ''' </summary>
        Public Command As Integer
        Public Id As Integer
    End Class
    ''' <summary>
    ''' Kept in mKeys' companion cache mLastPackets and never serialized; Data is the exact body
    ''' that was sent.
    ''' </summary>
    Private Class LastPacket
        Public Application As Byte
        Public Command As Byte
        Public Result As Byte
        Public Key As Integer
        Public FrameId As Integer
        Public Data As Byte()
    End Class
    Public Class WaiterSetup
        Public DepartmentId As Integer
        Public Receipt As Boolean
        Public Servers As Integer
        Public Name As String
        Public Server As String
        Public Database As String
        Public SelviFenGroupId As Integer
        ''' <summary>
        ''' Filled only by SendSetup when reading the business setup fails.
        ''' </summary>
        Public Message As String
        Public CashPrinter As String
        Public Printer As String
        Public LabelPrinter As String
        Public InvoicePrinter As String
        Public PickingListPrinter As String
        Public ExtraPrinter1 As String
        Public ExtraPrinter2 As String
        Public ExtraPrinter3 As String
        Public Printers As List(Of String)
    End Class
    Public Class Message
        ''' <summary>
        ''' Used per key to record which messages were already delivered, so it should be unique
        ''' within the list.
        ''' </summary>
        Public ID As Integer
        Public Message As String
    End Class
    Public Class WaiterMessage
        Public Reference As String
        Public Message As String
    End Class
    Public Class Verify
        Public Reference As String
        Public Amount As Decimal
    End Class
    Public Class VerifyResult
        Public Message As String
    End Class

    Public Class ParkOnRoom
        Public Active As Boolean = False
    End Class

End Class
