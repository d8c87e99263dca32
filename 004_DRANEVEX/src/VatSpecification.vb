' Holds one VAT line (rate, base, net and VAT amounts of one VatType), and Amount is derived as
' Net plus Vat. Lines with equal Percentage and VatType can be summed in place through add.
' GetNotDecuctable picks the NotDecuctable entry out of a list of such lines.
''' <summary>
''' Hold all information regarding vat spec.
''' </summary>
Public Class VatSpecification
    Public Sub New()
    End Sub
    ''' <summary>
    ''' VatType is the fourth argument and Net the fifth, so callers must keep that order even
    ''' though Net is described before it.
    ''' </summary>
    Public Sub New(ByVal Percentage As Decimal, ByVal Base As Decimal, ByVal Vat As Decimal, ByVal VatType As VatTypeEnum, ByVal Net As Decimal)
        Me.Percentage = Percentage
        Me.Base = Base
        Me.Vat = Vat
        Me.Net = Net
        Me.VatType = VatType
    End Sub

    ''' <summary>
    ''' Combined with given reference.
    ''' Requires given vat spec is of same kind,
    ''' as the receiving reference.
    ''' </summary>
    ''' <param name="vatSpecification">vat specification to add to current object.</param>
    Public Sub add(ByVal vatSpecification As VatSpecification)
        ' Both checks run before any sum, so a mismatched spec throws a WarningException and
        ' leaves this object unchanged.
        If Percentage <> vatSpecification.Percentage Then Throw New ComponentModel.WarningException("mva prosent stemmer ikke overens")
        If Me.VatType <> vatSpecification.VatType Then Throw New ComponentModel.WarningException("mva typen stemmer ikke overens")

        Base += vatSpecification.Base
        Net += vatSpecification.Net
        Vat += vatSpecification.Vat
    End Sub

    ''' <summary>
    ''' Returns the first NotDecuctable entry in list order, or Nothing when the list is empty or
    ''' has none; a Nothing list throws on enumeration.
    ''' </summary>
    Public Shared Function GetNotDecuctable(ByVal list As IList(Of VatSpecification)) As VatSpecification
        For Each vs As VatSpecification In list
            If vs.VatType = VatTypeEnum.NotDecuctable Then Return vs
        Next
        Return Nothing
    End Function

    Public Property VatType As VatTypeEnum

    ''' <summary>
    ''' vat percentage, eg 0.25
    ''' </summary>
    Public Property Percentage As Decimal

    ''' <summary>
    ''' Total amount excluding vat.
    ''' </summary>
    Public Property Base As Decimal

    ''' <summary>
    ''' Amounts minus discount, excluding vat.
    ''' </summary>
    Public Property Net As Decimal

    ''' <summary>
    ''' vat amount
    ''' </summary>
    Public Property Vat As Decimal

    ''' <summary>
    ''' Total amount including vat
    ''' </summary>
    Public ReadOnly Property Amount As Decimal
        Get
            ' Example: Net 80 and Vat 20 give 100; Base is not used here.
            Return Net + Vat
        End Get
    End Property
End Class
