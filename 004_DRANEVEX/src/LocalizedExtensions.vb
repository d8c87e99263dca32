' Turns enum values into localized display text and back, and sorts objects by that text.
' ConvertTo looks up a resource string keyed by enum type name and member. ConvertFrom reverses
' this through a per-culture table built from ConvertTo's own output, so both directions use the
' same keys. StringComparer orders any two objects by the string their type's converter produces.
Imports System.ComponentModel
Imports System.Globalization

Public Class LocalizedEnumConverter
    Inherits EnumConverter

    Private LookupTable As Dictionary(Of CultureInfo, Dictionary(Of String, Object))
    Public Sub New(ByVal type As Type)
        MyBase.New(type)
    End Sub

    ''' <summary>
    ''' The resource key is the enum type name, an underscore and the member name, so a value Red of
    ''' enum Color looks up Color_Red in the given culture. A missing resource falls back to the
    ''' base EnumConverter text.
    ''' </summary>
    Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object

        If destinationType Is GetType(String) Then
            Dim Res As String
            If TypeOf value Is [Enum] Then
                Res = My.Resources.LocalizedStrings.ResourceManager.GetString(value.GetType.Name & "_" & value.ToString, culture)
            Else
                ' Non-enum input, such as an underlying integer, is first turned into a value of
                ' the converter's enum type, so 2 becomes that enum's member with value 2 before
                ' the lookup.
                value = [Enum].ToObject(EnumType, value)
                If value IsNot Nothing Then
                    Res = My.Resources.LocalizedStrings.ResourceManager.GetString(value.GetType.Name & "_" & value.ToString, culture)
                Else
                    Res = Nothing
                End If
            End If
            If Res Is Nothing Then Return MyBase.ConvertTo(context, culture, value, destinationType) Else Return Res
        End If
        ' Use the default conversion
        Return MyBase.ConvertTo(context, culture, value, destinationType)
    End Function

   
    Public Overrides Function ConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object

        ' A Nothing culture is replaced because the culture serves as the dictionary key below.
        If culture Is Nothing Then
            culture = CultureInfo.CurrentCulture
        End If

        If TypeOf value Is String Then

            If LookupTable Is Nothing Then LookupTable = New Dictionary(Of CultureInfo, Dictionary(Of String, Object))

            ' Each culture's reverse table is built once, on the first parse in that culture; two
            ' values with the same display text make Add throw.
            If Not LookupTable.ContainsKey(culture) Then
                Dim Subtable = New Dictionary(Of String, Object)
                For Each I In MyBase.GetStandardValues
                    Subtable.Add(ConvertToString(context, culture, I), I)
                Next
                LookupTable.Add(culture, Subtable)
            End If
            Dim Res As Object = Nothing
            If LookupTable(culture).TryGetValue(value, Res) Then
                Return Res
            End If

            Return MyBase.ConvertFrom(context, culture, value)
        End If

        Return MyBase.ConvertFrom(context, culture, value)
    End Function

End Class

Public Class StringComparer
    Implements IComparer

    Private mTypeConverter As TypeConverter


    Public Sub New(ByVal type As Type)
        mTypeConverter = TypeDescriptor.GetConverter(type)
    End Sub

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Return mTypeConverter.ConvertToString(x).CompareTo(mTypeConverter.ConvertToString(y))
    End Function
End Class
