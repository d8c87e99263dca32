' Claims a row in the locking table for one object, keyed by its type and id, on behalf of an
' identifier string, and keeps that claim alive while it is held. Lock inserts a row if none
' exists, takes over a row whose LockedUntil has passed, or otherwise reports the current holder.
' On success it starts a repeating timer whose ticks push LockedUntil forward. Release stops the
' timer and deletes the row only if it still carries this identifier, and Dispose calls Release.
Option Infer On
Option Strict On
Option Explicit On

Imports System.Data.SqlClient
Imports System.Threading

Public Class Lock
    Implements IDisposable
    ''' <summary>
    ''' Renewals set the expiry validSeconds plus this buffer ahead, while the timer fires every
    ''' validSeconds. With validSeconds 30, the row is renewed every 30 s to 90 s ahead, so a late
    ''' tick still leaves 60 s. The first claim made in Lock uses validSeconds alone.
    ''' </summary>
    Private Const BufferInSeconds As Integer = 60


    Private mLocked As Boolean
    Private mObjectType As LockObjectType
    Private mObjectId As Integer
    Private mIdentifier As String
    Private mValidSeconds As Integer
    Private mLockingInfo As String
    ''' <summary>
    ''' Created on the first successful Lock and reused afterwards; its monitor is how Release
    ''' detects a renewal tick in progress.
    ''' </summary>
    Private mTimer As Timers.Timer

    Public Sub New(ByVal objectType As LockObjectType, ByVal objectId As Integer, ByVal indentifier As String, ByVal validSeconds As Integer)
        mObjectType = objectType
        mObjectId = objectId
        mValidSeconds = validSeconds
        mIdentifier = indentifier
    End Sub

    ''' <summary>
    ''' Raised from a timer tick, on the timer's thread rather than the caller's, when a renewal
    ''' fails or throws.
    ''' </summary>
    Public Event CouldNotRelock As EventHandler(Of EventArgs)

#Region "Release"

    Public ReadOnly Property IsLocked() As Boolean
        Get
            Return mLocked
        End Get
    End Property

    Public ReadOnly Property LockingInfo() As String
        Get
            Return mLockingInfo
        End Get
    End Property

    ''' <summary>
    ''' Returns True when nothing was held or the row was deleted, and False if the database call
    ''' fails; mLocked then stays True, so calling Release again retries the delete.
    ''' </summary>
    Public Function Release() As Boolean
        If mTimer IsNot Nothing Then
            mTimer.Stop()
            ' TryEnter returns at once; if a tick holds the monitor, Release waits one second for
            ' it and does not check again.
            If Not Monitor.TryEnter(mTimer) Then
                Threading.Thread.Sleep(1000)
            Else
                Monitor.Exit(mTimer)
            End If
        End If

        If mLocked Then
            Using SqlConnection As New SqlConnection(Database.CurrentDatabase)
                Try
                    SqlConnection.Open()
                    Dim SqlCommand As New SqlCommand("delete from locking where OT=@OT and OID=@OID and Identifier=@Identifier", SqlConnection)
                    SqlCommand.Parameters.AddWithValue("OT", mObjectType)
                    SqlCommand.Parameters.AddWithValue("OID", mObjectId)
                    SqlCommand.Parameters.AddWithValue("Identifier", mIdentifier)
                    SqlCommand.ExecuteNonQuery()
                    SqlConnection.Close()
                Catch ex As Exception
                    Return False
                End Try
            End Using
            mLocked = False
        End If
        Return True
    End Function
#End Region

#Region "Lock"

    Private Sub ReLock(ByVal seconds As Integer)
        If mTimer Is Nothing Then
            ' The interval is in milliseconds and AutoReset makes it repeat; the handler is
            ' attached only when the timer is created, so repeated Lock calls do not stack
            ' handlers.
            mTimer = New Timers.Timer(seconds * 1000)
            mTimer.AutoReset = True


            AddHandler mTimer.Elapsed, AddressOf TimerElapsed
        Else
            mTimer.Interval = seconds * 1000
        End If
        mTimer.Start()
    End Sub

    Private Sub TimerElapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        Dim Timer As Timers.Timer = CType(sender, Timers.Timer)
        ' Ticks that fire after Stop are skipped, and TryEnter skips a tick while a renewal or
        ' Release holds the monitor; exceptions are caught so none escape on the timer thread.
        If Not Timer.Enabled Then Return
        If Monitor.TryEnter(sender) Then
            Try


                Try
                    If ReLock() <> LockResult.OK Then
                        RaiseEvent CouldNotRelock(Me, New EventArgs)
                    End If

                Catch ex As Exception
                    RaiseEvent CouldNotRelock(Me, New EventArgs)
                End Try
            Finally
                Monitor.Exit(sender)
            End Try
        End If
    End Sub
    Private Function ReLock() As LockResult
        Using SqlConnection As New SqlConnection(Database.CurrentDatabase)
            Try
                SqlConnection.Open()
            Catch ex As Exception
                mLocked = False
                Return LockResult.SqlConnectionProblem
            End Try

            ' Renewal matches only a row still carrying this identifier and does not test
            ' LockedUntil, so it succeeds even after expiry as long as no one else has taken the
            ' row.
            Dim sqlCommand As New SqlCommand("Update locking set LockedUntil=DATEADD(ss,@NoOfSeconds,getdate()) where OT=@OT and OID=@OID and Identifier=@Identifier", SqlConnection)
            sqlCommand.Parameters.AddWithValue("OT", mObjectType)
            sqlCommand.Parameters.AddWithValue("OID", mObjectId)
            sqlCommand.Parameters.AddWithValue("Identifier", mIdentifier)
            sqlCommand.Parameters.AddWithValue("NoOfSeconds", mValidSeconds + BufferInSeconds)
            Dim recordsAffected As Integer = sqlCommand.ExecuteNonQuery()
            ' LockingInfo receives the current holder, or Nothing if the row is gone.
            If recordsAffected = 0 Then 'locking by other
                sqlCommand.CommandText = "Select isnull(Identifier,'') from locking where OT=@OT and OID=@OID"
                Dim firstColumn As String = CType(sqlCommand.ExecuteScalar, String)
                mLockingInfo = firstColumn
                SqlConnection.Close()
                Return LockResult.AllreadyLocked
            End If
            SqlConnection.Close()
            mLocked = True
            mLockingInfo = mIdentifier
            Return LockResult.OK
        End Using
    End Function


    Public Function Lock() As LockResult
        mLockingInfo = String.Empty
        mLocked = False
        Using SqlConnection As New SqlConnection(Database.CurrentDatabase)
            Try
                SqlConnection.Open()
            Catch ex As Exception
                mLocked = False
                Return LockResult.SqlConnectionProblem
            End Try
            ' The xlock and holdlock hints keep the existence check and the insert together, so
            ' two callers racing on the same object cannot both insert.
            Dim SqlCommand As New SqlCommand("Insert into Locking (OT, OID, Identifier, LockedUntil) select @OT, @OID, @Identifier, DATEADD(ss,@NoOfSeconds,getdate()) where not exists (select * from Locking with (xlock, holdlock) where OT=@OT and OID=@OID)", SqlConnection)
            SqlCommand.Parameters.AddWithValue("OT", mObjectType)
            SqlCommand.Parameters.AddWithValue("OID", mObjectId)
            SqlCommand.Parameters.AddWithValue("Identifier", mIdentifier)
            SqlCommand.Parameters.AddWithValue("NoOfSeconds", mValidSeconds)
            Dim recordsAffected As Integer = SqlCommand.ExecuteNonQuery()
            If recordsAffected = 0 Then ' could either be allready locked by somebody else or by us
                ' Takeover succeeds only on an expired row, so a repeat Lock by the same
                ' identifier before expiry ends as AllreadyLocked with LockingInfo set to its own
                ' identifier.
                SqlCommand.CommandText = "Update locking set Identifier=@Identifier, LockedUntil=DATEADD(ss,@NoOfSeconds,getdate()) where OT=@OT and OID=@OID and LockedUntil<getdate()"
                recordsAffected = SqlCommand.ExecuteNonQuery()
                If recordsAffected = 0 Then ' locking by other
                    SqlCommand.CommandText = "Select isnull(Identifier,'') from locking where OT=@OT and OID=@OID"
                    Dim firstColumn As String = CType(SqlCommand.ExecuteScalar, String)
                    mLockingInfo = firstColumn
                    SqlCommand.Dispose()
                    SqlConnection.Close()
                    SqlConnection.Dispose()
                    Return LockResult.AllreadyLocked

                End If
            End If

            SqlCommand.Dispose()
            SqlConnection.Close()
            SqlConnection.Dispose()
            ReLock(mValidSeconds)
            mLocked = True
            mLockingInfo = mIdentifier
            Return LockResult.OK
        End Using
    End Function
#End Region
#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Release runs only on an explicit Dispose; its result is ignored, and disposal is marked
        ' done either way.
        If Not Me.disposedValue Then
            If disposing Then
                Release()
            End If
        End If
        Me.disposedValue = True
    End Sub


    ''' <summary>
    ''' Releases the lock to the database if active.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub


#End Region
End Class
