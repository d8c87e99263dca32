' Records which reminder letters were printed for which customer and which invoices each one
' covered, storing them in the LogReminders and LogReminderInvoices tables and reading them back
' grouped per log entry. LogReminders.Save writes one header row, takes its generated id and
' inserts one detail row per invoice, all in the same transaction. GetReminders reads the joined
' rows ordered by log id and starts a new LogReminders object whenever the id changes, so each
' object collects its own invoices. LogReminderInvoice loads its Invoice lazily and sorts by the
' due date of the invoice's first order. PrintHelper holds shared fonts and string formats and
' draws a company footer on a printed page, returning the y position just above it.
Imports System.Data.SqlClient
Imports PELLANOR

<ALTALIOClass("PrintDate,ReminderName,Customer.CustomerNo,Customer.Name", "PrintDate", "Purring", "Purringer")> _
Public Class LogReminders

    ''' <summary>
    ''' Cached customer, created on the first read of Customer and reused after that.
    ''' </summary>
    Private mCustomer As Customer
    Private mPrintDate As Date
    Private mReminderNo As Integer
    Private mCustomerId As Integer
    ''' <summary>
    ''' Filled by GetReminders or by the caller before Save, which writes one detail row per item.
    ''' </summary>
    Private mInvoices As New SmartList(Of LogReminderInvoice)

    Public Sub New(printDate As Date, reminderNo As Integer, customerId As Integer)
        mPrintDate = printDate
        mReminderNo = reminderNo
        mCustomerId = customerId
    End Sub

    <ALTALIOAttribute(PropertyType.Text, "g", 100, "Skrevetdato")> _
    Public ReadOnly Property PrintDate As Date
        Get
            Return mPrintDate
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Text, "", 50, "Purrenivå")> _
    Public ReadOnly Property ReminderNo As Integer
        Get
            Return mReminderNo
        End Get
    End Property

    Public ReadOnly Property CustomerId As Integer
        Get
            Return mCustomerId
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.AltalioObject, "", 100, "Kunde")> _
    Public ReadOnly Property Customer As Customer
        Get
            ' Built only once from the stored id, which cannot change after construction, so the
            ' cache stays valid.
            If mCustomer Is Nothing Then mCustomer = New Customer(mCustomerId)
            Return mCustomer
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.SmartList, "", 100, "Fakturaer")> _
    Public ReadOnly Property Invoices As SmartList(Of LogReminderInvoice)
        Get
            Return mInvoices
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Text, "", 70, "Brevnavn")> _
    Public ReadOnly Property ReminderName As String
        Get
            ' Looked up by level number on every read rather than stored.
            Return SetupReminders.GetName(mReminderNo)
        End Get
    End Property

    Public Sub Save()
        Using conn As New SqlConnection(Database.CurrentDatabase)
            Dim transaction As SqlTransaction
            Dim command As SqlCommand
            conn.Open()
            transaction = conn.BeginTransaction()
            ' The output clause makes ExecuteScalar return the identity key of the newly inserted
            ' header row.
            command = New SqlCommand("insert into LogReminders (PrintDate,ReminderNo,CustomerId) output inserted.LogReminderId values (@PrintDate,@ReminderNo,@CustomerId)", conn, transaction)
            command.Parameters.AddWithValue("PrintDate", mPrintDate)
            command.Parameters.AddWithValue("ReminderNo", mReminderNo)
            command.Parameters.AddWithValue("CustomerId", mCustomerId)
            Try
                ' The new id is stored as a parameter so that the same command, once its text is
                ' switched, can link every invoice row to this header.
                command.Parameters.AddWithValue("LogReminderId", command.ExecuteScalar())
                ' Typed parameters are added once, and only their values are replaced for each
                ' invoice in the loop.
                command.Parameters.Add("InvoiceId", SqlDbType.Int)
                command.Parameters.Add("Amount", SqlDbType.Decimal)
                command.CommandText = "Insert into LogReminderInvoices (LogReminderId,InvoiceId,Amount) values (@LogReminderId,@InvoiceId,@Amount)"
                For Each item In mInvoices
                    command.Parameters("Amount").Value = item.Amount
                    command.Parameters("InvoiceId").Value = item.InvoiceId
                    command.ExecuteNonQuery()
                Next
                ' Commits only after every invoice row is inserted. If any insert throws, the
                ' rollback also removes the header row, so no header is left without its invoices.
                transaction.Commit()
            Catch ex As Exception
                transaction.Rollback()
            End Try
            conn.Close()
        End Using
    End Sub

    Public Shared Function GetReminders() As List(Of LogReminders)
        Dim command As SqlCommand
        Dim reader As SqlDataReader
        Dim Reminder As LogReminders
        Dim ret As New List(Of LogReminders)
        Dim prevLogId As Integer

        Using conn As New SqlConnection(Database.CurrentDatabase)
            conn.Open()
            ' The inner join leaves out log entries that have no invoice rows. Ordering by id
            ' keeps the rows of one entry together, which the grouping below depends on.
            command = New SqlCommand("Select LogReminders.LogReminderId,PrintDate,ReminderNo,CustomerId,InvoiceId,Amount from LogReminders inner join LogReminderInvoices on LogReminders.LogReminderId=LogReminderInvoices.LogReminderId order by LogReminders.LogReminderId", conn)
            reader = command.ExecuteReader
            ' -1 acts as a sentinel, so the first row always starts a new object. For example, ids
            ' 5, 5, 7 give two objects, and the first one holds two invoices.
            prevLogId = -1
            While reader.Read
                If prevLogId <> reader.GetInt32(0) Then
                    Reminder = New LogReminders(reader.GetDateTime(1), reader.GetInt32(2), reader.GetInt32(3))
                    ret.Add(Reminder)
                    prevLogId = reader.GetInt32(0)
                End If
                ' Reminder is always set here, because the first row read never matches the
                ' sentinel.
                Reminder.Invoices.Add(New LogReminderInvoice(reader.GetInt32(4), reader.GetDecimal(5)))
            End While
            conn.Close()
        End Using
        Return ret
    End Function

