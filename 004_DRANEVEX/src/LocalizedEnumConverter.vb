' Type converter for enums that shows each value as localized resource text and also reads that
' text back. ConvertTo looks up a resource named after the enum type and member, and falls back to
' the base converter when no resource exists. ConvertFrom reverses this through a per-culture
' table, built by running ConvertTo over every standard value and cached.
Imports System.ComponentModel
Imports System.Globalization

Public Class LocalizedEnumConverter
   Inherits EnumConverter

   Private LookupTable As Dictionary(Of CultureInfo, Dictionary(Of String, Object))

   Public Sub New(ByVal type As Type)
      MyBase.New(type)
   End Sub

   Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As CultureInfo, ByVal value As Object, ByVal destinationType As Type) As Object
      If Equals(destinationType, GetType(String)) Then
         Dim name As String
         If TypeOf value Is [Enum] Then
            ' The resource key is type name, underscore, member name. For an enum Size with value
            ' Large, the key is Size_Large, looked up for the given culture.
            name = My.Resources.LocalizedStrings.ResourceManager.GetString(value.GetType.Name + "_" + value.ToString, culture)
         Else
            ' Input that is not an enum, such as an integer, is first turned into a member of the
            ' converter's enum type.
            value = [Enum].ToObject(EnumType, value)
            If value IsNot Nothing Then
               name = My.Resources.LocalizedStrings.ResourceManager.GetString(value.GetType.Name + "_" + value.ToString, culture)
            Else
               name = Nothing
            End If
         End If
         Return If(name Is Nothing, MyBase.ConvertTo(context, culture, value, destinationType), name)

      End If

      Return MyBase.ConvertTo(context, culture, value, destinationType)
   End Function

   ' Overrides the ConvertFrom method of TypeConverter.
   Public Overrides Function ConvertFrom(ByVal context As ITypeDescriptorContext, ByVal culture As CultureInfo, ByVal value As Object) As Object
      ' A missing culture becomes the current culture, so it can serve as a dictionary key.
      If culture Is Nothing Then culture = CultureInfo.CurrentCulture

      If TypeOf value Is String Then
         If LookupTable Is Nothing Then LookupTable = New Dictionary(Of CultureInfo, Dictionary(Of String, Object))

         ' The reverse table is built once per culture and then reused. If two members share the
         ' same localized text, Add throws.
         If Not LookupTable.ContainsKey(culture) Then
            Dim inner As Dictionary(Of String, Object) = New Dictionary(Of String, Object)()
            For Each item As Object In MyBase.GetStandardValues()
               inner.Add(ConvertToString(context, culture, item), item)
            Next
            LookupTable.Add(culture, inner)
         End If

         Dim result As Object = Nothing
         ' Lookup is exact and case-sensitive. Text not found in the table goes to the base
         ' converter, which parses member names.
         If LookupTable.Item(culture).TryGetValue(CType(value, String), result) Then
            Return result
         Else
            Return MyBase.ConvertFrom(context, culture, value)
         End If
      End If
      Return MyBase.ConvertFrom(context, culture, value)

   End Function
End Class
