' Provides DES and triple-DES encryption, decryption and MAC helpers with PKCS7, zero or no
' padding, plus RSA encryption, signing, key serialization and an RSA signature written as an
' attribute into XML text. The shared DES methods pass a raw key to the DES module on each call.
' Static3DES and Static3xDES expand the key into keysets once in their constructors and reuse
' them. Shared RSA methods borrow a provider from a one-slot cache through AllocateRSA, import the
' caller's key blob, and hand the provider back with ReleaseRSA, while StaticRSA keeps one
' provider for its lifetime. Most public methods catch all exceptions and return Nothing or False
' instead of throwing.
Imports Velvero.ZalveRo.GeneralConvert

Public Class CryptMisc

    ''' <summary>
    ''' Signature shared by the padding-specific encryptors so they can sit in one lookup table.
    ''' </summary>
    Private Delegate Function KeyDataDelegate(ByVal sKey As Byte(), ByVal sData() As Byte) As Byte()
    ''' <summary>
    ''' Indexed directly by the integer value of PaddingMode: None is 1, PKCS7 is 2 and Zeros is 3.
    ''' Slot 0 stays empty, and only those three modes have an entry.
    ''' </summary>
    Private Shared ReadOnly Crypt3DESPadding() As KeyDataDelegate = {Nothing, AddressOf Crypt3DES_None, AddressOf Crypt3DES_PKCS7, AddressOf Crypt3DES_Zeros}

    ''' <summary>
    ''' Shared providers used only to produce random keys; the generators lock on them because
    ''' generating and then reading the key are two steps on shared state.
    ''' </summary>
    Private Shared ReadOnly KeyGeneratorDES As New System.Security.Cryptography.DESCryptoServiceProvider
    Private Shared ReadOnly KeyGenerator3DES As New System.Security.Cryptography.TripleDESCryptoServiceProvider

#Region " Generic DESEncrypt "

    ''' <summary>
    ''' Defaults to PKCS7 padding, which always adds between 1 and 8 bytes.
    ''' </summary>
    Public Shared Function Crypt3DES(ByVal sKey As Byte(), ByVal sData As Byte()) As Byte()
        Return Crypt3DES_PKCS7(sKey, sData)
    End Function

    Public Shared Function Crypt3DES(ByVal sKey As Byte(), ByVal sData As Byte(), ByVal ePad As Security.Cryptography.PaddingMode) As Byte()
        ' The mode's numeric value picks the table entry. There is no Try here, so a mode without
        ' an entry surfaces as an exception to the caller instead of Nothing.
        Return Crypt3DESPadding(ePad)(sKey, sData)
    End Function

#End Region

#Region " 3DESEncrypt "

    ''' <summary>
    ''' Pads with PKCS7 and encrypts with triple DES in CBC mode. The result is always a whole
    ''' number of 8-byte blocks and always longer than the input.
    ''' </summary>
    Public Shared Function Crypt3DES_PKCS7(ByVal sKey As Byte(), ByVal sData As Byte()) As Byte()
        Try
            ' iLen And 7 is the length modulo 8, so iPad runs from 1 to 8. For example, 13 bytes
            ' give 13 And 7 = 5, iPad 3 and a 16-byte buffer, while 16 bytes give iPad 8 and a
            ' 24-byte buffer, one full extra block.
            Dim iLen As Int32 = sData.Length, iPad As Integer = 8 - (iLen And 7), iPos As Integer = iLen + iPad, sTmp(iPos - 1) As Byte
            Buffer.BlockCopy(sData, 0, sTmp, 0, iLen)
            ' Each pad byte holds the pad count. The post-tested loop fits because iPad is never
            ' 0, and when it ends iLen equals the padded length.
            Do
                sTmp(iLen) = iPad : iLen += 1
            Loop While iLen < iPos
            ' Source and destination are the same buffer, so the padded copy is encrypted in place
            ' from offset 0 to the padded end.
            DES.TripleDesEncryptCBCKey(sTmp, sTmp, 0, iLen, sKey)
            Return sTmp
        Catch
            ' A null input and a failure inside the DES call both end here as Nothing.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Pads with zero bytes up to the next 8-byte boundary and adds nothing when the length is
    ''' already a multiple of 8. As a result, trailing zeros in the plaintext cannot be told apart
    ''' from padding after decryption.
    ''' </summary>
    Public Shared Function Crypt3DES_Zeros(ByVal sKey As Byte(), ByVal sData As Byte()) As Byte()
        Try
            Dim iLen As Int32 = sData.Length
            If (iLen And 7) = 0 Then Return Crypt3DES_None(sKey, sData) ' zeros not needed
            ' sTmp(iPos) allocates iPos + 1 bytes, which is the length rounded up to a multiple of
            ' 8. For example, 13 bytes give iPos 15 and a 16-byte buffer, and the new array's
            ' extra bytes are already zero.
            Dim iPos As Int32 = iLen + (7 - (iLen And 7)), sTmp(iPos) As Byte
            Buffer.BlockCopy(sData, 0, sTmp, 0, iLen)
            DES.TripleDesEncryptCBCKey(sTmp, sTmp, 0, sTmp.Length, sKey)
            Return sTmp
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Encrypts without padding into a new array of the same length and leaves the input untouched.
    ''' Nothing here checks that the length is block-aligned.
    ''' </summary>
    Public Shared Function Crypt3DES_None(ByVal sKey As Byte(), ByVal sData As Byte()) As Byte()
        Try
            ' For an empty input, sTmp(-1) declares an empty array.
            Dim iLen As Int32 = sData.Length, sTmp(iLen - 1) As Byte
            DES.TripleDesEncryptCBCKey(sTmp, sData, 0, iLen, sKey)
            Return sTmp
        Catch
            Return Nothing
        End Try
    End Function

#Region " 3DESEncrypt (In Place) "

    ''' <summary>
    ''' Encrypts sData in place from iPos to its end and reports success. The span must be a
    ''' multiple of 8 bytes, otherwise the buffer is left as is and False comes back. For example, a
    ''' 40-byte array with iPos 8 leaves 32 bytes and passes.
    ''' </summary>
    Public Shared Function OverCrypt3DES(ByVal sKey As Byte(), ByVal sData As Byte(), ByVal iPos As Int32) As Boolean
        Try
            Dim iLen As Int32 = sData.Length
            If ((iLen - iPos) And 7) = 0 Then
                ' The fourth argument is an end position, not a count, as the iEndPos overload
                ' shows.
                DES.TripleDesEncryptCBCKey(sData, sData, iPos, iLen, sKey)
                Return True
            Else
                Return False
            End If
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Works like the overload above but over the span from iPos up to iEndPos. That span must lie
    ''' within the array and be a multiple of 8 bytes long, and bytes outside it are untouched.
    ''' </summary>
    Public Shared Function OverCrypt3DES(ByVal sKey As Byte(), ByVal sData As Byte(), ByVal iPos As Int32, ByVal iEndPos As Int32) As Boolean
        Try
            If iEndPos <= sData.Length AndAlso ((iEndPos - iPos) And 7) = 0 Then
                DES.TripleDesEncryptCBCKey(sData, sData, iPos, iEndPos, sKey)
                Return True
            Else
                Return False
            End If
        Catch
            Return False
        End Try
    End Function

#End Region

#End Region

