' Prints copies of orders that have already been invoiced. PrintCopy works on a copy of the given
' list. It records an error for each order with no invoice number. For every other order it fills
' mOrders with that invoice's orders, then calls InitInvoiceForPrint and br with a printer name
' and 1. The constructor prepares the fonts and string formats used for printing. Errors returns
' the messages collected by the latest PrintCopy call.
Option Strict On

Imports System.Drawing.Printing
Imports PELLANOR

Partial Public Class PrintInvoice

	Dim mSetup As Setup = New Setup

    Dim mInvoiceDate As DateTime = Now

    Public Sub New()
        ' Each font is requested with a Calibri size and an Arial alternative, which is usually
        ' one point smaller.
        StdFont = PrintOrderDocument.GetFont("Calibri", 11.0F, FontStyle.Regular, "Arial", 10.0F)
        BldFont = PrintOrderDocument.GetFont("Calibri", 11.0F, FontStyle.Bold, "Arial", 10.0F)
        LrgFont = PrintOrderDocument.GetFont("Calibri", 13.0F, FontStyle.Regular, "Arial", 12.0F)
        LrgBldFont = PrintOrderDocument.GetFont("Calibri", 13.0F, FontStyle.Bold, "Arial", 12.0F)
        SmlFont = PrintOrderDocument.GetFont("Calibri", 9.0F, FontStyle.Regular, "Arial", 8.0F)
        FrmFont = PrintOrderDocument.GetFont("Calibri", 7.5F, FontStyle.Regular, "Arial", 6.5F)
        FrmBldFont = PrintOrderDocument.GetFont("Calibri", 7.5F, FontStyle.Bold, "Arial", 6.5F)
        OcrFont = PrintOrderDocument.GetFont("Courier New", 12.0F, FontStyle.Regular, "Arial", 12.0F)
        ' Line and info fonts follow the configured invoice line size, and info text is 80 percent
        ' of it, so a size of 10 gives 8.
        LineFont = PrintOrderDocument.GetFont("Calibri", mSetupPrinting.InvoiceLineFontSize, FontStyle.Regular, "Arial", mSetupPrinting.InvoiceLineFontSize)
        InfoFont = PrintOrderDocument.GetFont("Calibri", CSng(mSetupPrinting.InvoiceLineFontSize * 0.8), FontStyle.Regular, "Arial", CSng(mSetupPrinting.InvoiceLineFontSize * 0.8))

        Right = New StringFormat
        Right.Alignment = StringAlignment.Far
        Right.FormatFlags = CType(0, StringFormatFlags)

        Center = New StringFormat
        Center.Alignment = StringAlignment.Center
        Center.FormatFlags = CType(0, StringFormatFlags)

        Ellipsis = New StringFormat
        Ellipsis.Trimming = StringTrimming.EllipsisCharacter
    End Sub

    Public ReadOnly Property Errors() As String
        Get
            ' Messages are joined with CRLF, and the result is an empty string when there are
            ' none.
            If mErrors.Count > 0 Then
                Return Join(mErrors.ToArray, vbCrLf)
            Else
                Return String.Empty
            End If
        End Get
    End Property

    Public Property InvoiceDate() As DateTime
        Get
            Return mInvoiceDate
        End Get
        Set(ByVal Value As DateTime)
            mInvoiceDate = Value
        End Set
    End Property

    Public Property IncludeTreshold() As Decimal
        Get
            Return mIncludeTreshold
        End Get
        Set(ByVal Value As Decimal)
            mIncludeTreshold = Value
        End Set
    End Property

    Public Property Printer() As String
        Get
            Return mPrinter
        End Get
        Set(ByVal Value As String)
            mPrinter = Value
        End Set
    End Property

    Property EHFInvoicesCount As Integer
    Public Property EHFInvoicesPath As String

#Region " PrintCopy() "
    Public Sub PrintCopy(ByVal orders As PELLANOR.SmartList(Of Order))
        mErrors.Clear()

        Dim xOrder As Integer
        ' Copying the list means removing duplicates below never changes the caller's list.
        Dim xOrders As New List(Of Order)(orders)

        ' A Do While is used because Count can shrink inside the loop.
        Do While xOrder < xOrders.Count
            If xOrders(xOrder).InvoiceNo = 0 Then
                mErrors.Add("Ordre nr " & xOrders(xOrder).ID & " er ikke fakturert ennå")
            Else
                If xOrders(xOrder).GroupInvoice Then
                    ' A group invoice is reloaded as every order of type 2 that carries this
                    ' invoice number.
                    mOrders = New List(Of Order)(New SmartList(Of Order)("OrderType=2 and InvoiceNo=" & xOrders(xOrder).InvoiceNo))

                    ' Later orders with the same invoice number are removed back to front, so each
                    ' group invoice prints once. For invoice numbers 5, 7, 5, index 2 is removed,
                    ' leaving 5, 7.
                    For k As Integer = xOrders.Count - 1 To xOrder + 1 Step -1
                        If xOrders(k).InvoiceNo = xOrders(xOrder).InvoiceNo Then
                            xOrders.RemoveAt(k)
                        End If
                    Next
                Else
                    ' For a single invoice, mOrders is reused and holds only this order.
                    mOrders.Clear()
                    mOrders.Add(xOrders(xOrder))
                End If
                
                InitInvoiceForPrint()
                Try
                    ' A set Printer always wins. Otherwise the normal printer is chosen only when
                    ' InvoiceToNormalPrinter is set and the first customer's layout is not
                    ' WithGiro.
                    If String.IsNullOrEmpty(mPrinter) Then
                        If mSetupPrinting.InvoiceToNormalPrinter AndAlso mOrders(0).GetCustomer.InvoiceLayout <> InvoiceLayout.WithGiro Then
                            br(mSetup.Printer, 1)
                        Else
                            br(mSetup.InvoicePrinter, 1)
                        End If
                    Else
                        br(mPrinter, 1)
                    End If

                Catch ex As Exception
                    ' A failed print is recorded and the loop moves on to the next order.
                    mErrors.Add("Kunne ikke skrive ut faktura " & mOrders(0).InvoiceNo & " (" & ex.Message & ")")
                End Try
            End If

            xOrder += 1
        Loop

    End Sub
#End Region

End Class
