' Turns phone numbers into international digits without the plus sign and checks them against a
' shared list of regular expressions. The list starts with built-in patterns and is replaced when
' the web service returns a non-empty list. MobileNo keeps a raw number, recomputes its
' international form and error text on every set, and reports the error through IDataErrorInfo.
' MakeLog records a sent batch with its total message count.
Imports System.ComponentModel
Imports System.Text.RegularExpressions

Public Class SMS
    ''' <summary>
    ''' Shared by every MobileNo check; matching stops at the first pattern that succeeds.
    ''' </summary>
    Private Shared ValidRegex As New List(Of String)

    Shared Sub New()
        ValidRegex.Add("^47[49][0-9]{7,7}$")
        ValidRegex.Add("^467[02369][0-9]{7,7}$")
        ValidRegex.Add("^45((2[0-9]|3[01]|4[012]|5[0-3]|6[01]|[78]1|9[123])[0-9][0-9]|4911)[0-9]{4,4}$")
        ' The refresh is asynchronous, so checks made before its callback runs use the three
        ' patterns above.
        UpdateValidRegexFromServerAsync()
    End Sub

    Public Shared Sub UpdateValidRegexFromServerAsync()
        Dim dbsms = New no.galderel.www.SMS
        ' Each call creates its own proxy, and the patterns arrive later through this completion
        ' event.
        AddHandler dbsms.GetValidRegexCompleted, AddressOf GetValidRegexCompleted
        dbsms.GetValidRegexAsync()
    End Sub

    Private Shared Sub GetValidRegexCompleted(sender As Object, e As no.galderel.www.GetValidRegexCompletedEventArgs)
        If e.Error Is Nothing Then
            ' On an error or a missing or empty result, the current patterns stay in place, so the
            ' list is not emptied.
            If Not e.Result Is Nothing AndAlso e.Result.Length > 0 Then
                'Replace validRegex with result from webservice
                ValidRegex = New List(Of String)(e.Result)
            End If
        End If
    End Sub

    Public Shared Sub MakeLog(ByVal result As no.galderel.www.SendV2Result, message As String)
        ' The logged count is OKCount times SMSCountFactor, e.g. 3 and 2 give 6.
        Log.WriteLog(LogTypeEnum.SMS, My.Computer.Name, My.User.Name, result.BatchId, 0, String.Empty, 0, 0, message, result.OKCount * result.SMSCountFactor, SelviFenGroup.MachineDtg.ID, True, Nothing)
    End Sub

    ''' <summary>
    ''' With localLength 8 and code "47", "+47 912 34 567" becomes "0047912345 67" and then
    ''' "4791234567", and "912 34 567" gets "47" prefixed to give the same result. Other lengths
    ''' come back as bare digits.
    ''' </summary>
    Public Shared Function MakeE164Number(value As String, localLength As Integer, localCountryCode As String) As String
        If String.IsNullOrWhiteSpace(value) Then Return String.Empty
        Dim str As New Text.StringBuilder
        For i = 0 To value.Length - 1
            ' Spaces, dashes and other characters are dropped.
            If Char.IsDigit(value, i) Then
                str.Append(value(i))
            ElseIf value(i) = "+" Then
                str.Append("00") ' Replace + with 00
            End If
        Next
        ' Needs more than two characters, so an input of only "00" stays unchanged.
        If str.Length > 2 AndAlso str(0) = "0" AndAlso str(1) = "0" Then ' Already E164 minus +
            str.Remove(0, 2) ' Remove leading 00
        ElseIf str.Length = localLength Then
            ' The leading zero is removed only when the digit count equals localLength, e.g.
            ' "0701234567" with length 10 and code "46" gives "46701234567".
            If str(0) = "0" Then str.Remove(0, 1) ' Remove leading 0
            str.Insert(0, localCountryCode)
        End If
        Return str.ToString
    End Function

    Public Class MobileNo
        Implements IDataErrorInfo

        Private mCellNo As String = String.Empty
        Private mE164No As String = String.Empty
        ''' <summary>
        ''' A new, unset MobileNo starts out invalid.
        ''' </summary>
        Private mError As String = "Kan ikke ha blankt nr"

        Public Property CellNo As String
            Get
                Return mCellNo
            End Get
            Set(ByVal Value As String)
                mCellNo = Value
                ' The international form and the error text are both recomputed here, so they
                ' follow the latest number.
                mE164No = MakeE164Number(mCellNo, RegionalInfo.MobileNumberLength, RegionalInfo.CountryCallingCode)
                If IsValidE164(mE164No) Then
                    mError = String.Empty
                Else
                    mError = "Kun mobilnr i Norge, Sverige eller Danmark er lov"
                End If
            End Set
        End Property

        Public ReadOnly Property E164Number As String
            Get
                Return mE164No
            End Get
        End Property

        ''' <summary>
        ''' Normalises first, while IsValidE164 expects digits that are already international.
        ''' </summary>
        Public Shared Function IsValid(CellNo As String) As Boolean
            If String.IsNullOrWhiteSpace(CellNo) Then Return False
            Dim E164 = MakeE164Number(CellNo, RegionalInfo.MobileNumberLength, RegionalInfo.CountryCallingCode)
            For Each s In ValidRegex
                If System.Text.RegularExpressions.Regex.Match(E164, s).Success = True Then Return True
            Next
            Return False
        End Function

        Public Shared Function IsValidE164(CellNo As String) As Boolean
            If String.IsNullOrWhiteSpace(CellNo) Then Return False
            For Each s In ValidRegex
                If System.Text.RegularExpressions.Regex.Match(CellNo, s).Success = True Then Return True
            Next
            Return False
        End Function

        ReadOnly Property [Error] As String Implements System.ComponentModel.IDataErrorInfo.Error
            Get
                Return mError
            End Get
        End Property

        ''' <summary>
        ''' Every column name gets the same text as Error.
        ''' </summary>
        ReadOnly Property Item(columnName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
            Get
                Return mError
            End Get
        End Property
    End Class
End Class
