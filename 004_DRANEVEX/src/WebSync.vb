' Exports the article register to a web shop over FTP in one of four tab-separated layouts. Send
' loads fresh settings into the shared mSetup, stops when no FTP server is set, and otherwise
' calls the one sender that matches the configured layout. Each sender loads all articles and
' writes one line per article, or per stocked variant, into an in-memory stream encoded as code
' page 1252. It then flushes the writer and copies the stream into an FTP upload stream. Some
' layouts also upload one JPEG per article, and one layout also uploads a product group file.
Imports PELLANOR

Public Class WebSync
	''' <summary>
	''' Set by Send and read by every private sender. A sender therefore relies on Send having run
	''' first in the same call.
	''' </summary>
	Private Shared mSetup As Setup

	Public Shared Sub Send()
		' A new Setup is created on each call, so changed settings are picked up without a
		' restart.
		mSetup = New Setup()

	  ' With no FTP server configured, nothing is built or uploaded.
	  If String.IsNullOrEmpty(mSetup.WebFtpServer) Then Exit Sub

		Select Case mSetup.WebSyncLayout
      Case WebSyncLayout.PTech
        SendPTech()

      Case WebSyncLayout.Novita
        SendNovita()

      Case WebSyncLayout.Emagine
        SendEmagine()

      Case WebSyncLayout.ALTALIO
        SendALTALIO()

      ' Any other layout value leaves Send with nothing to do.
      Case Else

		End Select

	End Sub

	''' <summary>
	''' Writes only rows with stock above zero. Each line has eight tab-separated columns: number,
	''' full name, colour code, size code, EAN, stock, colour name and size name. For example,
	''' article 100 "Shirt" in colour Red (code R) and size M (code M), with stock 3, gives "100
	''' Shirt Red M", "R", "M", the EAN, "3", "Red", "M".
	''' </summary>
	Private Shared Sub SendALTALIO()
		Dim mFtp As New Ftp()
		mFtp.Server = mSetup.WebFtpServer
		mFtp.User = mSetup.WebFtpUser
		mFtp.Password = mSetup.WebFtpPassword

		Dim mStatus As New JSWC.Status("Sender data til FTP")
		Dim mArticles As New PELLANOR.SmartList(Of Article)(True)
		Dim mStream As New System.IO.MemoryStream
		Dim mWriter As New System.IO.StreamWriter(mStream, System.Text.Encoding.GetEncoding(1252))

		For i As Integer = 0 To mArticles.Count - 1
			' Articles with size/colour variants get one line per variant that has stock. Other
			' articles get a single line.
			If mArticles(i).UseSizeColor Then
				For n As Integer = 0 To mArticles(i).SizeColors.Count - 1
				  If mArticles(i).SizeColors(n).AvailableStock > 0 Then
						mWriter.Write(mArticles(i).ArticleNo & vbTab)
						' Tabs and CRLF pairs are replaced with spaces so that text cannot split a
						' column or a row.
						mWriter.Write(mArticles(i).Name.Replace(vbTab, " ").Replace(vbCrLf, " "))
						If Not (String.IsNullOrEmpty(mArticles(i).SizeColors(n).Color.Name)) Then _
							mWriter.Write(" " & mArticles(i).SizeColors(n).Color.Name.Replace(vbTab, " ").Replace(vbCrLf, " "))
						If Not (String.IsNullOrEmpty(mArticles(i).SizeColors(n).Size.Name)) Then _
							mWriter.Write(" " & mArticles(i).SizeColors(n).Size.Name.Replace(vbTab, " ").Replace(vbCrLf, " "))
						mWriter.Write(vbTab)
						If Not (String.IsNullOrEmpty(mArticles(i).SizeColors(n).Color.Code)) Then _
							mWriter.Write(mArticles(i).SizeColors(n).Color.Code.Replace(vbTab, " ").Replace(vbCrLf, " "))
						mWriter.Write(vbTab)
						If Not (String.IsNullOrEmpty(mArticles(i).SizeColors(n).Size.Code)) Then _
							mWriter.Write(mArticles(i).SizeColors(n).Size.Code.Replace(vbTab, " ").Replace(vbCrLf, " "))
						mWriter.Write(vbTab)
						mWriter.Write(mArticles(i).SizeColors(n).EanNoString & vbTab)
						mWriter.Write(mArticles(i).SizeColors(n).AvailableStock)
						mWriter.Write(vbTab)
						If Not (String.IsNullOrEmpty(mArticles(i).SizeColors(n).Color.Name)) Then _
							mWriter.Write(mArticles(i).SizeColors(n).Color.Name.Replace(vbTab, " ").Replace(vbCrLf, " "))
						mWriter.Write(vbTab)
						If Not (String.IsNullOrEmpty(mArticles(i).SizeColors(n).Size.Name)) Then _
							mWriter.Write(mArticles(i).SizeColors(n).Size.Name.Replace(vbTab, " ").Replace(vbCrLf, " "))
						mWriter.WriteLine()
					End If
				Next
			Else
				' This plain line leaves the two code columns and the two name columns empty, so
				' it keeps the same eight-column layout as a variant line.
				If mArticles(i).AvailableStock > 0 Then
					mWriter.Write(mArticles(i).ArticleNo & vbTab)
					mWriter.Write(mArticles(i).Name.Replace(vbTab, " ").Replace(vbCrLf, " ") & vbTab)
					mWriter.Write(vbTab)
					mWriter.Write(vbTab)
					mWriter.Write(mArticles(i).FirstEanNo & vbTab)
					mWriter.Write(mArticles(i).AvailableStock)
					mWriter.Write(vbTab)
					mWriter.Write(vbTab)
				mWriter.WriteLine()
				End If
			End If
		 mStatus.DisplayText("Sjekket " & i & " varer for sending ")
		Next

		mStatus.DisplayText("Laster opp til FTP (" & mStream.Length & ")")
		' Flush must come before WriteTo. Otherwise text still buffered in the StreamWriter would
		' be missing from the uploaded file.
		mWriter.Flush()
		' The file is named after the shared licence number. UploadFile returns a stream that
		' receives the bytes, and CloseStream completes that upload.
		mStream.WriteTo(mFtp.UploadFile(Setup.SharedLicenceNo & ".txt"))
		mFtp.CloseStream()
		mWriter.Close()
		mStatus.Unload()


	End Sub

	''' <summary>
	''' Writes every article with no stock filter, as name, description, main group ID, net price,
	''' stock, web stock limit and web visibility.
	''' </summary>
	Private Shared Sub SendPTech()
		Dim mFtp As New Ftp()
		mFtp.Server = mSetup.WebFtpServer
		mFtp.User = mSetup.WebFtpUser
		mFtp.Password = mSetup.WebFtpPassword

		Dim mStatus As New JSWC.Status("Sender data til FTP")
		Dim mArticles As New PELLANOR.SmartList(Of Article)(True)
		Dim mStream As New System.IO.MemoryStream
		Dim mWriter As New System.IO.StreamWriter(mStream, System.Text.Encoding.GetEncoding(1252))

		For i As Integer = 0 To mArticles.Count - 1
			mWriter.Write(mArticles(i).ArticleNo & vbTab)
			mWriter.Write(mArticles(i).Name.Replace(vbTab, " ").Replace(vbCrLf, " ") & vbTab)
			' Line breaks in the description become "<br />" rather than spaces, so they survive
			' as HTML on the web side.
			mWriter.Write(mArticles(i).Description.Replace(vbTab, " ").Replace(vbCrLf, "<br />") & vbTab)
			mWriter.Write(mArticles(i).MainGroup.ID & vbTab)
			mWriter.Write(mArticles(i).NetPrice & vbTab)
			' Format "0" rounds stock to a whole number with no decimals.
			mWriter.Write(mArticles(i).Stock.ToString("0") & vbTab)
			mWriter.Write(mArticles(i).WebStockLimit.ToString("0") & vbTab)
			' Convert.ToInt32 turns the Boolean into 1 or 0, not the -1 that VB's CInt gives for
			' True.
			mWriter.WriteLine(Convert.ToInt32(mArticles(i).VisibleOnWeb))

			' An image is uploaded only when images are enabled, the article has one and it is
			' visible. It is saved as JPEG straight into the FTP stream, and each image stream is
			' closed before the next UploadFile.
			If mSetup.WebImages AndAlso Not (mArticles(i).Image Is Nothing) AndAlso mArticles(i).VisibleOnWeb Then
				mStatus.DisplayText("Sender bilde av vare " & mArticles(i).ArticleNo)
				mArticles(i).Image.Save(mFtp.UploadFile("httpdocs/images/products/" & mArticles(i).ArticleNo & ".jpg"), Drawing.Imaging.ImageFormat.Jpeg)
				mFtp.CloseStream()
			End If

			mStatus.DisplayText("Klargjort " & i & " varer for sending ")
		Next

		mStatus.DisplayText("Laster opp til FTP")
		mWriter.Flush()
		' The product file is uploaded after the loop, so all images for this run reach the server
		' before the file.
		mStream.WriteTo(mFtp.UploadFile("httpdocs/impex/products.tab"))
		mFtp.CloseStream()
		mWriter.Close()
		mStatus.Unload()


	End Sub

	''' <summary>
	''' This layout adds the main group name, the posting group percentage, the alternative price
	''' and the suggested price with VAT, for twelve columns per line.
	''' </summary>
	Private Shared Sub SendEmagine()
		Dim mFtp As New Ftp()
		mFtp.Server = mSetup.WebFtpServer
		mFtp.User = mSetup.WebFtpUser
		mFtp.Password = mSetup.WebFtpPassword

		Dim mStatus As New JSWC.Status("Sender data til FTP")
		Dim mArticles As New PELLANOR.SmartList(Of Article)(True)
		Dim mStream As New System.IO.MemoryStream
		Dim mWriter As New System.IO.StreamWriter(mStream, System.Text.Encoding.GetEncoding(1252))
		 
		' Directory names are lowercased and searched as one text. Any listing that contains
		' "prodimages" counts as existing, and only otherwise is the folder created, so that image
		' uploads have a target.
		If InStr(LCase(mFtp.ListDirectory(String.Empty)), "prodimages") = 0 Then _
		mFtp.MakeDir("ProdImages")

		For i As Integer = 0 To mArticles.Count - 1
			mWriter.Write(mArticles(i).ArticleNo & vbTab)
			mWriter.Write(mArticles(i).Name.Replace(vbTab, " ").Replace(vbCrLf, " ") & vbTab)
			mWriter.Write(mArticles(i).Description.Replace(vbTab, " ").Replace(vbCrLf, "<br />") & vbTab)
			mWriter.Write(mArticles(i).MainGroup.ID & vbTab)
			mWriter.Write(mArticles(i).MainGroup.Name.Replace(vbTab, " ").Replace(vbCrLf, " ") & vbTab)
			mWriter.Write(mArticles(i).NetPrice & vbTab)
			mWriter.Write(mArticles(i).PostingGroup.GetPercentage(True, False) & vbTab)
			mWriter.Write(mArticles(i).Stock.ToString("0") & vbTab)
			mWriter.Write(mArticles(i).WebStockLimit.ToString("0") & vbTab)
			mWriter.Write(Convert.ToInt32(mArticles(i).VisibleOnWeb) & vbTab)
			mWriter.Write(mArticles(i).AlternativePrice & vbTab)
			mWriter.WriteLine(mArticles(i).SuggestedPriceWithVat)

			If mSetup.WebImages AndAlso Not (mArticles(i).Image Is Nothing) AndAlso mArticles(i).VisibleOnWeb Then
				mStatus.DisplayText("Sender bilde av vare " & mArticles(i).ArticleNo)
				mArticles(i).Image.Save(mFtp.UploadFile("ProdImages/" & mArticles(i).ArticleNo & ".jpg"), Drawing.Imaging.ImageFormat.Jpeg)
				mFtp.CloseStream()
			End If

			mStatus.DisplayText("Klargjort " & i & " varer for sending ")
		Next

		mStatus.DisplayText("Laster opp til FTP")
		mWriter.Flush()
		mStream.WriteTo(mFtp.UploadFile("products.tab"))
		mFtp.CloseStream()
		mWriter.Close()
		mStatus.Unload()

	End Sub

	''' <summary>
	''' Writes the product file with the NOBB number as the last column. It also collects the main
	''' groups of visible articles and uploads them afterwards as Groups.tab.
	''' </summary>
	Private Shared Sub SendNovita()
		Dim mFtp As New Ftp()
		mFtp.Server = mSetup.WebFtpServer
		mFtp.User = mSetup.WebFtpUser
		mFtp.Password = mSetup.WebFtpPassword

		Dim mStatus As New JSWC.Status("Sender data til FTP")
		Dim mArticles As New PELLANOR.SmartList(Of Article)(True)
		Dim mStream As New System.IO.MemoryStream
		Dim mWriter As New System.IO.StreamWriter(mStream, System.Text.Encoding.GetEncoding(1252))
		Dim mGroups As New SortedDictionary(Of Integer, String)


			'Varefil
		If InStr(LCase(mFtp.ListDirectory(String.Empty)), "prodimages") = 0 Then _
		mFtp.MakeDir("ProdImages")

		For i As Integer = 0 To mArticles.Count - 1
			mWriter.Write(mArticles(i).ArticleNo & vbTab)
			mWriter.Write(mArticles(i).Name.Replace(vbTab, " ").Replace(vbCrLf, " ") & vbTab)
			mWriter.Write(mArticles(i).Description.Replace(vbTab, " ").Replace(vbCrLf, "<br />") & vbTab)
			mWriter.Write(mArticles(i).MainGroup.ID & vbTab)
			mWriter.Write(mArticles(i).NetPrice & vbTab)
			mWriter.Write(mArticles(i).PostingGroup.GetPercentage(True, False) & vbTab)
			mWriter.Write(mArticles(i).Stock.ToString("0") & vbTab)
			mWriter.Write(mArticles(i).WebStockLimit.ToString("0") & vbTab)
			mWriter.Write(Convert.ToInt32(mArticles(i).VisibleOnWeb) & vbTab)
			mWriter.WriteLine(mArticles(i).NobbNo)

			' The first name seen for a group ID is kept. ContainsKey stops Add from throwing on a
			' repeated ID.
			If mArticles(i).VisibleOnWeb AndAlso Not (mGroups.ContainsKey(mArticles(i).MainGroup.ID)) Then _
			mGroups.Add(mArticles(i).MainGroup.ID, mArticles(i).MainGroup.Name.Replace(vbTab, " ").Replace(vbCrLf, " "))

			If mSetup.WebImages AndAlso Not (mArticles(i).Image Is Nothing) AndAlso mArticles(i).VisibleOnWeb Then
				mStatus.DisplayText("Sender bilde av vare " & mArticles(i).ArticleNo)
				mArticles(i).Image.Save(mFtp.UploadFile("ProdImages/" & mArticles(i).ArticleNo & ".jpg"), Drawing.Imaging.ImageFormat.Jpeg)
				mFtp.CloseStream()
			End If

			mStatus.DisplayText("Klargjort " & i & " varer for sending ")
		Next

		mStatus.DisplayText("Laster opp til FTP")
		mWriter.Flush()
		mStream.WriteTo(mFtp.UploadFile("products.tab"))
		mFtp.CloseStream()
		mWriter.Close()

		'Vargruppefil
		mStream = New System.IO.MemoryStream
		mWriter = New System.IO.StreamWriter(mStream, System.Text.Encoding.GetEncoding(1252))

	' SortedDictionary yields groups in ascending ID order. For example, visible articles in
	' groups 20, 5 and 20 give two lines, group 5 first and then group 20.
	For Each mKeyValuePair As KeyValuePair(Of Integer, String) In mGroups
		mWriter.WriteLine(mKeyValuePair.Key & vbTab & mKeyValuePair.Value)
	Next
	mWriter.Flush()
	mStream.WriteTo(mFtp.UploadFile("Groups.tab"))
	mFtp.CloseStream()
		mWriter.Close()


	' The status window stays open until both files have been uploaded.
	mStatus.Unload()

	End Sub


End Class
