' Formats guest-room lookups, room charges and end-of-day totals into the fixed-width records each
' booking protocol expects, sends them, and turns the reply into a Boolean plus text in
' ReturnMessage. The constructor fixes the protocol variant, connection path, terminal number,
' posting description and VAT-rate-to-account map. Each public call then picks its branch with
' Select Case on that variant and opens its own socket or file exchange. Callers read
' ReturnMessage after a call to get the reply or error text. The SelviFen overload of EodPosting
' aggregates totals and hands them to the dictionary overload, which only the Hot2 variants can
' send.
Public Class SendToBooking
    ''' <summary>
    ''' Reply text or error text from the most recent call, overwritten by each branch before it
    ''' returns; a later call replaces it, so read it straight after the call it belongs to.
    ''' </summary>
    Private mReturnMessage As String

    ''' <summary>
    ''' For the TCP variants this is split on ":" into host and port; for Hotsoft and
    ''' HotsoftSpecified it is the folder where request and reply files are exchanged.
    ''' </summary>
    Private mPath As String
    ''' <summary>
    ''' Written into every record as "000" or "00" digits and used as the extension of the exchange
    ''' file names, so two terminals sharing a folder use separate files.
    ''' </summary>
    Private mTerminal As Integer
    ''' <summary>
    ''' Text used as the posting description in per-VAT Hotsoft records, in Monsternett charges and
    ''' in end-of-day sales records.
    ''' </summary>
    Private mDescription As String
    ''' <summary>
    ''' Maps a VAT percentage to a booking account number; used whenever an order line has no
    ''' mapping of its own, and a missing rate stops the posting with a message.
    ''' </summary>
    Private mVatAccounts As Dictionary(Of Decimal, Integer)
    Private mBookingSystem As BookingSystem
    ''' <summary>
    ''' Created on the first invoice-fee record and then reused by later calls on the same instance,
    ''' only to read the fee name.
    ''' </summary>
    Private mSetupPrinting As SetupPrinting
    ''' <summary>
    ''' Values double as dictionary keys and as the account digits in end-of-day payment records, so
    ''' Cash is written as account "001" and Mobile as "008".
    ''' </summary>
    Public Enum EodAccountType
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
    ''' Chooses the transport: Hot2 and Hot2Specified use length-prefixed TCP records, Hotsoft and
    ''' HotsoftSpecified use files in a shared folder, the rest send one framed buffer over TCP. The
    ''' Specified and Itemized values send one record per order line instead of per VAT total when
    ''' charging a room.
    ''' </summary>
    <System.ComponentModel.TypeConverter(GetType(LocalizedEnumConverter))>
    Public Enum BookingSystem
        Hotsoft = 0
        Spirit = 1
        Monsternett = 2
        HotsoftSpecified = 3
        Hot2 = 4
        Hot2Specified = 5
        Picasso = 6
        PicassoItemized = 7
    End Enum
    ''' <summary>
    ''' Only stores the settings; nothing is checked or opened until a method is called, so a bad
    ''' path shows up as a message from that call.
    ''' </summary>
    Public Sub New(ByVal BookingSystem As BookingSystem, ByVal Path As String, ByVal Terminal As Integer, ByVal Description As String, ByVal VatAccounts As Dictionary(Of Decimal, Integer))
        mPath = Path
        mTerminal = Terminal
        mDescription = Description
        mVatAccounts = VatAccounts
        mBookingSystem = BookingSystem
    End Sub

    ''' <summary>
    ''' Read this after VerifyRoom, DebitRoom or EodPosting to show the guest name or error text to
    ''' the user.
    ''' </summary>
    Public ReadOnly Property ReturnMessage As String
        Get
            Return mReturnMessage
        End Get
    End Property
    ''' <summary>
    ''' Asks the booking system whether a room can be charged and returns True when it accepts;
    ''' ReturnMessage then carries the text from the reply. Amount is only sent by the Monsternett
    ''' and Picasso branches.
    ''' </summary>
    Public Function VerifyRoom(RoomNo As String, Amount As Decimal) As Boolean
        Select Case mBookingSystem
            Case BookingSystem.Hot2, BookingSystem.Hot2Specified
                ' A path without a colon gives a one-element array, caught here before any
                ' connection is tried.
                Dim data() As String = mPath.Split(":")
                If data.Length < 2 Then
                    mReturnMessage = "Feil i oppsettet for Hotsoft. Sjekk path (IPadresse:Port)"
                    Return False
                End If
                ' A raw Socket is used instead of TcpClient so the code can check the exact number
                ' of bytes sent and read a known reply length.
                Using client As New Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)

                    Try

                        ' The port part is still a string here and is converted to an integer port
                        ' by Visual Basic on the call.
                        client.Connect(data(0), data(1))
                    Catch ex As Exception
                        mReturnMessage = "Kunne ikke koble til Hotsoft server " & mPath
                        client.Shutdown(Net.Sockets.SocketShutdown.Both)
                        client.Close()
                        Return False
                    End Try
                    If client.Connected Then
                        Dim data2 As New List(Of Byte)
                        Dim enc As System.Text.Encoding = System.Text.Encoding.GetEncoding(865)
                        ' Builds the lookup record; the room is left-padded with spaces to six
                        ' characters and cut to six, so "101" becomes "   101" and "1234567"
                        ' becomes "123456". Terminal 5 and room "101" give "01    005 1    101"
                        ' plus CRLF, 20 bytes in all.
                        data2.AddRange(enc.GetBytes("01    " & mTerminal.ToString("000") & " 1 " & RoomNo.PadLeft(6).Substring(0, 6) & vbCrLf))
                        ' Prefixes the byte count as six ASCII digits, counted before the prefix
                        ' is inserted, so the 20-byte example goes out as "000020" followed by the
                        ' record.
                        data2.InsertRange(0, enc.GetBytes(data2.Count.ToString("000000")))
                        Dim sent As Integer
                        Try
                            sent = client.Send(data2.ToArray)
                        Catch ex As Exception
                            mReturnMessage = "Kunne ikke sende data til HotSoft"
                            client.Shutdown(Net.Sockets.SocketShutdown.Both)
                            client.Close()
                            Return False
                        End Try
                        ' A short send is treated as failure because the server would read a
                        ' length that no longer matches the body.
                        If sent <> data2.Count Then
                            mReturnMessage = "Hele meldingen ble ikke sendt til Hotsoft"
                            client.Shutdown(Net.Sockets.SocketShutdown.Both)
                            client.Close()
                            Return False
                        End If
                        ' Six-byte buffer for the reply's length prefix, mirroring the prefix
                        ' sent.
                        Dim Data3(5) As Byte
                        If client.Connected Then
                            Dim total As Integer
                            Dim remains As Integer
                            Dim theRest As Integer
                            Try

                                ' A lookup waits at most 10 seconds for a reply; a timeout raises
                                ' an exception and ends in the no-reply message of the Catch
                                ' below.
                                client.ReceiveTimeout = 10000
                                client.Receive(Data3, 6, Net.Sockets.SocketFlags.None)
                                Dim retning As String = enc.GetString(Data3)
                                ' The six header bytes must parse as an integer body length;
                                ' anything else is reported as an invalid reply.
                                If Integer.TryParse(retning, total) = False Then
                                    mReturnMessage = "Ugyldig svar fra HotSoft. Sjekk manuelt i HotSoft! Data ble sendt fra GaldeRel!"
                                    client.Shutdown(Net.Sockets.SocketShutdown.Both)
                                    client.Close()
                                    Return False
                                End If
                                ' The body is read in a loop because one Receive call may return
                                ' only part of it; remains counts bytes already stored and each
                                ' call asks for the rest at that offset.
                                Dim data4(total - 1) As Byte
                                Do Until remains >= total
                                    theRest = client.Receive(data4, remains, total - remains, Net.Sockets.SocketFlags.None)
                                    remains += theRest
                                Loop
                                retning = enc.GetString(data4)
                                ' Characters 3 and 4 of the body hold the status; "01" means
                                ' accepted. In both cases the text from character 25 onward
                                ' becomes ReturnMessage.
                                If retning.Substring(3, 2) = "01" Then
                                    mReturnMessage = retning.Substring(25).Trim
                                    client.Shutdown(Net.Sockets.SocketShutdown.Both)
                                    client.Close()
                                    Return True
                                Else
                                    mReturnMessage = retning.Substring(25).Trim
                                    client.Shutdown(Net.Sockets.SocketShutdown.Both)
                                    client.Close()
                                    Return False
                                End If
                            Catch ex As Exception
                                mReturnMessage = "Ikke svar fra HotSoft. Sjekk manuelt i HotSoft! Data ble sendt fra GaldeRel!"
                                client.Shutdown(Net.Sockets.SocketShutdown.Both)
                                client.Close()
                                Return False
                            End Try
                        Else
                            mReturnMessage = "Hotsoft server lukket tilkoblingen"
                            client.Shutdown(Net.Sockets.SocketShutdown.Both)
                            client.Close()
                            Return False
                        End If
                    Else
                        mReturnMessage = "Kunne ikke koble til Hotsoft server " & mPath
                        client.Shutdown(Net.Sockets.SocketShutdown.Both)
                        client.Close()
                        Return False
                    End If
                End Using
            Case BookingSystem.Hotsoft, BookingSystem.HotsoftSpecified
                ' The file exchange needs the folder to exist before anything is deleted or
                ' written.
                If Not System.IO.Directory.Exists(mPath) Then
                    mReturnMessage = "Sti for utveksling av data eksiterer ikke"
                    Return False
                End If
                ' Removing any old request and reply first means the polling loop below cannot
                ' pick up a reply left from an earlier call.
                System.IO.File.Delete(System.IO.Path.Combine(mPath, "POS_SEND." & mTerminal.ToString("000")))
                System.IO.File.Delete(System.IO.Path.Combine(mPath, "POS_READ." & mTerminal.ToString("000")))
                ' The record is written under a temporary name and then renamed, so the request
                ' file only appears under its POS_SEND name once it is complete.
                Dim writer As New System.IO.StreamWriter(System.IO.Path.Combine(mPath, "Temp." & mTerminal.ToString("000")))
                writer.WriteLine("01    " & mTerminal.ToString("000") & " 1 " & RoomNo.PadLeft(6).Substring(0, 6))
                writer.Close()
                ' File.Move throws if a POS_SEND file for this terminal appears between the delete
                ' above and here.
                System.IO.File.Move(System.IO.Path.Combine(mPath, "Temp." & mTerminal.ToString("000")), System.IO.Path.Combine(mPath, "POS_SEND." & mTerminal.ToString("000")))
                Dim startTime As Date = Date.Now
                ' Polls every 250 ms for the reply file and gives up with "no reply" once the
                ' timeout check fires.
                Do Until System.IO.File.Exists(System.IO.Path.Combine(mPath, "POS_READ." & mTerminal.ToString("000")))
                    If (Date.Now - startTime).Seconds > 15 Then
                        mReturnMessage = "Ikke svar fra HotSoft"
                        Return False
                    End If
                    System.Threading.Thread.Sleep(250)
                Loop
                ' An extra pause after the reply file appears, so it is less likely to be opened
                ' while still being written.
                System.Threading.Thread.Sleep(250)
                Dim read As New System.IO.StreamReader(System.IO.Path.Combine(mPath, "POS_READ." & mTerminal.ToString("000")))
                ' An empty reply file counts as a blank answer and returns False.
                If read.EndOfStream Then
                    read.Close()
                    mReturnMessage = "Blankt svar fra HotSoft"
                    Return False
                End If
                Dim rec As String = read.ReadLine
                read.Close()
                ' The status check below needs at least five characters, so shorter lines are
                ' treated as blank.
                If rec.Length < 5 Then
                    mReturnMessage = "Blankt svar fra HotSoft"
                    Return False
                End If
                ' Same status rule as the TCP variant: "01" at positions 3 and 4 accepts; the
                ' message is the 30 characters from position 25.
                If rec.Substring(3, 2) = "01" Then
                    mReturnMessage = rec.Substring(25, 30).Trim
                    Return True
                Else
                    mReturnMessage = rec.Substring(25, 30).Trim
                    Return False
                End If
            Case BookingSystem.Monsternett
                ' Monsternett takes a single unframed request and answers with one buffer on the
                ' same connection.
                Dim data() As String = mPath.Split(":")
                If data.Length < 2 Then
                    mReturnMessage = "Feil i oppsettet for Monsternett. Sjekk path (IPadresse:Port)"
                    Return False
                End If
                Dim client As Net.Sockets.TcpClient = New Net.Sockets.TcpClient
                Try
                    client.Connect(data(0), data(1))
                Catch ex As Exception
                    mReturnMessage = "Kunne ikke koble til Monsternett server " & mPath
                    Return False
                End Try

                Dim stream As Net.Sockets.NetworkStream = client.GetStream
                If stream.CanWrite Then
                    ' Request is "1", the room zero-padded to six digits, the amount in hundredths
                    ' as ten digits, then "25". Room "12" with 150.75 gives "1000012000001507525".
                    Dim sendBytes As [Byte]() = Text.Encoding.UTF8.GetBytes("1" & RoomNo.PadLeft(6, "0"c) & (Amount * 100).ToString("0000000000") & "25")
                    stream.Write(sendBytes, 0, sendBytes.Length)
                Else
                    mReturnMessage = "Ingen tilgang til å skrive til Monsternett serveren..."
                    stream.Close()
                    client.Close()
                    Return False
                End If
                If stream.CanRead Then
                    Dim RetBytes(100) As Byte
                    ' Only the read has a timeout; after 5 seconds without data Read throws and
                    ' the Catch reports no reply.
                    stream.ReadTimeout = 5000
                    Try
                        stream.Read(RetBytes, 0, 100)
                    Catch ex As Exception
                        mReturnMessage = "Ikke svar fra Monsternett"
                        client.Close()
                        stream.Close()
                        Return False
                    End Try
                    ' The whole 101-byte buffer is decoded, so bytes the server did not fill stay
                    ' in the string as NUL characters.
                    Dim answer As String = Text.Encoding.UTF8.GetString(RetBytes)
                    ' The first character is the verdict: "1" accepts with text in characters 1 to
                    ' 30, "0" rejects with text after character 31, anything else is invalid.
                    Select Case answer.Substring(0, 1)
                        Case "1"
                            If answer.Length > 30 Then
                                mReturnMessage = answer.Substring(1, 30).Trim
                            Else
                                mReturnMessage = answer.Substring(1).Trim
                            End If
                            client.Close()
                            stream.Close()
                            Return True
                        Case "0"
                            If answer.Length > 30 Then
                                mReturnMessage = answer.Substring(31).Trim
                            Else
                                mReturnMessage = "Ikke OK. (Ingen melding fra Monsternett)"
                            End If
                            client.Close()
                            stream.Close()
                            Return False
                        Case Else
                            mReturnMessage = "Ugyldig svar fra Monsternett"
                            client.Close()
                            stream.Close()
                            Return False
                    End Select
                Else
                    mReturnMessage = "Ingen tilgang til å lese fra Monsternett server..."
                    client.Close()
                    stream.Close()
                    Return False
                End If
            Case BookingSystem.Spirit
                Dim data() As String = mPath.Split(":")
                If data.Length < 2 Then
                    mReturnMessage = "Feil i oppsettet for Spirit. Sjekk path (IPadresse:Port)"
                    Return False
                End If
                Dim client As Net.Sockets.TcpClient = New Net.Sockets.TcpClient
                Try

                    client.Connect(data(0), data(1))
                Catch ex As Exception
                    mReturnMessage = "Kunne ikke koble til Spirit server " & mPath
                    Return False
                End Try

                Dim stream As Net.Sockets.NetworkStream = client.GetStream
                If stream.CanWrite Then
                    ' Frame is STX, "001", "REQUEST" padded to 30, the room zero-padded to four
                    ' digits, fixed filler, "101", the terminal as two digits, "0001", ETX. Room
                    ' "12" on terminal 5 gives "...0012..." and "...10105 0001".
                    Dim sendBytes As [Byte]() = Text.Encoding.ASCII.GetBytes(Chr(2) & "001" & "REQUEST".PadRight(30) & RoomNo.PadLeft(4, "0"c) & "00D0000000000000000000000000" & "101" & mTerminal.ToString("00") & "0001" & Chr(3))
                    stream.Write(sendBytes, 0, sendBytes.Length)
                Else
                    mReturnMessage = "Ingen tilgang til å skrive til Spirit serveren..."
                    stream.Close()
                    client.Close()
                    Return False
                End If
                If stream.CanRead Then
                    Dim RetBytes(100) As Byte
                    stream.Read(RetBytes, 0, 100)
                    Dim anser As String = Text.Encoding.ASCII.GetString(RetBytes)
                    ' Characters 1 to 3, just after STX, carry the code: "010" accepts a lookup,
                    ' "030" rejects; the 30 characters from position 4 become ReturnMessage either
                    ' way.
                    Select Case anser.Substring(1, 3)
                        Case "010"
                            mReturnMessage = anser.Substring(4, 30).Trim
                            client.Close()
                            stream.Close()
                            Return True
                        Case "030"
                            mReturnMessage = anser.Substring(4, 30).Trim
                            client.Close()
                            stream.Close()
                            Return False
                        Case Else
                            mReturnMessage = "Ugyldig svar fra Spirit"
                            client.Close()
                            stream.Close()
                            Return False
                    End Select
                Else
                    Console.WriteLine("Ingen tilgang til å lese fra Spirit server...")
                    client.Close()
                    stream.Close()
                    Return False
                End If
            Case BookingSystem.Picasso, BookingSystem.PicassoItemized
                ' A room number starting with "*" is sent without the star and with type "101"
                ' instead of "001"; "*305" becomes room "0000000305" with type "101".
                Dim sendignType As String = "001"
                If RoomNo.StartsWith("*") Then
                    RoomNo = RoomNo.Substring(1)
                    sendignType = "101"
                End If

                Dim data() As String = mPath.Split(":")
                If data.Length < 2 Then
                    mReturnMessage = "Feil i oppsettet for Picasso. Sjekk path (IPadresse:Port)"
                    Return False
                End If
                Using client As Net.Sockets.TcpClient = New Net.Sockets.TcpClient
                    Try

                        client.Connect(data(0), data(1))
                    Catch ex As Exception
                        mReturnMessage = "Kunne ikke koble til Picasso server " & mPath
                        Return False
                    End Try
                    Using stream As Net.Sockets.NetworkStream = client.GetStream
                        If stream.CanWrite Then
                            ' Fields are STX, type, room zero-padded to ten, "000", thirty spaces,
                            ' the amount in hundredths with a forced sign in eleven digits,
                            ' filler, the terminal as two digits, filler, ETX. 150.75 becomes
                            ' "+00000015075" and -20 becomes "-00000002000".
                            Dim sendBytes As [Byte]() = Text.Encoding.ASCII.GetBytes(Chr(2) & sendignType & RoomNo.PadLeft(10, "0"c) & "000" & String.Empty.PadRight(30) & (Amount * 100).ToString("+00000000000;-00000000000") & "00010000000000" & mTerminal.ToString("00") & "00000000001" & Chr(3))
                            stream.Write(sendBytes, 0, sendBytes.Length)
                        Else
                            mReturnMessage = "Ingen tilgang til å skrive til Picasso serveren..."
                            Return False
                        End If
                        ' These timeouts are set after the write, so they only govern the read
                        ' that follows and any later use of the stream.
                        stream.ReadTimeout = 5000
                        stream.WriteTimeout = 3000
                        If stream.CanRead Then
                            Dim RetBytes(100) As Byte
                            stream.Read(RetBytes, 0, 100)
                            Dim answer As String = Text.Encoding.ASCII.GetString(RetBytes)
                            ' "010" accepts and "030" rejects; Picasso puts its text at characters
                            ' 17 to 46 of the reply.
                            Select Case answer.Substring(1, 3)
                                Case "010"
                                    mReturnMessage = answer.Substring(17, 30).Trim
                                    Return True
                                Case "030"
                                    mReturnMessage = answer.Substring(17, 30).Trim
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
                mReturnMessage = "Ugyldig valgt bookingsystem"
                Return False
        End Select
    End Function
    ''' <summary>
    ''' Posts an order as a charge on a room and returns True when the booking system accepts it.
    ''' Records reuse the room padding and status rules of VerifyRoom, adding time, description,
    ''' signed amount and account per line; mapping or VAT-rate problems are reported before
    ''' anything is sent, except in Monsternett, which sends one VAT total at a time.
    ''' </summary>
    Public Function DebitRoom(ByVal RoomNo As String, ByVal Order As Order) As Boolean
        Select Case mBookingSystem
            Case BookingSystem.Hot2, BookingSystem.Hot2Specified
                Dim data() As String = mPath.Split(":")
                If data.Length < 2 Then
                    mReturnMessage = "Feil i oppsettet for Hotsoft. Sjekk path (IPadresse:Port)"
                    Return False
                End If
                Using client As New Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)

                    Try

                        client.Connect(data(0), data(1))
                    Catch ex As Exception
                        mReturnMessage = "Kunne ikke koble til Hotsoft server " & mPath
                        client.Shutdown(Net.Sockets.SocketShutdown.Both)
                        client.Close()
                        Return False
                    End Try
                    If client.Connected Then
                        Dim data2 As New List(Of Byte)
                        Dim enc As System.Text.Encoding = System.Text.Encoding.GetEncoding(865)
                        ' Fixed invariant format so amounts use "." as the decimal point and no
                        ' grouping regardless of the PC's regional settings.
                        Dim numberFormat As New System.Globalization.NumberFormatInfo

                        numberFormat.NumberDecimalDigits = 2
                        numberFormat.NumberDecimalSeparator = "."
                        numberFormat.NumberGroupSeparator = String.Empty

                        ' The Specified variant sends one record per order line, so each line can
                        ' go to its own account.
                        If mBookingSystem = BookingSystem.Hot2Specified Then
                            Dim bookingAccountMappings As New PELLANOR.SmartList(Of BookingAccountMapping)(True)
                            For Each line As OrderLine In Order.OrderLines
                                ' A positive result from GetAccountMapping is used as the account
                                ' directly; zero or less falls back to the account for the line's
                                ' VAT rate.
                                Dim accountNo As Integer = BookingAccountMapping.GetAccountMapping(bookingAccountMappings, line)
                                If accountNo > 0 Then
                                    ' Accounts above 999 are written as five digits followed by
                                    ' eight spaces, others as three digits followed by ten spaces,
                                    ' so Order.ID always starts in the same column: 1234 becomes
                                    ' "01234" and 45 becomes "045".
                                    If accountNo > 999 Then
                                        data2.AddRange(enc.GetBytes("03    " & mTerminal.ToString("000") & " 1 " & RoomNo.PadLeft(6).Substring(0, 6) & " " & Now.ToString("HH:mm") & " " & (line.Description & " (" & Order.ID & ")").PadRight(30).Substring(0, 30) & " " & line.Amount.ToString("0000000.00+;0000000.00-", numberFormat) & "TTF" & accountNo.ToString("00000").Substring(0, 5) & "        " & Order.ID & vbCrLf))
                                    Else
                                        data2.AddRange(enc.GetBytes("03    " & mTerminal.ToString("000") & " 1 " & RoomNo.PadLeft(6).Substring(0, 6) & " " & Now.ToString("HH:mm") & " " & (line.Description & " (" & Order.ID & ")").PadRight(30).Substring(0, 30) & " " & line.Amount.ToString("0000000.00+;0000000.00-", numberFormat) & "TTF" & accountNo.ToString("000") & "          " & Order.ID & vbCrLf))
                                    End If
                                Else
                                    ' A VAT rate missing from the setup aborts the whole order
                                    ' before anything is sent, since the record would have no
                                    ' account.
                                    If Not mVatAccounts.ContainsKey(line.VatPercentage) Then
                                        mReturnMessage = "Du har solgt en vare som har en mva sats (" & line.VatPercentage & ") som ikke er satt opp i HotSoft oppsettet"
                                        client.Shutdown(Net.Sockets.SocketShutdown.Both)
                                        client.Close()
                                        Return False
                                    End If
                                    If mVatAccounts(line.VatPercentage) > 999 Then
                                        data2.AddRange(enc.GetBytes("03    " & mTerminal.ToString("000") & " 1 " & RoomNo.PadLeft(6).Substring(0, 6) & " " & Now.ToString("HH:mm") & " " & (line.Description & " (" & Order.ID & ")").PadRight(30).Substring(0, 30) & " " & line.Amount.ToString("0000000.00+;0000000.00-", numberFormat) & "TTF" & mVatAccounts(line.VatPercentage).ToString("00000").Substring(0, 5) & "        " & Order.ID & vbCrLf))
                                    Else
                                        data2.AddRange(enc.GetBytes("03    " & mTerminal.ToString("000") & " 1 " & RoomNo.PadLeft(6).Substring(0, 6) & " " & Now.ToString("HH:mm") & " " & (line.Description & " (" & Order.ID & ")").PadRight(30).Substring(0, 30) & " " & line.Amount.ToString("0000000.00+;0000000.00-", numberFormat) & "TTF" & mVatAccounts(line.VatPercentage).ToString("000") & "          " & Order.ID & vbCrLf))
                                    End If

                                End If
                            Next
                            ' A nonzero invoice fee becomes one extra record on the account for
                            ' the fee's VAT rate.
                            If Order.InvoiceFeeAmount <> 0 Then
                                If Not mVatAccounts.ContainsKey(Order.InvoiceFeeVat) Then
                                    mReturnMessage = "Du har lagt på et gebyr som har en mva sats (" & Order.InvoiceFeeVat & ") som ikke er satt opp i HotSoft oppsettet"
                                    client.Shutdown(Net.Sockets.SocketShutdown.Both)
                                    client.Close()
                                    Return False
                                End If
                                ' SetupPrinting is only constructed when a fee record is needed,
                                ' and kept for later calls.
                                If mSetupPrinting Is Nothing Then mSetupPrinting = New SetupPrinting
                                ' The fee is stored without VAT and grossed up here: 40 at 25
                                ' percent gives 40 × 1.25 = 50, written as "0000050.00+".
                                data2.AddRange(enc.GetBytes("03    " & mTerminal.ToString("000") & " 1 " & RoomNo.PadLeft(6).Substring(0, 6) & " " & Now.ToString("HH:mm") & " " & (mSetupPrinting.InvoiceFeeName & " (" & Order.ID & ")").PadRight(30).Substring(0, 30) & " " & (Order.InvoiceFeeAmount * (1 + (Order.InvoiceFeeVat / 100))).ToString("0000000.00+;0000000.00-", numberFormat) & "TTF" & mVatAccounts(Order.InvoiceFeeVat).ToString("000") & "          " & Order.ID & vbCrLf))
                            End If
                        Else
                            ' Without Specified, one record per VAT total of the order is sent,
                            ' described by mDescription instead of the line text.
                            For Each spec As VatSpecification In Order.VatSpecification
                                If Not mVatAccounts.ContainsKey(spec.Percentage) Then
                                    mReturnMessage = "Du har solgt en vare som har en mva sats (" & spec.Percentage & ") som ikke er satt opp i HotSoft oppsettet"
                                    client.Shutdown(Net.Sockets.SocketShutdown.Both)
                                    client.Close()
                                    Return False
                                End If
                                If mVatAccounts(spec.Percentage) > 999 Then
                                    data2.AddRange(enc.GetBytes("03    " & mTerminal.ToString("000") & " 1 " & RoomNo.PadLeft(6).Substring(0, 6) & " " & Now.ToString("HH:mm") & " " & (mDescription & " (" & Order.ID & ")").PadRight(30).Substring(0, 30) & " " & spec.Amount.ToString("0000000.00+;0000000.00-", numberFormat) & "TTF" & mVatAccounts(spec.Percentage).ToString("00000").Substring(0, 5) & "        " & Order.ID & vbCrLf))
                                Else
                                    data2.AddRange(enc.GetBytes("03    " & mTerminal.ToString("000") & " 1 " & RoomNo.PadLeft(6).Substring(0, 6) & " " & Now.ToString("HH:mm") & " " & (mDescription & " (" & Order.ID & ")").PadRight(30).Substring(0, 30) & " " & spec.Amount.ToString("0000000.00+;0000000.00-", numberFormat) & "TTF" & mVatAccounts(spec.Percentage).ToString("000") & "          " & Order.ID & vbCrLf))
                                End If

                            Next
                        End If
                        Dim sent As Integer
                        Try

                            ' The length prefix is added only after every record is built, so it
                            ' covers all lines of the order in one message.
                            data2.InsertRange(0, enc.GetBytes(data2.Count.ToString("000000")))
                            sent = client.Send(data2.ToArray)
                        Catch ex As Exception
                            mReturnMessage = "Kunne ikke sende data til HotSoft"
                            client.Shutdown(Net.Sockets.SocketShutdown.Both)
                            client.Close()
                            Return False
                        End Try
                        If sent <> data2.Count Then
                            mReturnMessage = "Hele meldingen ble ikke sendt til Hotsoft"
                            client.Shutdown(Net.Sockets.SocketShutdown.Both)
                            client.Close()
                            Return False
                        End If
                        Dim Data3(5) As Byte
                        If client.Connected Then
                            Dim total As Integer
                            Dim remains As Integer
                            Dim theRest As Integer
                            Try

                                ' Charges wait up to 60 seconds for the reply, longer than the 10
                                ' seconds used for a lookup.
                                client.ReceiveTimeout = 60000
                                client.Receive(Data3, 6, Net.Sockets.SocketFlags.None)
                                Dim retning As String = enc.GetString(Data3)
                                If Integer.TryParse(retning, total) = False Then
                                    mReturnMessage = "Ugyldig svar fra HotSoft. Sjekk manuelt i HotSoft! Data ble sendt fra GaldeRel!"
                                    client.Shutdown(Net.Sockets.SocketShutdown.Both)
                                    client.Close()
                                    Return False
                                End If
                                Dim data4(total - 1) As Byte
                                Do Until remains >= total
                                    theRest = client.Receive(data4, remains, total - remains, Net.Sockets.SocketFlags.None)
                                    remains += theRest
                                Loop
                                retning = enc.GetString(data4)
                                If retning.Substring(3, 2) = "01" Then
                                    mReturnMessage = retning.Substring(25).Trim
                                    client.Shutdown(Net.Sockets.SocketShutdown.Both)
                                    client.Close()
                                    Return True
                                Else
                                    mReturnMessage = retning.Substring(25).Trim
                                    client.Shutdown(Net.Sockets.SocketShutdown.Both)
                                    client.Close()
                                    Return False
                                End If
                            Catch ex As Exception
                                mReturnMessage = "Ikke svar fra HotSoft. Sjekk manuelt i HotSoft! Data ble sendt fra GaldeRel!"
                                client.Shutdown(Net.Sockets.SocketShutdown.Both)
                                client.Close()
                                Return False
                            End Try
                        Else
                            mReturnMessage = "Hotsoft server lukket tilkoblingen"
                            client.Shutdown(Net.Sockets.SocketShutdown.Both)
                            client.Close()
                            Return False
                        End If
                    Else
                        mReturnMessage = "Kunne ikke koble til Hotsoft server " & mPath
                        client.Shutdown(Net.Sockets.SocketShutdown.Both)
                        client.Close()
                        Return False
                    End If
                End Using
            Case BookingSystem.Hotsoft, BookingSystem.HotsoftSpecified
                ' Same request and reply file exchange as in VerifyRoom, with one line per charge
                ' record instead of a lookup line.
                If Not System.IO.Directory.Exists(mPath) Then
                    mReturnMessage = "Sti for utveksling av data eksiterer ikke"
                    Return False
                End If
                System.IO.File.Delete(System.IO.Path.Combine(mPath, "POS_SEND." & mTerminal.ToString("000")))
                System.IO.File.Delete(System.IO.Path.Combine(mPath, "POS_READ." & mTerminal.ToString("000")))
                Dim numberFormat As New System.Globalization.NumberFormatInfo

                numberFormat.NumberDecimalDigits = 2
                numberFormat.NumberDecimalSeparator = "."
                numberFormat.NumberGroupSeparator = String.Empty
                ' The temporary file is opened before the records are built, so every early return
                ' below must close and delete it.
                Dim writer As New System.IO.StreamWriter(System.IO.Path.Combine(mPath, "Temp." & mTerminal.ToString("000")))
                If mBookingSystem = BookingSystem.HotsoftSpecified Then
                    Dim bookingAccountMappings As New PELLANOR.SmartList(Of BookingAccountMapping)(True)
                    For Each line As OrderLine In Order.OrderLines
                        Dim accountNo As Integer = BookingAccountMapping.GetAccountMapping(bookingAccountMappings, line)
                        If accountNo > 0 Then
                            ' In the file format the account follows "TTF" and two spaces with no
                            ' padding, so 3000 is written as "TTF  3000".
                            writer.WriteLine("03    " & mTerminal.ToString("000") & " 1 " & RoomNo.PadLeft(6).Substring(0, 6) & " " & Now.ToString("HH:mm") & " " & (line.Description & " (" & Order.ID & ")").PadRight(30).Substring(0, 30) & " " & line.Amount.ToString("0000000.00+;0000000.00-", numberFormat) & "TTF  " & accountNo)
                        Else
                            If Not mVatAccounts.ContainsKey(line.VatPercentage) Then
                                mReturnMessage = "Du har solgt en vare som har en mva sats (" & line.VatPercentage & ") som ikke er satt opp i HotSoft oppsettet"
                                ' Closing and deleting the temporary file on a mapping error
                                ' leaves no half-written request in the exchange folder.
                                writer.Close()
                                System.IO.File.Delete(System.IO.Path.Combine(mPath, "Temp." & mTerminal.ToString("000")))
                                Return False
                            End If
                            writer.WriteLine("03    " & mTerminal.ToString("000") & " 1 " & RoomNo.PadLeft(6).Substring(0, 6) & " " & Now.ToString("HH:mm") & " " & (line.Description & " (" & Order.ID & ")").PadRight(30).Substring(0, 30) & " " & line.Amount.ToString("0000000.00+;0000000.00-", numberFormat) & "TTF  " & mVatAccounts(line.VatPercentage))
                        End If
                    Next
                    If Order.InvoiceFeeAmount <> 0 Then
                        If Not mVatAccounts.ContainsKey(Order.InvoiceFeeVat) Then
                            mReturnMessage = "Du har lagt på et gebyr som har en mva sats (" & Order.InvoiceFeeVat & ") som ikke er satt opp i HotSoft oppsettet"
                            writer.Close()
                            System.IO.File.Delete(System.IO.Path.Combine(mPath, "Temp." & mTerminal.ToString("000")))
                            Return False
                        End If
                        If mSetupPrinting Is Nothing Then mSetupPrinting = New SetupPrinting
                        writer.WriteLine("03    " & mTerminal.ToString("000") & " 1 " & RoomNo.PadLeft(6).Substring(0, 6) & " " & Now.ToString("HH:mm") & " " & (mSetupPrinting.InvoiceFeeName & " (" & Order.ID & ")").PadRight(30).Substring(0, 30) & " " & (Order.InvoiceFeeAmount * (1 + (Order.InvoiceFeeVat / 100))).ToString("0000000.00+;0000000.00-", numberFormat) & "TTF  " & mVatAccounts(Order.InvoiceFeeVat))
                    End If
                Else
                    For Each spec As VatSpecification In Order.VatSpecification
                        If Not mVatAccounts.ContainsKey(spec.Percentage) Then
                            mReturnMessage = "Du har solgt en vare som har en mva sats (" & spec.Percentage & ") som ikke er satt opp i HotSoft oppsettet"
                            writer.Close()
                            System.IO.File.Delete(System.IO.Path.Combine(mPath, "Temp." & mTerminal.ToString("000")))
                            Return False
                        End If
                        writer.WriteLine("03    " & mTerminal.ToString("000") & " 1 " & RoomNo.PadLeft(6).Substring(0, 6) & " " & Now.ToString("HH:mm") & " " & (mDescription & " (" & Order.ID & ")").PadRight(30).Substring(0, 30) & " " & spec.Amount.ToString("0000000.00+;0000000.00-", numberFormat) & "TTF  " & mVatAccounts(spec.Percentage))
                    Next
                End If
                writer.Close()
                ' Renaming hands the finished request to the booking system; only now can a reply
                ' be expected.
                System.IO.File.Move(System.IO.Path.Combine(mPath, "Temp." & mTerminal.ToString("000")), System.IO.Path.Combine(mPath, "POS_SEND." & mTerminal.ToString("000")))
                Dim startTime As Date = Date.Now
                Do Until System.IO.File.Exists(System.IO.Path.Combine(mPath, "POS_READ." & mTerminal.ToString("000")))
                    If (Date.Now - startTime).Seconds > 15 Then
                        mReturnMessage = "Ikke svar fra HotSoft"
                        Return False
                    End If
                    System.Threading.Thread.Sleep(250)
                Loop
                System.Threading.Thread.Sleep(250)
                Dim read As New System.IO.StreamReader(System.IO.Path.Combine(mPath, "POS_READ." & mTerminal.ToString("000")))
                If read.EndOfStream Then
                    read.Close()
                    read.Dispose()
                    read = Nothing
                    mReturnMessage = "Blankt svar fra HotSoft"
                    Return False
                End If
                Dim rec As String = read.ReadLine
                read.Close()
                If rec.Length < 5 Then
                    mReturnMessage = "Blankt svar fra HotSoft"
                    Return False
                End If
                If rec.Substring(3, 2) = "01" Then
                    mReturnMessage = rec.Substring(25, 30).Trim
                    Return True
                Else
                    mReturnMessage = rec.Substring(25, 30).Trim
                    Return False
                End If
            Case BookingSystem.Monsternett
                ' Monsternett gets one message and one reply per VAT total over a single
                ' connection.
                Dim data() As String = mPath.Split(":")
                If data.Length < 2 Then
                    mReturnMessage = "Feil i oppsettet for Monsternett. Sjekk path (IPadresse:Port)"
                    Return False
                End If
                Dim client As Net.Sockets.TcpClient = New Net.Sockets.TcpClient
                Try

                    client.Connect(data(0), data(1))
                Catch ex As Exception
                    mReturnMessage = "Kunne ikke koble til Monsternett server " & mPath
                    Return False
                End Try

                Dim stream As Net.Sockets.NetworkStream = client.GetStream
                ' Both directions are checked before the first message, so no charge is sent on a
                ' stream that cannot return an answer.
                If stream.CanWrite = False Then
                    mReturnMessage = "Ingen tilgang til å skrive til Monsternett serveren..."
                    stream.Close()
                    client.Close()
                    Return False
                End If
                If stream.CanRead = False Then
                    mReturnMessage = "Ingen tilgang til å lese fra Monsternett server..."
                    client.Close()
                    stream.Close()
                    Return False
                End If
                ' Set once any VAT total has been accepted; a later rejection or failure then
                ' replaces the message with a warning that only part of the order was posted.
                Dim failMessage As Boolean = False
                For Each spec As VatSpecification In Order.VatSpecification
                    ' VAT totals of zero are skipped and never sent.
                    If spec.Amount <> 0 Then
                        ' Message is "2", the room padded to six digits, the amount in hundredths
                        ' as ten digits, the VAT rate as two digits, then mDescription. Room
                        ' "101", 250.00 at 25 percent gives "2000101000002500025" followed by the
                        ' description.
                        Dim sendBytes As [Byte]() = Text.Encoding.ASCII.GetBytes("2" & RoomNo.PadLeft(6, "0"c) & (spec.Amount * 100).ToString("0000000000") & spec.Percentage.ToString("00") & mDescription)
                        stream.Write(sendBytes, 0, sendBytes.Length)
                        Dim RetBytes(100) As Byte
                        stream.ReadTimeout = 5000
                        Try
                            stream.Read(RetBytes, 0, 100)
                            Dim answer As String = Text.Encoding.ASCII.GetString(RetBytes)
                            Select Case answer.Substring(0, 1)
                                Case "1"
                                    If answer.Length > 30 Then
                                        mReturnMessage = answer.Substring(1, 30).Trim
                                    Else
                                        mReturnMessage = answer.Substring(1).Trim
                                    End If
                                    ' An accepted total does not return; the loop continues with
                                    ' the next VAT total.
                                    failMessage = True
                                Case "0"
                                    If answer.Length > 30 Then
                                        mReturnMessage = answer.Substring(31).Trim
                                    Else
                                        mReturnMessage = "Ikke OK. (Ingen melding fra Monsternett)"
                                    End If
                                    stream.Close()
                                    client.Close()
                                    ' The partial-posting warning overrides the booking system's
                                    ' own rejection text so the user knows some totals already
                                    ' went through.
                                    If failMessage Then
                                        mReturnMessage = "Sjekk manuelt i monsternett! Bare deler sendt!"
                                    End If

                                    Return False
                                Case Else
                                    mReturnMessage = "Ugyldig svar fra Monsternett"
                                    stream.Close()
                                    client.Close()
                                    If failMessage Then
                                        mReturnMessage = "Sjekk manuelt i monsternett! Bare deler sendt!"
                                    End If
                                    Return False
                            End Select
                        Catch ex As Exception
                            mReturnMessage = "Ikke svar fra Monsternett"
                            stream.Close()
                            client.Close()
                            If failMessage Then
                                mReturnMessage = "Sjekk manuelt i monsternett! Bare deler sendt!"
                            End If
                            Return False
                        End Try
                    End If
                Next
                ' Reached only when every nonzero VAT total was accepted; ReturnMessage keeps the
                ' text of the last accepted reply.
                stream.Close()
                client.Close()
                Return True
            Case BookingSystem.Spirit
                ' Spirit charges the order total in one framed message, with the same framing as
                ' the lookup.
                Dim data() As String = mPath.Split(":")
                If data.Length < 2 Then
                    mReturnMessage = "Feil i oppsettet for Spirit. Sjekk path (IPadresse:Port)"
                    Return False
                End If
                Dim client As Net.Sockets.TcpClient = New Net.Sockets.TcpClient
                Try

                    client.Connect(data(0), data(1))
                Catch ex As Exception
                    mReturnMessage = "Kunne ikke koble til Spirit server " & mPath
                    Return False
                End Try

                Dim stream As Net.Sockets.NetworkStream = client.GetStream
                If stream.CanWrite Then
                    ' The 30-character text field is filled from the current ReturnMessage,
                    ' followed by the room, filler, the order total in hundredths as eleven digits
                    ' and the terminal. 99.50 is sent as "00000009950".
                    Dim sendBytes As [Byte]() = Text.Encoding.ASCII.GetBytes(Chr(2) & "001" & mReturnMessage.PadRight(30) & RoomNo.PadLeft(4, "0"c) & "00D00" & (Order.Amount * 100).ToString("00000000000") & "000000000000" & "101" & mTerminal.ToString("00") & "0001" & Chr(3))
                    stream.Write(sendBytes, 0, sendBytes.Length)
                Else
                    mReturnMessage = "Ingen tilgang til å skrive til Spirit serveren..."
                    stream.Close()
                    client.Close()
                    Return False
                End If
                If stream.CanRead Then
                    Dim RetBytes(100) As Byte
                    stream.Read(RetBytes, 0, 100)
                    Dim answer As String = Text.Encoding.ASCII.GetString(RetBytes)
                    ' A charge is accepted with "020", not the "010" that accepts a lookup; "030"
                    ' still rejects.
                    Select Case answer.Substring(1, 3)
                        Case "020"
                            mReturnMessage = answer.Substring(4, 30).Trim
                            client.Close()
                            stream.Close()
                            Return True
                        Case "030"
                            mReturnMessage = answer.Substring(4, 30).Trim
                            client.Close()
                            stream.Close()
                            Return False
                        Case Else
                            mReturnMessage = "Ugyldig svar fra Spirit"
                            client.Close()
                            stream.Close()
                            Return False
                    End Select
                Else
                    Console.WriteLine("Ingen tilgang til å lese fra Spirit server...")
                    client.Close()
                    stream.Close()
                    Return False
                End If
            Case BookingSystem.Picasso, BookingSystem.PicassoItemized
                ' Charges use type "002", or "102" when the room number starts with "*", which is
                ' removed first.
                Dim sendType As String = "002"
                If RoomNo.StartsWith("*") Then
                    RoomNo = RoomNo.Substring(1)
                    sendType = "102"
                End If

                Dim data() As String = mPath.Split(":")
                If data.Length < 2 Then
                    mReturnMessage = "Feil i oppsettet for Picasso. Sjekk path (IPadresse:Port)"
                    Return False
                End If
                Using client As Net.Sockets.TcpClient = New Net.Sockets.TcpClient
                    Try

                        client.Connect(data(0), data(1))
                    Catch ex As Exception
                        mReturnMessage = "Kunne ikke koble til Picasso server " & mPath
                        Return False
                    End Try
                    Using stream As Net.Sockets.NetworkStream = client.GetStream

                        If stream.CanWrite = False Then
                            mReturnMessage = "Ingen tilgang til å skrive til Picasso serveren..."
                            Return False
                        End If
                        If stream.CanRead = False Then
                            mReturnMessage = "Ingen tilgang til å lese fra Picasso server..."
                            Return False
                        End If

                        ' Set before any write here, so both sending and reading are bounded, 3
                        ' and 5 seconds.
                        stream.ReadTimeout = 5000
                        stream.WriteTimeout = 3000
                        ' Plain Picasso sends the order total in one record and returns from
                        ' inside this block; only PicassoItemized continues below.
                        If mBookingSystem = BookingSystem.Picasso Then
                            ' The total record adds the department as two digits (7 gives "07",
                            ' 123 is cut to "12"), the terminal, the employee ID as four digits
                            ' and the order ID as seven.
                            Dim editstring As String = Chr(2) & sendType & RoomNo.PadLeft(10, "0"c) & "000" & String.Empty.PadRight(30) & (Order.Amount * 100).ToString("+00000000000;-00000000000") & "000100000000" & Order.Department.DepartmentNo.ToString("00").Substring(0, 2) & mTerminal.ToString("00") & Order.Employee.ID.ToString("0000") & Order.ID.ToString("0000000") & Chr(3)
                            Dim sendBytes As [Byte]() = Text.Encoding.ASCII.GetBytes(editstring)
                            Try
                                stream.Write(sendBytes, 0, sendBytes.Length)
                            Catch ex As Exception
                                mReturnMessage = String.Format("Kunne ikke sende data til Picasso ({0})", ex.Message)
                                Return False
                            End Try

                            Dim RetBytes(100) As Byte
                            Try
                                stream.Read(RetBytes, 0, 100)
                            Catch ex As Exception
                                mReturnMessage = String.Format("Kunne ikke lese data til Picasso ({0})", ex.Message)
                                Return False
                            End Try
                            Dim answer As String = Text.Encoding.ASCII.GetString(RetBytes)
                            Select Case answer.Substring(1, 3)
                                Case "020"
                                    mReturnMessage = answer.Substring(17, 30).Trim
                                    Return True
                                Case "030"
                                    mReturnMessage = answer.Substring(17, 30).Trim
                                    Return False
                                Case Else
                                    mReturnMessage = "Ugyldig svar fra Picasso"
                                    Return False
                            End Select
                        End If
                        ' Itemized mode resolves every line's account before sending anything, so
                        ' a line with neither a mapping nor a VAT account stops the order without
                        ' posting part of it.
                        Dim accountMappings As New PELLANOR.SmartList(Of BookingAccountMapping)(True)
                        Dim lineAccountTexts As New Dictionary(Of OrderLine, Integer)
                        For Each line As OrderLine In Order.OrderLines
                            Dim accountNo As Integer = BookingAccountMapping.GetAccountMapping(accountMappings, line)
                            If accountNo = 0 Then
                                ' A VAT account of zero is treated the same as a missing rate.
                                If Not mVatAccounts.TryGetValue(line.VatPercentage, accountNo) OrElse accountNo = 0 Then
                                    mReturnMessage = String.Format("Vare {0} kan ikke sendes til Picasso. Den har verken kobling på hovedgruppe {1} eller på mva sats {2} i hotellbooking oppsettet", line.Article.ArticleNo, line.Article.PostingGroup.Name, line.VatPercentage)
                                    Return False
                                End If
                            End If
                            lineAccountTexts.Add(line, accountNo)
                        Next
                        If Order.InvoiceFeeAmount <> 0 Then
                            Dim accountNo As Integer
                            If Not mVatAccounts.TryGetValue(Order.InvoiceFeeVat, accountNo) OrElse accountNo = 0 Then
                                mReturnMessage = String.Format("Du har lagt på et gebyr som har en mva sats ({0}) som ikke er satt opp i hotellbooking oppsettet", Order.InvoiceFeeVat)
                                Return False
                            End If
                            lineAccountTexts.Add(Nothing, accountNo)
                        End If

                        ' Records whether an earlier line was accepted, so failures can tell a
                        ' rejected order from one that was only partly posted.
                        Dim firstSucess As Boolean = False
                        For Each line As OrderLine In Order.OrderLines
                            ' Each line is sent as a unit price and a quantity: 90.00 for 3 items
                            ' gives 9000 / 3 = 3000 hundredths, "+00000003000", and count "0003",
                            ' followed by the account as eight digits, department, terminal,
                            ' employee and order ID.
                            Dim editstring As String = Chr(2) & sendType & RoomNo.PadLeft(10, "0"c) & "000" & line.Description.PadRight(30).Substring(0, 30) & (((line.Amount * 100) / Math.Abs(line.Count)).ToString("+00000000000;-00000000000")) & Math.Abs(line.Count).ToString("0000") & lineAccountTexts(line).ToString("00000000") & line.Department.DepartmentNo.ToString("00").Substring(0, 2) & mTerminal.ToString("00") & line.Employee.ID.ToString("0000") & Order.ID.ToString("0000000") & Chr(3)
                            Dim sendBytes As [Byte]() = Text.Encoding.ASCII.GetBytes(editstring)

                            Try
                                stream.Write(sendBytes, 0, sendBytes.Length)
                            Catch ex As Exception
                                If firstSucess Then
                                    mReturnMessage = String.Format("Sending feilet midt i ordren. Kun deler av den kom igjennom til Picasso. Sjekk opp manuelt! ({0})", ex.Message)
                                Else
                                    mReturnMessage = String.Format("Kunne ikke sende data til Picasso ({0})", ex.Message)
                                End If
                                Return False
                            End Try

                            Dim RetBytes(100) As Byte
                            Try
                                stream.Read(RetBytes, 0, 100)
                            Catch ex As Exception
                                mReturnMessage = String.Format("Data ble sendt til Picasso men vi fikk ikke noe svar. Sjekk opp manuelt! ({0})", ex.Message)
                                Return False
                            End Try
                            Dim answer As String = Text.Encoding.ASCII.GetString(RetBytes)
                            ' "020" falls through to the next line; "030" and unknown codes stop
                            ' the loop, reporting a partial posting once an earlier line went
                            ' through.
                            Select Case answer.Substring(1, 3)
                                Case "020"
                                Case "030"
                                    If firstSucess Then
                                        mReturnMessage = String.Format("Data ble sendt til Picasso, men midt i sendingen så kom det nagativ retur. Sjekk opp manuelt! ({0}) ", answer.Substring(17, 30).Trim)
                                    Else
                                        mReturnMessage = answer.Substring(17, 30).Trim
                                    End If

                                    Return False
                                Case Else
                                    mReturnMessage = "Data ble sendt til Picasso men vi fikk et ugyldig svar. Sjekk opp manuelt!"
                                    Return False
                            End Select
                            firstSucess = True
                        Next
                        ' Every line was accepted; ReturnMessage is left as it was before the
                        ' loop, since accepted lines do not set it.
                        Return True
                    End Using
                End Using
            Case Else
                mReturnMessage = "Ugyldig valgt bookingsystem"
                Return False
        End Select

    End Function
    ''' <summary>
    ''' Builds end-of-day totals from a SelviFen: payment amounts keyed by EodAccountType or
    ''' bank-derived numbers, and sales amounts summed per booking account, then posts both. Orders
    ''' are counted only when they have lines and are valid, and a missing VAT mapping stops the
    ''' posting before anything is sent.
    ''' </summary>
    Public Function EodPosting(ByVal selviFen As SelviFen, SplitBank As Boolean) As Boolean
        Dim paymentAccountTexts As New Dictionary(Of Integer, Decimal)
        ' Cash is the corrected cash sales plus the cash machine amount.
        paymentAccountTexts.Add(EodAccountType.Cash, selviFen.CorrectSalesCash + selviFen.CashMachineAmount)
        If SplitBank Then
            For Each line As SelviFenLine In selviFen.SelviFenLines
                If line.Amount <> 0 Then
                    ' With SplitBank each card terminal type gets its own account: BBSID 150
                    ' becomes key 20150, BBSID 7 becomes 207. Dictionary.Add throws if two lines
                    ' give the same key.
                    If line.BBSID > 99 Then
                        paymentAccountTexts.Add(line.BBSID + 20000, line.Amount)
                    Else
                        paymentAccountTexts.Add(line.BBSID + 200, line.Amount)
                    End If
                End If
            Next
        Else
            ' Without the split, all card lines and loaded e-purse cards are posted as one bank
            ' total under key 2.
            paymentAccountTexts.Add(EodAccountType.Bank, selviFen.SumLineAmounts + selviFen.LoadEPurseCards)
        End If


        paymentAccountTexts.Add(EodAccountType.Rounding, selviFen.RoundingAmount)
        paymentAccountTexts.Add(EodAccountType.Currency, selviFen.SumCurrencies)
        paymentAccountTexts.Add(EodAccountType.GiftCard, selviFen.GiftAmount)
        ' Credit vouchers are posted as the net of returns minus credit.
        paymentAccountTexts.Add(EodAccountType.CreditVoucher, selviFen.ReturnAmount - selviFen.CreditAmount)
        paymentAccountTexts.Add(EodAccountType.Check, selviFen.CheckAmount)
        paymentAccountTexts.Add(EodAccountType.Mobile, selviFen.Mobile_mCash)
        ' Keys 91 to 93 hold the extra amounts with their sign reversed.
        paymentAccountTexts.Add(91, -selviFen.ExtraAmount)
        paymentAccountTexts.Add(92, -selviFen.ExtraAmountCash)
        paymentAccountTexts.Add(93, -selviFen.ExtraAmountIntegrated)
        ' Sales totals per booking account number, summed over all orders of the day.
        Dim accountTexts As New Dictionary(Of Integer, Decimal)

        For Each order As Order In selviFen.Orders
            ' Orders without lines or not valid are left out of the sales totals.
            If order.OrderLines.Count > 0 AndAlso order.IsValid Then
                Dim hasGiftCardPayment As Boolean = False
                For Each payment As CashPayment In order.CashPayments
                    If payment.CashPaymentType = PaymentTypeEnum.GiftCard Then
                        hasGiftCardPayment = True
                        Exit For
                    End If
                Next
                ' Orders paid with a gift card are left out of the sales totals entirely.
                If hasGiftCardPayment = False Then

                    Dim accountMappings As New PELLANOR.SmartList(Of BookingAccountMapping)(True)
                    For Each line As OrderLine In order.OrderLines
                        ' Uses the same rule as DebitRoom: a positive mapping wins, otherwise the
                        ' line's VAT rate chooses the account; amounts for the same account are
                        ' added together.
                        Dim accountNo As Integer = BookingAccountMapping.GetAccountMapping(accountMappings, line)
                        If accountNo > 0 Then
                            If accountTexts.ContainsKey(accountNo) Then
                                accountTexts(accountNo) += line.Amount
                            Else
                                accountTexts.Add(accountNo, line.Amount)
                            End If
                        Else
                            If Not mVatAccounts.ContainsKey(line.VatPercentage) Then
                                mReturnMessage = "Du har solgt en vare som har en mva sats (" & line.VatPercentage & ") som ikke er satt opp i HotSoft oppsettet"
                                Return False
                            End If
                            If accountTexts.ContainsKey(mVatAccounts(line.VatPercentage)) Then
                                accountTexts(mVatAccounts(line.VatPercentage)) += line.Amount
                            Else
                                accountTexts.Add(mVatAccounts(line.VatPercentage), line.Amount)
                            End If
                        End If
                    Next
                    ' Invoice fees are grossed up by their VAT rate, as in DebitRoom, and added to
                    ' that rate's account.
                    If order.InvoiceFeeAmount <> 0 Then
                        If Not mVatAccounts.ContainsKey(order.InvoiceFeeVat) Then
                            mReturnMessage = "Du har lagt på et gebyr som har en mva sats (" & order.InvoiceFeeVat & ") som ikke er satt opp i HotSoft oppsettet"
                            Return False
                        End If
                        If accountTexts.ContainsKey(mVatAccounts(order.InvoiceFeeVat)) Then
                            accountTexts(mVatAccounts(order.InvoiceFeeVat)) += order.InvoiceFeeAmount * (1 + (order.InvoiceFeeVat / 100))
                        Else
                            accountTexts.Add(mVatAccounts(order.InvoiceFeeVat), order.InvoiceFeeAmount * (1 + (order.InvoiceFeeVat / 100)))
                        End If
                    End If

                End If
            End If
        Next
        ' Aggregation is done; the dictionary overload formats and sends the totals.
        Return EodPosting(accountTexts, paymentAccountTexts)
    End Function
    ''' <summary>
    ''' Sends the given account totals and payment totals as end-of-day records; only the Hot2
    ''' variants can do this, all other variants return False with a message. Both dictionaries are
    ''' sent in their enumeration order, account totals first.
    ''' </summary>
    Public Function EodPosting(ByVal accountAmounts As Dictionary(Of Integer, Decimal), ByVal payments As Dictionary(Of Integer, Decimal)) As Boolean
        Select Case mBookingSystem
            Case BookingSystem.Hot2, BookingSystem.Hot2Specified
                Dim data() As String = mPath.Split(":")
                If data.Length < 2 Then
                    mReturnMessage = "Feil i oppsettet for Hotsoft. Sjekk path (IPadresse:Port)"
                    Return False
                End If
                Using client As New Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)

                    Try

                        client.Connect(data(0), data(1))
                    Catch ex As Exception
                        mReturnMessage = "Kunne ikke koble til Hotsoft server " & mPath
                        client.Shutdown(Net.Sockets.SocketShutdown.Both)
                        client.Close()
                        Return False
                    End Try
                    If client.Connected Then
                        Dim data2 As New List(Of Byte)
                        Dim enc As System.Text.Encoding = System.Text.Encoding.GetEncoding(865)
                        Dim numberFormat As New System.Globalization.NumberFormatInfo

                        numberFormat.NumberDecimalDigits = 2
                        numberFormat.NumberDecimalSeparator = "."
                        numberFormat.NumberGroupSeparator = String.Empty

                        ' Each account total becomes a "05" record with no room number, the
                        ' current time, mDescription as text and the signed amount.
                        For Each oneAccount As KeyValuePair(Of Integer, Decimal) In accountAmounts
                            ' Same width rule as the charge records: keys above 999 as five
                            ' digits, others as three, so key 20150 gives "20150" and key 1 gives
                            ' "001".
                            If oneAccount.Key > 999 Then
                                data2.AddRange(enc.GetBytes("05    " & mTerminal.ToString("000") & "          " & Now.ToString("HH:mm") & " " & mDescription.PadRight(30).Substring(0, 30) & " " & oneAccount.Value.ToString("0000000.00+;0000000.00-", numberFormat) & "TTF" & oneAccount.Key.ToString("00000").Substring(0, 5) & vbCrLf))
                            Else
                                data2.AddRange(enc.GetBytes("05    " & mTerminal.ToString("000") & "          " & Now.ToString("HH:mm") & " " & mDescription.PadRight(30).Substring(0, 30) & " " & oneAccount.Value.ToString("0000000.00+;0000000.00-", numberFormat) & "TTF" & oneAccount.Key.ToString("000") & vbCrLf))
                            End If
                        Next
                        ' Payment records use the key itself as the text and end with a "T"
                        ' marker; " T" after five digits and "   T" after three keep the marker in
                        ' the same column.
                        For Each oneAccount As KeyValuePair(Of Integer, Decimal) In payments
                            If oneAccount.Key > 999 Then
                                data2.AddRange(enc.GetBytes("05    " & mTerminal.ToString("000") & "          " & Now.ToString("HH:mm") & " " & oneAccount.Key.ToString.PadRight(30).Substring(0, 30) & " " & oneAccount.Value.ToString("0000000.00+;0000000.00-", numberFormat) & "TTF" & oneAccount.Key.ToString("00000").Substring(0, 5) & " T" & vbCrLf))
                            Else
                                data2.AddRange(enc.GetBytes("05    " & mTerminal.ToString("000") & "          " & Now.ToString("HH:mm") & " " & oneAccount.Key.ToString.PadRight(30).Substring(0, 30) & " " & oneAccount.Value.ToString("0000000.00+;0000000.00-", numberFormat) & "TTF" & oneAccount.Key.ToString("000") & "   T" & vbCrLf))
                            End If
                        Next
                        Dim sent As Integer
                        Try

                            ' The length prefix counts every account and payment record, so the
                            ' whole day goes out in one message.
                            data2.InsertRange(0, enc.GetBytes(data2.Count.ToString("000000")))
                            sent = client.Send(data2.ToArray)
                        Catch ex As Exception
                            mReturnMessage = "Kunne ikke sende data til HotSoft"
                            client.Shutdown(Net.Sockets.SocketShutdown.Both)
                            client.Close()
                            Return False
                        End Try
                        If sent <> data2.Count Then
                            mReturnMessage = "Hele meldingen ble ikke sendt til Hotsoft"
                            client.Shutdown(Net.Sockets.SocketShutdown.Both)
                            client.Close()
                            Return False
                        End If
                        Dim Data3(5) As Byte
                        If client.Connected Then
                            Dim total As Integer
                            Dim remains As Integer
                            Dim theRest As Integer
                            Try

                                ' End of day waits only 5 seconds for the reply, shorter than
                                ' lookups and charges.
                                client.ReceiveTimeout = 5000
                                client.Receive(Data3, 6, Net.Sockets.SocketFlags.None)
                                Dim retning As String = enc.GetString(Data3)
                                If Integer.TryParse(retning, total) = False Then
                                    mReturnMessage = "Ugyldig svar fra HotSoft. Sjekk manuelt i HotSoft! Data ble sendt fra GaldeRel!"
                                    client.Shutdown(Net.Sockets.SocketShutdown.Both)
                                    client.Close()
                                    Return False
                                End If
                                Dim data4(total - 1) As Byte
                                Do Until remains >= total
                                    theRest = client.Receive(data4, remains, total - remains, Net.Sockets.SocketFlags.None)
                                    remains += theRest
                                Loop
                                retning = enc.GetString(data4)
                                If retning.Substring(3, 2) = "01" Then
                                    mReturnMessage = retning.Substring(25).Trim
                                    client.Shutdown(Net.Sockets.SocketShutdown.Both)
                                    client.Close()
                                    Return True
                                Else
                                    mReturnMessage = retning.Substring(25).Trim
                                    client.Shutdown(Net.Sockets.SocketShutdown.Both)
                                    client.Close()
                                    Return False
                                End If
                            Catch ex As Exception
                                mReturnMessage = "Ikke svar fra HotSoft. Sjekk manuelt i HotSoft! Data ble sendt fra GaldeRel!"
                                client.Shutdown(Net.Sockets.SocketShutdown.Both)
                                client.Close()
                                Return False
                            End Try
                        Else
                            mReturnMessage = "Hotsoft server lukket tilkoblingen"
                            client.Shutdown(Net.Sockets.SocketShutdown.Both)
                            client.Close()
                            Return False
                        End If
                    Else
                        mReturnMessage = "Kunne ikke koble til Hotsoft server " & mPath
                        client.Shutdown(Net.Sockets.SocketShutdown.Both)
                        client.Close()
                        Return False
                    End If
                End Using
            ' The file-based protocol has no end-of-day message.
            Case BookingSystem.Hotsoft, BookingSystem.HotsoftSpecified
                mReturnMessage = "Kan ikke kjøre Eod med Hotsoft protokoll 1"
                Return False
            Case BookingSystem.Monsternett
                mReturnMessage = "Kan ikke kjøre Eod med Monsternett"
                Return False
            Case BookingSystem.Spirit
                mReturnMessage = "Kan ikke kjøre Eod med Spirit"
                Return False
            ' Picasso and PicassoItemized also land here and are reported as an invalid booking
            ' system for end of day.
            Case Else
                mReturnMessage = "Ugyldig valgt bookingsystem"
                Return False
        End Select
    End Function


End Class
