Imports IxraVik.DataInformation

''' <summary>
''' Works against MediaInfo through CustomMediaInfoDLL and DataInformation.MediaInformation; the
''' library's open state is shared, so Dispose closes it after each test.
''' </summary>
Public Class MediaInfoTests
    Implements IDisposable

    Private ReadOnly Media As New MediaFiles

    Public Sub Dispose() Implements IDisposable.Dispose
        DataInformation.MediaInformation.OpenCloseMediaLibrary(False)
        Media.Dispose()
    End Sub

    <Fact>
    Public Sub CustomMediaInfoDLL_ReadsAFile()
        Dim Song As String = Media.Wav("Song.wav", 3)
        Dim Info As New CustomMediaInfoDLL
        ' The instance is open as soon as it is created, and Option_ reads the library's version
        ' text.
        Assert.True(Info.IsOpened)
        Assert.StartsWith("MediaInfoLib", Info.Option_("Info_Version"))
        ' Open returns 1 for a file it can read.
        Assert.Equal(1, Info.Open(Song))
        Assert.Contains("Wave", Info.Inform())
        Assert.Equal("44100", Info.GetInfo(CustomMediaInfoDLL.StreamKind.Audio, 0, "SamplingRate"))
        Assert.Equal(New FileInfo(Song).Length.ToString(), Info.GetInfo(CustomMediaInfoDLL.StreamKind.General, 0, "FileSize"))
        ' By index: the parameter's name, then its value, as by name.
        Dim Index As Integer = Enumerable.Range(0, 200).First(Function(I) Info.GetInfo(CustomMediaInfoDLL.StreamKind.Audio, 0, I, CustomMediaInfoDLL.InfoKind.Name) = "Channel(s)")
        ' Index is found by asking each index up to 200 for its name; the value at that index is
        ' the 2 channels of the default WAV.
        Assert.Equal("2", Info.GetInfo(CustomMediaInfoDLL.StreamKind.Audio, 0, Index))
        Assert.Equal({1, 0}, {Info.Count_Get(CustomMediaInfoDLL.StreamKind.Audio), Info.Count_Get(CustomMediaInfoDLL.StreamKind.Video)})
        Assert.Equal(10000, Info.State_Get())
        Info.Close()
        ' After Close, fields read back empty.
        Assert.Equal("", Info.GetInfo(CustomMediaInfoDLL.StreamKind.Audio, 0, "SamplingRate"))
        ' Dropped instances give their handles back, so new ones keep opening files.
        For I As Integer = 1 To 300
            ' Call New discards each instance at once, so only finalization can free its handle;
            ' after 300 of them and a forced collection, a new instance must still open the file.
            Call New CustomMediaInfoDLL().Open(Song)
        Next
        GC.Collect()
        GC.WaitForPendingFinalizers()
        Assert.Equal(1, New CustomMediaInfoDLL().Open(Song))
    End Sub

    <Fact>
    Public Sub GetAudioInfo_ThroughTheLibrary()
        Assert.True(DataInformation.MediaInformation.OpenCloseMediaLibrary(True))
        Dim Song As String = Media.Wav("Song.wav", 3, Channels:=1)
        Assert.True(DataInformation.MediaInformation.GetAudioInfo(Song))
        With DataInformation.MediaInformation.AUD
            ' Bitrate is the PCM rate: 44100 samples × 16 bits × 1 channel = 705600 bits a second;
            ' Duration is in milliseconds.
            Assert.Equal({New FileInfo(Song).Length, 705600, 3000, 1, 44100}, {.Size, .Bitrate, .Duration, .StereoModeVal, .Frequency})
            Assert.Equal({"Mono", "00:00:03", "WAV - Bitrate: 705600 Channel: Mono Frequency: 44100 Duration: 00:00:03"}, {.StereoMode, .TimeLength, .FormString})
        End With
        ' Closed, the library is opened for the one file and closed again.
        Assert.False(DataInformation.MediaInformation.OpenCloseMediaLibrary(False))
        ' The MP3 of silent 128 kbit/s frames reads as 128000 with two channels.
        Assert.True(DataInformation.MediaInformation.GetAudioInfo(Media.Mp3("Song.mp3", 3)))
        Assert.Equal("MP3 - Bitrate: 128000 Channel: Stereo Frequency: 44100 Duration: 00:00:03", DataInformation.MediaInformation.AUD.FormString)
        ' A file the library cannot open goes to MCI, which cannot open it either.
        Assert.False(DataInformation.MediaInformation.GetAudioInfo(Path.Combine(Media.Folder, "Missing.wav")))
    End Sub

    <Fact>
    Public Sub ConstructFormString_AndTheResets()
        DataInformation.MediaInformation.ResetAud()
        DataInformation.MediaInformation.ConstructFormString(Helper.AudioFileTypesEnum.OGG)
        ' After ResetAud only the type and Duration remain in the string; empty fields are left
        ' out.
        Assert.Equal("OGG - Duration: 00:00:00", DataInformation.MediaInformation.AUD.FormString)
        DataInformation.MediaInformation.ResetVid()
        With DataInformation.MediaInformation.VID
            .VideoBitrate = 800
            .BitrateStr = "800 kbps"
            .StereoMode = "Stereo"
            .Frequency = 48000
            .MediaRectangle = New Rectangle(0, 0, 640, 480)
            .TimeLength = "00:01:00"
        End With
        ' With every field set, the video string adds Width and Height from MediaRectangle after
        ' Frequency.
        DataInformation.MediaInformation.ConstructFormString(Helper.VideoFileTypesEnum.MP4)
        Assert.Equal("MP4 - Bitrate: 800 kbps Channel: Stereo Frequency: 48000 Width: 640 Height: 480 Duration: 00:01:00", DataInformation.MediaInformation.VID.FormString)
        DataInformation.MediaInformation.ResetVid()
        With DataInformation.MediaInformation.VID
            ' ResetVid clears StereoMode, FormString, TimeLength and Frequency, but keeps
            ' BitrateStr and MediaRectangle from before.
            Assert.Equal({"", "", "00:00:00"}, {.StereoMode, .FormString, .TimeLength})
            Assert.Equal(0, .Frequency)
            Assert.Equal("800 kbps", .BitrateStr)
            Assert.Equal(640, .MediaRectangle.Width)
        End With
    End Sub
End Class
