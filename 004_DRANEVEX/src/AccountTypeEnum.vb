Public Enum AccountTypeEnum
    ''' <summary>
    ''' Values are explicit and skip 1. Casting 1 to this enum gives an unnamed value, not an error.
    ''' </summary>
    Customer = -1
    Sales = 0
    CashBankOther = 2
End Enum
