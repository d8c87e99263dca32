''' <summary>
''' Stores a file at an ftp:// or sftp:// address (a folder on the server), as the factoring files
''' and the invoice archive are delivered.
''' </summary>
Public Class StoreFile
    Public Shared Sub StoreFile(ByVal Address As Uri, ByVal FileName As String, ByVal User As String, ByVal Password As String, ByVal Data As IO.MemoryStream)
        Dim Path As String = Address.AbsolutePath.TrimEnd("/"c) & "/" & FileName
        If Address.Scheme.ToLower = "sftp" Then
            Using Client As New Renci.SshNet.SftpClient(Address.Host, If(Address.IsDefaultPort, 22, Address.Port), User, Password)
                Client.Connect()
                Data.Position = 0
                Client.UploadFile(Data, Path)
            End Using
        Else
            Dim Server As New Ftp With {.Server = Address.Host, .User = User, .Password = Password}
            If Not Address.IsDefaultPort Then Server.Port = Address.Port
            Data.WriteTo(Server.UploadFile(Path.TrimStart("/"c)))
            Server.CloseStream()
        End If
    End Sub
End Class
