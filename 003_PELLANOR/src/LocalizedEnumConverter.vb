' Adds localized display text to an enum converter for property grids and similar type-descriptor
' consumers. ConvertTo looks up a resource string named TypeName_ValueName for the given culture
' and falls back to the base converter when none exists. ConvertFrom reverses this with a
' per-culture table built from ConvertToString, so both directions use the same text.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Resources
Imports PELLANOR.My.Resources

Public Class LocalizedEnumConverter
    Inherits EnumConverter

    ''' <summary>
    ''' Holds one map per culture from display text to enum value. It is created on first use and
    ''' never cleared.
    ''' </summary>
    Private LookupTable As Dictionary(Of CultureInfo, Dictionary(Of String, Object))

    Public Sub New(ByVal type As Type)
        MyBase.New(type)
    End Sub

    Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As CultureInfo,
        ByVal value As Object, ByVal destinationType As Type) As Object

        If destinationType Is GetType(String) Then
            Dim result As String
            If TypeOf value Is [Enum] Then
                result = LocalizedStrings.ResourceManager.GetString(value.GetType().Name & "_" & value.ToString(), culture)
            Else
                ' Non-enum values such as integers are turned into the enum first, so they get the
                ' same resource key.
                value = [Enum].ToObject(Me.EnumType, value)
                result = If(value IsNot Nothing, LocalizedStrings.ResourceManager.GetString(value.GetType().Name & "_" & value.ToString(), culture), Nothing)
            End If

            If result Is Nothing Then Return MyBase.ConvertTo(context, culture, value, destinationType)
            Return result

        Else
            Return MyBase.ConvertTo(context, culture, value, destinationType)
        End If
    End Function

    Public Overrides Function ConvertFrom(ByVal context As ITypeDescriptorContext,
        ByVal culture As CultureInfo, ByVal value As Object) As Object
        If TypeOf value Is String Then
            If LookupTable Is Nothing Then LookupTable = New Dictionary(Of CultureInfo, Dictionary(Of String, Object))
            If Not LookupTable.ContainsKey(culture) Then
                Dim dic As New Dictionary(Of String, Object)
                For Each item In MyBase.GetStandardValues()
                    ' Building the map through ConvertToString keeps it matched to ConvertTo. If
                    ' two values share one text, Add throws.
                    dic.Add(ConvertToString(context, culture, item), item)
                Next
                LookupTable.Add(culture, dic)
            End If
            Dim result As Object = Nothing
            If LookupTable(culture).TryGetValue(value, result) Then Return result
            ' Text with no localized match, such as a raw enum name, is passed to the base
            ' converter.
            Return MyBase.ConvertFrom(context, culture, value)
        Else
            Return MyBase.ConvertFrom(context, culture, value)
        End If
    End Function

End Class
