' Stand-in for the TvDbSharper library (client of the TVDB API v4), which no package registry
' here serves. It has only the types and members Grabbing/TVDB_TVShow.vb uses and answers from the
' "tvdb" part of the stand-in catalogue, whose path the environment variable TVDB_CATALOGUE names.
Imports Newtonsoft.Json.Linq

Public Class TvDbClient
    ''' <summary>
    ''' Episodes per page of SeriesEpisodes.
    ''' </summary>
    Private Const PageSize As Integer = 4
    Private Series As New List(Of JObject)

    ''' <summary>
    ''' Loads the catalogue. Without one every search finds nothing.
    ''' </summary>
    Public Function Login(ApiKey As String, Pin As String) As Task
        ' ApiKey and Pin are ignored and this never fails. The real client sends them to the TVDB
        ' API to authenticate, and a bad key makes it throw there.
        Dim File = Environment.GetEnvironmentVariable("TVDB_CATALOGUE")
        If File <> "" AndAlso IO.File.Exists(File) Then
            Series = JObject.Parse(IO.File.ReadAllText(File))("tvdb")("series").Cast(Of JObject).ToList
        End If
        Return Task.FromResult(True)
    End Function

    ''' <summary>
    ''' Series whose id is the query, or whose name, an alias or a translated name holds every
    ''' word of it.
    ''' </summary>
    Public Function Search(Params As SearchOptionalParams) As Task(Of TvDbApiResponse(Of SearchResultDto()))
        ' Params.Language and PrimaryType are ignored here; the real client passes every parameter
        ' that is set on to the service's search.
        Dim Words = Params.Query.ToLower.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim Found = Series.Where(Function(s) CStr(s("id")) = Params.Query OrElse Names(s).Any(Function(n) Words.All(Function(w) n.ToLower.Contains(w))))
        Return Answer(Found.Take(Params.Limit).Select(Function(s) New SearchResultDto With {.Id = "series-" & CStr(s("id")), .Name = CStr(s("name"))}).ToArray)
    End Function

    Public Function SeriesTranslation(Id As Integer, Language As String) As Task(Of TvDbApiResponse(Of TranslationDto))
        Return Answer(Translation(Find(Id), Language))
    End Function

    Public Function SeriesExtended(Id As Integer) As Task(Of TvDbApiResponse(Of SeriesExtendedRecordDto))
        Dim Item = Find(Id)
        Dim Record = Item.ToObject(Of SeriesExtendedRecordDto)
        Record.Episodes = Nothing
        Record.NameTranslations = Languages(Item, "name")
        Record.OverviewTranslations = Languages(Item, "overview")
        Return Answer(Record)
    End Function

    ''' <summary>
    ''' One page (from 0) of the series' episodes; a page past the end is empty.
    ''' </summary>
    Public Function SeriesEpisodes(Id As Integer, SeasonType As String, Params As SeriesEpisodesOptionalParams) As Task(Of TvDbApiResponse(Of SeriesEpisodesDto))
        ' SeasonType is ignored, so the catalogue order is kept. The real client puts it in the
        ' request, and the service picks and orders episodes by that season type. Pages here hold
        ' only PageSize episodes.
        Dim Episodes = Find(Id)("episodes").Skip(Params.Page * PageSize).Take(PageSize)
        Return Answer(New SeriesEpisodesDto With {.Episodes = Episodes.Select(Function(e) e.ToObject(Of EpisodeBaseRecordDto)).ToArray})
    End Function

    Public Function EpisodeExtended(Id As Integer) As Task(Of TvDbApiResponse(Of EpisodeExtendedRecordDto))
        Dim Item = FindEpisode(Id)
        Dim Record = Item.ToObject(Of EpisodeExtendedRecordDto)
        Record.NameTranslations = Languages(Item, "name")
        Record.OverviewTranslations = Languages(Item, "overview")
        Return Answer(Record)
    End Function

    Public Function EpisodeTranslation(Id As Integer, Language As String) As Task(Of TvDbApiResponse(Of TranslationDto))
        Return Answer(Translation(FindEpisode(Id), Language))
    End Function

    Private Function Answer(Of T)(Data As T) As Task(Of TvDbApiResponse(Of T))
        Return Task.FromResult(New TvDbApiResponse(Of T) With {.Data = Data})
    End Function

    Private Function Find(Id As Integer) As JObject
        Dim Item = Series.Find(Function(s) CInt(s("id")) = Id)
        ' The real client reports a missing record with its own server exception that carries the
        ' HTTP status. This stub throws a plain Exception, so code that catches only the library's
        ' exception type lets it pass.
        If Item Is Nothing Then Throw New Exception("Not Found")
        Return Item
    End Function

    Private Function FindEpisode(Id As Integer) As JObject
        Dim Item = Series.SelectMany(Function(s) s("episodes").Cast(Of JObject)).FirstOrDefault(Function(e) CInt(e("id")) = Id)
        If Item Is Nothing Then Throw New Exception("Not Found")
        Return Item
    End Function

    Private Function Names(Item As JObject) As IEnumerable(Of String)
        Dim All As New List(Of String) From {CStr(Item("id")), CStr(Item("name"))}
        If Item("aliases") IsNot Nothing Then All.AddRange(Item("aliases").Values(Of String))
        If Item("translations") IsNot Nothing Then All.AddRange(Item("translations").Children(Of JProperty).Select(Function(p) CStr(p.Value("name"))))
        Return All.Where(Function(n) n <> "")
    End Function

    ''' <summary>
    ''' The languages that have a text for Field.
    ''' </summary>
    Private Function Languages(Item As JObject, Field As String) As String()
        If Item("translations") Is Nothing Then Return {}
        Return Item("translations").Children(Of JProperty).Where(Function(p) CStr(p.Value(Field)) <> "").Select(Function(p) p.Name).ToArray
    End Function

    Private Function Translation(Item As JObject, Language As String) As TranslationDto
        Dim Text = If(Item("translations"), New JObject)(Language)
        If Text Is Nothing Then Throw New Exception("Not Found")
        Return Text.ToObject(Of TranslationDto)
    End Function
