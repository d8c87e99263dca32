' Wraps one SizeColor as a row with an editable Count. AvailableStock and SizeColor read through
' the object given at construction, which cannot be replaced afterwards.
Imports PELLANOR

Public Class SizeColorCount
    Private mSizeColor As SizeColor
    Public Sub New(ByVal SizeColor As SizeColor)
        mSizeColor = SizeColor
    End Sub

    <ALTALIO(PropertyType.Decimal, "", 70, "Disponibelt")>
    Public ReadOnly Property AvailableStock() As Decimal
        Get
            ' A Nothing SizeColor given to the constructor makes this getter throw.
            Return mSizeColor.AvailableStock
        End Get
    End Property

    <ALTALIO(PropertyType.Object, "", 100, "Frg/Str", True)>
    Public ReadOnly Property SizeColor() As SizeColor
        Get
            Return mSizeColor
        End Get
    End Property

    <ALTALIO(PropertyType.Decimal, "0", 50, "Antall")>
    Public Property Count As Decimal

End Class
