' Velvero.MTMSInterface: the plain classes behind the interfaces (commands, responses, statistics,
' settings and scheduler jobs), with only the members the server and the applications use.

Public Class MTMSCommand
    Implements IMTMSCommand
    Private iCommand As Integer
    Private arrData As Byte()

    Public Sub New(ByVal iCommand As Integer)
        Me.New(iCommand, New Byte() {})
    End Sub
    Public Sub New(ByVal iCommand As Integer, ByVal arrData As Byte())
        Me.iCommand = iCommand
        Me.arrData = If(arrData, New Byte() {})
    End Sub
    ''' <summary>An Integer value travels as its 4 bytes (big-endian), a String as its characters.</summary>
    Public Sub New(ByVal iCommand As Integer, ByVal iValue As Integer)
        Me.New(iCommand, New Byte() {CByte((iValue >> 24) And &HFF), CByte((iValue >> 16) And &HFF), CByte((iValue >> 8) And &HFF), CByte(iValue And &HFF)})
    End Sub
    Public Sub New(ByVal iCommand As Integer, ByVal sValue As String)
        Me.New(iCommand, System.Text.Encoding.Default.GetBytes(If(sValue, "")))
    End Sub

    Public Property Command() As Integer Implements IMTMSCommand.Command
        Get
            Return iCommand
        End Get
        Set(ByVal value As Integer)
            iCommand = value
        End Set
    End Property
    Public Property Data() As Byte() Implements IMTMSCommand.Data
        Get
            Return arrData
        End Get
        Set(ByVal value As Byte())
            arrData = If(value, New Byte() {})
        End Set
    End Property
End Class

Public Class MTMSResponse
    Implements IMTMSResponse
    Private eStatus As MTMSStatus
    Private arrData As Byte()

    Public Sub New(ByVal eStatus As MTMSStatus)
        Me.New(eStatus, New Byte() {})
    End Sub
    Public Sub New(ByVal eStatus As MTMSStatus, ByVal arrData As Byte())
        Me.eStatus = eStatus
        Me.arrData = If(arrData, New Byte() {})
    End Sub
    Public Sub New(ByVal eStatus As MTMSStatus, ByVal sData As String)
        Me.New(eStatus, System.Text.Encoding.Default.GetBytes(If(sData, "")))
    End Sub

    Public Property Status() As MTMSStatus Implements IMTMSResponse.Status
        Get
            Return eStatus
        End Get
        Set(ByVal value As MTMSStatus)
            eStatus = value
        End Set
    End Property
    Public Property Data() As Byte() Implements IMTMSResponse.Data
        Get
            Return arrData
        End Get
        Set(ByVal value As Byte())
            arrData = If(value, New Byte() {})
        End Set
    End Property
    Public ReadOnly Property StatusName() As String Implements IMTMSResponse.StatusName
        Get
            Return [Enum].GetName(GetType(MTMSStatus), eStatus)
        End Get
    End Property

    ' A new response each time: callers may change what they get.
    Public Shared ReadOnly Property Status_OK() As IMTMSResponse
        Get
            Return New MTMSResponse(MTMSStatus.OK)
        End Get
    End Property
    Public Shared ReadOnly Property Status_FAILED() As IMTMSResponse
        Get
            Return New MTMSResponse(MTMSStatus.FAILED)
        End Get
    End Property
    Public Shared ReadOnly Property Status_NotOK() As IMTMSResponse
        Get
            Return New MTMSResponse(MTMSStatus.NotOK)
        End Get
    End Property
    Public Shared ReadOnly Property Status_UnknownCommand() As IMTMSResponse
        Get
            Return New MTMSResponse(MTMSStatus.UnknownCommand)
        End Get
    End Property
    Public Shared ReadOnly Property Status_InvalidParameter() As IMTMSResponse
        Get
            Return New MTMSResponse(MTMSStatus.InvalidParameter)
        End Get
    End Property
    Public Shared ReadOnly Property Status_NotAvailable() As IMTMSResponse
        Get
            Return New MTMSResponse(MTMSStatus.NotAvailable)
        End Get
    End Property
    Public Shared ReadOnly Property Status_ApplicationNotFound() As IMTMSResponse
        Get
            Return New MTMSResponse(MTMSStatus.ApplicationNotFound)
        End Get
    End Property
End Class

''' <summary>
''' A bag of counters: the derived class declares its counters as fields; StatString lists them
''' one a line ("Prefix.Name = value") and Clear sets them back to zero.
''' </summary>
Public MustInherit Class StatBagBase
    Implements IStatBag

    Private Function Fields() As System.Reflection.FieldInfo()
        Return Me.GetType().GetFields(System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.NonPublic)
    End Function

    Public Function StatString(Optional ByVal sPrefix As String = "") As String Implements IStatBag.StatString
        Dim sb As New System.Text.StringBuilder
        For Each f As System.Reflection.FieldInfo In Fields()
            sb.Append(sPrefix & f.Name & " = " & Convert.ToString(f.GetValue(Me)) & vbCrLf)
        Next
        Return sb.ToString
    End Function

    Public Sub Clear() Implements IStatBag.Clear
        For Each f As System.Reflection.FieldInfo In Fields()
            If f.FieldType.IsValueType AndAlso Not f.IsInitOnly Then f.SetValue(Me, Activator.CreateInstance(f.FieldType))
        Next
    End Sub
End Class

''' <summary>
''' Settings held as the fields of the derived class: List, Read and Write reach them by name
''' (case-insensitive), converting the written value to the field's type.
''' </summary>
Public MustInherit Class SettingBase

    Private Function Field(ByVal sName As String) As System.Reflection.FieldInfo
        For Each f As System.Reflection.FieldInfo In Me.GetType().GetFields(System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.NonPublic)
            If String.Compare(f.Name, sName, True) = 0 Then Return f
        Next
        Return Nothing
    End Function

    Public Function List() As String()
        Dim arr As New List(Of String)
        For Each f As System.Reflection.FieldInfo In Me.GetType().GetFields(System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.NonPublic)
            arr.Add(f.Name)
        Next
        Return arr.ToArray
    End Function

    Public Function Read(ByVal sSetting As String) As Object
        Dim f As System.Reflection.FieldInfo = Field(sSetting)
        If f Is Nothing Then Return Nothing
        Return f.GetValue(Me)
    End Function

    Public Function Write(ByVal sSetting As String, ByVal oValue As Object) As Boolean
        Dim f As System.Reflection.FieldInfo = Field(sSetting)
        If f Is Nothing OrElse f.IsInitOnly Then Return False
        If oValue Is Nothing OrElse f.FieldType.IsInstanceOfType(oValue) Then
            f.SetValue(Me, oValue)
        ElseIf f.FieldType.IsEnum Then
            f.SetValue(Me, [Enum].Parse(f.FieldType, CStr(oValue), True))
        ElseIf f.FieldType Is GetType(Date) Then
            f.SetValue(Me, CDate(oValue))
        Else
            f.SetValue(Me, Convert.ChangeType(oValue, f.FieldType, Globalization.CultureInfo.InvariantCulture))
        End If
        Return True
    End Function

    ''' <summary>
    ''' Writes each &lt;Setting Setting="name" Value="value"/&gt; below the node into the settings.
    ''' </summary>
    Public Shared Function ReadXMLTo(ByVal oNodeSettings As System.Xml.XmlNode, ByVal oSettings As ISettings) As Boolean
        If oNodeSettings Is Nothing Then Return False
        Dim bOK As Boolean = True
        For Each oNode As System.Xml.XmlNode In oNodeSettings.ChildNodes
            If LCase(oNode.Name) <> "setting" OrElse oNode.Attributes("Setting") Is Nothing OrElse oNode.Attributes("Value") Is Nothing Then Continue For
            If Not oSettings.Write(oNode.Attributes("Setting").Value, CObj(oNode.Attributes("Value").Value)) Then bOK = False
        Next
        Return bOK
    End Function
