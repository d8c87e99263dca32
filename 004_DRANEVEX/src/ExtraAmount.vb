''' <summary>
''' Turns two integer-keyed amount dictionaries into lists of ExtraAmountDtg and ExtraAmountEmployee
''' items, and totals the first dictionary's values into Amount. The lists are created by their
''' field initializers, so they exist before the constructor fills them.
''' </summary>
Public Class ExtraAmount
    Public Sub New(ByVal selvifenGroups As Dictionary(Of Integer, Decimal), ByVal employees As Dictionary(Of Integer, Decimal))
        ' or we can implement a private class (inside the ExtraAmount-Class) which implement IDictionary<int,decimal>
        For Each tb As KeyValuePair(Of Integer, Decimal) In selvifenGroups
            Me.SelviFenGroups.Add(New ExtraAmountDtg(tb.Key, tb.Value))
            ' Only group values are summed. For example, groups {1: 10, 2: 5.5} give Amount 15.5
            ' whatever the employees hold.
            _Amount = Amount + tb.Value
        Next
        For Each e As KeyValuePair(Of Integer, Decimal) In employees
            Me.Employees.Add(New ExtraAmountEmployee(e.Key, e.Value))
        Next

    End Sub

    Private _SelviFenGroups As List(Of ExtraAmountDtg) = New List(Of ExtraAmountDtg)

    ''' <summary>
    ''' Returns the live list, so items added later don't change Amount.
    ''' </summary>
    Public ReadOnly Property SelviFenGroups As List(Of ExtraAmountDtg)
        Get
            Return _SelviFenGroups
        End Get
    End Property

    Private _Employees As List(Of ExtraAmountEmployee) = New List(Of ExtraAmountEmployee)
    Public ReadOnly Property Employees As List(Of ExtraAmountEmployee)
        Get
            Return _Employees
        End Get
    End Property

    Private _Amount As Decimal
    Public ReadOnly Property Amount As Decimal
        Get
            Return _Amount
        End Get
    End Property
End Class