#Region " 3DESDecrypt "

    ''' <summary>
    ''' Reverses Crypt3DES with its default PKCS7 padding.
    ''' </summary>
    Public Shared Function Decrypt3DES(ByVal sKey As Byte(), ByVal sData As Byte()) As Byte()
        Return Decrypt3DES(sKey, sData, Security.Cryptography.PaddingMode.PKCS7)
    End Function

    ''' <summary>
    ''' None and Zeros decrypt the same way. Zero padding is not stripped, so the caller gets the
    ''' full block-aligned plaintext including any added zeros.
    ''' </summary>
    Public Shared Function Decrypt3DES(ByVal sKey As Byte(), ByVal sData As Byte(), ByVal ePad As Security.Cryptography.PaddingMode) As Byte()
        Try
            ' Empty and null input are refused up front, before any key work.
            If sData Is Nothing OrElse sData.Length = 0 Then Return Nothing

            Select Case ePad

                Case Security.Cryptography.PaddingMode.None, Security.Cryptography.PaddingMode.Zeros
                    Return Decrypt3DES_None(sKey, sData)

                Case Security.Cryptography.PaddingMode.PKCS7
                    ' The last decrypted byte is taken as the pad count. If Decrypt3DES_None
                    ' returned Nothing, reading its length throws and the Catch turns that into
                    ' Nothing.
                    Dim sTmp() As Byte = Decrypt3DES_None(sKey, sData), iPad As Int32 = sTmp(sTmp.Length - 1)
                    ' Counts above 8 cannot come from PKCS7 with 8-byte blocks, so such input is
                    ' rejected.
                    If iPad > 8 Then Return Nothing
                    ' Trims iPad bytes from the end, so a 16-byte result ending in 3 becomes 13
                    ' bytes. Only the last byte is read, and a value of 0 keeps the full length.
                    ReDim Preserve sTmp(sTmp.Length - iPad - 1)
                    Return sTmp

                Case Else
                    ' ANSI X9.23, ISO 10126 and any other mode get Nothing.
                    Return Nothing

            End Select
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Refuses lengths that are not a multiple of 8, then decrypts into a new array so the
    ''' ciphertext stays intact.
    ''' </summary>
    Private Shared Function Decrypt3DES_None(ByVal sKey As Byte(), ByVal sData As Byte()) As Byte()
        Try
            If (sData.Length And 7) <> 0 Then Return Nothing
            Dim sTmp(sData.Length - 1) As Byte
            DES.TripleDesDecryptCBCKey(sTmp, sData, 0, sData.Length, sKey)
            Return sTmp
        Catch
            Return Nothing
        End Try
    End Function

#Region " 3DESDecrypt (InPlace) "

    ''' <summary>
    ''' In-place counterpart of OverCrypt3DES: decrypts from iPos to the end when that span is a
    ''' multiple of 8 bytes. Any padding is left for the caller to handle.
    ''' </summary>
    Public Shared Function OverDecrypt3DES(ByVal sKey As Byte(), ByVal sData As Byte(), ByVal iPos As Int32) As Boolean
        Try
            Dim iLen As Int32 = sData.Length
            If ((iLen - iPos) And 7) = 0 Then
                DES.TripleDesDecryptCBCKey(sData, sData, iPos, iLen, sKey)
                Return True
            Else
                Return False
            End If
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Decrypts the span from iPos to iEndPos in place, under the same bounds and length rules as
    ''' the encrypting overload.
    ''' </summary>
    Public Shared Function OverDecrypt3DES(ByVal sKey As Byte(), ByVal sData As Byte(), ByVal iPos As Int32, ByVal iEndPos As Int32) As Boolean
        Try
            If iEndPos <= sData.Length AndAlso ((iEndPos - iPos) And 7) = 0 Then
                DES.TripleDesDecryptCBCKey(sData, sData, iPos, iEndPos, sKey)
                Return True
            Else
                Return False
            End If
        Catch
            Return False
        End Try
    End Function

#End Region

#End Region

#Region " 3DESSign "

    ''' <summary>
    ''' Converts the text with String2Bytes before computing the MAC, so signer and verifier must
    ''' convert text the same way.
    ''' </summary>
    Public Shared Function Sign3DES(ByVal sKey As Byte(), ByVal sData As String) As Byte()
        Try
            Return Sign3DES(sKey, String2Bytes(sData))
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Computes an 8-byte triple-DES MAC. It first zero-pads a copy of the data to a block
    ''' boundary; data whose length is already a multiple of 8, including empty data, is used as is.
    ''' </summary>
    Public Shared Function Sign3DES(ByVal sKey As Byte(), ByVal sData As Byte()) As Byte()
        Try
            Dim sTmp(7) As Byte
            If sData.Length Mod 8 = 0 Then
                DES.TripleDesMACKey(sTmp, sData, 0, sData.Length, sKey)
            Else
                ' sLoc(n) holds n + 1 bytes, so 10 bytes become 10 + 5 + 1 = 16. Working on a copy
                ' keeps the caller's array unpadded.
                Dim sLoc(sData.Length + (7 - sData.Length Mod 8)) As Byte
                Buffer.BlockCopy(sData, 0, sLoc, 0, sData.Length) : DES.TripleDesMACKey(sTmp, sLoc, 0, sLoc.Length, sKey)
            End If
            Return sTmp
        Catch
            Return Nothing
        End Try
    End Function

#End Region

#Region " GenerateKey for DES and 3DES "

    ''' <summary>
    ''' Returns a fresh random single-DES key from the shared provider.
    ''' </summary>
    Public Shared Function GenerateKeyDES() As Byte()
        Try
            ' The lock keeps another thread from generating a new key between GenerateKey and the
            ' read of Key.
            SyncLock KeyGeneratorDES
                KeyGeneratorDES.GenerateKey()
                Return KeyGeneratorDES.Key
            End SyncLock
        Catch
            Return Nothing
        End Try
    End Function

    Public Shared Function GenerateKey3DES() As Byte()
        ' 128 bits is the two-key form, giving a 16-byte key.
        Return GenerateKey3DES(128)
    End Function

    Public Shared Function GenerateKey3DES(ByVal iKeySize As Int32) As Byte()
        Try
            SyncLock KeyGenerator3DES
                ' A size the provider rejects throws and lands in the Catch. Because the provider
                ' is shared, each call sets its own size before generating.
                KeyGenerator3DES.KeySize = iKeySize
                KeyGenerator3DES.GenerateKey()
                Return KeyGenerator3DES.Key
            End SyncLock
        Catch
            Return Nothing
        End Try
    End Function

#End Region

