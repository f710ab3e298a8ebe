Public Class DataRoutines
    ''' <summary>
    ''' The first StartMarker, the EndMarker after it and the text between: "Song (live)" with "("
    ''' and ")" gives "(live)". "" when either marker is missing.
    ''' </summary>
    Public Shared Function BetweenCharsIncluded(ByVal Text As String, ByVal StartMarker As String, ByVal EndMarker As String) As String
        Dim First As Integer = Text.IndexOf(StartMarker, StringComparison.Ordinal)
        If First < 0 Then Return ""
        Dim Last As Integer = Text.IndexOf(EndMarker, First + StartMarker.Length, StringComparison.Ordinal)
        If Last < 0 Then Return ""
        Return Text.Substring(First, Last + EndMarker.Length - First)
    End Function
End Class
