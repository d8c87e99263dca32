' Holds one available-stock figure for a location and size/colour pair. Its Friend fields can be
' set only from inside the same assembly. The Location and SizeColor objects are built from those
' ids on first read and then kept.
<PELLANOR.ALTALIOClass("Location,SizeColor,AvailableStock", "Location", "Saldodetalj", "Saldodetaljer")>
    Public Class StockDetail
    Friend mLocationID As Integer
    Friend mLocation As Location
    Friend mSizeColorID As Integer
    Friend mSizeColor As SizeColor
    Friend mAvailableStock As Decimal

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.ObjectBase, "", 100, "Lager")>
    Public ReadOnly Property Location() As Location
        Get
            ' Built once from mLocationID; a later change to that id does not rebuild it, and
            ' SizeColor behaves the same way.
            If mLocation Is Nothing Then mLocation = New Location(mLocationID)
            Return mLocation
        End Get
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.ObjectBase, "", 150, "Farge/størrelse")>
    Public ReadOnly Property SizeColor() As SizeColor
        Get
            If mSizeColor Is Nothing Then mSizeColor = New SizeColor(mSizeColorID)
            Return mSizeColor
        End Get
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Normal, "0.###", 100, "Disponibelt")>
    Public ReadOnly Property AvailableStock() As Decimal
        Get
            Return mAvailableStock
        End Get
    End Property
End Class
