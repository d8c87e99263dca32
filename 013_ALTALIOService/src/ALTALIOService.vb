Imports System.ServiceProcess

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class ALTALIOService
    Inherits System.ServiceProcess.ServiceBase

    Private components As System.ComponentModel.IContainer
    'Services the Net communication and status enquiry
    Dim mNets As Nets
    'Connects to the Staff and Work servers
    Dim mAltalio As Altalio

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The main entry point for the process
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    <MTAThread()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ServicesToRun = New System.ServiceProcess.ServiceBase() {New ALTALIOService}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    ''' <summary>
    ''' Required by the Service Control Manager
    ''' Do not modify with the code editor.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ServiceName = "ALTALIOService"
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                    mAltalio.Dispose()
                End If
            End If
        Finally
            ' The base Dispose runs even if disposing the components throws.
            MyBase.Dispose(disposing)
        End Try

    End Sub

    ''' <summary>
    ''' Start running the service
    ''' </summary>
    ''' <param name="args">arguments</param>
    Protected Overrides Sub OnStart(ByVal args() As String)
        If Not String.IsNullOrEmpty(My.Settings.Server) Then
            ' The connection string is replaced only when the Server setting is non-empty;
            ' otherwise CurrentDatabase keeps whatever value it already had. Opening a connection
            ' waits at most 5 seconds.
            PELLANOR.Database.CurrentDatabase = "Server=" + My.Settings.Server + ";Database=" + My.Settings.Database + ";User=" + My.Settings.DbUser + ";Password=" + My.Settings.DbPassword + ";Connection Timeout=5"
        End If
        ' This is logged whether or not Server was set, and the password is left out of the entry.
        EventLog.WriteEntry("Current config: Server:" & My.Settings.Server & " Database:" & My.Settings.Database & " SelvifenGroupId: " & My.Settings.SelvifenGroupId)
        mNets = New Nets
        'Listen to the .Net connection
        mNets.Listen()

        ' If mNets.Listen throws, this line is never reached and mAltalio stays Nothing.
        mAltalio = New Altalio
        mAltalio.Listen()

    End Sub

    ''' <summary>
    ''' Stops the service running
    ''' </summary>
    Protected Overrides Sub OnStop()
        'Finish listening to the requests
        If Not mNets Is Nothing Then
            ' The Nothing checks cover an OnStart that failed before creating a listener.
            mNets.EndListen()
        End If
        If Not mAltalio Is Nothing Then
            mAltalio.EndListen()
        End If

    End Sub

End Class
