' Downloads a URL to a file and returns success as a Boolean, using wget.exe from the application
' root when present and the .NET network helper otherwise.
Imports System.Security.Permissions
Imports System.IO

Module Internet

#Region "Methods"

    Public Function Download(URL As String, Filename As String) As Boolean

        If Not System.IO.File.Exists(IO.Path.Combine(_Folder.Root, "wget.exe")) Then
            Try
                ' Arguments are: no UI, Image.Timeout seconds converted to milliseconds, overwrite
                ' on. Any exception returns False and is reported as a timeout.
                My.Computer.Network.DownloadFile(URL, Filename, "", "", False, mSettings.Setting.Image.Timeout * 1000, True)
                Return True
            Catch ex As Exception
                Status(String.Format("    Timeout after {0} seconds", mSettings.Setting.Image.Timeout), True)
                Return False
            End Try
        Else
            Using proc As New Process
                proc.StartInfo.FileName = IO.Path.Combine(_Folder.Root, "wget.exe")
                ' Quotes in the URL become %22 so the quoted argument stays whole; -q silences
                ' output and -O writes to Filename.
                proc.StartInfo.Arguments = "--timeout=" & mSettings.Setting.Image.Timeout & " -q """ & URL.Replace("""", "%22") & """ -O """ & Filename & """"
                proc.StartInfo.CreateNoWindow = True
                proc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                WriteLog(1, Logging.cProtocol.eLogType.INFO, "", "   Download with wget. Arguments: " & proc.StartInfo.Arguments)
                proc.Start()
                proc.WaitForExit()
            End Using
            ' Success is judged by the file existing, not by wget's exit code.
            Return IO.File.Exists(Filename)
        End If
    End Function

#End Region 'Methods

End Module
