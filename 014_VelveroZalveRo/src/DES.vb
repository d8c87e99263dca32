' DES primitives used by CryptMisc: single DES and 3DES (EDE) in CBC mode with a zero IV and no padding,
' and the 3DES CBC-MAC. A keyset is the 8 key bytes of one DES stage.
Public NotInheritable Class DES

    Private Sub New()
    End Sub

    Public Shared Function MakeKeyset(ByVal sKey As Byte(), ByVal iOffset As Int32) As Byte()
        Dim sSet(7) As Byte
        ' Takes the 8 bytes starting at iOffset; BlockCopy throws if fewer than 8 remain.
        System.Buffer.BlockCopy(sKey, iOffset, sSet, 0, 8)
        Return sSet
    End Function

    Private Shared Function Transform(ByVal sKeyset As Byte(), ByVal bEncrypt As Boolean) As Security.Cryptography.ICryptoTransform
        Dim oDes As Security.Cryptography.DES = Security.Cryptography.DES.Create()
        ' Each transform handles a single block in ECB mode; CBC below does the chaining by hand,
        ' so the IV passed here plays no part.
        oDes.Mode = Security.Cryptography.CipherMode.ECB
        oDes.Padding = Security.Cryptography.PaddingMode.None
        If bEncrypt Then Return oDes.CreateEncryptor(sKeyset, New Byte(7) {})
        Return oDes.CreateDecryptor(sKeyset, New Byte(7) {})
    End Function

    ' CBC over src(iPos..iEnd-1) into dst(iPos..), each block through the given stages (True = encrypt).
    Private Shared Sub CBC(ByVal sDst As Byte(), ByVal sSrc As Byte(), ByVal iPos As Int32, ByVal iEnd As Int32, ByVal bEncrypt As Boolean, ByVal arrStages As Security.Cryptography.ICryptoTransform())
        ' sChain starts all zero, which gives the zero IV.
        Dim sChain(7) As Byte, sBlock(7) As Byte, sNext(7) As Byte
        ' Only whole 8-byte blocks are processed. For example, iPos 0 and iEnd 20 handle blocks 0
        ' and 8, and bytes 16 to 19 of sDst are left as they were.
        For iBlock As Int32 = iPos To iEnd - 8 Step 8
            System.Buffer.BlockCopy(sSrc, iBlock, sBlock, 0, 8)
            If bEncrypt Then
                For i As Int32 = 0 To 7 : sBlock(i) = sBlock(i) Xor sChain(i) : Next
            Else
                ' Decryption saves the ciphertext block before the stages overwrite sBlock,
                ' because that block is the next chain value. This also lets sDst and sSrc be the
                ' same array.
                System.Buffer.BlockCopy(sBlock, 0, sNext, 0, 8)
            End If
            For Each oStage As Security.Cryptography.ICryptoTransform In arrStages
                oStage.TransformBlock(sBlock, 0, 8, sBlock, 0)
            Next
            If bEncrypt Then
                System.Buffer.BlockCopy(sBlock, 0, sChain, 0, 8)
            Else
                For i As Int32 = 0 To 7 : sBlock(i) = sBlock(i) Xor sChain(i) : Next
                System.Buffer.BlockCopy(sNext, 0, sChain, 0, 8)
            End If
            System.Buffer.BlockCopy(sBlock, 0, sDst, iBlock, 8)
        Next
    End Sub

    Private Shared Function Stages(ByVal bEncrypt As Boolean, ByVal sKey1 As Byte(), ByVal sKey2 As Byte(), ByVal sKey3 As Byte()) As Security.Cryptography.ICryptoTransform()
        ' EDE: encrypt with key 1, decrypt with key 2, encrypt with key 3. Decryption runs the
        ' reverse stages in reverse order.
        If bEncrypt Then Return {Transform(sKey1, True), Transform(sKey2, False), Transform(sKey3, True)}
        Return {Transform(sKey3, False), Transform(sKey2, True), Transform(sKey1, False)}
    End Function

    Private Shared Function KeyStages(ByVal bEncrypt As Boolean, ByVal sKey As Byte()) As Security.Cryptography.ICryptoTransform()
        Dim sKey1 As Byte() = MakeKeyset(sKey, 0)
        ' A 16-byte key reuses key 1 as key 3 (two-key 3DES), and a 24-byte key supplies all three
        ' keys. A key shorter than 16 bytes makes MakeKeyset throw.
        Return Stages(bEncrypt, sKey1, MakeKeyset(sKey, 8), If(sKey.Length > 16, MakeKeyset(sKey, 16), sKey1))
    End Function

    Public Shared Sub DesEncryptCBCKeyset(ByVal sDst As Byte(), ByVal sSrc As Byte(), ByVal iLen As Int32, ByVal sKeyset As Byte())
        ' Always starts at offset 0 of the source, unlike the 3DES forms.
        CBC(sDst, sSrc, 0, iLen, True, {Transform(sKeyset, True)})
    End Sub

    Public Shared Sub DesDecryptCBCKeyset(ByVal sDst As Byte(), ByVal sSrc As Byte(), ByVal iLen As Int32, ByVal sKeyset As Byte())
        CBC(sDst, sSrc, 0, iLen, False, {Transform(sKeyset, False)})
    End Sub

    Public Shared Sub TripleDesEncryptCBCKey(ByVal sDst As Byte(), ByVal sSrc As Byte(), ByVal iPos As Int32, ByVal iEnd As Int32, ByVal sKey As Byte())
        CBC(sDst, sSrc, iPos, iEnd, True, KeyStages(True, sKey))
    End Sub

    Public Shared Sub TripleDesDecryptCBCKey(ByVal sDst As Byte(), ByVal sSrc As Byte(), ByVal iPos As Int32, ByVal iEnd As Int32, ByVal sKey As Byte())
        CBC(sDst, sSrc, iPos, iEnd, False, KeyStages(False, sKey))
    End Sub

    Public Shared Sub TripleDesEncryptCBCKeyset(ByVal sDst As Byte(), ByVal sSrc As Byte(), ByVal iPos As Int32, ByVal iEnd As Int32, ByVal sKey1 As Byte(), ByVal sKey2 As Byte(), ByVal sKey3 As Byte())
        CBC(sDst, sSrc, iPos, iEnd, True, Stages(True, sKey1, sKey2, sKey3))
    End Sub

    Public Shared Sub TripleDesDecryptCBCKeyset(ByVal sDst As Byte(), ByVal sSrc As Byte(), ByVal iPos As Int32, ByVal iEnd As Int32, ByVal sKey1 As Byte(), ByVal sKey2 As Byte(), ByVal sKey3 As Byte())
        CBC(sDst, sSrc, iPos, iEnd, False, Stages(False, sKey1, sKey2, sKey3))
    End Sub

    ' The MAC is the last block of the 3DES CBC encryption of src(iPos..iEnd-1).
    Public Shared Sub TripleDesMACKey(ByVal sMac As Byte(), ByVal sSrc As Byte(), ByVal iPos As Int32, ByVal iEnd As Int32, ByVal sKey As Byte())
        ' The temporary array is sized to iEnd so that block offsets match the source. For
        ' example, iPos 0 and iEnd 16 give the encrypted block at 8 to 15 as the MAC.
        Dim sTmp(iEnd - 1) As Byte
        CBC(sTmp, sSrc, iPos, iEnd, True, KeyStages(True, sKey))
        System.Buffer.BlockCopy(sTmp, iEnd - 8, sMac, 0, 8)
    End Sub

End Class
