Imports IxraVik.DataInformation

Public Class TimelineTests
    Implements IDisposable

    Private ReadOnly Media As New MediaFiles

    Public Sub New()
        ' Seeds Song with a line at 5 s for each of four kinds plus a second audio line at 20 s,
        ' so each kind shows in its text.
        Media.Database("MediaLyrics", {"Songs", 1, "Song", ""},
                       {"Timeline", 1, "audio", "00:00:05", "audio five"}, {"Timeline", 1, "audio", "00:00:20", "audio twenty"},
                       {"Timeline", 1, "video", "00:00:05", "video five"}, {"Timeline", 1, "live", "00:00:05", "live five"},
                       {"Timeline", 1, "general", "00:00:05", "general five"})
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Media.Dispose()
    End Sub

    <Fact>
    Public Sub LoadTimeline_ChoosesTheLinesByTheFilesType()
        Dim Lyrics As New Timeline
        Lyrics.LoadTimeline("C:\Music\Song.mp3")
        Assert.Equal("audio five" & vbLf & "audio twenty" & vbLf, Lyrics.FullLyrics)
        ' Called on the class: the lines LoadTimeline loads are shared, not kept per instance.
        Assert.Equal("audio twenty", Timeline.GetTimeline("00:00:20"))
        Lyrics.LoadTimeline("Song.avi")
        Assert.Equal("video five", Timeline.GetTimeline("00:00:05"))
        ' An .mp3 name, yet live lines are expected: (Live) in the title outranks the extension.
        Lyrics.LoadTimeline("Song (Live).mp3")
        Assert.Equal("live five", Timeline.GetTimeline("00:00:05"))
        Lyrics.LoadTimeline("Song.txt")
        Assert.Equal("general five", Timeline.GetTimeline("00:00:05"))
        ' An unknown title empties the timeline.
        Lyrics.LoadTimeline("Other.mp3")
        Assert.Equal("NO", Timeline.GetTimeline("00:00:05"))
    End Sub

    <Fact>
    Public Sub FindTimelineTimeAndShow_SearchesThreeSecondsEitherWay()
        Call New Timeline().LoadTimeline("Song.mp3")
        Assert.Equal("audio five", Timeline.FindTimelineTimeAndShow(5000.0))
        ' 7600 ms is 2.6 s past the 5 s line; 00:00:02 and 00:00:23 sit exactly 3 s off and still
        ' match.
        Assert.Equal("audio five", Timeline.FindTimelineTimeAndShow(7600.0))
        Assert.Equal("audio five", Timeline.FindTimelineTimeAndShow("00:00:02"))
        Assert.Equal("audio twenty", Timeline.FindTimelineTimeAndShow("00:00:23"))
        ' 12 s is 7 s from one line and 8 s from the other.
        Assert.Null(Timeline.FindTimelineTimeAndShow("00:00:12"))
        ' GetTimeline wants an exact time: 6 s has no line and gives NO.
        Assert.Equal("NO", Timeline.GetTimeline("00:00:06"))
    End Sub
End Class
