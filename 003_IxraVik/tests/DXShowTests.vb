Imports IxraVik.DXShow
Imports IxraVik.DataInformation.MediaInformation

''' <summary>
''' Players, AUD, Helper and the Connection event are shared, so each test rebuilds that state in
''' the constructor and undoes it in Dispose.
''' </summary>
Public Class DXShowTests
    Implements IDisposable

    Private ReadOnly Media As New MediaFiles
    Private ReadOnly Events As New List(Of String)

    Public Sub New()
        ' Connection is raised through the type, so this handler stays attached across instances
        ' until Dispose removes it.
        AddHandler AudioPlayback.Connection, AddressOf Record
        ' Clears any start point an earlier test set, such as the one in
        ' AudioPlayback_StartsWhereSeekingSays.
        Helper.PlaybackSeeking = New Helper.PlaybackSeekingStructure
        ' These renderer names are the ones the device lookups at 475 and 477 are expected to
        ' return.
        Environment.SetEnvironmentVariable("DSHOW_AUDIO_RENDERERS", "Default DirectSound Device;Default WaveOut Device;DirectSound: Speakers (HD Audio);Speakers (HD Audio)")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveHandler AudioPlayback.Connection, AddressOf Record
        Environment.SetEnvironmentVariable("DSHOW_AUDIO_RENDERERS", Nothing)
        Media.Dispose()
    End Sub

    ''' <summary>
    ''' Keeps the ID, SIData1, the text and AddData, and drops SIData2 and SIData3, so "Dane 0
    ''' AudioVolume 0" is ID Dane, SIData1 0, text AudioVolume and AddData 0.
    ''' </summary>
    Private Sub Record(ByVal ID As Helper.ConnectionTypes, ByVal SIData1 As Short, ByVal SIData2 As Short, ByVal SIData3 As Short, ByVal PlainText As String, ByRef AddData As Object)
        Events.Add(ID.ToString & " " & SIData1 & " " & PlainText & " " & CStr(AddData))
    End Sub

    <Fact>
    Public Sub AudioPlayback_PlaysAFile()
        Dim File As String = Media.Wav("Song.wav", 6)
        Dim Player As New AudioPlayback
        Assert.True(Player.PlayerStart(File))
        Assert.Equal(6000, AUD.Duration)
        Assert.Equal("WAV - Duration: 00:00:06", AUD.FormString)
        Assert.Equal({"Dane 0 AudioVolume 0"}, Events)
        Threading.Thread.Sleep(1200)
        ' Allows for start-up delay: after a 1200 ms sleep the position must fall between 1000 and
        ' 2000 ms.
        Assert.InRange(Player.PositionInMS, 1000, 2000)
        Player.PlayerPause()
        Player.PositionInSec = 4.2
        Assert.Equal(4200, Player.PositionInMS)
        Assert.True(Player.PlayerResume())
        Assert.Equal(0, Player.SetRate(2))
        ' ModifyRate adds to the current rate, so 2 plus -0.5 gives 1.5.
        Assert.Equal(0, Player.ModifyRate(-0.5))
        Assert.Equal(1.5, Player.currentPlaybackRate)
        Player.SetPlayerVolume = -2000
        Player.SetPlayerBalance = 3000
        Assert.Equal({-2000, 3000}, {Player.SetPlayerVolume, Player.SetPlayerBalance})
        Player.SetMute(True)
        ' Muting sets VolumeSilence, and unmuting brings back the -2000 set before it.
        Assert.Equal(AudioPlayback.VolumeSilence, Player.SetPlayerVolume)
        Player.SetMute(False)
        Assert.Equal(-2000, Player.SetPlayerVolume)

        ' The file's own graph, not the player's, gives the length.
        Call New DXMediaInfo().GetAudioProperties(Media.Wav("Short.wav", 2.5))
        ' The 2.5-second file reads as 2500 ms, but its text shows 00:00:02.
        Assert.Equal(2500, AUD.Duration)
        Assert.Equal("WAV - Duration: 00:00:02", AUD.FormString)
        Player.PlayerStop()
        ' Stopping the player sets mediaControl to Nothing.
        Assert.Null(Player.mediaControl)
    End Sub

    <Fact>
    Public Sub AudioPlayback_StartsWhereSeekingSays()
        Helper.PlaybackSeeking = New Helper.PlaybackSeekingStructure With {.PlayStartMilliseconds = 3000, .PlayEndMilliseconds = -1}
        ' Runs before PlayerStart so that playback begins at 3000 ms rather than 0.
        Helper.CalculateSeeking(True, 0)
        Dim Player As New AudioPlayback
        Assert.True(Player.PlayerStart(Media.Wav("Song.wav", 6)))
        Assert.InRange(Player.PositionInMS, 3000, 4000)
        Player.PlayerStop()
    End Sub

    <Fact>
    Public Sub AudioPlayback_ReportsAFileItCannotRender()
        Dim Player As New AudioPlayback
        Assert.False(Player.PlayerStart(Path.Combine(Media.Folder, "Missing.wav")))
        ' A missing file raises one IDEzdarzenie event, with SIData1 1 and the system's message.
        Assert.Equal({"IDEzdarzenie 1 The system cannot find the file specified. 0"}, Events)
        File.WriteAllText(Path.Combine(Media.Folder, "Text.mp3"), "no sound here")
        ' A text file with an .mp3 name also fails, and mediaControl stays Nothing.
        Assert.False(Player.PlayerStart(Path.Combine(Media.Folder, "Text.mp3")))
        Assert.Null(Player.mediaControl)
    End Sub

    <Fact>
    Public Sub DXShowDevices_ListsAndFindsTheSoundCards()
        Dim Devices As New DXShowDevices
        Devices.GetSoundCards()
        ' The two spaces after 1 show that the second row's Description itself starts with a
        ' space.
        Assert.Equal({"0 Default WaveOut Device", "1  Speakers (HD Audio)"}, Helper.SoundCardTable.Select(Function(Row) Row.Index & " " & Row.Description))
        Dim WaveOut As String = Helper.SoundCardTable(0).UniqueID
        Assert.Same(Helper.SoundCardTable(0), Devices.GetDefaultCardDevice())
        Assert.True(Devices.IsDefaultCardDevice(WaveOut))
        Assert.False(Devices.IsDefaultCardDevice(Helper.SoundCardTable(1).UniqueID))
        Assert.Same(Helper.SoundCardTable(1), Devices.FindSoundCardRow(Helper.SoundCardTable(1).UniqueID))
        ' An unknown ID falls back to row 0.
        Assert.Same(Helper.SoundCardTable(0), Devices.FindSoundCardRow("no such card"))

        ' The lower-case part name "speakers" finds "DirectSound: Speakers (HD Audio)", and an
        ' unknown name falls back to "Default DirectSound Device".
        Helper.SoundCardCurrentAudioDevice = "speakers"
        Assert.Equal("DirectSound: Speakers (HD Audio)", Devices.GetSoundCardDevice().Name)
        Helper.SoundCardCurrentAudioDevice = "no such card"
        Assert.Equal("Default DirectSound Device", Devices.GetSoundCardDevice().Name)

        Dim Speaker As PRIBENIXSystem.PRIBENIXData.SpeakersRow = CType(Helper.SoundCardSpeakers.NewRow(), PRIBENIXSystem.PRIBENIXData.SpeakersRow)
        Speaker.Description = "5.1"
        Helper.SoundCardSpeakers.Rows.Add(Speaker)
        ' The row is matched by Description, and an absent description gives Nothing.
        Assert.Same(Speaker, Devices.FindSpeakerCardRow("5.1"))
        Assert.Null(Devices.FindSpeakerCardRow("7.1"))
    End Sub
End Class
