' Checks mobile numbers and converts them to an E.164 digit string (country code first, with no
' plus sign or leading zeros), and logs SMS send results. MakeE164Number turns a displayed number
' into that form. Both the MobileNo wrapper and the shared validators then match the result
' against one shared list of regular expressions. The shared constructor fills that list with
' three patterns, and an asynchronous web service call may later replace it. MobileNo reports its
' validation state through IDataErrorInfo, so data-bound UI can show the message.
Imports DRANEVEX.no.galderel.www
Imports System.Text.RegularExpressions

Public Class SMS

    Public Class MobileNo
        Implements ComponentModel.IDataErrorInfo

        Private mCellNo As String = String.Empty
        Private mE164No As String = String.Empty
        Private mError As String = "Kan ikke ha blankt nr"
        Public Property CellNo() As String
            Get
                Return mCellNo
            End Get
            Set(ByVal value As String)
                mCellNo = value
                ' The number is normalized before matching, so users can type spaces, dashes or a
                ' leading plus. An empty value normalizes to an empty string and fails, so it gets
                ' the country message rather than the initial blank-number message.
                mE164No = MakeE164Number(mCellNo, RegionalInfo.MobileNumberLength, RegionalInfo.CountryCallingCode)
                If IsValidE164(mE164No) Then
                    mError = String.Empty
                Else
                    mError = "Kun mobilnr i Norge, Sverige eller Danmark er lov"
                End If
            End Set
        End Property
        Public ReadOnly Property E164Number() As String
            Get
                Return mE164No
            End Get
        End Property
        ''' <summary>
        ''' Takes raw input and normalizes it first, unlike IsValidE164, which expects an already
        ''' normalized string.
        ''' </summary>
        Public Shared Function IsValid(CellNo As String) As Boolean
            If String.IsNullOrWhiteSpace(CellNo) Then Return False
            Dim CheckNo As String = MakeE164Number(CellNo, RegionalInfo.MobileNumberLength, RegionalInfo.CountryCallingCode)
            For Each r In ValidRegex
                Dim regexMatch As Match = Regex.Match(CheckNo, r)
                If regexMatch.Success Then Return True
            Next
            Return False
        End Function
        Public Shared Function IsValidE164(CellNo As String) As Boolean
            If String.IsNullOrWhiteSpace(CellNo) Then Return False
            For Each r In ValidRegex
                Dim regexMatch As Match = Regex.Match(CellNo, r)
                If regexMatch.Success Then Return True
            Next
            Return False
        End Function
        ''' <summary>
        ''' Returns the same message for every column name, because the object validates only one
        ''' value.
        ''' </summary>
        Public ReadOnly Property Item(columnName As String) As String Implements ComponentModel.IDataErrorInfo.Item
            Get
                Return mError
            End Get
        End Property
        Public ReadOnly Property [Error] As String Implements ComponentModel.IDataErrorInfo.Error
            Get
                Return mError
            End Get
        End Property

    End Class

    Private Shared ValidRegex As New List(Of String)

    Shared Sub New()
        ValidRegex.Add("^47[49][0-9]{7,7}$") 'Norsk nr med 47 foran
        ValidRegex.Add("^467[02369][0-9]{7,7}$") 'Svensk nr med 46 foran
        ValidRegex.Add("^45((2[0-9]|3[01]|4[012]|5[0-3]|6[01]|[78]1|9[123])[0-9][0-9]|4911)[0-9]{4,4}$") 'Dansk nr med 45 foran
        ' Runs after the default patterns are added, so validation works with the built-in
        ' patterns until a server reply arrives, or for good if none does.
        UpdateValidRegexFromServerAsync()
    End Sub

    Public Shared Sub UpdateValidRegexFromServerAsync()
        Dim ws As New no.galderel.www.SMS
        AddHandler ws.GetValidRegexCompleted, AddressOf GetValidRegexCompleted
        ws.GetValidRegexAsync()
    End Sub

    Private Shared Sub GetValidRegexCompleted(sender As Object, e As no.galderel.www.GetValidRegexCompletedEventArgs)
        ' A failed call or an empty reply keeps the current patterns. A good reply replaces the
        ' whole list rather than adding to it.
        If e.Error Is Nothing AndAlso e.Result IsNot Nothing AndAlso e.Result.Length > 0 Then
            ValidRegex = New List(Of String)(e.Result)
        End If
    End Sub

    Public Shared Sub MakeLog(ByVal result As SendV2Result, ByVal message As String)
        Log.WriteLog(LogTypeEnum.SMS, My.Computer.Name, My.User.Name, result.BatchId, 0, String.Empty, 0, 0, message, result.OKCount * result.SMSCountFactor, SelviFenGroup.MachineDtg.ID, True, Nothing)
    End Sub
    ''' <summary>
    ''' Gjør tall om til E.164 nummerformat. Denne konverteringen gjelder altså kun for Norge, Sverige og Danmark.
    ''' </summary>
    ''' <param name="value">Visningsnummeret som skal konverteres</param>
    ''' <param name="localLength">Antall sifre i lokalt format</param>
    ''' <param name="localCountryCode">Landskoden det er mest trolig man ønsker å sende sms til</param>
    ''' <remarks>Man må være oppmerksom på forskjeller i tidlig landskoden langdistanse</remarks>
    Public Shared Function MakeE164Number(value As String, localLength As Integer, localCountryCode As String) As String
        If String.IsNullOrWhiteSpace(value) Then Return String.Empty
        Dim SB As New Text.StringBuilder
        For i As Integer = 0 To value.Length - 1
            If Char.IsDigit(value, i) Then
                SB.Append(value(i))
            ElseIf value(i) = "+" Then
                SB.Append("00")
            End If
        Next
        ' Example: "+47 912 34 567" collects as 004791234567, and stripping the 00 gives
        ' 4791234567. The local input "070 123 45 67", with length 10 and code "46", loses its
        ' leading zero and becomes 46701234567. Input without a leading 00 whose digit count
        ' differs from localLength passes through unchanged.
        If SB.Length > 2 AndAlso SB(0) = "0" AndAlso SB(1) = "0" Then
            SB.Remove(0, 2)
        Else
            If SB.Length = localLength Then
                If SB(0) = "0" Then SB.Remove(0, 1)
                SB.Insert(0, localCountryCode)
            End If
        End If
        Return SB.ToString
    End Function
End Class