#Region " 3xDESEncrypt "

    ''' <summary>
    ''' Builds triple DES from three separate single-DES CBC passes over the whole buffer, with a
    ''' two-key or three-key key, and defaults to PKCS7 padding.
    ''' </summary>
    Public Shared Function Crypt3xDES(ByVal sKey As Byte(), ByVal sData As Byte()) As Byte()
        Return Crypt3xDES(sKey, sData, Security.Cryptography.PaddingMode.PKCS7)
    End Function

    Public Shared Function Crypt3xDES(ByVal sKey As Byte(), ByVal sData As Byte(), ByVal ePad As Security.Cryptography.PaddingMode) As Byte()
        Try
            ' Unlike Crypt3DES, empty and null input return Nothing here.
            If sData Is Nothing OrElse sData.Length = 0 Then Return Nothing
            Select Case ePad

                Case Security.Cryptography.PaddingMode.None
                    Return Crypt3xDES_None(sKey, sData)

                Case Security.Cryptography.PaddingMode.PKCS7

                    ' Mod binds tighter than the minus, so iPad is 8 minus the remainder, from 1
                    ' to 8; for example, 5 bytes give iPad 3.
                    Dim iPad As Int32 = 8 - sData.Length Mod 8
                    If iPad = 0 Then iPad = 8
                    ' An upper bound of sData.Length + iPad - 1 means a length of sData.Length +
                    ' iPad, for example 5 + 3 = 8.
                    Dim sTmp(sData.Length + (iPad - 1)) As Byte
                    Buffer.BlockCopy(sData, 0, sTmp, 0, sData.Length)
                    ' Fills the last iPad bytes, from the end backwards, with the pad count.
                    For iLoop As Int32 = 1 To iPad
                        sTmp(sTmp.Length - iLoop) = iPad
                    Next
                    Return Crypt3xDES_None(sKey, sTmp)

                Case Security.Cryptography.PaddingMode.Zeros
                    ' Data that is already block-aligned gets no zeros.
                    If sData.Length Mod 8 = 0 Then Return Crypt3xDES_None(sKey, sData)
                    ' Uses the same rounding as Crypt3DES_Zeros: 13 bytes become a 16-byte array,
                    ' with the extra bytes left zero.
                    Dim sTmp(sData.Length + (7 - (sData.Length Mod 8))) As Byte
                    Buffer.BlockCopy(sData, 0, sTmp, 0, sData.Length)
                    Return Crypt3xDES_None(sKey, sTmp)

                ' Modes other than None, PKCS7 and Zeros are not supported.
                Case Else
                    Return Nothing

            End Select

        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Expands key bytes 0 to 7 and 8 to 15 into DES keysets. A third keyset comes from bytes 16 to
    ''' 23 only when the key is longer than 16 bytes, so a 16-byte key reuses the first keyset for
    ''' the last pass.
    ''' </summary>
    Private Shared Function Crypt3xDES_None(ByVal sKey As Byte(), ByVal sData As Byte()) As Byte()
        Try
            Dim arrKeyset1 As Byte() = DES.MakeKeyset(sKey, 0)
            Dim arrKeyset2 As Byte() = DES.MakeKeyset(sKey, 8)
            Dim arrKeyset3 As Byte() = arrKeyset1
            If sKey.Length > 16 Then arrKeyset3 = DES.MakeKeyset(sKey, 16)

            Dim iLen As Int32 = sData.Length, sTmp(iLen - 1) As Byte
            ' Encrypts with the first keyset, decrypts with the second and encrypts with the
            ' third. Decrypt3xDES_None undoes this encrypt-decrypt-encrypt order in reverse, and
            ' each later pass works on sTmp in place.
            DES.DesEncryptCBCKeyset(sTmp, sData, iLen, arrKeyset1)
            DES.DesDecryptCBCKeyset(sTmp, sTmp, iLen, arrKeyset2)
            DES.DesEncryptCBCKeyset(sTmp, sTmp, iLen, arrKeyset3)
            Return sTmp

        Catch
            Return Nothing
        End Try
    End Function

#End Region

#Region " 3xDESDecrypt "

    ''' <summary>
    ''' Reverses Crypt3xDES with PKCS7 padding.
    ''' </summary>
    Public Shared Function Decrypt3xDES(ByVal sKey As Byte(), ByVal sData As Byte()) As Byte()
        Return Decrypt3xDES(sKey, sData, Security.Cryptography.PaddingMode.PKCS7)
    End Function

    Public Shared Function Decrypt3xDES(ByVal sKey As Byte(), ByVal sData As Byte(), ByVal ePad As Security.Cryptography.PaddingMode) As Byte()
        Try
            If sData Is Nothing OrElse sData.Length = 0 Then Return Nothing

            Select Case ePad

                Case Security.Cryptography.PaddingMode.None, Security.Cryptography.PaddingMode.Zeros
                    ' Zero padding is not removed, matching Decrypt3DES.
                    Return Decrypt3xDES_None(sKey, sData)

                Case Security.Cryptography.PaddingMode.PKCS7
                    ' The last byte is the pad count. If the inner call returned Nothing, the
                    ' length read throws and the Catch returns Nothing.
                    Dim sTmp() As Byte = Decrypt3xDES_None(sKey, sData), iPad As Int32 = sTmp(sTmp.Length - 1)
                    If iPad > 8 Then Return Nothing
                    ReDim Preserve sTmp(sTmp.Length - iPad - 1)
                    Return sTmp

                Case Else
                    Return Nothing

            End Select
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Mirrors Crypt3xDES_None with the passes reversed: decrypt with the third keyset, encrypt
    ''' with the second, decrypt with the first. Changing the order of any step would not recover
    ''' the plaintext.
    ''' </summary>
    Public Shared Function Decrypt3xDES_None(ByVal sKey As Byte(), ByVal sData As Byte()) As Byte()
        Try
            Dim arrKeyset1 As Byte() = DES.MakeKeyset(sKey, 0)
            Dim arrKeyset2 As Byte() = DES.MakeKeyset(sKey, 8)
            Dim arrKeyset3 As Byte() = arrKeyset1
            If sKey.Length > 16 Then arrKeyset3 = DES.MakeKeyset(sKey, 16)

            Dim iLen As Int32 = sData.Length, sTmp(iLen - 1) As Byte
            DES.DesDecryptCBCKeyset(sTmp, sData, iLen, arrKeyset3)
            DES.DesEncryptCBCKeyset(sTmp, sTmp, iLen, arrKeyset2)
            DES.DesDecryptCBCKeyset(sTmp, sTmp, iLen, arrKeyset1)
            Return sTmp
        Catch
            Return Nothing
        End Try
    End Function

#End Region

#Region " Generic Crypt "

    ''' <summary>
    ''' Asks a throwaway RSA provider for the smallest key size it allows. It falls back to the
    ''' provider's current size when no ranges are listed, and to 1024 if the query throws.
    ''' </summary>
    Private Shared Function InitMinRSAKeySize() As Int32
        Try
            Dim oRSA As New Security.Cryptography.RSACryptoServiceProvider
            With oRSA.LegalKeySizes
                If oRSA.LegalKeySizes Is Nothing OrElse .Length < 1 Then Return oRSA.KeySize
                Return oRSA.LegalKeySizes(0).MinSize
            End With
        Catch
            Return 1024
        End Try
    End Function

    ''' <summary>
    ''' Evaluated once by the shared initializer. It is used only as the construction size for newly
    ''' built cached providers, whose keys are replaced by ImportParameters right after.
    ''' </summary>
    Private Shared ReadOnly MinRSAKeySize As Int32 = InitMinRSAKeySize()

    ''' <summary>
    ''' Holds at most one idle RSA provider between calls.
    ''' </summary>
    Private Shared RSACache As Object

    ''' <summary>
    ''' Exchange takes the cached provider and empties the slot in one atomic step, so two threads
    ''' never receive the same object from the cache. A thread that finds the slot empty builds a
    ''' new provider.
    ''' </summary>
    Private Shared Function AllocateRSA() As Security.Cryptography.RSACryptoServiceProvider
        ' Try to reuse a cached RSA object if possible
        Dim oRsa As System.Security.Cryptography.RSACryptoServiceProvider = System.Threading.Interlocked.Exchange(RSACache, Nothing)
        ' No cached RSA - create a new object
        If oRsa Is Nothing Then Return New Security.Cryptography.RSACryptoServiceProvider(MinRSAKeySize)
        Return oRsa
    End Function

    ''' <summary>
    ''' Borrows a provider and loads the given key into it. Callers that keep the result, such as
    ''' StaticRSA, never hand it back.
    ''' </summary>
    Private Shared Function AllocateRSA(ByRef oParams As System.Security.Cryptography.RSAParameters) As Security.Cryptography.RSACryptoServiceProvider
        Dim oRsa As System.Security.Cryptography.RSACryptoServiceProvider = AllocateRSA()
        oRsa.ImportParameters(oParams) : Return oRsa
    End Function

    ''' <summary>
    ''' Plain assignment into the slot, so a provider already cached is replaced and left to the
    ''' garbage collector. The stored object still holds its imported key, and each shown borrower
    ''' imports its own key before use.
    ''' </summary>
    Private Shared Sub ReleaseRSA(ByVal oRSA As Security.Cryptography.RSACryptoServiceProvider)
        RSACache = oRSA
    End Sub

