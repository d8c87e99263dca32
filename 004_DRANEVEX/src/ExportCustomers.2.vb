Imports System.IO

''' <summary>
''' Klasse for eksport av kunder
''' </summary>
Public Class ExportCustomers
  Public Enum Layout
    BarEx
  End Enum

  ''' <summary>
  ''' Eksporterer kunder i definert layout
  ''' </summary>
  ''' <param name="Layout">Layout av filen</param>
  ''' <param name="Customers">Kunder som skal eksporteres</param>
  ''' <param name="FileName">Navn på filen som det skrives til</param>
  Public Shared Sub Export(ByVal Layout As Layout, ByVal Customers As PELLANOR.SmartList(Of Customer), ByVal FileName As String)
    ' BarEx is the only layout. Any other value writes nothing and creates no file.
    Select Case Layout
      Case Layout.BarEx
        ' Opening the writer replaces any existing file. One line is written per customer, so an
        ' empty list gives an empty file.
        With New StreamWriter(FileName)
          For Each C As Customer In Customers
            .WriteLine(C.CustomerNo & ";" & C.Name & ";" & C.MailingAddress & ";" & C.MailingAddress2 & ":" & C.MailingZip & " " & C.MailingCity)
          Next
          .Close()
        End With

    End Select
  End Sub

End Class
