Imports System.Runtime.InteropServices

Namespace Global.MediaCollector

    ''' <summary>
    ''' What GetMediaInfo reads from a media file.
    ''' </summary>
    <Serializable>
    Public Class cVideo_Mediainfo
        ''' <summary>Minutes.</summary>
        Public Property Runtime As Integer = 0
        ''' <summary>"HH:mm:ss.fff".</summary>
        Public Property Duration_Accurate As String = ""
        Public Property Video As New List(Of cVideo)
        Public Property Audio As New List(Of cAudio)

        <Serializable>
        Public Class cVideo
            ''' <summary>"480p", "720p", "1080p" or "4K".</summary>
            Public Property VideoFormat As String = ""
        End Class
        <Serializable>
        Public Class cAudio
            Public Property Language As String = ""
        End Class
    End Class

    Public Enum StreamKind
        General
        Video
        Audio
    End Enum

    ''' <summary>
    ''' Binding to the native MediaInfo library (libmediainfo).
    ''' </summary>
    Public Class MediaInfo
        Private Const Library As String = "libmediainfo.so.0"
        <DllImport(Library)> Private Shared Function MediaInfoA_New() As IntPtr
        End Function
        <DllImport(Library)> Private Shared Sub MediaInfoA_Delete(Handle As IntPtr)
        End Sub
        <DllImport(Library, CharSet:=CharSet.Ansi)> Private Shared Function MediaInfoA_Open(Handle As IntPtr, FileName As String) As IntPtr
        End Function
        <DllImport(Library)> Private Shared Sub MediaInfoA_Close(Handle As IntPtr)
        End Sub
        <DllImport(Library, CharSet:=CharSet.Ansi)> Private Shared Function MediaInfoA_Get(Handle As IntPtr, Kind As StreamKind, StreamNumber As IntPtr, Parameter As String, KindOfInfo As Integer, KindOfSearch As Integer) As IntPtr
        End Function
        <DllImport(Library)> Private Shared Function MediaInfoA_Count_Get(Handle As IntPtr, Kind As StreamKind, StreamNumber As IntPtr) As IntPtr
        End Function

        Private ReadOnly Handle As IntPtr = MediaInfoA_New()

        Protected Overrides Sub Finalize()
            MediaInfoA_Delete(Handle)
        End Sub

        ''' <summary>
        ''' 1 when the file was opened, 0 otherwise.
        ''' </summary>
        Public Function Open(FileName As String) As Integer
            Return CInt(MediaInfoA_Open(Handle, FileName))
        End Function

        Public Sub Close()
            MediaInfoA_Close(Handle)
        End Sub

        ''' <summary>
        ''' The text of Parameter (e.g. "Duration", "Width", "Language") in stream StreamNumber of
        ''' that kind, "" when it is not there.
        ''' </summary>
        Public Function [Get](Kind As StreamKind, StreamNumber As Integer, Parameter As String) As String
            ' KindOfInfo 1 is the text value, KindOfSearch 0 the parameter name.
            Return Marshal.PtrToStringAnsi(MediaInfoA_Get(Handle, Kind, New IntPtr(StreamNumber), Parameter, 1, 0))
        End Function

        Public Function Count_Get(Kind As StreamKind) As Integer
            Return CInt(MediaInfoA_Count_Get(Handle, Kind, New IntPtr(-1)))
        End Function
    End Class

End Namespace
