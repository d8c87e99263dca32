' Byte buffer that grows in steps of AllocationUnit; Read hands out what was written and empties it.
Public Class BufferAllocated

    Private sBuffer As Byte()
    Private iLength As Int32
    Public AllocationUnit As Int32

    Public Sub New(ByVal iAllocationUnit As Int32)
        AllocationUnit = iAllocationUnit : sBuffer = New Byte(iAllocationUnit - 1) {}
    End Sub

    Public Sub Write(ByVal sData As Byte())
        SyncLock Me
            If iLength + sData.Length > sBuffer.Length Then
                ' Grows to the next whole unit above the needed length. For example, with a unit
                ' of 16, 10 bytes held and 10 written, 20 > 16, so the new top index is (20 \ 16 +
                ' 1) * 16 - 1 = 31 and the capacity becomes 32.
                ReDim Preserve sBuffer(((iLength + sData.Length) \ AllocationUnit + 1) * AllocationUnit - 1)
            End If
            System.Buffer.BlockCopy(sData, 0, sBuffer, iLength, sData.Length) : iLength += sData.Length
        End SyncLock
    End Sub

    Public Function Read() As Byte()
        SyncLock Me
            ' Copies out exactly iLength bytes and resets the length but keeps the grown capacity.
            ' An empty buffer gives a zero-length array.
            Dim sData(iLength - 1) As Byte
            System.Buffer.BlockCopy(sBuffer, 0, sData, 0, iLength) : iLength = 0
            Return sData
        End SyncLock
    End Function

End Class
