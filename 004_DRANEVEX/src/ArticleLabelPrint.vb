' Enumerates label print triggers, implicitly numbered 0 (None) to 3, converted through
' LocalizedEnumConverter.
Imports System.ComponentModel
<TypeConverter(GetType(LocalizedEnumConverter))>
Public Enum ArticleLabelPrint
    None
    WhenPayed
    WhenParked
    WhenPayedOrParked
End Enum
