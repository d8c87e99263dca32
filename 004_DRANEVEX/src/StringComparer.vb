' Compares two values by the text their type's converter produces, so enums using
' LocalizedEnumConverter sort by their localized names.
Imports System.ComponentModel
Public Class StringComparer
   Implements IComparer

   Private mTypeConverter As TypeConverter

   Public Sub New(ByVal type As Type)
      mTypeConverter = TypeDescriptor.GetConverter(type)
   End Sub

   Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
      Return mTypeConverter.ConvertToString(x).CompareTo(mTypeConverter.ConvertToString(y))
   End Function
End Class
