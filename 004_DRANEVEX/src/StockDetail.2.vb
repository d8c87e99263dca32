''' <summary>
''' Holds one available-stock figure for a location and size/colour pair. Same-assembly code sets
''' the Friend ID and amount fields directly, and the properties build the Location and SizeColor
''' objects lazily from the IDs.
''' </summary>
<PELLANOR.ALTALIOClassAttribute("Location,SizeColor,AvailableStock", "Location", "Saldodetalj", "Saldodetaljer")>
Public Class StockDetail
    Friend mLocationID As Integer
    Friend mLocation As Location
    Friend mSizeColorID As Integer
    Friend mSizeColor As SizeColor
    Friend mAvailableStock As Decimal


    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Object, "", 100, "Lager")>
    Public ReadOnly Property Location As Location
        Get
            ' The Location is built from mLocationID on first read and then cached. An mLocation
            ' that was already assigned is returned as it is.
            If mLocation Is Nothing Then
                mLocation = New Location(mLocationID)
            End If
            Return mLocation
        End Get
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Object, "", 150, "Farge/størrelse")>
    Public ReadOnly Property SizeColor As SizeColor
        Get
            ' Same lazy build and caching for SizeColor, based on mSizeColorID.
            If mSizeColor Is Nothing Then
                mSizeColor = New SizeColor(mSizeColorID)
            End If

            Return mSizeColor
        End Get
    End Property

    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, "0.###", 100, "Disponibelt")>
    Public ReadOnly Property AvailableStock As Decimal
        Get
            Return mAvailableStock
        End Get
    End Property
End Class
