' Enumerates amount kinds, implicitly numbered 0 (Amount) to 4 (Discount), converted through
' LocalizedEnumConverter.
Imports System.ComponentModel
<TypeConverter(GetType(LocalizedEnumConverter))>
Public Enum AmountField
    Amount
    Contribution
    Cost
    Factor
    Discount
End Enum
