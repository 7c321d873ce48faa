Imports System.Text.RegularExpressions
Imports System.Web

Namespace Grabbing
Public Class IMDB
    ''' <summary>
    ''' "title|year" for the tt id in Name, read from the title of its IMDb page, e.g. "Alien (1979) -
    ''' IMDb" gives "Alien|1979". Name itself comes back when the page cannot be read.
    ''' </summary>
    Public Function GetMovieName(Name As String) As String
        Dim ID = Regex.Match(Name, "tt\d+", RegexOptions.IgnoreCase).Value
        Status("Searching on IMDB...", True)
        Try
            Using Client As New Net.WebClient With {.Encoding = Text.Encoding.UTF8}
                Dim Page = Client.DownloadString(String.Format("{0}/title/{1}/", Setting.Server.IMDB, ID.ToLower))
                Dim m = Regex.Match(Page, "<title>(.+?) \((?:[^)]*?)(\d{4})\) - IMDb</title>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                If m.Success Then Return HttpUtility.HtmlDecode(m.Groups(1).Value).Trim & "|" & m.Groups(2).Value
            End Using
        Catch ex As Exception
            Status("Error while grabbing: " & ex.Message, True)
        End Try
        Return Name
    End Function
End Class
End Namespace
