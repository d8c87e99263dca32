' Velvero.MTMS.Pipeline: the pipe items and the generic pipe ends the MTMS server uses to pass
' commands and statistics to a loaded pipeline. With no pipeline loaded, an output has no target
' and each transfer answers NotHandled.
Namespace Global.Velvero.MTMS.Pipeline

    ''' <summary>
    ''' A named bag of values passed through a pipe; its status stays NotHandled until Response is
    ''' called.
    ''' </summary>
    Public Class PipeItem
        Implements Velvero.MTMSInterface.IPipeItem
        Private ReadOnly sName As String
        Private eStatus As Velvero.MTMSInterface.PipeStatus = Velvero.MTMSInterface.PipeStatus.NotHandled
        ''' <summary>
        ''' Keys ignore case, so "Data" and "DATA" are the same value.
        ''' </summary>
        Private ReadOnly oValues As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Keeps each name in first-added order and with its first spelling, which is what
        ''' ValueList returns, because the dictionary keeps no order.
        ''' </summary>
        Private ReadOnly arrNames As New List(Of String)
        Private sMessage As String

        Public Sub New(ByVal sName As String)
            Me.sName = sName
        End Sub
        ''' <summary>An item that names the values it expects.</summary>
        Public Sub New(ByVal sName As String, ByVal arrValueNames As String())
            Me.sName = sName
            ' Each expected name is added with a Nothing value, so ValueList already lists it,
            ' while ValueRead still returns False until a value is set.
            For Each s As String In arrValueNames
                ValueAdd(s, Nothing)
            Next
        End Sub

        Public ReadOnly Property Name() As String Implements Velvero.MTMSInterface.IPipeItem.Name
            Get
                Return sName
            End Get
        End Property
        Public ReadOnly Property Status() As Velvero.MTMSInterface.PipeStatus Implements Velvero.MTMSInterface.IPipeItem.Status
            Get
                Return eStatus
            End Get
        End Property
        Public Property Value(ByVal sValueName As String) As Object Implements Velvero.MTMSInterface.IPipeItem.Value
            Get
                Dim o As Object = Nothing
                ' A missing name gives Nothing rather than an exception.
                oValues.TryGetValue(sValueName, o)
                Return o
            End Get
            Set(ByVal v As Object)
                ValueAdd(sValueName, v)
            End Set
        End Property
        Public Property ValueBytes(ByVal sValueName As String) As Byte() Implements Velvero.MTMSInterface.IPipeItem.ValueBytes
            Get
                ' Gives Nothing when the value is missing or is not a Byte array.
                Return TryCast(Value(sValueName), Byte())
            End Get
            Set(ByVal v As Byte())
                ValueAdd(sValueName, v)
            End Set
        End Property
        Public Property ValueInteger(ByVal sValueName As String) As Integer Implements Velvero.MTMSInterface.IPipeItem.ValueInteger
            Get
                ' A missing or Nothing value becomes 0, and a numeric string such as "12" becomes
                ' 12. A value that cannot be converted throws, unlike ValueRead.
                Return CInt(Value(sValueName))
            End Get
            Set(ByVal v As Integer)
                ValueAdd(sValueName, v)
            End Set
        End Property
        Public Function ValueList() As String() Implements Velvero.MTMSInterface.IPipeItem.ValueList
            Return arrNames.ToArray
        End Function
        Public Sub ValueAdd(ByVal sValueName As String, ByVal oValue As Object) Implements Velvero.MTMSInterface.IPipeItem.ValueAdd
            ' Only the first add records the name. For example, ValueAdd("Id", 1) then
            ' ValueAdd("ID", 2) leaves ValueList as {"Id"} with the value 2.
            If Not oValues.ContainsKey(sValueName) Then arrNames.Add(sValueName)
            oValues(sValueName) = oValue
        End Sub
        Public Function ValueRead(Of T)(ByVal sValueName As String, ByRef oValue As T) As Boolean Implements Velvero.MTMSInterface.IPipeItem.ValueRead
            Dim o As Object = Nothing
            ' A missing or Nothing value returns False and leaves oValue as it was.
            If Not oValues.TryGetValue(sValueName, o) OrElse o Is Nothing Then Return False
            Try
                ' A value that cannot be converted to T gives False instead of an exception.
                oValue = CType(o, T)
                Return True
            Catch
                Return False
            End Try
        End Function
        ''' <summary>Marks the item as answered by sLongName with eStatus and returns it.</summary>
        Public Function Response(ByVal sLongName As String, ByVal eStatus As Velvero.MTMSInterface.PipeStatus, Optional ByVal sMessage As String = Nothing) As Velvero.MTMSInterface.IPipeItem Implements Velvero.MTMSInterface.IPipeItem.Response
            ' Changes this item in place rather than creating a new one. A second Response
            ' overwrites the status and the ResponseSource value.
            Me.eStatus = eStatus
            Me.sMessage = sMessage
            ValueAdd("ResponseSource", sLongName)
            Return Me
        End Function
    End Class

    ''' <summary>A pipe input whose Read and Transfer are handed to the owner's functions.</summary>
    Public Class GenericPipeInput
        Implements Velvero.MTMSInterface.IPipeInput
        Public Delegate Function ReadHandler(ByVal sItemName As String) As Velvero.MTMSInterface.IPipeItem
        Public Delegate Function TransferHandler(ByVal oItem As Velvero.MTMSInterface.IPipeItem) As Velvero.MTMSInterface.IPipeItem
        Private ReadOnly sName As String
        Private sLongName As String
        Private ReadOnly fRead As ReadHandler
        Private ReadOnly fTransfer As TransferHandler
        Public Event Disconnect() Implements Velvero.MTMSInterface.IPipeInput.Disconnect

        Public Sub New(ByVal sName As String, ByVal fRead As ReadHandler, ByVal fTransfer As TransferHandler)
            ' LongName starts equal to Name until it is set.
            Me.sName = sName : Me.sLongName = sName : Me.fRead = fRead : Me.fTransfer = fTransfer
        End Sub
        Public Sub DisconnectMe() Implements Velvero.MTMSInterface.IPipeInput.DisconnectMe
            RaiseEvent Disconnect()
        End Sub
        Public ReadOnly Property Name() As String Implements Velvero.MTMSInterface.IPipeInput.Name
            Get
                Return sName
            End Get
        End Property
        Public Property LongName() As String Implements Velvero.MTMSInterface.IPipeInput.LongName
            Get
                Return sLongName
            End Get
            Set(ByVal value As String)
                sLongName = value
            End Set
        End Property
        Public Function Read(ByVal sItemName As String) As Velvero.MTMSInterface.IPipeItem Implements Velvero.MTMSInterface.IPipeInput.Read
            ' Everything the input does is in the owner's handlers; this class only forwards the
            ' calls to them.
            Return fRead(sItemName)
        End Function
        Public Function Transfer(ByVal oItem As Velvero.MTMSInterface.IPipeItem) As Velvero.MTMSInterface.IPipeItem Implements Velvero.MTMSInterface.IPipeInput.Transfer
            Return fTransfer(oItem)
        End Function
        Public Function Write(ByVal oItem As Velvero.MTMSInterface.IPipeItem) As Boolean Implements Velvero.MTMSInterface.IPipeInput.Write
            Dim o As Velvero.MTMSInterface.IPipeItem = fTransfer(oItem)
            ' True only when the handler returns an item whose status is above 0, that is OK or
            ' TransferSuccess. NotHandled, any error code, or a Nothing result gives False.
            Return o IsNot Nothing AndAlso o.Status > 0
        End Function
    End Class

    ''' <summary>A pipe output: passes items on to its target, if it has one.</summary>
    Public Class GenericPipeOutput
        Implements Velvero.MTMSInterface.IPipeOutput
        Private ReadOnly sName As String
        Private oTarget As Velvero.MTMSInterface.IPipeInput

        Public Sub New(ByVal sName As String)
            Me.sName = sName
        End Sub
        Public Property Target() As Velvero.MTMSInterface.IPipeInput Implements Velvero.MTMSInterface.IPipeOutput.Target
            Get
                Return oTarget
            End Get
            Set(ByVal value As Velvero.MTMSInterface.IPipeInput)
                oTarget = value
            End Set
        End Property
        Public Function Transfer(ByVal oItem As Velvero.MTMSInterface.IPipeItem) As Velvero.MTMSInterface.IPipeItem
            ' With no target, the same item is returned, marked NotHandled with this output's name
            ' as its ResponseSource.
            If oTarget Is Nothing Then Return oItem.Response(sName, Velvero.MTMSInterface.PipeStatus.NotHandled)
            ' The target's result is returned as it is, whatever its status.
            Return oTarget.Transfer(oItem)
        End Function
    End Class
End Namespace
