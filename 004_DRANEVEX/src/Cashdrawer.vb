' Manages one cash drawer through POS for .NET in shared state and tracks whether it is closed
' with a manual-reset wait handle. Init sets up the device and creates the handle, and the status
' event and OpenDrawer keep the handle in step with the drawer. A flag set by OpenDrawer tells the
' status handler which openings came from the till. Only openings not started by OpenDrawer are
' logged and raise Opened.
Imports Microsoft.PointOfService

Public Class CashDrawer
    Public Shared InitMessage As String
    Private Shared WithEvents mCd As Microsoft.PointOfService.CashDrawer
    Private Shared mDrawerClosedWaitHandle As System.Threading.EventWaitHandle
    Private Shared mManualOpen As Boolean

    ''' <summary>
    ''' Returns False if the drawer is already active. Tries the named drawer first and then any
    ''' drawer entry. Each failure sets InitMessage, and failures after Open also close and clear
    ''' mCd.
    ''' </summary>
    Public Shared Function Init() As Boolean
        If IsActive Then
            Return False
        End If

        Dim explorer As PosExplorer
        Dim devInfo As DeviceInfo
        Try
            explorer = New PosExplorer
        Catch ex As Exception
            InitMessage = "Kunne ikke åpne Pos for .Net - Last ned Pos.net v.1.14 runtime"
            Return False
        End Try
        explorer.Refresh()
        Try
            devInfo = explorer.GetDevice("CashDrawer", "Galderel")
        Catch ex As Exception
            InitMessage = ex.Message
            Return False
        End Try
        If devInfo Is Nothing Then
            Try
                devInfo = explorer.GetDevice("CashDrawer")
            Catch ex As Exception
                InitMessage = ex.Message
                Return False
            End Try
        End If
        If devInfo Is Nothing Then
            InitMessage = "Fant ingen oppføringer for kasseskuff i registeret. Er OPOS driver fra leverandør installert?"
            Return False
        End If
        Try
            mCd = CType(explorer.CreateInstance(devInfo), Microsoft.PointOfService.CashDrawer)
        Catch ex As Exception
            InitMessage = "Kunne ikke koble til kasseskuff DLL fra leverandør" & vbCrLf & "(" & ex.Message & ")"
            Return False
        End Try
        Try
            mCd.Open()
        Catch ex As Exception
            InitMessage = "Kunne ikke åpne kasseskuffen" & vbCrLf & "(" & ex.Message & ")"
            Try
                mCd.Close()
            Catch
            End Try
            mCd = Nothing
            Return False
        End Try
        Try
            mCd.Claim(1000)
        Catch ex As Exception
            Try
                mCd.Close()
            Catch
            End Try
            mCd = Nothing
            InitMessage = "Fikk ikke eksklusiv tilgang til kasseskuffen" & vbCrLf & "(" & ex.Message & ")"
            Return False
        End Try
        Threading.Thread.Sleep(500)

        Try
            mCd.DeviceEnabled = True
        Catch ex As Exception
            Try
                mCd.Close()
            Catch
            End Try
            mCd = Nothing
            InitMessage = "kunne ikke aktivere kasseskuffen" & vbCrLf & "(" & ex.Message & ")"
            Return False
        End Try

        Try
            ' Created once and signalled if the drawer starts closed. Deactivate disposes it, so
            ' the next Init makes a fresh one.
            If mDrawerClosedWaitHandle Is Nothing Then mDrawerClosedWaitHandle = New System.Threading.EventWaitHandle(Not IsOpen, Threading.EventResetMode.ManualReset)
        Catch ex As Exception
            InitMessage = "Kunne ikke lage Waithandle for kasseskuff lukking" & vbCrLf & "(" & ex.Message & ")"
            Try
                mCd.Close()
            Catch
            End Try
            mCd = Nothing
            Return False
        End Try

        Return True
    End Function

    Public Shared Sub Deactivate()
        If mCd IsNot Nothing Then
            mCd.Close()
            mCd = Nothing
        End If
        If mDrawerClosedWaitHandle IsNot Nothing Then
            mDrawerClosedWaitHandle.Dispose()
            mDrawerClosedWaitHandle = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Runs on every status update. An opening not started by OpenDrawer is logged and raises
    ''' Opened on a new thread, so handlers do not run on this handler's thread. The flag is then
    ''' cleared, so it covers only one update.
    ''' </summary>
    Private Shared Sub mCd_StatusUpdateEvent(ByVal sender As Object, ByVal e As StatusUpdateEventArgs) Handles mCd.StatusUpdateEvent
        If IsOpen Then
            If Not mManualOpen Then
                Log.WriteLog(LogTypeEnum.CashDrawerOpenedByKey, My.Computer.Name, My.User.Name, 0, 0, String.Empty, 0, 0, String.Empty, 0D, SelviFenGroup.MachineDtg.ID, True, Nothing)
                Dim t As New System.Threading.Thread(Sub()
                                                         RaiseEvent Opened()
                                                     End Sub)
                t.Start()
            End If
            mDrawerClosedWaitHandle.Reset()
        Else
            mDrawerClosedWaitHandle.Set()
        End If
        mManualOpen = False
    End Sub

    ''' <summary>
    ''' The flag is set before the call, so the status update it triggers is not treated as a key
    ''' opening. It is cleared again if the call fails.
    ''' </summary>
    Public Shared Function OpenDrawer() As Boolean
        If mCd IsNot Nothing Then
            Try
                mManualOpen = True
                mCd.OpenDrawer()
                ' Resetting here makes WaitForDrawerClose block even before the open status update
                ' arrives.
                mDrawerClosedWaitHandle.Reset()
            Catch ex As Exception
                mManualOpen = False
                Return False
            End Try
            Return True
        Else
            Return False
        End If
    End Function

    Public Shared Event Opened()

    ''' <summary>
    ''' Blocks until a closed status update sets the handle, waking every 500 ms. Returns at once
    ''' when the drawer is inactive.
    ''' </summary>
    Public Shared Sub WaitForDrawerClose()
        If mCd IsNot Nothing Then
            Do While Not mDrawerClosedWaitHandle.WaitOne(500, False)
            Loop
            mManualOpen = False
        End If
    End Sub

    Public Shared ReadOnly Property IsActive As Boolean
        Get
            Return (mCd IsNot Nothing)
        End Get
    End Property

    Public Shared ReadOnly Property IsOpen As Boolean
        Get
            If mCd IsNot Nothing Then
                Return mCd.DrawerOpened
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the device's CapStatus, which says whether it can report open or closed state.
    ''' Returns False when the drawer is inactive.
    ''' </summary>
    Public Shared ReadOnly Property ReportsOpenClosedState As Boolean
        Get
            If mCd IsNot Nothing Then
                Return mCd.CapStatus
            Else
                Return False
            End If
        End Get
    End Property

End Class
