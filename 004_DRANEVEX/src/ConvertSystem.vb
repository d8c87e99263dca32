' Inside the DRANEVEX namespace the name Convert means the database-conversion class, so the files'
' calls Convert.ToInt32, Convert.ToBase64String and the like reach it: these members hand each call
' on to System.Convert unchanged.
Partial Public Class Convert
    ''' <summary>
    ''' Like System.Convert, Nothing gives 0, and a value outside the Int32 range throws
    ''' OverflowException.
    ''' </summary>
    Public Shared Function ToInt32(ByVal value As Object) As Integer
        Return System.Convert.ToInt32(value)
    End Function

    ''' <summary>
    ''' fromBase must be 2, 8, 10 or 16, or System.Convert throws ArgumentException.
    ''' </summary>
    Public Shared Function ToInt32(ByVal value As String, ByVal fromBase As Integer) As Integer
        Return System.Convert.ToInt32(value, fromBase)
    End Function

    Public Shared Function ToInt64(ByVal value As Object) As Long
        Return System.Convert.ToInt64(value)
    End Function

    ''' <summary>
    ''' A value outside 0 to 255 throws OverflowException.
    ''' </summary>
    Public Shared Function ToByte(ByVal value As Object) As Byte
        Return System.Convert.ToByte(value)
    End Function

    ''' <summary>
    ''' Nothing gives False, and the texts True and False are read without regard to case.
    ''' </summary>
    Public Shared Function ToBoolean(ByVal value As Object) As Boolean
        Return System.Convert.ToBoolean(value)
    End Function

    Public Shared Function ToDouble(ByVal value As Object) As Double
        Return System.Convert.ToDouble(value)
    End Function

    Public Shared Function ToSingle(ByVal value As Object) As Single
        Return System.Convert.ToSingle(value)
    End Function

    Public Shared Function ToBase64String(ByVal bytes As Byte()) As String
        Return System.Convert.ToBase64String(bytes)
    End Function

    ''' <summary>
    ''' Text that is not valid Base64 throws FormatException.
    ''' </summary>
    Public Shared Function FromBase64String(ByVal value As String) As Byte()
        Return System.Convert.FromBase64String(value)
    End Function

    ''' <summary>
    ''' Formats and parses with the current culture; the overload below takes an explicit provider
    ''' instead.
    ''' </summary>
    Public Shared Function ChangeType(ByVal value As Object, ByVal conversionType As Type) As Object
        Return System.Convert.ChangeType(value, conversionType)
    End Function

    Public Shared Function ChangeType(ByVal value As Object, ByVal conversionType As Type, ByVal provider As IFormatProvider) As Object
        Return System.Convert.ChangeType(value, conversionType, provider)
    End Function
End Class
