' Stand-in for the Freedb client's CDEntry and Track: an xmcd entry parsed from its lines,
' "KEY=value" with "#" comments; a key given on several lines continues its value.
Public Class CDEntry
    Public ReadOnly Property Artist As String = ""
    Public ReadOnly Property Title As String = ""
    Public ReadOnly Property Year As String = ""
    Public ReadOnly Property Genre As String = ""
    Public ReadOnly Property ExtendedData As String = ""
    Public ReadOnly Property Tracks As New List(Of Track)

    Public Sub New(ByVal data As StringCollection)
        Dim Values As New Dictionary(Of String, String)
        For Each Line As String In data
            Dim Equal As Integer = Line.IndexOf("="c)
            If Line.StartsWith("#") OrElse Equal < 0 Then Continue For
            Dim Key As String = Line.Substring(0, Equal).Trim()
            Values(Key) = If(Values.ContainsKey(Key), Values(Key), "") & Line.Substring(Equal + 1)
        Next
        Dim Value As Func(Of String, String) = Function(Key) If(Values.ContainsKey(Key), Values(Key), "")
        ' DTITLE is "Artist / Title"; without the separator both are the whole text.
        Dim Parts As String() = Value("DTITLE").Split(New String() {" / "}, 2, StringSplitOptions.None)
        Artist = Parts(0).Trim()
        Title = Parts(Parts.Length - 1).Trim()
        Year = Value("DYEAR")
        Genre = Value("DGENRE")
        ExtendedData = Value("EXTD")
        Dim Number As Integer = 0
        While Values.ContainsKey("TTITLE" & Number)
            Tracks.Add(New Track(Value("TTITLE" & Number), Value("EXTT" & Number)))
            Number += 1
        End While
    End Sub
End Class

Public Class Track
    Public ReadOnly Property Title As String
    Public ReadOnly Property ExtendedData As String

    Friend Sub New(ByVal Title As String, ByVal ExtendedData As String)
        Me.Title = Title
        Me.ExtendedData = ExtendedData
    End Sub
End Class
