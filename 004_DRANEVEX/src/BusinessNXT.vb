' Nested data classes describe the shapes of service request and response payloads. ErrorItem
' carries an error message with line/column locations and a path. The creation and deletion
' wrappers each nest one AffectedRows result, which pairs a row count with the returned rows.
' AssociateList nests an ItemList for query results. Batch, Voucher and Associate hold the row
' fields themselves.
Partial Public Class ElectronicVouchers

Partial Public Class BusinessNXT

    Partial Public Class ErrorItem

        ''' <summary>
        ''' The getter and setter pass straight through to _message with no checks, so Nothing or an
        ''' empty string is stored as given.
        ''' </summary>
        Public Property message As String
            Get
                Return _message
            End Get
            Set(value As String)
                _message = value
            End Set
        End Property

        ''' <summary>
        ''' The array may be Nothing, and each Location is just a line and column pair of integers.
        ''' </summary>
        Public Property locations As Location()
            Get
                Return _locations
            End Get
            Set(value As Location())
                _locations = value
            End Set
        End Property

        Public Property path As String()
            Get
                Return _path
            End Get
            Set(value As String())
                _path = value
            End Set
        End Property
    End Class

    Public Class Location
        Public Property line As Integer
        Public Property column As Integer
    End Class

    ''' <summary>
    ''' Each of these four wrappers adds one named nesting level around an AffectedRows result and
    ''' holds nothing else.
    ''' </summary>
    Public Class AssociateCreation
        Public Property associate_create As AffectedRows(Of Associate)
    End Class

    Public Class BatchCreation
        Public Property batch_create As AffectedRows(Of Batch)
    End Class

    Public Class BatchDeletion
        Public Property batch_delete As AffectedRows(Of Batch)
    End Class

    Public Class VoucherCreation
        Public Property voucher_create As AffectedRows(Of Voucher)
    End Class

    ''' <summary>
    ''' affectedRows and items are independent properties, so nothing here keeps the count equal to
    ''' the array length.
    ''' </summary>
    Public Class AffectedRows(Of T)
        Public Property affectedRows As Integer
        Public Property items As T()
    End Class

    Public Class AssociateList
        Public Property associate As ItemList(Of Associate)
    End Class

    ''' <summary>
    ''' Unlike AffectedRows, this list holds no count, only the items array.
    ''' </summary>
    Public Class ItemList(Of T)
        Public Property items As T()
    End Class
    Public Class Batch
        Public Property batchNo As Integer
    End Class

    Public Class Voucher
        Public Property batchNo As Integer
        Public Property voucherNo As Integer
        Public Property voucherType As Integer
        Public Property text As String
        Public Property debitAccountNo As Integer
        Public Property debitTaxCode As Integer
        Public Property creditAccountNo As Integer
        Public Property creditTaxCode As Integer
        Public Property amountDomestic As Decimal
        ''' <summary>
        ''' voucherDate, valueDate and dueDate are Integers rather than Date values, while
        ''' amountDomestic is Decimal.
        ''' </summary>
        Public Property voucherDate As Integer
        Public Property valueDate As Integer
        Public Property invoiceNo As String
        Public Property cid As String
        Public Property crossReference As String
        Public Property dueDate As Integer
        Public Property orgUnit1 As Integer
        Public Property orgUnit2 As Integer
        Public Property orgUnit6 As Integer
    End Class

    Public Class Associate
        ''' <summary>
        ''' customerNo is a Long, wider than the Integer account numbers on Voucher, and companyNo
        ''' is text.
        ''' </summary>
        Public Property customerNo As Long
        Public Property name As String
        Public Property companyNo As String
        Public Property addressLine1 As String
        Public Property addressLine2 As String
        Public Property postCode As String
        Public Property postalArea As String
        Public Property phone As String
        Public Property mobilePhone As String
        Public Property emailAddress As String
    End Class

End Class

End Class
