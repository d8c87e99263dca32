' Describes an order for the waiter app, with nullable fields so that unset values stay Nothing,
' and converts a DRANEVEX order into one. MakeOrder copies the header fields and looks up external
' references for saved records. It then turns each order line into an OrderLine, splitting its
' info text into matched alternatives and leftover free text, and finally maps the cash payments.
' Row versions are carried as Base64 strings, and Setup.SharedAlternativesInPlInfo decides which
' text field is parsed.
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
    Public Property LastActivity As DateTime?
    Public Property RowVersion As String
    Public Property ExternalRef As String
    Public Property OrderType As Integer?
    Public Property AlternativeTax As Boolean?
    Public Property RequestId As String
    Public Property RequestIds As List(Of String)
    Public Property Simulation As Boolean?

    ''' <summary>
    ''' Builds a detached copy of o. It reads o.Employee and each line's Article, SizeColor,
    ''' OrderLineRule and the article's MainGroup without null checks, so all of these must be set.
    ''' </summary>
    Public Shared Function MakeOrder(o As DRANEVEX.Order) As Order
        Dim result As New Models.Order With {
                                            .Id = o.ID,
                                            .OrderType = o.OrderType,
                                            .OrderDate = o.OrderDate,
                                            .Reference = o.Reference,
                                            .EmployeeId = o.Employee.ID,
                                            .Info = o.Info,
                                            .Amount = o.Amount,
                                            .AlternativeTax = o.AlternativeTax,
                                            .RowVersion = Convert.ToBase64String(o.GetRowVersion())
        }
        ' Only saved records with a positive ID get external references looked up; for new ones,
        ' ExternalRef and the request ids stay unset.
        If o.ID > 0 Then
            result.ExternalRef = ExternalReferences.GetReference(ReferenceType.WaiterAppOrderRef, o.ID)
            Dim requestIds As List(Of String) = ExternalReferences.GetMultipleReference(ReferenceType.WaiterAppRequestId, o.ID)
            ' RequestIds keeps the whole list and RequestId holds its last entry; when none are
            ' found, both stay Nothing.
            If requestIds.Count > 0 Then
                result.RequestIds = requestIds
                result.RequestId = requestIds.Last()
            End If
        End If

        ' OrderLines is always a list, empty for an order without lines, unlike Payments below.
        result.OrderLines = New List(Of Models.OrderLine)
        For Each ol As DRANEVEX.OrderLine In o.OrderLines
            ' Keeps the latest line date as LastActivity. A DateTime compared with the still-unset
            ' value counts as later, so the first line seeds it, and an order with no lines leaves
            ' it Nothing.
            If ol.OrderLineDate.CompareTo(result.LastActivity) > 0 Then
                result.LastActivity = ol.OrderLineDate
            End If
            Dim li As New Models.OrderLine With {
                                                    .Id = ol.ID,
                                                    .ArticleId = ol.Article.ID,
                                                    .SizeColorId = ol.SizeColor.ID,
                                                    .ArticleNo = ol.ArticleNo,
                                                    .Description = ol.Description,
                                                    .Count = ol.Count(),
                                                    .Price = ol.Price,
                                                    .Discount = ol.Discount,
                                                    .Amount = ol.Amount,
                                                    .RowVersion = Convert.ToBase64String(ol.GetRowVersion()),
                                                    .OrderLineRuleId = ol.OrderLineRule.ID
                                                }

            If ol.ID > 0 Then
                li.ExternalRef = ExternalReferences.GetReference(ReferenceType.WaiterAppOrderlineRef, ol.ID)
            End If

            ' tmpInfo is the text scanned for alternatives. When the setting is on, it is PLInfo
            ' and Info is copied unchanged; otherwise it is Info itself, and only its unmatched
            ' lines are written back.
            Dim tmpInfo As String
            If Setup.SharedAlternativesInPlInfo Then ' WaiterApp kan ikke skelne selv mellem PL-info og alternativer lagt i PL-info så den slags behandles nu i Info (men kan kun ændres her)
                tmpInfo = ol.PLInfo
                li.Info = ol.Info
            Else
                tmpInfo = ol.Info
            End If

            If Not String.IsNullOrWhiteSpace(tmpInfo) Then
                Dim al As New List(Of Alternative)
                Dim nonAlternativeInfo As New List(Of String)
                ' Each CRLF-separated line is checked against the article's own alternatives and
                ' then against its main group's alternatives.
                Dim lines1 As String() = Split(tmpInfo, vbCrLf)
                For Each s As String In lines1
                    Dim foundIt As Boolean = False
                    For Each a As ArticleAlternative In ol.Article.Alternatives
                        ' A priced alternative matches only as its name followed by the price. For
                        ' example, "Extra" with PriceChange 5 matches the line "Extra (5 kr)",
                        ' while a zero-price alternative matches its bare name.
                        If a.PriceChange <> 0 Then
                            If s = a.Alternative & " (" & a.PriceChange & " kr)" Then
                                ' Article-level alternative ids go through PrependId with 2, and
                                ' group-level ones below with 1.
                                al.Add(New Alternative With {.Id = PELLANOR.Tools.PrependId(2, a.ID), .Name = a.Alternative, .PriceAdjustment = a.PriceChange})
                                foundIt = True
                                Exit For
                            End If
                        ElseIf s = a.Alternative Then
                            al.Add(New Alternative With {.Id = PELLANOR.Tools.PrependId(2, a.ID), .Name = a.Alternative, .PriceAdjustment = a.PriceChange})
                            foundIt = True
                            Exit For
                        End If
                    Next
                    For Each a As ArticleGroupAlternative In ol.Article.MainGroup.Alternatives
                        If a.PriceChange <> 0 Then
                            If s = a.Alternative & " (" & a.PriceChange & " kr)" Then
                                al.Add(New Alternative With {.Id = PELLANOR.Tools.PrependId(1, a.ID), .Name = a.Alternative, .PriceAdjustment = a.PriceChange})
                                foundIt = True
                                Exit For
                            End If
                        ElseIf s = a.Alternative Then
                            al.Add(New Alternative With {.Id = PELLANOR.Tools.PrependId(1, a.ID), .Name = a.Alternative, .PriceAdjustment = a.PriceChange})
                            foundIt = True
                            Exit For
                        End If
                    Next
                    ' A line that matched no alternative is kept as free text.
                    If Not foundIt Then
                        nonAlternativeInfo.Add(s)
                    End If
                Next
                ' Alternatives stays Nothing when no line matched.
                If al.Count > 0 Then
                    li.Alternatives = al
                End If
                ' Info is rebuilt from the unmatched lines only when the setting is off; if every
                ' line matched, Info stays unset.
                If Not Setup.SharedAlternativesInPlInfo AndAlso nonAlternativeInfo.Count > 0 Then
                    li.Info = String.Join(vbCrLf, nonAlternativeInfo)
                End If
            End If
            result.OrderLines.Add(li)
        Next

        ' Payments stays Nothing when the order has no cash payments.
        If o.CashPayments.Count > 0 Then
            result.Payments = New List(Of Models.Payment)
            For Each cp As CashPayment In o.CashPayments
                Dim py As New Models.Payment With {.Id = cp.ID, .Amount = cp.Amount, .PaymentType = cp.CashPaymentType, .Reference = cp.StringRef, .Tip = cp.Tip}
                ' As with the order and its lines, an external reference is looked up only for a
                ' payment with a positive ID.
                If cp.ID > 0 Then
                    py.ExternalRef = ExternalReferences.GetReference(ReferenceType.WaiterAppPaymentRef, cp.ID)
                End If
                result.Payments.Add(py)
            Next
        End If

        Return result
    End Function

End Class
End Namespace
