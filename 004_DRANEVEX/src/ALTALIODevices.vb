' Contains the webshop data holders and a shared serial-port scale reader. WebShopQueue loads
' every row of the webshopqueue table into a list, while the template and status classes are
' fixed-value result carriers. CreditApplicant pairs a webshop customer with a local Customer and
' marks itself as a Custom match when the linked customer's ID changes. Weight keeps one port and
' its settings in shared fields: Init must run first, StartRead then polls the scale on a
' BackgroundWorker until a stable reading reaches the threshold, and ReadComplete reports the
' outcome through the WeightRead event.
Imports PELLANOR
Imports System.IO.Ports
Imports Microsoft.PointOfService
Imports System.ComponentModel
Imports System.Text

''' <summary>
''' Represents one entry of the webshop queue table, as returned by GetWebshopQueue.
''' </summary>
Public Class WebShopQueue
    Property ObjectType As WebShop.ObjectType
    Property ID As Integer
    Property Message As String
    Property RetryTime As DateTime?
    Property Info As String

    Sub New(ot As WebShop.ObjectType, id As Integer, message As String, retryTime As DateTime?, info As String)
        Me.ObjectType = ot
        Me.ID = id
        Me.Message = message
        Me.RetryTime = retryTime
        Me.Info = info
    End Sub

    ''' <summary>
    ''' Each call opens its own connection and returns an empty list when the table has no rows. The
    ''' SQL isnull calls keep GetString from meeting NULL in the message and info columns.
    ''' </summary>
    Shared Function GetWebshopQueue() As List(Of WebShopQueue)
        Dim result As New List(Of WebShopQueue)
        Using SqlCon As New SqlClient.SqlConnection(PELLANOR.Database.CurrentDatabase)
            Using SqlCmd As SqlClient.SqlCommand = SqlCon.CreateCommand
                SqlCmd.CommandText = "Select ot, oid, isnull(returnmessage,''), retrytime, isnull(info,'') from webshopqueue"
                SqlCon.Open()
                Using SqlReader As SqlClient.SqlDataReader = SqlCmd.ExecuteReader
                    If SqlReader.HasRows Then
                        While (SqlReader.Read)
                            result.Add(New WebShopQueue(SqlReader.GetInt32(0), SqlReader.GetInt32(1), SqlReader.GetString(2), If(SqlReader.IsDBNull(3), Nothing, SqlReader.GetDateTime(3)), SqlReader.GetString(4)))
                        End While
                    End If
                End Using
            End Using
        End Using
        Return result
    End Function

End Class
''' <summary>
''' Immutable: all values are fixed by the constructor.
''' </summary>
Public Class WebshopEmailTemplate
    Private mHeader As String
    Private mMessage As String
    Private mFooter As String
    Private mOperationResult As Integer

    Public Sub New(ByVal header As String, ByVal message As String, ByVal footer As String, ByVal operationResult As Integer)
        mHeader = header
        mMessage = message
        mFooter = footer
        mOperationResult = operationResult
    End Sub

    Public ReadOnly Property Header() As String
        Get
            Return mHeader
        End Get
    End Property

    Public ReadOnly Property Footer() As String
        Get
            Return mFooter
        End Get
    End Property

    Public ReadOnly Property Message() As String
        Get
            Return mMessage
        End Get
    End Property

    Public ReadOnly Property OperationResult As Integer
        Get
            Return mOperationResult
        End Get
    End Property
End Class

