' Checks the signature that CryptMisc.SignXMLRSA puts on a settings XML (Signature="01" + key version + RSA signature,
' on the root node). The signature is the maker's: it is checked against the maker's public key of that version,
' held in the code. No such key is in this repository and none is made here, so every file is refused.
Public NotInheritable Class XMLVerify

    Private Sub New()
    End Sub

    ' The maker's public RSA keys (CryptMisc key bytes) by key version.
    Private Shared ReadOnly PublicKeys As New Collections.Generic.Dictionary(Of Int32, Byte())

    Public Shared Function Verify(ByVal sXML As String) As Boolean
        Try
            Dim iPos As Int32 = sXML.IndexOf(" Signature=""01", StringComparison.Ordinal)
            If iPos < 0 Then Return False
            Dim iEnd As Int32 = sXML.IndexOf(""""c, iPos + 12)
            Dim sValue As String = sXML.Substring(iPos + 14, iEnd - iPos - 14)
            Dim sKey As Byte() = Nothing
            If Not PublicKeys.TryGetValue(Convert.ToInt32(sValue.Substring(0, 8), 16), sKey) Then Return False
            Dim sSignature(sValue.Length \ 2 - 5) As Byte
            For i As Int32 = 0 To sSignature.Length - 1
                sSignature(i) = Convert.ToByte(sValue.Substring(8 + 2 * i, 2), 16)
            Next
            Dim sSigned As String = sXML.Substring(0, iPos) & sXML.Substring(iEnd + 1)
            Return CryptMisc.VerifyRSA(sKey, GeneralConvert.String2Bytes(sSigned), sSignature)
        Catch
            Return False
        End Try
    End Function

End Class
