' Writes customers to a text file, one line per customer, in the single supported BarEx layout.
' Each line holds the customer number, name, mailing address and second address line separated by
' semicolons, followed by zip and city.
Imports PELLANOR

Public Class ExportCustomers

    Public Enum Layout
        BarEx
    End Enum

#Region "Routines"
    Public Shared Sub Export(ByVal Layout As Layout, ByVal Customers As SmartList(Of Customer), ByVal FileName As String)
        Select Case Layout
            Case DRANEVEX.ExportCustomers.Layout.BarEx
                Dim sw As New IO.StreamWriter(FileName)
                For Each Customer As Customer In Customers
                    sw.WriteLine(Customer.CustomerNo & ";" & Customer.Name & ";" & Customer.MailingAddress & ";" & Customer.MailingAddress2 & ":" & Customer.MailingZip & " " & Customer.MailingCity)
                Next
                sw.Close()
                sw = Nothing
        End Select

    End Sub
#End Region
End Class
