' Picking-list printer choices, explicitly numbered 0 to 9, converted through
' LocalizedEnumPrinterConverter rather than LocalizedEnumConverter.
Imports System.ComponentModel
<TypeConverter(GetType(LocalizedEnumPrinterConverter))>
Public Enum ArticlePickingListPrinter
    AsMainGroup = 0
    NoPrint = 1
    CashPrinter = 2
    PickingListprinter = 3
    ExtraPrinter1 = 4
    ExtraPrinter2 = 5
    ExtraPrinter3 = 6
    ExtraPrinter4 = 7
    ExtraPrinter5 = 8
    ExtraPrinter6 = 9
End Enum
