' File helpers of the MTMS parts: whole-file read/write (text one byte per character), file times, oldest file and count.
Public NotInheritable Class FileMisc

    Private Sub New()
    End Sub

    Public Shared Function FileRead(ByVal sFile As String) As String
        Dim sText As String = Nothing
        ' Nothing signals that the read failed.
        If FileRead(sFile, sText) Then Return sText
        Return Nothing
    End Function

    Public Shared Function FileRead(ByVal sFile As String, ByRef sText As String) As Boolean
        Dim sData As Byte() = Nothing
        If Not FileRead(sFile, sData) Then Return False
        sText = GeneralConvert.Bytes2String(sData) : Return True
    End Function

    Public Shared Function FileRead(ByVal sFile As String, ByRef sData As Byte()) As Boolean
        Try
            ' Any exception, such as a missing file or denied access, returns False and leaves
            ' sData unchanged.
            sData = IO.File.ReadAllBytes(sFile) : Return True
        Catch
            Return False
        End Try
    End Function

    Public Shared Function FileWrite(ByVal sFile As String, ByVal sText As String) As Boolean
        Return FileWrite(sFile, GeneralConvert.String2Bytes(sText))
    End Function

    Public Shared Function FileWrite(ByVal sFile As String, ByVal sData As Byte()) As Boolean
        Try
            IO.File.WriteAllBytes(sFile, sData) : Return True
        Catch
            Return False
        End Try
    End Function

    Public Shared Function FileGetLastWriteTime(ByVal sFile As String) As Date
        ' Has no Try block, so exceptions such as one for an invalid path reach the caller, unlike
        ' the other helpers here.
        Return IO.File.GetLastWriteTime(sFile)
    End Function

    Public Shared Function FileSetLastWriteTime(ByVal sFile As String, ByVal dTime As Date) As Boolean
        Try
            IO.File.SetLastWriteTime(sFile, dTime) : Return True
        Catch
            Return False
        End Try
    End Function

    Public Shared Function FileSetCreationTime(ByVal sFile As String, ByVal dTime As Date) As Boolean
        Try
            IO.File.SetCreationTime(sFile, dTime) : Return True
        Catch
            Return False
        End Try
    End Function

    Private Shared Function Files(ByVal sPath As String, ByVal eAttributes As FileAttribute) As IO.FileInfo()
        ' sPath is a folder and file pattern, as "C:\Trace\Log_*.txt".
        Dim sFolder As String = IO.Path.GetDirectoryName(sPath)
        ' A pattern with no folder (GetDirectoryName gives "" or Nothing) searches the current
        ' directory. Normal is 0, so ANDing with it could never match; it therefore means "no
        ' filter". Any other value matches a file sharing at least one attribute bit, so Hidden
        ' selects a file that is both Hidden and Archive.
        Return Array.FindAll(New IO.DirectoryInfo(If(sFolder = "", ".", sFolder)).GetFiles(IO.Path.GetFileName(sPath)), Function(f) eAttributes = FileAttribute.Normal OrElse (CInt(f.Attributes) And CInt(eAttributes)) <> 0)
    End Function

    Public Shared Function FileCount(ByVal sPath As String, ByVal eAttributes As FileAttribute) As Int32
        ' A folder that does not exist throws from GetFiles rather than giving 0.
        Return Files(sPath, eAttributes).Length
    End Function

    ' The name (without folder) of the file written longest ago, Nothing when there is none.
    Public Shared Function FileFindOldest(ByVal sPath As String, ByVal eAttributes As FileAttribute) As String
        Dim oOldest As IO.FileInfo = Nothing
        For Each f As IO.FileInfo In Files(sPath, eAttributes)
            ' The strict < keeps the earliest listed of files with equal write times.
            If oOldest Is Nothing OrElse f.LastWriteTime < oOldest.LastWriteTime Then oOldest = f
        Next
        Return If(oOldest Is Nothing, Nothing, oOldest.Name)
    End Function

End Class
