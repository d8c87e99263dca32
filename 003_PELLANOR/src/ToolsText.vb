Partial Public Class Tools

    ''' <summary>
    ''' Drops the STX (2) and US (31) control characters that a scanner or card reader puts around
    ''' what it types, so an e-mail address read that way is stored clean. Nothing stays Nothing.
    ''' </summary>
    Public Shared Function RemoveUsStxCharacters(ByVal value As String) As String
        If value Is Nothing Then Return Nothing
        Return value.Replace(ChrW(2), String.Empty).Replace(ChrW(31), String.Empty)
    End Function

End Class