#End Region

#Region " Generate New RSAKeyPair & RSAEncrypt based in bytes "

    ''' <summary>
    ''' Generates a 1024-bit key pair by default.
    ''' </summary>
    Public Shared Function GenerateKeyRSA() As Byte()
        Return GenerateKeyRSA(1024)
    End Function

    Public Shared Function GenerateKeyRSA(ByVal iKeySize As Int32) As Byte()
        Try
            ' Exports the private part as well, so the blob can be used for decrypting and signing
            ' as well as encrypting.
            Dim cRSA As New Security.Cryptography.RSACryptoServiceProvider(iKeySize), oParam As Security.Cryptography.RSAParameters = cRSA.ExportParameters(True)
            ' The serialized key is returned through the function name, and the provider is then
            ' placed in the shared cache for reuse.
            GenerateKeyRSA = RSAParameters2Bytes(oParam) : ReleaseRSA(cRSA)
        Catch
            Return Nothing
        End Try
    End Function

#Region " Encrypt "

    ''' <summary>
    ''' Uses PKCS#1 v1.5 padding unless OAEP is requested.
    ''' </summary>
    Public Shared Function EncryptRSA(ByVal sPublicKey As Byte(), ByVal sData As Byte()) As Byte()
        Return EncryptRSA(sPublicKey, sData, False)
    End Function

    ''' <summary>
    ''' Loads the key blob into a borrowed provider. If anything throws, the provider is not put
    ''' back, and the next AllocateRSA simply builds a new one.
    ''' </summary>
    Public Shared Function EncryptRSA(ByVal sPublicKey As Byte(), ByVal sData As Byte(), ByVal bPaddingOAEP As Boolean) As Byte()
        Try
            Dim cRSA As Security.Cryptography.RSACryptoServiceProvider = AllocateRSA()
            cRSA.ImportParameters(Bytes2RSAParameters(sPublicKey))
            EncryptRSA = EncryptRSA(cRSA, sData, bPaddingOAEP) : ReleaseRSA(cRSA)
        Catch
            Return Nothing
        End Try
    End Function

    Public Shared Function EncryptRSA(ByVal oRSA As Security.Cryptography.RSACryptoServiceProvider, ByVal sData As Byte()) As Byte()
        Return EncryptRSA(oRSA, sData, False)
    End Function

    ''' <summary>
    ''' Splits the data into chunks, RSA-encrypts each one separately and concatenates the results.
    ''' With a 1024-bit key each chunk is at most 1024 / 16 = 64 bytes and each encrypted chunk is
    ''' 128 bytes, so 150 bytes become chunks of 64, 64 and 22 and give 384 bytes of output.
    ''' </summary>
    Public Shared Function EncryptRSA(ByVal oRSA As Security.Cryptography.RSACryptoServiceProvider, ByVal sData As Byte(), ByVal bPaddingOAEP As Boolean) As Byte()
        Try
            Dim sSource As New System.IO.MemoryStream : sSource.SetLength(0)
            ' KeySize / 16 is a floating division rounded by CInt, so the chunk size is half the
            ' modulus length in bytes.
            Dim sTmp(CInt((oRSA.KeySize / 16) - 1)) As Byte, iPos As Integer = 0

            Do While iPos < sData.Length
                ' The last chunk shrinks to the bytes that are left. Discarding the old buffer is
                ' harmless because it is refilled next.
                If sData.Length - iPos < sTmp.Length Then ReDim sTmp((sData.Length - iPos) - 1)
                Buffer.BlockCopy(sData, iPos, sTmp, 0, sTmp.Length)

                Dim sEncryptBuffer As Byte() = oRSA.Encrypt(sTmp, bPaddingOAEP)
                sSource.Write(sEncryptBuffer, 0, sEncryptBuffer.Length)
                iPos += sTmp.Length
            Loop

            ' GetBuffer returns the stream's internal array, which can be longer than the data
            ' written, so the result is cut to the stream length. Empty input yields an empty
            ' array.
            Dim sRes As Byte() = sSource.GetBuffer
            ReDim Preserve sRes(CInt(sSource.Length - 1))
            Return sRes
        Catch
            Return Nothing
        End Try
    End Function

#End Region

#Region " Decrypt "

    ''' <summary>
    ''' Uses PKCS#1 v1.5 padding by default, which must match the padding chosen for encryption.
    ''' </summary>
    Public Shared Function DecryptRSA(ByVal sKey As Byte(), ByVal sEncData As Byte()) As Byte()
        Return DecryptRSA(sKey, sEncData, False)
    End Function

    ''' <summary>
    ''' Needs a private-key blob, such as one written by RSAParameters2Bytes from a full key pair.
    ''' </summary>
    Public Shared Function DecryptRSA(ByVal sKey As Byte(), ByVal sEncData As Byte(), ByVal bPaddingOAEP As Boolean) As Byte()
        Try
            Dim cRSA As Security.Cryptography.RSACryptoServiceProvider = AllocateRSA()
            cRSA.ImportParameters(Bytes2RSAParameters(sKey))
            DecryptRSA = DecryptRSA(cRSA, sEncData, bPaddingOAEP) : ReleaseRSA(cRSA) : Exit Function
        Catch
            Return Nothing
        End Try
    End Function

    Public Shared Function DecryptRSA(ByVal oRSA As Security.Cryptography.RSACryptoServiceProvider, ByVal sEncData As Byte()) As Byte()
        Return DecryptRSA(oRSA, sEncData, False)
    End Function

    ''' <summary>
    ''' Undoes EncryptRSA chunk by chunk. Each ciphertext block is KeySize / 8 bytes (128 for a
    ''' 1024-bit key) and decrypts to one plaintext chunk. Input is expected as whole blocks, which
    ''' is what EncryptRSA produces, and any failure returns Nothing.
    ''' </summary>
    Public Shared Function DecryptRSA(ByVal oRSA As Security.Cryptography.RSACryptoServiceProvider, ByVal sEncData As Byte(), ByVal bPaddingOAEP As Boolean) As Byte()
        Try

            Dim sSource As New System.IO.MemoryStream : sSource.SetLength(0)
            Dim sTmp(CInt((oRSA.KeySize / 8) - 1)) As Byte, iPos As Integer = 0

            Do While iPos < sEncData.Length
                If sEncData.Length - iPos < sTmp.Length Then ReDim sTmp(sEncData.Length - iPos)
                Buffer.BlockCopy(sEncData, iPos, sTmp, 0, sTmp.Length)
                Dim sEncryptBuffer As Byte() = oRSA.Decrypt(sTmp, bPaddingOAEP)
                sSource.Write(sEncryptBuffer, 0, sEncryptBuffer.Length)
                iPos += sTmp.Length
            Loop

            ' The result is trimmed to the written length, as in EncryptRSA.
            Dim sRes As Byte() = sSource.GetBuffer
            ReDim Preserve sRes(CInt(sSource.Length - 1))
            Return sRes
        Catch
            Return Nothing
        End Try
    End Function

