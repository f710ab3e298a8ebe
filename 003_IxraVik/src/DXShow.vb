' Plays audio files through DirectShow, reads a file's duration and lists the audio output
' devices. A MustInherit base holds one filter graph, its control, seeking, position and audio
' interfaces, and the remembered volume and rate, and its pause, resume, mute, rate, balance and
' volume members work on whatever interfaces a subclass has set. AudioPlayback.PlayerStart builds
' the graph, renders the file, takes the interfaces from it, fills AUD and runs it; PlayerStop
' stops playback and drops them again. DXShowDevices fills the sound-card table that the
' default-card check and the Find methods search, and it picks the renderer PlayerStart adds.
' Results and errors reach the rest of the program through shared Connection events.
Option Compare Text
Imports ValraBex.Language.Dictionary
Imports DirectShowLib
Imports System.Timers
Imports System
Imports System.IO
Imports System.Runtime.InteropServices
Imports IxraVik.Helper
Imports IxraVik.PlaylistSupport
Imports IxraVik.DataInformation
Imports ValraBex.PathManagement
''' <summary>
''' Because of Option Compare Text, the string = and &gt; comparisons below ignore letter case, such
''' as the UniqueID and Description matches and the StereoMode test.
''' </summary>
Public Class DXShow

    ''' <summary>
    ''' The members here need the interfaces that a subclass assigns; the null checks in SetMute and
    ''' the setters let them do nothing before a graph exists.
    ''' </summary>
    Public MustInherit Class DXShowAudioPlaybackShared
        Public Const WMGraphNotify = &H400 + &H25D
        Public Const WM_RBUTTONUP = &H205
        ''' <summary>
        ''' IBasicAudio volume is in hundredths of a decibel, from 0 (full) down to -10000
        ''' (silence).
        ''' </summary>
        Public Const VolumeFull = 0
        Public Const VolumeSilence = -10000
        Public graphBuilder As IGraphBuilder
        Public mediaControl As IMediaControl
        Public basicAudio As IBasicAudio
        Public mediaSeeking As IMediaSeeking
        Public mediaPosition As IMediaPosition
        Public mFilename As String = String.Empty
        ''' <summary>
        ''' This is the level restored by SetMute(False); the volume setter and a mute both update
        ''' it.
        ''' </summary>
        Public currentVolume As Integer = VolumeFull
        Public currentPlaybackRate As Double = 1.0
        ''' <summary>
        ''' Under On Error Resume Next, a call with no mediaControl yet is ignored rather than
        ''' raised.
        ''' </summary>
        Public Sub PlayerPause()
            On Error Resume Next
            mediaControl.Pause()
        End Sub
        ''' <summary>
        ''' Run returns an HRESULT, and only a negative one counts as failure, so a positive code
        ''' still returns True.
        ''' </summary>
        Public Function PlayerResume() As Boolean
            On Error Resume Next
            If mediaControl.Run() < 0 Then
                VID.LastError = ""
                Return False
            End If
            Return True
        End Function
        Public Sub SetMute(Mute As Boolean)
            Dim hr As Integer = 0
            If graphBuilder Is Nothing OrElse basicAudio Is Nothing Then Exit Sub
            ' The current level is read back into currentVolume before silencing, so unmuting
            ' restores it; a level already silent (a second mute) keeps the one saved before.
            If Mute Then
                Dim Level As Integer
                hr = basicAudio.get_Volume(Level)
                If Level <> VolumeSilence Then currentVolume = Level
                hr = basicAudio.put_Volume(VolumeSilence)
            Else
                hr = basicAudio.put_Volume(currentVolume)
            End If
        End Sub
        ''' <summary>
        ''' This adds a step to the graph's current rate, so a rate of 1.0 and an adjust of 0.25
        ''' request 1.25. An adjust of 0 or a missing mediaPosition returns 0 and changes nothing.
        ''' currentPlaybackRate is updated only when both calls return exactly 0, while SetRate
        ''' accepts any non-negative HRESULT.
        ''' </summary>
        Public Function ModifyRate(dRateAdjust As Double) As Integer
            Dim dRate As Double
            Dim hr As Integer = 0
            If mediaPosition IsNot Nothing AndAlso dRateAdjust <> 0 Then
                hr = mediaPosition.get_Rate(dRate)
                If hr = 0 Then
                    Dim dRateNew As Double = dRate + dRateAdjust
                    hr = mediaPosition.put_Rate(dRateNew)
                    If hr = 0 Then
                        currentPlaybackRate = dRateNew
                    End If
                End If
            End If
            Return hr
        End Function
        Public Function SetRate(rate As Double) As Integer
            Dim hr As Integer = 0
            If mediaPosition IsNot Nothing Then
                hr = mediaPosition.put_Rate(rate)
                If hr >= 0 Then
                    currentPlaybackRate = rate
                End If
            End If
            Return hr
        End Function
        ''' <summary>
        ''' The setter is ignored until a graph with audio exists, but the getter reads basicAudio
        ''' directly.
        ''' </summary>
        Public Property SetPlayerBalance As Integer
            Get
                Dim data As Integer
                basicAudio.get_Balance(data)
                Return data
            End Get
            Set(value As Integer)
                If graphBuilder Is Nothing OrElse basicAudio Is Nothing Then Exit Property
                basicAudio.put_Balance(value)
            End Set
        End Property
        ''' <summary>
        ''' The setter also stores the value in currentVolume, so a later unmute returns to it.
        ''' </summary>
        Public Property SetPlayerVolume As Integer
            Get
                Dim data As Integer
                basicAudio.get_Volume(data)
                Return data
            End Get
            Set(value As Integer)
                If graphBuilder Is Nothing OrElse basicAudio Is Nothing Then Exit Property
                currentVolume = value
                basicAudio.put_Volume(value)
            End Set
        End Property

    End Class

    ''' <summary>
    ''' This class adds only its own Connection event. Playback members come from the base class
    ''' alone.
    ''' </summary>
    Public Class VideoPlayback
        Inherits DXShowAudioPlaybackShared
        ''' <summary>
        ''' The event is Shared, so handlers attach to the type and receive it from every instance.
        ''' </summary>
        Public Shared Event Connection(ID As ConnectionTypes, ByVal SIData1 As Short, ByVal SIData2 As Short, ByVal SIData3 As Short, ByVal PlainText As String, ByRef AddData As Object)

    End Class

    Public Class AudioPlayback
        Inherits DXShowAudioPlaybackShared
        Public Shared Event Connection(ID As ConnectionTypes, ByVal SIData1 As Short, ByVal SIData2 As Short, ByVal SIData3 As Short, ByVal PlainText As String, ByRef AddData As Object)
        ''' <summary>
        ''' A new graph is built on each call. The optional sound-card renderer goes in first, then
        ''' the file is rendered and the interfaces are taken. After that AUD is filled, the
        ''' optional start seek is done and the graph is run. The return value is False when
        ''' rendering fails, when a listener rejects a failed seek, or when Run fails.
        ''' </summary>
        Public Function PlayerStart(FileName As String) As Boolean
            On Error Resume Next
            Dim hr As Integer = 0
            graphBuilder = New FilterGraph()
            Dim devices = New DXShowDevices
            Dim SoundCard = devices.GetSoundCardDevice()

            ' The selected renderer is put into the graph before RenderFile, so rendering can
            ' connect to it. When no device is found this is skipped.
            If SoundCard IsNot Nothing Then
                Dim SoundDeviceFilterObj As Object = Nothing
                Dim bindCtx As System.Runtime.InteropServices.ComTypes.IBindCtx = Nothing
                Dim monikerId As Guid = GetType(IBaseFilter).GUID
                ' Binding the device moniker with the IBaseFilter GUID creates the renderer filter
                ' object.
                SoundCard.Mon.BindToObject(bindCtx, Nothing, monikerId, SoundDeviceFilterObj)
                Dim SoundDeviceFilter As IBaseFilter = CType(SoundDeviceFilterObj, IBaseFilter)
                hr = graphBuilder.AddFilter(SoundDeviceFilter, "sound")
            End If

            hr = graphBuilder.RenderFile(FileName, vbNullString)

            ' On a render failure the error text goes out through the Connection event, the graph
            ' is released and dropped and no interfaces are assigned.
            If hr < 0 Then
                AUD.LastError = DsError.GetErrorText(hr)
                RaiseEvent Connection(ConnectionTypes.IDEzdarzenie, IDEv_AudioRenderError, 0, 0, AUD.LastError, 0)
                Marshal.ReleaseComObject(graphBuilder)
                graphBuilder = Nothing
                Return False
            End If
            ' All four are casts of the one graph object. TryCast leaves basicAudio Nothing for a
            ' graph without audio support, and the mute and volume setters then do nothing.
            mediaControl = CType(graphBuilder, IMediaControl)
            mediaSeeking = CType(graphBuilder, IMediaSeeking)
            mediaPosition = CType(graphBuilder, IMediaPosition)
            basicAudio = TryCast(graphBuilder, IBasicAudio)
            devices.IsDefaultCardDevice(SoundCard.DevicePath)

            devices = Nothing
            ' AUD is reset before the fields below are filled from this file.
            ResetAud()
            Dim dblVar As Double
            mediaPosition.get_Duration(dblVar)
            ' Seconds to milliseconds, so 12.6 s gives 12600 ms; the length shown is rounded to
            ' whole seconds.
            AUD.Duration = dblVar * 1000
            AUD.TimeLength = TimeSpan.FromSeconds(Math.Round(AUD.Duration / 1000)).ToString
            ' The extension is uppercased and its dot removed, so "song.mp3" starts "MP3". With no
            ' bitrate, channel or frequency this gives "MP3 - Duration: 00:03:25".
            AUD.FormString = UCase(Path.GetExtension(FileName)).Remove(0, 1) & IIf(AUD.Bitrate > 0, " - Bitrate: " & AUD.BitrateStr, " -") & IIf(AUD.StereoMode > "", " Channel: " & AUD.StereoMode, "") & IIf(AUD.Frequency > 0, " Frequency: " & CStr(AUD.Frequency), "") & " Duration: " & AUD.TimeLength
            currentPlaybackRate = 1.0

            ' The start seek runs only when seeking is on and the start is positive. The
            ' PositionInMS assignment then sets the position in seconds, so 90000 ms becomes 90.
            If PlaybackSeeking.SeekingOn And PlaybackSeeking.PlayStartMilliseconds > 0 Then
                Dim StartPoint As New DsLong(CLng(PlaybackSeeking.PlayStartMilliseconds / 1000))
                mediaSeeking.SetTimeFormat(TimeFormat.MediaTime)
                mediaSeeking.SetPositions(StartPoint, AMSeekingSeekingFlags.AbsolutePositioning, Nothing, AMSeekingSeekingFlags.NoPositioning)
                PositionInMS = PlaybackSeeking.PlayStartMilliseconds
                ' A read-back position of 0 means the seek failed. Listeners then get "Bookmarks"
                ' and can set AddData to False to stop playback, and PlayerStart returns False.
                If PositionInMS() = 0 Then
                    Dim AddData As Object = True
                    RaiseEvent Connection(ConnectionTypes.Dane, 0, 0, 0, "Bookmarks", AddData)
                    If Not CBool(AddData) Then
                        PlayerStop()
                        RaiseEvent Connection(ConnectionTypes.Dane, 58, 0, 0, "MainError", 0)
                        RaiseEvent Connection(ConnectionTypes.ErrorExc, 58, 0, 0, "", 0)
                        Return False
                    Else
                        RaiseEvent Connection(ConnectionTypes.Dane, 58, 0, 0, "BarInfo", 0)
                    End If
                End If
            End If
            ' Run comes after the seek, so playback starts at the start point. Listeners are then
            ' told the volume in AddData and the balance in SIData1.
            hr = mediaControl.Run()
            Dim AddData2 As Object = SetPlayerVolume
            RaiseEvent Connection(ConnectionTypes.Dane, SetPlayerBalance, 0, 0, "AudioVolume", AddData2)

            ' The result depends only on Run's HRESULT. Errors from the seek and volume steps are
            ' not part of it.
            If hr >= 0 Then
                Return True
            Else
                Return False
            End If

        End Function
        ''' <summary>
        ''' This does nothing when no graph is active. CloseInterfaces sets mediaControl to Nothing,
        ''' so a second call is also a no-op.
        ''' </summary>
        Public Sub PlayerStop()
            On Error Resume Next
            Dim hr As Integer = 0
            If mediaControl Is Nothing Then
                Exit Sub
            End If
            hr = mediaControl.Stop()
            CloseInterfaces()
        End Sub
        ''' <summary>
        ''' IMediaPosition works in seconds as a Double, and this property converts to and from
        ''' milliseconds in both directions.
        ''' </summary>
        Public Property PositionInMS As Double
            Get
                Dim dblVar As Double
                mediaPosition.get_CurrentPosition(dblVar)
                ' Seconds to milliseconds, as the duration in PlayerStart.
                Return dblVar * 1000
            End Get
            Set(value As Double)
                Dim dblVar As Double = value / 1000
                mediaPosition.put_CurrentPosition(dblVar)
            End Set
        End Property

        ''' <summary>
        ''' Unlike AUD.Duration, this returns the raw duration in seconds.
        ''' </summary>
        ReadOnly Property DurationOrg As Double
            Get
                Dim dblVar As Double
                mediaPosition.get_Duration(dblVar)
                Return dblVar
            End Get
        End Property

        ''' <summary>
        ''' The same position as PositionInMS, passed through in seconds with no conversion.
        ''' </summary>
        Public Property PositionInSec As Double
            Get
                Dim dblVar As Double
                mediaPosition.get_CurrentPosition(dblVar)
                Return dblVar
            End Get
            Set(value As Double)
                mediaPosition.put_CurrentPosition(value)
            End Set
        End Property
        ''' <summary>
        ''' The interface fields are casts of graphBuilder, so only the graph itself is passed to
        ''' ReleaseComObject and the others are set to Nothing. Every field ends as Nothing, which
        ''' is what PlayerStop tests next time. The empty Catch swallows any failure during
        ''' teardown.
        ''' </summary>
        Private Sub CloseInterfaces()
            Try
                If mediaSeeking IsNot Nothing Then
                    mediaSeeking = Nothing
                End If
                If mediaPosition IsNot Nothing Then
                    mediaPosition = Nothing
                End If
                If mediaControl IsNot Nothing Then
                    mediaControl.Stop()
                    mediaControl = Nothing
                End If
                If basicAudio IsNot Nothing Then
                    basicAudio = Nothing
                End If
                If graphBuilder IsNot Nothing Then
                    Marshal.ReleaseComObject(graphBuilder)
                End If
                graphBuilder = Nothing
                GC.Collect()

            Catch
            End Try
        End Sub
    End Class
    ''' <summary>
    ''' This renders the file into its own graph only to read its duration. The graph is never run.
    ''' </summary>
    Public Class DXMediaInfo
        Inherits DXShowAudioPlaybackShared
        Public Sub GetAudioProperties(FileName As String)
            On Error Resume Next
            ResetAud()
            ' The file's own graph gives its duration.
            graphBuilder = New FilterGraph()
            graphBuilder.RenderFile(FileName, vbNullString)
            mediaPosition = CType(graphBuilder, IMediaPosition)
            Dim dblVar As Double
            mediaPosition.get_Duration(dblVar)
            ' Same milliseconds as in PlayerStart.
            AUD.Duration = dblVar * 1000
            AUD.TimeLength = TimeSpan.FromSeconds(Math.Round(AUD.Duration / 1000)).ToString
            ' The format text is built from the file type derived from the file name.
            ConstructFormString(TranslateExtToFileType(FileName))
        End Sub
    End Class
    Public Class DXShowDevices
        ''' <summary>
        ''' The first audio renderer is the fallback. The first device whose DevicePath contains
        ''' SoundCardCurrentAudioDevice, ignoring case, replaces it. When no renderers exist, On
        ''' Error Resume Next leaves SoundCard as Nothing.
        ''' </summary>
        Public Function GetSoundCardDevice() As Global.DirectShowLib.DsDevice
            On Error Resume Next
            Dim AudioDevices = DsDevice.GetDevicesOfCat(FilterCategory.AudioRendererCategory)
            Dim SoundCard = AudioDevices(0)
            For Each device As DsDevice In AudioDevices
                If InStr(device.DevicePath, SoundCardCurrentAudioDevice, CompareMethod.Text) > 0 Then
                    SoundCard = device
                    Exit For
                End If
            Next
            Return SoundCard
        End Function
        ''' <summary>
        ''' This returns the first row whose Description contains "Default WaveOut Device". It
        ''' returns Nothing when there is no such row or the table has no rows.
        ''' </summary>
        Public Function GetDefaultCardDevice() As PRIBENIXData.SoundCardsRow
            On Error Resume Next
            Dim DefaultCard As PRIBENIXData.SoundCardsRow
            Dim tmpRow As PRIBENIXData.SoundCardsRow
            For Each tmpRow In SoundCardTable.Rows
                If InStr(tmpRow.Description, "Default WaveOut Device", CompareMethod.Text) > 0 Then
                    DefaultCard = tmpRow
                    Exit For
                End If
            Next
            Return DefaultCard
        End Function
        ''' <summary>
        ''' UniqueID holds a DevicePath, as stored by GetSoundCards. The function returns True only
        ''' on a match and otherwise falls through to the default False.
        ''' </summary>
        Public Function IsDefaultCardDevice(UniqueID As String) As Boolean
            On Error Resume Next
            Dim DefaultCard = GetDefaultCardDevice()
            If DefaultCard.UniqueID = UniqueID Then
                Return True
            End If
        End Function
        ''' <summary>
        ''' The tables are created once and then cleared and refilled on every call.
        ''' </summary>
        Public Sub GetSoundCards()
            On Error Resume Next
            If SoundCardTable Is Nothing Then
                SoundCardTable = New PRIBENIXData.SoundCardsDataTable
                SoundCardSpeakers = New PRIBENIXData.SpeakersDataTable
            End If

            SoundCardTable.Rows.Clear()
            Dim AudioDevices = DsDevice.GetDevicesOfCat(FilterCategory.AudioRendererCategory)
            Dim CardRow As PRIBENIXData.SoundCardsRow
            Dim Index As Byte
            For Each device As DsDevice In AudioDevices
                ' Only DirectSound entries and the default WaveOut device are kept. Index counts
                ' kept devices only, so the rows are numbered 0, 1, 2 in the order found.
                If InStr(device.Name, "DirectSound:", CompareMethod.Text) > 0 Or InStr(device.Name, "Default WaveOut Device", CompareMethod.Text) > 0 Then
                    CardRow = SoundCardTable.NewSoundCardsRow
                    CardRow.Index = Index
                    Index += 1
                    ' Only the prefix is removed, so "DirectSound: Speakers" becomes " Speakers"
                    ' with its leading space kept.
                    CardRow.Description = Replace(device.Name, "DirectSound:", "", 1, -1, CompareMethod.Text)
                    CardRow.UniqueID = device.DevicePath
                    SoundCardTable.Rows.Add(CardRow)
                End If
            Next
        End Sub
        ''' <summary>
        ''' The Detected flag is needed because the loop variable keeps the last row even when
        ''' nothing matched. An unknown ID falls back to the first row, and an empty table leaves
        ''' the function returning Nothing.
        ''' </summary>
        Public Function FindSoundCardRow(UniqueID As String) As PRIBENIXData.SoundCardsRow
            On Error Resume Next
            Dim Detected As Boolean
            Dim x As PRIBENIXData.SoundCardsRow = SoundCardTable.NewRow
            For Each x In SoundCardTable.Rows
                If x.UniqueID = UniqueID Then
                    Detected = True
                    Exit For
                End If
            Next
            If Detected Then Return x
            Return SoundCardTable.Rows(0)
        End Function
        ''' <summary>
        ''' This returns the first row whose Description equals the argument, ignoring case. It
        ''' returns Nothing when no row matches.
        ''' </summary>
        Public Function FindSpeakerCardRow(Description As String) As PRIBENIXData.SpeakersRow
            On Error Resume Next
            Dim x As PRIBENIXData.SpeakersRow
            For Each x In SoundCardSpeakers.Rows
                If x.Description = Description Then
                    Return x
                End If
            Next
        End Function

    End Class
End Class
