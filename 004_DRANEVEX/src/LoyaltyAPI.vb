' Calls a loyalty web service to get a member's coupon-page link, check a membership, and
' calculate discounts for an order. All three calls build a RestClient for the given url and add
' the shared licence and hash headers. They then add optional extra headers, which arrive as
' base64-encoded UTF-8 text with one header per line. Each response is deserialized into one of
' the nested return classes. On a non-OK status, the CheckMember and CalculateOrder calls still
' return an object whose Message describes the failure.
Imports PELLANOR
Imports RestSharp
Imports MobilePayment

Public Class LoyaltyAPI
  ''' <summary>
  ''' Computed once, when the class is first used, and sent unchanged with every request.
  ''' </summary>
  Private Shared mHash As String = CryptoTools.GetHash()
  ''' <summary>
  ''' Asks the GetCoupons resource for the member given by number. The result is details_url on
  ''' HTTP 200, an empty string when a 200 carries no usable body, and Nothing for any other
  ''' status.
  ''' </summary>
  Public Shared Function GetDetailsUrl(number As String, url As String, base64EncodedHeaders As String) As String
    Dim client = New RestClient(url)
    client.AddDefaultHeader("x-altalio-licence", Setup.SharedLicenceNo)
    client.AddDefaultHeader("x-altalio-hash", mHash)

    Dim request = New RestRequest("GetCoupons", Method.[Get])
    request.AddQueryParameter("number", number)
    If Not String.IsNullOrWhiteSpace(base64EncodedHeaders) Then
      ' Each line is split at its first space, and trailing colons are trimmed from the name.
      ' "Authorization: Bearer a b" gives the header Authorization with the value "Bearer a b",
      ' and a line with no space gives a header with an empty value.
      For Each row In System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(base64EncodedHeaders)).Split(New String() {vbCrLf, vbLf}, StringSplitOptions.None)
        Dim parts = row.Split(New Char() {" "c}, 2)
        If parts.Length > 1 Then
          request.AddHeader(parts(0).TrimEnd(New Char() {":"c}), parts(1))
        Else
          request.AddHeader(parts(0).TrimEnd(New Char() {":"c}), String.Empty)
        End If
      Next
    End If

    Dim response = client.Execute(Of GetCouponsReturn)(request)

    ' Any status other than OK returns Nothing, including a request that never reached the
    ' server, so callers can tell a failure apart from an empty link.
    If response.StatusCode = Net.HttpStatusCode.OK Then
      If response.Data IsNot Nothing Then
        Return response.Data.details_url
      Else
        Return String.Empty
      End If
    Else
      Return Nothing
    End If
  End Function

  ''' <summary>
  ''' Sends its GET request to url itself, since no resource path is set. On HTTP 200 it returns
  ''' the deserialized body, which can be Nothing.
  ''' </summary>
  Public Shared Function CheckMember(number As String, url As String, base64EncodedHeaders As String, sendSMS As Boolean) As CheckMemberReturn
    Dim client = New RestClient(url)
    client.AddDefaultHeader("x-altalio-licence", Setup.SharedLicenceNo)
    client.AddDefaultHeader("x-altalio-hash", mHash)
    Dim request = New RestRequest(Method.[Get])
    request.AddQueryParameter("number", number)
    ' Sent as "true" or "false".
    request.AddQueryParameter("sendsms", sendSMS.ToString.ToLower)
    If Not String.IsNullOrWhiteSpace(base64EncodedHeaders) Then
      For Each row In System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(base64EncodedHeaders)).Split(New String() {vbCrLf, vbLf}, StringSplitOptions.None)
        Dim parts = row.Split(New Char() {" "c}, 2)
        If parts.Length > 1 Then
          request.AddHeader(parts(0).TrimEnd(New Char() {":"c}), parts(1))
        Else
          request.AddHeader(parts(0).TrimEnd(New Char() {":"c}), String.Empty)
        End If
      Next
    End If

    Dim response = client.Execute(Of CheckMemberReturn)(request)

    If response.StatusCode = Net.HttpStatusCode.OK Then
      Return response.Data
    Else
      ' A server error body that carries its own description is passed on unchanged. Otherwise a
      ' message is built from the status, such as "Server returned 404 Not Found".
      If Not String.IsNullOrWhiteSpace(response?.Data?.Message?.Description) Then
        Return response.Data
      Else
        Dim ret = New CheckMemberReturn
        ret.Message = New Message With {.Description = String.Format("Server returned {0} {1}. Check log for more details", response.StatusCode, response.StatusDescription)}
        Return ret
      End If
    End If
  End Function

  ''' <summary>
  ''' Converts the order to the service's order shape, then POSTs it as the JSON body to url.
  ''' Results and errors are handled the same way as in CheckMember.
  ''' </summary>
  Public Shared Function CalculateOrder(number As String, order As Order, url As String, base64EncodedHeaders As String) As CalculateOrderReturn
    Dim altalioOrder = OrderNotification.Order.GetOrder(order)
    Dim client = New RestClient(url)
    client.AddDefaultHeader("x-altalio-licence", Setup.SharedLicenceNo)
    client.AddDefaultHeader("x-altalio-hash", mHash)
    Dim request = New RestRequest(Method.Post)
    request.AddQueryParameter("number", number)
    If Not String.IsNullOrWhiteSpace(base64EncodedHeaders) Then
      For Each row In System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(base64EncodedHeaders)).Split(New String() {vbCrLf, vbLf}, StringSplitOptions.None)
        Dim parts = row.Split(New Char() {" "c}, 2)
        If parts.Length > 1 Then
          request.AddHeader(parts(0).TrimEnd(New Char() {":"c}), parts(1))
        Else
          request.AddHeader(parts(0).TrimEnd(New Char() {":"c}), String.Empty)
        End If
      Next
    End If
    request.AddJsonBody(altalioOrder)

    Dim respons = client.Execute(Of CalculateOrderReturn)(request)
    If respons.StatusCode = Net.HttpStatusCode.OK Then

      Return respons.Data

    Else

      If Not String.IsNullOrWhiteSpace(respons?.Data?.Message?.Description) Then
        Return respons.Data
      Else
        Dim ret = New CalculateOrderReturn
        ret.Message = New Message With {.Description = String.Format("Server returned {0} {1}. Check log for more details", respons.StatusCode, respons.StatusDescription)}
        Return ret
      End If
    End If
  End Function

  ''' <summary>
  ''' Deserialized from the service reply; AutoDiscounts and OptionalDiscounts stay Nothing when
  ''' the reply omits them.
  ''' </summary>
  Public Class CalculateOrderReturn
    Public Property Message As Message
    Public Property AutoDiscounts As List(Of Discount)
    Public Property OptionalDiscounts As List(Of OptionalDiscount)
  End Class

  ''' <summary>
  ''' Filled only by deserialization. The numeric fields are nullable, so a field missing from the
  ''' reply stays Nothing rather than zero.
  ''' </summary>
  Public Class Discount
    Inherits ObjectBase

    <ALTALIOAttribute(PELLANOR.PropertyType.ReadWrite, "", 100, "Eksten referanse")>
    Public Property ExternalRef As String
    <ALTALIOAttribute(PELLANOR.PropertyType.ReadWrite, "", 100, "Varenr")>
    Public Property ArticleNo As String
    <ALTALIOAttribute(PELLANOR.PropertyType.ReadWrite, "", 160, "Beskrivelse")>
    Public Property Description As String
    <ALTALIOAttribute(PELLANOR.PropertyType.ReadWrite, "", 240, "Ekstra info")>
    Public Property MoreInfo As String
    <ALTALIOAttribute(PELLANOR.PropertyType.ReadWrite, "0.###", 100, "Antall")>
    Public Property Qty As Decimal?
    <ALTALIOAttribute(PELLANOR.PropertyType.ReadWrite, "n", 100, "Pris")>
    Public Property Price As Decimal?
    <ALTALIOAttribute(PELLANOR.PropertyType.ReadWrite, "0.##", 100, "Rabatt")>
    Public Property Discount As Decimal?
    <ALTALIOAttribute(PELLANOR.PropertyType.ReadWrite, "n", 100, "Beløp")>
    Public Property Amount As Decimal?

    ''' <summary>
    ''' The ObjectBase persistence hooks are left empty because discounts are never read from or
    ''' written to the database.
    ''' </summary>
    Protected Overrides Sub InitMe()
    End Sub

    Protected Overrides Sub ClearMe()
    End Sub

    Protected Overrides Sub DeleteMe()
    End Sub

    Protected Overrides Sub SaveMe()
    End Sub

    ''' <summary>
    ''' Returning False reports that nothing was loaded from the reader.
    ''' </summary>
    Protected Overrides Function FetchMe(ByRef SqlReader As SqlClient.SqlDataReader, filter As String, closeReader As Boolean) As Boolean
      Return False
    End Function
  End Class

  ''' <summary>
  ''' Pairs a discount the user may choose with the service's message about it.
  ''' </summary>
  <ALTALIOClass("Message.Description,Discount.Description,Discount.MoreInfo", "", "Valgfri rabatt", "Valgfrie rabatter")>
  Public Class OptionalDiscount
    Inherits ObjectBase

    <ALTALIOAttribute(PELLANOR.PropertyType.ChildClass, "", 100, "Melding")>
    Public Property Message As Message
    <ALTALIOAttribute(PELLANOR.PropertyType.ChildClass, "", 100, "Rabatt")>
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
  ''' The property name matches the field name in the JSON reply, so deserialization can fill it.
  ''' </summary>
  Public Class GetCouponsReturn
    Public Property details_url As String
  End Class

  Public Class CheckMemberReturn
    Public Property Message As Message
    Public Property Member As Member
  End Class

  ''' <summary>
  ''' Carries the service's text, used both for server replies and for the status text built after
  ''' a failed call.
  ''' </summary>
  Public Class Message
    Inherits ObjectBase
    <ALTALIOAttribute(PELLANOR.PropertyType.ReadWrite, "", 500, "Beskrivelse")>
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
  ''' Member details returned by CheckMember, filled by deserialization from the reply.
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