#End Region

#End Region

#Region " RSASign based in bytes "

    ''' <summary>
    ''' Hashes with SHA-1 and signs the hash with PKCS#1 v1.5 under the private key in sKey.
    ''' </summary>
    Public Shared Function SignRSA(ByVal sKey As Byte(), ByVal sData As Byte()) As Byte()
        Try

            Dim oSignature As New Security.Cryptography.SHA1CryptoServiceProvider
            Return CreateSignatureRSA(sKey, oSignature.ComputeHash(sData), "SHA1")

        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' sHashName must name the algorithm that produced sHash, because the formatter uses that name
    ''' to build the signed digest info.
    ''' </summary>
    Public Shared Function CreateSignatureRSA(ByVal sKey As Byte(), ByVal sHash As Byte(), ByVal sHashName As String) As Byte()
        Try

            Dim cRSA As Security.Cryptography.RSACryptoServiceProvider = AllocateRSA()
            ' Requires the private fields of the key blob.
            cRSA.ImportParameters(Bytes2RSAParameters(sKey))
            Dim oSignature As New Security.Cryptography.SHA1CryptoServiceProvider
            Dim oRSAF As New Security.Cryptography.RSAPKCS1SignatureFormatter(cRSA)
            ' The signature goes out through the function name so that ReleaseRSA still runs
            ' before leaving.
            oRSAF.SetHashAlgorithm(sHashName) : CreateSignatureRSA = oRSAF.CreateSignature(sHash)
            ReleaseRSA(cRSA) : Exit Function
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Counterpart of SignRSA: hashes with SHA-1 and checks the signature. Any exception, such as
    ''' from an unreadable key blob, gives False.
    ''' </summary>
    Public Shared Function VerifyRSA(ByVal sPublicKey As Byte(), ByVal sData As Byte(), ByVal sSignature As Byte()) As Boolean
        Try

            Dim oSignature As New Security.Cryptography.SHA1CryptoServiceProvider
            Return VerifySignatureRSA(sPublicKey, oSignature.ComputeHash(sData), "SHA1", sSignature)

        Catch
            Return False
        End Try
    End Function

    Public Shared Function VerifySignatureRSA(ByVal sPublicKey As Byte(), ByVal sHash As Byte(), ByVal sHashName As String, ByVal sSignature As Byte()) As Boolean
        Try

            Dim cRSA As Security.Cryptography.RSACryptoServiceProvider = AllocateRSA()
            ' Only Exponent and Modulus are imported, so a full key-pair blob works here as well
            ' as a public one.
            cRSA.ImportParameters(RSAPublicParameters(Bytes2RSAParameters(sPublicKey)))
            Dim oRSAD As New Security.Cryptography.RSAPKCS1SignatureDeformatter(cRSA)
            oRSAD.SetHashAlgorithm(sHashName) : VerifySignatureRSA = oRSAD.VerifySignature(sHash, sSignature)
            ReleaseRSA(cRSA) : Exit Function
        Catch
            Return False
        End Try
    End Function

#End Region

#Region " RSAIO & XML "

#Region " IO for MemoryStream "

    ''' <summary>
    ''' Writes an array for ByteArrayReadVar to read back. Nothing becomes a bare 0, so the reader
    ''' sees a length of zero.
    ''' </summary>
    Private Shared Sub ByteArrayWriteVar(ByVal oBuffer As UnsafeBufferAllocatedDynamic, ByVal arrData As Byte())
        If arrData Is Nothing Then
            oBuffer.Write(0)
        Else
            oBuffer.WriteVar(arrData)
        End If
    End Sub

    ''' <summary>
    ''' Reads an Int32 length, then that many bytes. A zero or negative length yields Nothing rather
    ''' than an empty array.
    ''' </summary>
    Private Shared Function ByteArrayReadVar(ByVal oBuffer As UnsafeBufferReader) As Byte()
        Dim iLen As Int32 = oBuffer.ReadInteger
        If iLen <= 0 Then Return Nothing
        Return oBuffer.Read(iLen)
    End Function

#End Region

#Region " Export Keys to Bytes "

    ''' <summary>
    ''' Serializes all eight RSA fields in a fixed order, which Bytes2RSAParameters reads back in
    ''' the same order; changing one without the other breaks every stored key blob. Private fields
    ''' missing from a public key are written as empty entries, so one format covers both kinds of
    ''' key.
    ''' </summary>
    Public Shared Function RSAParameters2Bytes(ByRef oParams As Security.Cryptography.RSAParameters) As Byte()
        Try
            Dim oBuf As New UnsafeBufferAllocatedDynamic(256)
            ByteArrayWriteVar(oBuf, oParams.D) : ByteArrayWriteVar(oBuf, oParams.DP)
            ByteArrayWriteVar(oBuf, oParams.DQ) : ByteArrayWriteVar(oBuf, oParams.Exponent)
            ByteArrayWriteVar(oBuf, oParams.InverseQ) : ByteArrayWriteVar(oBuf, oParams.Modulus)
            ByteArrayWriteVar(oBuf, oParams.P) : ByteArrayWriteVar(oBuf, oParams.Q)
            Return oBuf.Read()
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fields are read in the order RSAParameters2Bytes wrote them, and the With initializers are
    ''' evaluated left to right, which keeps that order. On failure, Nothing converts to a default
    ''' RSAParameters with every field Nothing.
    ''' </summary>
    Public Shared Function Bytes2RSAParameters(ByVal sData As Byte()) As Security.Cryptography.RSAParameters
        Try
            Dim oBuf As New UnsafeBufferReader(sData)
            Return New Security.Cryptography.RSAParameters() With {.D = ByteArrayReadVar(oBuf), .DP = ByteArrayReadVar(oBuf), .DQ = ByteArrayReadVar(oBuf), .Exponent = ByteArrayReadVar(oBuf), .InverseQ = ByteArrayReadVar(oBuf), .Modulus = ByteArrayReadVar(oBuf), .P = ByteArrayReadVar(oBuf), .Q = ByteArrayReadVar(oBuf)}
        Catch
            Return Nothing
        End Try
    End Function

#End Region

