Option Strict On
Option Explicit On
Imports System.Drawing
<Serializable()>
Public Class Settings
    ''' <summary>
    ''' The empty public constructor lets code that needs a parameterless constructor create the
    ''' object. The property initializers below still run as part of it, so a new instance always
    ''' starts from these defaults.
    ''' </summary>
    Public Sub New()
    End Sub
    Public Property Language As String = "DE"
    ''' <summary>
    ''' Starts empty, unlike Language. Nothing here derives it from Language, so the two can
    ''' disagree until something fills this in.
    ''' </summary>
    Public Property Language_ThreeLetter As String = ""
    Public Property Download_Images As Boolean = True
    Public Property use_uniqueID As Boolean = True
    Public Property MinimumDiscSpace As Long = 104857600
    Public Property Ignore_nfo_IDs As Boolean = False
    ''' <summary>
    ''' Tokens to ignore in file names. "German" appears twice, so code that counts or indexes these
    ''' entries sees 17 items, not 16 distinct tokens.
    ''' </summary>
    Public Property FileIgnoreStrings As String() = {"HDTV", "1080i", "1080p", "720p", "German", "DTSHD", "BluRay", "AVC", "Remux-pmHD", "-rp", "German", "DL", "OPUS-ODM", "OPUS", "x265", "UHD2BD", "SEE"}
    ''' <summary>
    ''' Wildcard search patterns rather than bare extensions. Each entry keeps its leading "*." so
    ''' it can serve directly as a file-system search pattern.
    ''' </summary>
    Public Property FileExtensions As String() = {"*.mkv", "*.mk3d", "*.mp4", "*.avi", "*.ts", "*.mpg", "*.mpeg", "*.mov", "*.divx", "*.wmv", "*.flv", "*.wtv", "*.dvr-ms"}
    ''' <summary>
    ''' Folder names to skip. These are plain names, not patterns like the extension list above.
    ''' </summary>
    Public Property FolderIgnore As String() = {".actors", "metadata", "extrafanart", "extrathumbs"}
    Public Property ReplaceChar As String = "_"
    ''' <summary>
    ''' A Single with a default of 80, which reads as a percentage threshold for how closely names
    ''' must match.
    ''' </summary>
    Public Property PercentageMatchName As Single = 80
    ''' <summary>
    ''' The sections from here to Server are separate objects. Copying a Settings reference shares
    ''' them instead of duplicating them.
    ''' </summary>
    Public Property Movies As New cEinstellungen_Movie
    Public Property TVShow As New cEinstellungen_TVShow
    Public Property Rating As New cEinstellungen_Rating
    Public Property Image As New cEinstellungen_Image
    Public Property Music As New cEinstellungen_Music
    Public Property Chapter As New cEinstellungen_Chapter
    Public Property IdentifyLanguage As New cEinstellungen_Language
    Public Property Filenaming As New cFilenaming
    Public Property Rename As New cEinstellungen_Rename
    Public Property Server As New cEinstellungen_Server
    Public Class cEinstellungen_Movie
        Public Sub New()
        End Sub
        Public Property Image_Poster As Boolean = True
        Public Property Image_Thumb As Boolean = True
        Public Property Image_Banner As Boolean = True
        Public Property Image_Backdrop As Boolean = True
        Public Property Image_ClearLogo As Boolean = True
        Public Property Image_ClearArt As Boolean = True
        Public Property Image_Disc As Boolean = True

        Public Property Image_MovieSetPoster As Boolean = True
        Public Property Image_MovieSetFanart As Boolean = True
        Public Property Image_MovieSetBanner As Boolean = True
        Public Property Image_MovieSetClearLogo As Boolean = True
        Public Property Image_MovieSetClearArt As Boolean = True
        Public Property Image_MovieSetThumb As Boolean = True

        Public Property Trailer_Download As Boolean = False
    End Class
    Public Class cEinstellungen_Rating
        Public Sub New()
        End Sub
        Public Property OverwriteRating As Boolean = True
        ''' <summary>
        ''' Starts as an empty list, so by default no rating rules exist until entries are added.
        ''' </summary>
        Public Property Ratings As New List(Of cRating)
        ''' <summary>
        ''' One rule: the SetRating value paired with the strings listed in ContainsRating.
        ''' </summary>
        Public Class cRating
            Public Sub New()
            End Sub
            Public Property SetRating As String
            ''' <summary>
            ''' Has no initializer, so it is Nothing until assigned. Code that reads it must allow
            ''' for that.
            ''' </summary>
            Public Property ContainsRating As String()
        End Class
    End Class
    Public Class cEinstellungen_TVShow
        Public Sub New()
        End Sub
        Public Property Image_Fanart As Boolean = True
        Public Property Image_Poster As Boolean = True
        Public Property Image_Banner As Boolean = True
        Public Property Image_Episode As Boolean = True
        Public Property Image_SeasonPoster As Boolean = True
        Public Property Image_ClearLogo As Boolean = True
        Public Property Image_ClearArt As Boolean = True

        ''' <summary>
        ''' Lower-case words. Whether they are compared case-insensitively depends on the code that
        ''' uses them.
        ''' </summary>
        Public Property SeriesIgnoreEpisodeNames As String() = {"episode", "folge"}
        Public Property FolderSeason As String = "Staffel"
        ''' <summary>
        ''' A string, not a number, so "00" keeps its leading zero.
        ''' </summary>
        Public Property FolderSeasonSpecial As String = "00"

        Public Property Create_Episode_NFO_On_Missing_Info As Boolean = True

        ''' <summary>
        ''' The only array in this section without a default, so it is Nothing on a new instance.
        ''' Default_Grabber is the empty string.
        ''' </summary>
        Public Property Available_Grabber As String()
        Public Property Default_Grabber As String = ""
        Public Property CreateSeasonFolder As Boolean = False
        Public Property RenameFolder As Boolean = False
    End Class
    Public Class cEinstellungen_Image
        Public Sub New()
        End Sub
        Public Property Resize As Boolean = False
        ''' <summary>
        ''' An integer with a default of 90. It is separate from the Resize flag, so it keeps its
        ''' value even when Resize is False.
        ''' </summary>
        Public Property ResizeQuality As Integer = 90

        ''' <summary>
        ''' System.Drawing.Size values given as width then height. The backdrop is landscape and the
        ''' poster is portrait.
        ''' </summary>
        Public Property Resize_Backdrop As Size = New Size(1920, 1080)
        Public Property Resize_Poster As Size = New Size(1000, 1500)
        Public Property Resize_Thumb As Size = New Size(640, 480)

        ''' <summary>
        ''' A plain integer whose unit is set by the code that applies it.
        ''' </summary>
        Public Property Timeout As Integer = 30

        Public Property SetOverlay As Boolean = False
        Public Property Overlays As New cOverlays
        Public Class cOverlays
            Public Sub New()
            End Sub
            ''' <summary>
            ''' Color.FromArgb with three arguments takes red, green and blue and makes the color
            ''' fully opaque. Each Settings instance creates its own brushes, and SolidBrush is
            ''' disposable, so each instance holds GDI+ objects for its whole lifetime.
            ''' </summary>
            Public Property Movie_480p As New SolidBrush(Color.FromArgb(31, 31, 31))
            Public Property Movie_720p As New SolidBrush(Color.FromArgb(25, 50, 104))
            Public Property Movie_1080p As New SolidBrush(Color.FromArgb(25, 50, 104))
            Public Property Movie_4K As New SolidBrush(Color.FromArgb(31, 31, 31))
            Public Property Collection As New SolidBrush(Color.FromArgb(49, 68, 44))
            Public Property TVShow_Show As New SolidBrush(Color.FromArgb(28, 31, 107))
            Public Property TVShow_Season As New SolidBrush(Color.FromArgb(28, 31, 107))
            Public Property Text As New OSText
            ''' <summary>
            ''' Has no explicit constructor, so VB supplies a public parameterless one. Its
            ''' initializers still set these defaults.
            ''' </summary>
            Public Class OSText
                Public Property TVShow As String = "TV-Show"
                ''' <summary>
                ''' Contains a {0} composite-format slot where the season number goes. Removing it
                ''' would drop the number from the text.
                ''' </summary>
                Public Property Season As String = "Season {0}"
                Public Property Collection As String = "Collection"
                Public Property Special As String = "Specials"
            End Class
        End Class
    End Class
    Public Class cEinstellungen_Music
        Public Sub New()
        End Sub
        Public Property Image_Banner As Boolean = True
        Public Property Image_Background As Boolean = True
        Public Property Image_CDArt As Boolean = True
        Public Property Image_AlbumCover As Boolean = True
        Public Property Image_ArtistThumb As Boolean = True
        Public Property Image_ClearLogo As Boolean = True
        ''' <summary>
        ''' Uses the same "*.ext" pattern form as the top-level FileExtensions, but it is a separate
        ''' list for music files.
        ''' </summary>
        Public Property FileExtensions As String() = {"*.mp3", "*.flac", "*.wav", "*.m4a", "*.ogg"}
        ''' <summary>
        ''' Path segments separated by backslashes. The multiple-disc variant adds one more level,
        ''' named Disc.
        ''' </summary>
        Public Property FolderStructure As String = "Genre\Artist\Year - Album"
        Public Property FolderStructure_MultipleDisc As String = "Genre\Artist\Year - Album\Disc"
        Public Property Disc As String = "CD"
        Public Property File_Artist As String = "artist.nfo"
        Public Property File_Album As String = "album.nfo"
    End Class
    Public Class cEinstellungen_Chapter
        Public Sub New()
        End Sub
        Public Property GrabChapter As Boolean = True
        ''' <summary>
        ''' A whole number of seconds, default 10.
        ''' </summary>
        Public Property MaxDifferenceSeconds As Integer = 10
    End Class
    Public Class cEinstellungen_Language
        Public Sub New()
        End Sub
        ''' <summary>
        ''' Common short English words. A text is judged by how many of these it contains.
        ''' </summary>
        Public Property WordsToIdentifyEnglish As String() = {"is", "a", "an", "by", "and", "of", "too", "the", "they", "there", "are", "not", "with", "to"}
        ''' <summary>
        ''' The number of different words from the list above that must appear. With the default of
        ''' 3, a text containing "the", "and" and "of" meets it, while one containing only "the"
        ''' three times does not.
        ''' </summary>
        Public Property IdentifyMinimumDifferentWords As Integer = 3
    End Class
    Public Class cEinstellungen_Rename
        Public Sub New()
        End Sub
        ''' <summary>
        ''' The backslash splits the result into a folder part and a file part, both built from
        ''' {Title} and {Year}.
        ''' </summary>
        Public Property Movie As String = "{Title} ({Year})\{Title}"
        ''' <summary>
        ''' S and E are written literally here. TvShowEpisodeChar holds the same "E" as a separate
        ''' setting.
        ''' </summary>
        Public Property TvShow As String = "{Showtitle} - S{Season}E{Episode} - {Title}"
        Public Property TvShowEpisodeChar As String = "E"
        Public Property RenameFiles As Boolean = True
    End Class
    ''' <summary>
    ''' Base address of each web service the grabbers call.
    ''' </summary>
    Public Class cEinstellungen_Server
        Public Sub New()
        End Sub
        Public Property TMDB_API As String = "https://api.themoviedb.org"
        Public Property TMDB_Images As String = "https://image.tmdb.org/t/p/original"
        Public Property Fanart As String = "https://webservice.fanart.tv/v3"
        Public Property ChapterDB As String = "http://chapterdb.org"
        Public Property IMDB As String = "https://www.imdb.com"
    End Class
    ''' <summary>
    ''' File names of the nfo and images. {movie}, {set}, {episode} and {season} are filled in
    ''' when saving; several names may be split by '|'.
    ''' </summary>
    Public Class cFilenaming
        Public Sub New()
        End Sub
        ''' <summary>
        ''' Each of these three naming sets is its own object, created when cFilenaming is
        ''' constructed.
        ''' </summary>
        Public Property Movie As New cMovie
        Public Property TVShow As New cTVShow
        Public Property Music As New cMusic
        Public Class cMovie
            ''' <summary>
            ''' The movie names all contain {movie}, and the set names below contain {set}, so each
            ''' movie or set gets its own file names in a shared folder.
            ''' </summary>
            Public Property File_NFO As String = "{movie}.nfo"
            Public Property Image_Poster As String = "{movie}-poster.jpg"
            Public Property Image_Fanart As String = "{movie}-fanart.jpg"
            Public Property Image_Banner As String = "{movie}-banner.jpg"
            Public Property Image_Thumb As String = "{movie}-landscape.jpg"
            Public Property Image_ClearLogo As String = "{movie}-clearlogo.png"
            Public Property Image_ClearArt As String = "{movie}-clearart.png"
            Public Property Image_Disc As String = "{movie}-disc.png"
            Public Property Image_MovieSetPoster As String = "{set}-poster.jpg"
            Public Property Image_MovieSetFanart As String = "{set}-fanart.jpg"
            Public Property Image_MovieSetBanner As String = "{set}-banner.jpg"
            Public Property Image_MovieSetThumb As String = "{set}-landscape.jpg"
            Public Property Image_MovieSetClearLogo As String = "{set}-clearlogo.png"
            Public Property Image_MovieSetClearArt As String = "{set}-clearart.png"
        End Class
        Public Class cTVShow
            ''' <summary>
            ''' Most show-level names have no placeholder, so each show folder holds exactly one
            ''' file of each kind. Only the episode and season names vary.
            ''' </summary>
            Public Property Image_Poster As String = "poster.jpg"
            Public Property Image_Fanart As String = "fanart.jpg"
            Public Property Image_Banner As String = "banner.jpg"
            Public Property Image_Episode As String = "{episode}-thumb.jpg"
            Public Property Image_ClearLogo As String = "clearlogo.png"
            Public Property Image_ClearArt As String = "clearart.png"
            Public Property Image_Season_Poster As String = "season{season}-poster.jpg"
            Public Property Image_Season_Banner As String = "season{season}-banner.jpg"
        End Class
        Public Class cMusic
            ''' <summary>
            ''' The only music naming entry. It is a fixed name with no placeholder.
            ''' </summary>
            Public Property Image_ArtistThumb As String = "folder.jpg"
        End Class
    End Class
End Class
