' Sends XML requests to the food-ordering service's restaurant endpoint: a startup notice, a
' status query and a web menu upload. Each shared function writes a Request document straight onto
' the HTTP POST stream with an XmlWriter and closes the stream to send it. It then reads the whole
' response body as text and returns True. None of the functions catches exceptions, so a failed
' request or response reaches the caller as an exception. The functions share no state and can be
' called in any order.
Imports System.IO
Imports System.Net
Imports System.Web.HttpUtility
Imports System.Xml
Imports PELLANOR

Public Class SnappOrder
    Public Shared Property LocationID As String
    Public Shared Property Restaurant As String
    Public Shared Property RestaurantName As String

    Public Shared Orders As Dictionary(Of String, String)

    ''' <summary>
    ''' Posts the PSL request with literal location, description, restaurant and restaurant name
    ''' values.
    ''' </summary>
    Public Shared Function Logon() As Boolean
        Dim request As WebRequest = HttpWebRequest.Create("http://test.snappo.com/api/restaurant.xml")
        request.Method = "POST"
        Dim dataStream As Stream = request.GetRequestStream()
        Dim writer As XmlWriter = XmlWriter.Create(dataStream)
        writer.WriteStartDocument()
        writer.WriteStartElement("Request")
        writer.WriteElementString("Function", "PSL")
        writer.WriteElementString("LocationId", "101")
        writer.WriteElementString("Description", "GaldeRel started")
        ' Department is left open here; WriteEndDocument closes it and Request together.
        writer.WriteStartElement("Department")
        writer.WriteElementString("Restaurant", "30")
        writer.WriteElementString("RestaurantName", "Testrestauranten")
        writer.WriteEndDocument()
        writer.Close()
        dataStream.Close()

        ' GetResponse sends the request and waits for the reply; a protocol error status raises a
        ' WebException instead of returning.
        Dim response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
        Dim xx = (response.StatusDescription)

        dataStream = response.GetResponseStream()
        Dim reader As StreamReader = New StreamReader(dataStream)
        Dim responseFromServer As String = reader.ReadToEnd
        reader.Close()
        dataStream.Close()
        response.Close()

        ' True comes back whenever no exception occurred; the response text is read but not
        ' inspected.
        Return True
    End Function

    ''' <summary>
    ''' Posts the GS request for the same location; it carries only the function, location and
    ''' description.
    ''' </summary>
    Public Shared Function GetStatus() As Boolean
        Dim request As WebRequest = HttpWebRequest.Create("http://test.snappo.com/api/restaurant.xml")
        request.Method = "POST"
        Dim dataStream As Stream = request.GetRequestStream()
        Dim writer As XmlWriter = XmlWriter.Create(dataStream)
        writer.WriteStartDocument()
        writer.WriteStartElement("Request")
        writer.WriteElementString("Function", "GS")
        writer.WriteElementString("LocationId", "101")
        writer.WriteElementString("Description", "GetMessages")
        writer.WriteEndDocument()
        writer.Close()
        dataStream.Close()

        Dim response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
        Dim xx = (response.StatusDescription)

        dataStream = response.GetResponseStream()
        Dim reader As StreamReader = New StreamReader(dataStream)
        Dim responseFromServer As String = reader.ReadToEnd
        reader.Close()
        dataStream.Close()
        response.Close()

        Return True
    End Function

    ''' <summary>
    ''' Uploads the web menu as a Request header followed by one MenuType element per main group,
    ''' each holding a MenuChoice for every article in that group.
    ''' </summary>
    Public Shared Function GetMenuUpdate() As Boolean

        Dim request As WebRequest = HttpWebRequest.Create("http://test.snappo.com/api/restaurant.xml")
        request.Method = "POST"
        Dim dataStream As Stream = request.GetRequestStream()
        Dim writer As XmlWriter = XmlWriter.Create(dataStream)
        writer.WriteStartDocument()
        writer.WriteStartElement("Request")
        writer.WriteElementString("Function", "GMU")
        writer.WriteElementString("LocationId", "101")
        writer.WriteElementString("Restaurant", "30")
        writer.WriteElementString("Status", "0")

        ' Only articles flagged VisibleOnWeb are loaded; sorting by main group name keeps each
        ' group's articles next to each other, so the loop can open one MenuType per run of
        ' articles.
        Dim articles = New SmartList(Of Article)("VisibleOnWeb=1")
        articles.ApplySort(articles.GetItemProperties.Find("MainGroup.Name", True), ComponentModel.ListSortDirection.Ascending)

        ' CatId holds the ID of the group whose MenuType is open; -1 means none is open yet, so
        ' the first article opens a group without closing anything.
        Dim CatId As Integer = -1
        For Each article In articles
            ' For articles in groups with IDs 3, 3 and 7, the first article opens MenuType 3 and
            ' the second adds to it. The third closes MenuType 3 and opens MenuType 7.
            If CatId <> article.MainGroup.ID Then
                If CatId <> -1 Then
                    writer.WriteEndElement()
                End If
                writer.WriteStartElement("MenuType")
                writer.WriteElementString("CategoryNo", article.MainGroup.MainGroupNo)
                writer.WriteElementString("Descr", article.MainGroup.Name)
                CatId = article.MainGroup.ID
            End If
            writer.WriteStartElement("MenuChoice")
            writer.WriteElementString("MCno", article.ArticleNo)
            writer.WriteElementString("Name", article.Name)
            writer.WriteElementString("Description", article.Description)
            writer.WriteElementString("FBM", "B")
            writer.WriteElementString("Price", article.SalesPrice)
            writer.WriteEndElement()
        Next

        ' WriteEndDocument closes the last MenuType and the Request element, so the final group
        ' needs no explicit end.
        writer.WriteEndDocument()
        writer.Close()
        dataStream.Close()

        Dim response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
        Dim xx = (response.StatusDescription)

        dataStream = response.GetResponseStream()
        Dim reader As StreamReader = New StreamReader(dataStream)
        Dim responseFromServer As String = reader.ReadToEnd
        reader.Close()
        dataStream.Close()
        response.Close()
        Return True
    End Function

End Class
