Imports System.Windows.Forms
Imports IxraVik.DataInformation.MediaInformation

''' <summary>
''' MCI through the winmm stand-in: facts from the files, positions following a clock. Positions
''' are checked within a window, as the clock runs on while the test does.
''' </summary>
Public Class MCITests
    Implements IDisposable

    ''' <summary>
    ''' Makes the test files in a folder of its own; Dispose deletes the folder, the databases and
    ''' the test registry key.
    ''' </summary>
    Private ReadOnly Media As New MediaFiles

    ''' <summary>
    ''' A video player that also tells what MCI answered to its last command.
    ''' </summary>
    Private Class VideoPlayer
        Inherits MCI.VideoMCIPlayer

        ''' <summary>
        ''' iReturn holds MCI's return code for the player's last command; 0 means success.
        ''' </summary>
        Public ReadOnly Property LastReturn As Integer
            Get
                Return iReturn
            End Get
        End Property

        ''' <summary>
        ''' Asks MCI directly for the state of the video output under the player's alias Jako, and
        ''' reads the answer into the inherited sReturn buffer, given as 128 characters.
        ''' </summary>
        Public ReadOnly Property VideoStatus As String
            Get
                mciSendString("status " & Jako & " video", sReturn, 128, 0)
                Return sReturn
            End Get
        End Property
    End Class

    ''' <summary>
    ''' PlaybackSeeking is shared state that the players read when playback starts; a fresh one
    ''' means no span, and Dispose resets it again so the span tests leave nothing behind.
    ''' </summary>
    Public Sub New()
        Helper.PlaybackSeeking = New Helper.PlaybackSeekingStructure
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closes every MCI device the test opened, so aliases such as song or movie are free again
        ' for the next test.
        Call New MCI.MCIMediaInfo().CloseAllPlayback()
        Helper.PlaybackSeeking = New Helper.PlaybackSeekingStructure
        Media.Dispose()
    End Sub

    <Fact>
    Public Sub MCIMediaInfo_ReadsAudioAndVideoFacts()
        Dim Info As New MCI.MCIMediaInfo
        Dim Song As String = Media.Wav("Song.wav", 3, Channels:=1, Bits:=8)
        Assert.True(Info.OpenAudio("song", Song))
        Assert.True(Info.GetAudioInfo("song", Song))
        ' For an 8-bit mono WAV, MCI gives 8 as Bitrate and 1 channel; Size is the file length in
        ' bytes, and Duration is the 3 s in milliseconds.
        Assert.Equal({3000, 8, 1, New FileInfo(Song).Length}, {AUD.Duration, AUD.Bitrate, AUD.StereoModeVal, AUD.Size})
        ' No bitrate text comes through MCI, so "Bitrate:" is followed by nothing, and Frequency
        ' is left out of the string.
        Assert.Equal({"Mono", "00:00:03", "WAV - Bitrate:  Channel: Mono Duration: 00:00:03"}, {AUD.StereoMode, AUD.TimeLength, AUD.FormString})
        Info.ClosePlaybackAlias("song")

        Dim Movie As String = Media.Avi("Movie.avi", 4)
        Assert.True(Info.OpenAudio("movie", Movie))
        Assert.True(Info.GetVideoInfo("movie", Movie))
        Assert.Equal({4000, New FileInfo(Movie).Length}, {VID.Duration, VID.Size})
        Assert.Equal("AVI - Duration: 00:00:04", VID.FormString)

        Dim Tune As String = Media.Midi("Tune.mid")
        Assert.True(Info.OpenAudio("tune", Tune))
        Assert.True(Info.GetAudioInfo("tune", Tune))
        ' The MIDI note lasts 384 ticks at 96 a quarter note, which is 4 quarters of 0.5 s each,
        ' so 2000 ms.
        Assert.Equal({2000, New FileInfo(Tune).Length}, {AUD.Duration, AUD.Size})

        ' A failed open leaves MCI's error text in AUD.LastError; a missing file and a text file
        ' named .mp3 give different messages.
        Assert.False(Info.OpenAudio("missing", Path.Combine(Media.Folder, "Missing.wav")))
        Assert.Equal("The file cannot be found.", AUD.LastError)
        File.WriteAllText(Path.Combine(Media.Folder, "Text.mp3"), "no sound here")
        Assert.False(Info.OpenAudio("text", Path.Combine(Media.Folder, "Text.mp3")))
        Assert.Equal("The file cannot be played on this device.", AUD.LastError)
    End Sub

    <Fact>
    Public Sub AudioMCIPlayer_PlaysPausesSeeksAndSetsVolumes()
        Dim Song As String = Media.Mp3("Song.mp3", 10)
        Dim Player As New MCI.AudioMCIPlayer
        Player.Filename = Song
        Assert.True(Player.OpenAudio(Song, Player.Jako))
        ' Mp3 writes CInt(10 * 44100 / 1152) = 383 frames of 1152 samples, and 383 * 1152 / 44100
        ' ≈ 10.005 s, so the duration is checked within a window.
        Assert.InRange(AUD.Duration, 9900, 10100)
        Assert.True(Player.PlayAudio())
        Assert.True(Player.IsDevicePlaying)
        Assert.True(Player.IsDeviceReady)
        Threading.Thread.Sleep(300)
        ' Positions follow a running clock, so each check allows a window above the time slept or
        ' jumped to.
        Assert.InRange(Player.PositionInMS, 250, 900)
        Player.PositionInMS = 5000
        Assert.True(Player.IsDevicePlaying)
        ' Forward and rewind move from the current position: 5000 + 2000 gives about 7000, then
        ' 7000 - 4000 gives about 3000, plus the time that ran in between.
        Player.ForwardByMS = 2000
        Assert.InRange(Player.PositionInMS, 7000, 7600)
        Player.RewindByMS = 4000
        Assert.InRange(Player.PositionInMS, 3000, 3800)

        Player.Pause()
        Assert.StartsWith("paused", Player.GetPlayingStatus)
        Dim Paused As Double = Player.PositionInMS
        Threading.Thread.Sleep(200)
        Assert.Equal(Paused, Player.PositionInMS)
        Player.PositionInSec = 6
        ' Setting a position while paused does not start playback, and the seconds value reads
        ' back exactly.
        Assert.False(Player.IsDevicePlaying)
        Assert.Equal(6, Player.PositionInSec)
        Assert.True(Player.ResumePlay())
        Assert.True(Player.IsDevicePlaying)
        Player.Pause()
        ' ResumeDevice also takes the device out of pause.
        Player.ResumeDevice()
        Assert.True(Player.IsDevicePlaying)

        Player.VolumeLevel = 400
        ' Helper.ActionState records whether the last volume command succeeded, along with MCI's
        ' message; 400 is accepted and 4000 is refused as out of range.
        Assert.True(Helper.ActionState.Succes)
        Assert.Equal(400, Player.VolumeLevel)
        Player.VolumeLevel = 4000
        Assert.False(Helper.ActionState.Succes)
        Assert.Equal("A value is out of range for this command.", Helper.ActionState.ReturnString)
        Player.LeftChannelVolume = 300
        Player.RightChannelVolume = 700
        ' The two channels are set and read separately, so each keeps its own level.
        Assert.Equal({300, 700}, {Player.LeftChannelVolume, Player.RightChannelVolume})
        Player.MuteSoundOutput = True
        ' MuteSoundOutput turns all audio off; unmuting only the left channel turns the audio
        ' status on again.
        Assert.StartsWith("off", Player.AudioStatus)
        Player.LeftChannelMute = False
        Assert.StartsWith("on", Player.AudioStatus)

        Dim Alias_ As String = Player.Jako
        Player.ClosePlayback()
        ' ClosePlayback empties Jako, and the old alias no longer names an open device, so reading
        ' info through it fails.
        Assert.Equal("", Player.Jako)
        Assert.False(New MCI.MCIMediaInfo().GetAudioInfo(Alias_, Song))
    End Sub

    <Fact>
    Public Sub AudioMCIPlayer_PlaysTheSpanPlaybackSeekingSets()
        ' This is a 1000-1500 ms span with seeking on: PlayAudio starts at 1000, and after 800 ms
        ' playback has stopped at exactly 1500, because the span's 500 ms are over.
        Helper.PlaybackSeeking = New Helper.PlaybackSeekingStructure With {.PlayStartMilliseconds = 1000, .PlayEndMilliseconds = 1500, .SeekingOn = True}
        Dim Song As String = Media.Wav("Song.wav", 3)
        Dim Player As New MCI.AudioMCIPlayer
        Player.Filename = Song
        Player.OpenAudio(Song, Player.Jako)
        Assert.True(Player.PlayAudio())
        Assert.InRange(Player.PositionInMS, 1000, 1300)
        Threading.Thread.Sleep(800)
        Assert.False(Player.IsDevicePlaying)
        Assert.Equal(1500, Player.PositionInMS)
    End Sub

    <Fact>
    Public Sub AudioMCIPlayer_PlaysAMidiFile()
        ' The .midi extension opens the same way as .mid.
        Dim Tune As String = Media.Midi("Tune.midi")
        Dim Player As New MCI.AudioMCIPlayer
        Player.Filename = Tune
        Assert.True(Player.OpenAudio(Tune, Player.Jako))
        Assert.Equal(2000, AUD.Duration)
        Assert.True(Player.PlayAudio())
        Assert.True(Player.IsDevicePlaying)
        Player.ClosePlayback()
    End Sub

    <Fact>
    Public Sub VideoMCIPlayer_OpensByAliasOrInAWindow_AndPlays()
        Dim Movie As String = Media.Avi("Movie.avi", 4)
        Dim Player As New VideoPlayer
        Player.Filename = Movie
        ' Opened with a handle of 0 and False, the movie keeps the given alias "movie" as Jako.
        Assert.True(Player.OpenMovie(Movie, "movie", 0, False))
        Assert.Equal("movie", Player.Jako)
        Assert.Equal({4000, 1000, 25000}, {VID.Duration, VID.FrameRate, VID.Frequency})
        Assert.Equal(New Rectangle(0, 0, 320, 240), VID.MediaRectangle)
        Assert.Equal("AVI - W: 320 H: 240 - 00:00:04", VID.FormString)
        ' GetDefaultSizeLocation gives the movie's own 320x240 frame at the origin, as set in the
        ' AVI header.
        Assert.Equal(New Rectangle(0, 0, 320, 240), Player.GetDefaultSizeLocation("movie"))

        Using Screen As New Form
            ' In a window the movie opens under Jako, whatever alias is given.
            Player.Filename = Movie
            Assert.True(Player.OpenMovie(Movie, "other", Screen.Handle.ToInt32, True))
            Assert.Equal(4000, VID.Duration)
            Assert.True(Player.PlayMovie())
            Assert.True(Player.IsDevicePlaying)
            ' LastError is cleared first, so the check below shows that moving, resizing and
            ' restoring the window gave no error.
            VID.LastError = ""
            Player.MovieWindow(Screen.Handle.ToInt32)
            Player.SetMovieSizeLocation(10, 20, 160, 120)
            Assert.Equal(0, Player.LastReturn)
            Player.RestoreOriginalMovieState()
            Assert.Equal(0, Player.LastReturn)
            Assert.Equal("", VID.LastError)
            Player.PositionInMS = 3000
            ' RestartMovie plays from the start again, even though the position was at 3000.
            Player.RestartMovie()
            Assert.True(Player.IsDevicePlaying)
            Assert.InRange(Player.PositionInMS, 0, 300)
            Player.ShutDownVideo = True
            ' ShutDownVideo switches the video output off and on, as seen through VideoPlayer's
            ' status command.
            Assert.StartsWith("off", Player.VideoStatus)
            Player.ShutDownVideo = False
            Assert.StartsWith("on", Player.VideoStatus)
            ' Seeking plays the span it sets and stops at its end.
            Helper.PlaybackSeeking = New Helper.PlaybackSeekingStructure With {.PlayStartMilliseconds = 1000, .PlayEndMilliseconds = 1500, .SeekingOn = True}
            Assert.True(Player.PlayMovie())
            Threading.Thread.Sleep(800)
            Assert.False(Player.IsDevicePlaying)
            Assert.Equal(1500, Player.PositionInMS)
        End Using
        Player.ClosePlayback()
        Player.MovieWindow(0)
        ' After ClosePlayback the alias is gone, so a window command fails and MCI's error goes
        ' into VID.LastError.
        Assert.Equal("The device is not open or not known.", VID.LastError)
    End Sub

    <Fact>
    Public Sub CDMCIPlayer_PlaysATrackWithTrackRelativePositions()
        Dim Discs As String = Directory.CreateDirectory(Path.Combine(Media.Folder, "discs")).FullName
        ' CDROM_DISCS names the folder that holds the disc table D.toc written next; the test then
        ' plays tracks of drive D:.
        Environment.SetEnvironmentVariable("CDROM_DISCS", Discs)
        ' Five tracks of 200 s from 2 s on: track 5 starts at 802 s.
        File.WriteAllText(Path.Combine(Discs, "D.toc"), "150 15150 30150 45150 60150 75150")
        Dim Player As New MCI.CDMCIPlayer
        Assert.True(Player.PlayCDTrack("D:\Track05.cda"))
        Assert.True(Player.IsDevicePlaying)
        ' Positions count from the start of the track, not the disc: track 5 starts at 802 s, yet
        ' the position reads 0 to 300 ms just after playback starts.
        Assert.InRange(Player.PositionCDInMS, 0, 300)
        Player.PositionCDInMS = 100000
        ' Setting a position is track-relative too: 100000 means 100 s into track 5.
        Assert.InRange(Player.PositionCDInMS, 100000, 100300)
        Player.PausePlayback()
        Dim Paused As Double = Player.PositionCDInMS
        Threading.Thread.Sleep(200)
        Assert.Equal(Paused, Player.PositionCDInMS)
        Player.ResumePlayback()
        Assert.True(Player.IsDevicePlaying)
        Player.VolumeCDLevel = &H3000
        Assert.Equal(&H3000, Player.VolumeCDLevel)
        Player.PlayerStop()
        Assert.False(Player.IsDevicePlaying)

        Helper.PlaybackSeeking = New Helper.PlaybackSeekingStructure With {.PlayStartMilliseconds = 5000, .PlayEndMilliseconds = -1, .SeekingOn = True}
        Assert.True(Player.PlayCDTrack("D:\Track02.cda"))
        ' With seeking on, a start of 5000 and no end (-1), Track02 plays from 5 s into the track.
        Assert.InRange(Player.PositionCDInMS, 5000, 5300)
        Player.PlayerStop()
    End Sub

    <Fact>
    Public Sub MixerControlling_SetsAndMutesTheWaveOutVolume()
        ' The volume is set and read as one number; muting and then unmuting leaves &HC000 in
        ' place.
        Hardware.Mixer.MixerControlling.SetVolume(&HC000)
        Assert.Equal(&HC000, Hardware.Mixer.MixerControlling.GetVolume())
        Hardware.Mixer.MixerControlling.SetMute(True)
        Assert.True(Hardware.Mixer.MixerControlling.GetMute())
        Hardware.Mixer.MixerControlling.SetMute(False)
        Assert.Equal(&HC000, Hardware.Mixer.MixerControlling.GetVolume())
        Assert.False(Hardware.Mixer.MixerControlling.GetMute())
        Hardware.Mixer.MixerControlling.SetVolume(&HFFFF)
        Assert.Equal(&HFFFF, Hardware.Mixer.MixerControlling.GetVolume())
    End Sub

    <Fact>
    Public Sub MediaInformation_GetsInfoThroughMCI_AndBuildsTheFormString()
        ' Both strings have the same shape as MCIMediaInfo's, with an empty bitrate and no
        ' frequency; a missing video gives False.
        Assert.True(MediaInformation.GetAudioInfo(Media.Wav("Song.wav", 2)))
        Assert.Equal("WAV - Bitrate:  Channel: Stereo Duration: 00:00:02", AUD.FormString)
        Assert.True(MediaInformation.GetVideoInfo(Media.Avi("Movie.avi", 3)))
        Assert.Equal("AVI - Duration: 00:00:03", VID.FormString)
        Assert.False(MediaInformation.GetVideoInfo(Path.Combine(Media.Folder, "Missing.avi")))

        ' ResetAud sets TimeLength to 00:00:00, so only the fields set below show up; with
        ' Bitrate, BitrateStr, StereoMode and Frequency set, all four parts appear in the MP3
        ' string.
        MediaInformation.ResetAud()
        MediaInformation.AUD.Bitrate = 128
        MediaInformation.AUD.BitrateStr = "128 kbps"
        MediaInformation.AUD.StereoMode = "Stereo"
        MediaInformation.AUD.Frequency = 44100
        MediaInformation.ConstructFormString(Helper.AudioFileTypesEnum.MP3)
        Assert.Equal("MP3 - Bitrate: 128 kbps Channel: Stereo Frequency: 44100 Duration: 00:00:00", MediaInformation.AUD.FormString)
    End Sub
End Class
