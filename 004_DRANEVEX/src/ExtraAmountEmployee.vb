''' <summary>
''' Pairs a decimal amount with an Employee created in the constructor and given only the passed ID;
''' both values are exposed read-only afterwards.
''' </summary>
Public Class ExtraAmountEmployee
    Private _Employee As Employee
    Private _Amount As Decimal

    Public Sub New(EmployeeId As Integer, amount As Decimal)
        _Employee = New Employee()
        Me.Employee.ID = EmployeeId
        _Amount = amount
    End Sub

    Public ReadOnly Property Employee() As Employee
        Get
            Return _Employee
        End Get
    End Property

    Public ReadOnly Property Amount() As Decimal
        Get
            Return _Amount
        End Get
    End Property
End Class
