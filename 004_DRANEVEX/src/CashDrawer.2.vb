' Controls one shared POS for .NET cash drawer for the whole process. Init looks up the device,
' opens it, claims it, enables it and creates a manual-reset wait handle whose signalled state
' means the drawer is closed. Device status updates keep that handle in step. When the drawer
' opens without an OpenDrawer call, the update writes a log entry and raises Opened on a new
' thread. OpenDrawer sets mManualOpen before opening, so the status update that follows is not
' counted as a key opening. WaitForDrawerClose blocks on the handle, and Deactivate releases the
' device and the handle.
Imports Microsoft.PointOfService
Imports System.Threading

Public Class CashDrawer
    ''' <summary>
    ''' Holds the reason the last Init failed, as text that can be shown to the user.
    ''' </summary>
    Public Shared InitMessage As String
    Private Shared WithEvents mCd As Microsoft.PointOfService.CashDrawer
    Private Shared mDrawerClosedWaitHandle As System.Threading.EventWaitHandle
    ''' <summary>
    ''' Set by OpenDrawer and cleared by the next status update, so only that one update is treated
    ''' as a program-initiated opening.
    ''' </summary>
    Private Shared mManualOpen As Boolean

    ''' <summary>
    ''' Returns True only after every step succeeds. When a drawer is already active, the If body is
    ''' skipped and the default False is returned.
    ''' </summary>
    Public Shared Function Init() As Boolean
        If Not IsActive Then
            Dim posEx As PosExplorer
            Dim di As DeviceInfo
            Try
                posEx = New PosExplorer
            Catch ex As Exception
                InitMessage = "Kunne ikke åpne Pos for .Net - Last ned Pos.net v.1.14 runtime"
                Return False
            End Try
            posEx.Refresh()
            Try
                ' A device with this specific name is preferred; otherwise the first cash drawer
                ' the explorer reports is used.
                di = posEx.GetDevice(DeviceType.CashDrawer, "Galderel")
            Catch ex As Exception
                InitMessage = ex.Message
                Return False
            End Try
            If di Is Nothing Then
                Try
                    di = posEx.GetDevice(DeviceType.CashDrawer)
                Catch ex As Exception
                    InitMessage = ex.Message
                    Return False
                End Try
            End If
            If di Is Nothing Then
                InitMessage = "Fant ingen oppføringer for kasseskuff i registeret. Er OPOS driver fra leverandør installert?"
                Return False
            End If
            Try
                mCd = posEx.CreateInstance(di)
            Catch ex As Exception
                InitMessage = "Kunne ikke koble til kasseskuff DLL fra leverandør" & vbNewLine & "(" & ex.Message & ")"
                Return False
            End Try
            Try
                mCd.Open()
            Catch ex As Exception
                InitMessage = "Kunne ikke åpne kasseskuffen" & vbNewLine & "(" & ex.Message & ")"
                Try
                    ' Each failure after CreateInstance closes the device and sets mCd to Nothing,
                    ' so IsActive stays False and Init can be tried again.
                    mCd.Close()
                Catch
                End Try
                mCd = Nothing
                Return False
            End Try
            Try
                ' Waits up to 1000 ms for exclusive access to the device.
                mCd.Claim(1000)
            Catch ex As Exception
                Try
                    mCd.Close()
                Catch
                End Try
                mCd = Nothing
                InitMessage = "Fikk ikke eksklusiv tilgang til kasseskuffen" & vbNewLine & "(" & ex.Message & ")"
                Return False
            End Try
            Thread.Sleep(500)
            Try
                mCd.DeviceEnabled = True
            Catch ex As Exception
                Try
                    mCd.Close()
                Catch
                End Try
                mCd = Nothing
                InitMessage = "kunne ikke aktivere kasseskuffen" & vbNewLine & "(" & ex.Message & ")"
                Return False
            End Try
            Try
                If mDrawerClosedWaitHandle Is Nothing Then
                    ' The handle starts signalled when the drawer is closed, so WaitForDrawerClose
                    ' returns at once. It is created only once and reused by later Inits until
                    ' Deactivate disposes it.
                    mDrawerClosedWaitHandle = New EventWaitHandle(Not IsOpen, EventResetMode.ManualReset)
                End If
            Catch ex As Exception
                InitMessage = "Kunne ikke lage Waithandle for kasseskuff lukking" & vbNewLine & "(" & ex.Message & ")"
                Try
                    mCd.Close()
                Catch
                End Try
                mCd = Nothing
                Return False
            End Try
            Return True
        End If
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
    ''' On an open status, an opening not started by OpenDrawer is logged and Opened is raised on a
    ''' separate thread, so handlers don't run inside the device event. The handle is then reset. On
    ''' a closed status the handle is set, which releases WaitForDrawerClose.
    ''' </summary>
    Private Shared Sub mCd_StatusUpdateEvent(ByVal sender As Object, ByVal e As Microsoft.PointOfService.StatusUpdateEventArgs) Handles mCd.StatusUpdateEvent
        If IsOpen Then
            If Not mManualOpen Then
                Log.WriteLog(LogTypeEnum.CashDrawerOpenedByKey, My.Computer.Name, My.User.Name, Nothing, Nothing, String.Empty, Nothing, Nothing, String.Empty, 0, SelviFenGroup.MachineDtg.ID, True, Nothing)
                Dim t As New Threading.Thread(Sub() RaiseEvent Opened())
                t.Start()
            End If
            mDrawerClosedWaitHandle.Reset()
        Else
            mDrawerClosedWaitHandle.Set()
        End If
        mManualOpen = False
    End Sub
    Public Shared Function OpenDrawer() As Boolean
        If mCd IsNot Nothing Then
            Try
                mManualOpen = True
                mCd.OpenDrawer()
                ' Resetting right away means a WaitForDrawerClose called directly after this
                ' cannot return before the open status arrives.
                mDrawerClosedWaitHandle.Reset()
            Catch ex As Exception
                ' The flag is cleared on failure so a later key opening is still logged.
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
    ''' Polls the handle every 500 ms and blocks the calling thread for as long as the drawer stays
    ''' open. It returns at once when no drawer is active.
    ''' </summary>
    Public Shared Sub WaitForDrawerClose()
        If mCd IsNot Nothing Then
            Do
            Loop While Not mDrawerClosedWaitHandle.WaitOne(500, False)
            mManualOpen = False
        End If
    End Sub
    Public Shared ReadOnly Property IsActive() As Boolean
        Get
            Return (mCd IsNot Nothing)
        End Get
    End Property
    ''' <summary>
    ''' Returns False when no drawer is active.
    ''' </summary>
    Public Shared ReadOnly Property IsOpen() As Boolean
        Get
            If mCd IsNot Nothing Then
                Return mCd.DrawerOpened
            Else
                Return Nothing
            End If
        End Get
    End Property
    ''' <summary>
    ''' Returns the device's CapStatus, which tells whether it can report open and closed state; it
    ''' is False when no drawer is active.
    ''' </summary>
    Public Shared ReadOnly Property ReportsOpenClosedState() As Boolean
        Get
            If mCd IsNot Nothing Then
                Return mCd.CapStatus
            Else
                Return Nothing
            End If
        End Get
    End Property
End Class
