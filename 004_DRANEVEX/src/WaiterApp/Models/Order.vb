' Order converts a stored back-office order into the app's order shape through the shared
' MakeOrder function. MakeOrder copies the header fields, then walks each order line and each cash
' payment. Saved rows, those with an ID above zero, get their row version as Base64 and their
' external references looked up. Unsaved rows take references supplied by the caller instead. Each
' line's info text is split into lines and matched against the article's and its main group's
' alternatives: matches become Alternative entries and the rest stay as info. MakeOrder never sets
' Simulation or BypassOrderLogic.
Namespace WaiterApp.Models
Public Class Order
    Public Property Id As Integer?
    Public Property OrderDate As DateTime?
    Public Property Reference As String
    Public Property EmployeeId As Integer?
    Public Property Info As String
    Public Property Amount As Decimal?
    Public Property OrderLines As List(Of OrderLine)
    Public Property Payments As List(Of Payment)

    ''' <summary>
    ''' Latest OrderLineDate among the order's lines, filled by MakeOrder; it stays empty for an
    ''' order with no lines.
    ''' </summary>
    Public Property LastActivity As Date?
    '--------------------------------------------------------------------------
    ' Control fields, not originating in database
    '--------------------------------------------------------------------------
    Public Property RowVersion As String
    Public Property ExternalRef As String
    Public Property OrderType As Integer?
    Public Property AlternativeTax As Boolean?
    ' No need to secure these, please apply Ids if needed
    Public Property RequestId As String
    Public Property RequestIds As List(Of String)
    ' Flagging test request
    Public Property Simulation As Boolean?
    ' Ignore order logic
    Public Property BypassOrderLogic As Boolean?

    ''' <summary>
    ''' extOrderRef and extOlRef are used only for rows not yet saved (ID zero or below); extOlRef
    ''' is looked up with the stored line objects taken from o.OrderLines.
    ''' </summary>
    Public Shared Function MakeOrder(o As DRANEVEX.Order, Optional extOrderRef As String = Nothing, Optional extOlRef As Dictionary(Of DRANEVEX.OrderLine, String) = Nothing) As Order
        Dim mo As New Order With {.Id = o.ID, .OrderType = o.OrderType, .OrderDate = o.OrderDate, .Reference = o.Reference, .EmployeeId = o.Employee.ID, .Info = o.Info, .Amount = o.Amount, .AlternativeTax = o.AlternativeTax}
        If o.ID > 0 Then
            ' Row version and external reference lookups need a saved ID, so they happen only in
            ' this branch.
            mo.RowVersion = Convert.ToBase64String(o.GetRowVersion())
            mo.ExternalRef = ExternalReferences.GetReference(ReferenceType.WaiterAppOrderRef, o.ID)
            Dim requestIds As List(Of String) = ExternalReferences.GetMultipleReference(ReferenceType.WaiterAppRequestId, o.ID)
            ' RequestIds holds every stored request ID and RequestId holds the last one; with none
            ' stored, both stay empty.
            If (requestIds.Count > 0) Then mo.RequestIds = requestIds : mo.RequestId = requestIds.Last
        Else
            If extOrderRef IsNot Nothing Then mo.ExternalRef = extOrderRef
        End If

        mo.OrderLines = New List(Of OrderLine)
        For Each ol As DRANEVEX.OrderLine In o.OrderLines
            ' A still-empty LastActivity compares as smaller than any date, so the first line sets
            ' it and later lines only raise it.
            If ol.OrderLineDate.CompareTo(mo.LastActivity) > 0 Then mo.LastActivity = ol.OrderLineDate
            Dim mol As New OrderLine With {.Id = ol.ID, .ArticleId = ol.Article.ID, .SizeColorId = ol.SizeColor.ID, .ArticleNo = ol.ArticleNo, .Description = ol.Description, .Count = ol.Count, .Price = ol.Price, .Discount = ol.Discount, .Amount = ol.Amount, .OrderLineRuleId = ol.OrderLineRule.ID}
            If ol.ID > 0 Then
                mol.RowVersion = Convert.ToBase64String(ol.GetRowVersion())
                mol.ExternalRef = ExternalReferences.GetReference(ReferenceType.WaiterAppOrderlineRef, ol.ID)
            Else
                ' When the line is not in the dictionary, TryGetValue writes Nothing, so the line
                ' ends up without a reference.
                If extOlRef IsNot Nothing Then extOlRef.TryGetValue(ol, mol.ExternalRef)
            End If

            ' In shared mode alternatives are read from PLInfo and Info is copied unchanged;
            ' otherwise Info itself is parsed and replaced by its unmatched lines below.
            Dim reviewedString As String
            If Setup.SharedAlternativesInPlInfo Then
                reviewedString = ol.PLInfo
                mol.Info = ol.Info
            Else
                reviewedString = ol.Info
            End If
            'Retrieve Alternatives and Extras from plInfo
            If Not String.IsNullOrWhiteSpace(reviewedString) Then
                Dim alternatives As New List(Of Alternative)
                Dim remainClasses As New List(Of String)
                ' Each CRLF-separated line is compared whole against the alternative names.
                Dim reviewArr As String() = Split(reviewedString, vbCrLf)
                For Each rev As String In reviewArr
                    Dim alternativeMatch As Boolean = False

                    'Search the Article Alternatives
                    For Each a As ArticleAlternative In ol.Article.Alternatives
                        ' An alternative with a price change must appear with its price suffix:
                        ' for Alternative "Bacon" with PriceChange 15, the line must read exactly
                        ' "Bacon (15 kr)", and the bare name does not match.
                        If a.PriceChange <> 0 Then
                            If rev = a.Alternative & " (" & a.PriceChange & " kr)" Then
                                ' Article alternatives are passed to PrependId with 2; group
                                ' alternatives below use 1.
                                alternatives.Add(New Alternative With {.Id = PELLANOR.Tools.PrependId(2, a.ID), .Name = a.Alternative, .PriceAdjustment = a.PriceChange})
                                alternativeMatch = True
                                Exit For
                            End If
                        Else
                            If rev = a.Alternative Then
                                alternatives.Add(New Alternative With {.Id = PELLANOR.Tools.PrependId(2, a.ID), .Name = a.Alternative, .PriceAdjustment = a.PriceChange})
                                alternativeMatch = True
                                Exit For
                            End If
                        End If
                    Next
                    'Search also ArticleGroup Alternatives
                    For Each a As ArticleGroupAlternative In ol.Article.MainGroup.Alternatives
                        If a.PriceChange <> 0 Then
                            If rev = a.Alternative & " (" & a.PriceChange & " kr)" Then
                                alternatives.Add(New Alternative With {.Id = PELLANOR.Tools.PrependId(1, a.ID), .Name = a.Alternative, .PriceAdjustment = a.PriceChange})
                                alternativeMatch = True
                                Exit For
                            End If
                        Else
                            If rev = a.Alternative Then
                                alternatives.Add(New Alternative With {.Id = PELLANOR.Tools.PrependId(1, a.ID), .Name = a.Alternative, .PriceAdjustment = a.PriceChange})
                                alternativeMatch = True
                                Exit For
                            End If
                        End If
                    Next
                    ' Only lines that match neither list are kept as leftover info.
                    If Not alternativeMatch Then
                        remainClasses.Add(rev) 'Lines without a matching alternative are kept in the remain collection
                    End If
                Next
                If alternatives.Count > 0 Then mol.Alternatives = alternatives
                If Setup.SharedAlternativesInPlInfo Then
                    ' Info was untouched in this case
                Else
                    ' If every line matched, Info stays empty instead of keeping the original
                    ' text.
                    If remainClasses.Count > 0 Then mol.Info = String.Join(vbCrLf, remainClasses)
                End If
            End If
            mo.OrderLines.Add(mol)
        Next
        'Payments applies for the moment only to cashPayments
        If o.CashPayments.Count > 0 Then
            mo.Payments = New List(Of Payment)
            For Each p As CashPayment In o.CashPayments
                Dim pa As New Payment With {.Id = p.ID, .Amount = p.Amount, .PaymentType = p.CashPaymentType, .Reference = p.StringRef, .Tip = p.Tip}
                ' Unsaved payments get no external reference, since no caller-supplied map exists
                ' for them.
                If p.ID > 0 Then pa.ExternalRef = ExternalReferences.GetReference(ReferenceType.WaiterAppPaymentRef, p.ID)
                mo.Payments.Add(pa)
            Next
        End If
        Return mo
    End Function
End Class
End Namespace
