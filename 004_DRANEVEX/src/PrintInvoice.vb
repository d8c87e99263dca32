' Prints copies of already invoiced orders and gathers problems as messages instead of stopping.
' PrintCopy walks the caller's orders, reports those without an invoice number, and for each
' remaining order fills mOrders with either the whole group invoice or that single order. It then
' calls InitInvoiceForPrint and PrintCopies, which both work on this shared mOrders. The
' printer comes from the Printer property if set, otherwise from the printing settings. Fonts and
' text alignments are built when the object is created and are reused for every invoice.
Imports System.Collections.Generic
Imports System.Web
Imports EHF.Invoice.Norway.Common


Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Windows.Forms

Partial Public Class PrintInvoice


#Region "Declarations"


    Dim mMessage As String
    ''' <summary>
    ''' Cleared at the start of each PrintCopy call. It is exposed both as one joined string
    ''' (Errors) and as the list itself (ErrorList).
    ''' </summary>
    Dim mErrors As New List(Of String)
    ''' <summary>
    ''' Starts at -1 until a value is set through IncludeTreshold.
    ''' </summary>
    Dim mIncludeTreshold As Decimal = -1
    Dim mSubscriptionOrder As Order
    ''' <summary>
    ''' Holds the orders of the invoice being printed. PrintCopy replaces it for a group
    ''' invoice, or clears it and refills it with one order.
    ''' </summary>
    Dim mOrders As New List(Of Order)


    Dim mSetup As New Setup
    Dim mSetupFactoring As New SetupFactoring
    ''' <summary>
    ''' When this is Nothing or empty, PrintCopy picks a printer from the settings instead.
    ''' </summary>
    Dim mPrinter As String
    Dim mSetupPrinting As New SetupPrinting
    Property EHFInvoicesCount As Integer
    Property EHFInvoicesPath As String
