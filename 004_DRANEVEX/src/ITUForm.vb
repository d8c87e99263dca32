' The card-terminal choices that Setup stores (which driver talks to the terminal, and which
' protocol it speaks), and the lookup of a card's issuer id from the brand name and AID that a
' payment from the waiter app carries when it was sent without a payment type.
Imports System.ComponentModel

Public Class ITUForm

    <TypeConverter(GetType(LocalizedEnumConverter))>
    Public Enum ItuDriverEnun
        ALTALIO
        Baxi
        Host2T
        Miura
        Paypoint
        Vim
    End Enum

    <TypeConverter(GetType(LocalizedEnumConverter))>
    Public Enum ProtocolEnum
        NotSet
        Paypoint
        PaypointOEthernet
        Sofie
    End Enum

    ''' <summary>
    ''' Issuer id (the card type's BBSID) from the AID's registered application provider, else from
    ''' the brand name; 0 when neither is known.
    ''' </summary>
    Public Shared Function GetIssuerId(ByVal brand As String, ByVal aid As String) As Integer
        If Not String.IsNullOrEmpty(aid) Then
            Select Case Left(aid, 10)
                Case "A000000003" : Return 3
                Case "A000000004", "A000000005" : Return 4
                Case "A000000025" : Return 5
                Case "A000000065" : Return 11
                Case "A000000121" : Return 50
                Case "A000000152" : Return 6
                Case "D578000002" : Return 30
            End Select
        End If
        Select Case brand
            Case "Visa" : Return 3
            Case "MasterCard" : Return 4
            Case "American Express" : Return 5
            Case "Maestro" : Return 14
        End Select
        Return 0
    End Function
End Class
