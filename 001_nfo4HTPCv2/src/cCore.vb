' Plain data holders for video metadata: a movie's name, extra text and year; search results
' tagged with a provider and ID; and recovery objects that form a tree. A CVideo holds a list of
' seasons, each season holds episodes, and each level owns its own CMedia_Images and
' CVideo_Credits instance. The classes hold no logic. Unset fields keep their defaults: empty text
' or Nothing for strings, zero for numbers.
Imports System.Timers
Imports System.Xml.Serialization
Imports MediaCollector

#Region "Objects"

''' <summary>
''' Every member starts with a value, so none of them is Nothing: Name and Extras are empty strings
''' and Year is 0 until assigned.
''' </summary>
Public Class SplitMovie
Public Property Name As String = ""
Public Property Extras As String = ""
Public Property Year As Integer = 0
End Class

Namespace Grabbing
''' <summary>
''' ID has no initializer and starts as Nothing, while Provider starts as empty text; other classes
''' keep lists of these so one item can hold IDs from several providers.
''' </summary>
Public Class UniqueID
Public Property ID As String
Public Property Provider As String = ""
End Class
End Namespace

''' <summary>
''' NONE is listed first, so it has the value 0 and is what an unset field of this enum holds.
''' </summary>
Public Enum EData_Provider
    NONE
    TMDB
    TVDB
    IMDB
    CHAPTERDB
End Enum

Public Class Result_SearchVideo
Public Property Name As String = ""
Public Property OriginalName As String = ""
Public Property Database As EData_Provider = EData_Provider.NONE
Public Property ID As String = ""
End Class

''' <summary>
''' Friend limits this type to its own assembly; each instance gets its own empty ID, file and
''' folder lists, and Language starts as "en".
''' </summary>
Friend Class Result_SearchTVShow
    Public Property Name As String = ""
    Public Property ExtraInfo As String = ""
    Public Property ID As New List(Of UniqueID)
    Public Property Folder As String = ""
    Public Property Language As String = "en"
    Public Property TVShow_Files As New List(Of String)
    Public Property TVShow_Folder As New List(Of String)
End Class

#End Region

#Region "Recovery Objects"

''' <summary>
''' Serializable lets serializers that honor the attribute write the whole object graph; the nested
''' season, episode, image and credit classes carry the attribute as well.
''' </summary>
<Serializable>
Public Class CVideo

    Public Property Collection As String
    Public Property Collection_ID As Integer = 0
    Public Property Collection_Plot As String
    Public Property ExtraInfo As String
    Public Property SortTitle As String
    Public Property Name As String
    Public Property Tagline As String
    Public Property OriginalName As String
    Public Property Certification As String
    ''' <summary>
    ''' Year and Aired are kept as text here, unlike the Integer year in SplitMovie.
    ''' </summary>
    Public Property Year As String
    Public Property Aired As String
    Public Property Plot As String
    Public Property Genres As New List(Of String)
    Public Property ProductionCompanies As New List(Of String)
    Public Property ProductionCountries As New List(Of String)
    Public Property Seasons As New List(Of CVideo_Season)
    Public Property Rating As Double
    ''' <summary>
    ''' Unlike the other lists in this class, Trailer has no initializer, so it stays Nothing until
    ''' a list is assigned.
    ''' </summary>
    Public Property Trailer As List(Of CTrailer)
    Public Property Votes As Integer
    Public Property Country As String
    Public Property IDs As New List(Of UniqueID)
    Public Property Status As String
    Public Property Studio As String
    ''' <summary>
    ''' Each New initializer creates a separate object per CVideo, so images, credits and media info
    ''' are not shared between instances.
    ''' </summary>
    Public Property Images As New CMedia_Images
    Public Property Credits As New CVideo_Credits
    Public Property MediaInfo As New cVideo_Mediainfo

    'Properties for Episodes
    Public Property SelectedSeason As Integer
    Public Property SelectedEpisode As Integer

    Public Class CTrailer
        Public Property Name As String
        Public Property URL As String
    End Class
End Class

<Serializable>
Public Class CMedia_Images
    Public Property Banner As String = ""
    Public Property Poster As String = ""
    Public Property Fanart As String = ""
    Public Property ClearArt As String = ""
    Public Property ClearLogo As String = ""
    Public Property Disc As String = ""
    Public Property Thumb As String = ""
    Public Property MovieSet_Fanart As String = ""
    Public Property MovieSet_Poster As String = ""
    Public Property MovieSet_Banner As String = ""
    Public Property MovieSet_ClearLogo As String = ""
    Public Property MovieSet_ClearArt As String = ""
    Public Property MovieSet_Thumb As String = ""
    ' Music
    Public Property Background As String = ""
    Public Property CDArt As String = ""
    Public Property AlbumCover As String = ""
    Public Property ArtistThumb As String = ""

End Class

<Serializable>
Public Class CVideo_Season
    ''' <summary>
    ''' The nullable type lets Nothing mean the season has no ID, while SeasonNumber defaults to 0.
    ''' </summary>
    Public Property ID As Long?
    Public Property SeasonNumber As Integer = 0
    Public Property SeasonName As String = ""
    Public Property Plot As String = ""
    Public Property Episodes As New List(Of CVideo_Season_Episode)
    Public Property Credits As New CVideo_Credits
    Public Property Images As New CMedia_Images

End Class

<Serializable>
Public Class CVideo_Season_Episode
    Public Property Aired As String = ""
    ''' <summary>
    ''' Nullable like the season ID, so Nothing means the episode has no ID; the episode and
    ''' absolute numbers default to 0 and the DVD fields are text.
    ''' </summary>
    Public Property ID As Long?
    Public Property EpisodeNumber As Integer = 0
    Public Property EpisodeName As String = ""
    Public Property Abosulte_Number As Integer = 0
    Public Property DVD_Season As String = ""
    Public Property DVD_Episode As String = ""
    Public Property Plot As String = ""
    Public Property Images As New CMedia_Images
    Public Property Credits As New CVideo_Credits
End Class

<Serializable>
Public Class CVideo_Credits
    Public Property Cast As New List(Of CVideo_Credits_Cast)
    Public Property Crew As New List(Of CVideo_Credits_Crew)
End Class

<Serializable>
Public Class CVideo_Credits_Cast
    Public Property Name As String
    Public Property Character As String
    Public Property Thumb As String
End Class

<Serializable>
Public Class CVideo_Credits_Crew
    Public Property Name As String
    Public Property Job As String
    Public Property Thumb As String
End Class
#End Region
