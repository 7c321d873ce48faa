' Fetches TV show metadata from TMDB through TMDbLib and maps it onto CVideo, with its seasons and
' episodes. SearchTVShow by name runs one search, then looks up each hit by its id to build
' Result_SearchVideo entries. GetTVShow loads the show in the requested language and fills an
' empty plot from an English copy. For each wanted season it calls Get_TVSeason, which holds a
' localized and an English season side by side in a cTVSeason_Results. CleanEpisode blanks
' matching episode names so the English name is used instead, and SetImage, GetCredits_TVShow and
' GetCrew convert image paths and credit lists; every TMDbLib call is waited on synchronously.
Imports TMDbLib.Client

Namespace Grabbing
Public Class TMDB_TVShow
    Private Client As TMDbClient
	''' <summary>
	''' Read once at construction; SetImage prefixes every relative image path with this base.
	''' </summary>
	Private ImageURL As String = Setting.Server.TMDB_Images

	Public Sub New(ByVal Language As String, Optional ByVal Country As String = "US")
		' Scheme and host come from the TMDB_API setting: an https scheme sets the secure flag,
		' and the authority (host plus any port) is the server. Language serves as both text and
		' image language.
		Client = New TMDbClient("YOUR_TMDB_API_KEY", New Uri(Setting.Server.TMDB_API).Scheme = "https", New Uri(Setting.Server.TMDB_API).Authority) With {.DefaultLanguage = Language, .DefaultImageLanguage = Language, .DefaultCountry = Country}
	End Sub

	Public Function SearchTVShow(ByVal Name As String, Language As String, Optional ByVal Year As Integer = 0) As List(Of Result_SearchVideo)
		Status("Searching on TMDB...", True)
		Dim lResult As New List(Of Result_SearchVideo)

		Dim lSearchContainer As TMDbLib.Objects.General.SearchContainer(Of TMDbLib.Objects.Search.SearchTv)
		Try
			' Blocks on the async search and asks only for the first result page; Year is passed
			' straight through as the first-air-date filter.
			lSearchContainer = Client.SearchTvShowAsync(Name, Language, 0, True, Year, Nothing).GetAwaiter().GetResult()
		Catch ex As Exception
			Status("Error while grabbing: " & ex.Message, True)
			Return lResult
		End Try

		' Each hit costs a second request through the id overload, so N hits mean N+1 calls;
		' failed lookups add nothing.
		For Each ShowFound As TMDbLib.Objects.Search.SearchTv In lSearchContainer.Results
			lResult.AddRange(SearchTVShow(ShowFound.Id, Language))
		Next

		Return lResult
	End Function

	Public Function SearchTVShow(ByVal id As Integer, Language As String) As List(Of Result_SearchVideo)
		Dim lResult As New List(Of Result_SearchVideo)

		Dim lTVShow As New TMDbLib.Objects.TvShows.TvShow
		Try
			' Any failure, including the wrapped exception from .Result, is reported through
			' Status and yields an empty list rather than propagating.
			lTVShow = Client.GetTvShowAsync(id, TMDbLib.Objects.TvShows.TvShowMethods.ExternalIds, Language, Nothing).Result
		Catch ex As Exception
			Status("Error while grabbing: " & ex.Message, True)
			Return lResult
		End Try

		If Not IsNothing(lTVShow) Then lResult.Add(New Result_SearchVideo() With {.Database = EData_Provider.TMDB, .ID = lTVShow.Id.ToString, .Name = lTVShow.Name, .OriginalName = lTVShow.OriginalName})

		Return lResult
	End Function

	Public Function GetTVShow(ByVal ID As String, Language As String, Optional ByVal GrabSeasonsOnly As List(Of Integer) = Nothing) As CVideo
		Dim lReturn As New CVideo

		Status(String.Format("Grabbing on TMDB ({0})...", Language), True)

		Dim lTVShow = Get_TVShow(ID, Language)
		' A second, English request is made only when the language is not English and the
		' localized overview is empty.
		If lTVShow IsNot Nothing AndAlso Not IsEnglishLanguageCode(Language) AndAlso lTVShow.Overview = "" Then
			Dim lTVShow_EN = Get_TVShow(ID, "en")
			If lTVShow_EN IsNot Nothing AndAlso lTVShow.Overview = "" Then lTVShow.Overview = lTVShow_EN.Overview
			lTVShow_EN = Nothing
		End If

		' Returned empty rather than Nothing, so callers always get a CVideo.
		If lTVShow Is Nothing Then Return lReturn
		With lReturn
			.Name = lTVShow.Name
			.Plot = lTVShow.Overview
			If lTVShow.FirstAirDate.HasValue Then
				.Aired = lTVShow.FirstAirDate.Value.ToString("yyyy-MM-dd")
				.Year = lTVShow.FirstAirDate.Value.Year.ToString
			End If
			.IDs.Add(New UniqueID() With {.ID = lTVShow.Id.ToString, .Provider = EData_Provider.TMDB.ToString})
			' ExternalIds was requested in Get_TVShow; the IMDB and TVDB entries are added even
			' when TMDB has no value for them.
			.IDs.Add(New UniqueID() With {.ID = lTVShow.ExternalIds.ImdbId, .Provider = EData_Provider.IMDB.ToString})
			.IDs.Add(New UniqueID() With {.ID = lTVShow.ExternalIds.TvdbId, .Provider = EData_Provider.TVDB.ToString})
			.OriginalName = lTVShow.OriginalName
			.Rating = lTVShow.VoteAverage
			.Votes = lTVShow.VoteCount
			.Status = lTVShow.Status
			' Only the first network becomes the studio.
			If lTVShow.Networks.Count > 0 Then .Studio = lTVShow.Networks(0).Name
			For Each Genre In lTVShow.Genres
				.Genres.Add(Genre.Name)
			Next
			Dim US_Rating As String = ""
			If Not IsNothing(lTVShow.ContentRatings) AndAlso Not IsNothing(lTVShow.ContentRatings.Results) Then
				For Each contentRating In lTVShow.ContentRatings.Results
					' Compares a country code with the language code, e.g. language "de" matches a
					' rating for "DE"; a later match overwrites an earlier one.
					If contentRating.Iso_3166_1.ToLower = Language.ToLower Then .Certification = contentRating.Rating
					' The last rating whose country code passes IsEnglishLanguageCode is kept as
					' the fallback used when no country matched.
					If IsEnglishLanguageCode(contentRating.Iso_3166_1) Then US_Rating = contentRating.Rating
				Next
			End If
			If .Certification = "" Then .Certification = US_Rating

			.Credits.Cast = GetCredits_TVShow(lTVShow.Credits.Cast)
			.Credits.Crew = GetCrew(lTVShow.Credits.Crew)

			'Check for Images
			.Images.Fanart = SetImage(lTVShow.BackdropPath)
			.Images.Poster = SetImage(lTVShow.PosterPath)

			' With no seasons requested, every season the show lists is fetched; a caller's empty
			' list is filled in place.
			If GrabSeasonsOnly Is Nothing OrElse GrabSeasonsOnly.Count = 0 Then
				If GrabSeasonsOnly Is Nothing Then GrabSeasonsOnly = New List(Of Integer)
				For Each Season In lTVShow.Seasons
					GrabSeasonsOnly.Add(Season.SeasonNumber)
				Next
			End If

			For Each SeasonNumber In GrabSeasonsOnly
				Status(String.Format("Grabbing on TMDB (Season {0})...", SeasonNumber), True)
				Dim lSeason = Get_TVSeason(ID, SeasonNumber, Language)

				' Must run before the episodes are copied, so blanked names fall back to the
				' English names below.
				CleanEpisode(lSeason.TVSeason_Own)

				' A season is kept only if both versions loaded; for English requests both refer
				' to the same object.
				If Not lSeason.TVSeason_Own Is Nothing And Not lSeason.TVSeason_EN Is Nothing Then
					Dim lSeason_Tmp As New CVideo_Season
					With lSeason_Tmp
						.ID = lSeason.TVSeason_Own.Id
						.SeasonNumber = lSeason.TVSeason_Own.SeasonNumber
						.SeasonName = lSeason.TVSeason_Own.Name
						.Plot = lSeason.TVSeason_Own.Overview
						.Images.Poster = SetImage(lSeason.TVSeason_Own.PosterPath)
						.Credits.Cast = GetCredits_TVShow(lSeason.TVSeason_Own.Credits.Cast)
						.Credits.Crew = GetCrew(lSeason.TVSeason_Own.Credits.Crew)
						If Not IsNothing(lSeason.TVSeason_Own.Episodes) Then
							For i = 0 To lSeason.TVSeason_Own.Episodes.Count - 1
								Dim lOwn As TMDbLib.Objects.Search.TvSeasonEpisode = lSeason.TVSeason_Own.Episodes(i)
								Dim lEN As New TMDbLib.Objects.Search.TvSeasonEpisode
								' Episodes are paired by list position, not episode number; if the
								' English season has 8 episodes and the localized one 10,
								' positions 8 and 9 get a new empty episode.
								If i <= lSeason.TVSeason_EN.Episodes.Count - 1 Then lEN = lSeason.TVSeason_EN.Episodes(i)
								Dim lEpisode As New CVideo_Season_Episode With {
									.ID = lOwn.Id, .EpisodeNumber = lOwn.EpisodeNumber,
									.EpisodeName = IIf(ToString2(lOwn.Name) <> "", ToString2(lOwn.Name), ToString2(lEN.Name)).ToString,
									.Plot = IIf(ToString2(lOwn.Overview) <> "", ToString2(lOwn.Overview), ToString2(lEN.Overview)).ToString
								}
								If lOwn.AirDate.HasValue Then lEpisode.Aired = lOwn.AirDate.Value.ToString("yyyy-MM-dd")
								lEpisode.Credits.Crew = GetCrew(lOwn.Crew)
								lEpisode.Images.Thumb = SetImage(lOwn.StillPath)
								.Episodes.Add(lEpisode)
							Next
						End If
						lReturn.Seasons.Add(lSeason_Tmp)
					End With
				End If

			Next

		End With

		Return lReturn
	End Function
	''' <summary>
	''' Season 0 is left untouched. Names starting with any ignored title, case-insensitively, are
	''' blanked when the air date is missing or not after today.
	''' </summary>
	Private Sub CleanEpisode(ByRef Season As TMDbLib.Objects.TvShows.TvSeason)
		If Not Season Is Nothing AndAlso Season.SeasonNumber <> 0 Then
			For Each Title In mSettings.Setting.TVShow.SeriesIgnoreEpisodeNames
				Dim Title_Search = Title
				For Each Episode In Season.Episodes.FindAll(Function(a) a.Name.ToLower.StartsWith(Title_Search.ToLower))
					' DateDiff counts days from today to the air date: an episode aired yesterday
					' gives -1 and is blanked, one airing tomorrow gives 1 and keeps its name.
					If Not IsDate(Episode.AirDate) Or (IsDate(Episode.AirDate) AndAlso DateDiff(DateInterval.Day, Now.Date, (Episode.AirDate.Value)) <= 0) Then
						Episode.Name = ""
					End If
				Next
			Next
		End If
	End Sub

	Private Function Get_TVShow(ByVal ID As String, Language As String) As TMDbLib.Objects.TvShows.TvShow
		Dim lTVShow As TMDbLib.Objects.TvShows.TvShow
		Try
			' Requests credits, images, external ids and content ratings in one call, since
			' GetTVShow reads all four.
			lTVShow = Client.GetTvShowAsync(ID, TMDbLib.Objects.TvShows.TvShowMethods.Credits Or TMDbLib.Objects.TvShows.TvShowMethods.Images Or TMDbLib.Objects.TvShows.TvShowMethods.ExternalIds Or TMDbLib.Objects.TvShows.TvShowMethods.ContentRatings, Language, Nothing).Result
		Catch ex As Exception
			Status("Error while grabbing: " & ex.Message, True)
			Return Nothing
		End Try

		' The fetched show is passed through General.SetValues before returning.
		Return General.SetValues(lTVShow)
	End Function

	Private Function Get_TVSeason(ByVal ID As String, SeasonNumber As Integer, Language As String) As cTVSeason_Results
		Dim lTVSeason_Results As New cTVSeason_Results

		Try
			' An exception here, including one from any per-episode request below, leaves
			' TVSeason_Own as Nothing, and GetTVShow then skips the season.
			lTVSeason_Results.TVSeason_Own = Client.GetTvSeasonAsync(ID, SeasonNumber, TMDbLib.Objects.TvShows.TvSeasonMethods.Credits Or TMDbLib.Objects.TvShows.TvSeasonMethods.Images Or TMDbLib.Objects.TvShows.TvSeasonMethods.ExternalIds, Language, Nothing).Result
			Get_TV_Season_Episodes(ID, lTVSeason_Results.TVSeason_Own, Language)
		Catch ex As Exception
			lTVSeason_Results.TVSeason_Own = Nothing
		End Try
		If Not IsEnglishLanguageCode(Language) Then
			Try
				lTVSeason_Results.TVSeason_EN = Client.GetTvSeasonAsync(ID, SeasonNumber, TMDbLib.Objects.TvShows.TvSeasonMethods.Credits Or TMDbLib.Objects.TvShows.TvSeasonMethods.Images Or TMDbLib.Objects.TvShows.TvSeasonMethods.ExternalIds, "en", Nothing).Result
				Get_TV_Season_Episodes(ID, lTVSeason_Results.TVSeason_EN, "en")
			Catch ex As Exception
				lTVSeason_Results.TVSeason_EN = Nothing
			End Try
		Else
			' For English requests the localized season doubles as the English one, avoiding a
			' second request.
			lTVSeason_Results.TVSeason_EN = lTVSeason_Results.TVSeason_Own
		End If

		lTVSeason_Results.TVSeason_Own = General.SetValues(lTVSeason_Results.TVSeason_Own)
		lTVSeason_Results.TVSeason_EN = General.SetValues(lTVSeason_Results.TVSeason_EN)

		Return lTVSeason_Results
	End Function

	Private Function Get_TV_Season_Episodes(ByVal ID As String, Season As TMDbLib.Objects.TvShows.TvSeason, Language As String) As TMDbLib.Objects.TvShows.TvEpisode
		Dim lEpisodeReturn As New TMDbLib.Objects.TvShows.TvEpisode

		' A missing season yields a new empty episode and no requests.
		If Season Is Nothing Then Return lEpisodeReturn
		' Issues one request per episode; only the last response is returned.
		For Each Episode In Season.Episodes
			lEpisodeReturn = Client.GetTvEpisodeAsync(ID, Season.SeasonNumber, Episode.EpisodeNumber, TMDbLib.Objects.TvShows.TvEpisodeMethods.Credits Or TMDbLib.Objects.TvShows.TvEpisodeMethods.Images Or TMDbLib.Objects.TvShows.TvEpisodeMethods.ExternalIds, Language, Nothing).Result
		Next

		Return lEpisodeReturn
	End Function

	Private Function SetImage(ByVal img As String) As String
		' In VB a Nothing string equals "", so missing paths also return "" instead of the bare
		' base URL; "/a.jpg" becomes ImageURL & "/a.jpg".
		If img = "" Then Return ""
		Return ImageURL & img
	End Function

	Private Function GetCredits_TVShow(ByVal Credits As List(Of TMDbLib.Objects.TvShows.Cast)) As List(Of CVideo_Credits_Cast)
		' Nothing in gives Nothing out, not an empty list; GetCrew behaves the same.
		If IsNothing(Credits) Then Return Nothing

		Dim o As New List(Of CVideo_Credits_Cast)
		For Each Credit In Credits
			o.Add(New CVideo_Credits_Cast With {.Character = Credit.Character, .Name = Credit.Name, .Thumb = SetImage(Credit.ProfilePath)})
		Next

		Return o
	End Function

	Private Function GetCrew(ByVal Credits As List(Of TMDbLib.Objects.General.Crew)) As List(Of CVideo_Credits_Crew)
		If IsNothing(Credits) Then Return Nothing

		Dim o As New List(Of CVideo_Credits_Crew)
		For Each Credit In Credits
			o.Add(New CVideo_Credits_Crew With {.Job = Credit.Job, .Name = Credit.Name, .Thumb = SetImage(Credit.ProfilePath)})
		Next

		Return o
	End Function
End Class

''' <summary>
''' Pairs the season in the requested language with its English counterpart so names and plots can
''' fall back.
''' </summary>
Friend Class cTVSeason_Results
    Public Property TVSeason_Own As TMDbLib.Objects.TvShows.TvSeason
    Public Property TVSeason_EN As TMDbLib.Objects.TvShows.TvSeason
End Class
End Namespace