''' <summary>
''' Immutable result holder; Orders and creditApplicants return their integer counts boxed as
''' Object.
''' </summary>
Public Class WebShopStatus
    Private mCreditApplicants As Integer
    Private mOnlineCustomers As Integer
    Private mOrders As Integer
    Private mMessage As String
    Private mOperationResult As Integer

    Public Sub New(ByVal creditApplicants As Integer, ByVal onlineCustomers As Integer, ByVal orders As Integer, ByVal message As String, ByVal operationResult As Integer)
        mCreditApplicants = creditApplicants
        mOnlineCustomers = onlineCustomers
        mOrders = orders
        mMessage = message
        mOperationResult = operationResult
    End Sub

    ReadOnly Property Orders As Object
        Get
            Return mOrders
        End Get
    End Property

    ReadOnly Property creditApplicants As Object
        Get
            Return mCreditApplicants
        End Get
    End Property

    Public ReadOnly Property Message() As String
        Get
            Return mMessage
        End Get
    End Property

    Public ReadOnly Property OperationResult As Integer
        Get
            Return mOperationResult
        End Get
    End Property
End Class

Public Class CreditApplicant
    Inherits ObjectBase

    Private _WebShopCustomer As no.obsatia.webshop.customer
    Private mMatch As CustomerMatchEnum
    Private mCreditApproved As Boolean
    Private mWelcomeMessage As String
    Private mCustomer As Customer

    Public Sub New(ByVal WebShopCustomer As no.obsatia.webshop.customer)
        Me.WebShopCustomer = WebShopCustomer
    End Sub

    ''' <summary>
    ''' Building from a local customer supplies an empty webshop customer, so WebShopCustomer is not
    ''' Nothing on this path. The IdChanged handler is attached only when the Customer getter
    ''' creates the instance, not for a customer passed here.
    ''' </summary>
    Public Sub New(ByVal Customer As Customer)
        mCustomer = Customer
        Me.WebShopCustomer = New no.obsatia.webshop.customer
    End Sub

    <ALTALIOAttribute(PropertyType.Link, "", 150, "Webshopkunde", True)>
    Public Property WebShopCustomer As DRANEVEX.no.obsatia.webshop.customer
        Get
            Return _WebShopCustomer
        End Get
        Set(value As DRANEVEX.no.obsatia.webshop.customer)
            _WebShopCustomer = value
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Text, "", 150, "Kreditverdig")>
    Public Property CreditApproved() As Boolean
        Get
            Return mCreditApproved
        End Get
        Set(value As Boolean)
            If ChangeProperty(mCreditApproved, value) Then
                OnPropertyChange("CreditApproved")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Text, "", 150, "Velkomstmelding")>
    Public Property WelcomeMessage() As String
        Get
            Return mWelcomeMessage
        End Get
        Set(ByVal value As String)
            If ChangeProperty(mWelcomeMessage, value) Then
                OnPropertyChange("WelcomeMessage")
            End If
        End Set
    End Property

    <ALTALIOAttribute(PropertyType.Link, "", 150, "Kunde")>
    Public ReadOnly Property Customer As Customer
        Get
            ' Lazily creates an empty Customer and subscribes to its IdChanged, so choosing a
            ' different customer later runs LinkedIdChanged.
            If mCustomer Is Nothing Then
                mCustomer = New Customer
                AddHandler mCustomer.IdChanged, AddressOf LinkedIdChanged
            End If
            Return mCustomer
        End Get
    End Property

    <ALTALIOAttribute(PropertyType.Text, "", 150, "Match")>
    Public ReadOnly Property Match() As CustomerMatchEnum
        Get
            Return mMatch
        End Get
    End Property

    ''' <summary>
    ''' Match is read-only to bindings, so this is the way to set it, and it notifies only when the
    ''' value actually changes.
    ''' </summary>
    Public Sub SetMatch(ByVal value As CustomerMatchEnum)
        If ChangeProperty(mMatch, value) Then
            OnPropertyChange("Match")
        End If
    End Sub

    ''' <summary>
    ''' Any change of the linked customer's ID turns the match into Custom, marks the applicant
    ''' changed and dirty, and refreshes all bound properties.
    ''' </summary>
    Protected Sub LinkedIdChanged(sender As Object, e As IdChangedEventArgs)
        SetMatch(CustomerMatchEnum.Custom)
        SetIsChanged(True)
        SetObjectState(IObjectBase.ObjectStateEnum.Dirty)
        OnPropertyChange(String.Empty)
    End Sub

    Protected Overrides Sub ClearMe()

    End Sub

    Protected Overrides Sub DeleteMe()

    End Sub

    Protected Overrides Function FetchMe(ByRef SqlReader As System.Data.SqlClient.SqlDataReader, ByVal filter As String, ByVal closeReader As Boolean) As Boolean

    End Function

    Protected Overrides Sub InitMe()

    End Sub

    Protected Overrides Sub SaveMe()

    End Sub
End Class

''' <summary>
''' All state is shared, so one scale connection serves the whole process.
''' </summary>
Public Class Weight

    Public Class WeightReadEventArgs
        Private mValueRead As Boolean
        Private mValue As Decimal

        Public Sub New(ByVal ValueRead As Boolean, ByVal Value As Decimal)
            mValueRead = ValueRead
            mValue = Value
        End Sub

        Public ReadOnly Property ValueRead() As Boolean
            Get
                Return mValueRead
            End Get
        End Property

        Public ReadOnly Property Value() As Decimal
            Get
                Return mValue
            End Get
        End Property
    End Class
    Delegate Sub WeightReadEventHandler(ByVal e As WeightReadEventArgs)

    ''' <summary>
    ''' The suffix and terminator hold characters decoded from the hex strings given to Init.
    ''' </summary>
    Private Shared mSendSuffiks As String
    Private Shared mReceiveTerminator As String
    Private Shared mReadTimeout As Integer
    Private Shared mReadRetries As Integer
    ''' <summary>
    ''' Raw scale readings are multiplied by mFactor on output, and thresholds are divided by it so
    ''' comparisons happen in raw units.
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
    Private Shared mStartPos As Integer
    Private Shared mLength As Integer
    Private Shared mDecimalSeparator As Char 'Desimaltegn, punktum eller komma kan være
    Private Shared mGetWeightCommand As String 'Skal det sendes noe kommando, forskjellig fra terminator
    Public Shared Event WeightRead As WeightReadEventHandler
    Private Shared mBackGroundWorker As BackgroundWorker

    Public Shared Sub Init(ComPort As String, BaudRate As Integer, Parity As Parity, Bits As Integer, StopBits As StopBits, HandShake As Handshake, MinValue As Decimal, StartPos As Integer, Length As Integer, DecimalSeparator As Char, GetWeightCommand As String, Factor As Decimal, SendSuffiksHex As String, ReceiveTerminatorHex As String, ReadTimeout As Integer, ReadRetries As Integer)
        mComPort = ComPort
        mBaudRate = BaudRate
        mParity = Parity
        mBits = Bits
        mStopBits = StopBits
        mHandShake = HandShake
        ' For example, MinValue 100 with Factor 1000 stores 0.1 raw units; a Factor of 0 leaves
        ' the threshold unscaled.
        If Not Factor = 0 Then
            mMinValue = MinValue / Factor
        Else
            mMinValue = MinValue
        End If
        mStartPos = StartPos
        mLength = Length
        mDecimalSeparator = DecimalSeparator
        mGetWeightCommand = GetWeightCommand
        mFactor = Factor

        Dim str As String = String.Empty

        Try

            ' Each two-digit hex pair becomes one character, so "4142" yields "AB". An invalid
            ' pair makes Convert throw, which surfaces as the WarningException.
            For i As Integer = 1 To SendSuffiksHex.Length Step 2
                str += Chr(Convert.ToInt32(Mid(SendSuffiksHex, i, 2), 16))
            Next
        Catch ex As Exception
            Throw New WarningException("Kommando suffiks er ikke en gyldig HEX streng")
        End Try
        mSendSuffiks = str

        str = String.Empty
        Try

            For i As Integer = 1 To ReceiveTerminatorHex.Length Step 2
                str += Chr(Convert.ToInt32(Mid(ReceiveTerminatorHex, i, 2), 16))
            Next
        Catch ex As Exception
            Throw New WarningException("Vekt terminator er ikke en gyldig HEX streng")
        End Try
        mReceiveTerminator = str

        mReadTimeout = ReadTimeout
        mReadRetries = ReadRetries

        ' An open port is reused when its name and baud rate match, even if parity, data bits or
        ' stop bits differ. A closed port is always replaced with a new one.
        If mSerialPort Is Nothing Then
            mSerialPort = New SerialPort(mComPort, mBaudRate, mParity, mBits, mStopBits)
        Else
            If mSerialPort.IsOpen Then

                If mSerialPort.PortName <> ComPort OrElse mSerialPort.BaudRate <> BaudRate Then
                    mSerialPort.Close()
                    mSerialPort = New SerialPort(mComPort, mBaudRate, mParity, mBits, mStopBits)
                End If
            Else
                mSerialPort = New SerialPort(mComPort, mBaudRate, mParity, mBits, mStopBits)
            End If
        End If

        ' Handshake is applied on every call, including to a reused port.
        mSerialPort.Handshake = HandShake

        ' An open failure is not thrown; its message is kept in InitMessage and IsOpen stays
        ' False.
        If Not mSerialPort.IsOpen Then
            Try
                mSerialPort.Open()
                mInitMessage = "OK. Port open"
            Catch ex As Exception
                mInitMessage = ex.Message
            End Try
        End If
    End Sub

    Public Shared ReadOnly Property IsOpen() As Boolean
        Get
            Return Not mSerialPort Is Nothing AndAlso mSerialPort.IsOpen
        End Get
    End Property

    Public Shared ReadOnly Property InitMessage() As String
        Get
            Return mInitMessage
        End Get
    End Property

    ''' <summary>
    ''' The worker is created once and reused. BackgroundWorker throws if RunWorkerAsync is called
    ''' while a previous read is still running. MinWeight is in scaled units.
    ''' </summary>
    Public Shared Sub StartRead(ByVal MinWeight As Decimal)
        If mBackGroundWorker Is Nothing Then
            mBackGroundWorker = New BackgroundWorker
            mBackGroundWorker.WorkerSupportsCancellation = True
            AddHandler mBackGroundWorker.DoWork, AddressOf Read
            AddHandler mBackGroundWorker.RunWorkerCompleted, AddressOf ReadComplete
        End If

        mBackGroundWorker.RunWorkerAsync(MinWeight)
    End Sub

    ''' <summary>
    ''' Performs one synchronous read and returns the raw line without substring or parsing, or the
    ''' exception text. When the port is not open, it returns InitMessage.
    ''' </summary>
    Public Shared Function TestRead() As String
        If Not mSerialPort Is Nothing AndAlso mSerialPort.IsOpen Then
            Try
                mSerialPort.DiscardInBuffer()
                mSerialPort.ReadTimeout = mReadTimeout
                mSerialPort.WriteTimeout = 500
                mSerialPort.DtrEnable = True
                If mReceiveTerminator <> "" Then
                    mSerialPort.NewLine = mReceiveTerminator
                End If
                If mGetWeightCommand <> String.Empty Then
                    mSerialPort.Write(mGetWeightCommand & mSendSuffiks)
                Else
                    ' With no command the scale streams data, so a possibly partial first line is
                    ' discarded.
                    mSerialPort.ReadLine()
                End If
                Return mSerialPort.ReadLine()
            Catch ex As Exception
                Return ex.Message
            End Try
        Else
            Return mInitMessage
        End If
    End Function

    Private Shared Sub Read(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        If Not mSerialPort Is Nothing AndAlso mSerialPort.IsOpen Then
            Dim readRetries As Integer = mReadRetries
            Dim MinWeight As Decimal = mMinValue
            ' The threshold is the larger of the configured minimum and the requested one. For
            ' example, Factor 1000 with argument 500 gives 0.5, which beats a stored 0.1.
            If e.Argument / mFactor > MinWeight Then
                MinWeight = e.Argument / mFactor
            End If

            Try
                mSerialPort.DiscardInBuffer()
                mSerialPort.ReadTimeout = mReadTimeout
                mSerialPort.WriteTimeout = 500
                mSerialPort.DtrEnable = True
                Dim __info As New Globalization.NumberFormatInfo
                __info.NumberDecimalSeparator = mDecimalSeparator
                Dim weight = 0D
                ' Starting oldWeight at -1 forces the loop to run. It ends only once a reading is
                ' at least MinWeight and equal to the previous reading: readings 0.3, 0.52, 0.52
                ' with minimum 0.5 stop after the third.
                Dim oldWeight As Decimal = -1
                Dim returnValue As String = String.Empty

                If mReceiveTerminator <> "" Then
                    mSerialPort.NewLine = mReceiveTerminator
                End If

                Dim sendString As String = mGetWeightCommand & mSendSuffiks

                ' A failed initial read uses up one retry from the same budget as the polling
                ' loop.
                If mGetWeightCommand = String.Empty Then
                    Try
                        returnValue = mSerialPort.ReadLine
                    Catch ex As Exception
                        If readRetries = 0 Then
                            e.Result = New WeightReadEventArgs(False, 0)
                            Exit Sub
                        Else
                            readRetries -= 1
                        End If
                    End Try

                End If

                While (weight < MinWeight) Or (weight <> oldWeight)
                    ' Cancellation is checked once per iteration, so a blocked ReadLine can delay
                    ' it by up to ReadTimeout.
                    If CType(sender, BackgroundWorker).CancellationPending Then
                        e.Cancel = True
                        Exit Sub
                    Else
                        oldWeight = weight
                        If mGetWeightCommand <> String.Empty Then
                            mSerialPort.Write(sendString)
                        End If
                        Try
                            ' StartPos is 1-based: StartPos 3 with Length 6 takes characters 3 to
                            ' 8 of the line. A line that is too short throws and counts as a
                            ' retry.
                            returnValue = mSerialPort.ReadLine().Substring(mStartPos - 1, mLength)
                        Catch ex As Exception
                            If readRetries = 0 Then
                                e.Result = New WeightReadEventArgs(False, 0)
                                Exit Sub
                            Else
                                readRetries -= 1
                            End If
                        End Try
                        ' TryParse sets weight to 0 on failure, so an unparseable field counts as
                        ' a zero reading. After a caught read error, the previous returnValue is
                        ' parsed again.
                        Decimal.TryParse(returnValue, Globalization.NumberStyles.Any, __info, weight)
                    End If
                End While
                ' The reading is multiplied by mFactor to convert it back to scaled units.
                e.Result = New WeightReadEventArgs(True, weight * mFactor)
            Catch ex As Exception
                e.Result = New WeightReadEventArgs(False, 0)
            End Try
        Else
            e.Result = New WeightReadEventArgs(False, 0)
        End If
    End Sub

    Private Shared Sub ReadComplete(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        ' Reading Result from a cancelled worker throws, so cancellation is reported as a failed
        ' read instead.
        If e.Cancelled Then
            RaiseEvent WeightRead(New WeightReadEventArgs(False, 0))
        Else
            RaiseEvent WeightRead(e.Result)
        End If
    End Sub

    ''' <summary>
    ''' Only requests cancellation; Read stops at its next loop check.
    ''' </summary>
    Public Shared Sub CancelRead()
        If Not mBackGroundWorker Is Nothing Then
            mBackGroundWorker.CancelAsync()
        End If
    End Sub


    ''' <summary>
    ''' Any running read is cancelled before the port is closed; nothing happens when the port is
    ''' already closed or was never created.
    ''' </summary>
    Public Shared Sub close()
        If Not mSerialPort Is Nothing AndAlso mSerialPort.IsOpen Then
            CancelRead()
            mSerialPort.Close()
        End If
    End Sub

End Class
