Public Enum AccountTypeEnum
    ''' <summary>
    ''' Values are explicit; None (1) is a line without an account type.
    ''' </summary>
    Customer = -1
    Sales = 0
    None = 1
    CashBankOther = 2
End Enum
