' Carries the choice of a size/colour for an article, as an ID, a decimal count and a list of
' extra size/colour lines. SizeColorCount wraps one SizeColor as a row. Its stock and SizeColor
' are read-only views of the wrapped object, and only its Count can be written.
Imports PELLANOR

Public Class ChooseSizeColorEventArgs
    Private mSizeColorID As Integer

    Public Property SizeColorID() As Integer
        Get
            Return Me.mSizeColorID
        End Get
        Set(value As Integer)
            Me.mSizeColorID = value
        End Set
    End Property
    Private mArticle As Article
    Public Property Article() As Article
        Get
            Return Me.mArticle
        End Get
        Set(value As Article)
            Me.mArticle = value
        End Set
    End Property
    Public Property Count As Decimal
    ''' <summary>
    ''' No initializer here, so the list is Nothing until a caller assigns one.
    ''' </summary>
    Public Property AdditionalSizeColors As List(Of SizeColorCount)
End Class

Public Class SizeColorCount
    Private mSizeColor As SizeColor

    Public Sub New(SizeColor As SizeColor)
        Me.mSizeColor = SizeColor
    End Sub

    <ALTALIOAttribute(PropertyType.Count, "", 70, "Disponibelt")>
    Public ReadOnly Property AvailableStock() As Decimal
        Get
            ' Reads through to the wrapped SizeColor on every call, so the value follows that
            ' object instead of being fixed at construction. The constructor does not check for
            ' Nothing, so a missing SizeColor fails here.
            Return Me.mSizeColor.AvailableStock
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Combo, "", 100, "Frg/Str", True)>
    Public ReadOnly Property SizeColor As SizeColor
        Get
            Return Me.mSizeColor
        End Get
    End Property

    ''' <summary>
    ''' Count is the only writable value in the row and starts at zero.
    ''' </summary>
    <ALTALIOAttribute(PropertyType.Count, "0", 50, "Antall")>
    Public Property Count As Decimal

End Class
