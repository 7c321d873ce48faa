' Builds poster images with a coloured frame and a label band across the top. SetOverlay_Image
' loads a file with LoadImage, scales it with ResizeImage to cover the configured poster size, and
' centre-crops it with CropImage. It then shrinks and crops the picture again to make room for the
' frame and band. The frame brush, format logo and label text come from Setting.Image.Overlays,
' chosen by image type, video format and season number. All helpers draw through SetQuality for
' high-quality sampling, and CropImage and RoundCorners dispose the image passed to them, so
' callers must not reuse it.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Graphics
Imports System.Drawing.Imaging
Imports System.IO

Module Overlays
  Public Enum ImageType
    Movie = 0
    Collection = 1
    Show = 2
    Season = 3
  End Enum

  ''' <summary>
  ''' The layout comes from Padding and OverlayHeight: a 15 px border on the sides and bottom, and a
  ''' 75 px band (5 × 15) at the top. For a 400×600 poster, the picture is fitted into 370×570 and
  ''' cropped to 370×510. It is drawn at (15, 75), so it ends at y = 585 and leaves 15 px below.
  ''' </summary>
  Public Function SetOverlay_Image(ImageFile As String, Type As ImageType, Optional VideoFormat As String = "", Optional SeasonNumber As Integer = -1) As Image
    Dim Poster = New Bitmap(Setting.Image.Resize_Poster.Width, Setting.Image.Resize_Poster.Height)


    Dim Padding As Integer = 15
    Dim OverlayHeight As Integer = 5

    Using g As Graphics = FromImage(Poster)
      'Image
      Dim Bmp As Image = ResizeImage(LoadImage(ImageFile), Poster.Width, Poster.Height, True)
      Bmp = CropImage(Bmp, Poster.Width, Poster.Height)

      'Folder image includes a-little-border for ratio
      Bmp = CropImage(
        ResizeImage(Bmp, Poster.Width - 2 * Padding, Poster.Height - 2 * Padding),
        Poster.Width - 2 * Padding, Poster.Height - (1 + OverlayHeight) * Padding)

      ' New Overlay
      Dim Overlay As Brush = New SolidBrush(Color.Yellow)
      ' Movies get a logo but no text, while collections, shows and seasons get text but no logo.
      ' A movie format that matches no case keeps the yellow brush and gets no logo.
      Dim Text As String = ""
      Dim type_Image As Image = Nothing

      Select Case Type
        Case ImageType.Movie
          ' The format is lower-cased before matching, so "1080P" and "4K" also match. The empty
          ' default matches no case.
          Select Case VideoFormat.ToLower
            Case "480p"
              Overlay = Setting.Image.Overlays.Movie_480p
              type_Image = My.Resources.Type_DVD
            Case "720p"
              Overlay = Setting.Image.Overlays.Movie_720p
              type_Image = My.Resources.Type_BD
            Case "1080p"
              Overlay = Setting.Image.Overlays.Movie_1080p
              type_Image = My.Resources.Type_BD
            Case "4k"
              Overlay = Setting.Image.Overlays.Movie_4K
              type_Image = My.Resources.Type_4K
          End Select

        Case ImageType.Collection
          Overlay = Setting.Image.Overlays.Collection
          Text = Setting.Image.Overlays.Text.Collection
        Case ImageType.Show
          Overlay = Setting.Image.Overlays.TVShow_Show
          Text = Setting.Image.Overlays.Text.TVShow
        Case ImageType.Season
          Overlay = Setting.Image.Overlays.TVShow_Season
          ' Season 0 uses the specials text, and a positive number is put into the season format
          ' string. The default of -1 leaves Text empty, so no label is drawn.
          Select Case SeasonNumber
            Case 0
              Text = Setting.Image.Overlays.Text.Special
            Case Is > 0
              Text = String.Format(Setting.Image.Overlays.Text.Season, SeasonNumber)
          End Select
      End Select

      SetQuality(g, True)
      ' The brush fills the whole poster first. The picture drawn on top leaves only the border
      ' and the top band showing that colour.
      g.FillRectangle(Overlay, New Rectangle(0, 0, Poster.Width, Poster.Height))
      g.DrawImage(Bmp, Padding, OverlayHeight * Padding)


      ' The band starts transparent and is drawn over the poster last, so only the logo or text
      ' covers the coloured top strip.
      Dim TextOverlay As New Bitmap(Poster.Width, OverlayHeight * Padding)

      Using g_Overlay As Graphics = FromImage(TextOverlay)
        SetQuality(g_Overlay, True)

        If type_Image IsNot Nothing Then
          ' The logo keeps its aspect ratio, fits within the band width and 45 px of height (75 −
          ' 30), and is then centred in both directions.
          type_Image = ResizeImage(type_Image, TextOverlay.Width, TextOverlay.Height - 30)
          g_Overlay.DrawImage(type_Image, CInt((TextOverlay.Width - type_Image.Width) / 2), CInt((TextOverlay.Height - type_Image.Height) / 2))
        End If

        If Text <> "" Then
          Dim fnt As New Font("Segoe UI", 40, FontStyle.Bold)
          Dim aPath As New GraphicsPath()
          ' The size is converted from points to pixels with the poster's vertical DPI: 40 pt at
          ' 96 dpi gives about 53 px. The text is centred using the TextRenderer measurement, then
          ' filled white and outlined in black.
          aPath.AddString(
          Text, fnt.FontFamily, FontStyle.Bold, g.DpiY * fnt.Size / 72,
          New Point(CInt((TextOverlay.Width - MeasureString(Text, fnt).Width) / 2), CInt((TextOverlay.Height - MeasureString(Text, fnt).Height) / 2)),
          New StringFormat())
          g_Overlay.FillPath(New SolidBrush(Color.White), aPath)
          g_Overlay.DrawPath(Pens.Black, aPath)
        End If

      End Using

      g.DrawImage(TextOverlay, 0, 0)

    End Using
    Return Poster
  End Function


#Region "image"

  ''' <summary>
  ''' Math.Min gives a size that fits inside the target, and AlsoHigher switches to Math.Max when
  ''' that fit leaves a gap. Example: a 1000×1000 image into 400×600 has ratios 0.4 and 0.6, so it
  ''' becomes 400×400, or 600×600 with AlsoHigher. A ratio of exactly 1 returns the same object, so
  ''' a later CropImage disposes the caller's original.
  ''' </summary>
  Public Function ResizeImage(image As Image, width As Integer, height As Integer, Optional AlsoHigher As Boolean = False) As Bitmap
    Dim ratioX As Single
    Dim ratioY As Single
    Dim ratio As Single
    Dim newWidth As Integer
    Dim newHeight As Integer

    ratioX = CSng(width) / CSng(image.Width)
    ratioY = CSng(height) / CSng(image.Height)
    ratio = Math.Min(ratioY, ratioX)
    If AlsoHigher Then
      If CInt(image.Width * ratio) < width OrElse CInt(image.Height * ratio) < height Then
        ratio = Math.Max(ratioY, ratioX)
      End If
    End If


    If ratio = 1 Then
      Return image
    End If


    newWidth = CInt(image.Width * ratio)
    newHeight = CInt(image.Height * ratio)

    Dim destRect = New Rectangle(0, 0, newWidth, newHeight)
    Dim destImage = New Bitmap(newWidth, newHeight)

    Using g As Graphics = FromImage(destImage)
      SetQuality(g)

      Using wrapAttributes = New ImageAttributes()
        ' The flipped tiling wrap mode gives bicubic sampling mirrored pixels beyond the source
        ' edges, so the border pixels do not fade.
        wrapAttributes.SetWrapMode(WrapMode.TileFlipXY)
        g.DrawImage(image, destRect, 0, 0, image.Width, image.Height, GraphicsUnit.Pixel, wrapAttributes)
      End Using
    End Using

    Return destImage
  End Function


  ''' <summary>
  ''' The source is drawn centred on a canvas of the requested size. A larger source is cut evenly
  ''' on each side, for example 600 wide into 400 gives an x offset of −100. A smaller source leaves
  ''' transparent margins. The input image is disposed.
  ''' </summary>
  Public Function CropImage(bmp As Image, width As Integer, height As Integer) As Bitmap
    Dim NewBMP As New Bitmap(width, height)
    Using g As Graphics = FromImage(NewBMP)
      SetQuality(g)
      g.DrawImage(bmp, CInt((width - bmp.Width) / 2), CInt((height - bmp.Height) / 2))
    End Using
    bmp.Dispose()
    Return NewBMP
  End Function

  ''' <summary>
  ''' SourceCopy replaces the destination pixels, including alpha, which suits drawing onto a fresh
  ''' canvas. SourceOver blends, which is needed where layers are drawn over a filled background.
  ''' </summary>
  Private Sub SetQuality(ByRef g As Graphics, Optional useOpacity As Boolean = False)
    If useOpacity Then
      g.CompositingMode = System.Drawing.Drawing2D.CompositingMode.SourceOver
    Else
      g.CompositingMode = System.Drawing.Drawing2D.CompositingMode.SourceCopy
    End If
    g.CompositingQuality = System.Drawing.Drawing2D.CompositingQuality.HighQuality
    g.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
    g.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality
    g.PixelOffsetMode = System.Drawing.Drawing2D.PixelOffsetMode.HighQuality
  End Sub

  Public Function MeasureString(Text As String, fnt As Font) As SizeF
    Return TextRenderer.MeasureText(Text, fnt)
  End Function


  ''' <summary>
  ''' Radius is the size of each corner arc's bounding box. The texture brush tiles the source from
  ''' (0, 0), so the filled shape shows the image unshifted. The input image is disposed.
  ''' </summary>
  Private Function RoundCorners(bmp As Image, Radius As Integer, Optional Border As Boolean = True) As Bitmap
    Dim rounded As New Bitmap(bmp.Width, bmp.Height)
    Using g As Graphics = FromImage(rounded)
      SetQuality(g, True)
      Dim path As New GraphicsPath()
      path.AddArc(0, 0, Radius, Radius, 180, 90) '(0,0) to (10, 10) 180 to 270
      path.AddArc(0 + rounded.Width - Radius, 0, Radius, Radius, 270, 90) '(190,0) to (200, 10) 270 to 360
      path.AddArc(0 + rounded.Width - Radius, rounded.Height - Radius, Radius, Radius, 0, 90) '(190,190) to (200, 200) 0 to 90
      path.AddArc(0, rounded.Height - Radius, Radius, Radius, 90, 90) '(0,190) to (10, 200) 90 to 180
      g.FillPath(New TextureBrush(bmp), path)
      If Border = True Then
        path.AddLine(0, CInt(Radius / 2), 0, rounded.Height - Radius)
        g.DrawPath(New Pen(Color.WhiteSmoke, 4), path)
      End If
    End Using
    bmp.Dispose()
    Return rounded
  End Function

  ''' <summary>
  ''' Matrix33 scales only the alpha channel, and the rest of the matrix stays identity. A value of
  ''' 0.5 halves every pixel's alpha and leaves the colours unchanged.
  ''' </summary>
  Public Function ChangeOpacity(img As Image, opacityvalue As Single) As Bitmap
    Dim bmp As New System.Drawing.Bitmap(img.Width, img.Height) ' Determining Width and Height of Source Image
    Using gfx = Graphics.FromImage(bmp)
      Dim matrix As New System.Drawing.Imaging.ColorMatrix()
      matrix.Matrix33 = opacityvalue
      Dim imgAttribute As New System.Drawing.Imaging.ImageAttributes()
      imgAttribute.SetColorMatrix(matrix, ColorMatrixFlag.[Default], ColorAdjustType.Bitmap)
      gfx.DrawImage(img, New Rectangle(0, 0, bmp.Width, bmp.Height), 0, 0, img.Width, img.Height, GraphicsUnit.Pixel, imgAttribute)
      gfx.Dispose()
    End Using
    Return bmp
  End Function

  ''' <summary>
  ''' Loads an image file through a memory copy, which stays open for the image's lifetime as
  ''' GDI+ needs.
  ''' </summary>
  ''' <param name="Filename">The filename.</param>
  ''' <returns></returns>
  Public Function LoadImage(Filename As String) As Image
    Using fs = New FileStream(Filename, FileMode.Open, FileAccess.Read)
      ' The file stream closes when the Using block ends, so the file is not locked. The seek is
      ' needed because CopyTo leaves the position at the end.
      Dim ms = New MemoryStream()
      fs.CopyTo(ms)
      ms.Seek(0, SeekOrigin.Begin)
      Return Bitmap.FromStream(ms)
    End Using
  End Function
#End Region
End Module
