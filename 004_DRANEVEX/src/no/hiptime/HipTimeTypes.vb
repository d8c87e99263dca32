' The test enumeration that valueObject of the booking service reference names and no other file
' of the reference holds.
Namespace no.hiptime

    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://webservice.booking.obsatia.no/")>
    Public Enum eumThing
        one
        two
    End Enum

End Namespace
