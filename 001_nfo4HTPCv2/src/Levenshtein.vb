Namespace Levenshtein
    Public Class Levenshtein
        ''' <summary>
        ''' 1 for equal names down to 0, ignoring case: one minus the edit distance over the
        ''' longer length.
        ''' </summary>
        Public Shared Function Similarity(A As String, B As String) As Single
            A = ToStringNull(A).ToLower
            B = ToStringNull(B).ToLower
            Dim MaxLength = Math.Max(A.Length, B.Length)
            If MaxLength = 0 Then Return 1
            Return CSng(1 - Fastenshtein.Levenshtein.Distance(A, B) / MaxLength)
        End Function
    End Class
End Namespace
