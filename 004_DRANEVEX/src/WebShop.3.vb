' Wraps the shop's web service in shared functions that return strings. Each link lookup builds a
' new service client, points it at mWsUrl when that field holds text, passes mObsatiaId and
' mPassword, and turns any exception into an empty string. The order fetch and stock update return
' the Message from GetOrders or UpdateStockCount, or the exception's message on failure.
Imports System.ComponentModel
Imports PELLANOR

Partial Public Class WebShop
    Implements INotifyPropertyChanged

    Public Shared Function GetReceiptUrl(ByVal orderId As Integer) As String
        Dim time = Database.GetDateTime()
        Dim serv As New no.obsatia.webshop.WebshopWSService
        If mWsUrl <> String.Empty Then serv.Url = mWsUrl
        Try
            Return serv.getReceiptURL(mObsatiaId, mPassword, orderId)
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    Public Shared Function getArticleURL(ByVal articleId As Integer) As String
        Dim time = Database.GetDateTime()
        Dim serv As New no.obsatia.webshop.WebshopWSService
        If mWsUrl <> String.Empty Then serv.Url = mWsUrl
        Try
            Return serv.getArticleURL(mObsatiaId, mPassword, articleId)
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function


    Public Shared Function GetOrderInfoUrl(ByVal orderId As Integer) As String
        Dim time = Database.GetDateTime()
        Dim serv As New no.obsatia.webshop.WebshopWSService
        If mWsUrl <> String.Empty Then serv.Url = mWsUrl
        Try
            Return serv.getOrderInfoURL(mObsatiaId, mPassword, orderId)
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    Public Shared Function GetOrdersNow() As String
        Try
            Return GetOrders(0).Message
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    Public Shared Function UpdateArticleStock(ByVal articleId As Integer) As String
        Try
            Return UpdateStockCount(articleId).Message
        Catch ex As Exception
            Return ex.Message
        End Try

    End Function

End Class