End Class

Public Class TvDbApiResponse(Of T)
    Public Property Data As T
End Class

Public Class SearchOptionalParams
    Public Property Query As String
    Public Property Language As String
    Public Property PrimaryType As String
    Public Property Limit As Integer = 50
End Class

Public Class SeriesEpisodesOptionalParams
    Public Property Page As Integer
End Class

Public Class SearchResultDto
    Public Property Id As String
    Public Property Name As String
End Class

Public Class TranslationDto
    Public Property Name As String
    Public Property Overview As String
    Public Property Aliases As String()
End Class

Public Class SeriesExtendedRecordDto
    Public Property Id As Integer
    Public Property Name As String
    Public Property Overview As String
    Public Property FirstAired As String
    Public Property Image As String
    Public Property RemoteIds As RemoteIDDto()
    Public Property Companies As CompanyDto()
    Public Property Genres As GenreBaseRecordDto()
    Public Property ContentRatings As ContentRatingDto()
    Public Property Characters As CharacterDto()
    Public Property Seasons As SeasonBaseRecordDto()
    Public Property Episodes As EpisodeBaseRecordDto()
    Public Property NameTranslations As String()
    Public Property OverviewTranslations As String()
End Class

Public Class RemoteIDDto
    Public Property Id As String
    Public Property Type As Integer
End Class

Public Class CompanyDto
    Public Property Name As String
End Class

Public Class GenreBaseRecordDto
    Public Property Name As String
End Class

Public Class ContentRatingDto
    Public Property Country As String
    Public Property Name As String
End Class

Public Class CharacterDto
    Public Property Name As String
    Public Property PersonName As String
    Public Property PeopleType As String
    Public Property PersonImgURL As String
End Class

Public Class SeasonBaseRecordDto
    Public Property Id As Integer
    Public Property Number As Integer
    Public Property Image As String
    Public Property Type As SeasonTypeDto
End Class

Public Class SeasonTypeDto
    Public Property Id As Integer
End Class

Public Class SeriesEpisodesDto
    Public Property Episodes As EpisodeBaseRecordDto()
End Class

Public Class EpisodeBaseRecordDto
    Public Property Id As Integer
    Public Property Number As Integer
    Public Property SeasonNumber As Integer
    Public Property SeasonName As String
End Class

Public Class EpisodeExtendedRecordDto
    Public Property Id As Integer
    Public Property Name As String
    Public Property Overview As String
    Public Property Aired As String
    Public Property Image As String
    Public Property NameTranslations As String()
    Public Property OverviewTranslations As String()
End Class
