' Growing write buffer and reader used by CryptMisc to store RSA key parameters as bytes
' (Int32 little-endian length, then the bytes).
Public Class UnsafeBufferAllocatedDynamic

    Private ReadOnly oStream As System.IO.MemoryStream

    Public Sub New(ByVal iCapacity As Int32)
        oStream = New System.IO.MemoryStream(iCapacity)
    End Sub

    Public Sub Write(ByVal iValue As Int32)
        ' BitConverter uses the machine byte order, little-endian on x86 and x64, and ReadInteger
        ' reads it back the same way.
        oStream.Write(BitConverter.GetBytes(iValue), 0, 4)
    End Sub

    Public Sub WriteVar(ByVal sData As Byte())
        ' The length prefix lets a reader call ReadInteger, then Read with that count.
        Write(sData.Length) : oStream.Write(sData, 0, sData.Length)
    End Sub

    Public Function Read() As Byte()
        Return oStream.ToArray()
    End Function

End Class

Public Class UnsafeBufferReader

    Private ReadOnly sBuffer As Byte()
    Private iPos As Int32

    Public Sub New(ByVal sData As Byte())
        sBuffer = sData
    End Sub

    Public Function ReadInteger() As Int32
        ' With fewer than four bytes left, ToInt32 throws before iPos moves.
        ReadInteger = BitConverter.ToInt32(sBuffer, iPos) : iPos += 4
    End Function

    Public Function Read(ByVal iLen As Int32) As Byte()
        ' Read(0) gives an empty array.
        Dim sData(iLen - 1) As Byte
        System.Buffer.BlockCopy(sBuffer, iPos, sData, 0, iLen) : iPos += iLen
        Return sData
    End Function

End Class
