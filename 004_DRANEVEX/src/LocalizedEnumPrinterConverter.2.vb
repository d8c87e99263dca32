' Converts printer enum values to display strings, swapping in user-defined names stored in the
' CustomEnumNames table under EnumType 1. Each converter instance maps its enum's raw values onto
' seven shared slots numbered like OverridablePrinterNames, and the shared name cache is keyed by
' those slot numbers. RefreshNames loads the cache from the database, GetNames exposes it as a
' bindable list with one row per slot, and SetNames writes an edited list back to both the table
' and the cache. Until RefreshNames or SetNames has run, the cache is empty and conversions fall
' back to the base converter.
Option Strict On

Imports System.Collections.Generic
Imports PELLANOR
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.Globalization


Public Class LocalizedEnumPrinterConverter
    Inherits LocalizedEnumConverter

    ''' <summary>
    ''' Shared across all instances: maps a slot number (1 to 7) to a custom name, and a slot
    ''' without an entry has no override.
    ''' </summary>
    Private Shared EnumNamnes As New Dictionary(Of Integer, String)
    ''' <summary>
    ''' Per-instance map from the converted enum's raw value to its slot number; raw values not
    ''' listed here never receive a custom name.
    ''' </summary>
    Private EnumNoConverter As New Dictionary(Of Integer, Integer)


    Public Sub New(ByVal type As Type)
        MyBase.New(type)
        ' OrderDocumentPrinter uses a different set of raw values, so its mapping skips 4 and 8;
        ' for example raw 9 goes to slot 5 here but to slot 7 for any other type.
        If type = GetType(OrderDocumentPrinter) Then
            EnumNoConverter.Add(3, 1)
            EnumNoConverter.Add(5, 2)
            EnumNoConverter.Add(6, 3)
            EnumNoConverter.Add(7, 4)
            EnumNoConverter.Add(9, 5)
            EnumNoConverter.Add(10, 6)
            EnumNoConverter.Add(11, 7)
        Else
            EnumNoConverter.Add(3, 1)
            EnumNoConverter.Add(4, 2)
            EnumNoConverter.Add(5, 3)
            EnumNoConverter.Add(6, 4)
            EnumNoConverter.Add(7, 5)
            EnumNoConverter.Add(8, 6)
            EnumNoConverter.Add(9, 7)
        End If
    End Sub

    Public Overrides Function ConvertTo(context As ITypeDescriptorContext, culture As CultureInfo, value As Object, destinationType As System.Type) As Object

        ' Only string output is customised; any other destination type goes straight to the base
        ' converter.
        If destinationType Is GetType(System.String) Then
            If Not (TypeOf value Is [Enum]) Then
                ' A raw number is turned into a member of EnumType so that the base converter,
                ' used as the fallback below, receives an enum value.
                value = [Enum].ToObject(EnumType, value)
            End If

            If Not value Is Nothing Then
                Dim newNumber As Integer
                ' Two lookups chain here: raw value to slot, then slot to name. With
                ' OrderDocumentPrinter, raw 10 gives slot 6 and a cached name for slot 6 is
                ' returned; raw 4 has no slot and falls to the base converter, as does a slot with
                ' no cached name.
                If EnumNoConverter.TryGetValue(CInt(value), newNumber) Then
                    Dim enumName As String
                    If EnumNamnes.TryGetValue(newNumber, enumName) Then
                        Return enumName
                    Else
                        Return MyBase.ConvertTo(context, culture, value, destinationType)
                    End If
                Else
                    Return MyBase.ConvertTo(context, culture, value, destinationType)
                End If
            End If

            Return Nothing
        End If

        Return MyBase.ConvertTo(context, culture, value, destinationType)

    End Function

    Public Shared Sub RefreshNames()
        ' Reads every override row for EnumType 1 and rebuilds the shared cache from them.
        Using Cn As New SqlConnection(Database.CurrentDatabase), Cmd As New SqlCommand("Select EnumNo, Name from CustomEnumNames where EnumType=@EnumType", Cn)
            Cmd.Parameters.AddWithValue("EnumType", 1)
            Cn.Open()
            Using Dr As SqlDataReader = Cmd.ExecuteReader
                ' The cache is cleared only after the reader is open, so a failed connection or
                ' query leaves the previous names in place.
                EnumNamnes.Clear()
                Do While Dr.Read
                    ' Dictionary.Add throws on a repeated EnumNo, so the table must hold at most
                    ' one row per slot for this EnumType.
                    EnumNamnes.Add(Dr.GetInt32(0), Dr.GetString(1))
                Loop
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Values 1 to 7 are the slot numbers used both as keys of the cache and as EnumNo in the
    ''' table.
    ''' </summary>
    <TypeConverter(GetType(LocalizedEnumConverter))>
    Public Enum OverridablePrinterNames
        PickingListPrinter = 1
        ExtraPrinter1 = 2
        ExtraPrinter2 = 3
        ExtraPrinter3 = 4
        ExtraPrinter4 = 5
        ExtraPrinter5 = 6
        ExtraPrinter6 = 7
    End Enum

    Public Shared Function GetNames() As BindingList(Of NameOverride)
        Dim result As New BindingList(Of NameOverride)
        ' Yields one row per slot in enum order, with an empty name where no override is cached,
        ' so an editor can show all seven slots.
        For Each p As OverridablePrinterNames In System.Enum.GetValues(GetType(OverridablePrinterNames))
            Dim s As String
            If EnumNamnes.TryGetValue(p, s) Then
                result.Add(New NameOverride(p, s))
            Else
                result.Add(New NameOverride(p, String.Empty))
            End If
        Next
        Return result
    End Function

    Public Shared Sub SetNames(list As BindingList(Of NameOverride))
        ' One command object is reused: its text switches per row between delete, update and
        ' insert while the parameters stay bound; the delete text simply ignores the Name
        ' parameter.
        Using Cn As New SqlConnection(Database.CurrentDatabase), Cmd As New SqlCommand("Delete from CustomEnumNames where EnumType=@EnumType and EnumNo=@EnumNo", Cn)
            Cmd.Parameters.AddWithValue("EnumType", 1)
            Cmd.Parameters.Add("EnumNo", SqlDbType.Int)
            Cmd.Parameters.Add("Name", SqlDbType.VarChar)

            Cn.Open()
            ' The cache is rebuilt only from the given list, so slots missing from the list lose
            ' their cached name even though their table rows are not touched. A printer listed
            ' twice makes Dictionary.Add throw partway through, after earlier rows were already
            ' written.
            EnumNamnes.Clear()
            For Each no In list
                Cmd.Parameters("EnumNo").Value = no.Printer
                Cmd.Parameters("Name").Value = If(no.Name, String.Empty)
                ' A blank or whitespace-only name means no override, so the row is removed rather
                ' than stored.
                If String.IsNullOrWhiteSpace(no.Name) Then
                    Cmd.CommandText = "Delete from CustomEnumNames where EnumType=@EnumType and EnumNo=@EnumNo"
                    Cmd.ExecuteNonQuery()
                Else
                    EnumNamnes.Add(no.Printer, no.Name)
                    Cmd.CommandText = "Update CustomEnumNames set Name=@Name where EnumType=@EnumType and EnumNo=@EnumNo"
                    ' Update first; zero affected rows means no row exists yet for this slot, so
                    ' one is inserted.
                    If Cmd.ExecuteNonQuery = 0 Then
                        Cmd.CommandText = "Insert into CustomEnumNames (EnumType, EnumNo, Name) values (@EnumType, @EnumNo, @Name)"
                        Cmd.ExecuteNonQuery()
                    End If
                End If
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Binding row for the name editor: Printer fixes the slot and Name is the editable override
    ''' text.
    ''' </summary>
    Public Class NameOverride

        Public Sub New(printer As OverridablePrinterNames, name As String)
            _Printer = printer
            _Name = name
        End Sub

        Private _Printer As OverridablePrinterNames
        Public ReadOnly Property Printer As OverridablePrinterNames
            Get
                Return _Printer
            End Get
        End Property

        Public Property Name As String

    End Class

End Class
