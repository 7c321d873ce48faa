' Stand-in for yt-dlp.exe, which needs a video site that cannot be reached here. It answers
' "--update" and, for "URL -o TEMPLATE", writes the file the template names, with "mp4" for
' %(ext)s and the URL as its content.
Module Program
    Function Main(args As String()) As Integer
        If args.Contains("--update") Then
            Console.WriteLine("yt-dlp is up to date")
            Return 0
        End If
        Dim Output = Array.IndexOf(args, "-o")
        Dim URL = args.FirstOrDefault(Function(a) a.StartsWith("http://") OrElse a.StartsWith("https://"))
        If Output < 0 OrElse Output = args.Length - 1 OrElse URL Is Nothing Then
            Console.Error.WriteLine("ERROR: need a URL and -o TEMPLATE")
            Return 2
        End If
        Dim File = args(Output + 1).Replace("%(ext)s", "mp4")
        IO.File.WriteAllText(File, URL)
        Console.WriteLine("[download] Destination: " & File)
        Return 0
    End Function
End Module
