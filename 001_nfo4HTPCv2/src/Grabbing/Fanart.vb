Imports Newtonsoft.Json.Linq

Namespace Grabbing
''' <summary>
''' Reads movie, collection and TV artwork from fanart.tv (API v3).
''' </summary>
Public Class Fanart
    Private ReadOnly ApiKey As String = "YOUR_FANART_API_KEY"

    ''' <summary>
    ''' Fills the kinds still empty from the movie, and the MovieSet kinds from the collection
    ''' when Collection_ID is not "".
    ''' </summary>
    Public Function GetFanart_MOVIE(TMDB_ID As String, Images As CMedia_Images, Language As String, Collection_ID As String) As CMedia_Images
        Dim Movie = GetJSON("movies", TMDB_ID)
        If Movie IsNot Nothing Then
            With Images
                If .ClearLogo = "" Then .ClearLogo = GetImage(Movie, Language, "hdmovielogo|movielogo")
                If .ClearArt = "" Then .ClearArt = GetImage(Movie, Language, "hdmovieclearart|movieart")
                If .Disc = "" Then .Disc = GetImage(Movie, Language, "moviedisc")
                If .Banner = "" Then .Banner = GetImage(Movie, Language, "moviebanner")
                If .Thumb = "" Then .Thumb = GetImage(Movie, Language, "moviethumb")
                If .Poster = "" Then .Poster = GetImage(Movie, Language, "movieposter")
                If .Fanart = "" Then .Fanart = GetImage(Movie, Language, "moviebackground")
            End With
        End If

        If Collection_ID <> "" Then
            Dim Collection = GetJSON("movies", Collection_ID)
            If Collection IsNot Nothing Then
                With Images
                    If .MovieSet_ClearLogo = "" Then .MovieSet_ClearLogo = GetImage(Collection, Language, "hdmovielogo|movielogo")
                    If .MovieSet_ClearArt = "" Then .MovieSet_ClearArt = GetImage(Collection, Language, "hdmovieclearart|movieart")
                    If .MovieSet_Banner = "" Then .MovieSet_Banner = GetImage(Collection, Language, "moviebanner")
                    If .MovieSet_Thumb = "" Then .MovieSet_Thumb = GetImage(Collection, Language, "moviethumb")
                    If .MovieSet_Poster = "" Then .MovieSet_Poster = GetImage(Collection, Language, "movieposter")
                    If .MovieSet_Fanart = "" Then .MovieSet_Fanart = GetImage(Collection, Language, "moviebackground")
                End With
            End If
        End If
        Return Images
    End Function

    ''' <summary>
    ''' Season -1 fills the show's kinds; 0 and up that season's poster, banner and thumb.
    ''' </summary>
    Public Function GetFanart_TV(TVDB_ID As String, Images As CMedia_Images, Language As String, Season As Integer) As CMedia_Images
        Dim Show = GetJSON("tv", TVDB_ID)
        If Show Is Nothing Then Return Images

        With Images
            If Season = -1 Then
                If .ClearLogo = "" Then .ClearLogo = GetImage(Show, Language, "hdtvlogo|clearlogo")
                If .ClearArt = "" Then .ClearArt = GetImage(Show, Language, "hdclearart|clearart")
                If .Banner = "" Then .Banner = GetImage(Show, Language, "tvbanner")
                If .Thumb = "" Then .Thumb = GetImage(Show, Language, "tvthumb")
                If .Poster = "" Then .Poster = GetImage(Show, Language, "tvposter")
                If .Fanart = "" Then .Fanart = GetImage(Show, Language, "showbackground")
            Else
                If .Poster = "" Then .Poster = GetImage(Show, Language, "seasonposter", Season:=Season.ToString)
                If .Banner = "" Then .Banner = GetImage(Show, Language, "seasonbanner", Season:=Season.ToString)
                If .Thumb = "" Then .Thumb = GetImage(Show, Language, "seasonthumb", Season:=Season.ToString)
            End If
        End With
        Return Images
    End Function

    ''' <summary>
    ''' Saves fanart.tv's answer for the id into Output: the movies answer, or the tv answer where
    ''' the movies endpoint has nothing for that id.
    ''' </summary>
    Public Sub Fanart_JSON(ID As String, Output As String)
        Dim Answer = GetJSON("movies", ID)
        If Answer Is Nothing Then Answer = GetJSON("tv", ID)
        If Answer Is Nothing Then
            Status("Nothing found on fanart.tv for ID " & ID, True)
            Return
        End If
        IO.File.WriteAllText(Output, Answer.ToString)
        Status("Saved fanart.tv information to " & Output, True)
    End Sub

    ''' <summary>
    ''' Nothing when the request fails or the answer is no object.
    ''' </summary>
    Private Function GetJSON(Type As String, ID As String) As JObject
        If ID = "" Then Return Nothing
        Using Client As New Net.WebClient With {.Encoding = Text.Encoding.UTF8}
            Try
                Return TryCast(JToken.Parse(Client.DownloadString(String.Format("{0}/{1}/{2}?api_key={3}", Setting.Server.Fanart, Type, Uri.EscapeDataString(ID), ApiKey))), JObject)
            Catch ex As Exception
                WriteLog(1, Logging.cProtocol.eLogType.WARN, "FANART", Type & "/" & ID & ": " & ex.Message)
                Return Nothing
            End Try
        End Using
    End Function

    ''' <summary>
    ''' The URL of the best image of the kinds (split by '|'): one in Language first, then
    ''' English, then any; the most liked first. "" when there is none.
    ''' </summary>
    Private Function GetImage(Answer As JObject, Language As String, Kinds As String, Optional Season As String = "") As String
        Dim Found As New List(Of JToken)
        For Each Kind In Kinds.Split("|"c)
            If TypeOf Answer(Kind) Is JArray Then Found.AddRange(Answer(Kind).Where(Function(a) Season = "" OrElse CStr(a("season")) = Season))
        Next
        For Each Lang In {Language.ToLower, "en", Nothing}
            Dim Best = Found.Where(Function(a) Lang Is Nothing OrElse CStr(a("lang")) = Lang).OrderByDescending(Function(a) Val(CStr(a("likes")))).FirstOrDefault
            If Best IsNot Nothing Then Return CStr(Best("url"))
        Next
        Return ""
    End Function
End Class
End Namespace
