Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization
Imports Xunit

''' <summary>
''' The test side of the services' wire protocols and the database the tests run against (the SQL
''' Server stand-in: bash stubs/TdsServer/start.sh; TDS_SERVER, TDS_DATABASE, TDS_USER and
''' TDS_PASSWORD, by default this machine and start.sh's database and login).
''' </summary>
Friend Module Protocol
    Private Function Setting(name As String, fallBack As String) As String
        Dim value = Environment.GetEnvironmentVariable(name)
        Return If(String.IsNullOrEmpty(value), fallBack, value)
    End Function

    ''' <summary>
    ''' Built once from the environment, with defaults for any variable that is unset or empty.
    ''' </summary>
    Friend ReadOnly ConnectionString As String = "Server=" & Setting("TDS_SERVER", "127.0.0.1") & ";Database=" & Setting("TDS_DATABASE", "ALTALIO") &
        ";User=" & Setting("TDS_USER", "sa") & ";Password=" & Setting("TDS_PASSWORD", "TdsStub.1")

    Friend Function Scalar(sql As String, ParamArray values As Object()) As Object
        Using con As New SqlClient.SqlConnection(ConnectionString), cmd = con.CreateCommand()
            cmd.CommandText = sql
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("p" & i, values(i))
            Next
            con.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' Stream.Read may return fewer bytes than asked, so it loops until the buffer is full. A
    ''' return of 0 means the peer closed the connection early.
    ''' </summary>
    Private Sub ReadFully(stream As Stream, buffer As Byte())
        Dim got = 0
        While got < buffer.Length
            Dim n = stream.Read(buffer, got, buffer.Length - got)
            If n = 0 Then Throw New EndOfStreamException("connection closed after " & got & " bytes")
            got += n
        End While
    End Sub

    ''' <summary>The payment terminal's side of Nets (port 8777): a 24-byte header, F1 F1 F1 and 8
    ''' for a request, the XML's length in the last four bytes; the answer comes back with 9.</summary>
    Friend Function NetsRequest(xml As String) As XmlDocument
        Dim body = Encoding.UTF8.GetBytes(xml)
        Dim header(23) As Byte
        ' Byte 3 is 8 for a request. The answer must carry 9 there, and must echo bytes 8–11 and
        ' 16–19 as sent.
        header(0) = &HF1 : header(1) = &HF1 : header(2) = &HF1 : header(3) = 8
        header(8) = 11 : header(9) = 12 : header(10) = 13 : header(11) = 14
        header(16) = 21 : header(17) = 22 : header(18) = 23 : header(19) = 24
        For i = 0 To 3
            ' Both lengths are big-endian: bytes 4–7 hold the body length plus 16 and bytes 20–23
            ' hold the body length. For a 100-byte body, bytes 4–7 are 00 00 00 74 (116) and bytes
            ' 20–23 are 00 00 00 64 (100).
            header(4 + i) = CByte(((body.Length + 16) >> (24 - 8 * i)) And 255)
            header(20 + i) = CByte((body.Length >> (24 - 8 * i)) And 255)
        Next
        Using client As New TcpClient("127.0.0.1", 8777), stream = client.GetStream()
            ' Read calls give up after 20 seconds instead of hanging the test on a silent service.
            stream.ReadTimeout = 20000
            stream.Write(header, 0, 24)
            stream.Write(body, 0, body.Length)
            Dim answer(23) As Byte
            ReadFully(stream, answer)
            Assert.Equal("F1-F1-F1-09", BitConverter.ToString(answer, 0, 4))
            Assert.Equal("0B-0C-0D-0E", BitConverter.ToString(answer, 8, 4))
            Assert.Equal("15-16-17-18", BitConverter.ToString(answer, 16, 4))
            ' Rebuilds the big-endian length from bytes 20–23. VB array bounds are inclusive,
            ' hence the -1.
            Dim data(answer(20) * 16777216 + answer(21) * 65536 + answer(22) * 256 + answer(23) - 1) As Byte
            ReadFully(stream, data)
            Dim doc As New XmlDocument
            doc.LoadXml(Encoding.UTF8.GetString(data))
            Return doc
        End Using
    End Function

    ''' <summary>The hand-held's side of the waiter protocol: a 19-byte header "PCK" 1, application
    ''' 1, command, result, key, frame and length (little-endian), then UTF-8 data.</summary>
    Friend Function WaiterRequest(port As Integer, command As Byte, key As Integer, data As String, ByRef result As Byte) As String
        Dim body = Encoding.UTF8.GetBytes(data)
        Dim header(18) As Byte
        ' BitConverter writes little-endian, so each field lands in the byte order the header
        ' expects. Byte 6, the result field, stays 0 in a request.
        Array.Copy(BitConverter.GetBytes(&H14B4350), 0, header, 0, 4)
        header(4) = 1 : header(5) = command
        Array.Copy(BitConverter.GetBytes(key), 0, header, 7, 4)
        Array.Copy(BitConverter.GetBytes(77), 0, header, 11, 4)
        Array.Copy(BitConverter.GetBytes(body.Length), 0, header, 15, 4)
        Using client As New TcpClient("127.0.0.1", port), stream = client.GetStream()
            stream.ReadTimeout = 20000
            stream.Write(header, 0, 19)
            stream.Write(body, 0, body.Length)
            Dim answer(18) As Byte
            ReadFully(stream, answer)
            Assert.Equal("50-43-4B-02-01", BitConverter.ToString(answer, 0, 5))
            ' The answer must echo the command, the key and the frame value 77. Only byte 6
            ' carries the service's result back.
            Assert.Equal(command, answer(5))
            Assert.Equal(key, BitConverter.ToInt32(answer, 7))
            Assert.Equal(77, BitConverter.ToInt32(answer, 11))
            result = answer(6)
            ' The answer's body length is in bytes 15–18, little-endian like the request.
            Dim bytes(BitConverter.ToInt32(answer, 15) - 1) As Byte
            ReadFully(stream, bytes)
            Return Encoding.UTF8.GetString(bytes)
        End Using
    End Function

    Friend Function ToXml(value As Object) As String
        ' An empty namespace mapping keeps the serializer from adding its default xsi and xsd
        ' declarations.
        Dim ns As New XmlSerializerNamespaces(New XmlQualifiedName() {XmlQualifiedName.Empty})
        Using writer As New StringWriter
            ' The serializer is built for the runtime type, so a derived object serializes with
            ' all of its own members.
            Call New XmlSerializer(value.GetType()).Serialize(writer, value, ns)
            Return writer.ToString()
        End Using
    End Function

    ''' <summary>The port a waiter listener took (it listens on the last port used, or any free one).</summary>
    Friend Function ListenerPort(service As Object) As Integer
        ' Reads the service's private instance field named TcpListener through reflection. The
        ' field's listener gives the port actually bound.
        Dim field = service.GetType().GetField("TcpListener", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Return CType(CType(field.GetValue(service), TcpListener).LocalEndpoint, IPEndPoint).Port
    End Function

    Friend Function PostJson(port As Integer, path As String, json As String) As String
        Using web As New WebClient
            web.Headers(HttpRequestHeader.ContentType) = "application/json"
            web.Encoding = Encoding.UTF8
            ' UploadString sends a POST and returns the response body decoded as UTF-8.
            Return web.UploadString("http://127.0.0.1:" & port & path, json)
        End Using
    End Function

    Friend Function Sha1Hex(text As String) As String
        Using sha As New System.Security.Cryptography.SHA1CryptoServiceProvider
            ' SHA-1 of the Windows-1252 bytes as 40 uppercase hex characters, two per byte.
            Return String.Concat(sha.ComputeHash(Encoding.GetEncoding(1252).GetBytes(text)).Select(Function(b) b.ToString("X2")))
        End Using
    End Function
End Module
