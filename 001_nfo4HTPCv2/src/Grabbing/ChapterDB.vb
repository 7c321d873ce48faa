' Looks up chapter sets for a title on the ChapterDB server and turns one of them into chapter
' text. GrabChapters builds a search URL, downloads the XML through GetXml, and maps each
' chapterInfo element to a ChapterSet that holds Chapter entries. GenerateChapter then renders one
' chosen set as numbered CHAPTERnn lines. A failed download and unparsable XML both end in an
' empty list, but well-formed XML with no chapterInfo elements returns Nothing, so callers must
' handle both.
Imports System.Collections.Generic
Imports System.Web
Imports System.Xml

Namespace Grabbing
Class ChapterDB
    Public Function GrabChapters(ByVal searchString As String) As List(Of ChapterSet)
        Dim returnVar = New List(Of ChapterSet)

        Dim url = String.Format("{0}/chapters/search?title={1}&chapterCount=0", Setting.Server.ChapterDB, HttpUtility.UrlEncode(searchString))

        ' GetXml returns "" on any download error, and LoadXml then throws on that empty text, so
        ' the catch below turns a network failure into an empty list.
        Dim xmlAsString = GetXml(url)

        Dim xmlDoc = New XmlDocument()
        Try
            xmlDoc.LoadXml(xmlAsString)
        Catch ex As Exception
            Return returnVar
        End Try

        Dim chapterSets = xmlDoc.GetElementsByTagName("chapterInfo")
        If chapterSets.Count = 0 Then
            Return Nothing
        End If

        For Each chapterSet As XmlNode In chapterSets
            Dim CurrentChapterSet = New ChapterSet
            Dim chapterSetDoc = New XmlDocument
            ' Each set is parsed again into its own document, so the tag searches below only see
            ' that set's elements and not those of every set in the reply.
            chapterSetDoc.LoadXml(chapterSet.OuterXml)

            ' Each of these elements is expected to be present. If one is missing, the indexer
            ' yields Nothing and InnerText throws, and nothing in this method catches that.
            CurrentChapterSet.Name = chapterSetDoc.GetElementsByTagName("title")(0).InnerText
            ' The text is converted implicitly to the Integer ID, so a non-numeric value throws
            ' here.
            CurrentChapterSet.ChapterSetID = chapterSetDoc.GetElementsByTagName("chapterSetId")(0).InnerText
            CurrentChapterSet.Duration = chapterSetDoc.GetElementsByTagName("duration")(0).InnerText
            CurrentChapterSet.Hash = chapterSetDoc.GetElementsByTagName("hash")(0).InnerText
            CurrentChapterSet.Type = chapterSetDoc.GetElementsByTagName("type")(0).InnerText

            For Each chapter As XmlNode In chapterSetDoc.GetElementsByTagName("chapter")
                Dim currentChapter = New Chapter
                currentChapter.Name = chapter.Attributes("name").Value
                ' The time attribute goes through TimeSpan.Parse, so "00:05:30.500" becomes 5
                ' minutes 30.5 seconds, and text it cannot parse throws.
                currentChapter.Time = TimeSpan.Parse(chapter.Attributes("time").Value)

                CurrentChapterSet.Chapters.Add(currentChapter)
            Next

            returnVar.Add(CurrentChapterSet)

        Next

        Return returnVar
    End Function

    Private Function GetXml(ByVal url As String) As String
        Using client = New Net.WebClient()
            client.Headers("ApiKey") = "YOUR_CHAPTERDB_API_KEY"
            Try
                Return client.DownloadString(url)
            Catch ex As Exception
                Return ""
            End Try
        End Using

    End Function

    Public Function GenerateChapter(Chapter As ChapterSet) As String
        Dim FinalString As String = ""
        For I As Integer = 0 To Chapter.Chapters.Count - 1
            Dim CT As TimeSpan = Chapter.Chapters(I).Time

            ' Numbering starts at 01, and only the Hours part of the TimeSpan is written, so a
            ' time of a day or more loses its days. Example: a first chapter at 1:02:03.045 named
            ' "Intro" gives "CHAPTER01=01:02:03.045" and then "CHAPTER01NAME=Intro".
            FinalString &= "CHAPTER" & (I + 1).ToString("00") & "=" & String.Format("{0:D2}:{1:D2}:{2:D2}.{3:D3}", CT.Hours, CT.Minutes, CT.Seconds, CT.Milliseconds) & vbNewLine
            FinalString &= "CHAPTER" & (I + 1).ToString("00") & "NAME=" & Chapter.Chapters(I).Name & vbNewLine
        Next
        Return FinalString
    End Function
End Class

Class ChapterSet
    Property Name As String
    ''' <summary>Chapters that are in this chapter set</summary>
    Property Chapters As New List(Of Chapter)

    ''' <summary>Amount of people that confirm this set is correct</summary>
    Property Confirmations As Integer
    ''' <summary>Unspecified values in XML, likely to be DVD/Bluray'</summary>
    Property Type As String
    ''' <summary>Length of the video in hours:minutes:seconds.fff format</summary>
    Property Duration As String
    ''' <summary>Hash of the video, can be null</summary>
    Property Hash As String

    ''' <summary>ID of the chapter set to identify it from the Chapter DB</summary>
    Property ChapterSetID As Integer
End Class

Class Chapter
    ''' <summary>Name of the Chapter</summary>
    Property Name As String
    ''' <summary>TimeStamp at which the chapter starts</summary>
    Property Time As TimeSpan
End Class
End Namespace