#Region " Export Parameters "

    ''' <summary>
    ''' Copies only the public fields. The arrays are shared by reference, not cloned.
    ''' </summary>
    Public Shared Function RSAPublicParameters(ByRef oKeyPair As Security.Cryptography.RSAParameters) As Security.Cryptography.RSAParameters
        Try
            Return New Security.Cryptography.RSAParameters() With {.Exponent = oKeyPair.Exponent, .Modulus = oKeyPair.Modulus}
        Catch
            Return Nothing
        End Try
    End Function

#End Region

#Region " XML signatures "

    ''' <summary>
    ''' Signs XML text by inserting a Signature attribute into the first tag that starts with the
    ''' given root name. The attribute holds the fixed prefix 01, the hex key version from Int2Hex
    ''' and the hex SHA-1 RSA signature. The hashed text is the whole string without any Signature
    ''' attribute, so a verifier must remove the attribute the same way before checking.
    ''' </summary>
    Public Shared Function SignXMLRSA(ByVal sKey As Byte(), ByVal iKeyVersion As Int32, ByVal sXML As String, ByVal sRootNode As String) As String
        Try
            ' InStr is 1-based and returns 0 when the text is absent.
            Dim sTmp As String, iPos As Int32 = InStr(sXML, "<" & sRootNode & " Signature=""")
            If iPos > 0 Then
                ' When an old signature attribute exists, the text before it and the text after
                ' its closing quote are joined around a bare root tag opening. Re-signing
                ' therefore replaces the old signature instead of signing over it.
                sTmp = CutString(sXML, "<" & sRootNode & " Signature=""") : sTmp &= "<" & sRootNode
                CutString(sXML, """") : sTmp &= sXML : sXML = sTmp
            End If

            iPos = InStr(sXML, "<" & sRootNode)
            If iPos < 0 Then Return Nothing
            Dim sData As Byte() = String2Bytes(sXML)
            ' Signs the attribute-free text, then keeps everything before the root tag unchanged.
            Dim sSignature As Byte() = SignRSA(sKey, sData) : sTmp = Left(sXML, iPos - 1)
            ' For example, a tag <a x="1"> becomes <a Signature="01..." x="1">, with the attribute
            ' placed right after the element name.
            sTmp &= "<" & sRootNode & " Signature=""01" & Int2Hex(iKeyVersion) & Bytes2Hex(sSignature) & """"
            ' Mid is 1-based, so the copy resumes right after the tag name.
            sTmp &= Mid(sXML, iPos + Len("<" & sRootNode))
            Return sTmp
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Finds the root element name by parsing the text, then signs with the four-argument overload.
    ''' Text longer than two characters that does not begin with &lt;? is cut to start at its first
    ''' &lt;?, and such text without any &lt;? returns Nothing.
    ''' </summary>
    Public Shared Function SignXMLRSA(ByVal sKey As Byte(), ByVal iKeyVersion As Int32, ByVal sXML As String) As String
        Try
            If sXML.Length > 2 AndAlso Left(sXML, 2) <> "<?" Then
                Dim iPos As Int32 = InStr(sXML, "<?")
                If iPos <= 0 Then Return Nothing
                sXML = Mid(sXML, iPos)
            End If
            Dim oDoc As New Xml.XmlDocument
            ' The name of the document's last top-level node is taken as the root name. Malformed
            ' XML throws in LoadXml and returns Nothing.
            oDoc.LoadXml(sXML) : Dim sRootName As String = oDoc.LastChild.Name
            If sRootName Is Nothing Then Return Nothing
            Return SignXMLRSA(sKey, iKeyVersion, sXML, sRootName)
        Catch
            Return Nothing
        End Try
    End Function

#End Region

#End Region

#Region " Static3DES "

    ''' <summary>
    ''' Triple-DES engine that expands the key once into three keysets in the constructor, for
    ''' repeated use with the same key.
    ''' </summary>
    Public Class Static3DES

        Private ReadOnly KeySet1 As Byte()
        Private ReadOnly KeySet2 As Byte()
        Private ReadOnly KeySet3 As Byte()

        ''' <summary>
        ''' A 16-byte key reuses the first keyset as the third, and a 24-byte key gets its own third
        ''' keyset. A null key leaves all three keysets Nothing, and any other length leaves only
        ''' the third one Nothing.
        ''' </summary>
        Public Sub New(ByVal sKey As Byte())
            If sKey Is Nothing Then Return
            KeySet1 = DES.MakeKeyset(sKey, 0)
            KeySet2 = DES.MakeKeyset(sKey, 8)
            If sKey.Length = 24 Then
                KeySet3 = DES.MakeKeyset(sKey, 16)
            ElseIf sKey.Length = 16 Then
                KeySet3 = KeySet1
            End If
        End Sub

        Public Function Crypt3DES(ByVal sData As Byte()) As Byte()
            Return Crypt3DES_PKCS7(sData)
        End Function

        ''' <summary>
        ''' Unlike the shared Crypt3DES, any mode other than None or Zeros falls back to PKCS7
        ''' instead of going through a table.
        ''' </summary>
        Public Function Crypt3DES(ByVal sData As Byte(), ByVal ePad As Security.Cryptography.PaddingMode) As Byte()
            Select Case ePad
                Case Security.Cryptography.PaddingMode.None
                    Return Crypt3DES_None(sData)
                Case Security.Cryptography.PaddingMode.Zeros
                    Return Crypt3DES_Zeros(sData)
                Case Else
                    Return Crypt3DES_PKCS7(sData)
            End Select
        End Function

        ''' <summary>
        ''' Applies the same PKCS7 padding as the shared version, then encrypts with the precomputed
        ''' keysets; for example, 13 bytes gain 3 pad bytes of value 3.
        ''' </summary>
        Public Function Crypt3DES_PKCS7(ByVal sData As Byte()) As Byte()
            Try
                Dim iLen As Int32 = sData.Length, iPad As Integer = 8 - (iLen And 7), iPos As Integer = iLen + iPad, sTmp(iPos - 1) As Byte
                Buffer.BlockCopy(sData, 0, sTmp, 0, iLen)
                Do
                    sTmp(iLen) = iPad : iLen += 1
                Loop While iLen < iPos
                DES.TripleDesEncryptCBCKeyset(sTmp, sTmp, 0, iLen, KeySet1, KeySet2, KeySet3)
                Return sTmp
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Zero-pads to the next multiple of 8, as the shared Crypt3DES_Zeros does, and adds
        ''' nothing to aligned input.
        ''' </summary>
        Public Function Crypt3DES_Zeros(ByVal sData As Byte()) As Byte()
            Try
                Dim iLen As Int32 = sData.Length
                If (iLen And 7) = 0 Then Return Crypt3DES_None(sData)
                Dim iPos As Int32 = iLen + (7 - (iLen And 7)), sTmp(iPos) As Byte
                Buffer.BlockCopy(sData, 0, sTmp, 0, iLen)
                DES.TripleDesEncryptCBCKeyset(sTmp, sTmp, 0, sTmp.Length, KeySet1, KeySet2, KeySet3)
                Return sTmp
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Encrypts into a new array of equal length without padding or any length check.
        ''' </summary>
        Public Function Crypt3DES_None(ByVal sData As Byte()) As Byte()
            Try
                Dim iLen As Int32 = sData.Length, sTmp(iLen - 1) As Byte
                DES.TripleDesEncryptCBCKeyset(sTmp, sData, 0, iLen, KeySet1, KeySet2, KeySet3)
                Return sTmp
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Encrypts in place from iPos to the end. The span must be a multiple of 8 bytes, or False
        ''' comes back with the buffer untouched.
        ''' </summary>
        Public Function OverCrypt3DES(ByVal sData As Byte(), ByVal iPos As Int32) As Boolean
            Try
                Dim iLen As Int32 = sData.Length
                If ((iLen - iPos) And 7) = 0 Then
                    DES.TripleDesEncryptCBCKeyset(sData, sData, iPos, iLen, KeySet1, KeySet2, KeySet3)
                    Return True
                Else
                    Return False
                End If
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Encrypts in place from iPos up to iEndPos, which must not pass the array end, with the
        ''' span a multiple of 8 bytes.
        ''' </summary>
        Public Function OverCrypt3DES(ByVal sData As Byte(), ByVal iPos As Int32, ByVal iEndPos As Int32) As Boolean
            Try
                If iEndPos <= sData.Length AndAlso ((iEndPos - iPos) And 7) = 0 Then
                    DES.TripleDesEncryptCBCKeyset(sData, sData, iPos, iEndPos, KeySet1, KeySet2, KeySet3)
                    Return True
                Else
                    Return False
                End If
            Catch
                Return False
            End Try
        End Function

        Public Function Decrypt3DES(ByVal sData As Byte()) As Byte()
            Return Decrypt3DES_PKCS7(sData)
        End Function

        ''' <summary>
        ''' Any mode other than None or Zeros is treated as PKCS7, whereas the shared Decrypt3DES
        ''' returns Nothing for those modes.
        ''' </summary>
        Public Function Decrypt3DES(ByVal sData As Byte(), ByVal ePad As Security.Cryptography.PaddingMode) As Byte()
            Try
                If sData Is Nothing OrElse sData.Length = 0 Then Return Nothing

                Select Case ePad

                    Case Security.Cryptography.PaddingMode.None, Security.Cryptography.PaddingMode.Zeros
                        Return Decrypt3DES_None(sData)

                    Case Else
                        Return Decrypt3DES_PKCS7(sData)

                End Select
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Refuses unaligned lengths and decrypts into a new array with the cached keysets.
        ''' </summary>
        Private Function Decrypt3DES_None(ByVal sData As Byte()) As Byte()
            Try
                If (sData.Length And 7) <> 0 Then Return Nothing
                Dim sTmp(sData.Length - 1) As Byte
                DES.TripleDesDecryptCBCKeyset(sTmp, sData, 0, sData.Length, KeySet1, KeySet2, KeySet3)
                Return sTmp
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Empty input decrypts to an empty array, and the read of its last byte then throws and
        ''' yields Nothing.
        ''' </summary>
        Private Function Decrypt3DES_PKCS7(ByVal sData As Byte()) As Byte()
            Try
                Dim sTmp() As Byte = Decrypt3DES_None(sData), iPad As Int32 = sTmp(sTmp.Length - 1)
                ' Pad counts above 8 are rejected. Only the last byte is read, and a value of 0
                ' keeps the full length.
                If iPad > 8 Then Return Nothing
                ReDim Preserve sTmp(sTmp.Length - iPad - 1)
                Return sTmp
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Decrypts in place from iPos to the end under the same 8-byte span rule as OverCrypt3DES.
        ''' </summary>
        Public Function OverDecrypt3DES(ByVal sData As Byte(), ByVal iPos As Int32) As Boolean
            Try
                Dim iLen As Int32 = sData.Length
                If ((iLen - iPos) And 7) = 0 Then
                    DES.TripleDesDecryptCBCKeyset(sData, sData, iPos, iLen, KeySet1, KeySet2, KeySet3)
                    Return True
                Else
                    Return False
                End If
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Decrypts in place from iPos up to iEndPos, with the same bounds and alignment checks as
        ''' the encrypting overload.
        ''' </summary>
        Public Function OverDecrypt3DES(ByVal sData As Byte(), ByVal iPos As Int32, ByVal iEndPos As Int32) As Boolean
            Try
                If iEndPos <= sData.Length AndAlso ((iEndPos - iPos) And 7) = 0 Then
                    DES.TripleDesDecryptCBCKeyset(sData, sData, iPos, iEndPos, KeySet1, KeySet2, KeySet3)
                    Return True
                Else
                    Return False
                End If
            Catch
                Return False
            End Try
        End Function

    End Class

