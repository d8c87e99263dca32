' Reads a weight from a serial scale through shared state that Init sets up. Init stores the
' framing and scaling settings, turns the hex suffix and terminator into characters, and opens or
' reuses one shared SerialPort. StartRead runs Read on one shared BackgroundWorker. Read polls
' until two consecutive readings agree and reach a threshold. ReadComplete then raises WeightRead
' with the outcome. TestRead returns one raw line for setup checks, and CancelRead and close stop
' the loop and the port.
Imports System.IO.Ports
Imports System.ComponentModel

Public Class Weight
    'This Class provides the following functionalities allong with the Sample code
    '***************Services Provided*************************
    '1. Open a port
    '2. Change the ComPort, BaudRate, Parity, DataBits and StopBits on the fly, when port is open
    '3. Read a Weight Value.
    '4. Close Port
    '*********************************************************
    Private Shared mSendSuffiks As String
    ''' <summary>
    ''' The send suffix and this terminator hold the characters decoded from Init's hex strings, not
    ''' the hex text.
    ''' </summary>
    Private Shared mReceiveTerminator As String
    Private Shared mReadTimeout As Integer
    Private Shared mReadRetries As Integer
    ''' <summary>
    ''' Multiplier from raw scale numbers to reported weight: thresholds are divided by it and
    ''' results multiplied, so 0.01 turns a raw 205 into 2.05.
    ''' </summary>
    Private Shared mFactor As Decimal
    Private Shared mInitMessage As String
    Private Shared mComPort As String
    Private Shared mBaudRate As Integer
    Private Shared mParity As Parity
    Private Shared mBits As Integer
    Private Shared mStopBits As StopBits
    Private Shared mHandShake As Handshake
    Private Shared mMinValue As Decimal
    Private Shared mSerialPort As SerialPort
    ''' <summary>
    ''' 1-based position of the weight text in each line; Read subtracts one for Substring.
    ''' </summary>
    Private Shared mStartPos As Integer
    Private Shared mLength As Integer
    Private Shared mDecimalSeparator As Char
    Private Shared mGetWeightCommand As String
    Public Shared Event WeightRead(ByVal e As WeightReadEventArgs)
    ''' <summary>
    ''' Settings are stored before the hex strings are checked, so a WarningException for bad hex
    ''' leaves the new fields set but the port untouched. Open failures are not thrown; they end up
    ''' in InitMessage.
    ''' </summary>
    Public Shared Sub Init(ByVal ComPort As String,
                    ByVal BaudRate As Integer,
                    ByVal Parity As Parity,
                    ByVal Bits As Integer,
                    ByVal StopBits As StopBits,
                    ByVal HandShake As Handshake,
                    ByVal MinValue As Decimal,
                    ByVal StartPos As Integer,
                    ByVal Length As Integer,
                    ByVal DecimalSeparator As Char,
                    ByVal GetWeightCommand As String,
                    ByVal Factor As Decimal,
                    ByVal SendSuffiksHex As String,
                    ByVal ReceiveTerminatorHex As String,
                    ByVal ReadTimeout As Integer,
                    ByVal ReadRetries As Integer)
        mComPort = ComPort
        mBaudRate = BaudRate
        mParity = Parity
        mBits = Bits
        mStopBits = StopBits
        mHandShake = HandShake
        ' Converts the threshold to raw units, e.g. MinValue 5 with Factor 0.1 gives 50; a zero
        ' Factor leaves it unscaled.
        If Factor <> 0 Then
            mMinValue = MinValue / Factor
        Else
            mMinValue = MinValue
        End If
        mStartPos = StartPos
        mLength = Length
        mDecimalSeparator = DecimalSeparator
        mGetWeightCommand = GetWeightCommand
        mFactor = Factor
        Dim hex As String = String.Empty
        Try
            ' Two hex digits per character, so "0D0A" becomes Chr(13) & Chr(10); an empty string
            ' gives no suffix and non-hex text throws inside the Try.
            For i As Integer = 1 To SendSuffiksHex.Length Step 2
                hex &= Chr(Convert.ToInt32(Mid$(SendSuffiksHex, i, 2), 16))
            Next
        Catch ex As Exception
            Throw New WarningException("Kommando suffiks er ikke en gyldig HEX streng")
        End Try
        mSendSuffiks = hex
        hex = String.Empty
        Try
            For i As Integer = 1 To ReceiveTerminatorHex.Length Step 2
                hex &= Chr(Convert.ToInt32(Mid$(ReceiveTerminatorHex, i, 2), 16))
            Next
        Catch ex As Exception
            Throw New WarningException("Vekt terminator er ikke en gyldig HEX streng")
        End Try
        mReceiveTerminator = hex
        mReadTimeout = ReadTimeout
        mReadRetries = ReadRetries
        ' A missing or closed port is rebuilt from the new settings; an open one is kept unless
        ' its name or baud rate differs.
        If mSerialPort Is Nothing Then
            mSerialPort = New SerialPort(mComPort, mBaudRate, mParity, mBits, mStopBits)
        Else
            If Not mSerialPort.IsOpen Then
                mSerialPort = New SerialPort(mComPort, mBaudRate, mParity, mBits, mStopBits)
            Else
                If mSerialPort.PortName <> ComPort OrElse mSerialPort.BaudRate <> BaudRate Then
                    mSerialPort.Close()
                    mSerialPort = New SerialPort(mComPort, mBaudRate, mParity, mBits, mStopBits)
                End If
            End If
        End If
        mSerialPort.Handshake = HandShake
        ' mInitMessage changes only when an open is attempted, so it keeps its earlier text if the
        ' port was already open.
        If Not mSerialPort.IsOpen Then
            Try
                mSerialPort.Open()
                mInitMessage = "OK. Port open"
            Catch ex As Exception
                'Port is in Closed, Get the Message as to why it has failed
                'Common Faliures would be  - port is in use or it dosent exist anymore.
                mInitMessage = ex.Message
            End Try
        End If
    End Sub
    Public Shared ReadOnly Property IsOpen As Boolean
        Get
            Return Not mSerialPort Is Nothing AndAlso mSerialPort.IsOpen
        End Get
    End Property
    Public Shared ReadOnly Property InitMessage As String
        Get
            Return mInitMessage
        End Get
    End Property
    Private Shared mBackGroundWorker As BackgroundWorker
    ''' <summary>
    ''' MinWeight is in reported units and reaches Read as the worker argument. The worker is built
    ''' once, so its handlers are attached only once.
    ''' </summary>
    Public Shared Sub StartRead(ByVal MinWeight As Decimal)
        If mBackGroundWorker Is Nothing Then
            mBackGroundWorker = New BackgroundWorker
            mBackGroundWorker.WorkerSupportsCancellation = True
            AddHandler mBackGroundWorker.DoWork, AddressOf Read
            AddHandler mBackGroundWorker.RunWorkerCompleted, AddressOf ReadComplete
        End If
        Dim count As Integer = 0
        ' Read checks cancellation only at the top of its loop, so a ReadLine waiting out
        ' ReadTimeout can keep it busy past ten 100 ms waits, and then no new read starts.
        Do While mBackGroundWorker.IsBusy
            If count = 10 Then
                'Has been busy for 1 second, lets give up
                Exit Sub
            End If
            'Initialize the Cancel. The reading must be stopped before we can call a new one.
            mBackGroundWorker.CancelAsync()
            Threading.Thread.Sleep(100)
            count += 1
        Loop
        mBackGroundWorker.RunWorkerAsync(MinWeight)
    End Sub
    ''' <summary>
    ''' Returns one raw line without cutting out StartPos/Length, scaling or retries, so field
    ''' positions can be checked; errors come back as their message text.
    ''' </summary>
    Public Shared Function TestRead() As String
        If Not mSerialPort Is Nothing AndAlso mSerialPort.IsOpen Then
            Try
                'Discard anything in the Buffer
                mSerialPort.DiscardInBuffer()
                mSerialPort.ReadTimeout = mReadTimeout
                mSerialPort.WriteTimeout = 500
                mSerialPort.DtrEnable = True
                'Setting  the Preffered Terminator
                If mReceiveTerminator <> String.Empty Then mSerialPort.NewLine = mReceiveTerminator
                If mGetWeightCommand <> String.Empty Then
                    mSerialPort.Write(mGetWeightCommand + mSendSuffiks)
                Else
                    'Clear the Response Prompt 
                    mSerialPort.ReadLine()
                End If
                Dim data As String = mSerialPort.ReadLine()
                Return data
            Catch ex As Exception
                Return ex.Message
            End Try
        Else
            'Weight not initialized
            Return mInitMessage
        End If
    End Function
    ''' <summary>
    ''' The target is the larger of the configured minimum and MinWeight, both in raw units. Every
    ''' outcome goes into e.Result as WeightReadEventArgs, with ValueRead False for a closed port,
    ''' exhausted retries or any other exception.
    ''' </summary>
    Private Shared Sub Read(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        Dim toread As Decimal
        Dim weight As Decimal
        Dim cls As WeightReadEventArgs
        Dim readcount As Integer
        If mSerialPort Is Nothing OrElse Not mSerialPort.IsOpen Then
            e.Result = New WeightReadEventArgs(False, 0)
            Return
        End If
        ' readcount is shared by the prompt read and all loop reads and never refills; with 2
        ' retries, the third failed line ends the read.
        readcount = mReadRetries
        toread = mMinValue
        ' e.g. MinWeight 2 with Factor 0.01 gives a raw target of 200, used when above mMinValue.
        If e.Argument / mFactor > toread Then
            toread = e.Argument / mFactor
        End If
        Try
            'Discard anything in the Buffer
            mSerialPort.DiscardInBuffer()
            mSerialPort.ReadTimeout = mReadTimeout
            mSerialPort.WriteTimeout = 500
            mSerialPort.DtrEnable = True
            Dim nfi As New System.Globalization.NumberFormatInfo
            nfi.NumberDecimalSeparator = mDecimalSeparator
            Dim data As String = String.Empty
            Dim currentweight As Decimal
            ' 0 and -1 differ, so the loop always runs at least once.
            weight = 0
            currentweight = -1
            'Setting  the Preffered Terminator
            If mReceiveTerminator <> String.Empty Then mSerialPort.NewLine = mReceiveTerminator
            Dim WriteCom As String = mGetWeightCommand + mSendSuffiks
            If mGetWeightCommand = String.Empty Then
                Try
                    'Clear the Response Prompt 
                    data = mSerialPort.ReadLine()
                Catch ex As Exception
                    If readcount = 0 Then
                        e.Result = New WeightReadEventArgs(False, 0)
                        Return
                    End If
                    readcount = readcount - 1
                End Try
            End If
            ' Runs until the latest value reaches the target and equals the previous one: with
            ' target 200 and readings 180, 205, 205, the third pass stops and reports 2.05 for
            ' Factor 0.01.
            Do While weight < toread Or weight <> currentweight
                If DirectCast(sender, BackgroundWorker).CancellationPending Then
                    e.Cancel = True
                    Return
                End If
                currentweight = weight
                'When a GetWeight command is expected,the prompt for it is sent
                If mGetWeightCommand <> String.Empty Then mSerialPort.Write(WriteCom)
                Try
                    ' A line shorter than StartPos-1+Length throws here and counts as a failed
                    ' read, like a timeout.
                    data = mSerialPort.ReadLine().Substring(mStartPos - 1, mLength)
                Catch ex As Exception
                    If readcount = 0 Then
                        e.Result = New WeightReadEventArgs(False, 0)
                        Return
                    End If
                    readcount = readcount - 1
                End Try
                ' Text that doesn't parse sets weight to 0, which restarts the stability check.
                Decimal.TryParse(data, System.Globalization.NumberStyles.Any, nfi, weight)
            Loop
            cls = New WeightReadEventArgs(True, weight * mFactor)
            e.Result = cls
        Catch ex As Exception
            cls = New WeightReadEventArgs(False, 0)
            e.Result = cls
        End Try
    End Sub
    ''' <summary>
    ''' A cancelled read leaves e.Result unset, so it is reported as ValueRead False with 0.
    ''' </summary>
    Private Shared Sub ReadComplete(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        If e.Cancelled Then
            RaiseEvent WeightRead(New WeightReadEventArgs(False, 0))
            Return
        End If
        RaiseEvent WeightRead(DirectCast(e.Result, WeightReadEventArgs))
    End Sub
    ''' <summary>
    ''' Only requests cancellation; Read sees it at its next loop pass.
    ''' </summary>
    Public Shared Sub CancelRead()
        If Not mBackGroundWorker Is Nothing Then mBackGroundWorker.CancelAsync()
    End Sub
    ''' <summary>
    ''' Cancels any running read first; does nothing when the port is missing or closed.
    ''' </summary>
    Public Shared Sub close()
        If Not mSerialPort Is Nothing AndAlso mSerialPort.IsOpen Then
            CancelRead()
            mSerialPort.Close()
        End If
    End Sub
    ''' <summary>
    ''' ValueRead False means no weight was obtained and Value is 0; otherwise Value is the stable
    ''' raw reading times Factor.
    ''' </summary>
    Public Class WeightReadEventArgs
        Private mValueRead As Boolean
        Private mValue As Decimal
        Public Sub New(ByVal ValueRead As Boolean, ByVal Value As Decimal)
            mValueRead = ValueRead
            mValue = Value
        End Sub
        Public ReadOnly Property ValueRead As Boolean
            Get
                Return mValueRead
            End Get
        End Property
        Public ReadOnly Property Value As Decimal
            Get
                Return mValue
            End Get
        End Property
    End Class
End Class