End Class

<ALTALIOClass("Invoice.InvoiceNo,Amount", "Invoice.FirstOrder.DueDate", "Faktura", "Fakturaer")> _
Public Class LogReminderInvoice
    Implements IComparable(Of LogReminderInvoice)

    Private mInvoice As Invoice
    Private mInvoiceId As Integer
    Private mAmount As Decimal

    ''' <summary>
    ''' Leaves the id and amount at 0.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(invoiceId As Integer, amount As Decimal)
        mInvoiceId = invoiceId
        mAmount = amount
    End Sub

    Public ReadOnly Property InvoiceId As Integer
        Get
            Return mInvoiceId
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Text, "", 70, "Purrebeløp")> _
    Public ReadOnly Property Amount As Decimal
        Get
            Return mAmount
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.AltalioObject, "", 100, "Faktura")> _
    Public ReadOnly Property Invoice As Invoice
        Get
            ' Loads the invoice on first access and keeps it for later reads.
            If mInvoice Is Nothing Then mInvoice = New Invoice(mInvoiceId)
            Return mInvoice
        End Get
    End Property

    Public Function CompareTo(other As LogReminderInvoice) As Integer Implements IComparable(Of LogReminderInvoice).CompareTo
        ' Sorts by the due date of the first order, loading each Invoice on demand. Value is read
        ' without a check, so both dates must be present.
        Return Date.Compare(Me.Invoice.FirstOrder.DueDate.Value, other.Invoice.FirstOrder.DueDate.Value)
    End Function
End Class

