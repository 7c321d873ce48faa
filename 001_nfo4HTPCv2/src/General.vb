Imports System.Collections
Imports System.Reflection
Imports System.Text.RegularExpressions

Module General

    ''' <summary>
    ''' How often Word stands in Text, ignoring case.
    ''' </summary>
    Public Function WordCount(Text As String, Word As String) As Integer
        Return Regex.Matches(Text, Regex.Escape(Word), RegexOptions.IgnoreCase).Count
    End Function

    ''' <summary>
    ''' Gives back the same object with every String property that is Nothing set to "", in
    ''' nested objects and lists too.
    ''' </summary>
    Public Function SetValues(Of T)(obj As T) As T
        SetValues(obj, New List(Of Object))
        Return obj
    End Function
    Private Sub SetValues(obj As Object, Done As List(Of Object))
        If obj Is Nothing OrElse TypeOf obj Is String OrElse obj.GetType.IsValueType Then Return
        ' Each object is visited once, so references back to a parent end here.
        If Done.Exists(Function(a) a Is obj) Then Return
        Done.Add(obj)

        If TypeOf obj Is IEnumerable Then
            For Each Item In CType(obj, IEnumerable)
                SetValues(Item, Done)
            Next
            Return
        End If

        For Each Prop In obj.GetType.GetProperties(BindingFlags.Public Or BindingFlags.Instance)
            If Not Prop.CanRead OrElse Prop.GetIndexParameters.Length > 0 Then Continue For
            Dim Value = Prop.GetValue(obj, Nothing)
            If Prop.PropertyType Is GetType(String) Then
                If Value Is Nothing AndAlso Prop.CanWrite Then Prop.SetValue(obj, "", Nothing)
            Else
                SetValues(Value, Done)
            End If
        Next
    End Sub

    Public Function ToStringNull(Value As Object) As String
        If Value Is Nothing Then Return ""
        Return Value.ToString
    End Function

    ''' <summary>
    ''' A readable size, e.g. 500000 gives "488 KB".
    ''' </summary>
    Public Function GetBytes(Bytes As Long) As String
        Dim Units() As String = {"Bytes", "KB", "MB", "GB", "TB"}
        Dim Size As Double = Bytes
        Dim Unit As Integer = 0
        Do While Math.Abs(Size) >= 1024 AndAlso Unit < Units.Length - 1
            Size /= 1024
            Unit += 1
        Loop
        Return Math.Round(Size).ToString & " " & Units(Unit)
    End Function

End Module
