' Runs the built program end to end through Run, one test for each job: start-up, movies, series,
' fanart, refresh, toolbox output, the yt-dlp update check and error logging. Each test makes a
' fresh temporary folder and copies in the sample media with AddMedia. It then writes settings
' whose web addresses all lead to the StandIn server, runs the program with command-line options,
' and checks the nfo XML, images, names, printed output and log it leaves. All tests share the
' settings file and log beside the program, so the "program" collection keeps them from running in
' parallel with each other and with RuleTests.
Imports System.Drawing
Imports System.Text.RegularExpressions
Imports System.Xml
Imports Newtonsoft.Json.Linq

''' <summary>
''' One test a job, each running the program as a user does.
''' </summary>
<Collection("program")>
Public Class JobTests

    ''' <summary>
    ''' XmlDocument needs a single root, so an nfo holding several episodedetails cannot be loaded
    ''' here, which is why the multi-episode check reads that file as text.
    ''' </summary>
    Private Shared Function Nfo(File As String) As XmlDocument
        Dim Doc As New XmlDocument
        Doc.LoadXml(IO.File.ReadAllText(File))
        Return Doc
    End Function

    <Fact>
    Public Sub Start_normalises_settings_rotates_log_and_prints_help()
        ' Upper-case language and an unknown grabber, which the program is expected to correct and
        ' write back.
        File.WriteAllText(SettingsFile, "{""Language"":""EN"",""TVShow"":{""Default_Grabber"":""xyz""}}")
        ' Runs with Nothing for settings, so this file is left as written and the program reads
        ' and rewrites it. Two runs are needed so that a rotated log, nfo4HTPCv2.1.log, can exist
        ' by the end.
        Run(Nothing, Bin)
        ' An unknown type makes the program print its help text, which the first asserts read.
        Dim Output = Run(Nothing, Bin, "--Type:unknown", "--Folder:" & Bin)

        Assert.Contains("nfo4HTPCv2 v", Output)
        Assert.Contains("--Type:[movies|series]", Output)
        ' The saved file should hold the lower-case language, its three-letter form, the grabber
        ' reset to TVDB and a default rating rule.
        Dim Saved = JObject.Parse(File.ReadAllText(SettingsFile))
        Assert.Equal("en", CStr(Saved("Language")))
        Assert.Equal("eng", CStr(Saved("Language_ThreeLetter")))
        Assert.Equal("TVDB", CStr(Saved("TVShow")("Default_Grabber")))
        Assert.Equal("new", CStr(Saved("Rating")("Ratings")(0)("SetRating")))
        Assert.True(File.Exists(Path.Combine(Bin, "Log", "nfo4HTPCv2.1.log")))
        Assert.Contains("[START", ReadLog())
    End Sub

    <Fact>
    Public Sub Movies_get_nfo_images_trailer_and_new_names()
        Dim Folder = NewFolder()
        ' The three names identify a movie in three ways: by title, year and bracketed extras, by
        ' a tmdb- id, and by an IMDb tt id.
        AddMedia(Folder, "Alien (1979) [Directors Cut].mkv")
        AddMedia(Folder, "Aliens tmdb-679.mkv")
        AddMedia(Folder, "Dune tt15239678.mkv")
        Dim WorkFolder = NewFolder()
        ' Trailer_Download is on, so the program needs yt-dlp in its working folder.
        AddYtDlp(WorkFolder)
        ' German settings, so the plot check below shows the fall back to English text.
        Dim Settings = StandInSettings("de")
        Settings.Image.Resize = True
        Settings.Image.SetOverlay = True
        Settings.Movies.Trailer_Download = True

        Run(Settings, WorkFolder, "--Type:movies", "--Folder:" & Folder)

        ' A language without text falls back to English, and the names follow the nfo.
        Dim Aliens = Nfo(Path.Combine(Folder, "Aliens - Die Rückkehr (1986)", "Aliens - Die Rückkehr.nfo"))
        Assert.Equal("Ripley wakes up after 57 years in hypersleep and returns to the moon LV-426.", Aliens.SelectSingleNode("movie/plot").InnerText)
        Assert.Equal("Alien Filmreihe", Aliens.SelectSingleNode("movie/set/name").InnerText)
        Assert.Equal("16", Aliens.SelectSingleNode("movie/mpaa").InnerText)

        ' The folder is matched by its German title prefix only; Single fails if the rename made
        ' no folder or several.
        Dim AlienFolder = Directory.GetDirectories(Folder, "Alien - Das*").Single
        Dim Alien = Nfo(Directory.GetFiles(AlienFolder, "*.nfo").Single)
        Assert.EndsWith("[Directors Cut]", Alien.SelectSingleNode("movie/title").InnerText)
        Assert.Equal("4242", Alien.SelectSingleNode("movie/uniqueid[@type='chapterdb']").InnerText)
        Assert.Equal("Ridley Scott", Alien.SelectSingleNode("movie/director").InnerText)
        Assert.Equal("en", Alien.SelectSingleNode("movie/language").InnerText)
        ' Resize is on, so the poster is expected at 1000x1500; Using releases the file that
        ' Image.FromFile keeps open.
        Using Poster = Image.FromFile(Directory.GetFiles(AlienFolder, "*Directors Cut]-poster.jpg").Single)
            Assert.Equal(New Size(1000, 1500), Poster.Size)
        End Using
        Assert.Single(Directory.GetFiles(AlienFolder, "*Directors Cut]-clearlogo.png"))
        ' The collection poster is named after the set, not after the movie.
        Assert.Single(Directory.GetFiles(AlienFolder, "Alien Filmreihe-poster.jpg"))
        Assert.Single(Directory.GetFiles(AlienFolder, "*Directors Cut]-trailer.mp4"))

        ' The name carries only an IMDb id, yet folder and nfo follow the title the service
        ' returns, colon included.
        Assert.True(File.Exists(Path.Combine(Folder, "Dune: Part Two (2024)", "Dune: Part Two.nfo")))
    End Sub

    <Fact>
    Public Sub TV_shows_get_show_season_and_episode_nfo()
        Dim Folder = NewFolder()
        ' A double episode is expected to give one nfo holding two episodedetails.
        AddMedia(Folder, Path.Combine("Breaking Bad [US]", "Breaking.Bad.S01E01E02.mkv"))
        ' Three digits read as season 1, episode 3.
        AddMedia(Folder, Path.Combine("Breaking Bad [US]", "Breaking Bad 103.mkv"))
        AddMedia(Folder, Path.Combine("Breaking Bad [US]", "Breaking Bad S02E09.mkv"))
        ' Numbered files whose season no other file names: 3 digits read as 1+2, 4 as 2+2.
        AddMedia(Folder, Path.Combine("Strombi", "Strombi 102.mkv"))
        ' An empty TVDB-<id> file fixes the show, so the episode is named after the show title
        ' rather than the folder.
        File.WriteAllText(Path.Combine(Folder, "Strombi", "TVDB-79574.txt"), "")
        ' Four digits split 2+2, season 1 episode 2, while another file in the folder is in season
        ' 2.
        AddMedia(Folder, Path.Combine("Dark", "Dark 0102.mkv"))
        AddMedia(Folder, Path.Combine("Dark", "Dark S02E01.mkv"))
        Dim Settings = StandInSettings("de")
        ' Together with German, this moves episodes into "Staffel NN" folders.
        Settings.TVShow.CreateSeasonFolder = True

        Run(Settings, NewFolder(), "--Type:series", "--Folder:" & Folder)

        Dim Show = Path.Combine(Folder, "Breaking Bad [US]")
        Assert.Equal("81189", Nfo(Path.Combine(Show, "tvshow.nfo")).SelectSingleNode("tvshow/uniqueid[@type='tvdb']").InnerText)
        Assert.True(File.Exists(Path.Combine(Show, "season01-poster.jpg")))
        Dim Season1 = Path.Combine(Show, "Staffel 01")
        Dim Multi = File.ReadAllText(Directory.GetFiles(Season1, "Breaking Bad - S01E01E02 - *.nfo").Single)
        ' Splitting on the opening tag gives one piece more than there are tags, so minus one
        ' counts the episodes: two.
        Assert.Equal(2, Multi.Split({"<episodedetails>"}, StringSplitOptions.None).Length - 1)
        Assert.Single(Directory.GetFiles(Season1, "Breaking Bad - S01E03 - *.mkv"))
        ' The expected name ends in "Episode 09 US", with US taken from the [US] in the folder
        ' name.
        Assert.Single(Directory.GetFiles(Path.Combine(Show, "Staffel 02"), "Breaking Bad - S02E09 - Episode 09 US.nfo"))
        Assert.True(File.Exists(Path.Combine(Folder, "Strombi", "Staffel 01", "Stromberg - S01E02 - Der Lehrling.nfo")))
        Assert.True(File.Exists(Path.Combine(Folder, "Dark", "Staffel 01", "Dark - S01E02 - Lügen.nfo")))
    End Sub

    <Fact>
    Public Sub Fanart_saves_the_json_of_a_movie_or_a_show()
        Dim Folder = NewFolder()
        Dim Settings = StandInSettings("en")
        ' A movie id, then a show id; the third run has no --ID at all.
        Run(Settings, Folder, "--Type:fanart", "--ID:348", "--Output:" & Path.Combine(Folder, "movie.json"))
        Run(Settings, Folder, "--Type:fanart", "--ID:81189", "--Output:" & Path.Combine(Folder, "tv.json"))
        Dim Output = Run(Settings, Folder, "--Type:fanart", "--Output:" & Path.Combine(Folder, "none.json"))

        Assert.NotNull(JObject.Parse(File.ReadAllText(Path.Combine(Folder, "movie.json")))("hdmovielogo"))
        Assert.NotNull(JObject.Parse(File.ReadAllText(Path.Combine(Folder, "tv.json")))("hdtvlogo"))
        ' Without an id nothing is written, and the next assert shows that no help text is printed
        ' either.
        Assert.False(File.Exists(Path.Combine(Folder, "none.json")))
        Assert.DoesNotContain("--Type:", Output)
    End Sub

    <Fact>
    Public Sub Refresh_tag_nfo_and_images()
        Dim Folder = NewFolder()
        Dim Movie = AddMedia(Folder, Path.Combine("Apollo 13", "Apollo 13.mkv"))
        Dim NfoFile = Path.ChangeExtension(Movie, ".nfo")
        Dim Poster = Path.Combine(Folder, "Apollo 13", "Apollo 13-poster.jpg")
        Dim Settings = StandInSettings("en")
        ' With renaming off, the same nfo and poster paths can be checked after every run.
        Settings.Rename.RenameFiles = False
        ' The nfo carries the tmdb id, and the title "old" shows whether the nfo was rewritten.
        File.WriteAllText(NfoFile, "<movie><title>old</title><uniqueid>568</uniqueid><uniqueid type=""tmdb"">568</uniqueid></movie>")

        ' A tag refresh is expected to leave both the nfo title and the missing poster alone.
        Run(Settings, Folder, "--Type:movies", "--Folder:" & Folder, "--Refresh:tag")
        Assert.Equal("old", Nfo(NfoFile).SelectSingleNode("movie/title").InnerText)
        Assert.False(File.Exists(Poster))

        Run(Settings, Folder, "--Type:movies", "--Folder:" & Folder, "--Refresh:nfo")
        Assert.Equal("Apollo 13", Nfo(NfoFile).SelectSingleNode("movie/title").InnerText)

        ' An empty poster lets the next run prove a fresh download by making the file non-empty.
        File.WriteAllText(Poster, "")
        Run(Settings, Folder, "--Type:movies", "--Folder:" & Folder, "--Refresh:images")
        Assert.True(New FileInfo(Poster).Length > 0)

        ' A failed download keeps the poster there is.
        Dim Length = New FileInfo(Poster).Length
        ' Nothing normally listens on port 1, so every image download fails.
        Settings.Server.TMDB_Images = "http://localhost:1/t/p/original"
        Run(Settings, Folder, "--Type:movies", "--Folder:" & Folder, "--Refresh:images")
        Assert.Equal(Length, New FileInfo(Poster).Length)
    End Sub

    <Fact>
    Public Sub ToolBox_prints_only_progress_lines()
        Dim Folder = NewFolder()
        AddMedia(Folder, "Alien (1979).mkv")
        AddMedia(Folder, "Apollo 13.mkv")
        Dim Output = Run(StandInSettings("en"), Folder, "--Type:movies", "--Folder:" & Folder, "--ToolBox:True")

        Dim Lines = Output.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Contains(Lines, Function(l) l.StartsWith("#|MOVIE - SEARCH|"))
        ' Each line has five pipe-separated fields after #, the third a percentage with two
        ' decimals.
        Assert.All(Lines, Sub(l) Assert.Matches("^#\|[^|]*\|[^|]*\|\d+\.\d\d\|[^|]*\|[^|]*\|$", l))
        ' Each movie file adds its share, with a projected total beside it.
        Assert.Contains(Lines, Function(l) Regex.IsMatch(l, "\|50\.00\|[\d:]+\|\d\d:\d\d:\d\d\|$"))
        ' With two files, the first movie reaches 50.00 and the second 100.00.
        Assert.Contains(Lines, Function(l) l.Contains("|100.00|"))
    End Sub

    <Fact>
    Public Sub YtDlp_update_check_at_start()
        Dim Folder = NewFolder()
        AddYtDlp(Folder)
        Dim Settings = StandInSettings("en")
        Settings.Movies.Trailer_Download = True

        ' Trailer_Download makes start-up run yt-dlp --update, and its "up to date" reply should
        ' show as "No update available".
        Assert.Contains("No update available", Run(Settings, Folder))
    End Sub

    <Fact>
    Public Sub Errors_are_written_to_the_log()
        Dim Folder = NewFolder()
        AddMedia(Folder, Path.Combine("Broken", "Broken.mkv"))
        ' The unclosed tag makes this nfo unreadable, which the log must record as an error with a
        ' stack trace.
        File.WriteAllText(Path.Combine(Folder, "Broken", "Broken.nfo"), "<movie><title>unclosed</movie>")
        ' A loose file that cannot be moved into its folder is left alone.
        AddMedia(Folder, "Apollo 13.mkv")
        ' The folder already holds a file of the same name, which blocks the move the existing
        ' comment mentions.
        AddMedia(Folder, Path.Combine("00-nfo4HTPCv2-Apollo 13", "Apollo 13.mkv"))

        Run(StandInSettings("en"), Folder, "--Type:movies", "--Folder:" & Folder)

        Dim Log = ReadLog()
        Assert.Contains("Cannot read content from file", Log)
        Assert.Matches("\[ERROR \] \[MOVIE - SEARCH *\]", Log)
        Assert.Contains("StackTrace:", Log)
        Assert.True(File.Exists(Path.Combine(Folder, "Apollo 13.mkv")))
        ' No nfo is written for the loose file at the top of the folder.
        Assert.Empty(Directory.GetFiles(Folder, "*.nfo"))
    End Sub
End Class
