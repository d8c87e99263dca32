' Types for the answers of the e-mail web service. SendEmailReturn carries the answer and
' AttachmentTypeEnum the kinds of attachment, both serialized in the service's XML namespace.
' Three delegates and their event argument classes report the end of asynchronous SendEmail,
' SendEmailWithoutTracking and ReSendEmail calls. The two derived argument classes reuse the
' base's Result.
Imports System.ComponentModel

Namespace no.galderel.webservices
    ''' <summary>
    ''' The answer of the e-mail service: ErrorMessage is empty when the mail was sent.
    ''' </summary>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://WebServices.GaldeRel.no/WebServices")>
    Public Class SendEmailReturn
        Public Property EmailId As Integer
        Public Property ErrorMessage As String
    End Class

    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://WebServices.GaldeRel.no/WebServices")>
    Public Enum AttachmentTypeEnum
        ''' <summary>
        ''' Unknown is the enum's default (0) value.
        ''' </summary>
        Unknown
        Pdf
        Image
        Text
        Faktura
    End Enum

    Public Delegate Sub SendEmailWithoutTrackingCompletedEventHandler(ByVal sender As Object, ByVal e As SendEmailWithoutTrackingCompletedEventArgs)
    Public Delegate Sub SendEmailCompletedEventHandler(ByVal sender As Object, ByVal e As SendEmailCompletedEventArgs)
    Public Delegate Sub ReSendEmailCompletedEventHandler(ByVal sender As Object, ByVal e As ReSendEmailCompletedEventArgs)

    ''' <summary>
    ''' The result of an asynchronous call: the SendEmailReturn the service answered.
    ''' </summary>
    Public Class SendEmailWithoutTrackingCompletedEventArgs
        Inherits AsyncCompletedEventArgs
        ''' <summary>
        ''' Output values of the asynchronous call; only element 0 is read.
        ''' </summary>
        Private results() As Object
        Friend Sub New(ByVal results() As Object, ByVal exception As Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        Public ReadOnly Property Result() As SendEmailReturn
            Get
                ' Throws when the call failed or was cancelled, so results is read only after a
                ' successful call.
                RaiseExceptionIfNecessary()
                Return CType(results(0), SendEmailReturn)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Adds nothing to its base; only the type differs per operation.
    ''' </summary>
    Public Class SendEmailCompletedEventArgs
        Inherits SendEmailWithoutTrackingCompletedEventArgs
        Friend Sub New(ByVal results() As Object, ByVal exception As Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(results, exception, cancelled, userState)
        End Sub
    End Class

    Public Class ReSendEmailCompletedEventArgs
        Inherits SendEmailWithoutTrackingCompletedEventArgs
        Friend Sub New(ByVal results() As Object, ByVal exception As Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(results, exception, cancelled, userState)
        End Sub
    End Class
End Namespace
