Imports System.Globalization
Imports System.IO
Imports System.Xml
Imports MediaCollector

Module Files

    ''' <summary>
    ''' Reads run time, exact duration, the format of each video stream and the language of each
    ''' audio stream. A file MediaInfo cannot open gives an empty result.
    ''' </summary>
    Public Function GetMediaInfo(File As String) As cVideo_Mediainfo
        Dim Info As New cVideo_Mediainfo
        If MC.Open(File) = 0 Then Return Info

        ' Duration is given in milliseconds.
        Dim Duration As Double
        Double.TryParse(MC.Get(StreamKind.General, 0, "Duration"), NumberStyles.Float, CultureInfo.InvariantCulture, Duration)
        Info.Runtime = CInt(Math.Round(Duration / 60000))
        Info.Duration_Accurate = TimeSpan.FromMilliseconds(Duration).ToString("hh\:mm\:ss\.fff")

        For i = 0 To MC.Count_Get(StreamKind.Video) - 1
            Dim Width = Val(MC.Get(StreamKind.Video, i, "Width"))
            Dim Height = Val(MC.Get(StreamKind.Video, i, "Height"))
            Dim Format = "480p"
            If Width > 1920 OrElse Height > 1080 Then
                Format = "4K"
            ElseIf Width > 1280 OrElse Height > 720 Then
                Format = "1080p"
            ElseIf Width > 720 OrElse Height > 576 Then
                Format = "720p"
            End If
            Info.Video.Add(New cVideo_Mediainfo.cVideo With {.VideoFormat = Format})
        Next
        For i = 0 To MC.Count_Get(StreamKind.Audio) - 1
            Info.Audio.Add(New cVideo_Mediainfo.cAudio With {.Language = MC.Get(StreamKind.Audio, i, "Language")})
        Next
        MC.Close()
        Return Info
    End Function

    ''' <summary>
    ''' Fills Pattern from the nfo beside File: {Title} and {Year} for a movie; {Showtitle},
    ''' {Season}, {Episode} and {Title} for episodes, several episodes joined with
    ''' TvShowEpisodeChar. A part before "\" renames the movie's folder. The file and every file
    ''' named after it take the new name. Returns the new path, or File when nothing is renamed.
    ''' </summary>
    Public Function Rename(File As String, Pattern As String, MediaInfo As cVideo_Mediainfo) As String
        If Not Setting.Rename.RenameFiles Then Return File

        Dim Folder = Path.GetDirectoryName(File)
        Dim OldName = Path.GetFileNameWithoutExtension(File)
        Dim NFO_File = Path.ChangeExtension(File, ".nfo")
        If Not IO.File.Exists(NFO_File) Then NFO_File = Path.Combine(Folder, Setting.Filenaming.Movie.File_NFO.Replace("{movie}", OldName))
        If Not IO.File.Exists(NFO_File) Then Return File

        Dim Content = XML.OpenXML(NFO_File)
        Dim Episodes = Content.GetElementsByTagName("episodedetails").Cast(Of XmlNode).ToList
        Dim NewName = Pattern
        If Episodes.Count > 0 Then
            NewName = Replace(NewName, "{Showtitle}", CheckFileFolder(GetInnerText(Episodes(0), "showtitle")), , , CompareMethod.Text)
            NewName = Replace(NewName, "{Season}", Val(GetInnerText(Episodes(0), "season")).ToString("00"), , , CompareMethod.Text)
            NewName = Replace(NewName, "{Episode}", String.Join(Setting.Rename.TvShowEpisodeChar, Episodes.Select(Function(a) Val(GetInnerText(a, "episode")).ToString("00"))), , , CompareMethod.Text)
            NewName = Replace(NewName, "{Title}", CheckFileFolder(String.Join(" & ", Episodes.Select(Function(a) GetInnerText(a, "title")).Distinct)), , , CompareMethod.Text)
        Else
            NewName = Replace(NewName, "{Title}", CheckFileFolder(GetInnerText(Content.DocumentElement, "title")), , , CompareMethod.Text)
            NewName = Replace(NewName, "{Year}", CheckFileFolder(GetInnerText(Content.DocumentElement, "year")), , , CompareMethod.Text)
        End If

        Dim NewFile = NewName.Substring(NewName.LastIndexOf("\") + 1).Trim
        If NewFile = "" Then Return File

        If NewName.Contains("\") Then
            Dim NewFolder = Path.Combine(Path.GetDirectoryName(Folder), NewName.Substring(0, NewName.LastIndexOf("\")).Trim.Replace("\"c, Path.DirectorySeparatorChar))
            If Not NewFolder.Equals(Folder, StringComparison.OrdinalIgnoreCase) AndAlso Not Directory.Exists(NewFolder) Then
                Directory.CreateDirectory(Path.GetDirectoryName(NewFolder))
                Directory.Move(Folder, NewFolder)
                Folder = NewFolder
            End If
        End If

        ' A different file that already has the new name is left alone.
        If NewFile <> OldName AndAlso IO.File.Exists(Path.Combine(Folder, NewFile & Path.GetExtension(File))) Then Return Path.Combine(Folder, Path.GetFileName(File))

        ' Files named after the file are e.g. its nfo, "name-poster.jpg" and "name-trailer.mp4".
        For Each Item In Directory.GetFiles(Folder)
            Dim Rest = Path.GetFileName(Item)
            If Not Rest.StartsWith(OldName, StringComparison.Ordinal) Then Continue For
            Rest = Rest.Substring(OldName.Length)
            If (Rest.StartsWith(".") OrElse Rest.StartsWith("-")) AndAlso Not IO.File.Exists(Path.Combine(Folder, NewFile & Rest)) Then
                IO.File.Move(Item, Path.Combine(Folder, NewFile & Rest))
            End If
        Next
        Return Path.Combine(Folder, NewFile & Path.GetExtension(File))
    End Function

    ''' <summary>
    ''' A show name made safe for a folder name.
    ''' </summary>
    Public Function RenameDirFile_Parts(Name As String) As String
        Return CheckFileFolder(Name)
    End Function

    ''' <summary>
    ''' A missing file is no error.
    ''' </summary>
    Public Sub DeleteFile(File As String)
        If IO.File.Exists(File) Then IO.File.Delete(File)
    End Sub

End Module
