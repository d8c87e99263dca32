' Sends one plain text mail over SMTP (port 25 of SMTPServer, HELO SMTPHelo); Message tells each reply line.
Public Class SMTPClient

    Public Event Message(ByVal sMessage As String)

    Public SMTPServer As String
    Public SMTPHelo As String
    Public MailFrom As String
    Public MailTo As String
    Public MailSubject As String
    Public MailBody As String

    Public Function Send() As Boolean
        Try
            ' The constructor connects. Using closes the socket on each Return, and a failed
            ' lookup, connection or read lands in the Catch.
            Using oClient As New Net.Sockets.TcpClient(SMTPServer, 25)
                Dim oStream As Net.Sockets.NetworkStream = oClient.GetStream
                Dim oReader As New IO.StreamReader(oStream, Text.Encoding.ASCII)
                Dim oWriter As New IO.StreamWriter(oStream, Text.Encoding.ASCII) With {.NewLine = vbCrLf, .AutoFlush = True}
                If Not Reply(oReader, "220") Then Return False
                ' Each command must get a 2xx reply before the next one is sent.
                For Each sLine As String In {"HELO " & SMTPHelo, "MAIL FROM:<" & MailFrom & ">", "RCPT TO:<" & MailTo & ">"}
                    oWriter.WriteLine(sLine)
                    If Not Reply(oReader, "2") Then Return False
                Next
                oWriter.WriteLine("DATA")
                If Not Reply(oReader, "354") Then Return False
                ' The trailing vbCrLf plus the one WriteLine adds make the blank line that ends
                ' the header.
                oWriter.WriteLine("From: " & MailFrom & vbCrLf & "To: " & MailTo & vbCrLf & "Subject: " & MailSubject & vbCrLf)
                ' A body line that follows a CrLf and starts with "." gets a second dot, so the
                ' server does not read it as the end marker.
                oWriter.WriteLine(Replace(MailBody, vbCrLf & ".", vbCrLf & ".."))
                oWriter.WriteLine(".")
                If Not Reply(oReader, "250") Then Return False
                oWriter.WriteLine("QUIT")
                Return True
            End Using
        Catch ex As Exception
            RaiseEvent Message(ex.Message)
            Return False
        End Try
    End Function

    Private Function Reply(ByVal oReader As IO.StreamReader, ByVal sExpected As String) As Boolean
        Dim sLine As String
        Do
            sLine = oReader.ReadLine()
            If sLine Is Nothing Then Return False
            RaiseEvent Message(sLine)
        Loop While sLine.Length > 3 AndAlso sLine(3) = "-"c
        Return sLine.StartsWith(sExpected)
    End Function

End Class
