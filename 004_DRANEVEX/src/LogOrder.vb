' Totals an order taken from a log: gross amount, net amount and a VAT breakdown, each computed by
' walking OrderLines, so OrderLines must be set before any of these methods is called. The invoice
' fee is held net: GetAmount grosses it up with its own percentage, GetNetAmount adds it as is,
' and GetVatSpecification leaves it out.
Imports PELLANOR
Imports System.Security.Cryptography

Public Class LogOrder
    Public No As Integer
    Public Reference As String
    Public InvoiceFeeAmount As Decimal
    Public InvoiceFeeVatPercentage As Decimal
    Public OrderLines As List(Of LogOrderLine)
    Public Function GetAmount() As Decimal
        Dim tAmount As Decimal
        For Each oOrderLine In OrderLines
            tAmount += oOrderLine.Amount
        Next
        ' Example: a fee of 50 at 25 percent adds 50 * (1 + 25 / 100) = 62.5 to the line total.
        tAmount += InvoiceFeeAmount * (1 + InvoiceFeeVatPercentage / 100)
        Return tAmount
    End Function
    Public Function GetNetAmount() As Decimal
        Dim tNetAmount As Decimal
        For Each oOrderLine In OrderLines
            tNetAmount += oOrderLine.NetAmount
        Next
        tNetAmount += InvoiceFeeAmount
        Return tNetAmount
    End Function
    Public Function GetVatSpecification() As List(Of LogVatSpecification)
        ' Keyed by percentage, so lines sharing a rate are summed into one entry; lines at 25, 25
        ' and 15 percent give two entries.
        Dim VatSpecifications As New Dictionary(Of Decimal, LogVatSpecification)
        For Each oOrderLine In OrderLines
            If VatSpecifications.ContainsKey(oOrderLine.VatPercentage) Then
                VatSpecifications.Item(oOrderLine.VatPercentage).Base += oOrderLine.GetVatBase
                VatSpecifications.Item(oOrderLine.VatPercentage).Vat += oOrderLine.GetVatAmount
            Else
                Dim oVatSpecification As New LogVatSpecification
                oVatSpecification.Percentage = oOrderLine.VatPercentage
                oVatSpecification.Base = oOrderLine.GetVatBase
                oVatSpecification.Vat = oOrderLine.GetVatAmount
                VatSpecifications.Add(oVatSpecification.Percentage, oVatSpecification)
            End If
        Next
        Return New List(Of LogVatSpecification)(VatSpecifications.Values)
    End Function
End Class
