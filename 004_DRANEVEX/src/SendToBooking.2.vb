' Posts point-of-sale data to the hotel booking system chosen by the BookingSystem value given to
' the constructor. It talks to that system over TCP (with "host:port" in the path) or through a
' shared exchange directory. VerifyRoom asks whether a room may be charged, DebitRoom posts an
' order to the room, and EodPosting totals a day's figures per account and per payment type and
' sends them as one batch, which only the Hot2 variants accept. Each public call returns True or
' False and leaves a user-facing text in mReturnMessage, read through ReturnMessage, so callers
' should read it after each call. Each branch opens its own connection or files, so calls share
' only the constructor settings and the lazily created printing setup.
Imports System.ComponentModel
Imports System.Net.Sockets
Imports System.Text
Imports PELLANOR

Public Class SendToBooking
    ''' <summary>
    ''' Outcome text of the most recent call: either a fixed error text or the message the booking
    ''' system sent back. The branches set it before returning, but branches that only write to the
    ''' console leave the previous text in place.
    ''' </summary>
    Private mReturnMessage As String
    ''' <summary>
    ''' Holds "host:port" for the TCP branches, which split it on ':' and convert the second part
    ''' with CInt (e.g. "server:4000" gives host "server" and port 4000). For the Hotsoft file
    ''' exchange it holds a directory instead.
    ''' </summary>
    Private mPath As String
    ''' <summary>
    ''' Terminal number placed in every request. It is formatted to three digits ("007") for
    ''' Hotsoft/Hot2 records and exchange file names, and to two digits ("07") for Spirit and
    ''' Picasso.
    ''' </summary>
    Private mTerminal As Int32
    ''' <summary>
    ''' Description text for debit lines built per VAT group and for end-of-day account lines; it is
    ''' also appended unpadded to Monsternett debit messages.
    ''' </summary>
    Private mDescription As String
    ''' <summary>
    ''' Maps a VAT percentage (e.g. 25) to the booking-system account used when an order line has no
    ''' account mapping of its own. A percentage missing from this map makes the debit or end-of-day
    ''' call fail with a message naming it.
    ''' </summary>
    Private mVatAccounts As Dictionary(Of Decimal, Int32)
    ''' <summary>
    ''' Selects the branch taken in every public method and is fixed at construction.
    ''' </summary>
    Private mBookingSystem As BookingSystem
    ''' <summary>
    ''' Created on first use in DebitRoom, only to get InvoiceFeeName for fee lines, and reused by
    ''' later calls on the same instance.
    ''' </summary>
    Private mSetupPrinting As SetupPrinting


    ''' <summary>
    ''' Read after each call to show the user why it failed or what text the booking system sent
    ''' back.
    ''' </summary>
    Public ReadOnly Property ReturnMessage As String
        Get
            Return mReturnMessage
        End Get
    End Property

    ''' <summary>
    ''' Only stores the settings; no connection or file is touched until a public method runs, so a
    ''' bad path shows up as a False result from the first call.
    ''' </summary>
    Public Sub New(ByVal BookingSystem As BookingSystem, ByVal Path As String, ByVal Terminal As Int32, ByVal Description As String, ByVal VatAccounts As Dictionary(Of Decimal, Int32))
        mPath = Path
        mTerminal = Terminal
        mDescription = Description
        mVatAccounts = VatAccounts
        mBookingSystem = BookingSystem
    End Sub
    ''' <summary>
    ''' Asks the selected booking system whether RoomNo can be charged and returns True only when
    ''' the system answers with its positive status. Amount is sent only in the Monsternett and
    ''' Picasso requests; the other branches ignore it.
    ''' </summary>
    Public Function VerifyRoom(ByVal RoomNo As String, ByVal Amount As Decimal) As Boolean
        Dim Path() As String
        Select Case mBookingSystem
            Case BookingSystem.Hot2, BookingSystem.Hot2Specified
                ' Host and port come from mPath split on ':'. Fewer than two parts is rejected
                ' before any socket is created.
                Path = mPath.Split(":")
                If Path.Length < 2 Then
                    mReturnMessage = "Feil i oppsettet for Hotsoft. Sjekk path (IPadresse:Port)"
                    Return False
                End If
                ' The Using block disposes the socket on every return inside it, in addition to
                ' the explicit Close calls.
                Using Socket As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                    Try
                        ' CInt on a non-numeric port throws inside this Try as well, so a bad port
                        ' is reported as a connection failure.
                        Socket.Connect(Path(0), CInt(Path(1)))
                    Catch Ex As Exception
                        mReturnMessage = "Kunne ikke koble til Hotsoft server " & mPath
                        Socket.Close()
                        Return False
                    End Try

                    If Socket.Connected = False Then
                        mReturnMessage = "Kunne ikke koble til Hotsoft server " & mPath
                        Socket.Shutdown(SocketShutdown.Both)
                        Socket.Close()
                        Return False
                    End If
                    Dim List As New List(Of Byte)
                    ' The request and the reply are encoded and decoded with the same code page,
                    ' so text in both directions is handled consistently.
                    Dim Encoding As Encoding = System.Text.Encoding.GetEncoding(865)
                    ' Request record '01': the code, four spaces, the three-digit terminal, ' 1 ',
                    ' then the room right-aligned in six characters and cut to six. For example,
                    ' room "12" becomes "    12" and "1234567" becomes "123456".
                    List.AddRange(Encoding.GetBytes("01" & "    " & mTerminal.ToString("000") & " 1 " & RoomNo.PadLeft(6).Substring(0, 6) & vbNewLine))
                    ' Prefixes the body with its length as six digits. The body above is 20
                    ' characters including the CR LF, so if each character encodes to one byte the
                    ' frame starts with "000020".
                    List.InsertRange(0, Encoding.GetBytes(List.Count.ToString("000000")))
                    Dim Transmitted As Int32
                    Try
                        Transmitted = Socket.Send(List.ToArray)
                    Catch Ex As Exception
                        mReturnMessage = "Kunne ikke sende data til HotSoft"
                        Socket.Shutdown(SocketShutdown.Both)
                        Socket.Close()
                        Return False
                    End Try
                    ' Socket.Send can return fewer bytes than requested; a short send is treated
                    ' as a failure rather than retried.
                    If Transmitted <> List.Count Then
                        mReturnMessage = "Hele meldingen ble ikke sendt til Hotsoft"
                        Socket.Shutdown(SocketShutdown.Both)
                        Socket.Close()
                        Return False
                    End If
                    Dim Bytes(5) As Byte
                    If Socket.Connected = False Then
                        mReturnMessage = "Hotsoft server lukket tilkoblingen"
                        Socket.Shutdown(SocketShutdown.Both)
                        Socket.Close()
                        Return False
                    End If
                    Try
                        Socket.ReceiveTimeout = 10000
                        ' The reply uses the same framing: six digits giving the length of what
                        ' follows. Receive waits up to ten seconds and reads at most six bytes
                        ' into Bytes.
                        Socket.Receive(Bytes, 6, SocketFlags.None)
                        Dim SizeOfText As String = Encoding.GetString(Bytes)
                        Dim BytesToExpect As Int32
                        ' A prefix that does not parse as an integer goes to the 'invalid answer'
                        ' branch, which warns that the data was already sent.
                        If Int32.TryParse(SizeOfText, BytesToExpect) Then
                            Dim Response(BytesToExpect - 1) As Byte
                            Dim BytesReceived As Int32
                            Dim TotalBytesReceived As Int32
                            ' Loops because one Receive may return only part of the body. Each
                            ' call asks for the remaining count at the current offset: with 40
                            ' bytes expected and 25 received, it asks for 15 at offset 25.
                            While TotalBytesReceived < BytesToExpect
                                BytesReceived = Socket.Receive(Response, TotalBytesReceived, BytesToExpect - TotalBytesReceived, SocketFlags.None)
                                TotalBytesReceived += BytesReceived
                            End While
                            SizeOfText = Encoding.GetString(Response)
                            ' The status is characters 3 and 4 of the body, and "01" means
                            ' accepted. On both outcomes the text from position 25 on becomes the
                            ' message, so the user sees the server's own wording.
                            If SizeOfText.Substring(3, 2) = "01" Then
                                mReturnMessage = SizeOfText.Substring(25).Trim
                                Socket.Shutdown(SocketShutdown.Both)
                                Socket.Close()
                                Return True
                            End If
                            mReturnMessage = SizeOfText.Substring(25).Trim
                            Socket.Shutdown(SocketShutdown.Both)
                            Socket.Close()
                            Return False
                        Else
                            mReturnMessage = "Ugyldig svar fra HotSoft. Sjekk manuelt i HotSoft! Data ble sendt fra GaldeRel!"
                            Socket.Shutdown(SocketShutdown.Both)
                            Socket.Close()
                            Return False
                        End If
                    Catch ex As Exception
                        mReturnMessage = "Ikke svar fra HotSoft. Sjekk manuelt i HotSoft! Data ble sendt fra GaldeRel!"
                        Socket.Shutdown(SocketShutdown.Both)
                        Socket.Close()
                        Return False
                    End Try
                End Using

            Case BookingSystem.Hotsoft, BookingSystem.HotsoftSpecified
                ' File exchange: mPath must be an existing directory shared with the booking
                ' system.
                If IO.Directory.Exists(mPath) = False Then
                    mReturnMessage = "Sti for utveksling av data eksiterer ikke"
                    Return False
                End If

                ' Removes old request and reply files for this terminal first (File.Delete does
                ' nothing when the file is absent), so a reply left from an earlier call cannot be
                ' taken for this one. With terminal 7 the names are POS_SEND.007 and POS_READ.007.
                IO.File.Delete(IO.Path.Combine(mPath, "POS_SEND." & mTerminal.ToString("000")))
                IO.File.Delete(IO.Path.Combine(mPath, "POS_READ." & mTerminal.ToString("000")))
                ' The request is written under a temporary name and then renamed, so POS_SEND only
                ' appears once its content is complete.
                Dim SW As New IO.StreamWriter(IO.Path.Combine(mPath, "Temp." & mTerminal.ToString("000")))

                ' Same '01' record as the socket variant but without the length prefix; WriteLine
                ' ends it with a newline.
                SW.WriteLine("01" & "    " & mTerminal.ToString("000") & " 1 " & RoomNo.PadLeft(6).Substring(0, 6))

                SW.Close()

                IO.File.Move(IO.Path.Combine(mPath, "Temp." & mTerminal.ToString("000")), IO.Path.Combine(mPath, "POS_SEND." & mTerminal.ToString("000")))
                Dim Start As Date = Date.Now
                ' Polls every 250 ms until POS_READ appears and returns False once the elapsed
                ' seconds exceed 15.
                Do Until IO.File.Exists(IO.Path.Combine(mPath, "POS_READ." & mTerminal.ToString("000")))
                    If (Date.Now - Start).Seconds > 15 Then
                        mReturnMessage = "Ikke svar fra HotSoft"
                        Return False
                    Else
                        System.Threading.Thread.Sleep(250)
                    End If
                Loop
                ' Waits another 250 ms after the file appears before opening it, so a reply still
                ' being written has a moment to complete.
                System.Threading.Thread.Sleep(250)
                Dim FileRead As IO.StreamReader = New IO.StreamReader(IO.Path.Combine(mPath, "POS_READ." & mTerminal.ToString("000")))
                ' An empty file, or a first line shorter than five characters, counts as a blank
                ' answer because the status sits at positions 3 and 4.
                If FileRead.EndOfStream = True Then
                    FileRead.Close()
                    mReturnMessage = "Blankt svar fra HotSoft"
                    Return False
                End If
                Dim Returned As String = FileRead.ReadLine
                FileRead.Close()
                If Returned.Length < 5 Then
                    mReturnMessage = "Blankt svar fra HotSoft"
                    Return False
                End If
                ' Only the first line is read. "01" at positions 3–4 means accepted, and
                ' characters 25 to 54 carry the message either way.
                If Returned.Substring(3, 2) = "01" Then
                    mReturnMessage = Returned.Substring(25, 30).Trim
                    Return True
                End If
                mReturnMessage = Returned.Substring(25, 30).Trim
                Return False

            Case BookingSystem.Monsternett
                Path = mPath.Split(":")
                If Path.Length < 2 Then
                    mReturnMessage = "Feil i oppsettet for Monsternett. Sjekk path (IPadresse:Port)"
                    Return False
                End If

                Dim Client As TcpClient = New TcpClient()
                Try
                    Client.Connect(Path(0), CInt(Path(1)))
                Catch Ex As Exception

                    mReturnMessage = "Kunne ikke koble til Monsternett server " & mPath
                    Return False
                End Try
                Dim Stream As NetworkStream = Client.GetStream

                If Stream.CanWrite Then
                    ' Verify request: '1', the room zero-padded to six, the amount in hundredths
                    ' as ten digits, then '25'. For example, room "12" and 149.90 give "1"
                    ' "000012" "0000014990" "25".
                    Dim Data() As Byte = System.Text.Encoding.UTF8.GetBytes("1" & RoomNo.PadLeft(6, "0") & (Amount * 100D).ToString("0000000000") & "25")
                    Stream.Write(Data, 0, Data.Length)
                Else
                    mReturnMessage = "Ingen tilgang til å skrive til Monsternett serveren..."
                    Stream.Close()
                    Client.Close()
                    Return False
                End If

                If Stream.CanRead Then
                    Dim buffer(100) As Byte
                    ' Read waits at most five seconds, and a timeout throws into the 'no answer'
                    ' branch. The whole 101-byte buffer is decoded, including any bytes that were
                    ' never filled.
                    Stream.ReadTimeout = 5000
                    Try
                        Stream.Read(buffer, 0, 100)
                    Catch ex As Exception
                        mReturnMessage = "Ikke svar fra Monsternett"
                        Client.Close()
                        Stream.Close()
                        Return False
                    End Try
                    Dim Response As String = System.Text.Encoding.UTF8.GetString(buffer)

                    ' The first character is the verdict. '1' means accepted, with up to 30
                    ' characters of message after it; '0' means refused, with the reason from
                    ' position 31 on; anything else is an invalid answer.
                    Select Case Response.Substring(0, 1)
                        Case "1"
                            If Response.Length > 30 Then
                                mReturnMessage = Response.Substring(1, 30).Trim
                            Else
                                mReturnMessage = Response.Substring(1).Trim
                            End If
                            Client.Close()
                            Stream.Close()
                            Return True
                        Case "0"
                            If Response.Length > 30 Then
                                mReturnMessage = Response.Substring(31).Trim
                            Else
                                mReturnMessage = "Ikke OK. (Ingen melding fra Monsternett)"
                            End If
                            Client.Close()
                            Stream.Close()
                            Return False
                        Case Else
                            mReturnMessage = "Ugyldig svar fra Monsternett"
                            Client.Close()
                            Stream.Close()
                            Return False
                    End Select
                Else
                    mReturnMessage = "Ingen tilgang til å lese fra Monsternett server..."
                    Client.Close()
                    Stream.Close()
                    Return False
                End If

            Case BookingSystem.Spirit
                Path = mPath.Split(":")
                If Path.Length < 2 Then
                    mReturnMessage = "Feil i oppsettet for Spirit. Sjekk path (IPadresse:Port)"
                    Return False
                End If

                Dim Client As TcpClient = New TcpClient()
                Try
                    Client.Connect(Path(0), CInt(Path(1)))
                Catch Ex As Exception

                    mReturnMessage = "Kunne ikke koble til Spirit server " & mPath
                    Return False
                End Try

                Dim Stream As NetworkStream = Client.GetStream

                If Stream.CanWrite Then
                    ' Spirit request framed by STX (Chr(2)) and ETX (Chr(3)): '001', the word
                    ' REQUEST padded to 30, the room zero-padded to four, fixed fields, the
                    ' two-digit terminal and '0001'.
                    Dim Buffer() As Byte = System.Text.Encoding.ASCII.GetBytes(Chr(2) & "001" & "REQUEST".PadRight(30) & RoomNo.PadLeft(4, "0") & "00D" & "0000000000000000000000000" & "101" & mTerminal.ToString("00") & "0001" & Chr(3))
                    Stream.Write(Buffer, 0, Buffer.Length)
                Else
                    mReturnMessage = "Ingen tilgang til å skrive til Spirit serveren..."
                    Stream.Close()
                    Client.Close()
                    Return False

                End If

                If Stream.CanRead Then
                    Dim buffer(100) As Byte
                    ' A single Read takes up to 100 bytes, and the reply is then decoded as ASCII
                    ' over the full buffer.
                    Stream.Read(buffer, 0, 100)
                    Dim Response As String = System.Text.Encoding.ASCII.GetString(buffer)
                    ' Characters 1 to 3 hold the reply type (position 0 is skipped). '010' means
                    ' accepted and '030' means refused, with the message in characters 4 to 33;
                    ' any other type is treated as invalid.
                    Select Case Response.Substring(1, 3)
                        Case "010"
                            mReturnMessage = Response.Substring(4, 30).Trim
                            Client.Close()
                            Stream.Close()
                            Return True
                        Case "030"
                            mReturnMessage = Response.Substring(4, 30).Trim
                            Client.Close()
                            Stream.Close()
                            Return False
                        Case Else
                            mReturnMessage = "Ugyldig svar fra Spirit"
                            Client.Close()
                            Stream.Close()
                            Return False
                    End Select
                Else
                    Console.WriteLine("Ingen tilgang til å lese fra Spirit server...")
                    Client.Close()
                    Stream.Close()
                    Return False
                End If

            Case BookingSystem.Picasso, BookingSystem.PicassoItemized
                Path = mPath.Split(":")
                If Path.Length < 2 Then
                    mReturnMessage = "Feil i oppsettet for Picasso. Sjekk path (IPadresse:Port)"
                    Return False
                End If

                ' The nested Using blocks dispose the stream and the client on every return inside
                ' them, so this branch has no explicit Close calls.
                Using Client = New TcpClient()
                    Try
                        Client.Connect(Path(0), CInt(Path(1)))
                    Catch Ex As Exception
                        mReturnMessage = "Kunne ikke koble til Picasso server " & mPath
                        Return False
                    End Try

                    Using Stream = Client.GetStream
                        If Stream.CanWrite Then
                            ' Picasso verify request '001': the room zero-padded to ten, '000', 30
                            ' blanks, and the amount in hundredths signed to eleven digits (149.90
                            ' gives "+00000014990", -50 gives "-00000005000"). Fixed fields and
                            ' the two-digit terminal follow, framed by STX/ETX.
                            Dim Buffer() As Byte = Encoding.ASCII.GetBytes(Chr(2) & "001" & RoomNo.PadLeft(10, "0") & "000" & String.Empty.PadRight(30) & (Amount * 100D).ToString("+00000000000;-00000000000") & "00010000000000" & mTerminal.ToString("00") & "00000000001" & Chr(3))
                            Stream.Write(Buffer, 0, Buffer.Length)
                        Else
                            mReturnMessage = "Ingen tilgang til å skrive til Picasso serveren..."
                            Return False
                        End If

                        ' The reply read below waits at most five seconds.
                        Stream.ReadTimeout = 5000
                        Stream.WriteTimeout = 3000
                        If Stream.CanRead Then
                            Dim buffer(100) As Byte
                            Stream.Read(buffer, 0, 100)
                            Dim Response As String = System.Text.Encoding.ASCII.GetString(buffer)
                            ' '010' accepts and '030' refuses; in both cases the message comes
                            ' from characters 17 to 46.
                            Select Case Response.Substring(1, 3)
                                Case "010"
                                    mReturnMessage = Response.Substring(17, 30).Trim
                                    Return True
                                Case "030"
                                    mReturnMessage = Response.Substring(17, 30).Trim
                                    Return False
                                Case Else
                                    mReturnMessage = "Ugyldig svar fra Picasso"
                                    Return False
                            End Select
                        Else
                            Console.WriteLine("Ingen tilgang til å lese fra Picasso server...")
                            Return False
                        End If
                    End Using
                End Using

            Case Else
                ' Any BookingSystem value without a branch above is refused here.
                mReturnMessage = "Ugyldig valgt bookingsystem"
                Return False

        End Select


    End Function

    ''' <summary>
    ''' Posts Order to RoomNo. Hot2 and Hotsoft send one record per order line in their 'Specified'
    ''' variants and one per VAT group otherwise. Monsternett sends one message per VAT group,
    ''' Spirit and plain Picasso send one total, and PicassoItemized sends one message per order
    ''' line. True means the whole order was accepted; failures after part of it went through
    ''' produce a message asking for a manual check.
    ''' </summary>
    Public Function DebitRoom(ByVal RoomNo As String, ByVal Order As DRANEVEX.Order) As Boolean
        Dim Path() As String
        Select Case mBookingSystem
            Case BookingSystem.Hot2, BookingSystem.Hot2Specified
                Path = mPath.Split(":")
                If Path.Length < 2 Then
                    mReturnMessage = "Feil i oppsettet for Hotsoft. Sjekk path (IPadresse:Port)"
                    Return False
                End If
                Using Socket As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                    Try
                        Socket.Connect(Path(0), CInt(Path(1)))
                    Catch Ex As Exception
                        mReturnMessage = "Kunne ikke koble til Hotsoft server " & mPath
                        Socket.Close()
                        Return False
                    End Try
                    If Socket.Connected = False Then
                        mReturnMessage = "Kunne ikke koble til Hotsoft server " & mPath
                        Socket.Shutdown(SocketShutdown.Both)
                        Socket.Close()
                        Return False
                    End If
                    Dim List As New List(Of Byte)
                    Dim Encoding As Encoding = System.Text.Encoding.GetEncoding(865)
                    ' A fixed number format, so amounts always use '.' as the decimal separator
                    ' with no grouping, whatever the machine's culture. For example, 1234.5 with
                    ' the record format becomes "0001234.50+".
                    Dim NI As New System.Globalization.NumberFormatInfo
                    NI.NumberDecimalDigits = 2
                    NI.NumberDecimalSeparator = "."
                    NI.NumberGroupSeparator = String.Empty

                    ' Hot2Specified sends one record per order line, using the line's mapped
                    ' account first and falling back to the account for its VAT percentage.
                    If mBookingSystem = BookingSystem.Hot2Specified Then
                        Dim BookingMapping As New SmartList(Of BookingAccountMapping)(True)
                        For Each Line As OrderLine In Order.OrderLines
                            ' A result above zero means the line has its own account mapping; zero
                            ' or less sends it to the VAT fallback below.
                            Dim Account As Integer = BookingAccountMapping.GetAccountMapping(BookingMapping, Line)
                            If Account > 0 Then
                                ' Accounts above 999 are written as five digits plus eight spaces,
                                ' and smaller ones as three digits plus ten spaces, so the order
                                ' ID starts in the same column either way. For example, 4010 gives
                                ' "04010", 300 gives "300", and an account of six or more digits
                                ' is cut to its first five.
                                If Account > 999 Then
                                    ' Debit record '03': the header as in VerifyRoom, the time as
                                    ' HH:mm, the description with the order ID in brackets padded
                                    ' or cut to 30 characters (a long description loses the
                                    ' bracketed ID), the amount as 0000000.00 followed by its
                                    ' sign, 'TTF', the account and the order ID. For example,
                                    ' 125.5 gives "0000125.50+" and -40 gives "0000040.00-".
                                    List.AddRange(Encoding.GetBytes("03" & "    " & mTerminal.ToString("000") & " 1 " & RoomNo.PadLeft(6).Substring(0, 6) & " " & Date.Now.ToString("HH:mm") & " " & (Line.Description & " (" & Order.ID & ")").PadRight(30).Substring(0, 30) & " " & Line.Amount.ToString("0000000.00+;0000000.00-", NI) & "TTF" & Account.ToString("00000").Substring(0, 5) & "        " & Order.ID & vbNewLine))
                                Else
                                    List.AddRange(Encoding.GetBytes("03" & "    " & mTerminal.ToString("000") & " 1 " & RoomNo.PadLeft(6).Substring(0, 6) & " " & Date.Now.ToString("HH:mm") & " " & (Line.Description & " (" & Order.ID & ")").PadRight(30).Substring(0, 30) & " " & Line.Amount.ToString("0000000.00+;0000000.00-", NI) & "TTF" & Account.ToString("000") & "          " & Order.ID & vbNewLine))
                                End If
                            Else
                                ' A VAT percentage with no configured account aborts the whole
                                ' debit before anything is sent, because records only collect in
                                ' List until the send after the loop.
                                If mVatAccounts.ContainsKey(Line.VatPercentage) = False Then
                                    mReturnMessage = "Du har solgt en vare som har en mva sats (" & Line.VatPercentage & ") som ikke er satt opp i HotSoft oppsettet"
                                    Socket.Shutdown(SocketShutdown.Both)
                                    Socket.Close()
                                    Return False
                                End If
                                If mVatAccounts(Line.VatPercentage) > 999 Then
                                    List.AddRange(Encoding.GetBytes("03" & "    " & mTerminal.ToString("000") & " 1 " & RoomNo.PadLeft(6).Substring(0, 6) & " " & Date.Now.ToString("HH:mm") & " " & (Line.Description & " (" & Order.ID & ")").PadRight(30).Substring(0, 30) & " " & Line.Amount.ToString("0000000.00+;0000000.00-", NI) & "TTF" & mVatAccounts(Line.VatPercentage).ToString("00000").Substring(0, 5) & "        " & Order.ID & vbNewLine))
                                Else
                                    List.AddRange(Encoding.GetBytes("03" & "    " & mTerminal.ToString("000") & " 1 " & RoomNo.PadLeft(6).Substring(0, 6) & " " & Date.Now.ToString("HH:mm") & " " & (Line.Description & " (" & Order.ID & ")").PadRight(30).Substring(0, 30) & " " & Line.Amount.ToString("0000000.00+;0000000.00-", NI) & "TTF" & mVatAccounts(Line.VatPercentage).ToString("000") & "          " & Order.ID & vbNewLine))
                                End If
                            End If
                        Next
                        ' A non-zero invoice fee becomes one extra record with the amount grossed
                        ' up by its VAT. For example, a fee of 40 at 25 percent gives 40 × 1.25 =
                        ' 50, written as "0000050.00+".
                        If Order.InvoiceFeeAmount <> 0 Then
                            If mVatAccounts.ContainsKey(Order.InvoiceFeeVat) = False Then
                                mReturnMessage = "Du har lagt på et gebyr som har en mva sats (" & Order.InvoiceFeeVat & ") som ikke er satt opp i HotSoft oppsettet"
                                Socket.Shutdown(SocketShutdown.Both)
                                Socket.Close()
                                Return False
                            End If
                            ' The fee line's text comes from SetupPrinting.InvoiceFeeName; the
                            ' object is created once and kept in mSetupPrinting.
                            If mSetupPrinting Is Nothing Then mSetupPrinting = New SetupPrinting
                            List.AddRange(Encoding.GetBytes("03" & "    " & mTerminal.ToString("000") & " 1 " & RoomNo.PadLeft(6).Substring(0, 6) & " " & Date.Now.ToString("HH:mm") & " " & (mSetupPrinting.InvoiceFeeName & " (" & Order.ID & ")").PadRight(30).Substring(0, 30) & " " & (Order.InvoiceFeeAmount * (1 + Order.InvoiceFeeVat / 100)).ToString("0000000.00+;0000000.00-", NI) & "TTF" & mVatAccounts(Order.InvoiceFeeVat).ToString("000") & "          " & Order.ID & vbNewLine))
                        End If
                    Else
                        ' Without per-line accounts, one record is sent per VAT group in
                        ' VatSpecification, described by mDescription and booked to that
                        ' percentage's account.
                        For Each VS In Order.VatSpecification
                            If mVatAccounts.ContainsKey(VS.Percentage) = False Then
                                mReturnMessage = "Du har solgt en vare som har en mva sats (" & VS.Percentage & ") som ikke er satt opp i HotSoft oppsettet"
                                Socket.Shutdown(SocketShutdown.Both)
                                Socket.Close()
                                Return False
                            End If

                            If mVatAccounts(VS.Percentage) > 999 Then
                                List.AddRange(Encoding.GetBytes("03" & "    " & mTerminal.ToString("000") & " 1 " & RoomNo.PadLeft(6).Substring(0, 6) & " " & Date.Now.ToString("HH:mm") & " " & (mDescription & " (" & Order.ID & ")").PadRight(30).Substring(0, 30) & " " & VS.Amount.ToString("0000000.00+;0000000.00-", NI) & "TTF" & mVatAccounts(VS.Percentage).ToString("00000").Substring(0, 5) & "        " & Order.ID & vbNewLine))
                            Else
                                List.AddRange(Encoding.GetBytes("03" & "    " & mTerminal.ToString("000") & " 1 " & RoomNo.PadLeft(6).Substring(0, 6) & " " & Date.Now.ToString("HH:mm") & " " & (mDescription & " (" & Order.ID & ")").PadRight(30).Substring(0, 30) & " " & VS.Amount.ToString("0000000.00+;0000000.00-", NI) & "TTF" & mVatAccounts(VS.Percentage).ToString("000") & "          " & Order.ID & vbNewLine))
                            End If
                        Next

                    End If

                    Dim Transmitted As Int32
                    Try
                        ' The length prefix is inserted only after every record is built, so it
                        ' counts the full multi-line body.
                        List.InsertRange(0, Encoding.GetBytes(List.Count.ToString("000000")))
                        Transmitted = Socket.Send(List.ToArray)
                    Catch Ex As Exception
                        mReturnMessage = "Kunne ikke sende data til HotSoft"
                        Socket.Shutdown(SocketShutdown.Both)
                        Socket.Close()
                        Return False
                    End Try
                    If Transmitted <> List.Count Then
                        mReturnMessage = "Hele meldingen ble ikke sendt til Hotsoft"
                        Socket.Shutdown(SocketShutdown.Both)
                        Socket.Close()
                        Return False
                    End If
                    Dim Bytes(5) As Byte
                    If Socket.Connected = False Then
                        mReturnMessage = "Hotsoft server lukket tilkoblingen"
                        Socket.Shutdown(SocketShutdown.Both)
                        Socket.Close()
                        Return False
                    End If
                    Try
                        ' The debit waits up to 60 seconds for the reply, compared with 10 in
                        ' VerifyRoom and 5 in EodPosting. The framing and status check match
                        ' VerifyRoom.
                        Socket.ReceiveTimeout = 60000
                        Socket.Receive(Bytes, 6, SocketFlags.None)
                        Dim SizeOfText As String = Encoding.GetString(Bytes)
                        Dim BytesToExpect As Int32
                        If Int32.TryParse(SizeOfText, BytesToExpect) Then
                            Dim Response(BytesToExpect - 1) As Byte
                            Dim BytesReceived As Int32
                            Dim TotalBytesReceived As Int32
                            While TotalBytesReceived < BytesToExpect
                                BytesReceived = Socket.Receive(Response, TotalBytesReceived, BytesToExpect - TotalBytesReceived, SocketFlags.None)
                                TotalBytesReceived += BytesReceived
                            End While
                            SizeOfText = Encoding.GetString(Response)
                            If SizeOfText.Substring(3, 2) = "01" Then
                                mReturnMessage = SizeOfText.Substring(25).Trim
                                Socket.Shutdown(SocketShutdown.Both)
                                Socket.Close()
                                Return True
                            End If
                            mReturnMessage = SizeOfText.Substring(25).Trim
                            Socket.Shutdown(SocketShutdown.Both)
                            Socket.Close()
                            Return False
                        Else
                            mReturnMessage = "Ugyldig svar fra HotSoft. Sjekk manuelt i HotSoft! Data ble sendt fra GaldeRel!"
                            Socket.Shutdown(SocketShutdown.Both)
                            Socket.Close()
                            Return False
                        End If
                    Catch ex As Exception
                        mReturnMessage = "Ikke svar fra HotSoft. Sjekk manuelt i HotSoft! Data ble sendt fra GaldeRel!"
                        Socket.Shutdown(SocketShutdown.Both)
                        Socket.Close()
                        Return False
                    End Try
                End Using

            Case BookingSystem.Hotsoft, BookingSystem.HotsoftSpecified
                If IO.Directory.Exists(mPath) = False Then
                    mReturnMessage = "Sti for utveksling av data eksiterer ikke"
                    Return False
                End If

                IO.File.Delete(IO.Path.Combine(mPath, "POS_SEND." & mTerminal.ToString("000")))
                IO.File.Delete(IO.Path.Combine(mPath, "POS_READ." & mTerminal.ToString("000")))
                ' Same culture-independent amount format as the Hot2 branch.
                Dim NI As New System.Globalization.NumberFormatInfo
                NI.NumberDecimalDigits = 2
                NI.NumberDecimalSeparator = "."
                NI.NumberGroupSeparator = String.Empty

                Dim SW As New IO.StreamWriter(IO.Path.Combine(mPath, "Temp." & mTerminal.ToString("000")))

                ' Same per-line account selection as Hot2Specified, but here the account is
                ' appended after 'TTF  ' as a plain integer with no padding.
                If mBookingSystem = BookingSystem.HotsoftSpecified Then
                    Dim BookingMapping As New SmartList(Of BookingAccountMapping)(True)
                    For Each Line As OrderLine In Order.OrderLines
                        Dim Account As Integer = BookingAccountMapping.GetAccountMapping(BookingMapping, Line)
                        If Account > 0 Then
                            SW.WriteLine("03" & "    " & mTerminal.ToString("000") & " 1 " & RoomNo.PadLeft(6).Substring(0, 6) & " " & Date.Now.ToString("HH:mm") & " " & (Line.Description & " (" & Order.ID & ")").PadRight(30).Substring(0, 30) & " " & Line.Amount.ToString("0000000.00+;0000000.00-", NI) & "TTF  " & Account)
                        Else
                            If mVatAccounts.ContainsKey(Line.VatPercentage) = False Then
                                mReturnMessage = "Du har solgt en vare som har en mva sats (" & Line.VatPercentage & ") som ikke er satt opp i HotSoft oppsettet"
                                ' On a missing VAT account the writer is closed and the temporary
                                ' file deleted, so no partial request is left for the booking
                                ' system to pick up.
                                SW.Close()
                                IO.File.Delete(IO.Path.Combine(mPath, "Temp." & mTerminal.ToString("000")))
                                Return False
                            End If
                            SW.WriteLine("03" & "    " & mTerminal.ToString("000") & " 1 " & RoomNo.PadLeft(6).Substring(0, 6) & " " & Date.Now.ToString("HH:mm") & " " & (Line.Description & " (" & Order.ID & ")").PadRight(30).Substring(0, 30) & " " & Line.Amount.ToString("0000000.00+;0000000.00-", NI) & "TTF  " & mVatAccounts(Line.VatPercentage))
                        End If
                    Next
                    If Order.InvoiceFeeAmount <> 0 Then
                        If mVatAccounts.ContainsKey(Order.InvoiceFeeVat) = False Then
                            mReturnMessage = "Du har lagt på et gebyr som har en mva sats (" & Order.InvoiceFeeVat & ") som ikke er satt opp i HotSoft oppsettet"
                            SW.Close()
                            IO.File.Delete(IO.Path.Combine(mPath, "Temp." & mTerminal.ToString("000")))
                            Return False
                        End If
                        If mSetupPrinting Is Nothing Then mSetupPrinting = New SetupPrinting
                        SW.WriteLine("03" & "    " & mTerminal.ToString("000") & " 1 " & RoomNo.PadLeft(6).Substring(0, 6) & " " & Date.Now.ToString("HH:mm") & " " & (mSetupPrinting.InvoiceFeeName & " (" & Order.ID & ")").PadRight(30).Substring(0, 30) & " " & (Order.InvoiceFeeAmount * (1 + Order.InvoiceFeeVat / 100)).ToString("0000000.00+;0000000.00-", NI) & "TTF  " & mVatAccounts(Order.InvoiceFeeVat))
                    End If
                Else
                    For Each VS In Order.VatSpecification
                        If mVatAccounts.ContainsKey(VS.Percentage) = False Then
                            mReturnMessage = "Du har solgt en vare som har en mva sats (" & VS.Percentage & ") som ikke er satt opp i HotSoft oppsettet"
                            SW.Close()
                            IO.File.Delete(IO.Path.Combine(mPath, "Temp." & mTerminal.ToString("000")))
                            Return False
                        End If
                        SW.WriteLine("03" & "    " & mTerminal.ToString("000") & " 1 " & RoomNo.PadLeft(6).Substring(0, 6) & " " & Date.Now.ToString("HH:mm") & " " & (mDescription & " (" & Order.ID & ")").PadRight(30).Substring(0, 30) & " " & VS.Amount.ToString("0000000.00+;0000000.00-", NI) & "TTF  " & mVatAccounts(VS.Percentage))
                    Next
                End If
                SW.Close()


                ' Renaming Temp to POS_SEND hands over the finished request; the wait and the
                ' reply handling match VerifyRoom's file branch.
                IO.File.Move(IO.Path.Combine(mPath, "Temp." & mTerminal.ToString("000")), IO.Path.Combine(mPath, "POS_SEND." & mTerminal.ToString("000")))
                Dim Start As Date = Date.Now
                Do Until IO.File.Exists(IO.Path.Combine(mPath, "POS_READ." & mTerminal.ToString("000")))
                    If (Date.Now - Start).Seconds > 15 Then
                        mReturnMessage = "Ikke svar fra HotSoft"
                        Return False
                    Else
                        System.Threading.Thread.Sleep(250)
                    End If
                Loop
                System.Threading.Thread.Sleep(250)
                Dim FileRead As New IO.StreamReader(IO.Path.Combine(mPath, "POS_READ." & mTerminal.ToString("000")))
                If FileRead.EndOfStream Then
                    FileRead.Close()
                    FileRead.Dispose()
                    FileRead = Nothing
                    mReturnMessage = "Blankt svar fra HotSoft"
                    Return False
                End If
                Dim Returned As String = FileRead.ReadLine
                FileRead.Close()
                If Returned.Length < 5 Then
                    mReturnMessage = "Blankt svar fra HotSoft"
                    Return False
                End If
                If Returned.Substring(3, 2) = "01" Then
                    mReturnMessage = Returned.Substring(25, 30).Trim
                    Return True
                End If
                mReturnMessage = Returned.Substring(25, 30).Trim
                Return False

            Case BookingSystem.Monsternett
                Path = mPath.Split(":")
                If Path.Length < 2 Then
                    mReturnMessage = "Feil i oppsettet for Monsternett. Sjekk path (IPadresse:Port)"
                    Return False
                End If

                Dim Sendt As Boolean
                Dim Client As TcpClient = New TcpClient()
                Try
                    Client.Connect(Path(0), CInt(Path(1)))
                Catch Ex As Exception
                    mReturnMessage = "Kunne ikke koble til Monsternett server " & mPath
                    Return False
                End Try
                Dim Stream As NetworkStream = Client.GetStream

                If Stream.CanWrite = False Then
                    mReturnMessage = "Ingen tilgang til å skrive til Monsternett serveren..."
                    Stream.Close()
                    Client.Close()
                    Return False
                End If

                ' Both directions are checked before the first send, because each VAT group is
                ' sent and answered in turn on the same stream.
                If Stream.CanRead = False Then
                    mReturnMessage = "Ingen tilgang til å lese fra Monsternett server..."
                    Client.Close()
                    Stream.Close()
                    Return False
                End If

                ' Sendt becomes True once any VAT group has been accepted, so a later failure can
                ' report that only part of the order reached the system.
                Sendt = False
                For Each VS In Order.VatSpecification
                    ' Zero-amount VAT groups are skipped; an order whose groups are all zero sends
                    ' nothing and returns True.
                    If VS.Amount <> 0 Then
                        ' Debit message: '2', the room zero-padded to six, the group amount in
                        ' hundredths as ten digits, the VAT percentage as two digits, then
                        ' mDescription. For example, 200.00 at 25 percent for room 12 gives "2"
                        ' "000012" "0000020000" "25" followed by the description.
                        Dim Data() As Byte = System.Text.Encoding.ASCII.GetBytes("2" & RoomNo.PadLeft(6, "0") & (VS.Amount * 100D).ToString("0000000000") & (VS.Percentage).ToString("00") & mDescription)
                        Stream.Write(Data, 0, Data.Length)
                        Dim buffer(100) As Byte
                        Stream.ReadTimeout = 5000
                        Try
                            Stream.Read(buffer, 0, 100)
                            Dim Response As String = System.Text.Encoding.ASCII.GetString(buffer)

                            ' Same verdict characters as VerifyRoom. A '1' only records the
                            ' success, and the loop moves on to the next group.
                            Select Case Response.Substring(0, 1)
                                Case "1"
                                    If Response.Length > 30 Then
                                        mReturnMessage = Response.Substring(1, 30).Trim
                                    Else
                                        mReturnMessage = Response.Substring(1).Trim
                                    End If
                                    Sendt = True
                                Case "0"
                                    If Response.Length > 30 Then
                                        mReturnMessage = Response.Substring(31).Trim
                                    Else
                                        mReturnMessage = "Ikke OK. (Ingen melding fra Monsternett)"
                                    End If
                                    Stream.Close()
                                    Client.Close()
                                    ' When an earlier group was already accepted, the server's
                                    ' reason is replaced by a warning that only part of the order
                                    ' was sent.
                                    If Sendt Then mReturnMessage = "Sjekk manuelt i monsternett! Bare deler sendt!"
                                    Return False
                                Case Else
                                    mReturnMessage = "Ugyldig svar fra Monsternett"
                                    Stream.Close()
                                    Client.Close()
                                    If Sendt Then mReturnMessage = "Sjekk manuelt i monsternett! Bare deler sendt!"
                                    Return False
                            End Select
                        Catch ex As Exception
                            mReturnMessage = "Ikke svar fra Monsternett"
                            Stream.Close()
                            Client.Close()
                            If Sendt Then mReturnMessage = "Sjekk manuelt i monsternett! Bare deler sendt!"
                            Return False
                        End Try

                    End If
                Next
                ' Reached when every non-zero VAT group was accepted.
                Stream.Close()
                Client.Close()
                Return True

            Case BookingSystem.Spirit
                Path = mPath.Split(":")
                If Path.Length < 2 Then
                    mReturnMessage = "Feil i oppsettet for Spirit. Sjekk path (IPadresse:Port)"
                    Return False
                End If

                Dim Client As TcpClient = New TcpClient()
                Try
                    Client.Connect(Path(0), CInt(Path(1)))
                Catch Ex As Exception

                    mReturnMessage = "Kunne ikke koble til Spirit server " & mPath
                    Return False
                End Try
                Dim Stream As NetworkStream = Client.GetStream

                If Stream.CanWrite Then
                    ' Spirit debit request carrying the whole order total in hundredths as eleven
                    ' digits (for example, 349.00 gives "00000034900"), followed by fixed fields,
                    ' the two-digit terminal and '0001', framed by STX/ETX.
                    Dim Buffer() As Byte = System.Text.Encoding.ASCII.GetBytes(Chr(2) & "001" & mReturnMessage.PadRight(30) & RoomNo.PadLeft(4, "0") & "00D" & "00" & (Order.Amount * 100D).ToString("00000000000") & "000000000000" & "101" & mTerminal.ToString("00") & "0001" & Chr(3))
                    Stream.Write(Buffer, 0, Buffer.Length)
                Else
                    mReturnMessage = "Ingen tilgang til å skrive til Spirit serveren..."
                    Stream.Close()
                    Client.Close()
                    Return False

                End If

                If Stream.CanRead Then
                    Dim buffer(100) As Byte
                    Stream.Read(buffer, 0, 100)
                    Dim Response As String = System.Text.Encoding.ASCII.GetString(buffer)
                    ' '020' is the accepted reply for a debit, whereas VerifyRoom's Spirit branch
                    ' expects '010'. '030' refuses, with the message in characters 4 to 33.
                    Select Case Response.Substring(1, 3)
                        Case "020"
                            mReturnMessage = Response.Substring(4, 30).Trim
                            Client.Close()
                            Stream.Close()
                            Return True
                        Case "030"
                            mReturnMessage = Response.Substring(4, 30).Trim
                            Client.Close()
                            Stream.Close()
                            Return False
                        Case Else
                            mReturnMessage = "Ugyldig svar fra Spirit"
                            Client.Close()
                            Stream.Close()
                            Return False
                    End Select
                Else
                    Console.WriteLine("Ingen tilgang til å lese fra Spirit server...")
                    Client.Close()
                    Stream.Close()
                    Return False
                End If

            Case BookingSystem.Picasso, BookingSystem.PicassoItemized
                Path = mPath.Split(":")
                If Path.Length < 2 Then
                    mReturnMessage = "Feil i oppsettet for Picasso. Sjekk path (IPadresse:Port)"
                    Return False
                End If

                Using Client = New TcpClient()
                    Try
                        Client.Connect(Path(0), CInt(Path(1)))
                    Catch Ex As Exception
                        mReturnMessage = "Kunne ikke koble til Picasso server " & mPath
                        Return False
                    End Try

                    Using Stream = Client.GetStream
                        If Stream.CanWrite = False Then
                            mReturnMessage = "Ingen tilgang til å skrive til Picasso serveren..."
                            Return False
                        End If

                        If Stream.CanRead = False Then
                            mReturnMessage = "Ingen tilgang til å lese fra Picasso server..."
                            Return False
                        End If

                        Stream.ReadTimeout = 5000
                        Stream.WriteTimeout = 3000
                        ' Plain Picasso sends the order total in a single '002' message and
                        ' returns; only PicassoItemized continues past this block.
                        If mBookingSystem = BookingSystem.Picasso Then
                            ' Layout: the room zero-padded to ten, '000', 30 blanks, the signed
                            ' total in hundredths, fixed fields, the department number as two
                            ' digits (cut to the first two characters if longer), the two-digit
                            ' terminal, a four-digit employee ID and a seven-digit order ID.
                            Dim Sent As String = Chr(2) & "002" & RoomNo.PadLeft(10, "0") & "000" & String.Empty.PadRight(30) & (Order.Amount * 100D).ToString("+00000000000;-00000000000") & "000100000000" & Order.Department.DepartmentNo.ToString("00").Substring(0, 2) & mTerminal.ToString("00") & Order.Employee.ID.ToString("0000") & Order.ID.ToString("0000000") & Chr(3)
                            Dim Buffer() As Byte = Encoding.ASCII.GetBytes(Sent)
                            Try
                                Stream.Write(Buffer, 0, Buffer.Length)
                            Catch ex As Exception
                                mReturnMessage = String.Format("Kunne ikke sende data til Picasso ({0})", ex.Message)
                                Return False
                            End Try
                            Dim Response(100) As Byte
                            Try
                                Stream.Read(Response, 0, 100)
                            Catch ex As Exception
                                mReturnMessage = String.Format("Kunne ikke lese data til Picasso ({0})", ex.Message)
                                Return False
                            End Try
                            Dim ResponseText As String = Encoding.ASCII.GetString(Response)
                            ' '020' accepts and '030' refuses, with the message in characters 17
                            ' to 46.
                            Select Case ResponseText.Substring(1, 3)
                                Case "020"
                                    mReturnMessage = ResponseText.Substring(17, 30).Trim
                                    Return True
                                Case "030"
                                    mReturnMessage = ResponseText.Substring(17, 30).Trim
                                    Return False
                                Case Else
                                    mReturnMessage = "Ugyldig svar fra Picasso"
                                    Return False
                            End Select
                        End If

                        ' Itemized mode resolves an account for every line before sending
                        ' anything, so a line without a mapping or a VAT account aborts the debit
                        ' with nothing posted.
                        Dim BookingMapping As New SmartList(Of BookingAccountMapping)(True)
                        Dim TheAccounts As New Dictionary(Of OrderLine, Int32)
                        For Each Line As OrderLine In Order.OrderLines
                            Dim Account As Integer = BookingAccountMapping.GetAccountMapping(BookingMapping, Line)
                            If Account = 0 Then
                                ' Falls back to the VAT-percentage account. A missing entry and a
                                ' configured account of 0 both count as unmapped, and the message
                                ' names the article, its posting group and the percentage.
                                If mVatAccounts.TryGetValue(Line.VatPercentage, Account) = False OrElse Account = 0 Then
                                    mReturnMessage = String.Format("Vare {0} kan ikke sendes til Picasso. Den har verken kobling på hovedgruppe {1} eller på mva sats {2} i hotellbooking oppsettet", Line.Article.ArticleNo, Line.Article.PostingGroup.Name, Line.VatPercentage)
                                    Return False
                                End If
                            End If
                            TheAccounts.Add(Line, Account)
                        Next

                        If Order.InvoiceFeeAmount <> 0 Then
                            Dim FeeAccount As Integer
                            ' The invoice fee also needs a non-zero VAT account; otherwise the
                            ' debit stops before anything is sent.
                            If mVatAccounts.TryGetValue(Order.InvoiceFeeVat, FeeAccount) = False OrElse FeeAccount = 0 Then
                                mReturnMessage = String.Format("Du har lagt på et gebyr som har en mva sats ({0}) som ikke er satt opp i hotellbooking oppsettet", Order.InvoiceFeeVat)

                                Return False
                            Else
                                TheAccounts.Add(Nothing, FeeAccount)
                            End If
                        End If

                        ' Set after each accepted line, so a failure can say whether earlier lines
                        ' were already posted.
                        Dim SentAPartOfOrder As Boolean
                        For Each Line As OrderLine In Order.OrderLines
                            ' Each line carries its unit price rather than its total: Line.Amount
                            ' × 100 divided by the absolute count, with the count itself as four
                            ' digits. For example, 90.00 for 3 items gives "+00000003000" and
                            ' "0003", and a return of -90.00 for -3 gives "-00000003000" and
                            ' "0003". The account follows as eight digits, then the line's
                            ' department, the terminal, the line's employee and the order ID.
                            Dim Sent As String = Chr(2) & "002" & RoomNo.PadLeft(10, "0") & "000" & Line.Description.PadRight(30).Substring(0, 30) & (Line.Amount * 100D / Math.Abs(Line.Count)).ToString("+00000000000;-00000000000") & Math.Abs(Line.Count).ToString("0000") & TheAccounts(Line).ToString("00000000") & Line.Department.DepartmentNo.ToString("00").Substring(0, 2) & mTerminal.ToString("00") & Line.Employee.ID.ToString("0000") & Order.ID.ToString("0000000") & Chr(3)
                            Dim Buffer() As Byte = Encoding.ASCII.GetBytes(Sent)
                            Try
                                Stream.Write(Buffer, 0, Buffer.Length)
                            Catch ex As Exception
                                If SentAPartOfOrder Then
                                    mReturnMessage = String.Format("Sending feilet midt i ordren. Kun deler av den kom igjennom til Picasso. Sjekk opp manuelt! ({0})", ex.Message)
                                Else
                                    mReturnMessage = String.Format("Kunne ikke sende data til Picasso ({0})", ex.Message)
                                End If
                                Return False
                            End Try
                            Dim Response(100) As Byte
                            Try
                                ' A failed read after a successful write means the line may
                                ' already be posted, hence the manual-check message.
                                Stream.Read(Response, 0, 100)
                            Catch ex As Exception
                                mReturnMessage = String.Format("Data ble sendt til Picasso men vi fikk ikke noe svar. Sjekk opp manuelt! ({0})", ex.Message)
                                Return False
                            End Try
                            Dim ResponseText As String = Encoding.ASCII.GetString(Response)
                            ' '020' moves on to the next line. '030' stops the loop, with a
                            ' warning about a partial post if earlier lines were accepted.
                            Select Case ResponseText.Substring(1, 3)
                                Case "020"
                                Case "030"
                                    If SentAPartOfOrder Then
                                        mReturnMessage = String.Format("Data ble sendt til Picasso, men midt i sendingen så kom det nagativ retur. Sjekk opp manuelt! ({0}) ", ResponseText.Substring(17, 30).Trim)
                                    Else
                                        mReturnMessage = ResponseText.Substring(17, 30).Trim
                                    End If
                                    Return False
                                Case Else
                                    mReturnMessage = "Data ble sendt til Picasso men vi fikk et ugyldig svar. Sjekk opp manuelt!"
                                    Return False
                            End Select
                            SentAPartOfOrder = True
                        Next
                        ' Reached only when every order line received '020'.
                        Return True
                    End Using
                End Using

            Case Else
                mReturnMessage = "Ugyldig valgt bookingsystem"
                Return False

        End Select


    End Function

    ''' <summary>
    ''' Keys used in the payments dictionary of EodPosting. Their numeric values, 1 to 8, are also
    ''' written as the description and account number of each payment record.
    ''' </summary>
    Public Enum EodAccountType As Integer
        Cash = 1
        Bank = 2
        Rounding = 3
        Currency = 4
        GiftCard = 5
        CreditVoucher = 6
        Check = 7
        Mobile = 8
    End Enum

    ''' <summary>
    ''' Builds two sets of totals from a day summary, payments per tender type and sales per booking
    ''' account, and passes both to the dictionary overload that sends them. Returns False without
    ''' sending if any counted line or fee has a VAT percentage missing from mVatAccounts.
    ''' </summary>
    Public Function EodPosting(ByVal selviFen As SelviFen, ByVal SplitBank As Boolean) As Boolean
        Dim paymentAmounts As New Dictionary(Of Integer, Decimal)
        ' Cash combines the corrected cash sales with the cash-machine amount.
        paymentAmounts.Add(EodAccountType.Cash, selviFen.CorrectSalesCash + selviFen.CashMachineAmount)
        ' With SplitBank, each non-zero card line gets its own key from its BBSID. IDs up to 99
        ' add 200 (5 becomes 205); larger IDs add 20000 (150 becomes 20150), which then takes the
        ' five-digit account layout. Two non-zero lines with the same BBSID would make Add throw.
        If SplitBank Then
            For Each DTL As SelviFenLine In selviFen.SelviFenLines
                If DTL.Amount <> 0 Then
                    If DTL.BBSID > 99 Then
                        paymentAmounts.Add(DTL.BBSID + 20000, DTL.Amount)
                    Else
                        paymentAmounts.Add(DTL.BBSID + 200, DTL.Amount)
                    End If
                End If
            Next
        Else
            ' Without SplitBank, all card lines plus loaded e-purse cards go to the single Bank
            ' key (2).
            paymentAmounts.Add(EodAccountType.Bank, selviFen.SumLineAmounts + selviFen.LoadEPurseCards)
        End If

        paymentAmounts.Add(EodAccountType.Rounding, selviFen.RoundingAmount)
        paymentAmounts.Add(EodAccountType.Currency, selviFen.SumCurrencies)
        paymentAmounts.Add(EodAccountType.GiftCard, selviFen.GiftAmount)
        ' Credit vouchers are posted as returns minus credits.
        paymentAmounts.Add(EodAccountType.CreditVoucher, selviFen.ReturnAmount - selviFen.CreditAmount)
        paymentAmounts.Add(EodAccountType.Check, selviFen.CheckAmount)
        paymentAmounts.Add(EodAccountType.Mobile, selviFen.Mobile_mCash)
        ' Keys 91 to 93 carry the three extra amounts with their sign reversed.
        paymentAmounts.Add(91, -selviFen.ExtraAmount)
        paymentAmounts.Add(92, -selviFen.ExtraAmountCash)
        paymentAmounts.Add(93, -selviFen.ExtraAmountIntegrated)

        Dim accountAmounts As New Dictionary(Of Integer, Decimal)
        For Each Order As Order In selviFen.Orders
            ' Orders without lines, and orders that are not valid, are skipped. So is any order
            ' with a cash payment of type -12: its lines add nothing to the account totals.
            If Order.OrderLines.Count > 0 AndAlso Order.IsValid Then
                Dim AccountInvoice As Boolean = False
                For Each CP In Order.CashPayments
                    If CP.CashPaymentType = -12 Then
                        AccountInvoice = True
                        Exit For
                    End If
                Next
                If Not AccountInvoice Then
                    ' Line accounts are resolved as in DebitRoom, with the mapped account first
                    ' and the VAT fallback second, and summed per account number. For example, two
                    ' unmapped 25 percent lines of 100 and 50 add 150 to that percentage's
                    ' account.
                    Dim BookingMapping As New SmartList(Of BookingAccountMapping)(True)
                    For Each Line As OrderLine In Order.OrderLines
                        Dim Account As Integer = BookingAccountMapping.GetAccountMapping(BookingMapping, Line)
                        If Account > 0 Then
                            ' The first line for an account adds the key; later lines for the same
                            ' account add to its total.
                            If accountAmounts.ContainsKey(Account) Then
                                accountAmounts(Account) += Line.Amount
                            Else
                                accountAmounts.Add(Account, Line.Amount)
                            End If
                        Else
                            If mVatAccounts.ContainsKey(Line.VatPercentage) = False Then
                                mReturnMessage = "Du har solgt en vare som har en mva sats (" & Line.VatPercentage & ") som ikke er satt opp i HotSoft oppsettet"
                                Return False
                            End If
                            If accountAmounts.ContainsKey(mVatAccounts(Line.VatPercentage)) Then
                                accountAmounts(mVatAccounts(Line.VatPercentage)) += Line.Amount
                            Else
                                accountAmounts.Add(mVatAccounts(Line.VatPercentage), Line.Amount)
                            End If
                        End If
                    Next
                    If Order.InvoiceFeeAmount <> 0 Then
                        If mVatAccounts.ContainsKey(Order.InvoiceFeeVat) = False Then
                            mReturnMessage = "Du har lagt på et gebyr som har en mva sats (" & Order.InvoiceFeeVat & ") som ikke er satt opp i HotSoft oppsettet"
                            Return False
                        End If
                        If accountAmounts.ContainsKey(mVatAccounts(Order.InvoiceFeeVat)) Then
                            ' Fees are added gross of VAT, as in DebitRoom; a fee of 40 at 25
                            ' percent adds 50.
                            accountAmounts(mVatAccounts(Order.InvoiceFeeVat)) += Order.InvoiceFeeAmount * (1 + Order.InvoiceFeeVat / 100)
                        Else
                            accountAmounts.Add(mVatAccounts(Order.InvoiceFeeVat), Order.InvoiceFeeAmount * (1 + Order.InvoiceFeeVat / 100))
                        End If
                    End If
                End If
            End If
        Next

        ' Passes the totals to the overload below, which does the sending.
        Return EodPosting(accountAmounts, paymentAmounts)
    End Function

    ''' <summary>
    ''' Sends end-of-day totals as one framed batch of '05' records. Only the Hot2 variants support
    ''' it; every other system, Picasso included, returns False with a message.
    ''' </summary>
    Public Function EodPosting(ByVal accountAmounts As Dictionary(Of Integer, Decimal), ByVal payments As Dictionary(Of Integer, Decimal)) As Boolean
        Select Case mBookingSystem
            Case BookingSystem.Hot2, BookingSystem.Hot2Specified
                Dim Path() As String = mPath.Split(":")
                If Path.Length < 2 Then
                    mReturnMessage = "Feil i oppsettet for Hotsoft. Sjekk path (IPadresse:Port)"
                    Return False
                End If
                Using Socket As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                    Try
                        Socket.Connect(Path(0), CInt(Path(1)))
                    Catch Ex As Exception
                        mReturnMessage = "Kunne ikke koble til Hotsoft server " & mPath
                        Socket.Close()
                        Return False
                    End Try
                    If Socket.Connected = False Then
                        mReturnMessage = "Kunne ikke koble til Hotsoft server " & mPath
                        Socket.Shutdown(SocketShutdown.Both)
                        Socket.Close()
                        Return False
                    End If
                    Dim List As New List(Of Byte)
                    Dim Encoding As Encoding = System.Text.Encoding.GetEncoding(865)
                    Dim NI As New System.Globalization.NumberFormatInfo
                    NI.NumberDecimalDigits = 2
                    NI.NumberDecimalSeparator = "."
                    NI.NumberGroupSeparator = String.Empty
                    ' Account records: ten spaces take the place of ' 1 ', the room and the
                    ' separating space, so the time lands in the same column as in debit records.
                    ' Then come mDescription padded or cut to 30, the signed amount, and the
                    ' account in the same three- or five-digit layout.
                    For Each Pair As KeyValuePair(Of Integer, Decimal) In accountAmounts
                        If Pair.Key > 999 Then
                            List.AddRange(Encoding.GetBytes("05" & "    " & mTerminal.ToString("000") & "          " & Date.Now.ToString("HH:mm") & " " & mDescription.PadRight(30).Substring(0, 30) & " " & Pair.Value.ToString("0000000.00+;0000000.00-", NI) & "TTF" & Pair.Key.ToString("00000").Substring(0, 5) & vbNewLine))
                        Else
                            List.AddRange(Encoding.GetBytes("05" & "    " & mTerminal.ToString("000") & "          " & Date.Now.ToString("HH:mm") & " " & mDescription.PadRight(30).Substring(0, 30) & " " & Pair.Value.ToString("0000000.00+;0000000.00-", NI) & "TTF" & Pair.Key.ToString("000") & vbNewLine))
                        End If
                    Next
                    ' Payment records use the key number itself as the 30-character description
                    ' and as the account, and end with 'T'. The padding keeps the 'T' in one
                    ' column: key 205 gives "205" plus three spaces and "T", and key 20150 gives
                    ' "20150" plus " T".
                    For Each Pair As KeyValuePair(Of Integer, Decimal) In payments
                        If Pair.Key > 999 Then
                            List.AddRange(Encoding.GetBytes("05" & "    " & mTerminal.ToString("000") & "          " & Date.Now.ToString("HH:mm") & " " & Pair.Key.ToString.PadRight(30).Substring(0, 30) & " " & Pair.Value.ToString("0000000.00+;0000000.00-", NI) & "TTF" & Pair.Key.ToString("00000").Substring(0, 5) & " T" & vbNewLine))
                        Else
                            List.AddRange(Encoding.GetBytes("05" & "    " & mTerminal.ToString("000") & "          " & Date.Now.ToString("HH:mm") & " " & Pair.Key.ToString.PadRight(30).Substring(0, 30) & " " & Pair.Value.ToString("0000000.00+;0000000.00-", NI) & "TTF" & Pair.Key.ToString("000") & "   T" & vbNewLine))
                        End If
                    Next
                    Dim Transmitted As Int32
                    Try
                        ' The prefix counts the whole batch, both the account records and the
                        ' payment records.
                        List.InsertRange(0, Encoding.GetBytes(List.Count.ToString("000000")))
                        Transmitted = Socket.Send(List.ToArray)
                    Catch Ex As Exception
                        mReturnMessage = "Kunne ikke sende data til HotSoft"
                        Socket.Shutdown(SocketShutdown.Both)
                        Socket.Close()
                        Return False
                    End Try
                    If Transmitted <> List.Count Then
                        mReturnMessage = "Hele meldingen ble ikke sendt til Hotsoft"
                        Socket.Shutdown(SocketShutdown.Both)
                        Socket.Close()
                        Return False
                    End If
                    Dim Bytes(5) As Byte
                    If Socket.Connected = False Then
                        mReturnMessage = "Hotsoft server lukket tilkoblingen"
                        Socket.Shutdown(SocketShutdown.Both)
                        Socket.Close()
                        Return False
                    End If
                    Try
                        ' Waits five seconds for the reply; the framing and the status check are
                        ' the same as in VerifyRoom.
                        Socket.ReceiveTimeout = 5000
                        Socket.Receive(Bytes, 6, SocketFlags.None)
                        Dim SizeOfText As String = Encoding.GetString(Bytes)
                        Dim BytesToExpect As Int32
                        If Int32.TryParse(SizeOfText, BytesToExpect) Then
                            Dim Response(BytesToExpect - 1) As Byte
                            Dim BytesReceived As Int32
                            Dim TotalBytesReceived As Int32
                            While TotalBytesReceived < BytesToExpect
                                BytesReceived = Socket.Receive(Response, TotalBytesReceived, BytesToExpect - TotalBytesReceived, SocketFlags.None)
                                TotalBytesReceived += BytesReceived
                            End While
                            SizeOfText = Encoding.GetString(Response)
                            If SizeOfText.Substring(3, 2) = "01" Then
                                mReturnMessage = SizeOfText.Substring(25).Trim
                                Socket.Shutdown(SocketShutdown.Both)
                                Socket.Close()
                                Return True
                            End If
                            mReturnMessage = SizeOfText.Substring(25).Trim
                            Socket.Shutdown(SocketShutdown.Both)
                            Socket.Close()
                            Return False
                        Else
                            mReturnMessage = "Ugyldig svar fra HotSoft. Sjekk manuelt i HotSoft! Data ble sendt fra GaldeRel!"
                            Socket.Shutdown(SocketShutdown.Both)
                            Socket.Close()
                            Return False
                        End If
                    Catch ex As Exception
                        mReturnMessage = "Ikke svar fra HotSoft. Sjekk manuelt i HotSoft! Data ble sendt fra GaldeRel!"
                        Socket.Shutdown(SocketShutdown.Both)
                        Socket.Close()
                        Return False
                    End Try
                End Using

            ' The file-based Hotsoft exchange has no end-of-day message, so these systems are
            ' refused here.
            Case BookingSystem.Hotsoft, BookingSystem.HotsoftSpecified
                mReturnMessage = "Kan ikke kjøre Eod med Hotsoft protokoll 1"
                Return False

            Case BookingSystem.Monsternett
                mReturnMessage = "Kan ikke kjøre Eod med Monsternett"
                Return False

            Case BookingSystem.Spirit
                mReturnMessage = "Kan ikke kjøre Eod med Spirit"
                Return False

            Case Else
                mReturnMessage = "Ugyldig valgt bookingsystem"
                Return False
        End Select


    End Function

    ''' <summary>
    ''' Members take implicit values from 0 (Hotsoft) to 7 (PicassoItemized), so inserting or
    ''' reordering members changes the numbers of the later ones. The TypeConverter attribute routes
    ''' string conversion through LocalizedEnumConverter.
    ''' </summary>
    <TypeConverter(GetType(LocalizedEnumConverter))>
    Public Enum BookingSystem As Integer
        Hotsoft
        Spirit
        Monsternett
        HotsoftSpecified
        Hot2
        Hot2Specified
        Picasso
        PicassoItemized
    End Enum
End Class
