' Talks to partner store databases through a relay server, using two similar request loops.
' LookupStock.GetStockDetail and CustomerSync.GetCustomers each connect once, match each loaded
' ALTALIOLink against the services in the relay's access list, and send one request per match. After
' each request they block on an AutoResetEvent until the Received handler hands over a reply
' packet or a timeout ends the wait. The handler and the waiting loop share mSignal, p and
' mLastStatus, so requests go out one at a time. GetCustomers then saves the collected customer
' records and stores each link's new version number, while GetCustomersAsync runs it on a shared
' BackgroundWorker and e-mails the administrator about errors or messages; ActivateTracking
' switches on SQL Server change tracking for the Customers table.
Imports PELLANOR
Imports System.Data.SqlClient
Imports System.IO.Compression

Public Class LookupStock

    ''' <summary>
    ''' Returns one list that mixes stock rows with status rows. A connection failure gives a single
    ''' row whose first field starts with an asterisk. A matched link that fails gives a row
    ''' carrying its licence number and a short text. An empty list means no LookupStock links were
    ''' loaded or no access-list entry matched any of them. The request payload is the article
    ''' number, a tab, then eanNos exactly as passed.
    ''' </summary>
    Public Function GetStockDetail(eanNos As String, articleNo As String) As List(Of ArticleStockLookupDetail)
        Dim res As New List(Of ArticleStockLookupDetail)

        ' Only links loaded with the LookupStock=1 filter are asked; when there are none, no relay
        ' connection is opened at all.
        Dim customerLinks As New SmartList(Of ALTALIOLink)("LookupStock=1")
        If customerLinks.Count > 0 Then
            Using rc As New RelayClient.RelayClient

                ' Logs in with the shared licence number plus the lower-cased server and database
                ' name (tabs turned into commas) as the identity. The proof is that same name
                ' encrypted with the licence number.
                Dim result = rc.Connect(RelayServer.IpAddress, RelayServer.Port, False, Setup.SharedLicenceNo & "," & Database.GetServerAndDbName.ToLower.Replace(vbTab, ","), Encrypting.Encrypt(Database.GetServerAndDbName.ToLower.Replace(vbTab, ","), Setup.SharedLicenceNo))

                Select Case result
                    Case RelayClient.ConnectResult.Good
                        ' The handler is attached after a good connection and before any request
                        ' is sent, so no reply can arrive unhandled.
                        AddHandler rc.Received, AddressOf PacketReceived
                        For Each pl In customerLinks
                            For Each svc In rc.AccessList
                                ' Access-list names carry licence number, server and database
                                ' separated by tabs. Server and database are compared trimmed and
                                ' lower-cased, so an entry with "SRV1 " matches a link with
                                ' "srv1".
                                Dim parts = svc.Name.Split(vbTab)
                                If pl.LicenceNo = parts(0) AndAlso
                                   pl.Server.ToLower.Trim = parts(1).ToLower.Trim AndAlso
                                   pl.Db.ToLower.Trim = parts(2).ToLower.Trim Then
                                    ' Each request gets a fresh, unsignalled event, so a Set left
                                    ' over from the previous service cannot release this wait
                                    ' early.
                                    mSignal = New Threading.AutoResetEvent(False)
                                    If rc.Send(RelayClient.Commands.LookupStock, articleNo & vbTab & eanNos, svc.Id) Then
                                        Do
                                            ' Waits in 5-second slices, and a timed-out slice is
                                            ' retried only while a command-255 packet arrived
                                            ' within the last 5 seconds. For example, if the last
                                            ' one came 3 seconds ago the loop waits again; at 7
                                            ' seconds it gives up and records a no-answer row.
                                            ' mLastStatus starts at Date.MinValue, so a link that
                                            ' never sends one is given up after the first 5
                                            ' seconds.
                                            If Not mSignal.WaitOne(5000) Then
                                                If Date.Now.Subtract(mLastStatus).TotalSeconds < 5 Then
                                                    Continue Do
                                                Else
                                                    res.Add(New ArticleStockLookupDetail(pl.LicenceNo, String.Empty, "Svarte ikke!", "", "", "", 0, ArticleStockLookupDetail.HitTypeEnum.None))
                                                End If
                                            Else
                                                ' After a signal, p holds the reply. Offline and
                                                ' no-access packets become status rows, a
                                                ' LookupStock data packet is decoded into stock
                                                ' rows, and anything else is recorded as a receive
                                                ' error.
                                                If p.PacketType = RelayClient.PacketType.Offline Then
                                                    res.Add(New ArticleStockLookupDetail(pl.LicenceNo, String.Empty, "Frakoblet!", "", "", "", 0, ArticleStockLookupDetail.HitTypeEnum.None))
                                                ElseIf p.PacketType = RelayClient.PacketType.NoAccess Then
                                                    res.Add(New ArticleStockLookupDetail(pl.LicenceNo, String.Empty, "Ingen tilgang!", "", "", "", 0, ArticleStockLookupDetail.HitTypeEnum.None))
                                                ElseIf p.Command = RelayClient.Commands.LookupStock AndAlso p.PacketType = RelayClient.PacketType.Data Then
                                                    res.AddRange(ArticleStockLookupDetail.FromByteArray(p.Data))
                                                Else
                                                    res.Add(New ArticleStockLookupDetail(pl.LicenceNo, String.Empty, "Feil data mottak!", "", "", "", 0, ArticleStockLookupDetail.HitTypeEnum.None))
                                                End If
                                            End If
                                            ' Every path except the retry above leaves the loop
                                            ' after one reply, so each matched service gets at
                                            ' most one answer before the next is asked.
                                            Exit Do
                                        Loop

                                    End If
                                End If
                            Next
                        Next
                        ' Disconnect is only called after a good connection; the Using block still
                        ' disposes the client for every connect result.
                        rc.Disconnect()
                    Case RelayClient.ConnectResult.NoAccess
                        ' Connection-level failures add one row with an asterisk-prefixed text in
                        ' the licence field, which sets them apart from per-link rows.
                        res.Add(New ArticleStockLookupDetail("*Ingen tilganger", String.Empty, "", "", "", "", 0, ArticleStockLookupDetail.HitTypeEnum.None))
                    Case RelayClient.ConnectResult.NoServer
                        res.Add(New ArticleStockLookupDetail("*Relayserver nede", String.Empty, "", "", "", "", 0, ArticleStockLookupDetail.HitTypeEnum.None))
                    Case RelayClient.ConnectResult.NoConnect
                        res.Add(New ArticleStockLookupDetail("*Komm. problemer", String.Empty, "", "", "", "", 0, ArticleStockLookupDetail.HitTypeEnum.None))
                    Case RelayClient.ConnectResult.Unknown
                        res.Add(New ArticleStockLookupDetail("*Ukjent feil", String.Empty, "", "", "", "", 0, ArticleStockLookupDetail.HitTypeEnum.None))
                End Select
            End Using
        End If
        Return res
    End Function


    ''' <summary>
    ''' Shared between the waiting loop and the Received handler: mSignal releases the wait, p holds
    ''' the last reply packet, and mLastStatus holds the time of the last command-255 packet.
    ''' </summary>
    Private mSignal As Threading.AutoResetEvent
    Private p As RelayClient.Packet
    Private mLastStatus As Date


    Private Sub PacketReceived(sender As Object, e As RelayClient.ReceivedEventArgs)
        ' Command-255 packets only push back the timeout and are never treated as a reply.
        If e.Packet.Command = 255 Then
            mLastStatus = Now
            Return
        End If
        p = e.Packet
        mSignal.Set()
    End Sub

End Class

Public Class CustomerSync
    Public Event Status As EventHandler(Of StatusEventArgs)

    ''' <summary>
    ''' Returns the raw tab-separated names of every service in the relay's access list. Any connect
    ''' result other than Good yields an empty list, because those cases add nothing.
    ''' </summary>
    Public Shared Function GetAccessList() As List(Of String)
        Dim res As New List(Of String)
        Using rc As New RelayClient.RelayClient
            Dim result = rc.Connect(RelayServer.IpAddress, RelayServer.Port, False, Setup.SharedLicenceNo & "," & Database.GetServerAndDbName.ToLower.Replace(vbTab, ","), Encrypting.Encrypt(Database.GetServerAndDbName.ToLower.Replace(vbTab, ","), Setup.SharedLicenceNo))
            Select Case result
                    Case RelayClient.ConnectResult.Good
                        For Each svc In rc.AccessList
                            res.Add(svc.Name)
                        Next
                    Case RelayClient.ConnectResult.NoAccess
                    Case RelayClient.ConnectResult.NoServer
                    Case RelayClient.ConnectResult.NoConnect
                    Case RelayClient.ConnectResult.Unknown
                End Select
        End Using
        Return res
    End Function

    ''' <summary>
    ''' One shared worker for the whole process. GetCustomersAsync starts it only when it is idle,
    ''' so a call made during a running import is dropped, not queued.
    ''' </summary>
    Private Shared WithEvents bw As New System.ComponentModel.BackgroundWorker

    Public Shared Sub GetCustomersAsync()
        If Not bw.IsBusy Then bw.RunWorkerAsync()
    End Sub

    ''' <summary>
    ''' Runs a full import on the worker thread with SkipNew set, then hands the collected messages
    ''' to the completion handler as the result.
    ''' </summary>
    Private Shared Sub bw_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles bw.DoWork
        Dim sync As New CustomerSync
        sync.GetCustomers(True)
        e.Result = sync.Messages
    End Sub

    ''' <summary>
    ''' An exception from the import is mailed to the administrator and passed to
    ''' Licence.ReportError. Otherwise a non-empty message list is mailed with one message per line.
    ''' A cancelled run sends nothing.
    ''' </summary>
    Private Shared Sub bw_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bw.RunWorkerCompleted
        If e.Cancelled Then
        ElseIf e.Error IsNot Nothing Then
            SetupUI.SendAdminEmail("ALTALIOLink feilmelding for " & Setup.SharedLicenceNo & " " & Setup.SharedName, "Import av kunder med PCKlink feilet følgende melding" & vbCrLf & vbCrLf & e.Error.ToString)
            Licence.ReportError(e.Error)
        Else
            Dim res = DirectCast(e.Result, List(Of String))
            If res IsNot Nothing Then
                If res.Count > 0 Then
                    SetupUI.SendAdminEmail("ALTALIOLink advarsler for " & Setup.SharedLicenceNo & " " & Setup.SharedName, "Import av kunder med PCKlink returnerte følgende meldinger" & vbCrLf & vbCrLf & Join(res.ToArray, vbCrLf))
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Progress data whose Current and Total mean different counts in the receive phase and the
    ''' save phase of GetCustomers.
    ''' </summary>
    Public Class StatusEventArgs
        Inherits EventArgs
        Public ReadOnly Message As String
        Public ReadOnly Current As Integer
        Public ReadOnly Total As Integer
        Public Sub New(message As String, current As Integer, total As Integer)
            Me.Message = message
            Me.Current = current
            Me.Total = total
        End Sub
    End Class

    Private mSignal As Threading.AutoResetEvent
    Private p As RelayClient.Packet
    Private mLastStatus As Date

    ''' <summary>
    ''' Holds the data packets of the link currently being read. It is a concurrent bag because the
    ''' Received handler adds to it while GetCustomers waits, and it is replaced for every link.
    ''' </summary>
    Private customers As New Concurrent.ConcurrentBag(Of Byte())
    ''' <summary>
    ''' Records from all links of one run, appended link by link once each transfer ends.
    ''' </summary>
    Private TotalCustomers As New List(Of Byte())

    ''' <summary>
    ''' Reset at the start of every GetCustomers call; any entry in it makes the call return False.
    ''' </summary>
    Public Messages As New List(Of String)

    ''' <summary>
    ''' Returns True only when nothing was added to Messages. Records are first read from each link
    ''' over the relay, then all decoded and saved, and only after that are the new version numbers
    ''' stored. This means a version is written even when some of that link's customers failed to
    ''' save. A link whose version reply could not be parsed keeps its old version and is asked from
    ''' the same point next time.
    ''' </summary>
    Public Function GetCustomers(SkipNew As Boolean) As Boolean
        Messages = New List(Of String)
        TotalCustomers.Clear()

        ' With SkipNew, links whose CustomerVersion is -1 or lower are left out.
        Dim customerLinks As New SmartList(Of ALTALIOLink)("GetCustomers=1" & If(SkipNew, " and CustomerVersion>-1", String.Empty))
        ' Filled only from end-of-transfer replies whose payload converted to a version number.
        Dim newVersions As New Dictionary(Of ALTALIOLink, Long)

        If customerLinks.Count > 0 Then
            Using rc As New RelayClient.RelayClient
                Dim result = rc.Connect(RelayServer.IpAddress, RelayServer.Port, False, Setup.SharedLicenceNo & "," & Database.GetServerAndDbName.ToLower.Replace(vbTab, ","), Encrypting.Encrypt(Database.GetServerAndDbName.ToLower.Replace(vbTab, ","), Setup.SharedLicenceNo))
                Select Case result
                    Case RelayClient.ConnectResult.Good
                            AddHandler rc.Received, AddressOf PacketReceived
                            For Each pl In customerLinks
                                For Each svc In rc.AccessList
                                    Dim parts = svc.Name.Split(vbTab)
                                    If pl.LicenceNo = parts(0) AndAlso
                                   pl.Server.ToLower.Trim = parts(1).ToLower.Trim AndAlso
                                   pl.Db.ToLower.Trim = parts(2).ToLower.Trim Then
                                        ' A new bag per link, so records from the previous link
                                        ' are not counted or copied again.
                                        customers = New Concurrent.ConcurrentBag(Of Byte())
                                            mSignal = New Threading.AutoResetEvent(False)
                                            ' The link's stored version is sent as the 8 bytes
                                            ' BitConverter.GetBytes gives for a Long. An unsaved
                                            ' link sends Long.MaxValue, because GetCustomerVersion
                                            ' returns that value.
                                            If rc.Send(RelayClient.Commands.GetCustomers, BitConverter.GetBytes(pl.GetCustomerVersion), svc.Id) Then
                                                Do
                                                ' Progress compares the records received from this
                                                ' link so far against those already collected from
                                                ' earlier links, and is raised again on every
                                                ' 5-second slice.
                                                RaiseEvent Status(Me, New StatusEventArgs("Receiving customers...", customers.Count, TotalCustomers.Count))

                                                ' Unlike the stock lookup, every incoming customer
                                                ' data packet refreshes mLastStatus. The wait
                                                ' therefore continues while data keeps arriving and
                                                ' gives up only after 5 seconds of silence.
                                                If Not mSignal.WaitOne(5000) Then
                                                        If Date.Now.Subtract(mLastStatus).TotalSeconds < 5 Then
                                                            Continue Do
                                                        Else
                                                            Messages.Add(pl.LicenceNo & " svarte ikke innen angitt tid...")
                                                        End If
                                                    Else
                                                        If p.PacketType = RelayClient.PacketType.Offline Then
                                                            Messages.Add(pl.LicenceNo & " var frakoblet...")
                                                        ElseIf p.PacketType = RelayClient.PacketType.NoAccess Then
                                                            Messages.Add(pl.LicenceNo & " du har ikke tilgang...")
                                                        ElseIf p.PacketType = RelayClient.PacketType.Data Then
                                                            Messages.Add(pl.LicenceNo & " returnerte feil pakketype...")
                                                        ElseIf p.Command = RelayClient.Commands.GetCustomers Then
                                                            TotalCustomers.AddRange(customers)

                                                            Try
                                                                Dim newversion As Long = CType(Text.Encoding.UTF8.GetString(p.Data), Long)
                                                                newVersions.Add(pl, newversion)
                                                            Catch ee As Exception
                                                                Messages.Add(pl.LicenceNo & " Kunne ikke hente ned neste versjonsnummer fra server")
                                                            End Try

                                                        Else
                                                            ' Any other reply is reported with its payload read
                                                            ' as UTF-8 text.
                                                            Messages.Add(pl.LicenceNo & " Melding: " & Text.Encoding.UTF8.GetString(p.Data))
                                                        End If
                                                    End If
                                                    Exit Do
                                                Loop

                                            End If
                                        End If
                                    Next
                                Next
                                rc.Disconnect()
                    Case RelayClient.ConnectResult.NoAccess
                        Messages.Add("Du har ikke tilgang til noen kundebaser.")
                    Case RelayClient.ConnectResult.NoServer
                        Messages.Add("Relayserver er nede.")
                    Case RelayClient.ConnectResult.NoConnect
                        Messages.Add("Kommunikasjonsproblemer med relayserver.")
                    Case RelayClient.ConnectResult.Unknown
                        Messages.Add("Ukjent feil med relayserver.")
                End Select
            End Using
        End If

        ' In the save phase each record is decoded and saved on its own, so one bad record only
        ' adds a message. Progress here is the 1-based record number against the total.
        If TotalCustomers.Count > 0 Then
            For q = 0 To TotalCustomers.Count - 1
                Try

                    Dim c = DRANEVEX.Customer.FromByteArray(TotalCustomers(q))
                    RaiseEvent Status(Me, New StatusEventArgs("Lagrer " & c.CustomerNo & " " & c.Name, q + 1, TotalCustomers.Count))

                    ' Invalid customers are not saved, and their validation error is reported.
                    If c.IsValid Then
                        Try
                            c.AcceptChanges()
                        Catch ex As Exception
                            Messages.Add("Feilmelding ved lagring av kunde " & c.CustomerNo & ": " & ex.Message)
                        End Try
                    Else
                        Messages.Add("Kunde " & c.CustomerNo & " er ikke gyldig: " & c.Error)
                    End If
                Catch ex As Exception
                    Messages.Add("Feilmelding ved deserialization av kunde")
                End Try
            Next
        End If

        ' Versions are stored only after every record has been processed; a failed write leaves
        ' the old version in place for the next run.
        For Each item In newVersions
            Try
                item.Key.SetCustomerVersion(item.Value)
            Catch ex As Exception
                Messages.Add(item.Key.LicenceNo & " Kunne ikke lagre neste versjonsnummer i ALTALIOLink oppsett")
            End Try
        Next

        If Messages.Count > 0 Then
            Return False
        Else
            Return True
        End If

    End Function


    ''' <summary>
    ''' GetCustomers data packets are collected without waking the waiting loop; any other packet
    ''' becomes the reply in p and releases the wait.
    ''' </summary>
    Private Sub PacketReceived(sender As Object, e As RelayClient.ReceivedEventArgs)
        If e.Packet.PacketType = RelayClient.PacketType.Data AndAlso e.Packet.Command = RelayClient.Commands.GetCustomers Then
            mLastStatus = Now
            customers.Add(e.Packet.Data)
            Return
        End If
        p = e.Packet
        mSignal.Set()
    End Sub

    ''' <summary>
    ''' Returns False only when checking or enabling tracking throws; the user and grant steps below
    ''' cannot change the result.
    ''' </summary>
    Public Shared Function ActivateTracking() As Boolean

        Try

            Using cn As New SqlConnection(Database.CurrentDatabase)
                ' ExecuteScalar returns Nothing when no row matches, which means tracking is off
                ' for the current database.
                Using cmd As New SqlCommand("SELECT database_id FROM sys.change_tracking_databases WHERE database_id=DB_ID()", cn)
                    cn.Open()
                    If cmd.ExecuteScalar Is Nothing Then
                        ' Database tracking must be on before a table can be tracked, so this step
                        ' runs first. Changes are kept for 20 days and cleaned up automatically.
                        cmd.CommandText = "ALTER DATABASE CURRENT SET CHANGE_TRACKING = ON (CHANGE_RETENTION = 20 DAYS, AUTO_CLEANUP = ON)"
                        cmd.ExecuteNonQuery()
                    End If

                    ' The same command object is reused with new text for each step.
                    cmd.CommandText = "select object_id from sys.change_tracking_tables where object_id=object_id('Customers')"
                    If cmd.ExecuteScalar Is Nothing Then
                        ' Only the fact that a row changed is tracked, not which columns changed.
                        cmd.CommandText = "ALTER TABLE Customers ENABLE CHANGE_TRACKING WITH (TRACK_COLUMNS_UPDATED = OFF)"
                        cmd.ExecuteNonQuery()
                    End If

                    Try
                        ' Any exception here is swallowed and does not stop the grant below.
                        Database.AddDbUser("ALTALIOHandHeld", "<db-user-password>", True, Database.CurrentDatabase)
                    Catch ex As Exception
                    End Try

                    Try
                        ' Lets that user read change-tracking information for Customers; failures
                        ' are ignored.
                        cmd.CommandText = "grant view change tracking on customers to pckhandheld"
                        cmd.ExecuteNonQuery()
                    Catch ex As Exception
                    End Try


                End Using
            End Using

        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

End Class
