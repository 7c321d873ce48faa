' Looks up TV series on TheTVDB through a TvDbSharper client and turns the results into the
' program's own search-result and CVideo records. The constructor logs the client in before any
' other call is made. SearchTVShow by name runs a series search and, for each series hit, calls
' the ID overload, which fetches that series' translation and returns its name plus one entry per
' alias. GetTVShow drives the full grab: Get_TVShow loads the extended series record, pages
' through its episodes and applies the translation, each selected episode then goes through
' Get_Episode, and the private helpers map IDs, certification, cast, crew and image paths. Every
' client call blocks on its task.
Imports System.Net.WebRequestMethods
Imports System.Runtime.Remoting.Contexts
Imports System.Web
Imports System.Xml
Imports Newtonsoft.Json
Imports System.Web.HttpUtility
Imports System.Linq
Imports TvDbSharper
Namespace Grabbing
Public Class TVDB_TVShow

    ''' <summary>
    ''' Shared by all methods and logged in once by the constructor.
    ''' </summary>
    Private ReadOnly Client As TvDbClient
    Private ReadOnly ApiKey As String = "YOUR_TVDB_API_KEY"
    ''' <summary>
    ''' Prefix that SetImage puts before image paths that do not already start with http.
    ''' </summary>
    Private ReadOnly ImageURL As String = Setting.Server.TMDB_Images

    Public Sub New()
        Client = New TvDbClient()
        ' Blocks on the login task so the client is authenticated before any search or grab runs
        ' on it.
        Client.Login(ApiKey, "").GetAwaiter().GetResult()
    End Sub

    Public Function SearchTVShow(Name As String, Language As String) As List(Of Result_SearchVideo)
        Status("Searching on TVDB...", True)
        Dim ret As New List(Of Result_SearchVideo)
        Dim Result As List(Of SearchResultDto)
        Try
            ' Asks for at most 10 hits of the series type in the given language; any failure is
            ' reported and yields an empty list.
            Result = Client.Search(New SearchOptionalParams With {.Query = Name, .Language = Language, .PrimaryType = "series", .Limit = 10}).GetAwaiter().GetResult().Data.ToList()
        Catch e As Exception
            Status("Error while grabbing: " & e.Message, True)
            Return ret
        End Try

        ' Hit IDs have the form series-<number>, e.g. "series-12345" passes 12345 to the ID
        ' overload, which can add several entries per hit (the name plus its aliases).
        For Each Hit In Result.FindAll(Function(a) a.Id.StartsWith("series-"))
            Status($"Try to get translation for: {Hit.Name} (ID: {Hit.Id.Split("-"c)(1)})", True)
            ret.AddRange(SearchTVShow(CInt(Hit.Id.Split("-"c)(1)), Language))
            ' Stops once a result ID equals the query, so a search by exact ID returns only that
            ' series.
            If Hit.Id = "series-" & Name Then Exit For
        Next
        ' When exactly one entry came back and the translation had no name, the first search hit's
        ' name fills it in.
        If ret.Count = 1 AndAlso ToString2(ret(0).Name) = "" Then ret(0).Name = Result(0).Name
        Return ret
    End Function

    ''' <summary>
    ''' Returns the translated name of one series followed by one entry per alias, all with the same
    ''' ID; a "Not Found" error gives an empty list without a status message.
    ''' </summary>
    Public Function SearchTVShow(id As Integer, Language As String) As List(Of Result_SearchVideo)
        Dim ret As New List(Of Result_SearchVideo)
        Dim result As TranslationDto

        Try
            result = Client.SeriesTranslation(id, Language).GetAwaiter().GetResult().Data
        Catch e As Exception
            If e.Message = "Not Found" Then
                Return ret
            Else
                Status("Error while grabbing: " & e.Message, True)
                Return ret
            End If
        End Try
        If IsNothing(result) = False Then
            ret.Add(New Result_SearchVideo With {
                    .Database = EData_Provider.TVDB,
                    .ID = id.ToString(),
                    .Name = result.Name
                })

            If Not IsNothing(result.Aliases) Then
                For Each Alias_In In result.Aliases
                    ret.Add(New Result_SearchVideo With {
                        .Database = EData_Provider.TVDB,
                        .ID = id.ToString(),
                        .Name = Alias_In
                    })
                Next
            End If
        End If
        Return ret
    End Function

    Public Function GetTVShow(ID As String, Language As String, Optional GrabSeasonsOnly As List(Of Integer) = Nothing) As CVideo
        Dim ret As New CVideo
        Dim _Language As String = Language

        Status($"Grabbing on TVDB ({_Language})...", True)

        Dim OriginalName As String = ""
        ' Get_TVShow fills OriginalName with the untranslated name through ByRef; Nothing means
        ' the series request failed.
        Dim Series As SeriesExtendedRecordDto = Get_TVShow(CInt(ID), Language, OriginalName)
        If Series Is Nothing Then Return Nothing

        With ret
            .Name = Series.Name
            .Plot = Series.Overview
            ' Aired and Year are set only when FirstAired parses as a date, e.g. "2010-04-05"
            ' gives Aired "2010-04-05" and Year "2010".
            If IsDate(Series.FirstAired) Then
                .Aired = CDate(Series.FirstAired).ToString("yyyy-MM-dd")
                .Year = CDate(Series.FirstAired).Year.ToString
            End If

            .IDs.Add(New UniqueID() With {.ID = Series.Id.ToString, .Provider = EData_Provider.TVDB.ToString})
            ' IMDB and TMDB entries are added even when the series has no such remote ID, with an
            ' empty ID string.
            .IDs.Add(New UniqueID() With {.ID = GetRemoteID(Series.RemoteIds.ToList(), RemoteID_Type.IMDB), .Provider = EData_Provider.IMDB.ToString})
            .IDs.Add(New UniqueID() With {.ID = GetRemoteID(Series.RemoteIds.ToList(), RemoteID_Type.TMDB), .Provider = EData_Provider.TMDB.ToString})
            .OriginalName = OriginalName
            ' Only the first listed company becomes the studio.
            If Series.Companies.Count > 0 Then .Studio = Series.Companies(0).Name
            For Each Genre In Series.Genres
                .Genres.Add(Genre.Name)
            Next
            .Certification = GetCertification(Series.ContentRatings.ToList, Language)
            .Credits.Cast = GetCredits_TVShow(Series.Characters.ToList())
            ' Each call gets its own list from ToList, so GetCrew removing actors touches neither
            ' Series.Characters nor the cast list.
            .Credits.Crew = GetCrew(Series.Characters.ToList())

            .Images.Poster = SetImage(Series.Image)
            ' Season numbers already written to the status line, so each season is announced at
            ' most once.
            Dim SeasonList As New List(Of Integer)
            For Each Episode In Series.Episodes
                ' A Nothing filter grabs every season; otherwise only the listed season numbers,
                ' e.g. {1, 3} skips season 2.
                If GrabSeasonsOnly Is Nothing OrElse GrabSeasonsOnly.Contains(Episode.SeasonNumber) Then
                    Dim Season As CVideo_Season = .Seasons.Find(Function(a) a.SeasonNumber = Episode.SeasonNumber)
                    If Season IsNot Nothing Then
                        If Not SeasonList.Exists(Function(a) a = Season.SeasonNumber) Then
                            Status($"Get episodes from season {Season.SeasonNumber}", True)
                            SeasonList.Add(Season.SeasonNumber)
                        End If
                    End If

                    ' Picks the season record whose type id is 1 and whose number matches; its ID
                    ' and image go onto the CVideo season.
                    Dim S As SeasonBaseRecordDto = Series.Seasons.ToList().Find(Function(a) a.Type.Id = 1 AndAlso a.Number = Episode.SeasonNumber)
                    If Season Is Nothing Then
                        Season = New CVideo_Season With {
                            .ID = S.Id,
                            .SeasonNumber = Episode.SeasonNumber,
                            .SeasonName = Episode.SeasonName
                        }
                        .Seasons.Add(Season)
                    End If
                    ' Reassigned for every episode of the season, with the same value each time.
                    Season.Images.Poster = S.Image

                    ' One extended request per episode, plus a translation request when the
                    ' language is listed, so a long series costs many calls.
                    Dim EFull As EpisodeExtendedRecordDto = Get_Episode(CInt(Episode.Id), Language)

                    Season.Episodes.Add(New CVideo_Season_Episode With {
                        .ID = Episode.Id,
                        .EpisodeNumber = Episode.Number,
                        .EpisodeName = EFull.Name,
                        .Plot = EFull.Overview
                    })
                    ' Last is the episode added just above.
                    With Season.Episodes.Last
                        If IsDate(EFull.Aired) Then .Aired = CDate(EFull.Aired).ToString("yyyy-MM-dd")
                        .Images.Thumb = EFull.Image
                    End With
                End If
            Next
        End With

        Return ret
    End Function

    ''' <summary>
    ''' Numeric type codes that GetRemoteID compares against RemoteIDDto.Type.
    ''' </summary>
    Enum RemoteID_Type
        IMDB = 2
        TMDB = 12
    End Enum
    ''' <summary>
    ''' Returns the Id of the first remote ID with the given type, or an empty string when none
    ''' matches.
    ''' </summary>
    Private Function GetRemoteID(IDs As List(Of RemoteIDDto), Type As RemoteID_Type) As String
        If IDs.Exists(Function(a) a.Type = Type) Then
            Return IDs.Find(Function(a) a.Type = Type).Id
        End If
        Return ""
    End Function

    Private Function GetCertification(CR As List(Of ContentRatingDto), Language As String) As String
        If Not IsNothing(CR) Then
            ' Tries the requested language, then usa, then eng, comparing case-insensitively; e.g.
            ' with no entry for the language but one for "USA", that rating name is returned.
            For Each Lang In {Language, "usa", "eng"}
                If CR.Exists(Function(a) a.Country.ToLower = Lang.ToLower) Then Return CR.Find(Function(a) a.Country.ToLower = Lang.ToLower).Name
            Next
        End If
        Return ""
    End Function

    Private Function Get_TVShow(ID As Integer, Language As String, ByRef OriginalName As String) As SeriesExtendedRecordDto
        Dim Series As SeriesExtendedRecordDto
        Try
            Series = Client.SeriesExtended(ID).GetAwaiter().GetResult().Data
        Catch ex As Exception
            ' A failed series request is logged and returns Nothing, which GetTVShow passes on as
            ' its result.
            Logging.WriteLog(10, Logging.cProtocol.eLogType.ERROR, "TVDB.Get_TVShow", "ID: " & ID.ToString & " // " & ex.Message)
            Return Nothing
        End Try

        Dim Episodes As New List(Of EpisodeBaseRecordDto)
        ' Reads pages 0 to 99 of the default episode order and stops at the first empty page, so
        ' at most 100 pages are collected.
        For Page = 0 To 99
            Dim result = Client.SeriesEpisodes(ID, "default", New SeriesEpisodesOptionalParams With {.Page = Page}).GetAwaiter().GetResult().Data
            If result.Episodes.Count = 0 Then Exit For
            Episodes.AddRange(result.Episodes)
        Next
        ' Replaces the record's episode list with the full paged list.
        Series.Episodes = Episodes.ToArray


        ' A translation is requested only when the series lists the language, and only non-empty
        ' values replace the base text; OriginalName keeps the base name.
        OriginalName = Series.Name
        If Series.NameTranslations.Contains(Language) Or Series.OverviewTranslations.Contains(Language) Then
            Dim result = Client.SeriesTranslation(ID, Language).GetAwaiter().GetResult().Data
            If ToString2(result.Overview) <> "" Then Series.Overview = result.Overview
            If ToString2(result.Name) <> "" Then Series.Name = result.Name
        End If

        Return General.SetValues(Series)
    End Function

    Private Function Get_Episode(ID As Integer, Language As String) As EpisodeExtendedRecordDto
        Dim Episode = Client.EpisodeExtended(ID).GetAwaiter().GetResult().Data
        ' Unlike the series, any translated value that is not Nothing replaces the base text here,
        ' even an empty one.
        If Episode.NameTranslations.Contains(Language) Or Episode.OverviewTranslations.Contains(Language) Then
            Dim result = Client.EpisodeTranslation(ID, Language).GetAwaiter().GetResult().Data
            If result.Name IsNot Nothing Then Episode.Name = result.Name
            If result.Overview IsNot Nothing Then Episode.Overview = result.Overview
        End If

        ' A name containing "episode" in any case is logged as a warning with the whole record as
        ' JSON; the record is still returned.
        If Episode.Name IsNot Nothing AndAlso Episode.Name.ToLower.Contains("episode") Then
            Logging.WriteLog(10, Logging.cProtocol.eLogType.WARN, "TVDB.Get_Episode", "Found Name: Episode " & JsonConvert.SerializeObject(Episode))
        End If

        Return General.SetValues(Episode)
    End Function

    Private Function SetImage(img As String) As String
        ' A Nothing or empty path returns empty; http and https URLs pass through; anything else
        ' is appended to ImageURL.
        If img = "" Then Return ""
        If img.ToLower.StartsWith("http") Then
            Return img
        Else
            Return ImageURL & img
        End If
    End Function
    Private Function GetCredits_TVShow(Credits As List(Of CharacterDto)) As List(Of CVideo_Credits_Cast)
        If IsNothing(Credits) Then Return Nothing
        Dim ret As New List(Of CVideo_Credits_Cast)
        ' Only entries whose PeopleType is actor, in any case, count as cast; Name is the
        ' character and PersonName the performer.
        For Each actor In Credits.FindAll(Function(a) a.PeopleType.ToLower = "actor")
            ret.Add(New CVideo_Credits_Cast With {
                .Character = actor.Name,
                .Name = actor.PersonName,
                .Thumb = SetImage(actor.PersonImgURL)
            })
        Next
        Return ret
    End Function
    Private Function GetCrew(Credits As List(Of CharacterDto)) As List(Of CVideo_Credits_Crew)
        If IsNothing(Credits) Then Return Nothing
        Dim ret As New List(Of CVideo_Credits_Crew)
        ' Removes actors and guest stars from the passed list itself; every other people type
        ' becomes crew, with PeopleType as the job.
        Credits.RemoveAll(Function(a) a.PeopleType.ToLower = "actor" Or a.PeopleType.ToLower = "guest star")
        For Each crew In Credits
            ret.Add(New CVideo_Credits_Crew With {
                .Job = crew.PeopleType,
                .Name = crew.PersonName,
                .Thumb = SetImage(crew.PersonImgURL)
            })
        Next
        Return ret
    End Function
End Class
End Namespace