End Class

Public Class SchedulerJob
    Implements ISchedulerJob
    Private ReadOnly oClient As ISchedulerClient
    Private iJobID As Integer
    Private dExecution As Date
    Private iState As Integer
    Private oData As Object

    Public Sub New(ByVal oClient As ISchedulerClient, ByVal iJobID As Integer, ByVal dExecution As Date, ByVal oData As Object)
        Me.oClient = oClient : Me.iJobID = iJobID : Me.dExecution = dExecution : Me.oData = oData
    End Sub

    Public ReadOnly Property Client() As ISchedulerClient Implements ISchedulerJob.Client
        Get
            Return oClient
        End Get
    End Property
    Public Property JobID() As Integer Implements ISchedulerJob.JobID
        Get
            Return iJobID
        End Get
        Set(ByVal value As Integer)
            iJobID = value
        End Set
    End Property
    Public Property ExcutionDateTime() As Date Implements ISchedulerJob.ExcutionDateTime
        Get
            Return dExecution
        End Get
        Set(ByVal value As Date)
            dExecution = value
        End Set
    End Property
    Public Property State() As Integer Implements ISchedulerJob.State
        Get
            Return iState
        End Get
        Set(ByVal value As Integer)
            iState = value
        End Set
    End Property
    Public Property Data() As Object Implements ISchedulerJob.Data
        Get
            Return oData
        End Get
        Set(ByVal value As Object)
            oData = value
        End Set
    End Property
    ''' <summary>Hands the job to its client.</summary>
    Public Function Execute() As Boolean Implements ISchedulerJob.Execute
        Return oClient.ExecuteJob(Me)
    End Function
End Class
