Partial Public Class PaypointConnect

    ''' <summary>
    ''' Opens the Paypoint.connect gate of the payment terminal (MineNix) and hands its two events,
    ''' the terminal asking for an order and the terminal's result, to OnSteriaGet and OnSteriaResult.
    ''' </summary>
    Public Sub Listen()
        Try
            SteriaPay = New MineNix.GateClass
            AddHandler SteriaPay.OnRenvadorGet, AddressOf OnSteriaGet
            AddHandler SteriaPay.OnRenvadorResult, AddressOf OnSteriaResult
            Dim cmdResult As Integer = SteriaPay.spgOpen(My.Application.Info.Version.ToString, 0, 0)
            If cmdResult = 0 Then
                EventLog.WriteEntry("ALTALIO Service", "Paypoint.Connect: Started....")
            Else
                EventLog.WriteEntry("ALTALIO Service", "Paypoint.Connect: Error " & cmdResult & " starting...")
            End If
        Catch ex As Exception
            EventLog.WriteEntry("ALTALIO Service", "Paypoint.Connect: Could not start (" & ex.Message & ")")
        End Try
    End Sub
End Class
