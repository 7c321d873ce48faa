' Reads and builds the XML documents handled by the program. OpenXML loads a file into an
' XmlDocument after repairing two things the parser would reject. The AddElement overloads append
' simple child elements under a document's existing root element, and GetInnerText reads a child's
' text back.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Xml
Imports System.Xml.Resolvers
Imports System.Xml.XPath
Module XML

    Public Function OpenXML(Filename As String) As System.Xml.XmlDocument
        Dim XMLString As String = File.ReadAllText(Filename)
        ' Several <episodedetails> would make several roots, so everything from the first one on
        ' is wrapped in <multiepisode>, leaving any text before it, such as an XML declaration,
        ' outside.
        If General.WordCount(XMLString, "<episodedetails>") > 1 Then
            XMLString = XMLString.Substring(0, XMLString.ToLower.IndexOf("<episodedetails>")) & "<multiepisode>" & vbNewLine & XMLString.Substring(XMLString.ToLower.IndexOf("<episodedetails>")) & "</multiepisode>"

        End If

        ' Escapes bare ampersands but leaves entities and character references alone, so "Tom &
        ' Jerry" becomes "Tom &amp; Jerry".
        Dim regex As Regex = New Regex("&(?!quot;|apos;|amp;|lt;|gt;|#x?.*?;)")
        Dim XML As New XmlDocument()
        Try
            XML.LoadXml(regex.Replace(XMLString, "&amp;"))
        Catch ex As Exception
            Status("Cannot read content from file: " & Filename, True)
            Logging.Errorlogging_ex(ex)
            End
        End Try
        Return XML
    End Function

    Public Function AddElement(ByRef xmlDoc As XmlDocument, Parent As String, dict As Dictionary(Of String, String), Optional AllowEmpty As Boolean = False) As XmlElement
        If dict.Count > 0 Or AllowEmpty Then
            Dim nd As XmlElement = xmlDoc.CreateElement(Parent)
            ' Entries with an empty key or value are skipped; keys become element names unchanged.
            For Each Entry In dict.ToList.FindAll(Function(a) a.Key <> "" AndAlso a.Value <> "")
                Dim xmlElement As XmlElement = xmlDoc.CreateElement(Entry.Key)
                Dim xmlText As XmlText = xmlDoc.CreateTextNode(Entry.Value)
                ' The parent is attached to the root only inside the loop, so if every entry is
                ' skipped, or AllowEmpty passes an empty dictionary, it is returned unattached.
                xmlDoc.DocumentElement.AppendChild(nd)
                nd.AppendChild(xmlElement)
                xmlElement.AppendChild(xmlText)
            Next


            Return nd
        Else
            Return Nothing
        End If
    End Function

    Public Function AddElement(ByRef xmlDoc As XmlDocument, Name As String, Value As String, Optional AllowEmpty As Boolean = False) As XmlElement
        If Value Is Nothing Then Value = ""
        If Value <> "" Or AllowEmpty Then
            ' The name is lowercased and the value trimmed; a Nothing value counts as empty, so no
            ' element is added unless AllowEmpty is set.
            Dim xmlElement As XmlElement = xmlDoc.CreateElement(Name.ToLower)
            xmlDoc.DocumentElement.AppendChild(xmlElement)
            xmlElement.AppendChild(xmlDoc.CreateTextNode(Value.Trim))
            Return xmlElement
        Else
            Return Nothing
        End If
    End Function


    Public Function GetInnerText(nd As XmlNode, Field As String) As String
        ' Indexing by name gives the first child element with that name; a missing field reads as
        ' an empty string.
        If Not nd(Field) Is Nothing Then
            Return nd(Field).InnerText
        Else
            Return ""
        End If
    End Function

End Module

Public Class cXMLAttribute
    Property Name As String
    Property Value As String

End Class
