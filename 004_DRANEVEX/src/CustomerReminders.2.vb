' Groups one customer's invoices for a reminder run at a fixed print date and exposes totals for
' list display. Invoices go into the lazily created Invoices list. Its ListChanged handler sorts
' each added or changed invoice into ReadyToSend or NotReadyToSend, and adds it to or removes it
' from InvoicesPastDue. Those three lists are therefore derived state, kept in step by the
' handler. The summary properties recompute on every read by looping over the lists. Readiness is
' judged against the print date given to the constructor, while overdue checks use today's date.
Imports System.ComponentModel
Imports PELLANOR

<PELLANOR.ALTALIOClass("Customer.CustomerNo,Customer.Name,Balance,AmountDue,ReadyToSendCount,ReadyToSendAmount,LevelOfReminders,ReadyToSend,Customer.ReminderEmail,MaxDue,FloatingCreditNote", "Customer.Name", "Kundepost", "Kundeposter")> _
Public Class CustomerReminders
    Inherits PELLANOR.ObjectBase

    ''' <summary>
    ''' Kunden til postene
    ''' </summary>
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.Object, ColumnPos:=70, Caption:="Kunde", Link:=True)> _
    Public ReadOnly Property Customer As Customer
        Get
            ' The customer is read from the first invoice. With no invoices a new empty Customer
            ' is returned, so each read gives a different instance.
            If Invoices.Count > 0 Then
                Return Invoices(0).Customer
            End If
            Return New Customer
        End Get
    End Property

    ''' <summary>
    ''' Utestående på kunden
    ''' </summary>
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, Format:="n", Caption:="Saldo", ColumnPos:=70)> _
    Public ReadOnly Property Balance As Decimal
        Get
            ' Negative unpaid amounts (credit notes) are included and lower the balance, e.g. 500
            ' and -200 give 300.
            Balance = 0
            For Each mInvoice As Invoice In Invoices
                Balance += mInvoice.UnpaidAmount
            Next
        End Get
    End Property

    ''' <summary>
    ''' Forfalte poster 
    ''' </summary>
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, Format:="n", Caption:="Forfalt", ColumnPos:=70)> _
    Public ReadOnly Property AmountDue As Decimal
        Get
            AmountDue = 0
            For Each mInvoice As Invoice In mInvoices
                ' DueDate is nullable. Comparing Nothing gives Nothing, which If treats as False,
                ' so invoices without a due date are not counted. The cutoff is today, not the
                ' print date.
                Dim mDueDate As Date? = mInvoice.FirstOrder.DueDate
                If mDueDate < Now.Date Then
                    AmountDue += mInvoice.UnpaidAmount
                End If
            Next
            Return AmountDue
        End Get
    End Property

    ''' <summary>
    ''' Lengste forfalttid i dager
    ''' </summary>
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, ColumnPos:=70, Caption:="Maks dager")> _
    Public ReadOnly Property MaxDue As Integer
        Get
            MaxDue = 0
            For Each mInvoice As Invoice In mInvoices
                If mInvoice.UnpaidAmount > 0 Then
                    ' Whole days from the due date to today, e.g. a due date ten days back gives
                    ' 10. A future due date gives a negative count, which never beats the starting
                    ' 0. Only invoices with a positive unpaid amount are considered.
                    Dim mDaysDue As Integer = CInt((Now.Date - mInvoice.FirstOrder.DueDate.Value.Date).TotalDays)
                    If mDaysDue > MaxDue Then
                        MaxDue = mDaysDue
                    End If
                End If
            Next
        End Get
    End Property


    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, ColumnPos:=70, Caption:="Løs kreditpost")> _
    Public ReadOnly Property FloatingCreditNote As Boolean
        Get
            ' Stops at the first invoice with a negative unpaid amount, meaning the customer holds
            ' a credit that has not been matched.
            For Each mInvoice As Invoice In mInvoices
                If mInvoice.UnpaidAmount < 0 Then
                    Return True
                End If
            Next
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Fixed at construction and used by InvoicesChanged as the cutoff for reminder and
    ''' postponement dates.
    ''' </summary>
    Private mPrintDate As Date
    Private mInvoices As SmartList(Of Invoice)
    Private mReadyToSend As SmartList(Of Invoice)
    Private mNotReadyToSend As SmartList(Of Invoice)
    Private mInvoicesPastDue As SmartList(Of Invoice)


    Public Sub New(ByVal printDate As Date)
        mPrintDate = printDate
    End Sub

    ''' <summary>
    ''' Invoices
    ''' </summary>
    ''' <returns>Invoices of customer</returns>
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.ArrayListView, ColumnPos:=100, Caption:="Fakturaer", EditControl:=True, Link:=True, UseValue:=True)> _
    Public ReadOnly Property Invoices() As SmartList(Of Invoice)
        Get
            ' The ListChanged handler is attached only here, when the list is first created.
            ' Invoices must be added through this list for the derived lists to be filled.
            If mInvoices Is Nothing Then
                mInvoices = New SmartList(Of Invoice)
                AddHandler mInvoices.ListChanged, AddressOf InvoicesChanged
            End If
            Return mInvoices
        End Get
    End Property

    ''' <summary>
    ''' Poster som skal purres nå
    ''' </summary>
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.ArrayListView, ColumnPos:=100, Caption:="Sendes nå", EditControl:=True, Link:=True, UseValue:=True)> _
    Public ReadOnly Property ReadyToSend() As SmartList(Of Invoice)
        Get
            ' Filled and emptied by InvoicesChanged. Adding to it directly bypasses the readiness
            ' rules.
            If ReferenceEquals(mReadyToSend, Nothing) Then
                mReadyToSend = New SmartList(Of Invoice)
            End If
            Return mReadyToSend
        End Get
    End Property

    ''' <summary>
    ''' Poster som ikke sendes ennå
    ''' </summary>
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.ArrayListView, ColumnPos:=100, Caption:="Ikke klare", EditControl:=True, Link:=True, UseValue:=True)> _
    Public ReadOnly Property NotReadyToSend() As SmartList(Of Invoice)
        Get
            If ReferenceEquals(mNotReadyToSend, Nothing) Then
                mNotReadyToSend = New SmartList(Of Invoice)
            End If
            Return mNotReadyToSend
        End Get
    End Property

    ''' <summary>
    ''' Poster som er forfalt
    ''' </summary>
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.ArrayListView, ColumnPos:=100, Caption:="Forfalte poster", EditControl:=True, Link:=True, UseValue:=True)> _
    Public ReadOnly Property InvoicesPastDue() As SmartList(Of Invoice)
        Get
            If ReferenceEquals(mInvoicesPastDue, Nothing) Then
                mInvoicesPastDue = New SmartList(Of Invoice)
            End If
            Return mInvoicesPastDue
        End Get
    End Property


    ''' <summary>
    ''' Antall transer
    ''' </summary>
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, Format:="n0", Caption:="Antall transer", ColumnPos:=70)> _
    Public ReadOnly Property InvoicesCount As Integer
        Get
            InvoicesCount = Invoices.Count
        End Get
    End Property

    ''' <summary>
    ''' Antall som sendes nå
    ''' </summary>
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, Format:="n0", Caption:="Antall sendes nå", ColumnPos:=70)> _
    Public ReadOnly Property ReadyToSendCount As Integer
        Get
            ReadyToSendCount = ReadyToSend.Count
        End Get
    End Property

    ''' <summary>
    ''' Sum av purreposter som sendes nå
    ''' </summary>
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, Format:="n", Caption:="Beløp sendes nå", ColumnPos:=70)> _
    Public ReadOnly Property ReadyToSendAmount As Decimal
        Get
            ReadyToSendAmount = 0
            ' Sums only invoices currently sorted as ready, so the value changes as
            ' InvoicesChanged moves invoices between lists.
            For Each mInvoice As Invoice In ReadyToSend
                ReadyToSendAmount += mInvoice.UnpaidAmount
            Next
        End Get
    End Property

    ''' <summary>
    ''' Purrenivåer som sendes nå
    ''' </summary>
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, Caption:="Purrenivåer sendes nå", ColumnPos:=70)> _
    Public ReadOnly Property LevelOfReminders As String
        Get
            Dim mLevelOfReminders As New List(Of String)
            For Each mInvoice As Invoice In ReadyToSend
                ' Collects distinct level codes. Inkassosak, Betalt and Kreditert become the
                ' letters I, B and N, and other levels their number as text. The sort is by
                ' string, so "10" comes before "2"; next levels 2, 1 and Inkassosak give "1,2,I".
                Dim mNextReminder As Integer = mInvoice.GetNextReminder()
                Select Case mNextReminder
                    Case Invoice.eVismaPurrenivaa.Inkassosak
                        If Not mLevelOfReminders.Contains("I") Then
                            mLevelOfReminders.Add("I")
                        End If
                    Case Invoice.eVismaPurrenivaa.Betalt
                        If Not mLevelOfReminders.Contains("B") Then
                            mLevelOfReminders.Add("B")
                        End If
                    Case Invoice.eVismaPurrenivaa.Kreditert
                        If Not mLevelOfReminders.Contains("N") Then
                            mLevelOfReminders.Add("N")
                        End If
                    Case Else
                        If Not mLevelOfReminders.Contains(CStr(mNextReminder)) Then
                            mLevelOfReminders.Add(CStr(mNextReminder))
                        End If
                End Select
            Next
            mLevelOfReminders.Sort()
            Return Join(mLevelOfReminders.ToArray, ",")
        End Get
    End Property

    ''' <summary>
    ''' Utskriftsdato
    ''' </summary>
    <PELLANOR.ALTALIOAttribute(PELLANOR.PropertyType.String, ColumnPos:=100, Caption:="Utskriftsdato")> _
    Public ReadOnly Property PrintDate() As Date
        Get
            Return mPrintDate
        End Get
    End Property

    Private Sub InvoicesChanged(ByVal sender As Object, ByVal e As ListChangedEventArgs)
        ' Only ItemChanged and ItemAdded re-sort an invoice. Other change types leave the derived
        ' lists as they are and go straight to the property notification.
        If e.ListChangedType = ListChangedType.ItemChanged OrElse e.ListChangedType = ListChangedType.ItemAdded Then
            ' NewIndex is the position of the added or changed invoice in mInvoices.
            Dim mInvoice As Invoice = mInvoices.Item(e.NewIndex)
            Dim mIsReady As Boolean = False

            ' An invoice is ready when it is sent, has a next reminder level above -4 and is still
            ' owed. Its next reminder date must be on or before the print date, and it must not be
            ' postponed past that date. With a print date of the 15th, a reminder date of the 14th
            ' and a postponement to the 20th, the invoice is not ready.
            If mInvoice.Status = Invoice.eStatus.Sendt AndAlso mInvoice.GetNextReminder > -4 AndAlso mInvoice.UnpaidAmount > 0 Then
                If mInvoice.NextReminderDate.Date <= mPrintDate AndAlso (mInvoice.PostponedUntil Is Nothing OrElse mInvoice.PostponedUntil.Value.Date <= mPrintDate) Then
                    ' The Contains checks keep an invoice in only one of the two lists, and
                    ' repeated change events add no duplicates.
                    If NotReadyToSend.Contains(mInvoice) Then
                        NotReadyToSend.Remove(mInvoice)
                    End If
                    If Not ReadyToSend.Contains(mInvoice) Then
                        ReadyToSend.Add(mInvoice)
                    End If
                    mIsReady = True
                End If
            End If
            If Not mIsReady Then
                If ReadyToSend.Contains(mInvoice) Then
                    ReadyToSend.Remove(mInvoice)
                End If
                If Not NotReadyToSend.Contains(mInvoice) Then
                    NotReadyToSend.Add(mInvoice)
                End If
            End If

            'Forfalte poster
            If mInvoice.FirstOrder.DueDate < Now.Date Then
                ' Overdue status uses today rather than the print date. A due date of Nothing
                ' compares as not overdue, so such an invoice is removed from or kept out of this
                ' list.
                If Not InvoicesPastDue.Contains(mInvoice) Then
                    InvoicesPastDue.Add(mInvoice)
                End If
            Else
                If InvoicesPastDue.Contains(mInvoice) Then
                    InvoicesPastDue.Remove(mInvoice)
                End If
            End If

            ' Accepts changes on a valid invoice only when the event names a real property.
            ' Notifications about ObjectState and IsChanged, and events with no property
            ' descriptor, are skipped.
            If Not e.PropertyDescriptor Is Nothing AndAlso e.PropertyDescriptor.Name <> "ObjectState" AndAlso e.PropertyDescriptor.Name <> "IsChanged" AndAlso mInvoice.IsValid Then
                mInvoice.AcceptChanges()
            End If
        End If

        ' An empty property name signals that every property may have changed, so bound views
        ' refresh all the totals after any list change.
        OnPropertyChange(String.Empty)
    End Sub

#Region " Private Methods "


    ''' <summary>
    ''' The persistence overrides do nothing and FetchMe returns False, so this object is only
    ''' assembled in memory and is never loaded or saved itself.
    ''' </summary>
    Protected Overrides Sub ClearMe()
    End Sub

    Protected Overrides Sub DeleteMe()
    End Sub


    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, ByVal filter As String, ByVal closeReader As Boolean) As Boolean
        Return False
    End Function

    Protected Overrides Sub InitMe()
    End Sub

    Protected Overrides Sub SaveMe()
    End Sub


#End Region

End Class
