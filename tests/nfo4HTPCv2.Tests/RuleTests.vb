' Calls the program's modules in-process to check single rules: name splitting, similarity search,
' unique ids, rating rules, media info and renaming. The constructor resets the shared settings
' object and the ToolBox argument before each test, because xUnit builds a new instance for each
' test while these values are shared module state. Tests that need the web services swap in
' StandInSettings. The StandIn parameter makes the collection fixture start the server first.
Imports System.Xml

''' <summary>
''' The rules the jobs rest on, called as the program calls them.
''' </summary>
<Collection("program")>
Public Class RuleTests

    Public Sub New(Server As StandIn)
        ' A fresh Settings for each test, so a rating rule added in one test does not leak into
        ' the next.
        mSettings.Setting = New Settings
        ' As GetCli leaves it when the option is missing.
        Main.Arguments.ToolBox = "False"
    End Sub

    <Fact>
    Public Sub Movie_names_split_into_name_year_and_extras()
        ' The path is dropped, the year comes from the parentheses and the extras from the square
        ' brackets.
        Dim Bracket = mGrabbing.SplitMovieName("/movies/Alien (1979) [Directors Cut].mkv")
        Assert.Equal("Alien", Bracket.Name)
        Assert.Equal(1979, Bracket.Year)
        Assert.Equal("Directors Cut", Bracket.Extras)

        ' Language and resolution words after the title are dropped; no year gives 0.
        Dim Ignored = mGrabbing.SplitMovieName("Apollo 13 German DL 1080p.mkv")
        Assert.Equal("Apollo 13", Ignored.Name)
        Assert.Equal(0, Ignored.Year)

        Dim Trailing = mGrabbing.SplitMovieName("Blade Runner 1982.mkv")
        Assert.Equal("Blade Runner", Trailing.Name)
        Assert.Equal(1982, Trailing.Year)
    End Sub

    <Fact>
    Public Sub Movie_search_ranks_by_similarity_and_takes_ids_from_the_name()
        mSettings.Setting = StandInSettings("en")

        ' A plain name returns both matches, ordered by similarity.
        Assert.Equal({"348", "679"}, mGrabbing.GetMovies("Alien", "en").Select(Function(a) a.ID))
        ' An id in the name narrows the result to that single movie.
        Assert.Equal("679", mGrabbing.GetMovies("Aliens tmdb-679", "en").Single.ID)
        Assert.Equal("tt0078748", mGrabbing.GetMovies("Alien tt0078748", "en").Single.ID)
        ' No match gives Nothing rather than an empty list.
        Assert.Null(mGrabbing.GetMovies("Nothing Like This", "en"))
    End Sub

    <Fact>
    Public Sub Unique_ids_come_from_id_tags_and_uniqueid_first_one_wins()
        Dim Doc As New XmlDocument
        Doc.LoadXml("<movie><id>348</id><imdbid>tt0078748</imdbid><uniqueid type=""tvdb"">81189</uniqueid><uniqueid type=""tmdb"">999</uniqueid><uniqueid type=""chapterdb""></uniqueid></movie>")

        Dim IDs = mGrabbing.GetUniqueIDs(Doc).Select(Function(a) a.Provider & ":" & a.ID)

        ' id maps to TMDB and imdbid to IMDB. The tmdb uniqueid is dropped because TMDB is already
        ' taken, and the empty chapterdb is dropped as well.
        Assert.Equal({"TMDB:348", "IMDB:tt0078748", "TVDB:81189"}, IDs)
    End Sub

    <Fact>
    Public Sub Certification_rules_rewrite_the_mpaa()
        ' "FSK 16" matches "fsk 16" regardless of case, "*-16" matches "DE-16" as a wildcard, and
        ' "PG" matches no rule, so it passes unchanged.
        Setting.Rating.Ratings.Add(New Settings.cEinstellungen_Rating.cRating With {.SetRating = "16", .ContainsRating = {"FSK 16", "*-16"}})

        For Each Rule In {({"fsk 16", "16"}), ({"DE-16", "16"}), ({"PG", "PG"})}
            Dim Doc = NFO.CreateNFO(New CVideo With {.Certification = Rule(0)}, NFO.ENFO_Type.movie)
            Assert.Equal(Rule(1), Doc.SelectSingleNode("movie/mpaa").InnerText)
        Next
    End Sub

    <Fact>
    Public Sub Media_info_of_a_file()
        ' Root finds the repository, so the sample file is read from tests/data.
        Dim Info = Files.GetMediaInfo(Path.Combine(Root, "tests", "data", "sample.mkv"))

        Assert.Equal("00:00:05.128", Info.Duration_Accurate)
        Assert.Equal("1080p", Info.Video.Single.VideoFormat)
        Assert.Equal("en", Info.Audio.Single.Language)
        ' A file with no video stream gives an empty video list, not an error.
        Assert.Empty(Files.GetMediaInfo(Path.Combine(Root, "README.md")).Video)
    End Sub

    <Fact>
    Public Sub Rename_fills_the_pattern_from_the_nfo()
        Dim Folder = NewFolder()
        Dim Movie = AddMedia(Folder, Path.Combine("00-new", "Alien.1979.mkv"))
        ' The slash in the title cannot be in a file name, so it becomes an underscore.
        File.WriteAllText(Path.ChangeExtension(Movie, ".nfo"), "<movie><title>AC/DC: Live</title><year>1979</year></movie>")
        File.WriteAllText(Path.Combine(Folder, "00-new", "Alien.1979-poster.jpg"), "")
        ' Shares the prefix Alien.1979 but is not a sidecar, so it moves with the folder and keeps
        ' its name.
        File.WriteAllText(Path.Combine(Folder, "00-new", "Alien.19790.mkv"), "")

        Dim NewMovie = Files.Rename(Movie, "{Title} ({Year})\{Title}", Nothing)

        Dim NewFolder_ = Path.Combine(Folder, "AC_DC: Live (1979)")
        Assert.Equal(Path.Combine(NewFolder_, "AC_DC: Live.mkv"), NewMovie)
        ' Sidecars take the new name; the ordinal sort fixes the order to compare against.
        Assert.Equal({"AC_DC: Live-poster.jpg", "AC_DC: Live.mkv", "AC_DC: Live.nfo", "Alien.19790.mkv"}, Directory.GetFiles(NewFolder_).Select(AddressOf Path.GetFileName).OrderBy(Function(a) a, StringComparer.Ordinal))

        Dim Episode = AddMedia(Folder, "Show S01E01E02.mkv")
        File.WriteAllText(Path.ChangeExtension(Episode, ".nfo"), "<episodedetails><title>A</title><showtitle>Show</showtitle><season>1</season><episode>1</episode></episodedetails>" &
                                                                  "<episodedetails><title>B</title><showtitle>Show</showtitle><season>1</season><episode>2</episode></episodedetails>")
        ' Two episode roots in one nfo give one name with both titles joined by "&".
        Assert.Equal(Path.Combine(Folder, "Show - S01E01E02 - A & B.mkv"), Files.Rename(Episode, Setting.Rename.TvShow, Nothing))
    End Sub
End Class
