' Scrapes metadata for video files and arranges them on disk. CollectMovies gives each loose movie
' file its own folder and resolves it to a TMDB id from an existing nfo, an id in the file name or
' a fuzzy name search. It then writes the nfo, images, chapter id and trailer and renames the
' file. CollectTVShows groups files into show folders and resolves each show from nfo ids, marker
' files or a name search on TVDB/TMDB, and GetEpisodes writes one nfo per episode file. The
' grabbers are module state created lazily, and the TV grabbers are only created in GetTVShows, so
' a show search has to run before GetTVShow.
Imports System.Threading
Imports System.Text.RegularExpressions
Imports nfo4HTPC_v2.Grabbing
Imports System.Xml
Imports System.Windows.Forms

Imports MediaCollector

Module mGrabbing

#Region "Public"

    ''' <summary>
    ''' When still Nothing, GetMovies or GetMovie create it with the language of that call; later
    ''' calls with another language reuse the same instance.
    ''' </summary>
    Public Property TMDB_MOVIE As Grabbing.TMDB_Movies
    ''' <summary>
    ''' Only the GetTVShows overloads create this; GetTVShow uses it without creating it, so a show
    ''' search has to come first.
    ''' </summary>
    Private TMDB_TV As Grabbing.TMDB_TVShow
    Private TVDB_TV As Grabbing.TVDB_TVShow
    Private ReadOnly FanArt As New Grabbing.Fanart
    Private ReadOnly ChapterDB As New Grabbing.ChapterDB

    Public Property UniqueIDs As New List(Of Grabbing.UniqueID)
    ''' <summary>
    ''' Holds the image result of the last show whose images were downloaded in CollectTVShows and
    ''' is overwritten for each show folder.
    ''' </summary>
    Public Property SavedImages_Show As CMedia_Images
    Public Property MC As New MediaInfo

    ''' <summary>
    ''' Matches a season/episode tag such as "S01E05", "s1.E5" or "S02x03" with at most one
    ''' separator; the bracket class also accepts a literal "|" because pipes inside a character
    ''' class are not alternation.
    ''' </summary>
    Private ReadOnly RegEx_Single_Episode As String = "S(?<season>\d{1,4})[\s|\.|\-|_]{0,1}[EX](?<episode>\d{1,4})"
    ''' <summary>
    ''' Matches chained episodes such as "S01E01E02" or "S01E01-E02"; the episode group holds
    ''' "01E02" including separators, which callers split apart. It is tried before the single
    ''' pattern, which would stop at the first episode.
    ''' </summary>
    Private ReadOnly RegEx_Multi_Episode As String = "S(?<season>\d{1,4})[\s|\.|\-|_]{0,1}[EX](?<episode>\d{1,4}([\s|\.|\-|_]{0,1}[E]\d{1,4})+)"

    ''' <summary>
    ''' Runs the whole movie pipeline for one folder: isolate files, find each movie, then write
    ''' nfo, chapters, images and trailer, and rename. Files are handled independently; a movie that
    ''' cannot be found only skips that file.
    ''' </summary>
    Public Sub CollectMovies(ByVal Folder As String, ByVal Language As String)

        Dim iMovieFiles As List(Of String)
        Main.Stat.ToDo = "SEARCH"

        Main.Status("Searching for files... ", True)

        ' Files that could not be locked or moved; the later scan excludes them so a file still
        ' being copied is not scraped in this run.
        Dim NotMoved As New List(Of String)
        'create directory for each movie so the grabber can find more than one movie
        For Each sMoviefile As String In mSettings.Setting.FileExtensions.SelectMany(Function(f) IO.Directory.EnumerateFiles(Folder, f, IO.SearchOption.TopDirectoryOnly)).OrderBy(Function(f) f)
            ' Example: "Folder\Movie (2010).mkv" goes to "Folder\00-<application title>-Movie
            ' (2010)\Movie (2010).mkv", so every movie gets a folder of its own for its nfo and
            ' images.
            Dim newDir = IO.Path.Combine(Folder, "00-" & My.Application.Info.Title & "-" & IO.Path.GetFileNameWithoutExtension(sMoviefile))

            Try
                ' Opening with FileShare.None fails while another process still holds the file,
                ' e.g. during a copy. The exception is logged and the file stays where it is, left
                ' out of this run.
                Using fs As System.IO.FileStream = IO.File.Open(sMoviefile, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.None)
                End Using

                IO.Directory.CreateDirectory(newDir)
                IO.File.Move(sMoviefile, IO.Path.Combine(newDir, IO.Path.GetFileName(sMoviefile)))
            Catch ex As Exception
                Logging.Errorlogging_ex(ex)
                NotMoved.Add(sMoviefile)
            End Try
        Next

        ' The second scan is recursive, so it picks up the just-moved files as well as movies that
        ' already sat in subfolders; sorting keeps the processing order stable.
        iMovieFiles = mSettings.Setting.FileExtensions.SelectMany(Function(f) IO.Directory.EnumerateFiles(Folder, f, IO.SearchOption.AllDirectories)).Except(NotMoved).OrderBy(Function(f) f).ToList

        Main.Status(String.Format("{0} file(s) found", iMovieFiles.Count), True)
        ' Each file adds this share to the progress; with 4 files each step is 25.
        Main.Stat.OnePercent = 100 / iMovieFiles.Count

        For Each sMoviefile As String In iMovieFiles
            Main.Stat.Percent += Main.Stat.OnePercent
            If Not DiscSpace_OK(sMoviefile) Then Continue For

            Dim SplittedMovie = SplitMovieName(sMoviefile)

            Dim MovieFolder As String = IO.Path.GetDirectoryName(sMoviefile)
            ' The nfo name comes from the naming template with "{movie}" replaced by the file's
            ' base name, placed next to the movie.
            Dim NFO_File As String = IO.Path.Combine(MovieFolder, mSettings.Setting.Filenaming.Movie.File_NFO.Replace("{movie}", IO.Path.GetFileNameWithoutExtension(sMoviefile)))

            Dim searchResults = New List(Of Result_SearchVideo)
            ' An existing nfo is only used for its TMDB id; without an nfo, or when Ignore_nfo_IDs
            ' is set, the movie is searched by its parsed name and year.
            If Not IO.File.Exists(NFO_File) Or mSettings.Setting.Ignore_nfo_IDs Then
                searchResults = GetMovies(SplittedMovie.Name, Language, SplittedMovie.Year)

                ' GetMovies returns Nothing only when TMDB found no candidates; a dotted name like
                ' "Some.Movie.2010" is then retried as "Some Movie 2010", which also lets the
                ' trailing-year rule in SplitMovieName pick up 2010.
                If IsNothing(searchResults) AndAlso SplittedMovie.Name.Contains(".") Then
                    SplittedMovie = SplitMovieName(IO.Path.GetFileNameWithoutExtension(sMoviefile).Replace(".", " ").Trim)
                    searchResults = GetMovies(SplittedMovie.Name, Language, SplittedMovie.Year)
                End If
            Else
                Dim nfocontent As XmlDocument = XML.OpenXML(NFO_File)
                Dim uIDs = GetUniqueIDs(nfocontent)

                ' Provider strings are compared exactly; GetUniqueIDs stores them upper-case,
                ' matching the enum name "TMDB".
                If uIDs.Exists(Function(a) a.Provider = EData_Provider.TMDB.ToString) Then
                    searchResults.Add(New Result_SearchVideo With {.Database = EData_Provider.TMDB, .ID = uIDs.Find(Function(a) a.Provider = EData_Provider.TMDB.ToString).ID, .Name = nfocontent.SelectSingleNode("movie/title").InnerText})
                Else
                    searchResults = GetMovies(SplittedMovie.Name, Language, SplittedMovie.Year)
                End If
            End If

            ' An empty list (candidates found but none similar enough) is not Nothing, so no
            ' message is shown and the loop below does nothing.
            If IsNothing(searchResults) Then
                Status("No movie with the name '" & SplittedMovie.Name & "'found", True)
                Continue For
            End If

            ' Every path through the body ends in Exit For unless GetMovie returns Nothing, so
            ' only the first result that yields details is used; later results act as fallbacks.
            For Each SearchMovie As Result_SearchVideo In searchResults
                #Region "Fill Information"
                Main.Stat.ToDo = "GRABBING"
                Main.Stat.File = "Movie: " & If(SearchMovie.Name <> "", SearchMovie.Name, SearchMovie.ID)

                Status("Get Infos: " & If(SearchMovie.Name <> "", SearchMovie.Name, SearchMovie.ID), True)

                Dim Movie = GetMovie(SearchMovie, Language, SplittedMovie)
                If IsNothing(Movie) Then Continue For

                ' Bracketed extras from the file name stay in the title, e.g. "Movie [Director's
                ' Cut]".
                If Not SplittedMovie.Extras = "" Then
                    Movie.Name &= " [" & SplittedMovie.Extras & "]"
                End If

                Main.Stat.ToDo = "MEDIAINFO"
                Movie.MediaInfo = Files.GetMediaInfo(sMoviefile)

                If mSettings.Setting.Chapter.GrabChapter Then
                    Main.Stat.ToDo = "CHAPTER"
                    Status("Searching for chapters...", True)

                    ' Chapter sets are looked up by the original title first, then by the
                    ' localized title.
                    Dim ChapterSet As List(Of Grabbing.ChapterSet) = ChapterDB.GrabChapters(Movie.OriginalName)

                    If IsNothing(ChapterSet) Then ChapterSet = ChapterDB.GrabChapters(Movie.Name)
                    If IsNothing(ChapterSet) Then ChapterSet = New List(Of Grabbing.ChapterSet)

                    For Each chapter In ChapterSet
                        ' Chapters are only matched when the media duration parses as a date/time;
                        ' otherwise no chapter id is recorded.
                        If IsDate(Movie.MediaInfo.Duration_Accurate) Then
                            ' tDiff is the media duration minus the chapter set duration in
                            ' seconds; positive when the file is longer.
                            Dim tDiff As Long = DateDiff(DateInterval.Second, CDate(chapter.Duration), CDate(Movie.MediaInfo.Duration_Accurate))

                            Dim bChapter As Boolean = False

                            ' A tolerance of -1 or below accepts the first chapter set regardless
                            ' of length. With tolerance 5, a set of 01:58:10 against a file of
                            ' 01:58:13 gives 3 and is accepted; against 01:58:20 it gives 10 and
                            ' the next set is tried.
                            If mSettings.Setting.Chapter.MaxDifferenceSeconds > -1 Then
                                If tDiff = 0 Then bChapter = True
                                If tDiff < 0 AndAlso tDiff >= mSettings.Setting.Chapter.MaxDifferenceSeconds * -1 Then bChapter = True
                                If tDiff > 0 AndAlso tDiff <= mSettings.Setting.Chapter.MaxDifferenceSeconds Then bChapter = True
                            Else
                                bChapter = True
                            End If

                            If bChapter Then
                                Main.Stat.ToDo = "CHAPTER"
                                Status("Generate chapters...", True)

                                ' Only the id of the first matching set is added; it has to be in
                                ' Movie.IDs before CreateNFO below so the nfo carries it.
                                Movie.IDs.Add(New Grabbing.UniqueID With {.ID = chapter.ChapterSetID.ToString, .Provider = EData_Provider.CHAPTERDB.ToString})
                                Exit For
                            End If
                        End If
                    Next
                End If




                Main.Stat.ToDo = "WRITE NFO"

                'Save information in nfo-file
                Status("Writing movie nfo-file", True)
                ' Without a refresh request an existing nfo is left untouched; with one it is
                ' deleted and rewritten from the grabbed data.
                If IO.File.Exists(NFO_File) AndAlso Main.doRefresh.NFO Then DeleteFile(NFO_File)
                If Not IO.File.Exists(NFO_File) Then SaveNFO(NFO_File, CreateNFO(Movie, NFO.ENFO_Type.movie, Nothing, Nothing, False, Nothing))

                Movie.Images = ClearFanart(Movie.Images, -1)

                Dim vidFormat As String = ""
                ' The first video stream's format is passed to the image download; with no video
                ' stream an empty string is passed.
                If Movie.MediaInfo.Video.Count > 0 Then vidFormat = Movie.MediaInfo.Video.Item(0).VideoFormat

                DownloadImages(Movie.Images, MovieFolder, eImage_Type.Movie, New cImageDownloader With {.Movie_Filmname = IO.Path.GetFileNameWithoutExtension(sMoviefile), .Movie_Filmreihe = Movie.Collection}, False, vidFormat)

                ' Rename returns the new path; the loop polls every 25 ms until that file is
                ' visible and has no timeout, so the method blocks if it never appears.
                sMoviefile = Files.Rename(sMoviefile, mSettings.Setting.Rename.Movie, Movie.MediaInfo)

                Do
                    Thread.Sleep(25)
                Loop Until IO.File.Exists(sMoviefile)

                MovieFolder = IO.Path.GetDirectoryName(sMoviefile)
                ' The nfo path is rebuilt from the renamed file, keeping the earlier nfo
                ' extension, so the trailer name and the replacement list use the new base name.
                NFO_File = IO.Path.Combine(MovieFolder, IO.Path.GetFileNameWithoutExtension(sMoviefile) & IO.Path.GetExtension(NFO_File))

                'Grab Trailer
                If mSettings.Setting.Movies.Trailer_Download AndAlso IO.File.Exists("yt-dlp.exe") Then
                    For Each Trailer As CVideo.CTrailer In Movie.Trailer
                        Status("Downloading trailer: " & Trailer.URL, True)

                        Dim newTrailerFile = IO.Path.Combine(IO.Path.GetDirectoryName(NFO_File), IO.Path.GetFileNameWithoutExtension(NFO_File) & "-trailer")

                        Using c As New Process
                            c.StartInfo.FileName = "yt-dlp.exe"
                            ' Double quotes are stripped from the URL so it stays inside its
                            ' quoted argument; the ".%(ext)s" template lets yt-dlp choose the file
                            ' extension.
                            c.StartInfo.Arguments = """" & Replace(Trailer.URL, """", "") & """ -o """ & newTrailerFile & ".%(ext)s"""
                            Debug.Print(c.StartInfo.Arguments)
                            c.StartInfo.UseShellExecute = False
                            c.StartInfo.CreateNoWindow = True
                            c.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                            c.Start()
                            c.WaitForExit()
                        End Using

                        ' Success means any "<movie>-trailer.*" file exists afterwards; on failure
                        ' the next trailer is tried, on success the loop stops after one trailer.
                        If IO.Directory.EnumerateFiles(IO.Path.GetDirectoryName(newTrailerFile), IO.Path.GetFileName(newTrailerFile) & ".*", IO.SearchOption.TopDirectoryOnly).Count = 0 Then
                            Status("  Error while downloading", True)
                            Continue For
                        End If

                        Exit For
                    Next
                End If

                NFO.LoReplaceNFO.Add(NFO_File)

                ' When the poster itself is named cover.jpg it is kept, otherwise a leftover
                ' cover.jpg is deleted; both branches leave the results loop.
                If mSettings.Setting.Filenaming.Movie.Image_Poster.ToLower = "cover.jpg" Then
                    Exit For
                Else
                    DeleteFile(IO.Path.Combine(MovieFolder, "cover.jpg"))
                End If
                Exit For
                #End Region
            Next
        Next
    End Sub
    ''' <summary>
    ''' Splits a file name into title, year and bracketed extras. Example: "Movie Title (2010)
    ''' [Director's Cut].mkv" gives Extras "Director's Cut", Name "Movie Title" and Year 2010.
    ''' </summary>
    Public Function SplitMovieName(ByVal Filename As String) As SplitMovie
        Filename = IO.Path.GetFileNameWithoutExtension(Filename)
        ' The bracket pattern is greedy, so with "A [x] B [y]" the extras become "x] B [y" and
        ' everything from the first " [" to the last "]" is stripped.
        Dim SplittedMovie As New SplitMovie With {.Extras = GetParts(Filename, "( \[)(.+)(\])"), .Name = RemoveParts(Filename, "( \[)(.+)(\])")}

        ' Each FileIgnoreStrings entry is a regular expression, removed case-insensitively before
        ' the year is looked for.
        For Each value In mSettings.Setting.FileIgnoreStrings
            SplittedMovie.Name = Regex.Replace(SplittedMovie.Name, value, "", RegexOptions.IgnoreCase)
        Next

        ' Only a four-digit year in parentheses preceded by a space counts here; every occurrence
        ' of that exact text is removed from the name.
        Dim m As Match = Regex.Match(SplittedMovie.Name, "( \()(\d{4})(\))", RegexOptions.IgnoreCase)

        'remove the year and save it
        If m.Success Then
            Dim iResult As Integer

            Integer.TryParse(m.Groups(2).Value, iResult)
            SplittedMovie.Year = iResult
            SplittedMovie.Name = SplittedMovie.Name.Replace(m.Value, "")
        End If

        SplittedMovie.Name = SplittedMovie.Name.Trim

        ' Fallback for a bare trailing year: "Movie Title 2010" yields Year 2010 when the last
        ' token is numeric, above 1900 and below the current year plus two; a single-word name
        ' keeps its number.
        If SplittedMovie.Name.Trim.LastIndexOf(" ") > -1 Then
            Dim tmpYear = SplittedMovie.Name.Substring(SplittedMovie.Name.LastIndexOf(" ") + 1).Trim

            If IsNumeric(tmpYear) AndAlso CInt(tmpYear) > 1900 Then
                If CInt(tmpYear) < Now.Year + 2 Then
                    Dim iResult As Integer

                    Integer.TryParse(tmpYear, iResult)
                    SplittedMovie.Year = iResult
                    SplittedMovie.Name = SplittedMovie.Name.Substring(0, SplittedMovie.Name.LastIndexOf(" ")).Trim
                End If
            End If
        End If

        ' Removes bracket groups that may remain after ignore strings and year handling.
        SplittedMovie.Name = RemoveParts(SplittedMovie.Name, "( \[)(.+)(\])")

        Return SplittedMovie
    End Function

    ''' <summary>
    ''' Resolves a name to TMDB candidates: an IMDb id in the name takes precedence, then a
    ''' "tmdb-&lt;number&gt;" tag, then a fuzzy search filtered by PercentageMatchName. Returns
    ''' Nothing only when the TMDB search yields no candidates at all.
    ''' </summary>
    Public Function GetMovies(ByVal Name As String, ByVal Language As String, Optional ByVal Year As Integer = 0) As List(Of Result_SearchVideo)
        Dim Results As New List(Of Result_SearchVideo)

        ' The eight-digit IMDb form is tested first because the seven-digit pattern would also
        ' match the first seven digits of an eight-digit id.
        Dim m As Match = Regex.Match(Name, "tt\d{8}", RegexOptions.IgnoreCase)

        If m.Success Then
            Dim imdb As New Grabbing.IMDB
            ' The lookup result is split on "|": the first part replaces the search term and the
            ' last part is read with Val, giving 0 when it is not numeric.
            Dim imdbName = imdb.GetMovieName(Name)

            Name = imdbName.Split("|").First
            Year = Val(imdbName.Split("|").Last)

            imdbName = Nothing

            ' Matching "false" against "true" always fails, so after an eight-digit lookup the
            ' code goes on to the tmdb- check and the name search with the resolved title.
            m = Regex.Match("true", "false", RegexOptions.IgnoreCase)
        Else
            m = Regex.Match(Name, "tt\d{7}", RegexOptions.IgnoreCase)
        End If

        If m.Success Then
            ' A seven-digit IMDb id is returned directly as the ID of a TMDB result, leaving the
            ' TMDB grabber to handle that id form.
            Results.Add(New Result_SearchVideo With {.ID = Name.Substring(m.Index, m.Length), .Database = EData_Provider.TMDB})
            Return Results
        End If

        ' Example: "Movie tmdb-603" yields a single TMDB result with ID "603", skipping the
        ' search.
        m = Regex.Match(Name, "tmdb-(\d+)", RegexOptions.IgnoreCase)

        If m.Success Then
            Results.Add(New Result_SearchVideo With {.Database = EData_Provider.TMDB, .ID = m.Groups(1).Value})
            Return Results
        End If

        m = Nothing

        If IsNothing(TMDB_MOVIE) Then TMDB_MOVIE = New Grabbing.TMDB_Movies(Language, "US")

        Dim listSearch = TMDB_MOVIE.SearchMovie(Name, Language, Year)

        If listSearch.Count = 0 Then
            Return Nothing
        End If

        ' The threshold starts at the configured percentage and rises to each accepted score, so a
        ' candidate only gets in when at least as good as the best so far. With 80 and scores
        ' 0.85, 0.9, 0.82 the result is [0.9, 0.85]; a score of 1 stops the scan.
        Dim MinSim As Single = mSettings.Setting.PercentageMatchName / 100

        For Each resSearchVideo As Result_SearchVideo In listSearch
            ' Both the localized and the original title are compared with the parsed name, and the
            ' higher score counts.
            Dim simN As Single = nfo4HTPC_v2.Levenshtein.Levenshtein.Similarity(resSearchVideo.Name, Name)
            Dim simONam As Single = nfo4HTPC_v2.Levenshtein.Levenshtein.Similarity(resSearchVideo.OriginalName, Name)

            Dim Similarity As Single = simN

            If simONam > simN Then Similarity = simONam

            If Similarity >= MinSim Then
                MinSim = Similarity
                ' Inserting at index 0 keeps the best-scoring candidate first.
                Results.Insert(0, resSearchVideo)
                If MinSim = 1 Then Exit For
            End If
        Next

        Return Results
    End Function
    ''' <summary>
    ''' Fetches full movie details from TMDB and, when images are wanted, merges fanart.tv images
    ''' keyed by the TMDB id and the collection id, passed as "" when the movie has no collection.
    ''' </summary>
    Public Function GetMovie(ByVal Movie As Result_SearchVideo, ByVal Language As String, ByVal SplitMovie As SplitMovie) As CVideo
        If IsNothing(TMDB_MOVIE) Then TMDB_MOVIE = New Grabbing.TMDB_Movies(Language, "US")

        Dim dbMovie As CVideo = TMDB_MOVIE.GetMovie(Movie.ID, Language, SplitMovie)

        If mSettings.Setting.Download_Images Or Main.doRefresh.Images Then
            If Not IsNothing(dbMovie) Then
                Status("Searching on fanart.tv", True)
                dbMovie.Images = FanArt.GetFanart_MOVIE(GetIDFromData_Provider(dbMovie.IDs, EData_Provider.TMDB), dbMovie.Images, Language, IIf(dbMovie.Collection_ID <> 0, dbMovie.Collection_ID, "").ToString)
            End If
        End If

        Return dbMovie
    End Function
#End Region

#Region "Private"
    ''' <summary>
    ''' Removes the matched text, re-matching after each removal and trimming, until nothing
    ''' matches; with the bracket pattern this strips all "[...]" groups.
    ''' </summary>
    Private Function RemoveParts(ByVal Content As String, ByVal Pattern As String) As String
        Dim m As Match

        Do
            m = Regex.Match(Content, Pattern, RegexOptions.IgnoreCase)

            If Not m.Success Then Exit Do

            Content = Content.Replace(m.Groups(0).ToString, "").Trim
        Loop

        Return Content
    End Function
    ''' <summary>
    ''' Returns the second capture group of the first match, or "" when there is none; with the
    ''' bracket pattern that is the text inside the brackets.
    ''' </summary>
    Public Function GetParts(ByVal Content As String, ByVal Pattern As String) As String
        Dim m As Match = Regex.Match(Content, Pattern, RegexOptions.IgnoreCase)

        If m.Success Then
            Return m.Groups(2).ToString
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Treats each top-level subfolder of Folder that holds media files as one show, or Folder
    ''' itself when none qualifies. For each show it resolves ids, writes tvshow.nfo and images,
    ''' handles episodes and optionally renames the folder.
    ''' </summary>
    Public Sub CollectTVShows(ByVal Folder As String, ByVal Language As String)
        Main.Stat.ToDo = "SEARCH"
        Dim TVShowFiles As Result_SearchTVShow

        Status("Searching for TV-Shows...", True)
        ' An ignored root folder jumps to the end of the method without doing anything.
        If IgnoreFolder(Folder) Then GoTo skip

        TVShowFiles = New Result_SearchTVShow

        TVShowFiles.TVShow_Files = IO.Directory.GetFiles(Folder, "*.*", IO.SearchOption.AllDirectories).ToList

        TVShowFiles.TVShow_Files.Sort()
        ' A file is kept only when FileExtensions contains "*" plus its lower-cased extension,
        ' e.g. "*.mkv".
        TVShowFiles.TVShow_Files.RemoveAll(Function(a) Not mSettings.Setting.FileExtensions.Contains("*" & IO.Path.GetExtension(a).ToLower))

        If TVShowFiles.TVShow_Files.Count = 0 Then Return

        ' check for season folder
        If mSettings.Setting.TVShow.CreateSeasonFolder Then
            For i As Integer = 0 To TVShowFiles.TVShow_Files.Count - 1
                Dim sSeason As String = GetSeason(TVShowFiles.TVShow_Files.Item(i))

                If Not sSeason = "" Then
                    If Not IO.Path.GetDirectoryName(TVShowFiles.TVShow_Files.Item(i)).ToLower.EndsWith(sSeason.ToLower) Then
                        Dim newDir As String = IO.Path.Combine(IO.Path.GetDirectoryName(TVShowFiles.TVShow_Files.Item(i)), sSeason)
                        IO.Directory.CreateDirectory(newDir)
                        IO.File.Move(TVShowFiles.TVShow_Files.Item(i), IO.Path.Combine(newDir, IO.Path.GetFileName(TVShowFiles.TVShow_Files.Item(i))))

                        TVShowFiles.TVShow_Files.Item(i) = IO.Path.Combine(newDir, IO.Path.GetFileName(TVShowFiles.TVShow_Files.Item(i)))
                    End If
                End If
            Next
        End If


        ' A top-level subfolder counts as a show when any collected file path starts with it.
        For Each subDir In IO.Directory.EnumerateDirectories(Folder, "*.*", IO.SearchOption.TopDirectoryOnly)
            If TVShowFiles.TVShow_Files.FindAll(Function(a) a.ToLower.StartsWith(subDir.ToLower)).Count > 0 Then TVShowFiles.TVShow_Folder.Add(subDir)
        Next

        If TVShowFiles.TVShow_Folder.Count = 0 Then Return

        'exclude FolderSeason
        TVShowFiles.TVShow_Folder = TVShowFiles.TVShow_Folder.ToArray.Where(Function(Dir) Not IgnoreFolder(Dir)).Where(Function(Dir) Not Dir.ToLower.Contains(IO.Path.DirectorySeparatorChar & mSettings.Setting.TVShow.FolderSeason.ToLower & " ")).ToList
        If TVShowFiles.TVShow_Folder.Count = 0 AndAlso Not Folder.ToLower.Contains(IO.Path.DirectorySeparatorChar & mSettings.Setting.TVShow.FolderSeason.ToLower & " ") Then TVShowFiles.TVShow_Folder.Add(Folder)

        Dim iTv As Integer = TVShowFiles.TVShow_Folder.Count

        Status(iTv.ToString & " found", True)

        ' Each show gets an equal share of progress; GetEpisodes spreads that share over the
        ' show's files.
        Stat.OnePercent = 100 / TVShowFiles.TVShow_Folder.Count

        For Each aDir As String In TVShowFiles.TVShow_Folder
            If Not DiscSpace_OK(aDir) Then Continue For

            ' The show name is the last folder segment with bracket groups split off: "Show
            ' [Extended]" gives name "Show" and extras "Extended".
            TVShowFiles.Name = aDir.Substring(aDir.LastIndexOf(IO.Path.DirectorySeparatorChar) + 1)
            TVShowFiles.ExtraInfo = GetParts(TVShowFiles.Name, "( \[)(.+)(\])")
            TVShowFiles.Name = RemoveParts(TVShowFiles.Name, "( \[)(.+)(\])")

            TVShowFiles.Folder = aDir
            TVShowFiles.Language = Language

            Main.Stat.ToDo = "GRABBING"
            Main.Stat.File = "TV-Series: " & TVShowFiles.Name

            ' Folders without any matching media file below them are skipped.
            If mSettings.Setting.FileExtensions.SelectMany(Function(f) IO.Directory.EnumerateFiles(TVShowFiles.Folder, f, IO.SearchOption.AllDirectories)).OrderBy(Function(f) f).ToArray.Length = 0 Then GoTo NextFolder
            Status("Get Infos: " & TVShowFiles.Name, True)
            Dim TVShows As New List(Of Result_SearchVideo)

            Dim ListUniqueIDs As New List(Of Grabbing.UniqueID)

            Dim TVShow_NFO_File As String = IO.Path.Combine(TVShowFiles.Folder, "tvshow.nfo")
            ' IDs come from tvshow.nfo unless Ignore_nfo_IDs is set; a TVDB id is inserted again
            ' at the front so it is tried first, its original entry staying in the list.
            If Not mSettings.Setting.Ignore_nfo_IDs AndAlso IO.File.Exists(TVShow_NFO_File) Then
                Status("nfo-file found, try to get existing ids", True)

                ListUniqueIDs = GetUniqueIDs(XML.OpenXML(TVShow_NFO_File))
                For Each id In ListUniqueIDs
                    Status(String.Format("  {0}: {1}", id.Provider, id.ID), True)
                Next

                If ListUniqueIDs.Exists(Function(a) GetData_Provider(a.Provider) = EData_Provider.TVDB) Then
                    ListUniqueIDs.Insert(0, ListUniqueIDs.Find(Function(a) GetData_Provider(a.Provider) = EData_Provider.TVDB))
                End If
            End If

            ' Adds ids from marker files such as "TMDB-1399.txt" for providers not already known.
            GetFileID(TVShowFiles.Folder, ListUniqueIDs)

            If ListUniqueIDs.Count = 0 Then
                TVShows = GetTVShows(TVShowFiles.Name, TVShowFiles.Language)
            Else
                ' Each id is tried in order only while no real result exists; results with ID "0"
                ' are placeholders from a failed lookup.
                For Each uniqueID In ListUniqueIDs
                    If TVShows.Count = 0 Or TVShows.FindAll(Function(a) (a.ID = "0")).Count = TVShows.Count Then
                        TVShows = GetTVShows(uniqueID.ID, TVShowFiles.Language, GetData_Provider(uniqueID.Provider))
                    End If
                Next

                ' This is also true for an empty list, so a failed or empty id lookup falls back
                ' to the name search.
                If TVShows.FindAll(Function(a) (a.ID = "0")).Count = TVShows.Count Then
                    Status("Error while grabbing. Use alternative method.", True)
                    TVShows = GetTVShows(TVShowFiles.Name, TVShowFiles.Language)
                End If
            End If

            If TVShows.Count = 0 Then Status("Nothing found with the name '" & TVShowFiles.Name & "'", True)

            ' Placeholders are filtered out here, and the body ends in Exit For, so only the first
            ' real result is processed.
            For Each TVShow As Result_SearchVideo In TVShows.FindAll(Function(a) a.ID <> "0")
                ' The separator is appended so a folder "Show" does not claim files of a sibling
                ' folder "Show 2".
                Dim FolderFiles As List(Of String) = TVShowFiles.TVShow_Files.FindAll(Function(a) a.ToLower.StartsWith(TVShowFiles.Folder.ToLower & IO.Path.DirectorySeparatorChar))

                ' Only seasons of episode files without an nfo are requested from the grabber.
                Dim dbTV = GetTVShow(TVShow, TVShowFiles.Language, GetSeasonsFromFiles(FolderFiles))

                If IsNothing(aDir) OrElse dbTV Is Nothing Then Exit For

                ' Example: folder "Show (2005)" with grabbed name "Show" and year 2005 gives the
                ' name "Show (2005)".
                If TVShowFiles.Name <> dbTV.Name AndAlso TVShowFiles.Name.EndsWith("(" & dbTV.Year & ")") Then
                    dbTV.Name &= " (" & dbTV.Year & ")"
                End If

                dbTV.ExtraInfo = TVShowFiles.ExtraInfo

                Main.Stat.ToDo = "WRITE NFO"
                Status("Writing TV-Show nfo-File", True)
                If IO.File.Exists(TVShow_NFO_File) AndAlso Main.doRefresh.NFO Then DeleteFile(TVShow_NFO_File)
                If Not IO.File.Exists(TVShow_NFO_File) Then SaveNFO(TVShow_NFO_File, CreateNFO(dbTV, NFO.ENFO_Type.tvshow, Nothing, Nothing, False, Nothing))

                SavedImages_Show = DownloadImages(dbTV.Images, TVShowFiles.Folder, eImage_Type.Shows, New cImageDownloader, False, "")

                ' Episodes are handled before the folder rename, so the paths in FolderFiles
                ' are still valid.
                GetEpisodes(dbTV, FolderFiles, TVShowFiles)

                ' Cover files left in the show folder are removed after the show and episode
                ' images have been written.
                DeleteFile(IO.Path.Combine(TVShowFiles.Folder, "cover.jpg"))
                DeleteFile(IO.Path.Combine(TVShowFiles.Folder, "small_cover.jpg"))
                DeleteFile(IO.Path.Combine(TVShowFiles.Folder, "cover_org.jpg"))

                If mSettings.Setting.TVShow.RenameFolder Then
                    ' The new folder name is derived from the search result's name, not from
                    ' dbTV.Name.
                    Dim newFolder As String = IO.Path.Combine(IO.Path.GetDirectoryName(TVShowFiles.Folder), Files.RenameDirFile_Parts(TVShow.Name))

                    ' The comparison ignores case and trailing dots of the new name; when they
                    ' match, the folder is not moved.
                    If TVShowFiles.Folder.ToLower = newFolder.ToLower.TrimEnd(".") Then Exit For

                    IO.Directory.Move(TVShowFiles.Folder, newFolder)
                    TVShowFiles.Folder = newFolder
                End If
                Exit For
            Next

NextFolder:

        Next
skip:
    End Sub
    ''' <summary>
    ''' Collects distinct season numbers of files that still lack an nfo next to them. Example:
    ''' "S01E01.mkv", "S01E02.mkv" and "S03E01.mkv", none with an nfo, give [1, 3].
    ''' </summary>
    Private Function GetSeasonsFromFiles(ByVal Files As List(Of String)) As List(Of Integer)

        Dim result As New List(Of Integer)

        For Each sFile In Files
            If Not IO.File.Exists(IO.Path.ChangeExtension(sFile, ".nfo")) Then 'Check, if Stack is already gehandled...
                Dim iTempSeason As String = ""
                Dim iTempEpisode As String = ""

                If GetSE(sFile, iTempSeason, iTempEpisode) Then
                    result.Add(CInt(iTempSeason))
                End If
            End If
        Next

        Return result.Distinct.ToList
    End Function
    ''' <summary>
    ''' Fallback for names without SxxEyy: the last space-separated token of the file name, if
    ''' numeric, is turned into one as in GetSeason: "105" becomes S1E05 and "1205" becomes S12E05.
    ''' </summary>
    Private Function GetSE(ByVal Name As String, ByRef SeasonNr As String, ByRef EpisodeNr As String) As Boolean

        Dim m As Match = Regex.Match(Name, RegEx_Multi_Episode, RegexOptions.IgnoreCase)

        If Not m.Success Then
            m = Regex.Match(Name, RegEx_Single_Episode, RegexOptions.IgnoreCase)
        End If

        ' The fallback works on the name after ignore strings are removed and dashes and
        ' underscores become spaces; a numeric token of other than three or four digits produces
        ' no usable tag.
        If Not m.Success Then
            Name = RemoveFileIgnoreStrings(IO.Path.GetFileNameWithoutExtension(Name))
            Name = Name.Replace("-", " ").Replace("_", " ").Trim
            Name = Name.Substring(Name.LastIndexOf(" ") + 1)

            If IsNumeric(Name) Then
                Name = "S" & Name
                Select Case Name.Length
                    Case 4
                        Name = Name.Insert(2, "E")
                    Case 5
                        Name = Name.Insert(3, "E")
                End Select
            End If
        End If

        ' The patterns run again on the possibly rewritten name; when the first attempt succeeded,
        ' Name is unchanged and the same match results.
        m = Regex.Match(Name, RegEx_Multi_Episode, RegexOptions.IgnoreCase)

        If Not m.Success Then
            m = Regex.Match(Name, RegEx_Single_Episode, RegexOptions.IgnoreCase)
        End If

        If m.Success Then
            SeasonNr = m.Groups("season").Value
            EpisodeNr = m.Groups("episode").Value

            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' For each EData_Provider value without an id yet, looks for exactly one file
    ''' "&lt;PROVIDER&gt;-*" in the folder itself; zero or several such files are ignored.
    ''' </summary>
    Private Sub GetFileID(ByVal Folder As String, ByRef IDs As List(Of Grabbing.UniqueID))
        Dim Providers As EData_Provider() = System.Enum.GetValues(GetType(EData_Provider))

        For i As Integer = 0 To Providers.Length - 1
            Dim Provider As EData_Provider = Providers(i)

            If Not IDs.Exists(Function(a) a.Provider = Provider.ToString) Then

                Dim IDFiles = IO.Directory.EnumerateFiles(Folder, Provider.ToString & "-*.*", IO.SearchOption.TopDirectoryOnly).ToList

                If IDFiles.Count = 1 Then
                    Try
                        ' The marker file is deleted and any error doing so is swallowed; the id
                        ' is then read from the path string, which does not need the file.
                        IO.File.Delete(IDFiles.Item(0))
                    Catch ex As Exception

                    End Try

                    ' The id is the text after the first dash of the base name: "TVDB-81189.txt"
                    ' yields "81189". IDs is extended in place.
                    Dim FileID = New Grabbing.UniqueID With {.Provider = Provider.ToString, .ID = IO.Path.GetFileNameWithoutExtension(IDFiles.Item(0)).Split("-")(1)}

                    Status($"{FileID.Provider}id from existing file: {FileID.ID}", True)
                    IDs.Add(FileID)
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Searches a show by name on the default grabber and falls back to the other when it finds
    ''' nothing. If neither finds anything a single placeholder with ID "0" and the name is
    ''' returned; if candidates exist but none pass the threshold the list is empty.
    ''' </summary>
    Public Function GetTVShows(ByVal ShowName As String, ByVal Language As String) As List(Of Result_SearchVideo)

        If IsNothing(TMDB_TV) Then TMDB_TV = New Grabbing.TMDB_TVShow(Language, "US")
        If IsNothing(TVDB_TV) Then TVDB_TV = New Grabbing.TVDB_TVShow

        ' Typographic apostrophes and backticks are turned into a plain apostrophe before
        ' searching.
        ShowName = ShowName.Replace("’", "'").Replace("´", "'").Replace("`", "'")

        Dim TVResults As New List(Of Result_SearchVideo)

        ' A Default_Grabber other than "TVDB" or "TMDB" searches nothing and leads to the
        ' placeholder.
        Select Case mSettings.Setting.TVShow.Default_Grabber
            Case "TVDB"
                TVResults = TVDB_TV.SearchTVShow(ShowName, mSettings.Setting.Language_ThreeLetter)
                If TVResults.Count = 0 Then TVResults = TMDB_TV.SearchTVShow(ShowName, Language, 0)
            Case "TMDB"
                TVResults = TMDB_TV.SearchTVShow(ShowName, Language, 0)
                If TVResults.Count = 0 Then TVResults = TVDB_TV.SearchTVShow(ShowName, mSettings.Setting.Language_ThreeLetter)
        End Select

        If TVResults.Count = 0 Then
            TVResults.Add(New Result_SearchVideo With {.ID = "0", .Name = ShowName})
            Return TVResults
        End If

        ' Same ranking as in GetMovies: the threshold rises to each accepted score and the best
        ' candidate ends up first.
        Dim MinSim As Single = mSettings.Setting.PercentageMatchName / 100
        Dim iTVResults As New List(Of Result_SearchVideo)

        For Each resSearchTVShow As Result_SearchVideo In TVResults
            Dim simN As Single = nfo4HTPC_v2.Levenshtein.Levenshtein.Similarity(resSearchTVShow.Name, ShowName)
            Dim simONam As Single = nfo4HTPC_v2.Levenshtein.Levenshtein.Similarity(resSearchTVShow.OriginalName, ShowName)

            Dim Similarity As Single = simN

            If simONam > simN Then Similarity = simONam

            If Similarity >= MinSim Then
                MinSim = Similarity
                iTVResults.Insert(0, resSearchTVShow)
                If MinSim = 1 Then Exit For
            End If
        Next

        Return iTVResults
    End Function
    ''' <summary>
    ''' Looks a show up by a known id: TVDB ids go to TVDB, TMDB ids are converted to an integer for
    ''' TMDB, IMDb ids are sent to TMDB as text. Any other provider, or no hit, yields a placeholder
    ''' with ID "0" and an empty name.
    ''' </summary>
    Public Function GetTVShows(ByVal ID As String, ByVal Language As String, ByVal IDType As EData_Provider) As List(Of Result_SearchVideo)

        If IsNothing(TMDB_TV) Then TMDB_TV = New Grabbing.TMDB_TVShow(Language, "US")
        If IsNothing(TVDB_TV) Then TVDB_TV = New Grabbing.TVDB_TVShow

        Dim TVResults As New List(Of Result_SearchVideo)

        Select Case IDType
            Case EData_Provider.TVDB
                Status("Searching on TVDB...", True)
                TVResults = TVDB_TV.SearchTVShow(ID.ToString, mSettings.Setting.Language_ThreeLetter)
            Case EData_Provider.TMDB
                Status("Searching on TMDB...", True)
                ' CInt throws an InvalidCastException for a non-numeric id.
                TVResults = TMDB_TV.SearchTVShow(CInt(ID), Language)
            Case EData_Provider.IMDB
                Status("Searching on TMDB...", True)
                TVResults = TMDB_TV.SearchTVShow(ID.ToString, Language, 0)
        End Select

        If TVResults.Count = 0 Then
            TVResults.Add(New Result_SearchVideo With {.ID = "0", .Name = ""})
            Return TVResults
        Else
            Return TVResults
        End If
    End Function

    ''' <summary>
    ''' Loads the full show from the database the search result came from; results from any other
    ''' provider give Nothing. GrabSeasonsOnly is passed on to limit the seasons fetched.
    ''' </summary>
    Public Function GetTVShow(ByVal TVShow As Result_SearchVideo, ByVal Language As String, Optional ByVal GrabSeasonsOnly As List(Of Integer) = Nothing) As CVideo
        Dim dbTV As CVideo = Nothing

        Select Case TVShow.Database
            Case EData_Provider.TMDB
                dbTV = TMDB_TV.GetTVShow(TVShow.ID, Language, GrabSeasonsOnly)
            Case EData_Provider.TVDB
                dbTV = TVDB_TV.GetTVShow(TVShow.ID, mSettings.Setting.Language_ThreeLetter, GrabSeasonsOnly)
        End Select

        If mSettings.Setting.Download_Images Or Main.doRefresh.Images Then
            If Not IsNothing(dbTV) Then
                Status("Searching on fanart.tv", True)
                ' fanart.tv images are keyed by the TVDB id, "" when the show has none; -1 asks
                ' for show-level images, then each season gets its own lookup by season number.
                dbTV.Images = FanArt.GetFanart_TV(GetIDFromData_Provider(dbTV.IDs, EData_Provider.TVDB), dbTV.Images, Language, -1)

                For Each season In dbTV.Seasons
                    season.Images = FanArt.GetFanart_TV(GetIDFromData_Provider(dbTV.IDs, EData_Provider.TVDB), season.Images, Language, season.SeasonNumber)
                Next
            End If
        End If

        Return dbTV
    End Function

    ''' <summary>
    ''' Guesses whether text is English by counting configured marker words; at least
    ''' IdentifyMinimumDifferentWords must be found. Example with minimum 3 and words "the", "and",
    ''' "is": "Tell me the time and it is late." finds 3 and returns True.
    ''' </summary>
    Public Function IsEnglish(ByVal Content As String) As Boolean

        If Not String.IsNullOrWhiteSpace(Content) Then
            Dim FoundWords = 0

            For Each Word In mSettings.Setting.IdentifyLanguage.WordsToIdentifyEnglish
                ' Each word must follow whitespace and be followed by whitespace or one of . ? ! ;
                ' : , so a word at the very start is not counted; it is inserted as is, so regex
                ' metacharacters act as pattern syntax, and matching is case-sensitive.
                If Regex.IsMatch(Content, "(\s)(" + Word + ")[\s.?!;:,]") Then
                    FoundWords += 1
                End If
            Next

            If FoundWords >= mSettings.Setting.IdentifyLanguage.IdentifyMinimumDifferentWords Then
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' True when the plot is empty or any episode outside season 0 has no name; season 0 is left
    ''' out of the check.
    ''' </summary>
    Private Function IsMissingText(ByVal Video As CVideo) As Boolean
        If Video.Plot = "" Then
            Return True
        End If

        For Each S In Video.Seasons.FindAll(Function(a) a.SeasonNumber <> 0)

            If S.Episodes.FindAll(Function(a) a.EpisodeName = "").Count > 0 Then
                Return True
            End If

        Next

        Return False
    End Function

    ''' <summary>
    ''' Returns the season folder name for a file, "&lt;FolderSeason&gt; NN" such as "Season 03", or
    ''' "" when no season is found. Only the local name is adjusted; the file itself is not renamed
    ''' here.
    ''' </summary>
    Private Function GetSeason(ByVal TVShow_File As String) As String
        Dim Foldername As String = IO.Path.GetDirectoryName(TVShow_File)
        Dim Filename As String = IO.Path.GetFileNameWithoutExtension(TVShow_File)

        ' The combined pattern tries the multi-episode form before the single one; both
        ' alternatives fill the same named groups.
        If Not Regex.Match(Filename, "S(?<season>\d{1,4})[\s|\.|\-|_]{0,1}[EX](?<episode>\d{1,4}([\s|\.|\-|_]{0,1}[E]\d{1,4})+)|S(?<season>\d{1,4})[\s|\.|\-|_]{0,1}[EX](?<episode>\d{1,4})", RegexOptions.IgnoreCase).Success Then
            Dim searchName As String = Filename

            For Each value In mSettings.Setting.FileIgnoreStrings
                searchName = Regex.Replace(searchName, value, "", RegexOptions.IgnoreCase)
            Next

            searchName = searchName.Replace("-", " ").Replace("_", " ").Trim
            searchName = searchName.Substring(searchName.LastIndexOf(" ") + 1)

            If IsNumeric(searchName) Then
                Dim tName As String = "E"
                Dim sName As String = "S"

                ' "105" becomes "S1E05" and "1205" becomes "S12E05"; any other length leaves "SE",
                ' which matches nothing and yields "".
                Select Case searchName.Length
                    Case 3
                        sName &= searchName.Substring(0, 1)
                        tName &= searchName.Substring(1, 2)
                    Case 4
                        sName &= searchName.Substring(0, 2)
                        tName &= searchName.Substring(2, 2)
                End Select

                Filename = IO.Path.GetFileNameWithoutExtension(TVShow_File) & " " & sName & tName & IO.Path.GetExtension(TVShow_File)
            End If
        End If

        Dim g As Match = Regex.Match(Filename, "S(?<season>\d{1,4})[\s|\.|\-|_]{0,1}[EX](?<episode>\d{1,4}([\s|\.|\-|_]{0,1}[E]\d{1,4})+)|S(?<season>\d{1,4})[\s|\.|\-|_]{0,1}[EX](?<episode>\d{1,4})", RegexOptions.IgnoreCase)
        Dim CurSeason As Integer = -1

        If Integer.TryParse(g.Groups("season").Value, CurSeason) Then
            ' Example: season "3" with FolderSeason "Season" gives "Season 03".
            Return String.Format("{0} {1}", mSettings.Setting.TVShow.FolderSeason, CurSeason.ToString("00"))
        Else
            Return ""
        End If
    End Function


    ''' <summary>
    ''' For each episode file: derives season and episodes, builds one nfo from the grabbed show
    ''' (one block per episode for multi-episode files), downloads episode and season images and
    ''' renames the file. A file is only handled when its nfo is missing or a refresh or renaming is
    ''' requested.
    ''' </summary>
    Private Sub GetEpisodes(ByVal TVShow As CVideo, ByVal TVShow_Files As List(Of String), ByVal Result_TVShow As Result_SearchTVShow)

        For Each fiSeriesFile As String In TVShow_Files
            Dim Foldername As String = IO.Path.GetDirectoryName(fiSeriesFile)
            ' Each file adds its part of the show's progress share.
            Main.Stat.Percent += Main.Stat.OnePercent / TVShow_Files.Count

            Dim Filename As String = IO.Path.GetFileNameWithoutExtension(fiSeriesFile)

            Dim m As Match = Regex.Match(Filename, "S(?<season>\d{1,4})[\s|\.|\-|_]{0,1}[EX](?<episode>\d{1,4}([\s|\.|\-|_]{0,1}[E]\d{1,4})+)|S(?<season>\d{1,4})[\s|\.|\-|_]{0,1}[EX](?<episode>\d{1,4})", RegexOptions.IgnoreCase)

            If Not m.Success Then
                Dim searchName As String = Filename

                For Each value In mSettings.Setting.FileIgnoreStrings
                    searchName = Regex.Replace(searchName, value, "", RegexOptions.IgnoreCase)
                Next

                searchName = searchName.Replace("-", " ").Replace("_", " ").Trim
                searchName = searchName.Substring(searchName.LastIndexOf(" ") + 1)

                ' Unlike GetSeason, a file named only by a number is renamed on disk here: "Show
                ' 105.mkv" becomes "Show 105 S1E05.mkv", and the new path is used from then on.
                If IsNumeric(searchName) Then
                    Dim tName As String = "E"
                    Dim sName As String = "S"

                    Select Case searchName.Length
                        Case 3
                            sName &= searchName.Substring(0, 1)
                            tName &= searchName.Substring(1, 2)
                        Case 4
                            sName &= searchName.Substring(0, 2)
                            tName &= searchName.Substring(2, 2)
                    End Select

                    Dim newFile As String = IO.Path.Combine(Foldername, IO.Path.GetFileNameWithoutExtension(fiSeriesFile) & " " & sName & tName & IO.Path.GetExtension(fiSeriesFile))
                    IO.File.Move(fiSeriesFile, newFile)
                    fiSeriesFile = newFile

                    Filename = IO.Path.GetFileNameWithoutExtension(fiSeriesFile)
                End If
            End If

            m = Regex.Match(Filename, "S(?<season>\d{1,4})[\s|\.|\-|_]{0,1}[EX](?<episode>\d{1,4}([\s|\.|\-|_]{0,1}[E]\d{1,4})+)|S(?<season>\d{1,4})[\s|\.|\-|_]{0,1}[EX](?<episode>\d{1,4})", RegexOptions.IgnoreCase)

            Dim fiEpisode As String = IO.Path.ChangeExtension(fiSeriesFile, ".nfo")

            'grab, if there is no desc
            If Not IO.File.Exists(fiEpisode) Or Main.doRefresh.Images Or Main.doRefresh.NFO Or mSettings.Setting.Rename.RenameFiles Then
                If m.Success Then
                    Dim iSeason As String = m.Groups("season").Value
                    ' The episode group is split on separators and E: "01E02" gives ["01", "02"],
                    ' "05" gives ["05"].
                    Dim iEpisode() = m.Groups("episode").Value.Split(New String() {"E", "e", "_", "-", ".", " "}, StringSplitOptions.RemoveEmptyEntries)

                    Dim nfoCreated As Boolean = False
                    Dim EpisodeInfo As String = ""

                    ' nfoCreated is False for the first matching season and True after it; it is
                    ' passed to CreateNFO for every episode.
                    For Each Season As CVideo_Season In TVShow.Seasons.FindAll(Function(a) a.SeasonNumber = CInt(iSeason))

                        For Each sEpisode As String In iEpisode


                            Dim EpisodesFromDB = Season.Episodes.FindAll(Function(a) a.EpisodeNumber = CInt(sEpisode))

                            'If the file is a multiepisode then copy the nfo to all episodes

                            For Each Episode As CVideo_Season_Episode In EpisodesFromDB
                                TVShow.SelectedSeason = Season.SeasonNumber
                                TVShow.SelectedEpisode = Episode.EpisodeNumber
                                ' Media info is reset for every episode and only read from the
                                ' file when the nfo is missing or a nfo refresh is requested.
                                TVShow.MediaInfo = New MediaCollector.cVideo_Mediainfo

                                If Not IO.File.Exists(fiEpisode) Or Main.doRefresh.NFO Then
                                    TVShow.MediaInfo = Files.GetMediaInfo(fiSeriesFile)
                                End If

                                ' CreateNFO's output goes through a temp file so its lines can be
                                ' joined into one combined nfo.
                                Dim TMP_File As String = IO.Path.GetTempFileName()
                                SaveNFO(TMP_File, CreateNFO(TVShow, NFO.ENFO_Type.episodedetails, Season, Episode, nfoCreated, Nothing))

                                Dim Lines = IO.File.ReadAllLines(TMP_File).ToList

                                ' Only the first block keeps its first two lines; each later block
                                ' drops its first two before being appended.
                                If EpisodeInfo <> "" Then Lines.RemoveRange(0, 2)
                                EpisodeInfo &= String.Join(vbNewLine, Lines.ToArray) & vbNewLine

                                DeleteFile(TMP_File)

                                DownloadImages(Episode.Images, Foldername, eImage_Type.Shows, New cImageDownloader With {.Show_Episodenname = IO.Path.GetFileNameWithoutExtension(fiSeriesFile)}, False, "")
                                ' Season images go to the show folder named by the two-digit
                                ' season; clearing them afterwards means they are downloaded only
                                ' with the first episode of that season.
                                DownloadImages(Season.Images, Result_TVShow.Folder, eImage_Type.Shows, New cImageDownloader With {.Show_Staffel = Season.SeasonNumber.ToString("00")}, True, "")
                                Season.Images = New CMedia_Images
                            Next
                        Next

                        nfoCreated = True
                    Next

                    ' When the database had nothing for the file, a placeholder nfo can be built:
                    ' the loops add the season and episode if missing, blank images, air date and
                    ' plot, and name it "Episode <n>", e.g. "Episode 07" for S02E07; the Exit For
                    ' checks stop after this first block.
                    If EpisodeInfo = "" AndAlso mSettings.Setting.TVShow.Create_Episode_NFO_On_Missing_Info Then
                        For iSeasonNR As Integer = CInt(iSeason) To 0 Step -1
                            If Not TVShow.Seasons.Exists(Function(a) a.SeasonNumber = iSeasonNR) Then
                                TVShow.Seasons.Add(New CVideo_Season With {.SeasonNumber = iSeasonNR})
                            End If

                            For Each Season As CVideo_Season In TVShow.Seasons.FindAll(Function(a) a.SeasonNumber = iSeasonNR)
                                For Each sEpisode As String In iEpisode

                                    For sepisodeNR As Integer = CInt(sEpisode) To 1 Step -1

                                        If Not Season.Episodes.Exists(Function(a) a.EpisodeNumber = sepisodeNR) Then
                                            Season.Episodes.Add(New CVideo_Season_Episode With {.EpisodeNumber = sepisodeNR})
                                        End If


                                        For Each Episode As CVideo_Season_Episode In Season.Episodes.FindAll(Function(a) a.EpisodeNumber = sepisodeNR)
                                            TVShow.SelectedSeason = CInt(iSeason)
                                            TVShow.SelectedEpisode = CInt(sEpisode)

                                            Season.SeasonNumber = CInt(iSeason)
                                            Episode.EpisodeNumber = CInt(sEpisode)

                                            Episode.Images = New CMedia_Images
                                            Episode.Aired = ""
                                            Episode.Plot = ""
                                            Episode.EpisodeName = "Episode " & sEpisode

                                            Dim TMP_File As String = IO.Path.GetTempFileName()
                                            SaveNFO(TMP_File, CreateNFO(TVShow, NFO.ENFO_Type.episodedetails, Season, Episode, False, Nothing))

                                            EpisodeInfo &= IO.File.ReadAllText(TMP_File) & vbNewLine
                                            DeleteFile(TMP_File)
                                            Exit For
                                        Next

                                        If EpisodeInfo <> "" Then Exit For
                                    Next

                                    If EpisodeInfo <> "" Then Exit For
                                Next
                            Next

                            If EpisodeInfo <> "" Then Exit For
                        Next
                    End If

                    ' A refresh removes the old nfo; a new one is written only when some episode
                    ' text exists, in UTF-8.
                    If IO.File.Exists(fiEpisode) AndAlso Main.doRefresh.NFO Then IO.File.Delete(fiEpisode)
                    If Not IO.File.Exists(fiEpisode) AndAlso Not EpisodeInfo = "" Then IO.File.WriteAllText(fiEpisode, EpisodeInfo, System.Text.Encoding.UTF8)

                    ' Renaming comes after the nfo write; the loop waits without timeout until the
                    ' renamed file exists.
                    fiSeriesFile = Files.Rename(fiSeriesFile, mSettings.Setting.Rename.TvShow, Nothing)

                    Do Until IO.File.Exists(fiSeriesFile)
                        Thread.Sleep(25)
                    Loop

                End If
            End If
        Next
    End Sub


    ''' <summary>
    ''' A folder is ignored when any path segment starts with "." or the lower-cased path contains a
    ''' separator followed by a FolderIgnore entry. With entry "sample", "D:\TV\Show\Sample" and
    ''' "D:\TV\Samples" are both ignored.
    ''' </summary>
    Public Function IgnoreFolder(ByVal Folder As String) As Boolean
        Dim returnValue As Boolean

        returnValue = (Folder.Split(System.IO.Path.DirectorySeparatorChar)).Any(Function(a) a.StartsWith("."))

        If Not returnValue Then
            returnValue = mSettings.Setting.FolderIgnore.Any(Function(a) Folder.ToLower.Contains(IO.Path.DirectorySeparatorChar & a.ToLower))
        End If

        Return returnValue
    End Function

    ''' <summary>
    ''' Reads provider ids from an nfo and returns one per provider. An &lt;id&gt; directly under
    ''' &lt;movie&gt; counts as TMDB, &lt;imdbid&gt;, &lt;tmdbid&gt; and &lt;tvdbid&gt; count only
    ''' as children of the root element, and &lt;uniqueid type="..."&gt; at any depth uses its
    ''' upper-cased type.
    ''' </summary>
    Public Function GetUniqueIDs(ByVal nfocontent As XmlDocument) As List(Of Grabbing.UniqueID)
        Dim listUniqueIDs As New List(Of Grabbing.UniqueID)

        For Each subnode As System.Xml.XmlNode In nfocontent.GetElementsByTagName("id")
            Select Case subnode.ParentNode.Name.ToLower
                Case "movie"
                    listUniqueIDs.Add(New Grabbing.UniqueID With {.ID = subnode.InnerText, .Provider = EData_Provider.TMDB.ToString})
            End Select
        Next

        For Each ProviderTag As String In {"imdbid", "tmdbid", "tvdbid"}
            For Each subnode As System.Xml.XmlNode In nfocontent.GetElementsByTagName(ProviderTag)
                If subnode.ParentNode.Name = nfocontent.DocumentElement.Name Then 'movie or tvshow
                    ' The provider is the tag's first four letters upper-cased: "tvdbid" becomes
                    ' "TVDB".
                    listUniqueIDs.Add(New Grabbing.UniqueID With {.ID = subnode.InnerText, .Provider = ProviderTag.ToUpper.Substring(0, 4)})
                End If
            Next
        Next

        For Each subnode As System.Xml.XmlNode In nfocontent.GetElementsByTagName("uniqueid")
            listUniqueIDs.Add(New Grabbing.UniqueID With {.ID = subnode.InnerText, .Provider = subnode.Attributes.GetNamedItem("type")?.InnerText.ToUpper})
        Next

        ' Entries with empty ID or provider are dropped; a uniqueid without a type has Provider
        ' Nothing, which VB compares equal to "".
        listUniqueIDs.RemoveAll(Function(a) a.ID = "" Or a.Provider = "")
        ' Only the first entry per provider is kept, so <id> wins over the provider tags, and
        ' those win over <uniqueid>.
        listUniqueIDs = listUniqueIDs.GroupBy(Function(a) a.Provider).Select(Function(a) a.First).ToList

        Return listUniqueIDs
    End Function

    ''' <summary>
    ''' Matches a name to an EData_Provider member ignoring case; unknown names yield NONE.
    ''' </summary>
    Public Function GetData_Provider(ByVal ProviderName As String) As EData_Provider
        For Each provider As EData_Provider In System.Enum.GetValues(GetType(EData_Provider))
            If provider.ToString = ProviderName.ToUpper Then Return provider
        Next

        Return EData_Provider.NONE
    End Function

    ''' <summary>
    ''' Returns the id of the first entry whose provider matches the enum name ignoring case, or ""
    ''' when there is none.
    ''' </summary>
    Public Function GetIDFromData_Provider(ByVal ProviderNames As List(Of Grabbing.UniqueID), ByVal DataProvider As EData_Provider) As String
        If Not ProviderNames.Exists(Function(a) a.Provider.ToUpper = DataProvider.ToString.ToUpper) Then Return ""

        Return ProviderNames.Find(Function(a) a.Provider.ToUpper = DataProvider.ToString.ToUpper).ID
    End Function
#End Region

#Region "Helper"

    ''' <summary>
    ''' Turns Nothing or "" into ""; other strings are returned unchanged.
    ''' </summary>
    Public Function ToString2(Value As String) As String
        If String.IsNullOrEmpty(Value) = True Or Value Is Nothing Then Return "" Else Return Value
    End Function

    ''' <summary>
    ''' True for "en" or "us" in any case.
    ''' </summary>
    Public Function IsEnglishLanguageCode(lang As String) As Boolean
        If {"en", "us"}.Contains(lang.ToLower) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Applies each FileIgnoreStrings entry in order as a case-insensitive regular expression,
    ''' removing every match.
    ''' </summary>
    Public Function RemoveFileIgnoreStrings(ByVal value As String) As String
        Dim resStr As String = value

        For Each sFilterName As String In mSettings.Setting.FileIgnoreStrings
            resStr = Regex.Replace(resStr, sFilterName, "", RegexOptions.IgnoreCase)
        Next

        Return resStr
    End Function


#End Region

End Module