#Region "Printing docs"


    Dim mCurrentLine As Integer
    ''' <summary>
    ''' Defaults to the moment this object was created, until InvoiceDate is set.
    ''' </summary>
    Dim mInvoiceDate As Date = Now
    Dim mLastHeaderOrderId As Integer
    Dim mInfoHeaderOrderId As Integer
    Dim mMultipleCustomers As Boolean
    Dim mAllLinesHidden As Boolean

    Dim mSubTotal, mNetAmount, mVatAmount As Decimal
    Dim mLastCustomerId As Integer

    Dim mCurrentOrder As Integer
    Dim mManualDueDate As Boolean
    Dim mVatSpecification As New SortedList(Of Decimal, VatSpecification)
    Dim mInvoiceFeeAmount As Decimal
    Dim mAmount As Decimal
    Dim mPageCount As Integer


#End Region


#End Region

#Region "Fonts"




    Dim StdFont As Font = PrintOrderDocument.GetFont("Calibri", 11, FontStyle.Regular, "Arial", 10)
    Dim BldFont As Font = PrintOrderDocument.GetFont("Calibri", 11, FontStyle.Bold, "Arial", 10)

    Dim LrgFont As Font = PrintOrderDocument.GetFont("Calibri", 13, FontStyle.Regular, "Arial", 12)
    Dim LrgBldFont As Font = PrintOrderDocument.GetFont("Calibri", 13, FontStyle.Bold, "Arial", 12)
    Dim SmlFont As Font = PrintOrderDocument.GetFont("Calibri", 9, FontStyle.Regular, "Arial", 8)
    Dim FrmFont As Font = PrintOrderDocument.GetFont("Calibri", 7.5, FontStyle.Regular, "Arial", 6.5)
    Dim FrmBldFont As Font = PrintOrderDocument.GetFont("Calibri", 7.5, FontStyle.Bold, "Arial", 6.5)
    Dim OcrFont As Font = PrintOrderDocument.GetFont("Courier New", 12, FontStyle.Regular, "Arial", 12)
    ''' <summary>
    ''' Field initializers run in declaration order, so mSetupPrinting already exists here.
    ''' InfoFont is 80% of this size, so a line font size of 10 gives 8.
    ''' </summary>
    Dim LineFont As Font = PrintOrderDocument.GetFont("Calibri", mSetupPrinting.InvoiceLineFontSize, FontStyle.Regular, "Arial", mSetupPrinting.InvoiceLineFontSize)
    Dim InfoFont As Font = PrintOrderDocument.GetFont("Calibri", mSetupPrinting.InvoiceLineFontSize * 0.8, FontStyle.Regular, "Arial", mSetupPrinting.InvoiceLineFontSize * 0.8)
    ''' <summary>
    ''' Right is created here. Center and Ellipsis stay Nothing until the constructor creates
    ''' them.
    ''' </summary>
    Dim Right As New StringFormat, Ellipsis As StringFormat, Center As StringFormat
    Dim mOrderLinePosition As Integer
    Dim mOrderLinePositionCounter As Integer
#End Region

#Region "Events"


    Public Event VerifyPrint As EventHandler(Of InvoiceToVerifyEventArgs)

    Public Event StatusChanged As StatusChangedEventHandler

#End Region

#Region "Layout"


    Dim mCulture As System.Globalization.CultureInfo

    Dim mArticleNoWidth, mArticleNoPos As Single
    Dim mDescriptionWidth, mDescriptionPos As Single
    Dim mCountWidth, mCountPos As Single
    Dim mUnitWidth, mUnitPos As Single
    Dim mPriceWidth, mPricePos As Single
    Dim mPriceText As String
    Dim mDiscountWidth, mDiscountPos As Single
    Dim mAmountWidth, mAmountPos As Single
    Dim mAmountText As String
    Dim mSerialNoTextWidth As Single
    Dim mVatPos As Single
    Dim mVatWidth As Single
    Dim mOfferPriceMarked As Boolean

#End Region

#Region "Properties"

    Public ReadOnly Property Errors As String
        Get
            If mErrors.Count > 0 Then
                ' Two messages come back as two lines separated by CR LF.
                Return Join(mErrors.ToArray(), vbCrLf)
            Else
                Return String.Empty
            End If
        End Get
    End Property

    Public ReadOnly Property ErrorList As List(Of String)
        Get
            ' Returns the list itself, not a copy, so the next PrintCopy call also empties
            ' what callers hold.
            Return mErrors
        End Get
    End Property

    Public Property InvoiceDate As Date
        Get
            Return mInvoiceDate
        End Get
        Set(value As Date)
            mInvoiceDate = value
        End Set
    End Property

    Public Property IncludeTreshold As Decimal
        Get
            Return mIncludeTreshold
        End Get
        Set(value As Decimal)
            mIncludeTreshold = value
        End Set
    End Property

    Public Property Printer As String
        Get
            Return mPrinter
        End Get
        Set(value As String)
            mPrinter = value
        End Set
    End Property

#End Region

#Region "Constructors"
    Public Sub New()

        Right.Alignment = StringAlignment.Far
        Right.FormatFlags = 0
        Center = New StringFormat
        Center.Alignment = StringAlignment.Center
        Center.FormatFlags = 0
        Ellipsis = New StringFormat
        Ellipsis.Trimming = StringTrimming.EllipsisCharacter
    End Sub

    Public Sub PrintCopy(ByVal orders As PELLANOR.SmartList(Of Order))

        mErrors.Clear()
        ' Works on a local copy so duplicate group orders can be removed without changing the
        ' caller's list.
        Dim newLines As New System.Collections.Generic.List(Of Order)(orders)
        Dim orderIndex As Integer
        ' A While loop is used because newLines can shrink inside the loop, and Count is read
        ' again on each pass.
        While orderIndex < newLines.Count
            ' An invoice number of zero marks an uninvoiced order. It is recorded as an error
            ' and skipped.
            If newLines(orderIndex).InvoiceNo = 0 Then
                mErrors.Add("Ordre nr " & newLines(orderIndex).ID & " er ikke fakturert ennå")
            Else
                If newLines(orderIndex).GroupInvoice Then
                    ' Loads every order with OrderType 2 that shares this invoice number, so
                    ' the whole group invoice is printed together.
                    mOrders = New List(Of Order)(New PELLANOR.SmartList(Of Order)("OrderType=2 and InvoiceNo=" & newLines(orderIndex).InvoiceNo))
                    ' Removes later entries on the same invoice so the group prints once.
                    ' Going backwards keeps the unvisited indices valid. For example, with [A
                    ' inv 7 group, B inv 9, C inv 7] at index 0, C is removed and B is kept.
                    For i As Integer = newLines.Count - 1 To orderIndex + 1 Step -1
                        If newLines(i).InvoiceNo = newLines(orderIndex).InvoiceNo Then
                            newLines.RemoveAt(i)
                        End If
                    Next
                Else
                    mOrders.Clear()
                    mOrders.Add(newLines(orderIndex))
                End If
                InitInvoiceForPrint()
                Try
                    ' An explicit printer always wins. Otherwise, if InvoiceToNormalPrinter is
                    ' set and the first order's customer layout is not WithGiro, the normal
                    ' printer is used. In all other cases the invoice printer is used.
                    If String.IsNullOrEmpty(mPrinter) Then
                        If mSetupPrinting.InvoiceToNormalPrinter AndAlso mOrders(0).GetCustomer.InvoiceLayout <> InvoiceLayout.WithGiro Then
                            PrintCopies(mSetup.Printer, 1)
                        Else
                            PrintCopies(mSetup.InvoicePrinter, 1)
                        End If
                    Else
                        PrintCopies(mPrinter, 1)
                    End If
                Catch ex As Exception
                    ' The failure is recorded with the invoice number and exception text, and
                    ' the loop goes on to the next order.
                    mErrors.Add("Kunne ikke skrive ut faktura " & mOrders(0).InvoiceNo & " (" & ex.Message & ")")

                End Try
            End If
            ' Runs after both branches, so neither an uninvoiced order nor a print failure
            ' ends the loop.
            orderIndex += 1
        End While
    End Sub

#End Region


End Class
