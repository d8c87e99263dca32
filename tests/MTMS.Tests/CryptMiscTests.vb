' Checks CryptMisc's 3DES and RSA helpers by round-tripping a fixed message. It also pins the 3DES
' output byte for byte to .NET's TripleDES in CBC mode with a zero IV and PKCS7 padding, and
' checks that an RSA signature fails once the data changes. Each test gets its own copy of the
' Data field, because xUnit creates a new instance per test.
Imports System.Security.Cryptography

Public Class CryptMiscTests

    Private ReadOnly Data As Byte() = GeneralConvert.String2Bytes("MTMS terminal 0042 settings")

    <Fact>
    Public Sub TripleDesRoundTrip()
        Dim sKey As Byte() = CryptMisc.GenerateKey3DES()
        Dim sEnc As Byte() = CryptMisc.Crypt3DES(sKey, Data)
        ' The message is 27 characters. PKCS7 pads to the next multiple of the 8-byte block, so
        ' the output is 32 bytes. The comparison with .NET's encryptor below confirms this
        ' padding.
        Assert.Equal(32, sEnc.Length)
        Assert.NotEqual(Data, sEnc.Take(Data.Length).ToArray())
        Assert.Equal(Data, CryptMisc.Decrypt3DES(sKey, sEnc))
        ' The same key as .NET's 3DES in CBC mode with a zero IV.
        Using oDes As New TripleDESCryptoServiceProvider With {.Key = sKey, .IV = New Byte(7) {}, .Mode = CipherMode.CBC, .Padding = PaddingMode.PKCS7}
            Assert.Equal(oDes.CreateEncryptor().TransformFinalBlock(Data, 0, Data.Length), sEnc)
        End Using
        ' This pair is checked only by round trip, not against a reference cipher.
        Assert.Equal(Data, CryptMisc.Decrypt3xDES(sKey, CryptMisc.Crypt3xDES(sKey, Data)))
    End Sub

    <Fact>
    Public Sub RsaRoundTripAndSignature()
        Dim sKey As Byte() = CryptMisc.GenerateKeyRSA(1024)
        Dim sPublic As Byte() = CryptMisc.RSAParameters2Bytes(CryptMisc.RSAPublicParameters(CryptMisc.Bytes2RSAParameters(sKey)))
        ' 200 bytes is more than the 128-byte modulus of a 1024-bit key, so the round trip covers
        ' input that one RSA operation cannot carry.
        Dim sLong(199) As Byte
        For i As Integer = 0 To sLong.Length - 1 : sLong(i) = CByte(i) : Next
        Assert.Equal(sLong, CryptMisc.DecryptRSA(sKey, CryptMisc.EncryptRSA(sPublic, sLong)))
        Dim sSignature As Byte() = CryptMisc.SignRSA(sKey, Data)
        Assert.True(CryptMisc.VerifyRSA(sPublic, Data, sSignature))
        ' Flipping the lowest bit of the first byte is enough for verification to fail.
        Data(0) = Data(0) Xor CByte(1)
        Assert.False(CryptMisc.VerifyRSA(sPublic, Data, sSignature))
    End Sub

    <Fact>
    Public Sub DecryptRefusesDataThatIsNoWholeBlock()
        ' Nine bytes is not a multiple of the 8-byte block. Decrypt3DES must return Nothing rather
        ' than throw.
        Assert.Null(CryptMisc.Decrypt3DES(CryptMisc.GenerateKey3DES(), New Byte(8) {}))
    End Sub

End Class
