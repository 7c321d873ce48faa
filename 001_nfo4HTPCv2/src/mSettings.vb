' Keeps the program's settings in the shared Setting object and saves them as indented JSON at
' _File.Settings. Settings_Read first writes the defaults when the file is missing, then
' deserializes the file and normalizes the values. It then writes the normalized result back, so
' the file always matches what was loaded.
Imports System.IO
Imports Newtonsoft.Json

Module mSettings


  Public Property Setting As New Settings

#Region "Read"
  Sub Settings_Read()
    If Not File.Exists(_File.Settings) Then
      Settings_Write()
    End If

    Dim Json As String = File.ReadAllText(_File.Settings)
    Setting = JsonConvert.DeserializeObject(Of Settings)(Json)

    ' Translation
    If Setting.Language_ThreeLetter = "" Then
      Setting.Language_ThreeLetter = TranslateLanguageCode(Setting.Language)
    End If

    With Setting
      ' TVShows
      .TVShow.Available_Grabber =
        New String() {"TVDB", "TMDB"}
      ' The stored grabber is compared in upper case against the fixed list, and any unknown value
      ' falls back to TVDB. A valid value such as "tmdb" passes but keeps its original case.
      If Not (.TVShow.Available_Grabber.Contains(.TVShow.Default_Grabber.ToUpper)) Then
        .TVShow.Default_Grabber = ""
      End If
      If .TVShow.Default_Grabber = "" Then
        .TVShow.Default_Grabber = "TVDB"
      End If

      ' All lowercase
      .Language_ThreeLetter = .Language_ThreeLetter.ToLower
      .Language = .Language.ToLower

      ' only lowercase entries
      .FileExtensions = .FileExtensions.Select(Function(a) a.ToLower).Distinct.ToArray
      .FolderIgnore = .FolderIgnore.Select(Function(a) a.ToLower).Distinct.ToArray
      .FileIgnoreStrings = .FileIgnoreStrings.Distinct.ToArray

      ' A sample rule is added only when rating overwrite is on and no rules exist. This gives the
      ' user an editable example in the saved file.
      If .Rating.OverwriteRating AndAlso .Rating.Ratings.Count = 0 Then
        .Rating.Ratings.Add(
        New Settings.cEinstellungen_Rating.cRating With
        {
        .SetRating = "new",
        .ContainsRating = New String() {"old", "*-old", "* old"}
        })
      End If
    End With
    Settings_Write()
  End Sub
#End Region

#Region "Write"
  Public Sub Settings_Write()
    File.WriteAllText(_File.Settings, JsonConvert.SerializeObject(Setting, Formatting.Indented))
  End Sub
#End Region

#Region "Functions"
  Public Function TranslateLanguageCode(TwoLetter As String) As String
    Dim Culture As Globalization.CultureInfo
    For Each Culture In Globalization.CultureInfo.GetCultures(Globalization.CultureTypes.AllCultures)
      ' User-defined custom cultures are skipped, and the first culture whose two-letter code
      ' matches wins, for example "en" gives "eng". An unknown code is returned unchanged.
      If (Culture.CultureTypes And Globalization.CultureTypes.UserCustomCulture) <> Globalization.CultureTypes.UserCustomCulture Then
        If Culture.TwoLetterISOLanguageName.ToLower = TwoLetter.ToLower Then
          Return Culture.ThreeLetterISOLanguageName
        End If
      End If
    Next
    Return TwoLetter
  End Function

#End Region

End Module
