' Text kept encrypted in the database (the web shop's password): String.Encrypt before it is
' saved and String.Decrypt when it is read, through PELLANOR.Encrypting with the program's key.
Imports System.Runtime.CompilerServices

Public Module StringEncrypting
    Private Const Key As String = "<ENCRYPTION_KEY>"

    <Extension()>
    Public Function Encrypt(ByVal text As String) As String
        Return PELLANOR.Encrypting.Encrypt(text, Key)
    End Function

    <Extension()>
    Public Function Decrypt(ByVal text As String) As String
        Return PELLANOR.Encrypting.Decrypt(text, Key)
    End Function
End Module
