' Stand-in web server for the services the program calls and that cannot be reached here: the
' TMDb API v3 (as TMDbLib asks it), TMDb images, fanart.tv API v3, ChapterDB and IMDb title pages.
' It listens on http://localhost:PORT/ (PORT from the first argument, default 8765) and answers
' from catalogue.json beside it. Images are blank, larger than the program's resize limits.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports Newtonsoft.Json.Linq

Module Program
    Private Catalogue As JObject

    Sub Main(args As String())
        Dim Port = If(args.Length > 0, args(0), "8765")
        Catalogue = JObject.Parse(IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "catalogue.json")))
        Dim Listener As New HttpListener
        Listener.Prefixes.Add("http://localhost:" & Port & "/")
        Listener.Start()
        Console.WriteLine("Stand-in listening on http://localhost:" & Port & "/")
        Do
            Dim Context = Listener.GetContext()
            Threading.ThreadPool.QueueUserWorkItem(Sub() Answer(Context))
        Loop
    End Sub

    Private Sub Answer(Context As HttpListenerContext)
        Dim Request = Context.Request
        Dim Status = 200
        Dim Body As Byte() = Nothing
        Dim ContentType = "application/json"
        Try
            Dim Path = Request.Url.AbsolutePath
            Dim Query = Request.QueryString
            Dim m As Match
            If Regex.IsMatch(Path, "\.(jpg|jpeg|png)$", RegexOptions.IgnoreCase) Then
                ContentType = If(Path.ToLower.EndsWith(".png"), "image/png", "image/jpeg")
                Body = BlankImage(Path)
            ElseIf Path.StartsWith("/3/") Then
                Body = Json(TMDb(Path.Substring(3), Query))
            ElseIf Path.StartsWith("/fanart/v3/") Then
                ' The api_key query parameter is never checked. The real fanart.tv API needs a
                ' valid key to answer.
                m = Regex.Match(Path, "^/fanart/v3/(movies|tv)/([^/]+)$")
                Body = Json(If(m.Success, Catalogue("fanart")(m.Groups(1).Value)(m.Groups(2).Value), Nothing))
            ElseIf Path = "/chapterdb/chapters/search" Then
                ContentType = "text/xml"
                Body = Encoding.UTF8.GetBytes(Chapters(Query("title")))
            ElseIf Path.StartsWith("/imdb/title/") Then
                ContentType = "text/html"
                Dim Title = Catalogue("imdb")(Path.Substring(12).Trim("/"c).ToLower)
                ' Only a bare page with a <title> element is served, where a real IMDb title page
                ' has much more markup.
                If Title IsNot Nothing Then Body = Encoding.UTF8.GetBytes("<html><head><title>" & HttpUtility.HtmlEncode(CStr(Title)) & " - IMDb</title></head><body></body></html>")
            End If
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
            Status = 500
            Body = Encoding.UTF8.GetBytes("{""status_message"":""" & HttpUtility.JavaScriptStringEncode(ex.Message) & """}")
        End Try
        If Body Is Nothing Then
            Status = 404
            Body = Encoding.UTF8.GetBytes("{""status_code"":34,""status_message"":""The resource you requested could not be found.""}")
        End If
        Console.WriteLine(Status & " " & Request.Url.PathAndQuery)
        Try
            Context.Response.StatusCode = Status
            Context.Response.ContentType = ContentType
            Context.Response.ContentLength64 = Body.Length
            Context.Response.OutputStream.Write(Body, 0, Body.Length)
            Context.Response.Close()
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try
    End Sub

    Private Function Json(Token As JToken) As Byte()
        If Token Is Nothing OrElse Token.Type = JTokenType.Null Then Return Nothing
        Return Encoding.UTF8.GetBytes(Token.ToString(Newtonsoft.Json.Formatting.None))
    End Function

#Region "TMDb"
    Private Function TMDb(Path As String, Query As Specialized.NameValueCollection) As JToken
        Dim Language = If(Query("language"), "en").ToLower
        ' Region variants collapse to two letters, e.g. "pt-BR" and "pt-PT" both become "pt". Real
        ' TMDb keeps region-specific translations apart.
        If Language.Length > 2 Then Language = Language.Substring(0, 2)
        Dim Parts = Path.Split("/"c)
        Select Case True
            Case Path = "search/movie"
                Dim Year = Val(Query("year"))
                Return Page(Catalogue("movies").Where(Function(m) Matches(m, Query("query"), "title", "original_title") AndAlso (Year = 0 OrElse CStr(m("release_date")).StartsWith(Year.ToString))).Select(Function(m) SearchMovie(m, Language)))
            Case Path = "search/tv"
                Return Page(Catalogue("tv").Where(Function(t) Matches(t, Query("query"), "name", "original_name")).Select(Function(t) New JObject From {{"id", t("id")}, {"name", Text(t("name"), Language, True)}, {"original_name", t("original_name")}, {"first_air_date", t("first_air_date")}}))
            Case Parts(0) = "movie" AndAlso Parts.Length = 2
                Return Movie(FindMovie(Parts(1)), Language, If(Query("append_to_response"), ""))
            Case Parts(0) = "movie" AndAlso Parts.Length = 3 AndAlso Parts(2) = "videos"
                Dim m = FindMovie(Parts(1))
                If m Is Nothing Then Return Nothing
                ' Every video is reported as an English "Trailer" of size 1080. Real TMDb gives
                ' each video its own type, language and size.
                Return New JObject From {{"id", m("id")}, {"results", New JArray(m("videos").Select(Function(v, i) New JObject From {{"id", CStr(m("id")) & "-" & i}, {"key", v("key")}, {"name", v("name")}, {"site", v("site")}, {"type", "Trailer"}, {"iso_639_1", "en"}, {"size", 1080}}))}}
            Case Parts(0) = "collection" AndAlso Parts.Length = 2
                Dim c = Catalogue("collections").FirstOrDefault(Function(a) CStr(a("id")) = Parts(1))
                If c Is Nothing Then Return Nothing
                Return New JObject From {{"id", c("id")}, {"name", Text(c("name"), Language, True)}, {"overview", Text(c("overview"), Language, False)}, {"poster_path", c("poster_path")}, {"backdrop_path", c("backdrop_path")},
                    {"parts", New JArray(c("parts").Select(Function(id) SearchMovie(FindMovie(CStr(id)), Language)))}}
            Case Parts(0) = "tv"
                Dim t = Catalogue("tv").FirstOrDefault(Function(a) CStr(a("id")) = Parts(1))
                If t Is Nothing Then Return Nothing
                If Parts.Length = 2 Then Return TVShow(t, Language)
                Dim s = t("seasons").FirstOrDefault(Function(a) Parts.Length > 3 AndAlso Parts(2) = "season" AndAlso CStr(a("season_number")) = Parts(3))
                If s Is Nothing Then Return Nothing
                If Parts.Length = 4 Then Return Season(s, Language)
                Dim e = s("episodes").FirstOrDefault(Function(a) Parts.Length = 6 AndAlso Parts(4) = "episode" AndAlso CStr(a("episode_number")) = Parts(5))
                If e Is Nothing Then Return Nothing
                Return Episode(e, CInt(s("season_number")), Language)
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' True when every word of the query stands in one of the names, in any language.
    ''' </summary>
    Private Function Matches(Item As JToken, Query As String, ParamArray Fields() As String) As Boolean
        Dim Words = If(Query, "").ToLower.Split({" "c, "."c, "-"c, ":"c}, StringSplitOptions.RemoveEmptyEntries)
        If Words.Length = 0 Then Return False
        Dim Names As New List(Of String)
        For Each Field In Fields
            If Item(Field).Type = JTokenType.Object Then Names.AddRange(CType(Item(Field), JObject).Properties.Select(Function(p) CStr(p.Value))) Else Names.Add(CStr(Item(Field)))
        Next
        Return Names.Any(Function(n) Words.All(Function(w) n.ToLower.Contains(w)))
    End Function

    ''' <summary>
    ''' The text in Language; with Fallback the English one where that is missing, else "".
    ''' </summary>
    Private Function Text(Texts As JToken, Language As String, Fallback As Boolean) As String
        If Texts Is Nothing OrElse Texts.Type <> JTokenType.Object Then Return ""
        Dim Value = CStr(Texts(Language))
        If Value = "" AndAlso Fallback Then Value = CStr(Texts("en"))
        Return If(Value, "")
    End Function

    Private Function Page(Results As IEnumerable(Of JToken)) As JObject
        Dim List = Results.ToList
        ' Every match comes on a single page, with total_pages 1. Real TMDb splits search results
        ' into pages of 20.
        Return New JObject From {{"page", 1}, {"results", New JArray(List)}, {"total_pages", 1}, {"total_results", List.Count}}
    End Function

    Private Function FindMovie(ID As String) As JToken
        Return Catalogue("movies").FirstOrDefault(Function(m) CStr(m("id")) = ID OrElse CStr(m("imdb_id")) = ID)
    End Function

    Private Function SearchMovie(m As JToken, Language As String) As JObject
        Return New JObject From {{"id", m("id")}, {"title", Text(m("title"), Language, True)}, {"original_title", m("original_title")}, {"release_date", m("release_date")}, {"overview", Text(m("overview"), Language, False)}, {"poster_path", m("poster_path")}}
    End Function

    Private Function Names(List As JToken) As JArray
        Return New JArray(List.Select(Function(n, i) New JObject From {{"id", i + 1}, {"name", n}}))
    End Function

    ''' <summary>
    ''' Cast ids count from 1 and crew ids from 100 by position. Real TMDb gives each person a
    ''' stable id of their own.
    ''' </summary>
    Private Function Credits(Item As JToken) As JObject
        Return New JObject From {
            {"cast", New JArray(Item("cast").Select(Function(c, i) New JObject From {{"id", i + 1}, {"name", c("name")}, {"character", c("character")}, {"profile_path", c("profile_path")}, {"order", i}}))},
            {"crew", New JArray(Item("crew").Select(Function(c, i) New JObject From {{"id", i + 100}, {"name", c("name")}, {"job", c("job")}, {"department", "Crew"}, {"profile_path", c("profile_path")}}))}}
    End Function

    Private Function Movie(m As JToken, Language As String, Append As String) As JObject
        If m Is Nothing Then Return Nothing
        Dim Result = SearchMovie(m, Language)
        Result("imdb_id") = m("imdb_id")
        Result("tagline") = Text(m("tagline"), Language, False)
        For Each Field In {"runtime", "vote_average", "vote_count", "status", "backdrop_path"}
            Result(Field) = m(Field)
        Next
        Result("genres") = Names(m("genres"))
        Result("production_companies") = Names(m("companies"))
        ' Country codes are left as "", where real TMDb fills in the ISO 3166-1 code.
        Result("production_countries") = New JArray(m("countries").Select(Function(n) New JObject From {{"iso_3166_1", ""}, {"name", n}}))
        Dim c = Catalogue("collections").FirstOrDefault(Function(a) CStr(a("id")) = CStr(m("collection")))
        If c IsNot Nothing Then Result("belongs_to_collection") = New JObject From {{"id", c("id")}, {"name", Text(c("name"), Language, True)}, {"poster_path", c("poster_path")}, {"backdrop_path", c("backdrop_path")}}
        If Append.Contains("credits") Then Result("credits") = Credits(m)
        If Append.Contains("releases") Then Result("releases") = New JObject From {{"countries", New JArray(CType(m("certifications"), JObject).Properties.Select(Function(p) New JObject From {{"iso_3166_1", p.Name}, {"certification", p.Value}, {"primary", False}, {"release_date", m("release_date")}}))}}
        ' Appended images always come back as empty lists. Real TMDb lists the movie's backdrops
        ' and posters here.
        If Append.Contains("images") Then Result("images") = New JObject From {{"backdrops", New JArray}, {"posters", New JArray}}
        Return Result
    End Function

    Private Function TVShow(t As JToken, Language As String) As JObject
        Dim Result = New JObject From {{"id", t("id")}, {"name", Text(t("name"), Language, True)}, {"original_name", t("original_name")}, {"overview", Text(t("overview"), Language, False)}}
        For Each Field In {"first_air_date", "vote_average", "vote_count", "status", "poster_path", "backdrop_path"}
            Result(Field) = t(Field)
        Next
        Result("networks") = Names(t("networks"))
        Result("genres") = Names(t("genres"))
        Result("content_ratings") = New JObject From {{"results", New JArray(CType(t("certifications"), JObject).Properties.Select(Function(p) New JObject From {{"iso_3166_1", p.Name}, {"rating", p.Value}}))}}
        Result("credits") = Credits(t)
        Result("external_ids") = New JObject From {{"imdb_id", t("imdb_id")}, {"tvdb_id", t("tvdb_id")}}
        Result("images") = New JObject From {{"backdrops", New JArray}, {"posters", New JArray}}
        Result("seasons") = New JArray(t("seasons").Select(Function(s) New JObject From {{"id", s("id")}, {"season_number", s("season_number")}, {"name", Text(s("name"), Language, True)}, {"episode_count", s("episodes").Count}, {"poster_path", s("poster_path")}}))
        Return Result
    End Function

    Private Function Season(s As JToken, Language As String) As JObject
        Return New JObject From {{"id", s("id")}, {"season_number", s("season_number")}, {"name", Text(s("name"), Language, True)}, {"overview", Text(s("overview"), Language, False)}, {"poster_path", s("poster_path")},
            {"episodes", New JArray(s("episodes").Select(Function(e) Episode(e, CInt(s("season_number")), Language)))},
            {"credits", New JObject From {{"cast", New JArray}, {"crew", New JArray}}}, {"images", New JObject From {{"posters", New JArray}}}, {"external_ids", New JObject}}
    End Function

    Private Function Episode(e As JToken, SeasonNumber As Integer, Language As String) As JObject
        Return New JObject From {{"id", e("id")}, {"episode_number", e("episode_number")}, {"season_number", SeasonNumber}, {"name", Text(e("name"), Language, False)}, {"overview", Text(e("overview"), Language, False)},
            {"air_date", e("air_date")}, {"still_path", e("still_path")}, {"crew", New JArray}, {"guest_stars", New JArray}}
    End Function
#End Region

    ''' <summary>
    ''' ChapterDB's search answer: every chapter set whose title holds the searched title.
    ''' </summary>
    Private Function Chapters(Title As String) As String
        Dim Xml As New XElement("results")
        For Each c In Catalogue("chapterdb").Where(Function(a) Title <> "" AndAlso CStr(a("title")).ToLower.Contains(Title.ToLower))
            Xml.Add(New XElement("chapterInfo",
                New XElement("title", CStr(c("title"))),
                New XElement("ref", New XElement("chapterSetId", CStr(c("chapterSetId")))),
                New XElement("source", New XElement("type", CStr(c("type"))), New XElement("hash", CStr(c("hash"))), New XElement("duration", CStr(c("duration")))),
                New XElement("chapters", c("chapters").Select(Function(ch) New XElement("chapter", New XAttribute("time", CStr(ch("time"))), New XAttribute("name", CStr(ch("name"))))))))
        Next
        Return Xml.ToString
    End Function

    ''' <summary>
    ''' A blank image: 2000x3000 for posters, 2560x1440 for anything else.
    ''' </summary>
    Private Function BlankImage(Path As String) As Byte()
        ' The size depends only on whether the path contains "poster". Real image hosts serve
        ' actual pictures at whatever size they were stored.
        Dim Size = If(Path.ToLower.Contains("poster"), New Size(2000, 3000), New Size(2560, 1440))
        Using Bmp As New Bitmap(Size.Width, Size.Height)
            Using g = Graphics.FromImage(Bmp)
                g.Clear(Color.SlateGray)
            End Using
            Using ms As New IO.MemoryStream
                Bmp.Save(ms, If(Path.ToLower.EndsWith(".png"), ImageFormat.Png, ImageFormat.Jpeg))
                Dim Bytes = ms.ToArray
                ' libgdiplus writes no density into the JFIF header; image hosts deliver 72 dpi.
                If Encoding.ASCII.GetString(Bytes, 6, 4) = "JFIF" Then
                    Bytes(13) = 1
                    Bytes(15) = 72
                    Bytes(17) = 72
                End If
                Return Bytes
            End Using
        End Using
    End Function
End Module
