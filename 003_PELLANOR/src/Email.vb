' Sends e-mail through the EmailTracking web service in two ways. The shared SendEmail opens a
' service for one call, disposes it and turns every outcome into a string, empty on success, so it
' never throws to the caller. SendEmailAsync keeps its service in mService, routes both completed
' events to ServiceCompleted and reports through SendEmailAsyncResult. CancelAsyncEmail acts on
' that same service. The MakeAttachment overloads build the EmailAttachment objects that both
' paths send.
Imports System.ComponentModel
Imports System.IO
Imports PELLANOR.no.galderel.webservices

''' <summary>
''' Sends e-mail through the program's e-mail web service (no.galderel.webservices.EmailTracking,
''' whose address is the setting PELLANOR_no_galderel_webservices_EmailTracking). SendEmail returns
''' an empty string when the mail is sent, else the error text.
''' </summary>
Public Class Email
    Public Class SendEmailAsyncResultEventArgs
        Inherits EventArgs
        Public Property Cancelled As Boolean
        Public Property EmailResult As String
    End Class

    Public Event SendEmailAsyncResult As EventHandler(Of SendEmailAsyncResultEventArgs)
    ''' <summary>
    ''' Replaced on every SendEmailAsync call, so CancelAsyncEmail only reaches the most recent
    ''' send.
    ''' </summary>
    Private mService As EmailTracking

    Public Shared Function SendEmail(ByVal Tracking As Boolean, ByVal LicenceNo As String, ByVal From As String, ByVal Name As String, ByVal Recipient As String, ByVal Cc As String, ByVal Bcc As String, ByVal Subject As String, ByVal Body As String, Optional ByVal Attachments As IEnumerable(Of EmailAttachment) = Nothing) As String
        Try
            Using service As New EmailTracking
                ' Nothing becomes an empty array, so the service always receives an array.
                Dim files() As EmailAttachment = If(Attachments Is Nothing, New EmailAttachment() {}, Attachments.ToArray)
                Dim result As SendEmailReturn
                If Tracking Then
                    ' Cc and Bcc are passed only on the untracked call.
                    result = service.SendEmail(LicenceNo, String.Empty, From, Name, Recipient, Subject, Body, files)
                Else
                    result = service.SendEmailWithoutTracking(String.Empty, From, Name, Recipient, Subject, Body, files, LicenceNo, Cc, Bcc)
                End If
                ' A missing reply gives a fixed message, so Nothing never reaches the caller.
                Return If(result Is Nothing, "Intet svar fra e-posttjenesten", result.ErrorMessage)
            End Using
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Unlike SendEmail, this form takes no Cc or Bcc, and the untracked call sends both empty.
    ''' UserToken travels with the request so that CancelAsyncEmail can name it.
    ''' </summary>
    Public Sub SendEmailAsync(ByVal Tracking As Boolean, ByVal LicenceNo As String, ByVal From As String, ByVal Name As String, ByVal Recipient As String, ByVal Subject As String, ByVal Body As String, ByVal UserToken As Object, ByVal Attachments() As EmailAttachment)
        mService = New EmailTracking
        AddHandler mService.SendEmailWithoutTrackingCompleted, AddressOf ServiceCompleted
        AddHandler mService.SendEmailCompleted, AddressOf ServiceCompleted
        If Tracking Then
            mService.SendEmailAsync(LicenceNo, String.Empty, From, Name, Recipient, Subject, Body, Attachments, UserToken)
        Else
            mService.SendEmailWithoutTrackingAsync(String.Empty, From, Name, Recipient, Subject, Body, Attachments, LicenceNo, String.Empty, String.Empty, UserToken)
        End If
    End Sub

    ''' <summary>
    ''' Both operations answer with the same event arguments (SendEmailCompletedEventArgs inherits them).
    ''' </summary>
    Private Sub ServiceCompleted(ByVal sender As Object, ByVal e As SendEmailWithoutTrackingCompletedEventArgs)
        Dim text As String = String.Empty
        ' An error wins over everything else. A cancelled send without an error yields empty text,
        ' so a handler must check Cancelled before reading an empty EmailResult as sent.
        If e.Error IsNot Nothing Then
            text = e.Error.Message
        ElseIf Not e.Cancelled AndAlso e.Result IsNot Nothing Then
            text = e.Result.ErrorMessage
        End If
        RaiseEvent SendEmailAsyncResult(Me, New SendEmailAsyncResultEventArgs With {.Cancelled = e.Cancelled, .EmailResult = text})
    End Sub

    Public Sub CancelAsyncEmail(ByVal UserToken As Object)
        If mService IsNot Nothing Then mService.CancelAsync(UserToken)
    End Sub

    Public Shared Function MakeAttachment(ByVal FileName As String, ByVal Name As String, Optional ByVal Type As AttachmentTypeEnum = AttachmentTypeEnum.Unknown, Optional ByVal Id As Integer = 0) As EmailAttachment
        ' If only replaces Nothing: a Name of Nothing takes the file's name from the path, while
        ' an empty Name stays empty. The file is read whole here, so a missing file throws to the
        ' caller.
        Return MakeAttachment(File.ReadAllBytes(FileName), If(Name, Path.GetFileName(FileName)), Type, Id)
    End Function

    Public Shared Function MakeAttachment(ByVal Data() As Byte, ByVal Name As String, Optional ByVal Type As AttachmentTypeEnum = AttachmentTypeEnum.Unknown, Optional ByVal Id As Integer = 0) As EmailAttachment
        Return New EmailAttachment With {.Data = Data, .Name = Name, .AttachmentType = Type, .AttachmentId = Id, .Guid = System.Guid.NewGuid}
    End Function
End Class
