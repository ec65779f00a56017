' Stand-in for the four web sites that Manage Collection reads: www.imdb.com,
' www.videodetective.net, www.dvd-venner.dk and www.amazon.com. There is no internet here; the
' program's WebClient goes through the HTTP proxy that http_proxy names, so this one proxy on
' 127.0.0.1 answers for all four, by host. Every page and picture is made on request from the
' records of catalogue.xml, in the shape that the program's parsers cut.
'   Web.exe PORT
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Text
Imports System.Web

''' <summary>
''' Main loads the catalogue once into the shared objCatalogue, then answers one request at a time
''' in an endless loop, reading a POST body as form fields. Answer picks the builder by host and
''' path. A film is found by the attribute that holds that site's number (imdb, trailer, dvdvenner
''' or amazon), and a person by id. Number keeps only the leading digits and drops their zeros, so
''' /title/tt0000105/ and Title?0000105 both find imdb="105". A builder's Nothing, an unknown
''' address or an exception caught in Main becomes a 404 with a short HTML body.
''' </summary>
Public Class Web

    Private Shared objCatalogue As New XmlDocument

    Public Shared Sub Main(ByVal aryArguments As String())
        objCatalogue.Load(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "catalogue.xml"))
        Dim objListener As New HttpListener
        objListener.Prefixes.Add("http://*:" & aryArguments(0) & "/")
        objListener.Start()
        Console.WriteLine("Web stand-in on 127.0.0.1:" & aryArguments(0))
        While True
            Dim objContext As HttpListenerContext = objListener.GetContext()
            Dim objRequest As HttpListenerRequest = objContext.Request
            Dim objBody As New Specialized.NameValueCollection
            If objRequest.HttpMethod = "POST" Then
                objBody = HttpUtility.ParseQueryString(New IO.StreamReader(objRequest.InputStream).ReadToEnd())
            End If
            Dim aryAnswer As Byte() = Nothing
            Dim strType As String = "text/html"
            Try
                aryAnswer = Answer(objRequest.Url, objBody, strType)
            Catch ex As Exception
                Console.WriteLine(ex.ToString())
            End Try
            Console.WriteLine(objRequest.HttpMethod & " " & objRequest.Url.ToString() & " " & If(aryAnswer Is Nothing, "404", "200"))
            If aryAnswer Is Nothing Then
                objContext.Response.StatusCode = 404
                aryAnswer = Encoding.UTF8.GetBytes("<html><body>Not found</body></html>")
            End If
            objContext.Response.ContentType = strType
            objContext.Response.OutputStream.Write(aryAnswer, 0, aryAnswer.Length)
            objContext.Response.Close()
        End While
    End Sub

    ''' <summary>The page or picture for the address, or Nothing where the site has none.</summary>
    Private Shared Function Answer(ByVal objUrl As Uri, ByVal objBody As Specialized.NameValueCollection, ByRef strType As String) As Byte()
        Dim strPath As String = Uri.UnescapeDataString(objUrl.AbsolutePath)
        Dim strQuery As String = Uri.UnescapeDataString(objUrl.Query.TrimStart("?"c))
        ' The number that the query carries: after its "=" (publishedid=N, dvd_id=N), or whole (Title?N).
        Dim strQueryNumber As String = Number(strQuery.Substring(strQuery.IndexOf("=") + 1))
        Dim strHtml As String = Nothing
        Select Case objUrl.Host
            Case "www.imdb.com"
                If strPath = "/find" Then
                    strHtml = ImdbSearch(HttpUtility.ParseQueryString(strQuery.Replace(";", "&"))("q"))
                ElseIf strPath.StartsWith("/title/tt") AndAlso strPath.EndsWith("/trailers") Then
                    strHtml = Trailers(Film("imdb", Number(strPath.Substring(9))))
                ElseIf strPath.StartsWith("/title/tt") Then
                    strHtml = ImdbTitle(Film("imdb", Number(strPath.Substring(9))))
                ElseIf strPath = "/Title" Then
                    strHtml = ImdbTitle(Film("imdb", strQueryNumber))
                ElseIf strPath.StartsWith("/name/nm") Then
                    strHtml = ImdbName(Person(Number(strPath.Substring(8))))
                ElseIf strPath.StartsWith("/images/nm") Then
                    strType = "image/jpeg"
                    Return Picture(Person(Number(strPath.Substring(10))), 100, 140)
                End If
            Case "www.videodetective.net"
                If strPath = "/videoad/adredir.asp" AndAlso Film("trailer", strQueryNumber) IsNot Nothing Then
                    strHtml = "<ASX version=""3.0""><ENTRY><REF HREF=""http://www.videodetective.net/trailers/" & strQueryNumber & ".wmv"" /></ENTRY></ASX>"
                End If
            Case "www.dvd-venner.dk"
                If strPath = "/filminfo/find_dvd.asp" Then
                    strHtml = DvdVennerSearch(objBody("search"))
                ElseIf strPath = "/filminfo/film_fakta.asp" Then
                    strHtml = DvdVennerFilm(Film("dvdvenner", strQueryNumber))
                End If
            Case "www.amazon.com"
                If strPath.StartsWith("/exec/obidos/search-handle-form/") Then
                    strHtml = AmazonSearch(objBody("field-keywords"))
                ElseIf strPath.StartsWith("/exec/obidos/tg/detail/-/") Then
                    strHtml = AmazonDetail(Film("amazon", strPath.Split("/"c)(6)))
                ElseIf strPath.StartsWith("/images/") Then
                    strType = "image/jpeg"
                    Return Picture(Film("amazon", IO.Path.GetFileNameWithoutExtension(strPath)), 300, 420)
                End If
        End Select
        If strHtml Is Nothing Then Return Nothing
        Return Encoding.UTF8.GetBytes(strHtml)
    End Function

    Private Shared Function Number(ByVal strText As String) As String
        Dim strDigits As String = New String(strText.TakeWhile(AddressOf Char.IsDigit).ToArray())
        Return If(strDigits = "", "", CStr(CLng(strDigits)))
    End Function

    Private Shared Function Film(ByVal strAttribute As String, ByVal strValue As String) As XmlElement
        If strValue = "" Then Return Nothing
        Return objCatalogue.SelectNodes("/catalogue/film").Cast(Of XmlElement)().FirstOrDefault(Function(e) e.GetAttribute(strAttribute) = strValue)
    End Function

    Private Shared Function Person(ByVal strId As String) As XmlElement
        Return objCatalogue.SelectNodes("/catalogue/person").Cast(Of XmlElement)().FirstOrDefault(Function(e) e.GetAttribute("id") = strId)
    End Function

    ''' <summary>The films whose English, Danish or original title holds the words searched for.</summary>
    Private Shared Function Matches(ByVal strSearch As String) As List(Of XmlElement)
        Dim strWanted As String = If(strSearch, "").Trim().ToLowerInvariant()
        Return objCatalogue.SelectNodes("/catalogue/film").Cast(Of XmlElement)().Where(
            Function(e) strWanted <> "" AndAlso {"title", "danish", "original"}.Any(Function(a) e.GetAttribute(a).ToLowerInvariant().Contains(strWanted))).ToList()
    End Function

    Private Shared Function Tt(ByVal objFilm As XmlElement) As String
        Return "tt" & CInt(objFilm.GetAttribute("imdb")).ToString("0000000")
    End Function

    Private Shared Function Nm(ByVal objPerson As XmlElement) As String
        Return "nm" & CInt(objPerson.GetAttribute("id")).ToString("0000000")
    End Function

    Private Shared Function Html(ByVal strTitle As String, ByVal strBody As String) As String
        Return "<html><head><title>" & HttpUtility.HtmlEncode(strTitle) & "</title></head><body>" & strBody & "</body></html>"
    End Function

    Private Shared Function ImdbSearch(ByVal strSearch As String) As String
        Dim lstFound As List(Of XmlElement) = Matches(strSearch)
        If lstFound.Count = 1 Then Return ImdbTitle(lstFound(0))
        Dim objBody As New StringBuilder("<h1>IMDb name and title search</h1><p>Titles (" & lstFound.Count & " matches)</p><ol>")
        For Each objFilm As XmlElement In lstFound
            objBody.Append("<li><a href=""/title/" & Tt(objFilm) & "/"">" & HttpUtility.HtmlEncode(objFilm.GetAttribute("title")) & "</a> (" & objFilm.GetAttribute("year") & ")</li>")
        Next
        Return Html("IMDb Search", objBody.Append("</ol>").ToString())
    End Function

    ''' <summary>
    ''' A film's page, without the parts that the catalogue leaves empty. A cast longer than four is
    ''' cut after four under "Cast overview, first billed only"; a shorter one stands whole under
    ''' "Credited cast". Both end with a "(more)" link.
    ''' </summary>
    Private Shared Function ImdbTitle(ByVal objFilm As XmlElement) As String
        If objFilm Is Nothing Then Return Nothing
        Dim objDirector As XmlElement = Person(objFilm.GetAttribute("director"))
        Dim aryCast As XmlElement() = objFilm.GetAttribute("cast").Split(" "c).Select(AddressOf Person).ToArray()
        Dim objBody As New StringBuilder
        objBody.Append("<link rel=""canonical"" href=""http://www.imdb.com/title/" & Tt(objFilm) & "/"" />")
        If objFilm.GetAttribute("title") <> "" Then
            objBody.Append("<h1 class=""title"">" & HttpUtility.HtmlEncode(objFilm.GetAttribute("title")) & " <span>(<a href=""/Years/" & objFilm.GetAttribute("year") & """>" & objFilm.GetAttribute("year") & "</a>)</span></h1>")
        End If
        objBody.Append("<div><b>User Rating:</b> <b>" & objFilm.GetAttribute("rating") & "/10</b></div>")
        objBody.Append("<div><b>Directed by</b><br><a href=""/name/" & Nm(objDirector) & "/"">" & HttpUtility.HtmlEncode(objDirector.GetAttribute("name")) & "</a><br></div>")
        objBody.Append("<div><b>Genre:</b> <a href=""/Sections/Genres/" & objFilm.GetAttribute("genre") & "/"">" & objFilm.GetAttribute("genre") & "</a></div>")
        objBody.Append("<div><b>Tagline:</b>" & HttpUtility.HtmlEncode(objFilm("tagline").InnerText) & " <i>more</i></div>")
        objBody.Append("<div><b>Plot Outline:</b> " & HttpUtility.HtmlEncode(objFilm("plot").InnerText) & "<br></div>")
        objBody.Append("<div><b>Runtime:</b> " & objFilm.GetAttribute("runtime") & " min<br></div>")
        If objFilm.GetAttribute("cause") <> "" Then
            objBody.Append("<div><b><a href=""/mpaa"">MPAA</a>:</b> " & HttpUtility.HtmlEncode(objFilm.GetAttribute("cause")) & "<br></div>")
        End If
        If objFilm.GetAttribute("mpaa") <> "" Then
            objBody.Append("<div><b>Certification:</b> <a href=""/List?certificates=USA:" & objFilm.GetAttribute("mpaa") & "&&heading=14;USA;" & objFilm.GetAttribute("mpaa") & """>USA:" & objFilm.GetAttribute("mpaa") & "</a></div>")
        End If
        If objFilm.GetAttribute("cast") <> "" Then
            objBody.Append("<table class=""cast""><tr><td colspan=""2"">" & If(aryCast.Length > 4, "Cast overview, first billed only:", "Credited cast:") & "</td></tr>")
            For Each objActor As XmlElement In aryCast.Take(4)
                objBody.Append("<tr><td><a href=""/name/" & Nm(objActor) & "/"">" & HttpUtility.HtmlEncode(objActor.GetAttribute("name")) & "</a></td></tr>")
            Next
            objBody.Append("<tr><td><a href=""fullcredits#cast"">(more)</a></td></tr></table>")
        End If
        Return Html(objFilm.GetAttribute("title"), objBody.ToString())
    End Function

    Private Shared Function Trailers(ByVal objFilm As XmlElement) As String
        If objFilm Is Nothing Then Return Nothing
        If objFilm.GetAttribute("trailer") = "" Then Return Html("Trailers", "<p>No trailers.</p>")
        Return Html("Trailers", "<a href=""http://videodetective.com/home.asp?PublishedID=" & objFilm.GetAttribute("trailer") & """>Trailer</a>")
    End Function

    Private Shared Function ImdbName(ByVal objPerson As XmlElement) As String
        If objPerson Is Nothing Then Return Nothing
        Return Html(objPerson.GetAttribute("name"), "<h1>" & HttpUtility.HtmlEncode(objPerson.GetAttribute("name")) & "</h1>" & If(objPerson.GetAttribute("picture") = "none", "", "<a name=""headshot"" href=""photogallery""><img src=""http://www.imdb.com/images/" & Nm(objPerson) & ".jpg"" height=""140"" width=""100""></a>"))
    End Function

    Private Shared Function DvdVennerSearch(ByVal strSearch As String) As String
        Dim objBody As New StringBuilder("<table><tr><td class=""Tabeloverskrift1"">Titel</td></tr>")
        For Each objFilm As XmlElement In Matches(strSearch)
            objBody.Append("<tr><td><a href=""film_fakta.asp?dvd_id=" & objFilm.GetAttribute("dvdvenner") & """>" & HttpUtility.HtmlEncode(objFilm.GetAttribute("danish")) & "</a></td></tr>")
        Next
        Return Html("Find DVD", objBody.Append("</table>").ToString())
    End Function

    ''' <summary>
    ''' A film's page under a heading cell: its fields in label and value cells, the rating as a
    ''' picture of half stars out of five, the IMDb link under "Mere info", and the description with
    ''' its extras after it.
    ''' </summary>
    Private Shared Function DvdVennerFilm(ByVal objFilm As XmlElement) As String
        If objFilm Is Nothing Then Return Nothing
        Dim strStars As String = (Math.Round(Double.Parse(objFilm.GetAttribute("rating"), System.Globalization.CultureInfo.InvariantCulture)) / 2).ToString(System.Globalization.CultureInfo.InvariantCulture)
        Dim objBody As New StringBuilder("<table><tr><td style=""border-bottom: 1 dotted #91ACC6"" class=""overskrift"">Filmfakta</td></tr>")
        objBody.Append("<tr><td>Dansk titel:</td><td><b>" & HttpUtility.HtmlEncode(objFilm.GetAttribute("danish")) & "</b></td></tr>")
        objBody.Append("<tr><td>Engelsk titel:</td><td><p class=""tx"">" & HttpUtility.HtmlEncode(objFilm.GetAttribute("original")) & "</td></tr>")
        objBody.Append("<tr><td>Produceret:</td><td><p class=""tx"">" & objFilm.GetAttribute("year") & "<font size=""1""> (USA)</font></td></tr>")
        objBody.Append("<tr><td>DVD release:</td><td bgcolor=""#E9E9E9"">  " & If(objFilm.GetAttribute("release") = "", "n/a", objFilm.GetAttribute("release") & " (region 2)") & "</td></tr>")
        objBody.Append("<tr><td>Genre:</td><td bgcolor=""#E9E9E9"">" & objFilm.GetAttribute("genre") & "<font size=""1""></font></td></tr>")
        objBody.Append("<tr><td>Rating:</td><td><img src=""/grafik/ratings/" & strStars & ".gif""> (12  medlemmer har stemt)</td></tr>")
        objBody.Append("<tr><td>Mere info:</td><td><p class=""tx""><a href=""http://www.imdb.com/Title?" & CInt(objFilm.GetAttribute("imdb")).ToString("0000000") & """ target=""_blank"">IMDb</a></td></tr>")
        objBody.Append("<tr><td style=""border-bottom: 1 dotted #91ACC6"" class=""filmtekst"">" & HttpUtility.HtmlEncode(objFilm("plot").InnerText) & "<BR><BR>Ekstramateriale:<BR>Trailer</td></tr>")
        Return Html(objFilm.GetAttribute("danish"), objBody.Append("</table>").ToString())
    End Function

    Private Shared Function AmazonSearch(ByVal strSearch As String) As String
        Dim objBody As New StringBuilder("<h1>DVD search results</h1>")
        For Each objFilm As XmlElement In Matches(strSearch)
            objBody.Append("<p><a href=/exec/obidos/tg/detail/-/" & objFilm.GetAttribute("amazon") & "/?v=glance&s=dvd>" & HttpUtility.HtmlEncode(objFilm.GetAttribute("title")) & "</a> DVD (" & objFilm.GetAttribute("year") & ")</p>")
        Next
        Return Html("Amazon.com: DVD", objBody.ToString())
    End Function

    Private Shared Function AmazonDetail(ByVal objFilm As XmlElement) As String
        If objFilm Is Nothing Then Return Nothing
        Return Html(objFilm.GetAttribute("title"), "<table border=0 align=left><tr><td valign=top align=center><a href=""http://www.amazon.com/images/" & objFilm.GetAttribute("amazon") & ".jpg""><img src=""http://www.amazon.com/images/" & objFilm.GetAttribute("amazon") & ".jpg"" width=100></a><br>see larger picture</td></tr></table><h1>" & HttpUtility.HtmlEncode(objFilm.GetAttribute("title")) & "</h1>")
    End Function

    ''' <summary>A JPEG of the film's title or the person's name on a plain ground, or none.</summary>
    Private Shared Function Picture(ByVal objRecord As XmlElement, ByVal intWidth As Integer, ByVal intHeight As Integer) As Byte()
        If objRecord Is Nothing OrElse objRecord.GetAttribute("picture") = "none" Then Return Nothing
        Dim strName As String = If(objRecord.HasAttribute("title"), objRecord.GetAttribute("title"), objRecord.GetAttribute("name"))
        Using objImage As New Bitmap(intWidth, intHeight), objGraphics As Graphics = Graphics.FromImage(objImage), objStream As New IO.MemoryStream
            Dim intHue As Integer = strName.Sum(Function(c) AscW(c)) Mod 200
            objGraphics.Clear(Color.FromArgb(40 + intHue \ 2, 90, 240 - intHue))
            objGraphics.DrawString(strName, New Font(FontFamily.GenericSansSerif, intWidth \ 12), Brushes.White, New RectangleF(8, 8, intWidth - 16, intHeight - 16))
            objImage.Save(objStream, ImageFormat.Jpeg)
            Return objStream.ToArray()
        End Using
    End Function

End Class
