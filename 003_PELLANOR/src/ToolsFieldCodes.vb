Imports System.ComponentModel
Imports System.Text.RegularExpressions

Partial Public Class Tools

    ''' <summary>
    ''' Fills field codes in a text (receipt, order document and picking list texts, order template
    ''' auto fields) from an object's properties: %[Name] becomes the value of its property Name,
    ''' and %[Customer.Name] follows the path. A code that names no property stays as written; a
    ''' property without a value gives an empty text.
    ''' </summary>
    Public Shared Function ReplaceFieldCodes(ByVal value As String, ByVal obj As Object) As String
        If String.IsNullOrEmpty(value) OrElse obj Is Nothing Then Return If(value, String.Empty)
        Return Regex.Replace(value, "%\[([A-Za-z0-9_.]+)\]",
            Function(m As Match)
                Dim current As Object = obj
                For Each name As String In m.Groups(1).Value.Split("."c)
                    If current Is Nothing Then Return String.Empty
                    Dim prop As PropertyDescriptor = TypeDescriptor.GetProperties(current).Find(name, True)
                    If prop Is Nothing Then Return m.Value
                    current = prop.GetValue(current)
                Next
                Return If(current Is Nothing, String.Empty, current.ToString)
            End Function)
    End Function

    ''' <summary>
    ''' The field codes of obj, then the date codes (%M, %D, %U) counted from baseDate.
    ''' </summary>
    Public Shared Function ReplaceFieldAndDateCodes(ByVal value As String, ByVal obj As Object, ByVal baseDate As Date) As String
        Return ReplaceDateCodes(ReplaceFieldCodes(value, obj), baseDate)
    End Function
End Class
