' Holds a logged order and its lines and works out totals from them. The order sums its lines'
' gross and net amounts and adds the invoice fee. It also groups the lines' VAT by percentage,
' using each line's own base and VAT calculations.
Imports System.Data.SqlClient
Imports PELLANOR

Public Class LogOrder

    Public No As Integer
    Public Reference As String
    Public InvoiceFeeAmount As Decimal
    Public InvoiceFeeVatPercentage As Decimal
    Public OrderLines As List(Of LogOrderLine)

    ''' <summary>
    ''' OrderLines must be set before any total is asked for. Lines of 100 and 50 plus a fee of 20
    ''' at 25 % give 150 + 20 × 1.25 = 175.
    ''' </summary>
    Public Function GetAmount() As Decimal
        Dim mAmount As Decimal
        Dim ordLine As LogOrderLine
        For Each ordLine In OrderLines
            mAmount += ordLine.Amount
        Next
        Return mAmount + InvoiceFeeAmount * (1 + InvoiceFeeVatPercentage / 100)
    End Function

    ''' <summary>
    ''' The fee is added without its VAT, so gross minus net here includes the fee's VAT, while
    ''' GetVatSpecification covers only the lines.
    ''' </summary>
    Public Function GetNetAmount() As Decimal
        Dim mNet As Decimal
        Dim ordLine As LogOrderLine
        For Each ordLine In OrderLines
            mNet += ordLine.NetAmount
        Next
        Return mNet + InvoiceFeeAmount
    End Function

    Public Function GetVatSpecification() As List(Of LogVatSpecification)
        ' Holds one entry per distinct VAT percentage; lines with the same percentage have their
        ' bases and VAT summed into it.
        Dim vatList As New Dictionary(Of Decimal, LogVatSpecification)
        For Each ordLine As LogOrderLine In OrderLines
            If vatList.ContainsKey(ordLine.VatPercentage) Then
                vatList(ordLine.VatPercentage).Base += ordLine.GetVatBase()
                vatList(ordLine.VatPercentage).Vat += ordLine.GetVatAmount()
            Else
                Dim vatSpec As New LogVatSpecification
                vatSpec.Percentage = ordLine.VatPercentage
                vatSpec.Base = ordLine.GetVatBase()
                vatSpec.Vat = ordLine.GetVatAmount()
                vatList.Add(vatSpec.Percentage, vatSpec)
            End If
        Next
        Return New List(Of LogVatSpecification)(vatList.Values)
    End Function
End Class
Public Class LogVatSpecification

    Public Percentage As Decimal
    Public [Base] As Decimal
    Public Vat As Decimal

End Class
Public Class LogOrderLine

    Public Id As Integer
    Public ArticleId As Integer
    Public Count As Decimal
    Public Amount As Decimal
    Public NetAmount As Decimal
    Public EmployeeId As Integer
    Public Description As String
    Public VatPercentage As Decimal
    Public DiscountAmount As Decimal
    Private mArticle As Article

    Public Function GetVatBase() As Decimal
        ' The base is worked back from the VAT: Amount 125 and NetAmount 100 at 25 % give 25 / 25
        ' × 100 = 100. At 0 % there is nothing to divide by, so the net amount is the base.
        If VatPercentage <> 0 Then
            Return ((Amount - NetAmount) / VatPercentage) * 100
        Else
            Return NetAmount
        End If
    End Function

    Public Function GetArticle() As Article
        ' The article is looked up once and kept; if the cache returns Nothing, later calls look
        ' it up again.
        If mArticle Is Nothing Then
            mArticle = Cache(Of Article).GetID(ArticleId)
        End If
        Return mArticle
    End Function

    Public Function GetVatAmount() As Decimal
        Return Amount - NetAmount
    End Function

End Class
