' Fetches movie metadata from TMDB through a TMDbClient and maps it onto the program's CVideo
' model. SearchMovie returns light search hits. GetMovie loads full details through Get_Movie,
' which asks for the movie in the requested language and, unless that is English, asks again in
' English, so that empty localized plot, tagline and collection text can fall back to it. The
' English requests change the client's default language and country for a while through
' SwitchLanguage, which keeps the previous values in instance fields, so such calls on one
' instance must not overlap. Image paths from TMDB become full URLs by prefixing the configured
' image server.
Imports System.Threading
Imports MediaCollector.cVideo_Mediainfo
Imports TMDbLib.Client
Imports TMDbLib.Objects.Collections
Imports TMDbLib.Objects.Movies
Imports TMDbLib.Objects.Search
Imports TMDbLib.Objects.General
Imports MediaCollector

Namespace Grabbing
Public Class TMDB_Movies
    Private Client As TMDbClient
    ''' <summary>
    ''' Prefix for every image path. TMDB paths are appended to it as they are, with nothing added
    ''' between them.
    ''' </summary>
    Private ImageURL As String = Setting.Server.TMDB_Images

    Public Sub New(Language As String, Optional Country As String = "US")
        ' The second argument is the SSL flag, True exactly when the configured API address uses
        ' the "https" scheme. Only the host part of that address, with its port, is passed as the
        ' base. Language serves for both text and images.
        Client = New TMDbClient("YOUR_TMDB_API_KEY", New Uri(Setting.Server.TMDB_API).Scheme = "https", New Uri(Setting.Server.TMDB_API).Authority) With {.DefaultLanguage = Language, .DefaultImageLanguage = Language, .DefaultCountry = Country}
    End Sub

    ''' <summary>
    ''' Returns an empty list, not Nothing, when the request fails, after reporting the error in the
    ''' status line.
    ''' </summary>
    Public Function SearchMovie(Name As String, Language As String, Optional Year As Integer = 0) As List(Of Result_SearchVideo)
        Main.Status("Searching on TMDB...", True)

        Dim FinalVar As New List(Of Result_SearchVideo)
        Dim Result As SearchContainer(Of SearchMovie)
        Try
            ' GetAwaiter.GetResult blocks until the request ends and rethrows the original
            ' exception rather than an AggregateException, so ex.Message below is the real cause.
            Result = Client.SearchMovieAsync(Name, Language, 0, True, Year).GetAwaiter.GetResult
        Catch ex As Exception
            Main.Status("Error while grabbing: " & ex.Message, True)
            Return FinalVar
        End Try
        For Each MovieResult In Result.Results
            FinalVar.Add(New Result_SearchVideo With {.Name = MovieResult.Title, .OriginalName = MovieResult.OriginalTitle, .ID = MovieResult.Id.ToString, .Database = EData_Provider.TMDB})
        Next
        Return FinalVar
    End Function

    ''' <summary>
    ''' These hold the single saved level of language and country between paired SwitchLanguage
    ''' calls.
    ''' </summary>
    Private OldLanguage As String = ""
    Private OldCountry As String = ""
    ''' <summary>
    ''' A non-empty language saves the current one and the country first and "" restores them, so
    ''' calls must come in pairs; only one level is kept.
    ''' </summary>
    Private Sub SwitchLanguage(Language As String)
        ' The country takes the language code too, so SwitchLanguage("EN") sets language, image
        ' language and country all to "EN".
        Dim Country As String = Language
        If Language <> "" Then OldLanguage = Client.DefaultLanguage : OldCountry = Client.DefaultCountry Else Language = OldLanguage : Country = OldCountry
        Client.DefaultLanguage = Language
        Client.DefaultImageLanguage = Language
        Client.DefaultCountry = Country
    End Sub

    Public Function GetMovie(ID As String, Language As String, SplitMovie As SplitMovie) As CVideo
        Main.Status("Grabbing on TMDB...", True)
        Dim Details = Get_Movie(ID, Language)
        ' Get_Movie leaves both values Nothing only when the request in the requested language
        ' fails. Once that request succeeds, Movie_EN is assigned on every path, which the English
        ' fallbacks below rely on.
        If Details.Movie_EN Is Nothing AndAlso Details.Movie Is Nothing Then
            Main.Status("Nothing found", True)
            Return Nothing
        End If
        Dim FinalVar As New CVideo
        With FinalVar
            .Name = Details.Movie.Title
            .SortTitle = Details.Movie.Title
            ' IIf evaluates both branches, so Movie_EN must be set even when the localized
            ' overview is used. An empty localized overview takes the English one.
            .Plot = IIf(Details.Movie.Overview <> "", Details.Movie.Overview, Details.Movie_EN.Overview).ToString

            ' ReleaseDate is nullable, and a missing date fails IsDate, which leaves Aired and
            ' Year empty.
            If IsDate(Details.Movie.ReleaseDate) Then
                .Aired = Details.Movie.ReleaseDate.Value.ToString("yyyy-MM-dd")
                .Year = Details.Movie.ReleaseDate.Value.Year.ToString
            End If

            .IDs.Add(New UniqueID With {.ID = Details.Movie.Id.ToString, .Provider = EData_Provider.TMDB.ToString})
            .IDs.Add(New UniqueID With {.ID = Details.Movie.ImdbId, .Provider = EData_Provider.IMDB.ToString})

            .Tagline = IIf(Details.Movie.Tagline <> "", Details.Movie.Tagline, Details.Movie_EN.Tagline).ToString
            ' A missing runtime turns into "", TryParse fails and sets Runtime to 0.
            Integer.TryParse(Details.Movie.Runtime.ToString, .MediaInfo.Runtime)
            .OriginalName = Details.Movie.OriginalTitle

            If Not IsNothing(Details.Movie.VoteAverage) Then .Rating = Details.Movie.VoteAverage
            If Not IsNothing(Details.Movie.VoteCount) Then .Votes = Details.Movie.VoteCount

            .Status = Details.Movie.Status

            ' Each name is added only once, so duplicate genres, companies or countries in the
            ' reply collapse into one entry.
            If Not IsNothing(Details.Movie.Genres) Then
                For Each Genre In Details.Movie.Genres
                    If Not .Genres.Contains(Genre.Name) Then .Genres.Add(Genre.Name)
                Next
            End If
            If Not IsNothing(Details.Movie.ProductionCompanies) Then
                For Each pCompany In Details.Movie.ProductionCompanies
                    If Not .ProductionCompanies.Contains(pCompany.Name) Then .ProductionCompanies.Add(pCompany.Name)
                Next
            End If

            If Not IsNothing(Details.Movie.ProductionCountries) Then
                For Each pCountry In Details.Movie.ProductionCountries
                    If Not .ProductionCountries.Contains(pCountry.Name) Then .ProductionCountries.Add(pCountry.Name)
                Next
            End If

            Dim MPAA As String = ""

            If Not IsNothing(Details.Movie.Releases) Then
                If Not IsNothing(Details.Movie.Releases.Countries) Then
                    ' A release entry counts when its country code equals the language code,
                    ' case-insensitively, so "de" matches "DE". An "en" or "us" entry is kept
                    ' apart as the fallback. When several entries match, the last one wins.
                    For Each Country In Details.Movie.Releases.Countries
                        If Country.Iso_3166_1.ToLower = Language.ToLower Then .Certification = Country.Certification
                        If Country.Iso_3166_1.ToLower = "en" Or Country.Iso_3166_1.ToLower = "us" Then MPAA = Country.Certification
                    Next
                End If
            End If
            ' A certification that is still unset compares equal to "" in Visual Basic string
            ' comparison, so the US value is used, or "" if none was found.
            If .Certification = "" Then .Certification = MPAA

            ' This is a separate request to TMDB, and an exception from it is not caught here.
            .Trailer = Me.GetTrailer(Details.Movie.Id)

            .Credits.Cast = Me.GetCast(Details.Movie.Credits)
            .Credits.Crew = Me.GetCrew(Details.Movie.Credits)

            .Images.Fanart = SetImage_TMDB(Details.Movie.BackdropPath)
            .Images.Poster = SetImage_TMDB(Details.Movie.PosterPath)

            If Not IsNothing(Details.Movie.BelongsToCollection) Then
                .Collection = Details.Movie.BelongsToCollection.Name
                .Collection_ID = Details.Movie.BelongsToCollection.Id
                .Images.MovieSet_Poster = SetImage_TMDB(Details.Movie.BelongsToCollection.PosterPath)
                .Images.MovieSet_Fanart = SetImage_TMDB(Details.Movie.BelongsToCollection.BackdropPath)

                ' The collection is fetched again because BelongsToCollection carries no overview.
                ' Its plot falls back to English in the same way as the movie plot.
                Dim CollectionDetails = Get_Collection(.Collection_ID, Language)
                If CollectionDetails.Collection IsNot Nothing Then .Collection_Plot = IIf(CollectionDetails.Collection.Overview <> "", CollectionDetails.Collection.Overview, CollectionDetails.Collection_EN.Overview).ToString
            End If
            .ExtraInfo = SplitMovie.Extras
            If .Collection <> "" Then
                Dim Month As String = "00"
                If IsDate(.Aired) Then Month = CDate(.Aired).Month.ToString("00")
                ' This groups a collection's movies by release order. Example: collection "Saga",
                ' Year "2005" and Aired in May give "Saga2005-05". With no release date, Year is
                ' empty as well, so the result is "Saga-00".
                .SortTitle = .Collection & .Year & "-" & Month
            End If
        End With
        Return FinalVar
    End Function

    Private Function SetImage_TMDB(Path As String) As String
        ' A Nothing path also equals "" in Visual Basic string comparison, so a missing image
        ' gives "" rather than the bare prefix.
        If Path = "" Then Return ""
        Return ImageURL & Path
    End Function

    Private Function GetCast(Credits As Credits) As List(Of CVideo_Credits_Cast)
        ' Without credits this returns Nothing, not an empty list, so .Credits.Cast can end up
        ' Nothing.
        If IsNothing(Credits) Then Return Nothing
        Dim ModifiedCast As New List(Of CVideo_Credits_Cast)
        For Each Cast In Credits.Cast
            ModifiedCast.Add(New CVideo_Credits_Cast With {
                             .Character = Cast.Character,
                             .Name = Cast.Name,
                             .Thumb = SetImage_TMDB(Cast.ProfilePath)})
        Next
        Return ModifiedCast
    End Function

    Private Function GetCrew(Credits As Credits) As List(Of CVideo_Credits_Crew)
        If IsNothing(Credits) Then Return Nothing
        Dim ModifiedCrew As New List(Of CVideo_Credits_Crew)
        For Each Cast In Credits.Crew
            ModifiedCrew.Add(New CVideo_Credits_Crew With {
                             .Job = Cast.Job,
                             .Name = Cast.Name,
                             .Thumb = SetImage_TMDB(Cast.ProfilePath)})
        Next
        Return ModifiedCrew
    End Function

    Private Function GetTrailer(ID As Integer) As List(Of CVideo.CTrailer)
        ' Site names are matched in upper case, so "YouTube" and "YOUTUBE" are treated alike.
        ' Trailers on any other site are logged and left out.
        Dim Trailers = Client.GetMovieVideosAsync(ID).GetAwaiter.GetResult.Results
        Dim ModifiedTrailers As New List(Of CVideo.CTrailer)
        If IsNothing(Trailers) Then Return ModifiedTrailers
        For Each trailer In Trailers
            Select Case trailer.Site.ToUpper
                Case "YOUTUBE" : ModifiedTrailers.Add(New CVideo.CTrailer With {.URL = "https://www.youtube.com/watch?v=" & trailer.Key, .Name = trailer.Name})
                Case "VIMEO" : ModifiedTrailers.Add(New CVideo.CTrailer With {.URL = "https://vimeo.com/" & trailer.Key, .Name = trailer.Name})
                Case Else : Logging.WriteLog(99, Logging.cProtocol.eLogType.WARN, "GetTrailer", "Unknown trailer site: " & trailer.Site)
            End Select
        Next
        Return ModifiedTrailers
    End Function

    Private Function Get_Movie(ID As String, Language As String) As Movie_Results
        Dim FinalVar As New Movie_Results

        ' The flags ask TMDB to include credits, images and release data in the same movie reply,
        ' which GetMovie later reads.
        Dim Options = MovieMethods.Credits Or MovieMethods.Images Or MovieMethods.Releases
        Try
            ' A numeric ID uses the integer overload, and any other text goes to the string
            ' overload. Result wraps a failure in an AggregateException, so the status shows that
            ' wrapper's message.
            If IsNumeric(ID) Then
                FinalVar.Movie = Client.GetMovieAsync(CInt(ID), Options, New CancellationToken).Result
            Else
                FinalVar.Movie = Client.GetMovieAsync(ID, Options, New CancellationToken).Result
            End If
        Catch ex As Exception
            Main.Status("Error while grabbing: " & ex.Message, True)
            Return FinalVar
        End Try
        ' For "en" or "us" the second request is skipped, and Movie_EN is the same object as
        ' Movie.
        If Not {"en", "us"}.Contains(Language.ToLower) Then
            Try
                SwitchLanguage("EN")
                If IsNumeric(ID) Then
                    FinalVar.Movie_EN = Client.GetMovieAsync(CInt(ID), Options, New CancellationToken).Result
                Else
                    FinalVar.Movie_EN = Client.GetMovieAsync(ID, Options, New CancellationToken).Result
                End If
                ' The defaults are restored on both the success and the failure path, so later
                ' requests use the caller's language again.
                SwitchLanguage("")
            Catch ex As Exception
                Main.Status("Error while grabbing: " & ex.Message, True)
                SwitchLanguage("")
                ' The localized text then has no fallback but itself.
                FinalVar.Movie_EN = SetValues(FinalVar.Movie)
                Return FinalVar
            End Try
        Else
            FinalVar.Movie_EN = FinalVar.Movie
        End If

        FinalVar.Movie = SetValues(FinalVar.Movie)
        FinalVar.Movie_EN = SetValues(FinalVar.Movie_EN)

        Return FinalVar
    End Function

    ''' <summary>
    ''' This follows the same pattern as Get_Movie: the requested language first, then English
    ''' unless the language is "en" or "us", with Collection_EN left Nothing only when the first
    ''' request fails.
    ''' </summary>
    Private Function Get_Collection(ID As Integer, Language As String) As Collection_Results
        Dim FinalVar As New Collection_Results
        Try
            FinalVar.Collection = Client.GetCollectionAsync(ID).Result
        Catch ex As Exception
            Main.Status("Error while grabbing: " & ex.Message, True)
            Return FinalVar
        End Try
        If Not {"en", "us"}.Contains(Language.ToLower) Then
            Try
                SwitchLanguage("EN")
                FinalVar.Collection_EN = Client.GetCollectionAsync(ID).Result
                SwitchLanguage("")
            Catch ex As Exception
                Main.Status("Error while grabbing: " & ex.Message, True)
                SwitchLanguage("")
                FinalVar.Collection_EN = SetValues(FinalVar.Collection)
                Return FinalVar
            End Try
        Else
            FinalVar.Collection_EN = FinalVar.Collection
        End If

        FinalVar.Collection = SetValues(FinalVar.Collection)
        FinalVar.Collection_EN = SetValues(FinalVar.Collection_EN)

        Return FinalVar
    End Function

End Class

''' <summary>
''' Movie holds the requested language and Movie_EN the English fallback, or Movie again when
''' that request fails; both are Nothing if the first request fails.
''' </summary>
Friend Class Movie_Results
    Public Property Movie_EN As Movie
    Public Property Movie As Movie
End Class
''' <summary>
''' Holds the collection in the requested language and its English fallback, filled in the same way
''' as Movie_Results.
''' </summary>
Friend Class Collection_Results
    Public Property Collection_EN As Collection
    Public Property Collection As Collection
End Class
End Namespace
