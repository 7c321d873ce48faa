' Builds NFO metadata XML for movies, TV shows and episodes from a CVideo, saves it to disk, and
' later post-processes the saved files. CreateNFO fills the document through AddElement calls:
' first the fields for the chosen type, then the fields shared by all types. SaveNFO writes the
' document and records every path outside the temp folder in LoReplaceNFO. ReplaceNFO then
' rewrites those recorded files, so it has to run after the last SaveNFO call. Nothing in this
' module clears the shared list.
Imports System.IO
Imports System.Xml
Module NFO
	Public Enum ENFO_Type
		movie = 1
		tvshow = 2
		episodedetails = 3
		artist = 4
		album = 5
	End Enum

	''' <summary>
	''' Paths can repeat when a file is saved more than once; ReplaceNFO removes the duplicates with
	''' Distinct.
	''' </summary>
	Property LoReplaceNFO As New List(Of String)

	Public Sub SaveNFO(File As String, xmlDoc As XmlDocument)
		' Files under the temp folder are not recorded, so they keep their escaped ampersands.
		If Not File.StartsWith(Path.GetTempPath) Then
			LoReplaceNFO.Add(File)
		End If
		xmlDoc.Save(File)
	End Sub

	Public Sub ReplaceNFO()
		For Each TMPReplace In LoReplaceNFO.Distinct.ToList
			If IO.File.Exists(TMPReplace) Then
				' Reads the whole file and replaces each "&amp;" with "&", so "Tom &amp; Jerry"
				' becomes "Tom & Jerry". Files removed since saving are skipped by the Exists
				' check.
				IO.File.WriteAllText(TMPReplace, IO.File.ReadAllText(TMPReplace).Replace("&amp;", "&"))
			End If
		Next
	End Sub

	''' <summary>
	''' Append = True leaves out the XML declaration and the header comment. A missing DateCreated
	''' falls back to Now.
	''' </summary>
	Public Function CreateNFO(Video As CVideo, Typ As ENFO_Type, Optional Season As CVideo_Season = Nothing, Optional Episode As CVideo_Season_Episode = Nothing, Optional Append As Boolean = False, Optional DateCreated As Date? = Nothing) As XmlDocument
		Dim xmlDoc = New XmlDocument
		If Not Append Then
			Dim declaration = xmlDoc.CreateXmlDeclaration("1.0", "UTF-8", "yes")
			If IsNothing(DateCreated) Then DateCreated = Now
			If Not IsDate(DateCreated) Then DateCreated = Now
			Dim comment As XmlComment
			Try
				comment = xmlDoc.CreateComment(String.Format("created on {0} - {1} v{2}", CType(DateCreated, Date).ToString("yyyy-MM-dd HH:mm:ss"), My.Application.Info.Title, GetVersion(True)))
			Catch ex As Exception
				' Fallback header that uses the current time if building the first one throws.
				comment = xmlDoc.CreateComment(String.Format("created on {0} - {1} v{2}", Now.ToString("yyyy-MM-dd HH:mm:ss"), My.Application.Info.Title, GetVersion(True)))
			End Try
			' The root does not exist yet, so DocumentElement is Nothing and InsertBefore appends.
			' The declaration and then the comment therefore end up ahead of the root added below.
			xmlDoc.InsertBefore(declaration, xmlDoc.DocumentElement)
			xmlDoc.InsertBefore(comment, xmlDoc.DocumentElement)
		End If
		' The root element is named after the enum member, e.g. ENFO_Type.tvshow gives <tvshow>.
		Dim Root = xmlDoc.CreateElement(Typ.ToString)
		xmlDoc.AppendChild(Root)

		Dim Genre As String = ""
		Select Case Typ
			Case ENFO_Type.movie
				AddElement(xmlDoc, "Title", Video.Name)
				AddElement(xmlDoc, "SortTitle", Video.SortTitle)
				AddElement(xmlDoc, "originaltitle", Video.OriginalName)
				AddElement(xmlDoc, "Plot", Video.Plot, True)
				AddElement(xmlDoc, "Premiered", Video.Aired)
				AddElement(xmlDoc, "Aired", Video.Aired)
				' Overwrites Video.Studio with the production companies joined by "|". The Studio
				' loop further down splits them back into one element each.
				Video.Studio = Join(Video.ProductionCompanies.ToArray, "|")
			Case ENFO_Type.tvshow
				AddElement(xmlDoc, "Title", Video.Name & " " & Video.ExtraInfo)
				AddElement(xmlDoc, "SortTitle", Video.Name)
				AddElement(xmlDoc, "Plot", Video.Plot, True)
				AddElement(xmlDoc, "Premiered", Video.Aired)
			' This branch dereferences Season and Episode, so both must be passed for
			' episodedetails.
			Case ENFO_Type.episodedetails
				AddElement(xmlDoc, "Title", Episode.EpisodeName & " " & Video.ExtraInfo)
				AddElement(xmlDoc, "ShowTitle", Video.Name)
				AddElement(xmlDoc, "Plot", Episode.Plot, True)
				AddElement(xmlDoc, "Aired", Episode.Aired)
				AddElement(xmlDoc, "Season", Season.SeasonNumber.ToString)
				AddElement(xmlDoc, "Episode", Episode.EpisodeNumber.ToString)
				AddElement(xmlDoc, "DVD_Season", Episode.DVD_Season)
				AddElement(xmlDoc, "DVD_Episode", Episode.DVD_Episode)
				AddElement(xmlDoc, "Thumb", Episode.Images.Thumb)
				If IsDate(Episode.Aired) Then
					' Changes the caller's Video.Year, so the Year element written below shows the
					' episode's air year.
					Video.Year = CDate(Episode.Aired).Year.ToString
				End If
		End Select

		' Without use_uniqueID, set is plain text. With it, the dictionary form of AddElement
		' receives name and overview. An AddMovieSet argument adds a second set element in either
		' mode.
		If Not mSettings.Setting.use_uniqueID Then
			AddElement(xmlDoc, "set", Video.Collection)
			If Arguments.AddMovieSet <> "" Then AddElement(xmlDoc, "set", Arguments.AddMovieSet)
		Else
			Dim set_dictionary As New Dictionary(Of String, String) From {
				{"name", Video.Collection},
				{"overview", Video.Collection_Plot}
			}
			AddElement(xmlDoc, "set", set_dictionary)
			If Arguments.AddMovieSet <> "" Then
				' The same dictionary is reused, so the extra set carries only a name and no
				' overview.
				set_dictionary.Clear()
				set_dictionary.Add("name", Arguments.AddMovieSet)
				AddElement(xmlDoc, "set", set_dictionary)
			End If
		End If
		If Video.Collection_ID <> 0 Then AddElement(xmlDoc, "collectionnumber", Video.Collection_ID.ToString)
		AddElement(xmlDoc, "Tagline", Video.Tagline)
		AddElement(xmlDoc, "Year", Video.Year)
		' Always written with one decimal place, e.g. 7 becomes "7.0".
		AddElement(xmlDoc, "Rating", Video.Rating.ToString("0.0"))
		If Not IsNothing(Video.Credits.Crew) Then
			For Each Regisseur In Video.Credits.Crew.FindAll(Function(a) a.Job.ToLower = "director")
				AddElement(xmlDoc, "director", Regisseur.Name)
			Next
		End If
		AddElement(xmlDoc, "Votes", Video.Votes.ToString)
		' IDs that are Nothing or empty are skipped. Provider "imdb" produces <imdbid> in the
		' plain form and <uniqueid type="imdb"> otherwise; only the attribute form lowercases the
		' provider.
		For Each UniqueID In Video.IDs.FindAll(Function(a) a.ID IsNot Nothing AndAlso a.ID <> "")
			If Not mSettings.Setting.use_uniqueID Then
				AddElement(xmlDoc, UniqueID.Provider & "id", UniqueID.ID)
			Else
				AddElement(xmlDoc, "uniqueid", UniqueID.ID).SetAttribute("type", UniqueID.Provider.ToLower)
			End If
		Next

		AddElement(xmlDoc, "MPAA", SetCertification(Video.Certification))

		If Video.MediaInfo.Runtime > 0 Then
			AddElement(xmlDoc, "runtime", Video.MediaInfo.Runtime.ToString)
		End If
		Dim Languages As String = ""
		For Each AudioStream In Video.MediaInfo.Audio
			' Each language gets a leading "|", and Substring(1) strips the first one: "de" and
			' "en" give "|de|en", then "de|en".
			Languages = Languages & "|" & AudioStream.Language
		Next
		If Languages <> "" Then AddElement(xmlDoc, "language", Languages.Substring(1))

		AddElement(xmlDoc, "Status", Video.Status)

		If Not Video.Genres Is Nothing Then
			For Each Genre In Video.Genres
				AddElement(xmlDoc, "Genre", Genre)
			Next
		End If
		If Not Video.Studio Is Nothing Then
			For Each Studio In Video.Studio.Split("|"c)
				AddElement(xmlDoc, "Studio", Studio)
			Next
		End If
		If Not Video.ProductionCountries Is Nothing Then
			For Each country In Video.ProductionCountries
				AddElement(xmlDoc, "country", country)
			Next
		End If

		If Not IsNothing(Video.Credits.Cast) AndAlso Video.Credits.Cast.Count > 0 Then
			For Each item In Video.Credits.Cast
				Dim _Info As New Dictionary(Of String, String)
				' Empty fields are left out of the dictionary, so those child values are not
				' passed to AddElement.
				If item.Name <> "" Then _Info.Add("name", item.Name)
				If item.Character <> "" Then _Info.Add("role", item.Character)
				If item.Thumb <> "" Then _Info.Add("thumb", item.Thumb)
				AddElement(xmlDoc, "actor", _Info)
			Next
		End If
		If Not IsNothing(Video.Credits.Crew) AndAlso Video.Credits.Crew.Count > 0 Then
			For Each item In Video.Credits.Crew
				Dim _Info As New Dictionary(Of String, String)
				If item.Name <> "" Then _Info.Add("name", item.Name)
				If item.Job <> "" Then _Info.Add("job", item.Job)
				If item.Thumb <> "" Then _Info.Add("thumb", item.Thumb)
				AddElement(xmlDoc, "Crew", _Info)
			Next
		End If
		Return xmlDoc
	End Function

	''' <summary>
	''' Returns the input unchanged unless overwriting is enabled and rules exist. Rules are checked
	''' in order and the first match wins. A pattern starting with "*" is a case-insensitive suffix
	''' match, so "*12" matches "FSK 12"; any other pattern must equal the certification, ignoring
	''' case.
	''' </summary>
	Private Function SetCertification(ByVal Certification As String) As String
		If Certification Is Nothing Then Certification = ""

		If mSettings.Setting.Rating.OverwriteRating = False Then Return Certification
		If mSettings.Setting.Rating.Ratings.Count = 0 Then Return Certification

		For Each Config_Rating In mSettings.Setting.Rating.Ratings
			If Config_Rating.SetRating = Certification Then Return Config_Rating.SetRating
			For Each Found In Config_Rating.ContainsRating
				If Found.StartsWith("*") Then
					If Certification.ToLower.EndsWith(Found.Substring(1).ToLower) Then
						Return Config_Rating.SetRating
					End If
				Else
					If Certification.ToLower = Found.ToLower Then
						Return Config_Rating.SetRating
					End If
				End If
			Next
		Next
		Return Certification
	End Function

End Module
