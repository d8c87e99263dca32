' Encrypted text that can stand in a web address as it is (base64url: no '+', '/' or '=').
Partial Public Class Encrypting

    ''' <summary>
    ''' Encrypt's result with '+' and '/' written as '-' and '_' and the '=' padding left off, so it
    ''' can go into a query string without escaping.
    ''' </summary>
    Public Shared Function EncryptAsUrlToken(ByVal Text As String, ByVal Key As String) As String
        Return Encrypt(Text, Key).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
    End Function

End Class
