' Holds one customer's open invoices for a given print date and keeps them sorted, as invoices are
' added or changed, into those to remind now, those not ready, and those past due, with totals
' computed on each read. CustomerReminders builds these subsets in its list-change handler, so
' invoices have to be added through Invoices for the subsets to fill. LogReminders records one
' sent reminder letter with its invoice amounts. Save writes a header row and its invoice rows in
' one transaction. GetReminders reads them back by joining the two tables and grouping rows per
' header.
Option Explicit On
Imports PELLANOR
Imports System.ComponentModel
Imports System.Data.SqlClient

<ALTALIOClassAttribute("Customer.CustomerNo,Customer.Name,Balance,AmountDue,ReadyToSendCount,ReadyToSendAmount,LevelOfReminders,ReadyToSend,Customer.ReminderEmail,MaxDue,FloatingCreditNote", "Customer.Name", "Kundepost", "Kundeposter")>
Public Class CustomerReminders
    Inherits ObjectBase

#Region " Declarations "
    ''' <summary>
    ''' The cut-off for readiness: an invoice is ready once its next reminder date and any
    ''' postponement fall on or before this date.
    ''' </summary>
    Private mPrintDate As Date
    ''' <summary>
    ''' Source list whose ListChanged event drives the three subset lists below.
    ''' </summary>
    Private mInvoices As SmartList(Of Invoice)
    Private mReadyToSend As SmartList(Of Invoice)
    Private mNotReadyToSend As SmartList(Of Invoice)
    Private mInvoicesPastDue As SmartList(Of Invoice)
#End Region

    Public Sub New(ByVal printDate As Date)
        MyBase.New()
        mPrintDate = printDate
    End Sub

#Region " Properties "
    <ALTALIOAttribute(PropertyType.ObjectType, "", 70, "Kunde", True)>
    Public ReadOnly Property Customer() As Customer
        Get
            ' The customer comes from the first invoice; with no invoices a new, empty Customer is
            ' returned on each read and is not stored.
            If Invoices.Count > 0 Then
                Return Invoices(0).Customer
            End If
            Return New Customer()
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.Standard, "n", 70, "Saldo")>
    Public ReadOnly Property Balance() As Decimal
        Get
            Dim iBalance As Decimal
            For Each i As Invoice In Invoices
                iBalance += i.UnpaidAmount
            Next
            Return iBalance
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.Standard, "n", 70, "Forfalt")>
    Public ReadOnly Property AmountDue() As Decimal
        Get
            Dim iBalance As Decimal
            For Each inv As Invoice In mInvoices
                ' Overdue is measured against today's date rather than mPrintDate: a due date of
                ' yesterday counts, one of today does not.
                If inv.FirstOrder.DueDate < Now.Date Then iBalance += inv.UnpaidAmount
            Next
            Return iBalance
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.Standard, "", 70, "Maks dager")>
    Public ReadOnly Property MaxDue() As Integer
        Get
            Dim daysPastDue As Integer = 0
            For Each i As Invoice In mInvoices
                If i.UnpaidAmount > 0 Then
                    Dim daysOverdue As Integer
                    ' Whole days from the due date to today. Example: due ten days ago gives 10; a
                    ' due date still ahead gives a negative number, which never beats the starting
                    ' 0, so the result stays 0 when nothing unpaid is overdue.
                    daysOverdue = CInt(DateAndTime.Now.Date.Subtract(i.FirstOrder.DueDate.Value.Date).TotalDays)
                    If daysOverdue > daysPastDue Then daysPastDue = daysOverdue
                End If
            Next
            Return daysPastDue
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.Standard, "", 70, "Løs kreditpost")>
    Public ReadOnly Property FloatingCreditNote() As Boolean
        Get
            For Each i As Invoice In mInvoices
                If i.UnpaidAmount < 0 Then Return True
            Next
            Return False
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.ObjectList, "", 100, "Fakturaer", True, True, True)>
    Public ReadOnly Property Invoices() As SmartList(Of Invoice)
        Get
            ' Created on first access, and the handler is attached only here, once, so the subsets
            ' follow every later addition or change.
            If mInvoices Is Nothing Then
                mInvoices = New SmartList(Of Invoice)
                AddHandler mInvoices.ListChanged, AddressOf InvoicesChanged
            End If
            Return mInvoices
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.ObjectList, "", 100, "Sendes nå", True, True, True)>
    Public ReadOnly Property ReadyToSend() As SmartList(Of Invoice)
        Get
            ' Created lazily; InvoicesChanged adds and removes its items.
            If mReadyToSend Is Nothing Then mReadyToSend = New SmartList(Of Invoice)
            Return mReadyToSend
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.ObjectList, "", 100, "Ikke klare", True, True, True)>
    Public ReadOnly Property NotReadyToSend() As SmartList(Of Invoice)
        Get
            If mNotReadyToSend Is Nothing Then mNotReadyToSend = New SmartList(Of Invoice)
            Return mNotReadyToSend
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.ObjectList, "", 100, "Forfalte poster", True, True, True)>
    Public ReadOnly Property InvoicesPastDue() As SmartList(Of Invoice)
        Get
            If mInvoicesPastDue Is Nothing Then mInvoicesPastDue = New SmartList(Of Invoice)
            Return mInvoicesPastDue
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.Standard, "n0", 70, "Antall transer")>
    Public ReadOnly Property InvoicesCount() As Integer
        Get
            Return Invoices.Count
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.Standard, "n0", 70, "Antall sendes nå")>
    Public ReadOnly Property ReadyToSendCount() As Integer
        Get
            Return ReadyToSend.Count
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.Standard, "n", 70, "Beløp sendes nå")>
    Public ReadOnly Property ReadyToSendAmount() As Decimal
        Get
            Dim iBalance As Decimal
            For Each i As Invoice In ReadyToSend
                iBalance += i.UnpaidAmount
            Next
            Return iBalance
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.Standard, "", 70, "Purrenivåer sendes nå")>
    Public ReadOnly Property LevelOfReminders() As String
        Get
            Dim al As New List(Of String)
            For Each i As Invoice In ReadyToSend
                ' Each distinct next-reminder value appears once: -1, -2 and -3 become I, B and N,
                ' other values their number as text. The list is sorted as strings, so ready
                ' invoices at levels 2, -1, 2 and 1 give "1,2,I", and "10" would sort before "2".
                Dim nextReminder As Integer = i.GetNextReminder()
                Select Case nextReminder
                    Case -1
                        If Not al.Contains("I") Then al.Add("I")
                    Case -2
                        If Not al.Contains("B") Then al.Add("B")
                    Case -3
                        If Not al.Contains("N") Then al.Add("N")
                    Case Else
                        If Not al.Contains(CStr(nextReminder)) Then al.Add(CStr(nextReminder))
                End Select
            Next
            al.Sort()
            Return Join(al.ToArray, ",")
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.Standard, "", 100, "Utskriftsdato")>
    Public ReadOnly Property PrintDate() As DateTime
        Get
            Return mPrintDate
        End Get
    End Property
#End Region

#Region " Event handling "
    Private Sub InvoicesChanged(ByVal sender As Object, ByVal e As ListChangedEventArgs)
        ' Only additions and item changes reclassify an invoice; other change kinds, such as
        ' deletions, leave the subsets as they are but still raise the property change at the end.
        If e.ListChangedType = ListChangedType.ItemChanged OrElse e.ListChangedType = ListChangedType.ItemAdded Then
            Dim i As Invoice = mInvoices(e.NewIndex)
            ' Ready needs all of these: not reconciled, next reminder above -4, something still
            ' unpaid, a next reminder date on or before the print date, and either no postponement
            ' or one ending on or before the print date. Example: print date day 10, reminder date
            ' day 8, postponed to day 12 gives not ready.
            If i.Status = Invoice.PostStatusType.NotReconciled AndAlso
                       i.GetNextReminder > -4 AndAlso
                       i.UnpaidAmount > 0 AndAlso
                       (i.NextReminderDate.Date <= mPrintDate) AndAlso
                       (Not i.PostponedUntil.HasValue OrElse i.PostponedUntil.Value.Date <= mPrintDate) Then
                ' After each evaluation the invoice is in one of ReadyToSend and NotReadyToSend.
                ' The Contains checks keep a re-evaluated invoice from being added twice.
                If NotReadyToSend.Contains(i) Then NotReadyToSend.Remove(i)
                If Not ReadyToSend.Contains(i) Then ReadyToSend.Add(i)
            Else
                If ReadyToSend.Contains(i) Then ReadyToSend.Remove(i)
                If Not NotReadyToSend.Contains(i) Then NotReadyToSend.Add(i)
            End If
            ' Past-due membership is separate from readiness and uses today's date, so an invoice
            ' can be both not ready and past due.
            If i.FirstOrder.DueDate < Now.Date Then
                If Not InvoicesPastDue.Contains(i) Then InvoicesPastDue.Add(i)
            Else
                If InvoicesPastDue.Contains(i) Then InvoicesPastDue.Remove(i)
            End If
            ' Events without a property descriptor, or reported against ObjectState or IsChanged,
            ' do not call AcceptChanges. Other property edits on a valid invoice are accepted
            ' right away.
            If e.PropertyDescriptor IsNot Nothing AndAlso
               e.PropertyDescriptor.Name <> "ObjectState" AndAlso e.PropertyDescriptor.Name <> "IsChanged" Then
                If i.IsValid Then i.AcceptChanges()
            End If
        End If
        ' By the usual data-binding convention, an empty property name signals that all properties
        ' may have changed. The totals here are computed on read, so this refreshes them.
        MyBase.OnPropertyChange(String.Empty)
    End Sub
#End Region

#Region " Database operations "
    Protected Overrides Sub ClearMe()
    End Sub
    Protected Overrides Sub DeleteMe()
    End Sub
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlDataReader, ByVal filter As String, ByVal closeReader As Boolean) As Boolean
    End Function
    Protected Overrides Sub InitMe()
    End Sub
    Protected Overrides Sub SaveMe()
    End Sub
#End Region

End Class

<ALTALIOClassAttribute("PrintDate,ReminderName,Customer.CustomerNo,Customer.Name", "PrintDate", "Purring", "Purringer")>
Public Class LogReminders

#Region " Declarations "
    Private mCustomer As Customer
    Private mPrintDate As Date
    Private mReminderNo As Integer
    Private mCustomerId As Integer
    ''' <summary>
    ''' Each item becomes one LogReminderInvoices row when Save runs; GetReminders fills it from
    ''' those rows.
    ''' </summary>
    Private mInvoices As New SmartList(Of LogReminderInvoice)
#End Region

    Public Sub New(ByVal printDate As Date, ByVal reminderNo As Integer, ByVal customerId As Integer)
        MyBase.New()
        mPrintDate = printDate
        mReminderNo = reminderNo
        mCustomerId = customerId
    End Sub

#Region " Properties "
    <ALTALIOAttribute(PropertyType.Standard, "g", 100, "Skrevetdato")>
    Public ReadOnly Property PrintDate() As Date
        Get
            Return mPrintDate
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.Standard, "", 50, "Purrenivå")>
    Public ReadOnly Property ReminderNo() As Integer
        Get
            Return mReminderNo
        End Get
    End Property
    Public ReadOnly Property CustomerId() As Integer
        Get
            Return mCustomerId
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.ObjectType, "", 100, "Kunde")>
    Public ReadOnly Property Customer() As Customer
        Get
            ' The customer is loaded from the stored id on first access and kept for later reads.
            If mCustomer Is Nothing Then mCustomer = New Customer(mCustomerId)
            Return mCustomer
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.ObjectList, "", 100, "Fakturaer")>
    Public ReadOnly Property Invoices() As SmartList(Of LogReminderInvoice)
        Get
            Return mInvoices
        End Get
    End Property
    <ALTALIOAttribute(PropertyType.Standard, "", 70, "Brevnavn")>
    Public ReadOnly Property ReminderName() As String
        Get
            ' The letter name is looked up from the reminder number on every read.
            Return SetupReminders.GetName(mReminderNo)
        End Get
    End Property
#End Region

#Region " Database operations "
    Public Sub Save()
        Using sqlCon As New SqlClient.SqlConnection(Database.CurrentDatabase)
            sqlCon.Open()
            ' The header and invoice rows share this transaction, so either all of them are
            ' written or, on an exception, none are.
            Dim sqlTrn As SqlTransaction = sqlCon.BeginTransaction
            Dim sqlCmd As New SqlCommand("insert into LogReminders (PrintDate,ReminderNo,CustomerId) output inserted.LogReminderId values (@PrintDate,@ReminderNo,@CustomerId)", sqlCon, sqlTrn)
            sqlCmd.Parameters.AddWithValue("PrintDate", mPrintDate)
            sqlCmd.Parameters.AddWithValue("ReminderNo", mReminderNo)
            sqlCmd.Parameters.AddWithValue("CustomerId", mCustomerId)
            Try
                ' ExecuteScalar returns the new LogReminderId from the OUTPUT clause. It is bound
                ' as a parameter so every invoice row points to this header.
                sqlCmd.Parameters.AddWithValue("LogReminderId", sqlCmd.ExecuteScalar)
                sqlCmd.Parameters.Add("InvoiceId", SqlDbType.Int)
                sqlCmd.Parameters.Add("Amount", SqlDbType.Decimal)
                ' The same command is reused. The header parameters stay attached but this insert
                ' does not use them; only InvoiceId and Amount change per row.
                sqlCmd.CommandText = "Insert into LogReminderInvoices (LogReminderId,InvoiceId,Amount) values (@LogReminderId,@InvoiceId,@Amount)"
                For Each li As LogReminderInvoice In mInvoices
                    sqlCmd.Parameters("Amount").Value = li.Amount
                    sqlCmd.Parameters("InvoiceId").Value = li.InvoiceId
                    sqlCmd.ExecuteNonQuery()
                Next
                sqlTrn.Commit()
            Catch ex As Exception
                ' Rolling back also removes the header row, so a failed invoice insert leaves no
                ' partial log.
                sqlTrn.Rollback()
            End Try
            sqlCon.Close()
        End Using
    End Sub
    Public Shared Function GetReminders() As List(Of LogReminders)
        Dim res As New List(Of LogReminders)
        Using sqlCon As New SqlClient.SqlConnection(Database.CurrentDatabase)
            sqlCon.Open()
            ' Because of the inner join, a header with no invoice rows is not returned.
            Dim sqlCmd As New SqlClient.SqlCommand("Select LogReminders.LogReminderId,PrintDate,ReminderNo,CustomerId,InvoiceId,Amount from LogReminders inner join LogReminderInvoices on LogReminders.LogReminderId=LogReminderInvoices.LogReminderId", sqlCon)
            Dim sqlRdr As SqlClient.SqlDataReader = sqlCmd.ExecuteReader
            ' Starting at -1 makes the first row open a new LogReminders.
            Dim lastLogReminderId As Integer = -1
            Dim lr As LogReminders = Nothing
            While sqlRdr.Read
                ' A change of id starts a new object, and consecutive rows with the same id add
                ' invoices to it. Example: ids 7, 7, 9 give two objects, the first with two
                ' invoices.
                If lastLogReminderId <> sqlRdr.GetInt32(0) Then
                    lr = New LogReminders(sqlRdr.GetDateTime(1), sqlRdr.GetInt32(2), sqlRdr.GetInt32(3))
                    res.Add(lr)
                    lastLogReminderId = sqlRdr.GetInt32(0)
                End If
                lr.Invoices.Add(New LogReminderInvoice(sqlRdr.GetInt32(4), sqlRdr.GetDecimal(5)))
            End While
            sqlCon.Close()
        End Using
        Return res
    End Function
#End Region

End Class
