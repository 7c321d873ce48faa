' Harness shared by both test classes. The collection fixture makes sure the web server under
' stubs answers before any test in the "program" collection runs. Helpers build temporary folders,
' copy the sample media and yt-dlp, write settings and run the built program under Mono. Run
' writes the settings file beside the program and ReadLog reads the log there, so every test using
' them must be in the one collection. Root walks up from bin to the folder holding stubs, and
' every copying helper depends on it.
Imports System.Net
Imports Newtonsoft.Json

<CollectionDefinition("program")>
Public Class ProgramCollection
    Implements ICollectionFixture(Of StandIn)
End Class

''' <summary>
''' Starts the stand-in web server from stubs/ unless one already answers on its port.
''' </summary>
Public Class StandIn
    Implements IDisposable
    ''' <summary>
    ''' StandInSettings builds every service address from this fixed port.
    ''' </summary>
    Public Const URL As String = "http://localhost:8765"
    Private ReadOnly Server As Process

    Public Sub New()
        ' Set before the server check so it holds even when a running server is reused; programs
        ' started by Run inherit it.
        Environment.SetEnvironmentVariable("TVDB_CATALOGUE", Path.Combine(TestProgram.Root, "stubs", "catalogue.json"))
        If Answers() Then Return
        ' Takes the first build found under bin, whatever its configuration.
        Dim Exe = Directory.GetFiles(Path.Combine(TestProgram.Root, "stubs", "WebStandIn", "bin"), "WebStandIn.exe", SearchOption.AllDirectories).First
        Server = Process.Start(New ProcessStartInfo("mono", """" & Exe & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' Output is read and dropped so that a full pipe cannot stall the server.
        AddHandler Server.OutputDataReceived, Sub(s, e)
                                              End Sub
        Server.BeginOutputReadLine()
        ' Up to 100 tries 200 ms apart, about 20 seconds. If the server never answers, the
        ' constructor still returns.
        For i = 1 To 100
            If Answers() Then Return
            Threading.Thread.Sleep(200)
        Next
    End Sub

    Private Function Answers() As Boolean
        Try
            Using Client As New WebClient
                ' Only a page containing "Alien" counts, not just any reply on the port.
                Return Client.DownloadString(URL & "/imdb/title/tt0078748/").Contains("Alien")
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Server is Nothing when a running server was reused, so only a server started here is
        ' killed.
        If Server IsNot Nothing AndAlso Not Server.HasExited Then Server.Kill()
    End Sub
End Class

Public Module TestProgram
    Public ReadOnly Property Bin As String = AppDomain.CurrentDomain.BaseDirectory
    Public ReadOnly Property SettingsFile As String = Path.Combine(Bin, "nfo4HTPCv2.Settings.json")

    Public Function Root() As String
        Dim Dir = New DirectoryInfo(Bin)
        Do Until Directory.Exists(Path.Combine(Dir.FullName, "stubs"))
            Dir = Dir.Parent
        Loop
        Return Dir.FullName
    End Function

    Public Function NewFolder() As String
        ' A new GUID for each call, so no two tests share a folder.
        Dim Folder = Path.Combine(Path.GetTempPath, "nfo4HTPCv2-tests", Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Folder)
        Return Folder
    End Function

    ''' <summary>
    ''' Copies the committed sample media file to Folder\Name.
    ''' </summary>
    Public Function AddMedia(Folder As String, Name As String) As String
        Dim File = Path.Combine(Folder, Name)
        Directory.CreateDirectory(Path.GetDirectoryName(File))
        ' File.Copy throws if the target exists, so a name can be added only once in each folder.
        IO.File.Copy(Path.Combine(Root, "tests", "data", "sample.mkv"), File)
        Return File
    End Function

    ''' <summary>
    ''' Puts the yt-dlp stand-in, executable, into the working folder.
    ''' </summary>
    Public Sub AddYtDlp(Folder As String)
        Dim YtDlp = Path.Combine(Folder, "yt-dlp.exe")
        File.Copy(Directory.GetFiles(Path.Combine(Root, "stubs", "YtDlp", "bin"), "yt-dlp.exe", SearchOption.AllDirectories).First, YtDlp)
        ' The copied file may lack the execute bit, and chmod sets it so the program can start it.
        Process.Start("chmod", "+x """ & YtDlp & """").WaitForExit()
    End Sub

    ''' <summary>
    ''' Settings that point every web service at the stand-in.
    ''' </summary>
    Public Function StandInSettings(Language As String) As Settings
        Dim S As New Settings With {.Language = Language}
        With S.Server
            .TMDB_API = StandIn.URL
            .TMDB_Images = StandIn.URL & "/t/p/original"
            .Fanart = StandIn.URL & "/fanart/v3"
            .ChapterDB = StandIn.URL & "/chapterdb"
            .IMDB = StandIn.URL & "/imdb"
        End With
        Return S
    End Function

    ''' <summary>
    ''' Writes the settings file beside the program, then runs the program under Mono in
    ''' WorkFolder and gives back what it printed.
    ''' </summary>
    Public Function Run(Settings As Settings, WorkFolder As String, ParamArray Args() As String) As String
        If Settings IsNot Nothing Then File.WriteAllText(SettingsFile, JsonConvert.SerializeObject(Settings))
        ' Each argument is wrapped in quotes so that paths with spaces stay one argument.
        Dim Info As New ProcessStartInfo("mono", """" & Path.Combine(Bin, "nfo4HTPCv2.exe") & """ " & String.Join(" ", Args.Select(Function(a) """" & a & """"))) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = WorkFolder}
        Using P = Process.Start(Info)
            ' Reading to the end before WaitForExit keeps the child from blocking on a full output
            ' pipe.
            Dim Output = P.StandardOutput.ReadToEnd
            P.WaitForExit()
            Return Output
        End Using
    End Function

    Public Function ReadLog() As String
        ' Reads only the current log, not rotated ones.
        Return File.ReadAllText(Path.Combine(Bin, "Log", "nfo4HTPCv2.log"))
    End Function
End Module
