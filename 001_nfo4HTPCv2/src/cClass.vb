''' <summary>
''' Holds the shared configuration and state objects that the Main module creates once. The file and
''' folder paths are derived from the application title and directory; Logging_Old keeps a {0}
''' placeholder for the rotation index. cState carries the progress text, type, to-do and percent
''' that Status renders and WriteLog uses as its fallback module. cRefresh holds the flags set from
''' --Refresh, and cCLI_Structure holds the switch values filled by GetCli.
''' </summary>
Public Class cFile

    Public Property Logging_Old As String = My.Application.Info.Title & ".{0}.log"
    Public Property Logging As String = My.Application.Info.Title & ".log"
    Public Property Settings As String = IO.Path.Combine(My.Application.Info.DirectoryPath, My.Application.Info.Title & ".Settings.json")
    Public Property Ratings As String = IO.Path.Combine(My.Application.Info.DirectoryPath, My.Application.Info.Title & ".Ratings.json")

End Class
Public Class cFolder
    Public Property Root As String = My.Application.Info.DirectoryPath
    Public Property Log As String = System.IO.Path.Combine(Root, "Log")
End Class
Friend Class cState
    Public Text As String = ""
    Public Percent As Double = 0
    Public OnePercent As Double = 0
    Public ToDo As String = ""
    Public Typ As String = ""
    Public File As String
    Public Endtime As String = ""
    Public Runtime As String = ""
End Class
Friend Class cRefresh
    Public Property Images As Boolean = False
    Public Property NFO As Boolean = False
End Class
Friend Class cCLI_Structure
    Public Property Type As String
    Public Property Folder As String
    Public Property Refresh As String
    Public Property ToolBox As String
    Public Property Output As String
    Public Property ID As String
    Public Property AddMovieSet As String
End Class
