' Shipment kinds with explicit, non-contiguous values; 2 and 4 are unassigned.
Imports System.ComponentModel
<TypeConverter(GetType(LocalizedEnumConverter))>
Public Enum ArticleShipmentTypeEnum
    NotSpecified = 0
    ElectronicDelivery = 1
    CannotShip = 3
    FreightPrArticle = 5
End Enum
