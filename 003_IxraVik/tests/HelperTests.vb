''' <summary>
''' Checks Helper's shared helpers by their results: the extension-to-type lookups and their
''' fallbacks, the two CalculateSeeking passes over the shared Helper.PlaybackSeeking, picture bytes
''' to Image, and the read-back of MediaController.CurrentPlayFocus. The seeking cases write into
''' shared Helper state, so each case first sets a whole new PlaybackSeeking.
''' </summary>
Public Class HelperTests
    <Fact>
    Public Sub TranslateExtToFileType_ByExtension_UnknownIsTheFirst()
        Assert.Equal(Helper.AudioFileTypesEnum.MP3, Helper.TranslateExtToFileType("C:\Music\Song.MP3"))
        Assert.Equal(Helper.AudioFileTypesEnum.AIFC, Helper.TranslateExtToFileType(".aifc"))
        Assert.Equal(Helper.AudioFileTypesEnum.CDA, Helper.TranslateExtToFileType("notes.txt"))
        ' Without a dot, "mp3" counts as unknown and gets the same CDA fallback as a .txt file; an
        ' unknown video extension falls back to MPG.
        Assert.Equal(Helper.AudioFileTypesEnum.CDA, Helper.TranslateExtToFileType("mp3"))
        Assert.Equal(Helper.VideoFileTypesEnum._3GP, Helper.TranslateVideoExtToFileType("clip.3gp"))
        Assert.Equal(Helper.VideoFileTypesEnum.FLV, Helper.TranslateVideoExtToFileType("clip.flv"))
        Assert.Equal(Helper.VideoFileTypesEnum.MPG, Helper.TranslateVideoExtToFileType("clip.xyz"))
    End Sub

    ''' <summary>
    ''' Runs both CalculateSeeking passes on one start/end pair and joins the state after each as
    ''' "SeekingOn start-end | SeekingOn start-end", so one string checks both; the first pass gets
    ''' a duration of 0, the second the given one.
    ''' </summary>
    Private Shared Function Seeking(ByVal Start As Double, ByVal [End] As Double, ByVal Duration As Double) As String
        Helper.PlaybackSeeking = New Helper.PlaybackSeekingStructure With {.PlayStartMilliseconds = Start, .PlayEndMilliseconds = [End]}
        Helper.CalculateSeeking(True, 0)
        Dim Before As String = Helper.PlaybackSeeking.SeekingOn & " " & Helper.PlaybackSeeking.PlayStartMilliseconds & "-" & Helper.PlaybackSeeking.PlayEndMilliseconds
        Helper.CalculateSeeking(False, Duration)
        Return Before & " | " & Helper.PlaybackSeeking.SeekingOn & " " & Helper.PlaybackSeeking.PlayStartMilliseconds & "-" & Helper.PlaybackSeeking.PlayEndMilliseconds
    End Function

    <Fact>
    Public Sub CalculateSeeking_BeforeAndAfterPlayback()
        ' Worked case: a start of -1 becomes 0 with seeking on, and the second pass cuts the end
        ' of 5000 to the 3000 duration; with no end (-1), the second pass puts the duration there.
        Assert.Equal("True 0-5000 | True 0-3000", Seeking(-1, 5000, 3000))
        Assert.Equal("True 2000--1 | True 2000-9000", Seeking(2000, -1, 9000))
        Assert.Equal("False 0-0 | False 0-9000", Seeking(-1, -1, 9000))
        Assert.Equal("False 0-0 | False 0-9000", Seeking(0, -1, 9000))
        ' A zero duration on the second pass turns seeking off and clears the span.
        Assert.Equal("True 2000-4000 | False 0-0", Seeking(2000, 4000, 0))
    End Sub

    <Fact>
    Public Sub BytesToImg_GivesTheImage_OrNothing()
        Assert.Equal(New Size(7, 2), Helper.BytesToImg(MediaFiles.Png(7)).Size)
        Assert.Null(Helper.BytesToImg(Nothing))
        Assert.Null(Helper.BytesToImg({1, 2, 3}))
    End Sub

    <Fact>
    Public Sub CurrentPlayFocus_ReadsBackWhatWasSet()
        For Each Name As String In {"DailyScheduler", "PlaylistManager", "EasyEditor", "SimpleScheduler", "WeeklyScheduler", "BookScheduler",
                                    "MediaPlayer", "PlaylistDatabase", "MediaScan", "SmallPlayer"}
            MediaController.CurrentPlayFocus = Name
            Assert.Equal(Name, MediaController.CurrentPlayFocus)
        Next
        ' A name outside the list reads back as SmallPlayer, and an empty name reads back as
        ' Nothing.
        MediaController.CurrentPlayFocus = "VideoPlayer"
        Assert.Equal("SmallPlayer", MediaController.CurrentPlayFocus)
        MediaController.CurrentPlayFocus = ""
        Assert.Null(MediaController.CurrentPlayFocus)
    End Sub
End Class
