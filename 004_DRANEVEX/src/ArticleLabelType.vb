' Identifies article label layouts by explicit, gap-free values 0 through 32, so each layout keeps
' its number if members are reordered; conversion goes through LocalizedEnumConverter.
Imports System.ComponentModel
<TypeConverter(GetType(LocalizedEnumConverter))>
Public Enum ArticleLabelType
    JewleryLabel = 0
    Label54x70L = 1
    Label35x15P = 2
    JewleryLabelEan = 3
    Label43x25P = 4
    Label40x27P = 5
    Label40x27P_NoPrice = 6
    Label40x27P_SmallFont = 7
    Label36x20P = 8
    Label40x27P_SmallCode = 9
    Label75x31P = 10
    Label75x31P_NoPrice = 11
    Label35x35P_Date = 12
    Label95x44CybeNix = 13
    Label45x27x2 = 14
    Label40x27P_EAN = 15
    Label40x27P_NoPrice_EAN = 16
    Label78x28 = 17
    LabelA4_3_7 = 18
    Label75x25_4L = 19
    LabelA4_5_3L = 20
    Label28x78 = 21
    Label80x100 = 22
    Label40x27Ticket = 23
    LabelA4_3_7NamePrice = 24
    LabelOrderIDUnitCount = 25
    Label40x60P = 26
    Label40x27P_EAN_ArtNo = 27
    Label40x27PP = 28
    LabelOrderBarcode = 29 ' Ordre barcode 30x60
    Label40x27P_SizeColor = 30
    GiftcardNoLabel = 31
    ''' <summary>
    ''' Highest value in use, so a layout appended after it would take 33 to keep the sequence
    ''' gap-free.
    ''' </summary>
    Label40x27P_ShelfLife = 32

End Enum
