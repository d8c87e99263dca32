Imports System.Threading
Imports Xunit

''' <summary>
''' The card terminal jobs through ItuBaxi, which drives the terminal's BAXI control (here the
''' stand-in in stubs/BBS.BAXI, which plays the terminal): the sale's outcome comes back in one
''' Result event.
''' </summary>
Public Class DeviceTests

    ''' <summary>Runs a request on a connected terminal and waits for its Result.</summary>
    Private Shared Function Run(request As Action(Of DRANEVEX.IItu)) As DRANEVEX.ItuResultEventArgs
        Dim itu As DRANEVEX.IItu = New DRANEVEX.ItuBaxi With {.OperatorId = 7}
        Dim result As DRANEVEX.ItuResultEventArgs = Nothing
        Dim done As New ManualResetEventSlim(False)
        AddHandler itu.Result, Sub(sender, e)
                                   result = e
                                   done.Set()
                               End Sub
        itu.Connect()
        Try
            request(itu)
            Assert.True(done.Wait(10000), "no Result from the terminal")
        Finally
            itu.Disconnect()
        End Try
        Return result
    End Function

    <Fact>
    Public Sub PurchaseReportsTheApprovedSaleWithItsReceipt()
        Dim result = Run(Sub(itu) itu.Purchase(250D, 0D))

        Assert.True(result.Success)
        Assert.Equal(250D, result.Amount)
        Assert.Equal(48, CInt(result.AccumulatorUpdate))
        Assert.False(String.IsNullOrEmpty(result.InternalReference))
        Assert.Contains("OPER 0007", result.CustomerReceipt)
    End Sub

    <Fact>
    Public Sub RefusedPurchaseReportsTheTerminalsReason()
        Dim result = Run(Sub(itu) itu.Purchase(0D, 0D))

        Assert.False(result.Success)
        Assert.Equal("Invalid amount", result.ErrorMessage)
    End Sub
End Class