Public Class PrintHelper
    Public Shared FrmBldFont As Font
    Public Shared FrmFont As Font

    Public Shared Center As StringFormat
    Public Shared Right As StringFormat

    ''' <summary>
    ''' Runs once, before any shared member is first used.
    ''' </summary>
    Shared Sub New()
        FrmFont = New Font("Calibri", 7.5, FontStyle.Regular)
        ' If Calibri is not installed, Font substitutes another family, so the name check detects
        ' this and falls back to a smaller Arial.
        If FrmFont.Name <> "Calibri" Then FrmFont = New Font("Arial", 6.5, FontStyle.Regular)

        FrmBldFont = New Font("Calibri", 7.5, FontStyle.Bold)
        If FrmBldFont.Name <> "Calibri" Then FrmBldFont = New Font("Arial", 6.5, FontStyle.Bold)

        Center = New StringFormat
        Center.Alignment = StringAlignment.Center
        ' Clears all format flags so only the alignment applies.
        Center.FormatFlags = 0

        Right = New StringFormat
        Right.Alignment = StringAlignment.Far
        Right.FormatFlags = 0
    End Sub

    Public Shared Function PrintCompanyInfoAtBottom(e As Drawing.Printing.PrintPageEventArgs, setup As Setup, Optional culture As Globalization.CultureInfo = Nothing) As Single
        If culture Is Nothing Then
            ' LCID 1044 is Norwegian Bokmål, used for the label texts when no culture is given.
            culture = Globalization.CultureInfo.GetCultureInfo(1044)
        End If
        Dim Top As Single
        Dim Left As Single
        Dim Right As Single
        Dim Y As Single
        Dim InfoText As String

        'Set defaults for top, left and right
        Top = e.PageSettings.PrintableArea.Height + e.Graphics.VisibleClipBounds.Top
        ' Caps the footer base at 10 units above the page bottom, using the same clip-top offset.
        If Top > e.PageBounds.Bottom + e.Graphics.VisibleClipBounds.Top - 10 Then
            Top = e.PageBounds.Bottom + e.Graphics.VisibleClipBounds.Top - 10
        End If

        'Decrease the y-value so that we got enough space for the rest of the texts
        Top -= FrmBldFont.GetHeight(e.Graphics) + FrmFont.GetHeight(e.Graphics) * 2

        ' Earlier, Top was lowered by one bold line and two regular lines. For example, heights of
        ' 12 and 10 raise it by 32 units.
        Left = e.Graphics.VisibleClipBounds.Left
        Right = Left + e.PageSettings.PrintableArea.Width
        Y = Top

        ' Draws a rule across the printable width, then the company name centred in a band one
        ' bold line high.
        e.Graphics.DrawLine(Pens.Black, Left, Y, Right, Y)
        e.Graphics.DrawString(setup.Name, PrintHelper.FrmBldFont, Brushes.Black, New RectangleF(Left, Y, Right - Left, PrintHelper.FrmBldFont.GetHeight(e.Graphics)), Center)
        Y += PrintHelper.FrmBldFont.GetHeight(e.Graphics)
        ' The first info line always starts with the mailing address. Visiting address, phone and
        ' fax are appended only when they are non-empty.
        InfoText = setup.MailingAddress + ", " + setup.MailingZip + " " + setup.MailingCity

        'If a visiting address is set, it is appended after the mailing address.
        If setup.VisitingAddress <> String.Empty Then
            InfoText += " - " + My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("VisitingAddress", culture) + ": " + setup.VisitingAddress + ", " + setup.VisitingZip + " " + setup.VisitingCity
        End If

        If setup.Telephone <> String.Empty Then
            InfoText += " - " + My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Phone", culture) + ": " + setup.Telephone
        End If

        If setup.Telefax <> String.Empty Then
            InfoText += " - " + My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("Fax", culture) + ": " + setup.Telefax
        End If

        e.Graphics.DrawString(InfoText, PrintHelper.FrmFont, Brushes.Black, New RectangleF(Left, Y, Right - Left, Y), Center)
        Y += PrintHelper.FrmFont.GetHeight(e.Graphics)
        ' Reset so the second line is built from scratch.
        InfoText = ""

        If setup.CompanyEmail <> String.Empty Then
            InfoText &= setup.CompanyEmail
        End If
        If setup.CompanyWeb <> String.Empty Then
            ' The separator is added only when earlier text exists, so the line never starts with
            ' a dash. For example, with no e-mail but a web address set, the line begins with the
            ' web address.
            InfoText &= If(String.IsNullOrEmpty(InfoText), "", " - ") & setup.CompanyWeb
        End If

        If setup.CompanyNo <> String.Empty Then
            InfoText &= If(String.IsNullOrEmpty(InfoText), "", " - ") & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("CompanyNo", culture) & ": " & setup.CompanyNo
        End If

        If setup.IBAN <> String.Empty Then
            InfoText &= If(String.IsNullOrEmpty(InfoText), "", " - ") & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("IBAN", culture) & ": " & setup.IBAN
        End If

        If setup.BIC <> String.Empty Then
            InfoText &= If(String.IsNullOrEmpty(InfoText), "", " - ") & My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("BIC", culture) & ": " & setup.BIC
        End If

        e.Graphics.DrawString(InfoText, PrintHelper.FrmFont, Brushes.Black, New RectangleF(Left, Y, Right - Left, Y), Center)

        ' Returns a point two units above the rule line, so callers can keep page content clear of
        ' the footer.
        Return Top - 2
    End Function

End Class
