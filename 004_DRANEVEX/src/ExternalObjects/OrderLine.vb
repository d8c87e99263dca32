' Plain data classes describing an order line and the article and size/color variant it refers to;
' they only hold values and have no behaviour.
Imports System.ComponentModel
Imports System.Xml.Serialization

Namespace ExternalObjects
    Public Class OrderLine
        Property Article As Article
        Property SizeColor As SizeColor
        Property Description As String
        ''' <summary>
        ''' Numeric fields are nullable, so an unset value stays Nothing rather than zero.
        ''' </summary>
        Property Quantity As Decimal?
        Property NetPrice As Decimal?
        Property GrossPrice As Decimal?
        Property Discount As Decimal?
        Property NetAmount As Decimal?
        Property GrossAmount As Decimal?
        Property Cost As Decimal?
        Property Info As String

        ''' <summary>
        ''' Created with each OrderLine, unlike Department and Project, which start as Nothing.
        ''' </summary>
        Public Property Employee As New Employee
        Public Property Department As Department
        Public Property Project As Project
        Property ExternalRef As String

    End Class

    Public Class Article
        Property No As String

    End Class

    Public Class SizeColor
        Property Id As Integer?
        Property Size As Size
        Property Color As Color
        Property Gtin As String
        Property SupplierArticleNo As String
    End Class

End Namespace
