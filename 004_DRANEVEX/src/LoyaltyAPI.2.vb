' Calls a loyalty web service to fetch a coupon details link, look up a member by number, and
' calculate discounts for an order. Every call builds a fresh RestClient on the given url and
' sends the licence number and a once-computed hash as default headers. It also passes the member
' number as a query parameter and adds any extra headers decoded from a base64 block. Responses
' are deserialized into the nested return classes. When a request fails, the check and calculate
' calls return an object whose Message carries the server's error text or a status summary.
Imports RestSharp
Imports PELLANOR
Imports System.Text

Public Class LoyaltyAPI

    ''' <summary>
    ''' Computed once when the class is first used, then sent unchanged with every request.
    ''' </summary>
    Private Shared mHash As String = MobilePayment.CryptoTools.GetHash()

    ''' <summary>
    ''' Returns details_url on HTTP 200, an empty string when a 200 carried no parsable body, and
    ''' Nothing for any other status, so callers can tell a missing link from a failed call.
    ''' </summary>
    Public Shared Function GetDetailsUrl(number As String, url As String, base64EncodedHeaders As String) As String
        Dim c As New RestClient(url)
        c.AddDefaultHeader("x-altalio-licence", Setup.SharedLicenceNo)
        c.AddDefaultHeader("x-altalio-hash", mHash)
        ' Issues a GET to the GetCoupons resource under the base url.
        Dim request = New RestRequest("GetCoupons", Method.GET)
        request.AddQueryParameter("number", number)

        If Not String.IsNullOrWhiteSpace(base64EncodedHeaders) Then
            ' The extra headers arrive as base64 text holding one header per line, split on CRLF
            ' or LF. Each line is split at its first space only, so "Authorization: Bearer abc"
            ' becomes name Authorization (trailing colon trimmed) and value "Bearer abc", and a
            ' line with no space becomes a header with an empty value. Invalid base64 makes
            ' Convert.FromBase64String throw FormatException.
            Dim headerLines = ASCIIEncoding.UTF8.GetString(Convert.FromBase64String(base64EncodedHeaders)).Split({vbNewLine, vbLf}, StringSplitOptions.None)
            For Each h In headerLines
                Dim hsplit = h.Split({" "c}, 2)
                If hsplit.Length > 1 Then
                    request.AddHeader(hsplit(0).TrimEnd({":"c}), hsplit(1))
                Else
                    request.AddHeader(hsplit(0).TrimEnd({":"c}), String.Empty)
                End If
            Next
        End If
        Dim response = c.Execute(Of GetCouponsReturn)(request)
        If response.StatusCode = System.Net.HttpStatusCode.OK Then
            If response.Data IsNot Nothing Then
                Return response.Data.details_url
            End If
            Return String.Empty
        End If
        Return Nothing
    End Function


    Public Shared Function CheckMember(number As String, url As String, base64EncodedHeaders As String, sendSMS As Boolean) As CheckMemberReturn

        ' No resource is given, so the request goes to the url itself using RestSharp's default
        ' GET; automatic decompression is turned off for this client.
        Dim c As New RestClient(url) With {.AutomaticDecompression = False}
        c.AddDefaultHeader("x-altalio-licence", Setup.SharedLicenceNo)
        c.AddDefaultHeader("x-altalio-hash", mHash)
        Dim request = New RestRequest()
        request.AddQueryParameter("number", number)
        ' The flag is sent as lowercase "true" or "false".
        request.AddQueryParameter("sendsms", sendSMS.ToString.ToLower)

        If Not String.IsNullOrWhiteSpace(base64EncodedHeaders) Then
            Dim headerLines = ASCIIEncoding.UTF8.GetString(Convert.FromBase64String(base64EncodedHeaders)).Split({vbNewLine, vbLf}, StringSplitOptions.None)
            For Each h In headerLines
                Dim hsplit = h.Split({" "c}, 2)
                If hsplit.Length > 1 Then
                    request.AddHeader(hsplit(0).TrimEnd({":"c}), hsplit(1))
                Else
                    request.AddHeader(hsplit(0).TrimEnd({":"c}), String.Empty)
                End If
            Next
        End If

        Dim response = c.Execute(Of CheckMemberReturn)(request)
        If response.StatusCode = System.Net.HttpStatusCode.OK Then
            ' On 200 the deserialized body is returned as is, which can be Nothing if it did not
            ' parse.
            Return response.Data
        End If

        ' A non-200 reply whose body still parsed with a message description is passed through, so
        ' the server's own error text reaches the caller.
        If Not String.IsNullOrWhiteSpace(response?.Data?.Message.Description) Then
            Return response.Data
        End If

        ' Otherwise a result is built with only Message set, for example "Server returned NotFound
        ' Not Found. Check log for more details", leaving Member empty.
        Return New CheckMemberReturn With {.Message = New Message With {.Description = $"Server returned {response.StatusCode} {response.StatusDescription}. Check log for more details"}}
    End Function

    Public Shared Function CalculateOrder(number As String, order As Order, url As String, base64EncodedHeaders As String) As CalculateOrderReturn

        ' The order is converted into the service's order shape before the request is built; that
        ' converted object becomes the JSON body.
        Dim altalioOrder = OrderNotification.Order.GetOrder(order)

        Dim c As New RestClient(url) With {.AutomaticDecompression = False}
        c.AddDefaultHeader("x-altalio-licence", Setup.SharedLicenceNo)
        c.AddDefaultHeader("x-altalio-hash", mHash)
        ' Posts to the url itself, with the member number in the query string and the order in the
        ' body.
        Dim request = New RestRequest(Method.POST)
        request.AddQueryParameter("number", number)

        If Not String.IsNullOrWhiteSpace(base64EncodedHeaders) Then
            Dim headerLines = ASCIIEncoding.UTF8.GetString(Convert.FromBase64String(base64EncodedHeaders)).Split({vbNewLine, vbLf}, StringSplitOptions.None)
            For Each h In headerLines
                Dim hsplit = h.Split({" "c}, 2)
                If hsplit.Length > 1 Then
                    request.AddHeader(hsplit(0).TrimEnd({":"c}), hsplit(1))
                Else
                    request.AddHeader(hsplit(0).TrimEnd({":"c}), String.Empty)
                End If
            Next
        End If

        request.AddJsonBody(altalioOrder)

        Dim response = c.Execute(Of CalculateOrderReturn)(request)
        If response.StatusCode = System.Net.HttpStatusCode.OK Then
            Return response.Data
        End If

        ' Same handling as CheckMember: the server's message if one parsed, otherwise a built
        ' status message with no discount lists.
        If Not String.IsNullOrWhiteSpace(response?.Data?.Message.Description) Then
            Return response.Data
        End If

        Return New CalculateOrderReturn With {.Message = New Message With {.Description = $"Server returned {response.StatusCode} {response.StatusDescription}. Check log for more details"}}
    End Function

    ''' <summary>
    ''' Discounts the service applied automatically come back separately from the optional ones the
    ''' user may choose among.
    ''' </summary>
    Public Class CalculateOrderReturn
        Public Property Message As Message
        Public Property AutoDiscounts As List(Of Discount)
        Public Property OptionalDiscounts As List(Of OptionalDiscount)
    End Class

    ''' <summary>
    ''' Used only for display and data transfer: the ObjectBase persistence hooks below do nothing,
    ''' and FetchMe returns False.
    ''' </summary>
    Public Class Discount
        Inherits ObjectBase
        <ALTALIOAttribute(PropertyType.Text, "", 100, "Eksten referanse")>
        Public Property ExternalRef As String
        <ALTALIOAttribute(PropertyType.Text, "", 100, "Varenr")>
        Public Property ArticleNo As String
        <ALTALIOAttribute(PropertyType.Text, "", 160, "Beskrivelse")>
        Public Property Description As String
        <ALTALIOAttribute(PropertyType.Text, "", 240, "Ekstra info")>
        Public Property MoreInfo As String
        <ALTALIOAttribute(PropertyType.Text, "0.###", 100, "Antall")>
        Public Property Qty As Decimal?
        <ALTALIOAttribute(PropertyType.Text, "n", 100, "Pris")>
        Public Property Price As Decimal?
        <ALTALIOAttribute(PropertyType.Text, "0.##", 100, "Rabatt")>
        Public Property Discount As Decimal?
        <ALTALIOAttribute(PropertyType.Text, "n", 100, "Beløp")>
        Public Property Amount As Decimal?

        Protected Overrides Sub InitMe()
        End Sub

        Protected Overrides Sub ClearMe()
        End Sub

        Protected Overrides Sub DeleteMe()
        End Sub

        Protected Overrides Sub SaveMe()
        End Sub

        Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, filter As String, closeReader As Boolean) As Boolean
            Return False
        End Function
    End Class

    ''' <summary>
    ''' Pairs a choosable discount with a message describing it; the class attribute names
    ''' properties of these child objects by dotted path.
    ''' </summary>
    <ALTALIOClass("Message.Description,Discount.Description,Discount.MoreInfo", "", "Valgfri rabatt", "Valgfrie rabatter")>
    Public Class OptionalDiscount
        Inherits ObjectBase

        <ALTALIOAttribute(PropertyType.child, "", 100, "Melding")>
        Public Property Message As Message
        <ALTALIOAttribute(PropertyType.child, "", 100, "Rabatt")>
        Public Property Discount As Discount

        Protected Overrides Sub InitMe()
        End Sub

        Protected Overrides Sub ClearMe()
        End Sub

        Protected Overrides Sub DeleteMe()
        End Sub

        Protected Overrides Sub SaveMe()
        End Sub

        Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, filter As String, closeReader As Boolean) As Boolean
            Return False
        End Function
    End Class

    ''' <summary>
    ''' details_url is matched by name to the response field, hence its underscore form.
    ''' </summary>
    Public Class GetCouponsReturn
        Public Property details_url As String
    End Class

    ''' <summary>
    ''' In failed calls Message carries the error text, and Member is left empty.
    ''' </summary>
    Public Class CheckMemberReturn
        Public Property Message As Message
        Public Property Member As Member
    End Class

    ''' <summary>
    ''' Derives from ObjectBase like Discount so it can appear as a child of OptionalDiscount; its
    ''' persistence hooks are empty.
    ''' </summary>
    Public Class Message
        Inherits ObjectBase
        <ALTALIOAttribute(PropertyType.Text, "", 500, "Beskrivelse")>
        Public Property Description As String

        Protected Overrides Sub InitMe()
        End Sub

        Protected Overrides Sub ClearMe()
        End Sub

        Protected Overrides Sub DeleteMe()
        End Sub

        Protected Overrides Sub SaveMe()
        End Sub

        Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, filter As String, closeReader As Boolean) As Boolean
            Return False
        End Function
    End Class

    ''' <summary>
    ''' Plain data filled by deserializing the check-member response, with properties matched by
    ''' name.
    ''' </summary>
    Public Class Member
        Public Property E164Number As String
        Public Property Name As String
        Public Property Address As String
        Public Property Address2 As String
        Public Property Zip As String
        Public Property City As String
        Public Property CountryAlpha2Code As String
        Public Property Email As String
        Public Property SmsMarketingConsent As Boolean
        Public Property EmailMarketingConsent As Boolean
    End Class

End Class
