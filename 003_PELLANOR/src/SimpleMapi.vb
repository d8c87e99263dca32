' Opens a new mail in the user's mail program through Simple MAPI (MAPISendMail of MAPI32.DLL, the
' Windows mail client interface), addressed to the given recipient (none when empty) with subject,
' text and the given files attached, for the user to check and send. SendMail returns False when no
' mail was handed over; Error then tells why, "Bruker avbrøt sending" when the user cancelled.
Imports System.Runtime.InteropServices

Public Class SimpleMapi

    ''' <summary>An attachment: the file on disk (PathName) and the name the mail shows (FileName).</summary>
    Public Structure FileInfo
        Public FileName As String
        Public PathName As String
    End Structure

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)>
    Private Class MapiMessage
        Public Reserved As Integer
        Public Subject As String
        Public NoteText As String
        Public MessageType As String
        Public DateReceived As String
        Public ConversationID As String
        Public Flags As Integer
        Public Originator As IntPtr
        Public RecipCount As Integer
        Public Recips As IntPtr
        Public FileCount As Integer
        Public Files As IntPtr
    End Class

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)>
    Private Structure MapiRecipDesc
        Public Reserved As Integer
        Public RecipClass As Integer
        Public Name As String
        Public Address As String
        Public EIDSize As Integer
        Public EntryID As IntPtr
    End Structure

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)>
    Private Structure MapiFileDesc
        Public Reserved As Integer
        Public Flags As Integer
        Public Position As Integer
        Public PathName As String
        Public FileName As String
        Public FileType As IntPtr
    End Structure

    <DllImport("MAPI32.DLL", CharSet:=CharSet.Ansi)>
    Private Shared Function MAPISendMail(ByVal session As IntPtr, ByVal uiParam As IntPtr, ByVal message As MapiMessage, ByVal flags As Integer, ByVal reserved As Integer) As Integer
    End Function

    Private Const MAPI_LOGON_UI As Integer = 1
    Private Const MAPI_DIALOG As Integer = 8
    Private Const MAPI_TO As Integer = 1
    Private Const MAPI_USER_ABORT As Integer = 1

    Private Shared mError As String = String.Empty

    ''' <summary>Why the last SendMail returned False.</summary>
    Public Shared ReadOnly Property [Error] As String
        Get
            Return mError
        End Get
    End Property

    Public Shared Function SendMail(ByVal address As String, ByVal name As String, ByVal subject As String, ByVal body As String, ByVal files As FileInfo()) As Boolean
        mError = String.Empty
        Dim message As New MapiMessage With {.Subject = subject, .NoteText = body}
        Dim memory As New List(Of IntPtr)
        Try
            If Not String.IsNullOrWhiteSpace(address) Then
                Dim recip As New MapiRecipDesc With {.RecipClass = MAPI_TO, .Name = If(String.IsNullOrWhiteSpace(name), address, name), .Address = "SMTP:" & address}
                message.Recips = Marshal.AllocHGlobal(Marshal.SizeOf(recip))
                memory.Add(message.Recips)
                Marshal.StructureToPtr(recip, message.Recips, False)
                message.RecipCount = 1
            End If
            If files IsNot Nothing AndAlso files.Length > 0 Then
                Dim size As Integer = Marshal.SizeOf(GetType(MapiFileDesc))
                message.Files = Marshal.AllocHGlobal(size * files.Length)
                memory.Add(message.Files)
                For i As Integer = 0 To files.Length - 1
                    Dim file As New MapiFileDesc With {.Position = -1, .PathName = files(i).PathName, .FileName = files(i).FileName}
                    Marshal.StructureToPtr(file, message.Files + i * size, False)
                Next
                message.FileCount = files.Length
            End If
            Dim result As Integer = MAPISendMail(IntPtr.Zero, IntPtr.Zero, message, MAPI_LOGON_UI Or MAPI_DIALOG, 0)
            If result = 0 Then Return True
            mError = If(result = MAPI_USER_ABORT, "Bruker avbrøt sending", "Klarte ikke å sende e-post (MAPI feil " & result & ")")
        Catch ex As Exception
            mError = "Klarte ikke å sende e-post: " & ex.Message
        Finally
            For Each p As IntPtr In memory
                Marshal.FreeHGlobal(p)
            Next
        End Try
        Return False
    End Function
End Class
