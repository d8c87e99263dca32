''' <summary>
''' Holds one VAT line with its percentage, type, base, net and VAT, and derives Amount as Net plus
''' Vat. The add method merges another line into this one by summing Base, Net and Vat. It does so
''' only when the percentages are equal and the types match, checking the percentage first, and
''' otherwise throws a WarningException. For example, 25% lines with Net 100/Vat 25 and Net 40/Vat
''' 10 merge to Net 140, Vat 35 and Amount 175. GetNotDecuctable returns the first NotDecuctable
''' entry of a list, or Nothing if there is none.
''' </summary>
Public Class VatSpecification
    Public Sub New()
    End Sub

    Public Sub New(Percentage As Decimal, Base As Decimal, Vat As Decimal, VatType As VatTypeEnum, Net As Decimal)
        Me.Percentage = Percentage
        Me.Base = Base
        Me.Vat = Vat
	    Me.Net = Net
	    Me.VatType = VatType
    End Sub

    Public Sub add(vatSpecification As VatSpecification)
        If Me.Percentage = vatSpecification.Percentage Then
            If Me.VatType <> vatSpecification.VatType Then
                Throw New ComponentModel.WarningException("mva typen stemmer ikke overens")
            End If
            Me.Base += vatSpecification.Base
            Me.Net += vatSpecification.Net
            Me.Vat += vatSpecification.Vat
        Else
            Throw New ComponentModel.WarningException("mva prosent stemmer ikke overens")
        End If
    End Sub

    Public Property VatType As VatTypeEnum

    Public Property Percentage As Decimal

    Public Property Base As Decimal

    Public Property Net As Decimal

    Public Property Vat As Decimal

    Public ReadOnly Property Amount() As Decimal
        Get
            Return Me.Net + Me.Vat
        End Get
    End Property

    Public Shared Function GetNotDecuctable(list As Generic.IList(Of VatSpecification)) As VatSpecification
        For Each vatSpec As VatSpecification In list
            If vatSpec.VatType = VatTypeEnum.NotDecuctable Then
                Return vatSpec
            End If
        Next
		Return Nothing
    End Function
End Class