#End Region

#Region " Static3xDES "

    ''' <summary>
    ''' Keyset-cached version of the three-pass Crypt3xDES scheme. The shared Crypt3xDES_None reuses
    ''' the first keyset for any key of 16 bytes or fewer, whereas this constructor sets a third
    ''' keyset only for key lengths 16 and 24.
    ''' </summary>
    Public Class Static3xDES

        Private ReadOnly KeySet1 As Byte()
        Private ReadOnly KeySet2 As Byte()
        Private ReadOnly KeySet3 As Byte()

        Public Sub New(ByVal sKey As Byte())
            If sKey Is Nothing Then Return
            KeySet1 = DES.MakeKeyset(sKey, 0)
            KeySet2 = DES.MakeKeyset(sKey, 8)
            If sKey.Length = 24 Then
                KeySet3 = DES.MakeKeyset(sKey, 16)
            ElseIf sKey.Length = 16 Then
                KeySet3 = KeySet1
            End If
        End Sub

        Public Function Crypt3xDES(ByVal sData As Byte()) As Byte()
            Return Crypt3xDES(sData, Security.Cryptography.PaddingMode.PKCS7)
        End Function

        ''' <summary>
        ''' Uses the same padding rules as the shared Crypt3xDES: PKCS7 adds 1 to 8 bytes, Zeros
        ''' rounds up to a multiple of 8, and other modes give Nothing.
        ''' </summary>
        Public Function Crypt3xDES(ByVal sData As Byte(), ByVal ePad As Security.Cryptography.PaddingMode) As Byte()
            Try
                If sData Is Nothing OrElse sData.Length = 0 Then Return Nothing
                Select Case ePad

                    Case Security.Cryptography.PaddingMode.None
                        Return Crypt3xDES_None(sData)

                    Case Security.Cryptography.PaddingMode.PKCS7

                        Dim iPad As Int32 = 8 - sData.Length Mod 8
                        If iPad = 0 Then iPad = 8
                        Dim sTmp(sData.Length + (iPad - 1)) As Byte
                        Buffer.BlockCopy(sData, 0, sTmp, 0, sData.Length)
                        For iLoop As Int32 = 1 To iPad
                            sTmp(sTmp.Length - iLoop) = iPad
                        Next
                        Return Crypt3xDES_None(sTmp)

                    Case Security.Cryptography.PaddingMode.Zeros
                        If sData.Length Mod 8 = 0 Then Return Crypt3xDES_None(sData)
                        Dim sTmp(sData.Length + (7 - (sData.Length Mod 8))) As Byte
                        Buffer.BlockCopy(sData, 0, sTmp, 0, sData.Length)
                        Return Crypt3xDES_None(sTmp)

                    Case Else
                        Return Nothing

                End Select

            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Encrypt-decrypt-encrypt with keysets one, two and three, each pass running over the
        ''' whole buffer.
        ''' </summary>
        Public Function Crypt3xDES_None(ByVal sData As Byte()) As Byte()
            Try
                Dim iLen As Int32 = sData.Length, sTmp(iLen - 1) As Byte
                DES.DesEncryptCBCKeyset(sTmp, sData, iLen, KeySet1)
                DES.DesDecryptCBCKeyset(sTmp, sTmp, iLen, KeySet2)
                DES.DesEncryptCBCKeyset(sTmp, sTmp, iLen, KeySet3)
                Return sTmp
            Catch
                Return Nothing
            End Try
        End Function

        Public Function Decrypt3xDES(ByVal sData As Byte()) As Byte()
            Return Decrypt3xDES(sData, Security.Cryptography.PaddingMode.PKCS7)
        End Function

        ''' <summary>
        ''' None and Zeros both return the raw aligned plaintext, and PKCS7 strips the count given
        ''' by the last byte.
        ''' </summary>
        Public Function Decrypt3xDES(ByVal sData As Byte(), ByVal ePad As Security.Cryptography.PaddingMode) As Byte()
            Try
                If sData Is Nothing OrElse sData.Length = 0 Then Return Nothing

                Select Case ePad

                    Case Security.Cryptography.PaddingMode.None, Security.Cryptography.PaddingMode.Zeros
                        Return Decrypt3xDES_None(sData)

                    Case Security.Cryptography.PaddingMode.PKCS7
                        ' A failed inner decrypt returns Nothing, whose length read throws into
                        ' the Catch.
                        Dim sTmp() As Byte = Decrypt3xDES_None(sData), iPad As Int32 = sTmp(sTmp.Length - 1)
                        If iPad > 8 Then Return Nothing
                        ReDim Preserve sTmp(sTmp.Length - iPad - 1)
                        Return sTmp

                    Case Else
                        Return Nothing

                End Select
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Runs the passes of Crypt3xDES_None in reverse order with the matching opposite
        ''' operations.
        ''' </summary>
        Public Function Decrypt3xDES_None(ByVal sData As Byte()) As Byte()
            Try
                Dim iLen As Int32 = sData.Length, sTmp(iLen - 1) As Byte
                DES.DesDecryptCBCKeyset(sTmp, sData, iLen, KeySet3)
                DES.DesEncryptCBCKeyset(sTmp, sTmp, iLen, KeySet2)
                DES.DesDecryptCBCKeyset(sTmp, sTmp, iLen, KeySet1)
                Return sTmp
            Catch
                Return Nothing
            End Try
        End Function

    End Class

#End Region

#Region " RSASignStatic "

    ''' <summary>
    ''' Keeps one RSA provider with a PKCS#1 v1.5 signature formatter and deformatter bound to it,
    ''' plus the hash algorithm that SignRSA and VerifyRSA apply to raw data.
    ''' </summary>
    Public Class StaticRSA

        Private ReadOnly RSA As Security.Cryptography.RSACryptoServiceProvider
        Private ReadOnly RSAFormatter As Security.Cryptography.RSAPKCS1SignatureFormatter
        Private ReadOnly RSADeFormatter As Security.Cryptography.RSAPKCS1SignatureDeformatter

        ''' <summary>
        ''' Hash and _HashName must describe the same algorithm; SetHashAlgorithm sets both
        ''' together.
        ''' </summary>
        Private Hash As Security.Cryptography.HashAlgorithm
        Private _HashName As String

        Public ReadOnly Property HashName As String
            Get
                Return _HashName
            End Get
        End Property

        Public Sub New(ByRef oParams As Security.Cryptography.RSAParameters)
            ' Takes a provider from the shared cache and keeps it for the object's lifetime
            ' without releasing it.
            Me.New(AllocateRSA(oParams))
        End Sub

        Public Sub New(ByVal iKeySize As Int32)
            ' Creates a new provider with a freshly generated key of the given size.
            Me.New(New Security.Cryptography.RSACryptoServiceProvider(iKeySize))
        End Sub

        Public Sub New(ByVal oRSA As Security.Cryptography.RSACryptoServiceProvider)
            ' The formatter and deformatter hold this same provider, so a later ImportParameters
            ' changes the key they use.
            Me.RSA = oRSA : RSAFormatter = New Security.Cryptography.RSAPKCS1SignatureFormatter(oRSA)
            RSADeFormatter = New Security.Cryptography.RSAPKCS1SignatureDeformatter(oRSA)
            ' The default hash is SHA-1, matching the shared SignRSA and VerifyRSA.
            SetHashAlgorithm(New Security.Cryptography.SHA1CryptoServiceProvider, "SHA1")
        End Sub

        Public Sub SetHashAlgorithm(ByVal oHash As Security.Cryptography.HashAlgorithm, ByVal sName As String)
            ' Name and algorithm are set in one place so that the digest info built from the name
            ' matches the hash that SignRSA computes.
            Me.Hash = oHash : Me._HashName = sName : RSAFormatter.SetHashAlgorithm(sName) : RSADeFormatter.SetHashAlgorithm(sName)
        End Sub

        Public Function ExportParameters(ByVal bIncludePrivateKey As Boolean) As Security.Cryptography.RSAParameters
            ' With True the export includes the private fields, which RSAParameters2Bytes can
            ' serialize.
            Return RSA.ExportParameters(bIncludePrivateKey)
        End Function

        Public Sub ImportParameters(ByRef oParams As Security.Cryptography.RSAParameters)
            RSA.ImportParameters(oParams)
        End Sub

        Public Function EncryptRSA(ByVal sData As Byte()) As Byte()
            ' Delegates to the shared chunking encryptor with the held provider.
            Return CryptMisc.EncryptRSA(RSA, sData)
        End Function

        Public Function EncryptRSA(ByVal sData As Byte(), ByVal bPaddingOAEP As Boolean) As Byte()
            Return CryptMisc.EncryptRSA(RSA, sData, bPaddingOAEP)
        End Function

        Public Function DecryptRSA(ByVal sEncData As Byte()) As Byte()
            Return CryptMisc.DecryptRSA(RSA, sEncData)
        End Function

        Public Function DecryptRSA(ByVal sEncData As Byte(), ByVal bPaddingOAEP As Boolean) As Byte()
            Return CryptMisc.DecryptRSA(RSA, sEncData, bPaddingOAEP)
        End Function

        Public Function SignRSA(ByVal sData As Byte()) As Byte()
            Try
                ' Hashes with the current algorithm and signs the result. SignXMLRSA in this class
                ' also uses this method.
                Return RSAFormatter.CreateSignature(Hash.ComputeHash(sData))
            Catch
                Return Nothing
            End Try
        End Function

        Public Function VerifyRSA(ByVal sData As Byte(), ByVal sSignature As Byte()) As Boolean
            Try
                Return RSADeFormatter.VerifySignature(Hash.ComputeHash(sData), sSignature)
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Signs the supplied hash, which must come from the algorithm named by HashName.
        ''' </summary>
        Public Function CreateSignature(ByVal sData As Byte(), ByVal sHash As Byte()) As Byte()
            Try
                Return RSAFormatter.CreateSignature(sHash)
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Checks a precomputed hash against the signature, returning False on any exception.
        ''' </summary>
        Public Function VerifySignature(ByVal sHash As Byte(), ByVal sSignature As Byte()) As Boolean
            Try
                Return RSADeFormatter.VerifySignature(sHash, sSignature)
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Handles the attribute the same way as the shared SignXMLRSA, but signs with this
        ''' object's key and current hash algorithm, so a verifier must use the same hash.
        ''' </summary>
        Public Function SignXMLRSA(ByVal iKeyVersion As Int32, ByVal sXML As String, ByVal sRootNode As String) As String
            Try
                Dim sTmp As String, iPos As Int32 = InStr(sXML, "<" & sRootNode & " Signature=""")
                If iPos > 0 Then
                    sTmp = CutString(sXML, "<" & sRootNode & " Signature=""") : sTmp &= "<" & sRootNode
                    CutString(sXML, """") : sTmp &= sXML : sXML = sTmp
                End If

                iPos = InStr(sXML, "<" & sRootNode)
                If iPos < 0 Then Return Nothing
                Dim sData As Byte() = String2Bytes(sXML)
                Dim sSignature As Byte() = SignRSA(sData) : sTmp = Left(sXML, iPos - 1)
                sTmp &= "<" & sRootNode & " Signature=""01" & Int2Hex(iKeyVersion) & Bytes2Hex(sSignature) & """"
                sTmp &= Mid(sXML, iPos + Len("<" & sRootNode))
                Return sTmp
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Uses the same declaration trimming and root lookup as the shared overload, then signs
        ''' with this object's key.
        ''' </summary>
        Public Function SignXMLRSA(ByVal iKeyVersion As Int32, ByVal sXML As String) As String
            Try
                If sXML.Length > 2 AndAlso Left(sXML, 2) <> "<?" Then
                    Dim iPos As Int32 = InStr(sXML, "<?")
                    If iPos <= 0 Then Return Nothing
                    sXML = Mid(sXML, iPos)
                End If
                Dim oDoc As New Xml.XmlDocument
                oDoc.LoadXml(sXML) : Dim sRootName As String = oDoc.LastChild.Name
                If sRootName Is Nothing Then Return Nothing
                Return SignXMLRSA(iKeyVersion, sXML, sRootName)
            Catch
                Return Nothing
            End Try
        End Function

    End Class

#End Region

End Class
