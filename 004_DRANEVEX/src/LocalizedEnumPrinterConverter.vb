' Lets shop owners give their own display names to the picking-list printer and the six extra
' printers. The names are kept in the CustomEnumNames table under EnumType 1 and cached in one
' shared dictionary. RefreshNames loads that cache from the database, and SetNames writes an
' edited list back and rebuilds the cache. GetNames offers the cache as an editable list.
' ConvertTo reads the cache whenever a printer enum value is shown as text. Until RefreshNames or
' SetNames has run, the cache is empty and every printer shows its normal localized name.
Imports System.ComponentModel
Imports PELLANOR
Imports System.Data.SqlClient

Public Class LocalizedEnumPrinterConverter
  Inherits LocalizedEnumConverter

  ''' <summary>
  ''' Shared by all instances and keyed by the OverridablePrinterNames number, so custom names
  ''' from RefreshNames or SetNames reach every converter at once.
  ''' </summary>
  Private Shared EnumNamnes As New Dictionary(Of Integer, String)
  ''' <summary>
  ''' Maps a numeric value of the converted enum to the OverridablePrinterNames number that holds
  ''' its custom name; it is filled per instance because the numbering differs by enum type.
  ''' </summary>
  Private EnumNoConverter As Dictionary(Of Integer, Integer)

  ''' <summary>
  ''' Initializes a new instance of the <see cref="LocalizedEnumPrinterConverter" /> class using <paramref name="type" />.
  ''' </summary>
  ''' <param name="type">An <see cref="T:System.Type" /> that represents the type of the enumeration.</param>
  Public Sub New(type As Type)
    MyBase.New(type)
    EnumNoConverter = New Dictionary(Of Integer, Integer)
    ' The two enum layouts number the same printers differently. For OrderDocumentPrinter, value
    ' 9 maps to ExtraPrinter4 (5). For any other type, value 9 maps to ExtraPrinter6 (7), and
    ' value 4 maps to ExtraPrinter1 (2).
    Select Case type
      Case GetType(OrderDocumentPrinter)
        EnumNoConverter.Add(3, OverridablePrinterNames.PickingListPrinter)
        EnumNoConverter.Add(5, OverridablePrinterNames.ExtraPrinter1)
        EnumNoConverter.Add(6, OverridablePrinterNames.ExtraPrinter2)
        EnumNoConverter.Add(7, OverridablePrinterNames.ExtraPrinter3)
        EnumNoConverter.Add(9, OverridablePrinterNames.ExtraPrinter4)
        EnumNoConverter.Add(10, OverridablePrinterNames.ExtraPrinter5)
        EnumNoConverter.Add(11, OverridablePrinterNames.ExtraPrinter6)
      Case Else
        EnumNoConverter.Add(3, OverridablePrinterNames.PickingListPrinter)
        EnumNoConverter.Add(4, OverridablePrinterNames.ExtraPrinter1)
        EnumNoConverter.Add(5, OverridablePrinterNames.ExtraPrinter2)
        EnumNoConverter.Add(6, OverridablePrinterNames.ExtraPrinter3)
        EnumNoConverter.Add(7, OverridablePrinterNames.ExtraPrinter4)
        EnumNoConverter.Add(8, OverridablePrinterNames.ExtraPrinter5)
        EnumNoConverter.Add(9, OverridablePrinterNames.ExtraPrinter6)
    End Select
  End Sub

  ''' <summary>
  ''' Converts a specified object to a string, if the object can be converted.
  ''' </summary>
  ''' <param name="context">An <see cref="T:System.ComponentModel.ITypeDescriptorContext" /> that represents the context information.</param>
  ''' <param name="culture">A <see cref="T:System.Globalization.CultureInfo" /> that represents the current culture.</param>
  ''' <param name="value">The <see cref="T:System.Object" /> to convert.</param>
  ''' <param name="destinationType">The <see cref="T:System.Type" /> to convert the value to.</param>
  ''' <returns>
  ''' A <see cref="T:System.String" /> that represents the converted <paramref name="value" />, or a null reference (<see langword="Nothing" /> in Visual Basic) if
  ''' <paramref name="value" /> is <see langword="null" />.
  ''' </returns>
  Public Overrides Function ConvertTo(context As ITypeDescriptorContext, culture As Globalization.CultureInfo, value As Object, destinationType As Type) As Object
    If destinationType Is GetType(String) Then
      ' Turns a plain number, such as an Integer 5, into the converter's enum before the
      ' lookups.
      If TypeOf value IsNot [Enum] Then value = [Enum].ToObject(EnumType, value)
      If value IsNot Nothing Then
        Dim no As Integer
        ' Two lookups: for OrderDocumentPrinter, value 5 gives ExtraPrinter1 (2); if the cache
        ' holds 2 → "Bar", the result is "Bar".
        If EnumNoConverter.TryGetValue(value, no) Then
          Dim customName As String
          If EnumNamnes.TryGetValue(no, customName) Then
            Return customName
          End If
        End If
        ' Values with no mapping or no stored name fall back to the base converter's localized
        ' text.
        Return MyBase.ConvertTo(context, culture, value, destinationType)
      Else
        Return Nothing
      End If
    Else
      Return MyBase.ConvertTo(context, culture, value, destinationType)
    End If
  End Function

  ''' <summary>
  ''' Replaces the shared cache with the rows stored for EnumType 1.
  ''' </summary>
  Public Shared Sub RefreshNames()
    Using cn = New SqlConnection(Database.CurrentDatabase)
      Using cm = New SqlCommand("Select EnumNo, Name from CustomEnumNames where EnumType=@EnumType", cn)
        cm.Parameters.AddWithValue("EnumType", 1)

        cn.Open()
        Using reader = cm.ExecuteReader
          ' The cache is cleared only after the query has run, so a failed query leaves the
          ' previous names in place.
          EnumNamnes.Clear()
          While reader.Read
            EnumNamnes.Add(reader.GetInt32(0), reader.GetString(1))
          End While
        End Using
      End Using
    End Using
  End Sub

  ''' <summary>
  ''' Returns one entry for each OverridablePrinterNames value, seven in all, with an empty name
  ''' where no custom name is cached.
  ''' </summary>
  Public Shared Function GetNames() As BindingList(Of NameOverride)
    Dim list = New BindingList(Of NameOverride)
    For Each no As OverridablePrinterNames In [Enum].GetValues(GetType(OverridablePrinterNames))
      Dim name As String
      If EnumNamnes.TryGetValue(no, name) Then
        list.Add(New NameOverride(no, name))
      Else
        list.Add(New NameOverride(no, String.Empty))
      End If
    Next

    Return list
  End Function

  ''' <summary>
  ''' Writes each entry back to the database and rebuilds the cache from the same list. A blank
  ''' name removes the stored row, so that printer falls back to its default name.
  ''' </summary>
  Public Shared Sub SetNames(list As BindingList(Of NameOverride))
    Using cn = New SqlConnection(Database.CurrentDatabase)
      Using cm = New SqlCommand("Delete from CustomEnumNames where EnumType=@EnumType and EnumNo=@EnumNo", cn)
        cm.Parameters.AddWithValue("EnumType", 1)
        ' Both parameters are declared once and reused for every row; only their values and the
        ' CommandText change in the loop.
        cm.Parameters.Add("EnumNo", SqlDbType.Int)
        cm.Parameters.Add("Name", SqlDbType.VarChar)

        cn.Open()
        ' The cache is rebuilt from the list itself, so afterwards it holds exactly the
        ' non-blank names that were just written.
        EnumNamnes.Clear()
        For Each rec In list
          cm.Parameters("EnumNo").Value = rec.Printer
          cm.Parameters("Name").Value = If(rec.Name, String.Empty)
          If String.IsNullOrWhiteSpace(rec.Name) Then
            cm.CommandText = "Delete from CustomEnumNames where EnumType=@EnumType and EnumNo=@EnumNo"
            cm.ExecuteNonQuery()
          Else
            EnumNamnes.Add(rec.Printer, rec.Name)
            cm.CommandText = "Update CustomEnumNames set Name=@Name where EnumType=@EnumType and EnumNo=@EnumNo"
            ' If the update touched no rows, no name was stored for this printer yet, so a new
            ' row is inserted instead.
            If cm.ExecuteNonQuery = 0 Then
              cm.CommandText = "Insert into CustomEnumNames (EnumType, EnumNo, Name) values (@EnumType, @EnumNo, @Name)"
              cm.ExecuteNonQuery()
            End If
          End If
        Next
      End Using
    End Using
  End Sub

  ''' <summary>
  ''' Types som finne i både OrderDocumentPrinter og SendtToPrinter, bør På sikt flyttes til en eget type, men ikke nå, for å
  ''' slippe mye arbeid og feiltilfeldigheter pga manglende testing.
  ''' </summary>
  <TypeConverter(GetType(LocalizedEnumConverter))>
  Public Enum OverridablePrinterNames

    ''' <summary>
    '''  1 Henteliste
    ''' </summary>
    PickingListPrinter = 1

    ''' <summary>
    ''' 2 Diverse rapporter på Ekstra skriv. 1
    ''' </summary>
    ExtraPrinter1 = 2

    ''' <summary>
    ''' 3 Diverse rapporter på Ekstra skriv. 2
    ''' </summary>
    ExtraPrinter2 = 3

    ''' <summary>
    ''' 4 Diverse rapporter på Ekstra skriv. 3
    ''' </summary>
    ExtraPrinter3 = 4

    ''' <summary>
    ''' 5 Diverse rapporter på Ekstra skriv. 4
    ''' </summary>
    ExtraPrinter4 = 5

    ''' <summary>
    ''' 6 Diverse rapporter på Ekstra skriv. 5
    ''' </summary>
    ExtraPrinter5 = 6

    ''' <summary>
    ''' 7 Diverse rapporter på Ekstra skriv. 6
    ''' </summary>
    ExtraPrinter6 = 7
  End Enum

  ''' <summary>
  ''' One editable row pairing a printer with its custom name; only Name can be changed after
  ''' construction.
  ''' </summary>
  Public Class NameOverride
    Public Sub New(printer As OverridablePrinterNames, name As String)
      Me.Printer = printer
      Me.Name = name
    End Sub

    Public ReadOnly Property Printer As OverridablePrinterNames

    Public Property Name As String

  End Class

End Class
