' Console entry point that prepares logging and settings, reads command-line switches, optionally
' updates yt-dlp and then starts a movie, TV-show or fanart run. Shared state lives in
' module-level properties: Arguments is filled by GetCli, Stat carries the progress that Status
' and the logger read, and doRefresh and Setting steer the grabbing routines. Status is the one
' output path: it logs each text, then either prints a pipe-separated progress record for a
' toolbox front end or rewrites the current console row. GetVersion, DiscSpace_OK and
' CheckFileFolder are public helpers.
Option Strict On
Option Explicit On
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Text.RegularExpressions

Module Main
    Public Property _File As New cFile
    Public Property _Folder As New cFolder
    Public Property _State As New cState
    ''' <summary>
    ''' The arguments are captured once at startup, and GetCli searches this list.
    ''' </summary>
    Private ReadOnly Cli As ReadOnlyCollection(Of String) = My.Application.CommandLineArgs
    Public Enum EGrabbingType
        Movie
        TVShow
        Fanart
        Music
    End Enum
    Public Property Arguments As New cCLI_Structure
    '----------------------------------------------------------------------
    Public Property Stat As New cState
    ''' <summary>
    ''' Reset just before grabbing starts, so the runtime shown in toolbox mode covers the run
    ''' rather than startup.
    ''' </summary>
    Private Property StartTime As Date = Now()
    '----------------------------------------------------------------------
    Public Property doRefresh As New cRefresh
    Public Property GrabbingType As EGrabbingType

    Sub Main()
        'The application can exchange data using encrypted connections or certificate based authentication.
        'Older versions of the .NET Framework default to SSL3 or TLS 1.0, but newer versions negotiate the highest mutually supported version. 
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

        ' Rotation runs before any Status call so the header opens the new file; the exception
        ' handler is attached only afterwards.
        Logging.ReNew_Protocol()
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf Errorlogging

        GetCli("--Type:", Arguments.Type)
        GetCli("--Folder:", Arguments.Folder)
        GetCli("--Refresh:", Arguments.Refresh)
        ' ToolBox defaults to the text False because Status converts it with CBool on every call.
        GetCli("--ToolBox:", Arguments.ToolBox, "False")
        GetCli("--Output:", Arguments.Output)
        GetCli("--AddMovieSet:", Arguments.AddMovieSet)
        GetCli("--ID:", Arguments.ID)

        Status(My.Application.Info.Title & " v" & GetVersion() & ", " & My.Application.Info.Copyright, True)
        ' Settings must be loaded here, before anything below reads Setting.
        Settings_Read()
        Settings_Write()

        'Yt-dlp update
        If Setting.Movies.Trailer_Download AndAlso System.IO.File.Exists("yt-dlp.exe") Then

            Status("Check for new version: yt-dlp.exe", True)

            'Read file version
            Dim _FileVersion As String = FileVersionInfo.GetVersionInfo("yt-dlp.exe").FileVersion

            'Set update process
            Using _ExternProg As New Process
                With _ExternProg.StartInfo
                    .FileName = "yt-dlp.exe"
                    .Arguments = "--update"
                    .UseShellExecute = False
                    .CreateNoWindow = True
                    .WindowStyle = ProcessWindowStyle.Hidden
                End With
                _ExternProg.Start()
                ' Blocks until the updater exits, so the second version read sees its result.
                _ExternProg.WaitForExit()
            End Using

            'Read new version
            Dim _FileVersionNeu As String = FileVersionInfo.GetVersionInfo("yt-dlp.exe").FileVersion

            'If different add to log
            If _FileVersion <> _FileVersionNeu Then
                Status("Updated from " & _FileVersion & " to " & _FileVersionNeu, True)
            Else
                Status("No update available", True)
            End If

        End If

        ' "all" refreshes images and NFO, "images" only images, "nfo" only NFO with image download
        ' left as configured, "tag" turns image download off, and any other or empty value turns
        ' it on.
        Select Case Arguments.Refresh.ToLower
            Case "all"
                doRefresh.Images = True
                doRefresh.NFO = True
                Setting.Download_Images = True
            Case "images"
                doRefresh.Images = True
                Setting.Download_Images = True
            Case "nfo"
                doRefresh.NFO = True
            Case "tag"
                Setting.Download_Images = False
            Case Else
                Setting.Download_Images = True
        End Select

        'Set language
        If Setting.Language = "" Then Setting.Language = "en"
        Setting.Language = Setting.Language.ToLower

        'Test item from setting
        If Setting.Rename.RenameFiles AndAlso Setting.Rename.TvShow.Contains(CStr(IO.Path.DirectorySeparatorChar)) Then
            Status("The parameter 'Rename.TVShow' in the settings file must not contain a " & CStr(IO.Path.DirectorySeparatorChar) & " char.", True)
            End
        End If


        Dim ShowHelp = True

        ' A run starts when the folder exists or an output path is given, so fanart can run
        ' without a folder.
        If (Arguments.Folder <> "" AndAlso Directory.Exists(Arguments.Folder)) Or (Arguments.Output <> "") Then

            StartTime = Now()

            ' Matching is case-insensitive; an unknown type leaves ShowHelp True, and fanart only
            ' runs when both --Output and --ID are set.
            Select Case Arguments.Type.ToLower
                Case "movies", "movie"
                    GrabbingType = EGrabbingType.Movie
                    Stat.Typ = GrabbingType.ToString.ToUpper
                    ShowHelp = False
                    mGrabbing.CollectMovies(Arguments.Folder, Setting.Language)
                Case "series", "shows", "tvshows", "tvshow"
                    GrabbingType = EGrabbingType.TVShow
                    Stat.Typ = GrabbingType.ToString.ToUpper
                    ShowHelp = False
                    mGrabbing.CollectTVShows(Arguments.Folder, Setting.Language)
                Case "fanart"
                    GrabbingType = EGrabbingType.Fanart
                    Stat.Typ = GrabbingType.ToString.ToUpper
                    ShowHelp = False
                    If Arguments.Output <> "" AndAlso Arguments.ID <> "" Then
                        Dim _Fanart As New Grabbing.Fanart
                        _Fanart.Fanart_JSON(Arguments.ID, Arguments.Output)
                    End If
            End Select
        End If

        'Replace exist NFO with same path from another type
        NFO.ReplaceNFO()

        ' Help shows whenever no run was started, for example with a missing folder or an unknown
        ' type.
        If ShowHelp Then
            Status("", True)
            Status("This program creates .nfo files from movies and TV shows. The information", True)
            Status("is obtained from The Movie Database, TheTVDB and IMDB websites.", True)
            Status("", True)
            Status("The following parameters are necessary:", True)
            Status("--Type:[movies|series]  Specifies which website should be used for reading.", True)
            Status("--Folder:               Specifies the folder to be searched.", True)
            Status("", True)
        End If

    End Sub
    ''' <summary>
    ''' Takes the first argument that starts with the switch name, ignoring case, and returns the
    ''' rest trimmed: "--type: movies" yields "movies". Value is set to DefaultValue first, so it
    ''' keeps the default when nothing matches and the function returns False.
    ''' </summary>
    Private Function GetCli(FindArgument As String, ByRef Value As String, Optional DefaultValue As String = "") As Boolean
        Value = DefaultValue
        Dim Res = Cli.ToList.FindAll(Function(s) s.ToLower.StartsWith(FindArgument.ToLower))
        For Each _Res In Res
            Value = _Res.Substring(FindArgument.Length).Trim
            Return True
        Next
        Return False
    End Function
    Public Function GetVersion(Optional withDate As Boolean = True) As String
        ' Build is read as a count of days after the base date, and the middle part is the
        ' zero-based day within the resulting year; build 400 gives 034 because the base year has
        ' 366 days, so version 2.5 yields "2.05.034" plus the short date in brackets when withDate
        ' is True.
        Dim _BuildDate = DateAdd(DateInterval.Day, CDbl(My.Application.Info.Version.Build), CDate("01.01.2000")).ToShortDateString
        Dim _Year = "01.01." & CStr(CDate(_BuildDate).Year)
        Dim _Day = DateDiff(DateInterval.Day, CDate(_Year), CDate(_BuildDate), FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
        Return My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor.ToString("00") & "." & _Day.ToString("000") & IIf(withDate, " (" & _BuildDate & ")", "").ToString
    End Function
    Public Sub Status(Text As String, Optional NewLine As Boolean = True)
        ' Storing the text in Stat lets both the logger and the renderer use it; each status line
        ' is logged at INFO with the module taken from Stat.
        Stat.Text = Text
        Logging.WriteLog(0, Logging.cProtocol.eLogType.INFO, "", Stat.Text)
        Status(NewLine)
    End Sub
    Public Sub Status(Optional NewLine As Boolean = True)

        Dim TextOutput As String = ""
        ' Set on every call to UTF-8 without a byte order mark.
        Console.OutputEncoding = New System.Text.UTF8Encoding(False)

        'For show in ToolBox
        Dim Toolbox = CBool(Arguments.ToolBox)
        If Toolbox Then
            Dim Runtime = DateDiff(DateInterval.Second, StartTime, Now())
            Dim _Fields = New ArrayList
            _Fields.Add(Stat.Typ & " - " & Stat.ToDo)
            _Fields.Add(IO.Path.GetFileNameWithoutExtension(Stat.File))
            _Fields.Add(Stat.Percent.ToString("#00.00"))
            _Fields.Add(FormatSeconds(Runtime, "HH:mm:ss"))
            ' Estimated total time is elapsed seconds divided by percent, times 100: 120 s at 25 %
            ' gives 480 s. At 0 % the division gives infinity, and FormatSeconds returns an empty
            ' field.
            _Fields.Add(FormatSeconds(Runtime / Stat.Percent * 100, "HH:mm:ss"))
            _Fields.Add("")
            ' The record is "#|" followed by type and to-do, file name, percent, elapsed time,
            ' estimated total and an empty trailing field; the console row logic is skipped in
            ' this mode.
            TextOutput = "#|" & String.Join("|", _Fields.ToArray)
            Console.WriteLine(TextOutput)
            Exit Sub
        End If

        ' With no progress set, only the text is shown; otherwise Percent, on a 0–100 scale, is
        ' printed in the invariant percent format, so 42.5 becomes "42.50 %".
        If Stat.Typ = "" AndAlso Stat.ToDo = "" AndAlso Stat.Percent = 0 Then
            TextOutput = Stat.Text
        Else
            Dim _sPercent As String = (Stat.Percent / 100).ToString("p", System.Globalization.CultureInfo.InvariantCulture)
            TextOutput = Stat.Typ & " [" & Stat.ToDo & "] [" & _sPercent & "] : " & Stat.Text
        End If

        '------------------------
        Dim PosI As Integer = Console.CursorTop
        ' Blanks the current row with 80 spaces and writes from its start, so a shorter text
        ' leaves no rest of the previous one.
        Console.SetCursorPosition(0, PosI)
        Console.WriteLine(Space(80))
        Console.SetCursorPosition(0, PosI)

        Console.WriteLine(TextOutput)

        ' Without a new line the cursor goes back to the start of the written row, so the next
        ' status overwrites it in place.
        If Not NewLine Then
            Console.SetCursorPosition(0, PosI)
            Console.CursorVisible = False
        Else
            Console.CursorVisible = True
        End If

    End Sub
    Public Function DiscSpace_OK(Filename As String) As Boolean

        '----------------------------------------------------------------------------
        'Pruefen, ob genuegend Platz ist, wenn Zelllaufwerk
        Dim DiskSpace As Long
        Try
            ' Any failure, such as a root that DriveInfo cannot open, leaves DiskSpace at 0.
            DiskSpace = New DriveInfo(System.IO.Path.GetPathRoot(Filename)).AvailableFreeSpace
        Catch ex As Exception
            'Do nothing
        End Try

        ' Zero counts as unknown and still returns True; only a known value below
        ' Setting.MinimumDiscSpace returns False.
        Select Case DiskSpace
            Case Is = 0
                Status("The free hard disk space cannot be determined (maybe network drive).", True)
            Case Is < Setting.MinimumDiscSpace
                Status("There is not enough free space on the hard disk (avail.: " & DiskSpace.ToString & " / minimum in settings: " & Setting.MinimumDiscSpace.ToString & ")", True)
                Return False
        End Select

        Return True

    End Function
    Private Function FormatSeconds(nSeconds As Double, Optional sFormat As String = "HH:mm:ss") As String
        Try
            ' OLE dates count in days, so seconds are divided by 86400: 3661 s gives 01:01:01.
            ' Values of a day or more wrap in the HH format, and out-of-range input returns "".
            Return DateTime.FromOADate(nSeconds * (1 / 86400)).ToString(sFormat)
        Catch ex As Exception
            Return ""
        End Try
    End Function
    Public Function CheckFileFolder(FileFolder As String) As String

        'for Windows filenames and folders
        '[<>:"/\\|?*]
        'https://stackoverflow.com/questions/146134/how-to-remove-illegal-characters-from-path-and-filenames?page=1&tab=votes#tab-top
        'https://github.com/dotnet/runtime/blob/main/src/libraries/Common/src/System/IO/PathInternal.Windows.cs
        Dim RgxUrlText As String = String.Format("[{0}]", Regex.Escape(New String(System.IO.Path.GetInvalidFileNameChars) & New String(System.IO.Path.GetInvalidPathChars)))
        Dim RgxUrl As New Regex(RgxUrlText)
        ' Each invalid character becomes Setting.ReplaceChar, so with "_" the text "Movie: Part 1"
        ' becomes "Movie_ Part 1". The next step then collapses runs of spaces, such as those left
        ' when ReplaceChar is a space.
        FileFolder = RgxUrl.Replace(FileFolder, Setting.ReplaceChar).Trim

        'Replace 2 or more spaces to 1
        FileFolder = Regex.Replace(FileFolder, " {2,}", " ").Trim

        Return FileFolder

    End Function

End Module
