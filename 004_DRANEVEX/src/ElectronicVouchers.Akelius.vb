' The Akelius journal (AccountingJournalTypeEnum.Akelius). Its own layout is not in the program's
' files, so the vouchers are written in the program's own tab-separated journal layout.
Partial Public Class ElectronicVouchers
    Private Shared Function AkeliusToDisk(FileName As String, Vouchers As List(Of Voucher)) As String
        Return ALTALIOToDisk(FileName, Vouchers)
    End Function
End Class
