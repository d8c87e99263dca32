''' <summary>
''' Writes articles to a semicolon-separated file, one line per numeric EAN on the article or, with
''' size/color enabled, on its size-color entries, else one line with an empty EAN field. Articles
''' whose number contains a semicolon are instead logged, tab-separated, to a file with the same
''' name and a Log extension, opened only when first needed.
''' </summary>
Public Class ExportArticles
  Enum Layout
    BarEx
  End Enum

  Public Shared Sub Export(Layout As Layout, Articles As PELLANOR.SmartList(Of Article), FileName As String)
    Select Case Layout
      Case Layout.BarEx
        Dim fo As System.IO.StreamWriter
        fo = New System.IO.StreamWriter(FileName)
        Dim flog As System.IO.StreamWriter = Nothing

        For Each A As Article In Articles
          If Not A.ArticleNo.Contains(";") Then
            Dim hasEanNo As Boolean = False
            If A.EanNos.Count > 0 Then
              For Each eno As EanNo In A.EanNos
                ' Non-numeric EANs are skipped, so EANs "123" and "abc" give one line.
                If IsNumeric(eno.ng) Then
                  hasEanNo = True
                  ' Semicolons in names become spaces so each line keeps four fields: number, EAN,
                  ' name, price with two decimals.
                  fo.WriteLine(A.ArticleNo & ";" & eno.ng & ";" & A.Name.Replace(";", " ") & ";" & A.SalesPrice.ToString("0.00"))
                End If
              Next
            End If
            If A.UseSizeColor Then
              If A.SizeColors.Count > 0 Then
                For Each S As SizeColor In A.SizeColors
                  If S.EanNos.Count > 0 Then
                    For Each eno As EanNo In S.EanNos
                      If IsNumeric(eno.ng) Then
                        hasEanNo = True
                        fo.WriteLine(A.ArticleNo & ";" & eno.ng & ";" & A.Name.Replace(";", " ") & " " & S.ToString.Replace(";", " ") & ";" & A.SalesPrice.ToString("0.00"))
                      End If
                    Next
                  End If
                Next
              End If
            End If
            ' hasEanNo spans both loops, so this fallback line appears only when neither wrote
            ' one.
            If Not hasEanNo Then
              fo.WriteLine(A.ArticleNo & ";;" & A.Name.Replace(";", " ") & ";" & A.SalesPrice.ToString("0.00"))
            End If
          Else
            If flog Is Nothing Then flog = New System.IO.StreamWriter(System.IO.Path.ChangeExtension(FileName, "Log"))
            flog.WriteLine(A.ArticleNo & Chr(9) & A.Name & Chr(9) & "Varenr inneholdt ; som håndterminalen regner som skilletegn")
          End If

        Next

        fo.Close()
        ' The log file exists only if some article was skipped.
        If flog IsNot Nothing Then flog.Close()

        fo = Nothing
        flog = Nothing

    End Select

  End Sub

End Class
