' Assembles the receipt as a list of text lines and joins them with line breaks at the end.
' GetCashReceipt reads the order, shop setup and printing setup from fields. It fills either setup
' field with a new object when it is empty, but the order field must already be set before the
' call. The log type picks the heading, the payment loop works out change or credit due, and the
' control-unit block depends on the payout signature flag and a setting.
Option Strict Off
Partial Public Class PrintCashOrder

    ''' <summary>
    ''' Only the three handled log types add a heading line; any other value prints no receipt type.
    ''' </summary>
    Private Function GetCashReceipt(ByVal LogType As LogTypeEnum) As String

        If mSetup Is Nothing Then mSetup = New Setup
        If mSetupPrinting Is Nothing Then mSetupPrinting = New SetupPrinting

        Dim StringList As New List(Of String)

        StringList.Add(mSetup.Name)
        StringList.Add(mSetup.MailingAddress & ", " & mSetup.MailingZip & " " & mSetup.MailingCity)
        StringList.Add("Tlf: " & mSetup.Telephone & " Faks: " & mSetup.Telefax)
        StringList.Add("Org.nr: " & mSetup.CompanyNo)
        StringList.Add(StrDup(40, "-"))

        Select Case LogType
            Case LogTypeEnum.CashReceipt
                ' A negative order total marks a return, so zero and positive totals both print as
                ' a sale.
                If mOrder.Amount < 0 Then
                    StringList.Add("Returkvittering")
                Else
                    StringList.Add("Salgskvittering")
                End If

            Case LogTypeEnum.TemporaryCashReceipt
                StringList.Add("Foreløpig kvittering")
                StringList.Add("IKKE KVITTERING FOR KJØP")

            Case LogTypeEnum.ManualCashReceipt
                StringList.Add("KOPI")

        End Select

#Region " Tilgodelapp "

        ' For a credit note the centrally assigned credit-note number is printed under the marker,
        ' and skipped when the lookup returns nothing or an empty string.
        If mOrder.RefundNote Then
            StringList.Add("* Tilgodelapp *")
            Dim CreditNoteOrderNumber As String = ExternalReferences.GetReference(ReferenceType.CentralizedCreditNoteNo, mOrder.ID)

            If Not String.IsNullOrEmpty(CreditNoteOrderNumber) Then
                StringList.Add(CreditNoteOrderNumber)
            End If
        End If

#End Region

        StringList.Add(StrDup(40, "-"))
        ' An unset invoice date prints the current time instead; the receipt text codes below use
        ' the same fallback.
        StringList.Add("Dato: " & mOrder.InvoiceDate.GetValueOrDefault(Now).ToString("dd.MM.yy kl. HH.mm") & ", O.nr: " & mOrder.ID)
        StringList.Add("Kasse id: " & mSetup.LicenceNo & "-" & mOrder.SelviFenGroup.ID)

        StringList.Add("Kunde:" & mOrder.Customer.Name)
        If mSetupPrinting.AddressOnReceipt = True Then
            StringList.Add(DivideByComma(mOrder.Customer.MailingAddress, mOrder.Customer.MailingZip & " " & mOrder.Customer.MailingCity))
        End If

        StringList.Add("Selger: " & mOrder.Employee.Name)

        If mOrder.Reference <> String.Empty Then StringList.Add("Merket: " & mOrder.Reference)
        If mOrder.YourRef <> String.Empty Then StringList.Add("Deres ref.:" & mOrder.YourRef)

        StringList.Add(StrDup(40, "-"))
        If mOrder.Info <> String.Empty AndAlso mSetupPrinting.NoCashOrderInfo = False Then StringList.Add(mOrder.Info)

        'Artikler
        For Each mOrderLine As OrderLine In mOrder.OrderLines
            StringList.Add(mOrderLine.Count & " " & mOrderLine.Description & " = " & mOrderLine.Amount.ToString("n"))
            For Each serial As SerialNumber In mOrderLine.SerialNumbers
                StringList.Add("S.no: " & serial.SerialNumber)
            Next
            If mOrderLine.Info <> String.Empty Then StringList.Add(mOrderLine.Info)
        Next

        StringList.Add(StrDup(40, "-"))
        StringList.Add("Totalt " & mOrder.Amount.ToString("n"))


        'Mva
        For Each tempVat As VatSpecification In mOrder.VatSpecification
            If tempVat.VatType = VatTypeEnum.Normal Then
                StringList.Add("Herav " & tempVat.Percentage & "% mva (" & tempVat.Amount.ToString("n") & ")  " & tempVat.Vat.ToString("n"))
            Else
                StringList.Add("Ikke fradragsberettiget " & tempVat.Amount.ToString("n"))
            End If
        Next

        'Betalinger

        mOrder.CashPayments.ApplySort(System.ComponentModel.TypeDescriptor.GetProperties(GetType(CashPayment)).Find("CashPaymentType", False), System.ComponentModel.ListSortDirection.Descending)

        ' Paid starts at the negated total rounded to two decimals, so after the loop it holds
        ' payments minus total. For a total of 245.50 paid with 300.00, Paid ends at 54.50, the
        ' change printed below.
        Dim Paid As Decimal = Decimal.Round(-mOrder.Amount, 2, MidpointRounding.AwayFromZero)
        Dim Tips As Decimal = 0

        For Each tempCashPayment As CashPayment In mOrder.CashPayments
            StringList.Add(tempCashPayment.Name & " " & tempCashPayment.Amount.ToString("n"))
            Paid = Paid + tempCashPayment.Amount
            ' Tips are summed apart from Paid, so they can be taken out of the surplus before it
            ' is shown. With a 20.00 tip in the example above, the change becomes 34.50.
            Tips = Tips + tempCashPayment.Tip
        Next

        ' Change is printed only for ordinary receipts with a surplus; an exact or short payment
        ' prints no change line.
        If mOrder.RefundNote = False AndAlso Paid > 0 Then
            If Tips > 0 Then
                StringList.Add("Tips " & Tips.ToString("n"))
                StringList.Add("Tilbake " & (Paid - Tips).ToString("n"))
            Else
                StringList.Add("Tilbake " & Paid.ToString("n"))
            End If
        End If

        'Tekst
        StringList.Add(PELLANOR.Tools.ReplaceFieldAndDateCodes(mSetupPrinting.ReceiptText, mOrder, mOrder.InvoiceDate.GetValueOrDefault(Now)))

        ' A credit note shows the same surplus after the receipt text, as an amount owed to the
        ' customer instead of change.
        If mOrder.RefundNote = True AndAlso Paid > 0 Then
            If Tips > 0 Then
                StringList.Add("Tips " & Tips.ToString("n"))
                StringList.Add("Beløp tilgode " & (Paid - Tips).ToString("n"))
            Else
                StringList.Add("Beløp tilgode " & Paid.ToString("n"))
            End If
        End If

        If mOrder.RecieptText <> String.Empty Then
            StringList.Add(mOrder.RecieptText)
        End If

        ' The control unit's identifiers are printed only when no payout signature is set and the
        ' control-unit setting is on; their labels come from resources in mCulture.
        If mPayoutSignature = False Then
            If SetupUI.GetUseCleanCash Then
                StringList.Add("-= Kontrollenhet =-")
                StringList.Add(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("PosId", mCulture) + ": " + mPosId)
                StringList.Add(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("ReceiptId", mCulture) + ": " + CStr(mReceiptId))
                StringList.Add(My.Resources.LocalizedPrintingStrings.ResourceManager.GetString("UnitId", mCulture) + ": " + mUnitId)
            End If
        End If


        ' Lines are joined with vbNewLine, so the result has no trailing line break.
        Return Join(StringList.ToArray, vbNewLine)
    End Function

End Class
