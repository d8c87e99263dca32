' Writes articles to a semicolon-separated file, one line per numeric EAN on the article and on
' each size-color variant when size/color is used. An article with no such EAN gets one line with
' an empty EAN field. Articles whose number contains a semicolon are written instead to a
' tab-separated log.
Option Strict On
Imports PELLANOR

Public Class ExportArticles
	Enum Layout
		BarEx
	End Enum
	Public Shared Sub BarEx(Layout As Layout, Articles As SmartList(Of Article), FileName As String)
		Select Case Layout
			Case Layout.BarEx
				Dim SW As New System.IO.StreamWriter(FileName)
				Dim Log As System.IO.StreamWriter = Nothing
				For Each Article As Article In Articles
					' A semicolon in the article number would break the field layout; names are
					' kept usable by replacing ";" with a space.
					If Not Article.ArticleNo.Contains(";") Then
						Dim bolWrote As Boolean = False
						If Article.EanNos.Count > 0 Then
							For Each EanNo As EanNo In Article.EanNos
								If IsNumeric(EanNo.Eannr) Then
									bolWrote = True
									SW.WriteLine(Article.ArticleNo & ";" & EanNo.Eannr & ";" & Article.Name.Replace(";", " ") & ";" & Article.SalesPrice.ToString("0.00"))
								End If
							Next
						End If
						If Article.UseSizeColor = True AndAlso Article.SizeColors.Count > 0 Then
							For Each SizeColor As SizeColor In Article.SizeColors
								If SizeColor.EanNos.Count > 0 Then
									For Each EanNo As EanNo In SizeColor.EanNos
										If IsNumeric(EanNo.Eannr) Then
											bolWrote = True
											SW.WriteLine(Article.ArticleNo & ";" & EanNo.Eannr & ";" & Article.Name.Replace(";", " ") & " " & SizeColor.ToString.Replace(";", " ") & ";" & Article.SalesPrice.ToString("0.00"))
										End If
									Next
								End If
							Next
						End If
						' An article with no numeric EAN still yields one line, e.g.
						' "A1;;Name;12.50".
						If bolWrote = False Then
							SW.WriteLine(Article.ArticleNo & ";;" & Article.Name.Replace(";", " ") & ";" & Article.SalesPrice.ToString("0.00"))
						End If
					Else
						' Created only at the first rejected article, so out.txt gets out.Log.
						If Log Is Nothing Then Log = New System.IO.StreamWriter(System.IO.Path.ChangeExtension(FileName, "Log"))
						Log.WriteLine(Article.ArticleNo & vbTab & Article.Name & vbTab & "Varenr inneholdt ; som håndterminalen regner som skilletegn")
					End If
				Next
				SW.Close()
				If Log IsNot Nothing Then
					Log.Close()
				End If
				SW = Nothing
				Log = Nothing
		End Select
	End Sub
End Class
