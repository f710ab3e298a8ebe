Public Class Mathematic
    ''' <summary>
    ''' Value held between Minimum and Maximum: 300 with 400 and 1080 gives 400, 2000 gives 1080.
    ''' </summary>
    Public Shared Function InRange(ByVal Minimum As Long, ByVal Value As Long, ByVal Maximum As Long) As Long
        Return Math.Min(Math.Max(Value, Minimum), Maximum)
    End Function

    ''' <summary>
    ''' Seconds in a "hh:mm:ss" time: "00:01:05" gives 65.
    ''' </summary>
    Public Shared Function DecyTime(ByVal Time As String) As Double
        Return TimeSpan.Parse(Time).TotalSeconds
    End Function
End Class
