' Decides which artwork URLs to keep for the current media type, saves each kept URL to a file
' whose name comes from configurable patterns, then resizes, overlays and optimizes each freshly
' saved image. ClearFanart blanks URLs for image kinds switched off in the settings.
' DownloadImages then walks the remaining properties and calls DownloadImage for each target file.
' DownloadImage stages refresh downloads in a ".new" file and retries once with the other URL
' scheme. The module-level LastURL carries the scheme chosen by the last retry into every later
' download, so calls depend on what earlier downloads did.
Imports System.Drawing.Drawing2D
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO

Module Imaging
#Region "Fields"

    ''' <summary>
    ''' Scheme put in front of every URL in DownloadImage, replacing whatever came before the URL's
    ''' first colon. A failed download flips it between "http:" and "https:", and the flipped value
    ''' stays for later calls.
    ''' </summary>
    Private LastURL As String = "http:" ' lets assume all sources use http

#End Region 'Fields

#Region "Methods"

    ''' <summary>
    ''' Blanks each URL whose image kind is switched off for the current Main.GrabbingType, changing
    ''' the passed object and returning that same instance. A grabbing type with no matching case
    ''' leaves every property as it was.
    ''' </summary>
    Public Function ClearFanart(images As CMedia_Images, Optional ByVal SeasonNumber As Integer = -1) As CMedia_Images

        Select Case Main.GrabbingType
            Case Main.EGrabbingType.Movie
                If Not mSettings.Setting.Movies.Image_Backdrop Then images.Fanart = ""
                If Not mSettings.Setting.Movies.Image_Poster Then images.Poster = ""
                If Not mSettings.Setting.Movies.Image_Disc Then images.Disc = ""
                If Not mSettings.Setting.Movies.Image_Thumb Then images.Thumb = ""
                If Not mSettings.Setting.Movies.Image_Banner Then images.Banner = ""
                If Not mSettings.Setting.Movies.Image_ClearArt Then images.ClearArt = ""
                If Not mSettings.Setting.Movies.Image_ClearLogo Then images.ClearLogo = ""
                If Not mSettings.Setting.Movies.Image_MovieSetFanart Then images.MovieSet_Fanart = ""
                If Not mSettings.Setting.Movies.Image_MovieSetPoster Then images.MovieSet_Poster = ""
                If Not mSettings.Setting.Movies.Image_MovieSetBanner Then images.MovieSet_Banner = ""
                If Not mSettings.Setting.Movies.Image_MovieSetClearArt Then images.MovieSet_ClearArt = ""
                If Not mSettings.Setting.Movies.Image_MovieSetClearLogo Then images.MovieSet_ClearLogo = ""
                If Not mSettings.Setting.Movies.Image_MovieSetThumb Then images.MovieSet_Thumb = ""
            Case Main.EGrabbingType.TVShow
                ' SeasonNumber above -1 marks a season, so the poster follows the season-poster
                ' setting; the default -1 uses the show-poster setting.
                If SeasonNumber > -1 Then
                    If Not mSettings.Setting.TVShow.Image_SeasonPoster Then images.Poster = ""
                Else
                    If Not mSettings.Setting.TVShow.Image_Poster Then images.Poster = ""
                End If
                If Not mSettings.Setting.TVShow.Image_Fanart Then images.Fanart = ""
                If Not mSettings.Setting.TVShow.Image_Episode Then images.Thumb = ""
                If Not mSettings.Setting.TVShow.Image_Banner Then images.Banner = ""
                If Not mSettings.Setting.TVShow.Image_ClearArt Then images.ClearArt = ""
                If Not mSettings.Setting.TVShow.Image_ClearLogo Then images.ClearLogo = ""
                ' TV shows have no disc setting, so Disc is cleared unconditionally.
                images.Disc = ""
            Case Main.EGrabbingType.Music
                If Not mSettings.Setting.Music.Image_AlbumCover Then images.AlbumCover = ""
                If Not mSettings.Setting.Music.Image_ArtistThumb Then images.ArtistThumb = ""
                If Not mSettings.Setting.Music.Image_Background Then images.Background = ""
                If Not mSettings.Setting.Music.Image_Banner Then images.Banner = ""
                If Not mSettings.Setting.Music.Image_CDArt Then images.CDArt = ""
                If Not mSettings.Setting.Music.Image_ClearLogo Then images.ClearLogo = ""
        End Select

        Return images
    End Function

    ''' <summary>
    ''' Returns a new CMedia_Images, not the one passed in. Its properties start as copies of the
    ''' incoming values and are then overwritten with local file paths wherever a URL maps to a file
    ''' name. If neither the download setting nor image refresh is on, the fresh object is returned
    ''' with nothing copied.
    ''' </summary>
    Public Function DownloadImages(images As CMedia_Images, Folder As String, ImageType As eImage_Type, ImageDownloader As cImageDownloader, Optional isSeason As Boolean = False, Optional MovieVideoFormat As String = "") As CMedia_Images

        Dim tmp As New CMedia_Images

        If mSettings.Setting.Download_Images Or Main.doRefresh.Images Then

            ' The nested loop pairs properties by name. URLs that get no file name below therefore
            ' keep their original value in the result.
            For Each Image_Original In images.GetType.GetProperties
                For Each Image_tmp In tmp.GetType.GetProperties
                    If Image_tmp.Name = Image_Original.Name Then
                        Image_tmp.SetValue(tmp, ToStringNull(Image_Original.GetValue(images, Nothing)))
                        Exit For
                    End If
                Next
            Next

            ' Downloading Images
            Dim DownloadStatus As Boolean = False
            ' Second pass over the same properties. Empty values are skipped, so URLs blanked by
            ' ClearFanart produce no file.
            For Each Image_Original In images.GetType.GetProperties
                Dim Image_Original_URL As String = ToStringNull(Image_Original.GetValue(images, Nothing))
                If Not Image_Original_URL = "" Then

                    ' Default name is the lowercased property name plus the URL's extension:
                    ' Fanart with a ".jpg" URL gives "fanart.jpg". The default survives only when
                    ' the type-specific mapping has no case for the property. Audio maps only
                    ' thumb, so AlbumCover becomes "albumcover.jpg".
                    Dim fName As String = Image_Original.Name.ToLower & System.IO.Path.GetExtension(Image_Original_URL)

                    Select Case ImageType
                        Case eImage_Type.Movie
                            Select Case Image_Original.Name.ToLower
                                Case "banner" : fName = mSettings.Setting.Filenaming.Movie.Image_Banner
                                Case "poster" : fName = mSettings.Setting.Filenaming.Movie.Image_Poster
                                Case "fanart" : fName = mSettings.Setting.Filenaming.Movie.Image_Fanart
                                Case "thumb" : fName = mSettings.Setting.Filenaming.Movie.Image_Thumb
                                Case "clearlogo" : fName = mSettings.Setting.Filenaming.Movie.Image_ClearLogo
                                Case "clearart" : fName = mSettings.Setting.Filenaming.Movie.Image_ClearArt
                                Case "disc" : fName = mSettings.Setting.Filenaming.Movie.Image_Disc
                                Case "movieset_poster" : fName = mSettings.Setting.Filenaming.Movie.Image_MovieSetPoster
                                Case "movieset_fanart" : fName = mSettings.Setting.Filenaming.Movie.Image_MovieSetFanart
                                Case "movieset_thumb" : fName = mSettings.Setting.Filenaming.Movie.Image_MovieSetThumb
                                Case "movieset_banner" : fName = mSettings.Setting.Filenaming.Movie.Image_MovieSetBanner
                                Case "movieset_clearart" : fName = mSettings.Setting.Filenaming.Movie.Image_MovieSetClearArt
                                Case "movieset_clearlogo" : fName = mSettings.Setting.Filenaming.Movie.Image_MovieSetClearLogo
                            End Select

                            ' {movie} and {set} are filled through CheckFileFolder. If a value is
                            ' Nothing, the placeholder text is left in the name.
                            If Not ImageDownloader.Movie_Filmname Is Nothing Then fName = fName.Replace("{movie}", CheckFileFolder(ImageDownloader.Movie_Filmname))
                            If Not ImageDownloader.Movie_Filmreihe Is Nothing Then fName = fName.Replace("{set}", CheckFileFolder(ImageDownloader.Movie_Filmreihe))

                        Case eImage_Type.Shows
                            Select Case Image_Original.Name.ToLower
                                ' IIf evaluates both settings and returns Object, hence ToString.
                                ' isSeason switches only banner and poster to their season
                                ' patterns.
                                Case "banner" : fName = IIf(isSeason, mSettings.Setting.Filenaming.TVShow.Image_Season_Banner, mSettings.Setting.Filenaming.TVShow.Image_Banner).ToString
                                Case "poster" : fName = IIf(isSeason, mSettings.Setting.Filenaming.TVShow.Image_Season_Poster, mSettings.Setting.Filenaming.TVShow.Image_Poster).ToString
                                Case "fanart" : fName = mSettings.Setting.Filenaming.TVShow.Image_Fanart
                                Case "thumb" : fName = mSettings.Setting.Filenaming.TVShow.Image_Episode
                                Case "clearlogo" : fName = mSettings.Setting.Filenaming.TVShow.Image_ClearLogo
                                Case "clearart" : fName = mSettings.Setting.Filenaming.TVShow.Image_ClearArt
                            End Select
                            ' {episodefile} and {episode} both take Show_Episodenname as it is.
                            fName = fName.Replace("{episodefile}", ImageDownloader.Show_Episodenname)
                            fName = fName.Replace("{episode}", ImageDownloader.Show_Episodenname)
                            ' Show_Staffel "00" becomes "-specials", so a pattern
                            ' "season{season}-poster.jpg" gives "season-specials-poster.jpg". Any
                            ' other value, such as "03", is inserted unchanged.
                            fName = fName.Replace("{season}", IIf(Not ImageDownloader.Show_Staffel = "00", ImageDownloader.Show_Staffel, "-specials").ToString)

                        Case eImage_Type.Audio
                            Select Case Image_Original.Name.ToLower
                                Case "thumb" : fName = mSettings.Setting.Filenaming.Music.Image_ArtistThumb
                            End Select
                    End Select

                    ' A mapped setting that is empty skips the property, so the result keeps the
                    ' URL copied earlier.
                    If Not fName = "" Then

                        ' One setting can name several targets separated by "|". Each target gets
                        ' its own download, and the property ends up holding the last path.
                        For Each sFileName As String In fName.Split("|"c)

                            Dim ImageFile As String

                            ' A name starting with two separators (UNC) or containing both a
                            ' volume separator and a directory separator is treated as absolute.
                            ' "D:\Art\poster.jpg" is used as is, while "poster.jpg" becomes
                            ' Folder\poster.jpg.
                            If sFileName.StartsWith(System.IO.Path.DirectorySeparatorChar & System.IO.Path.DirectorySeparatorChar) Or (sFileName.Contains(System.IO.Path.VolumeSeparatorChar) AndAlso sFileName.Contains(System.IO.Path.DirectorySeparatorChar)) Then
                                ImageFile = sFileName
                                ' Absolute targets may point outside Folder, so their directory is
                                ' created first.
                                Directory.CreateDirectory(System.IO.Path.GetDirectoryName(ImageFile))
                            Else
                                ImageFile = IO.Path.Combine(Folder, CheckFileFolder(sFileName))
                            End If

                            ' Existing files are left alone: no download, resize, overlay or
                            ' optimize. On refresh, DownloadImage replaces one only by a valid
                            ' download.
                            If Main.doRefresh.Images OrElse Not IO.File.Exists(ImageFile) Then

                                If DownloadStatus = False Then
                                    Main.Stat.ToDo = "IMAGES"
                                    Status("Downloading images...", True)
                                    DownloadStatus = True
                                End If

                                ' During a refresh, DownloadImage writes to ImageFile plus ".new"
                                ' and moves the result onto ImageFile.
                                Dim Downloaded As Boolean = DownloadImage(Image_Original_URL, ImageFile)

                                ' DownloadImage removes invalid downloads, so post-processing runs
                                ' only on a file that was just saved.
                                If Downloaded Then


                                    ' Thumb and poster skip the Resize check here, but ImageResize
                                    ' checks it itself. In effect all three branches obey that
                                    ' setting; they differ only in target size.
                                    Select Case Image_Original.Name.ToLower
                                        Case "thumb"
                                            ImageResize(ImageFile, mSettings.Setting.Image.Resize_Thumb)
                                        Case "poster"
                                            ImageResize(ImageFile, mSettings.Setting.Image.Resize_Poster)
                                        Case Else
                                            If mSettings.Setting.Image.Resize Then ImageResize(ImageFile, mSettings.Setting.Image.Resize_Backdrop)
                                    End Select

                                    ' Overlays touch only posters: movie posters get
                                    ' MovieVideoFormat, plus set posters and show or season
                                    ' posters. The result is saved as JPEG over the same path
                                    ' whatever its extension.
                                    If mSettings.Setting.Image.SetOverlay Then
                                        Select Case ImageType
                                            Case eImage_Type.Movie
                                                Select Case Image_Original.Name.ToLower
                                                    Case "poster"
                                                        Status("   set overlay: movie, " & MovieVideoFormat, True)
                                                        Overlays.SetOverlay_Image(ImageFile, Overlays.ImageType.Movie, MovieVideoFormat).Save(ImageFile, ImageFormat.Jpeg)
                                                    Case "movieset_poster"
                                                        Status("   set overlay: collection", True)
                                                        Overlays.SetOverlay_Image(ImageFile, Overlays.ImageType.Collection).Save(ImageFile, ImageFormat.Jpeg)
                                                End Select

                                            Case eImage_Type.Shows
                                                Select Case Image_Original.Name.ToLower
                                                    Case "poster"
                                                        If isSeason Then
                                                            ' CInt turns a value like "03" into 3, and throws on
                                                            ' a value that isn't numeric.
                                                            Status("   set overlay: season " & CInt(ImageDownloader.Show_Staffel), True)
                                                            Overlays.SetOverlay_Image(ImageFile, Overlays.ImageType.Season, "", CInt(ImageDownloader.Show_Staffel)).Save(ImageFile, ImageFormat.Jpeg)
                                                        Else
                                                            Status("   set overlay: tv-show", True)
                                                            Overlays.SetOverlay_Image(ImageFile, Overlays.ImageType.Show).Save(ImageFile, ImageFormat.Jpeg)
                                                        End If
                                                End Select
                                        End Select
                                    End If

                                    ' Runs last so the external tool works on the bytes after
                                    ' resize and overlay.
                                    OptimizeImage(ImageFile)

                                End If
                            End If
                            ' The path is recorded whether the download succeeded, failed or was
                            ' skipped because the file existed.
                            Image_Original.SetValue(tmp, ImageFile)
                        Next
                    End If
                End If
            Next
        End If

        Return tmp
    End Function

    ''' <summary>
    ''' Runs optipng for ".png" and jpegoptim for ".jpg"/".jpeg", with ResizeQuality as jpegoptim's
    ''' maximum quality, and waits for it to finish. Other extensions leave FileName empty, so the
    ''' existence check fails and nothing runs.
    ''' </summary>
    Private Sub OptimizeImage(ImageFile As String)

        Using ImageOptim As New Process
            Dim Quality As String = ""
            With ImageOptim.StartInfo
                Select Case System.IO.Path.GetExtension(ImageFile).ToLower
                    Case ".png"
                        .FileName = "optipng.exe"
                        .Arguments = """" & ImageFile & """"
                    Case ".jpg", ".jpeg"
                        .FileName = "jpegoptim.exe"
                        .Arguments = "-m " & mSettings.Setting.Image.ResizeQuality & " """ & ImageFile & """"
                        Quality = " (quality: " & mSettings.Setting.Image.ResizeQuality.ToString & "%)"
                End Select

                ' The tool name is relative, so File.Exists looks in the current working
                ' directory.
                If File.Exists(ImageOptim.StartInfo.FileName) Then
                    Dim fileInfo = New IO.FileInfo(ImageFile)
                    ' fileInfo.Length is read here, before the tool runs. The later subtraction
                    ' from a fresh FileInfo therefore gives the bytes saved.
                    Status("   optimize image (" & GetBytes(fileInfo.Length) & ") with " & System.IO.Path.GetFileNameWithoutExtension(.FileName).ToUpper & Quality, True)
                    .CreateNoWindow = True
                    .WindowStyle = ProcessWindowStyle.Hidden
                    ImageOptim.Start()
                    ImageOptim.WaitForExit()
                    Dim fileInfo2 = New IO.FileInfo(ImageFile)
                    Status("    saved: " & GetBytes(fileInfo.Length - fileInfo2.Length), True)
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' With image refresh on, downloads go to a ".new" file first. An existing ".new" file skips
    ''' the download. True when a valid image was saved.
    ''' </summary>
    Private Function DownloadImage(URL As String, ImageFile As String) As Boolean

        ' download: will be named xxx.jpg.new 
        ' old: will be deleted
        ' new: will replace old

        If Main.doRefresh.Images Then ImageFile &= ".new"

        If Not IO.File.Exists(ImageFile) Then
            URL = LastURL & URL.Substring(URL.IndexOf(":") + 1)
            Status("  Downloading: " & System.IO.Path.GetFileNameWithoutExtension(ImageFile), True)
            WriteLog(1, Logging.cProtocol.eLogType.INFO, "", "   " & URL)
            ' Failed ends up True when the transfer failed or the file is not a readable image,
            ' so True here means a retry is needed.
            Dim Failed As Boolean = Download(URL, ImageFile) = False

            If Not Failed Then Failed = isImage(ImageFile) = False
            ' Only one retry is made, using the other scheme. LastURL is flipped as well, so later
            ' downloads start with the scheme just tried.
            If Failed Then
                'Download failed: try other http/https
                Select Case LastURL
                    Case "http:"
                        LastURL = "https:"
                        URL = URL.Replace("http:", "https:")
                        WriteLog(1, Logging.cProtocol.eLogType.INFO, "", "   " & URL)
                        Status("    Try again with https", True)
                    Case "https:"
                        LastURL = "http:"
                        URL = URL.Replace("https:", "http:")
                        WriteLog(1, Logging.cProtocol.eLogType.INFO, "", "   " & URL)
                        Status("    Try again with http", True)
                End Select

                Download(URL, ImageFile)
                ' File.Delete does not throw on a missing file. After this step only a readable
                ' image remains for Saved.
                If isImage(ImageFile) = False Then System.IO.File.Delete(ImageFile) ' picture invalid
            End If
            ' Checked before the move, so during a refresh this tests the ".new" path.
            Dim Saved As Boolean = System.IO.File.Exists(ImageFile)

            If Main.doRefresh.Images Then
                ' delete old file if exists
                If System.IO.File.Exists(ImageFile) AndAlso System.IO.File.Exists(IO.Path.ChangeExtension(ImageFile, Nothing)) Then System.IO.File.Delete(IO.Path.ChangeExtension(ImageFile, Nothing))
                If System.IO.File.Exists(ImageFile) Then System.IO.File.Move(ImageFile, IO.Path.ChangeExtension(ImageFile, Nothing))
            End If
            Return Saved
        End If
        Return False
    End Function

    ''' <summary>
    ''' Tests readability by decoding the file with GDI+. Any exception, including a missing file,
    ''' gives False.
    ''' </summary>
    Private Function isImage(ImageFile As String) As Boolean
        Try
            ' Both the stream and the image are disposed at once, so the file stays free for the
            ' delete or move that follows.
            Using fs As Stream = File.OpenRead(ImageFile), img As Image = Image.FromStream(fs)
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replaces the file in place with a downscaled copy when Resize is on and the image exceeds
    ''' Resolution. JPEG is saved at ResizeQuality, PNG with the PNG encoder, and any other
    ''' extension is left untouched.
    ''' </summary>
    Public Sub ImageResize(ImageFile As String, Resolution As Size)

        If mSettings.Setting.Image.Resize Then
            Dim newImage As Image = ResizeImage(ImageFile, Resolution)
            ' Nothing here means the image already fit or could not be loaded, so the file stays
            ' as it was.
            If newImage IsNot Nothing Then
                Select Case System.IO.Path.GetExtension(ImageFile).ToLower
                    Case ".jpg", ".jpeg"
                        SaveJpgWithCompressionSetting(newImage, ImageFile, mSettings.Setting.Image.ResizeQuality)
                    Case ".png"
                        newImage.Save(ImageFile, ImageFormat.Png)
                End Select
                newImage.Dispose()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Loads the file and hands it to the Image overload. A load failure is reported through Status
    ''' and returns Nothing.
    ''' </summary>
    Public Function ResizeImage(ImageFile As String, size As Size) As Image

        Dim result As Image = Nothing
        Dim img As Bitmap = Nothing
        Try
            ' read image, dispose leads to file not found??!
            img = DirectCast(LoadImage(ImageFile), Bitmap)
        Catch ex As Exception
            Status("Image incorrect - " & ex.Message, True)
        Finally
            ' resize image
            If img IsNot Nothing Then result = ResizeImage(img, size)
            ' Without a resize the loaded bitmap is not disposed by ResizeImage.
            If img IsNot Nothing AndAlso result Is Nothing Then img.Dispose()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Returns Nothing when the image fits in both dimensions. Otherwise returns a bicubic-scaled
    ''' copy with the source DPI and disposes img, so callers must not use img afterwards.
    ''' </summary>
    Public Function ResizeImage(img As Image, size As Size) As Image

        'disabled resize, if both image dimensions smaller than resize-dimensions
        If img.Height <= size.Height AndAlso img.Width <= size.Width Then Return Nothing

        'original
        Dim oBitmap As Bitmap = CType(img, Bitmap)
        ' Stays 1 only if neither ratio exceeds 1. For positive sizes the early return rules that
        ' out.
        Dim iDivisionFactor As Double = 1
        ' The larger ratio wins, so both sides fit and the aspect ratio is kept. E.g. 3000x1500
        ' into 1920x1080 gives ratios 1.389 and 1.5625, factor 1.5625, result 1920x960.
        Dim fFactorH As Double = oBitmap.Height / size.Height
        Dim fFactorW As Double = oBitmap.Width / size.Width
        If fFactorH > 1 Or fFactorW > 1 Then
            If fFactorW < fFactorH Then iDivisionFactor = fFactorH Else iDivisionFactor = fFactorW
        End If

        'resize
        Dim resizedBitmap As New Bitmap(CInt(oBitmap.Width / iDivisionFactor), CInt(oBitmap.Height / iDivisionFactor))
        resizedBitmap.SetResolution(oBitmap.HorizontalResolution, oBitmap.VerticalResolution)
        Dim g As Graphics = Graphics.FromImage(resizedBitmap)
        g.InterpolationMode = InterpolationMode.HighQualityBicubic
        g.DrawImage(oBitmap, New Rectangle(0, 0, CInt(oBitmap.Width / iDivisionFactor), CInt(oBitmap.Height / iDivisionFactor)), 0, 0, oBitmap.Width, oBitmap.Height, GraphicsUnit.Pixel)

        WriteLog(1, Logging.cProtocol.eLogType.INFO, "", "   Resize image from " & oBitmap.Size.ToString & " to " & resizedBitmap.Size.ToString)

        'return
        g.Dispose()
        ' oBitmap is the same object as img, so this disposes the caller's image.
        oBitmap.Dispose()
        Return resizedBitmap
    End Function

    ''' <summary>
    ''' Saves as JPEG with GDI+'s Quality parameter set to lCompression (0 to 100). Returns False
    ''' for a Nothing image or when Save throws.
    ''' </summary>
    Public Function SaveJpgWithCompressionSetting(image As Image, szFileName As String, lCompression As Long) As Boolean
        If image Is Nothing Then Return False

        Dim eps As New EncoderParameters(1)
        eps.Param(0) = New EncoderParameter(System.Drawing.Imaging.Encoder.Quality, lCompression)
        Dim ici As ImageCodecInfo = GetEncoderInfo("image/jpeg")

        Try
            image.Save(szFileName, ici, eps)
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Searches the installed GDI+ encoders for an exact MIME match; Find returns Nothing when none
    ''' matches.
    ''' </summary>
    Private Function GetEncoderInfo(mimeType As String) As ImageCodecInfo
        Return ImageCodecInfo.GetImageEncoders.ToList.Find(Function(x) x.MimeType = mimeType)
    End Function

#End Region 'Methods

#Region "Enumerations"

    ''' <summary>
    ''' Selects which file-naming settings and placeholder replacements DownloadImages applies.
    ''' </summary>
    Public Enum eImage_Type
        Movie
        Shows
        Audio
    End Enum

#End Region 'Enumerations

End Module

''' <summary>
''' Holds the values DownloadImages substitutes into name patterns, and Show_Staffel also numbers
''' season overlays. Properties start as empty strings rather than Nothing.
''' </summary>
Public Class cImageDownloader
    Public Property Movie_Filmreihe As String = ""
    Public Property Movie_Filmname As String = ""
    Public Property Show_Episodenname As String = ""
    Public Property Show_Staffel As String = ""
End Class
