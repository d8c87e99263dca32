' Encrypts and decrypts text with RC2, exchanging the ciphertext as Base64. Both methods derive
' the key the same way and use the same fixed IV. Decrypt therefore restores only text that
' Encrypt produced with a Key sharing the same first five characters.
Imports System.Text
Imports System.IO
Imports System.Security.Cryptography

Partial Public Class Encrypting

        Public Shared Function Encrypt(ByVal Text As String, ByVal Key As String) As String
            Dim rc2 As New RC2CryptoServiceProvider
            ' Keys shorter than five characters are padded with '#' and longer ones are cut, so
            ' "ab" and "ab###" give the same key.
            rc2.Key = Encoding.UTF8.GetBytes(Key.PadRight(5, "#"c).Substring(0, 5))
            rc2.IV = New Byte() {65, 110, 68, 26, 69, 178, 200, 219}
            Dim encryptor As ICryptoTransform = rc2.CreateEncryptor()
            Dim encryptedBytes As Byte() = Encoding.UTF8.GetBytes(Text)
            Dim stream As New MemoryStream
            Dim encryptStream As New CryptoStream(stream, encryptor, System.Security.Cryptography.CryptoStreamMode.Write)
            encryptStream.Write(encryptedBytes, 0, encryptedBytes.Length)
            ' Writes the final padded block; without it the bytes read by ToArray would be
            ' incomplete.
            encryptStream.FlushFinalBlock()
            Return Convert.ToBase64String(stream.ToArray)
        End Function

        Public Shared Function Decrypt(ByVal Text As String, ByVal Key As String) As String
            ' Empty input returns an empty string without Base64 decoding or RC2.
            If Text = String.Empty Then Return String.Empty
            Dim rc2 As New RC2CryptoServiceProvider
            rc2.Key = Encoding.UTF8.GetBytes(Key.PadRight(5, "#"c).Substring(0, 5))
            rc2.IV = New Byte() {65, 110, 68, 26, 69, 178, 200, 219}
            Dim decryptor As ICryptoTransform = rc2.CreateDecryptor()
            Dim decryptedBytes As Byte() = Convert.FromBase64String(Text)
            Dim stream As New MemoryStream
            Dim decryptStream As New CryptoStream(stream, decryptor, CryptoStreamMode.Write)
            decryptStream.Write(decryptedBytes, 0, decryptedBytes.Length)
            decryptStream.FlushFinalBlock()
            Return Encoding.UTF8.GetString(stream.ToArray)
        End Function

End Class
