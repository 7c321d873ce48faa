' Keeps a rolling set of log files and appends timestamped, column-aligned entries to the current
' one. ReNew_Protocol must run first: it rotates the older files, makes _File.Logging a full path
' inside the log folder and writes a start header. Each message goes through the public WriteLog,
' which fills a cProtocol and hands it to the private overload. That overload splits the text at
' the ÿ separator, so one call can produce several file lines. Exceptions passed to the error
' handlers are formatted by Errorlogging_Msg and logged as ERROR entries.
Option Strict On
Option Explicit On
Imports System.IO

Module Logging

    ''' <summary>
    ''' Number of rotated backups kept besides the current log; the backup with this index is
    ''' deleted on each renewal.
    ''' </summary>
    Private MaxLogfiles As Integer = 7
    ''' <summary>
    ''' WriteLog splits texts on this character only, so CR/LF inside a text stays within one entry.
    ''' </summary>
    Private NewLineSeperator As String = ChrW(255)   'sign ÿ

    Public Sub ReNew_Protocol()

        'Prüfen, ob LogOrdner schon existiert
        If Not Directory.Exists(_Folder.Log) Then Directory.CreateDirectory(_Folder.Log)

        ' The StartsWith check stops a second call from adding the folder twice.
        If Not _File.Logging.StartsWith(_Folder.Log) Then _File.Logging = Path.Combine(_Folder.Log, _File.Logging)

        'Dateinamen und Pfad ohne Endung merken
        Dim FileNameStartAll = Path.Combine(_Folder.Log, _File.Logging_Old)
        Dim FileNameFinally As String

        'MaxLogFiles Dateien loeschen, wenn Existent
        FileNameFinally = String.Format(FileNameStartAll, MaxLogfiles)
        If File.Exists(FileNameFinally) Then File.Delete(FileNameFinally)

        ' Shifts backups from the highest index down, so App.6 becomes App.7 before App.5 becomes
        ' App.6 and no move lands on an existing file.
        For i = MaxLogfiles - 1 To 1 Step -1
            If File.Exists(String.Format(FileNameStartAll, i)) Then File.Move(String.Format(FileNameStartAll, i), String.Format(FileNameStartAll, i + 1))
        Next

        'Backup der Log-Datei durchführen
        If File.Exists(_File.Logging) Then File.Move(_File.Logging, String.Format(FileNameStartAll, 1))

        'Add Initialisierung
        Dim LogText As String = ""
        LogText &= "ApplicationCore: Programm   : " & My.Application.Info.Title & NewLineSeperator
        LogText &= "ApplicationCore: Copyright  : " & My.Application.Info.Copyright & NewLineSeperator
        LogText &= "ApplicationCore: Version    : " & GetVersion() & NewLineSeperator
        LogText &= "ApplicationCore: Commandline: " & String.Join(" ", My.Application.CommandLineArgs.ToArray) & NewLineSeperator
        LogText &= "File with Settings          : " & _File.Settings & NewLineSeperator
        LogText &= "-------------------------------------------------------------------------------------"
        ' The header parts are joined by the separator, so they arrive as six separate log lines,
        ' each with its own timestamp.
        WriteLog(0, cProtocol.eLogType.INFO, "START", LogText)

    End Sub

    Public Sub WriteLog(ID As Integer, Type As cProtocol.eLogType, Modul As String, Text As String)

        If Modul = "" Then Modul = Stat.Typ & " - " & Stat.ToDo

        WriteLog(New cProtocol With {.ID = ID.ToString,
                               .Type = Type,
                               .Text = Text,
                               .Modul = Modul})
    End Sub
    Private Sub WriteLog(Protocol As cProtocol)

        'In Datei
        ' Each part gets its own timestamp and the same type, module and ID.
        For Each line As String In Protocol.Text.Split(CChar(NewLineSeperator))
            Try
                ' Columns are timestamp, type padded to 6, module upper-cased and padded to 20, ID
                ' padded to 3, then the text; each line is appended in UTF-8, and a failed write
                ' is dropped so logging cannot stop the caller.
                My.Computer.FileSystem.WriteAllText(_File.Logging, String.Format(
                                                                        "[{0}] [{2,-6}] [{1,-20}] [{3,-3}] {4}",
                                                                        Now.ToString("yyyy-MM-dd HH:mm:ss,fff"),
                                                                        Protocol.Modul.ToString.ToUpper,
                                                                        Protocol.Type.ToString.ToUpper,
                                                                        Protocol.ID,
                                                                        line) & vbNewLine, True, System.Text.Encoding.UTF8)

            Catch ex As Exception
                'Do nothing
            End Try
        Next

    End Sub
    ''' <summary>
    ''' Carries one log entry; ID is kept as text because it is only formatted into the line.
    ''' </summary>
    Public Class cProtocol
        Public Enum eLogType
            INFO
            WARN
            [ERROR]
        End Enum
        Public Property Text As String = ""
        Public Property ID As String = "0"
        Public Property Modul As String = ""
        Public Property Type As eLogType = eLogType.INFO
    End Class

    'About Error
    Public Sub Errorlogging(sender As Object, e As UnhandledExceptionEventArgs)
        ' ExceptionObject is typed Object, so it is cast before formatting.
        Errorlogging_Msg(CType(e.ExceptionObject, Exception))
    End Sub
    Public Sub Errorlogging_ex(ex As Exception)
        Errorlogging_Msg(ex)
    End Sub
    Private Sub Errorlogging_Msg(ex As Exception)

        Dim st As New StackTrace(ex, True)
        ' Frame 0 is the frame nearest the throw point; its line and column are 0 when no debug
        ' symbols are available.
        Dim sf As StackFrame = st.GetFrame(0)

        Dim ErrInfo As String = Now.ToLongDateString & ", " & Now.ToLongTimeString & Chr(13) & Chr(10) _
                     & "Source:     " & ex.Source & Chr(13) & Chr(10) _
                     & "TargetSite: " & ex.TargetSite.ToString & Chr(13) & Chr(10) _
                     & "Message:    " & ex.Message & Chr(13) & Chr(10) _
                     & "StackTrace: " & Chr(13) & Chr(10) _
                     & If(ex.StackTrace.Contains("in C:\"), ex.StackTrace.Substring(0, ex.StackTrace.IndexOf("in C:\")) & " " & ex.StackTrace.Substring(ex.StackTrace.LastIndexOf("nfo4HTPC v2") + 12), ex.StackTrace) & Chr(13) & Chr(10) _
                     & "ErrorLine:  " & sf.GetFileLineNumber.ToString & ":" & sf.GetFileColumnNumber.ToString & Chr(13) & Chr(10) _
                     & StrDup(80, "-") & Chr(13) & Chr(10) & Chr(13) & Chr(10)

        ' The block uses CR/LF rather than the separator, so it is written as one entry with
        ' embedded line breaks, under the module taken from Stat.
        WriteLog(0, cProtocol.eLogType.ERROR, "", ErrInfo)

    End Sub
End Module
