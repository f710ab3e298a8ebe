' Drives Windows MCI devices through the winmm string interface: media files and audio CDs are
' opened, played, sought, queried and closed, each under a text alias. MCIShared holds the state
' every player shares: the alias in Jako, the last return code in iReturn and a reused reply
' buffer in sReturn. Most commands are built from Jako, so an open call must set Jako before
' status, volume or position members mean anything. The audio, video and CD players open through a
' short path or drive root and report progress through a Connection event. MCIMediaInfo reads
' length, channels and similar facts from an alias that is already open and writes them into AUD
' or VID. MCI error codes become text through GetError and are stored as LastError, while most
' members swallow exceptions with On Error Resume Next.
Option Compare Text
Option Strict On
Imports System.Drawing
Imports System.IO
Imports System.Text
Imports IxraVik.Helper
Imports IxraVik.DataInformation.MediaInformation

''' <summary>
''' MCI only nests the player classes. Because of Option Compare Text, the = and &lt;&gt; string
''' tests inside them ignore case, including the "playing" check and the Aliaso &lt;&gt; Jako
''' comparisons.
''' </summary>
Public Class MCI
    ''' <summary>
    ''' Base class for every player, cannot be created on its own. Derived players set Jako when
    ''' they open a device, and the members here then send commands to that alias and read replies
    ''' into sReturn.
    ''' </summary>
    Public MustInherit Class MCIShared
        Private Enum DevicesTypes
            cdaudio
            digitalvideo
            overlay
            sequencer
            vcr
            videodisc
            waveaudio
        End Enum
        #Region "API Declarations"
            ''' <summary>
            ''' Writes the 8.3 short form of longPath into ShortPath, limited to bufferSize
            ''' characters. Callers wrap the result in quotes inside an MCI open command. The buffer
            ''' stays empty when the call cannot produce a short path, which is why the video and
            ''' media-info opens fall back to the long path.
            ''' </summary>
            Protected Declare Unicode Function GetShortPathName Lib "kernel32.dll" Alias "GetShortPathNameW" (
                ByVal longPath As String,
                <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPTStr)> ByVal ShortPath As System.Text.StringBuilder,
                <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.U4)>
                    ByVal bufferSize As Integer
                ) As Integer
            ''' <summary>
            ''' Writes the text of an MCI error code into lpstrBuffer, limited to uLength
            ''' characters. GetError is the only caller.
            ''' </summary>
            Protected Declare Ansi Function mciGetErrorString Lib "winmm.dll" Alias "mciGetErrorStringA" (ByVal dwError As Integer, ByVal lpstrBuffer As System.Text.StringBuilder, ByVal uLength As Integer) As Integer
            ''' <summary>
            ''' Sends one MCI command string. Any reply goes into lpstrReturnString, limited to
            ''' uReturnLength characters. The result is 0 on success and otherwise an MCI error
            ''' code, which the class keeps in iReturn.
            ''' </summary>
            Protected Declare Ansi Function mciSendString Lib "winmm.dll" Alias "mciSendStringA" (ByVal lpstrCommand As String, ByVal lpstrReturnString As String, ByVal uReturnLength As Integer, ByVal hwndCallback As Integer) As Integer
            Protected Declare Ansi Function mciSendCommand Lib "winmm.dll" Alias "mciSendCommandA" (ByVal wDeviceID As Long, ByVal uMessage As Long, ByVal dwParam1 As Long, ByVal dwParam2 As Object) As Long
            Protected Declare Ansi Function mciSendCommand Lib "winmm.dll" Alias "mciSendCommandA" (ByVal wDeviceID As Integer, ByVal uMessage As String, ByVal dwParam1 As Integer, ByVal dwParam2 As MCI_WAVE_SET_PARMS) As Integer
            ''' <summary>
            ''' Returns the numeric device ID for an open alias.
            ''' </summary>
            Protected Declare Ansi Function mciGetDeviceID Lib "winmm.dll" Alias "mciGetDeviceIDA" (ByVal lpstrName As String) As Long
        #End Region
        'Constants
        Protected Const MMSYSERR_NOERROR As Integer = 0, MCI_SET As Integer = &H80D, MCI_WAVE_OUTPUT As Integer = &H800000
        'Public members
        Public DevID As Long
        'The WAVE_SET_PARMS structure defines the audio format settings, as well as the default device and a callback function to be used as the audio format is set. 
        Public Structure MCI_WAVE_SET_PARMS
            Public dwCallback As Long
            Public dwTimeFormat As Long
            Public dwAudio As Long
            Public wInput As Long
            Public wOutput As Long
            Public wFormatTag As Integer
            Public wReserved2 As Integer
            Public nChannels As Integer
            Public wReserved3 As Integer
            Public nSamplesPerSec As Long
            Public nAvgBytesPerSec As Long
            Public nBlockAlign As Integer
            Public wReserved4 As Integer
            Public wBitsPerSample As Integer
            Public wReserved5 As Integer
        End Structure
        ''' <summary>
        ''' Return code of the most recent MCI command sent by any member. Later calls overwrite it,
        ''' including status queries made inside getters, so it only ever describes the last
        ''' command.
        ''' </summary>
        Protected iReturn As Integer
        ''' <summary>
        ''' Reply buffer shared by every status query, 128 spaces long to match the 128 passed as
        ''' the reply length. Numeric getters run the reply through Val, which reads leading digits
        ''' and stops at the first character that cannot be part of a number. For example, "15320"
        ''' followed by anything else gives 15320.
        ''' </summary>
        Protected sReturn As String = Space(128)
        ''' <summary>
        ''' Alias of the device this player controls. It must match the alias given in the open
        ''' command. ClosePlayback and CloseAllPlayback set it back to an empty string, and the CD
        ''' player fixes it to "cd".
        ''' </summary>
        Public Jako As String
        ''' <summary>
        ''' Setting this ignores the value given and gives Jako a new GUID string, so the next open
        ''' that uses Jako gets a unique alias. Reading returns that alias, not a path.
        ''' </summary>
        Public Property Filename As String
            Set(value As String)
                Jako = Guid.NewGuid.ToString
            End Set
            Get
                Return Jako
            End Get
        End Property
        Private Sub SetSoundCard()
            On Error Resume Next
            Dim soundstruct As New MCI_WAVE_SET_PARMS
            DevID = mciGetDeviceID("waveaudio")
            soundstruct.wOutput = CurrentAudioDevice
            iReturn = CInt(mciSendCommand(DevID, MCI_SET, MCI_WAVE_OUTPUT, soundstruct))
            If iReturn <> 0 Then VID.LastError = GetError(iReturn)
        End Sub
        ''' <summary>
        ''' Continues a paused device under Jako. The outcome is left only in iReturn.
        ''' </summary>
        Public Sub ResumeDevice()
            On Error Resume Next
            iReturn = mciSendString("resume " & Jako & "", "", 0, 0)
        End Sub
        ''' <summary>
        ''' "close all" closes every MCI device this process has open, not just Jako. The failure
        ''' paths of the open and play methods call it, and clearing Jako means a fresh open is
        ''' needed afterwards.
        ''' </summary>
        Public Sub CloseAllPlayback()
            On Error Resume Next
            iReturn = mciSendString("close all", "", 0, 0)
            Jako = ""
        End Sub
        ''' <summary>
        ''' Closes only the device under Jako. The open methods call it just before they switch Jako
        ''' to a new alias, so the old device does not stay open.
        ''' </summary>
        Public Sub ClosePlayback()
            On Error Resume Next
            iReturn = mciSendString("close " & Jako & "", "", 0, 0)
            Jako = ""
        End Sub
        ''' <summary>
        ''' Closes the given alias and leaves Jako untouched. MCIMediaInfo.OpenAudio uses it so that
        ''' a failed info open does not disturb the device a player holds.
        ''' </summary>
        Public Overloads Sub ClosePlaybackAlias(ByVal vAlias As String)
            On Error Resume Next
            iReturn = mciSendString("close " & vAlias & "", "", 0, 0)
        End Sub
        ''' <summary>
        ''' Returns the whole 128-character buffer, so trailing content past the reply comes back
        ''' too and callers must trim it.
        ''' </summary>
        Public ReadOnly Property AudioStatus() As String
            Get
                iReturn = mciSendString("status " & Jako & " audio", sReturn, 128, 0)
                Return sReturn
            End Get
        End Property
        ''' <summary>
        ''' Has no On Error. The mode reply is a word such as "playing", "paused" or "stopped".
        ''' Comparing only the first seven characters ignores whatever follows the reply in the
        ''' buffer.
        ''' </summary>
        Public ReadOnly Property IsDevicePlaying() As Boolean
            Get
                iReturn = mciSendString("status " & Jako & " mode", sReturn, 128, 0)
                If Left(sReturn, 7) = "playing" Then Return True Else Return False
            End Get
        End Property
        ''' <summary>
        ''' Like DeviceVersion below, this returns the raw buffer, with the same trailing content as
        ''' AudioStatus.
        ''' </summary>
        Public ReadOnly Property DeviceName As String
            Get
                iReturn = mciSendString("info " & Jako & " product", sReturn, 128, 0)
                Return sReturn
            End Get
        End Property
        Public ReadOnly Property DeviceVersion As String
            Get
                iReturn = mciSendString("info " & Jako & " version", sReturn, 128, 0)
                Return sReturn
            End Get
        End Property
        ''' <summary>
        ''' Sends "time format frames" first and leaves the device in that format. Afterwards
        ''' PositionInMS and DurationInMS read frames until a "time format ms" command runs again,
        ''' as the open and seek-play paths send.
        ''' </summary>
        Public ReadOnly Property DurationInFrames As Integer
            Get
                iReturn = mciSendString("set " & Jako & " time format frames", "", 0, 0)
                iReturn = mciSendString("status " & Jako & " length", sReturn, 128, 0)
                Return CInt(Val(sReturn))
            End Get
        End Property
        ''' <summary>
        ''' Sets no time format itself, so the value is in whatever format the device currently
        ''' uses. It is milliseconds after the open and info paths that send "time format ms".
        ''' </summary>
        Public ReadOnly Property DurationInMS As Integer
            Get
                On Error Resume Next
                iReturn = mciSendString("status " & Jako & " length", sReturn, 128, 0)
                Return CInt(Val(sReturn))
            End Get
        End Property
        ''' <summary>
        ''' Applies to the "all" device name rather than Jako, so every open device's video is
        ''' switched at once.
        ''' </summary>
        Public WriteOnly Property ShutDownVideo As Boolean
            Set(value As Boolean)
                If value = True Then
                    iReturn = mciSendString("set all video off", "", 0, 0)
                Else
                    iReturn = mciSendString("set all video on", "", 0, 0)
                End If
            End Set
        End Property
        ''' <summary>
        ''' The "wait" keyword makes MCI finish the query before replying. The reply is truncated to
        ''' an Integer and returned as a Double, so "15320" gives 15320.0.
        ''' </summary>
        Public Property PositionInMS() As Double
            Get
                iReturn = mciSendString("status " & Jako & " position wait", sReturn, 128, 0)
                Return CInt(Val(sReturn))
            End Get
            Set (ByVal mMSec As Double)
                ' CInt rounds halves to even: 1500.5 becomes 1500 and 1501.5 becomes 1502.
                Dim MillliS As Integer = CInt(mMSec)
                ' A playing device restarts from the new point so playback continues. Otherwise
                ' "seek" moves to the point and leaves the device stopped there.
                If Me.IsDevicePlaying = True Then
                    mciSendString("play " & Jako & " from " & MillliS, "", 0, 0)
                Else
                    mciSendString("seek " & Jako & " to " & MillliS, "", 0, 0)
                End If
            End Set
        End Property
        ''' <summary>
        ''' The getter rounds milliseconds to whole seconds with banker's rounding: 2500 gives 2 and
        ''' 3500 gives 4. The setter multiplies by 1000, so 7 is sent as 7000. Values above 2147483
        ''' seconds overflow Integer, and because there is no On Error here that throws.
        ''' </summary>
        Public Property PositionInSec As Integer
            Get
                Return CInt(PositionInMS / 1000)
            End Get
            Set (ByVal mVal As Integer)
                mVal = mVal * 1000
                If Me.IsDevicePlaying = True Then
                    mciSendString("play " & Jako & " from " & mVal, "", 0, 0)
                Else
                    mciSendString("seek " & Jako & " to " & mVal, "", 0, 0)
                End If
            End Set
        End Property
        ''' <summary>
        ''' Returns the raw mode reply buffer. IsDevicePlaying reads the same reply but tests only
        ''' its start.
        ''' </summary>
        Public ReadOnly Property GetPlayingStatus As String
            Get
                iReturn = mciSendString("status " & Jako & " mode", sReturn, 128, 0)
                Return sReturn
            End Get
        End Property
        ''' <summary>
        ''' The getter has no On Error, so it returns Val of the reply buffer. The setter reports
        ''' its outcome through ActionState: Succes is False together with the error text in
        ''' ReturnString, or Succes alone is True.
        ''' </summary>
        Public Property VolumeLevel As Integer
            Get
                iReturn = mciSendString("status " & Jako & " volume", sReturn, 128, 0)
                Return CInt(Val(sReturn))
            End Get
            Set (value As Integer)
                iReturn = mciSendString("setaudio " & Jako & " volume to " & value, "", 0, 0)
                If Me.iReturn <> 0 Then ActionState.Succes = False : ActionState.ReturnString = GetError(Me.iReturn) Else ActionState.Succes = True
            End Set
        End Property
        Public ReadOnly Property GetCurrentTimeFormat As String 
            Get
                iReturn = mciSendString("status " & Jako & " time format", sReturn, 128, 0)
                Return sReturn
            End Get
        End Property
        ''' <summary>
        ''' On a failed set, the error text is written into sReturn, where the next status query
        ''' overwrites it. RightChannelVolume below behaves the same way.
        ''' </summary>
        Public Property LeftChannelVolume As Integer 
            Get
                iReturn = mciSendString("status " & Jako & " left volume", sReturn, 128, 0)
                Return CInt(Val(sReturn))
            End Get
            Set (value As Integer)
                iReturn = mciSendString("setaudio " & Jako & " left volume to " & value, "", 0, 0)
                If Me.iReturn <> 0 Then sReturn = GetError(Me.iReturn)
            End Set
        End Property
        Public Property RightChannelVolume As Integer 
            Get
                iReturn = mciSendString("status " & Jako & " right volume", sReturn, 128, 0)
                Return CInt(Val(sReturn))
            End Get
            Set (value As Integer)
                iReturn = mciSendString("setaudio " & Jako & " right volume to " & value, "", 0, 0)
                If Me.iReturn <> 0 Then sReturn = GetError(Me.iReturn)
            End Set
        End Property
        ''' <summary>
        ''' "audio all off" silences both channels of the device under Jako, and "on" restores them.
        ''' The two channel properties below do the same for one side each.
        ''' </summary>
        Public WriteOnly Property MuteSoundOutput As Boolean
            Set (mComplete As Boolean)
                If mComplete = True Then
                    iReturn = mciSendString("set " & Jako & " audio all off", "", 0, 0)
                Else
                    iReturn = mciSendString("set " & Jako & " audio all on", "", 0, 0)
                End If
            End Set
        End Property
        Public WriteOnly Property LeftChannelMute As Boolean
            Set (mLeftChannel As Boolean)
                If mLeftChannel = True Then
                    iReturn = mciSendString("set " & Jako & " audio left off", "", 0, 0)
                Else
                    iReturn = mciSendString("set " & Jako & " audio left on", "", 0, 0)
                End If
            End Set
        End Property
        Public WriteOnly Property RightChannelMute As Boolean
            Set (mRighChannel As Boolean)
                If mRighChannel = True Then
                    iReturn = mciSendString("set " & Jako & " audio right off", "", 0, 0)
                Else
                    iReturn = mciSendString("set " & Jako & " audio right on", "", 0, 0)
                End If
            End Set
        End Property
        ''' <summary>
        ''' Always sends "play", so a paused or stopped device starts playing. The start point is
        ''' the current position minus the amount: at 3000 ms, rewinding 500 sends "from 2500". A
        ''' result below zero is sent unchanged.
        ''' </summary>
        Public WriteOnly Property RewindByMS As Integer
            Set (mAmmount As Integer) 
                iReturn = mciSendString("play " & Jako & " from " & (Me.PositionInMS - mAmmount), "", 0, 0)
            End Set
        End Property
        ''' <summary>
        ''' Same as RewindByMS in the other direction: at 3000 ms, forwarding 500 plays from 3500.
        ''' </summary>
        Public WriteOnly Property ForwardByMS As Integer
            Set (mAmmount As Integer)
                iReturn = mciSendString("play " & Jako & " from " & (Me.PositionInMS + mAmmount), "", 0, 0)
            End Set
        End Property
        Public ReadOnly Property IsDeviceReady() As Boolean
            Get
                iReturn = mciSendString("status " & Jako & " ready", sReturn, 128, 0)
                ' CBool accepts "true" or "false" text. There is no On Error here, so any other
                ' reply throws. The reply ends at its NUL; the buffer's old contents follow.
                Return CBool(Trim(sReturn.Split(Chr(0))(0)))
            End Get
        End Property
        ''' <summary>
        ''' Despite the name, this both reads and writes the mixer balance. The setter narrows to
        ''' Short: a value outside -32768..32767 throws, On Error Resume Next skips the call, and
        ''' the balance stays as it was. The getter has no such guard.
        ''' </summary>
        Public Property SetPlayerBalance As Integer
            Set (value As Integer)
                On Error Resume Next
                Hardware.Mixer.MixerControlling.SetBalance(CShort(value))
            End Set
            Get
                Return CShort(Hardware.Mixer.MixerControlling.GetBalance)
            End Get
        End Property
        ''' <summary>
        ''' Uses a 256-character buffer for the message. The mciGetErrorString result is ignored, so
        ''' the returned text is whatever the buffer holds afterwards.
        ''' </summary>
        Public Function GetError(ByVal ErrorCode As Integer) As String
            On Error Resume Next
            Dim sStringBuffer As New System.Text.StringBuilder(256)
            mciGetErrorString(ErrorCode, sStringBuffer, sStringBuffer.Capacity)
            Return sStringBuffer.ToString
        End Function
        ''' <summary>
        ''' Takes an alias rather than using Jako. A "where ... source" reply such as "0 0 640 480"
        ''' is split on runs of whitespace into Rectangle(0, 0, 640, 480). There is no On Error
        ''' here, so a reply that does not split into four numbers throws to the caller.
        ''' </summary>
        Public ReadOnly Property GetDefaultSizeLocation (ByVal Aliaso As String) As System.Drawing.Rectangle
            Get
                iReturn = mciSendString("where " & Aliaso & " source", sReturn, 128, 0)
                Dim Delit() As String = System.Text.RegularExpressions.Regex.Split(sReturn,"\s+")
                Return New Rectangle (CInt(Delit(0)), CInt(Delit(1)), CInt(Delit(2)), CInt(Delit(3)))
            End Get
        End Property
        Public Sub Pause()
            On Error Resume Next
            iReturn = mciSendString("pause " & Jako & "", "", 0, 0)
        End Sub
        ''' <summary>
        ''' Plays from the current position. On failure it records the error in VID.LastError and
        ''' closes every device, which clears Jako, so the caller must open again before playing.
        ''' </summary>
        Public Function ResumePlay() As Boolean
            On Error Resume Next
            iReturn = mciSendString("play " & Jako & "", "", 0, 0)
            If iReturn <> 0 Then
                VID.LastError = GetError(iReturn)
                CloseAllPlayback()
                Return False
            End If
            Return True
        End Function
    End Class 'End of shared class

    ''' <summary>
    ''' This type of device is able to play variety of different audio files formats
    ''' </summary>
    Public Class AudioMCIPlayer
        Inherits MCIShared 
        ''' <summary>
        ''' ID values raised in this class: 0 asks listeners for an answer through Data2, 1 comes
        ''' with Data1 = 58 after playback has been closed, and 2 follows a successful play.
        ''' </summary>
        Public Event Connection (ByVal ID As Byte, ByVal Data1 As Object, ByRef Data2 As Object)

        ''' <summary>
        ''' The short path goes into quotes in the open command, and the device type is picked from
        ''' the extension. On success the alias becomes this player's Jako and the file's facts are
        ''' read into AUD. Returns False after closing all devices when the open fails.
        ''' </summary>
        Public Function OpenAudio( ByVal FileToOpen As String, ByVal Aliaso As String) As Boolean
            On Error Resume Next
            Dim mString As StringBuilder = New StringBuilder(260)
            GetShortPathName(FileToOpen, mString, mString.Capacity)
            Dim shortfile As String = (mString.ToString)
            ' For example, "Song.MP3" lower-cases to ".mp3" and falls to Case Else, which opens it
            ' as mpegvideo. ".mid", ".midi" and ".mod" go to the sequencer.
            Select Case LCase(System.IO.Path.GetExtension(FileToOpen))
                Case ".avi"
                    Me.iReturn = mciSendString("open " & Chr(34) & shortfile & Chr(34) & " type aviaudio alias " & Aliaso, "", 0, 0)
                Case ".wav"
                    Me.iReturn = mciSendString("open " & Chr(34) & shortfile & Chr(34) & " type waveaudio alias " & Aliaso, "", 0, 0)
                Case ".mid", ".midi", ".mod"
                    Me.iReturn = mciSendString("open " & Chr(34) & shortfile & Chr(34) & " type sequencer alias " & Aliaso, "", 0, 0)
                Case Else
                    Me.iReturn = mciSendString("open " & Chr(34) & shortfile & Chr(34) & " type mpegvideo alias " & Aliaso, "", 0, 0)
            End Select
            If iReturn <> 0 Then
                AUD.LastError = GetError(iReturn)
                CloseAllPlayback()
                Return False
            End If
            DevID = mciGetDeviceID(Aliaso)
            ' A separate MCIMediaInfo instance queries the device through the alias alone and
            ' fills AUD, and its result is ignored. Its GetAudioInfo sets the alias to millisecond
            ' time format, so this player's later position values are in milliseconds.
            Dim FInfo As New MCIMediaInfo
            FInfo.GetAudioInfo(Aliaso, FileToOpen)
            FInfo = Nothing
            ' When the file was opened under an alias other than Jako, the device held under Jako
            ' is closed and the player goes on with the new device under Aliaso.
            If Aliaso <> Jako Then ClosePlayback() : Jako = Aliaso
            Return True
        End Function
        ''' <summary>
        ''' With seeking on, the device is set to milliseconds and plays between PlaybackSeeking's
        ''' bounds. For example, start 5000 and end 20000 send "play &lt;alias&gt; from 5000 to
        ''' 20000". An end of -1 or less plays from the start to the end of the media. Without
        ''' seeking, a plain "play" resumes from the current position. On success listeners get ID
        ''' 2.
        ''' </summary>
        Public Function PlayAudio() As Boolean
            On Error Resume Next
            If PlaybackSeeking.SeekingOn = True Then
                Me.iReturn = mciSendString("set " & Jako & " time format ms", "", 0, 0)
                If PlaybackSeeking.PlayEndMilliseconds > -1 Then
                    Me.iReturn = mciSendString("play " & Jako & " from " & PlaybackSeeking.PlayStartMilliseconds & " to " & PlaybackSeeking.PlayEndMilliseconds, "", 0, 0)
                Else
                    Me.iReturn = mciSendString("play " & Jako & " from " & PlaybackSeeking.PlayStartMilliseconds, "", 0, 0)
                End If
                If Me.iReturn <> 0 Then
                    AUD.LastError = GetError(Me.iReturn)
                End If
                ' A position of 0 right after the seek-play raises ID 0 with True in both data
                ' slots. A listener that leaves the answer True lets the method go on to the error
                ' check below.
                If Me.PositionInMS = 0 And PlaybackSeeking.SeekingOn = True Then
                    Dim sts As Object = True
                    ' Listeners answer through the by-reference Data2.
                    RaiseEvent Connection(0, sts, sts)
                    ' A False answer closes every device, raises ID 1 with 58, and returns False
                    ' before ID 2 is ever raised.
                    If CBool(sts) = False Then CloseAllPlayback() : RaiseEvent Connection(&H1, 58, 0) : Return False
                End If
            Else
                Me.iReturn = mciSendString("play " & Jako & "", "", 0, 0)
            End If
            ' In the seeking branch, the position query above is the last MCI call, so iReturn
            ' here holds that query's code. A failed seek-play is reported only through the
            ' LastError set earlier.
            If iReturn <> 0 Then
                AUD.LastError = GetError(iReturn)
                Return False
            End If
            RaiseEvent Connection(CByte(&H2), "", "")
            Return True
        End Function
    End Class
    ''' <summary>
    ''' This type of device is able to play most of the video files formats
    ''' </summary>
    Public Class VideoMCIPlayer
        Inherits MCIShared 
        Public Event Connection (ByVal ID As Byte, ByVal Data1 As Object, ByRef Data2 As Object)
        ''' <summary>
        ''' The hWnd window handle goes into the command as a number. A failure's text goes to
        ''' VID.LastError, and iReturn keeps the code.
        ''' </summary>
        Public Sub MovieWindow(ByVal hWnd As Integer) 
            On Error Resume Next
            ' This redirects an already-open device's video into hWnd and waits until MCI has done
            ' so.
            ' An empty reply buffer, not Nothing: Mono cannot hand a Nothing buffer back.
            Me.iReturn = mciSendString("window " & Jako & " handle " & hWnd & " wait", "", 0, 0)
            If iReturn <> 0 Then VID.LastError = GetError(iReturn)
        End Sub
        ''' <summary>
        ''' Opens a video file, reads its length, speed, frame rate and source size into VID, builds
        ''' VID.FormString, then raises Connection ID 2. With InWindow the movie is opened under
        ''' Jako as a child of hWnd. Otherwise it is opened under Aliaso in MCI's own window and
        ''' then becomes Jako. A failed open closes every device and returns False.
        ''' </summary>
        Public Function OpenMovie( ByVal FileToOpen As String, ByVal Aliaso As String, ByVal hWnd As Integer, ByVal InWindow As Boolean) As Boolean
            On Error Resume Next
            ResetVid()
            Dim shortfile As String = ""
            Dim mString As StringBuilder = New StringBuilder(260)
            GetShortPathName(FileToOpen, mString, mString.Capacity)
            shortfile = (mString.ToString)
            ' GetShortPathName leaves the buffer empty when it cannot produce a short name, and
            ' the long path is then used inside the quotes instead.
            If shortfile = "" Then shortfile = FileToOpen
            If InWindow = True Then
                ' The movie's facts below are read under the alias it is opened with.
                Aliaso = Jako
                Select Case LCase(System.IO.Path.GetExtension(FileToOpen))
                    Case ".avi"
                        ' "parent ... style child" makes MCI draw the video inside hWnd as a child
                        ' window. ".avi" uses avivideo, and every other extension uses mpegvideo.
                        Me.iReturn = mciSendString("open " & Chr(34) & shortfile & Chr(34) & " type avivideo alias " & Jako & " parent " & hWnd & " style child ", "", 0, 0)
                    Case Else
                        Me.iReturn = mciSendString("open " & Chr(34) & shortfile & Chr(34) & " type mpegvideo alias " & Jako & " parent " & hWnd & " style child ", "", 0, 0)
                End Select
            Else
                Select Case LCase(System.IO.Path.GetExtension(FileToOpen))
                    Case ".avi"
                        Me.iReturn = mciSendString("open " & Chr(34) & shortfile & Chr(34) & " type avivideo alias " & Aliaso, "", 0, 0)
                    Case Else
                        Me.iReturn = mciSendString("open " & Chr(34) & shortfile & Chr(34) & " type mpegvideo alias " & Aliaso, "", 0, 0)
                End Select
            End If
            If iReturn <> 0 Then
                VID.LastError = GetError(iReturn)
                CloseAllPlayback()
                Return False
            End If
            DevID = mciGetDeviceID(Jako)
            ' The time format must be set before the length query so that VID.Duration is in
            ' milliseconds. For example, 95400 ms gives Math.Round(95.4) = 95 seconds, shown as
            ' "00:01:35". Rounding is banker's, so 2500 ms becomes 2 seconds.
            Me.iReturn = mciSendString("set " & Aliaso & " time format ms", "", 0, 0)
            iReturn = mciSendString("status " & Aliaso & " length", sReturn, 128, 0)
            VID.Duration = CInt(Val(sReturn))
            VID.TimeLength = TimeSpan.FromSeconds(Math.Round(VID.Duration / 1000)).ToString()
            ' VID.FrameRate receives the device's speed reply, and the nominal frame rate reply
            ' goes into VID.Frequency.
            iReturn = mciSendString("status " & Aliaso & " speed", sReturn, 128, 0)
            VID.FrameRate = CInt(Val(sReturn))
            iReturn = mciSendString("status " & Aliaso & " nominal frame rate wait", sReturn, 128, 0)
            VID.Frequency = CInt(Val(sReturn))
            ' If GetDefaultSizeLocation throws, On Error Resume Next moves on and
            ' VID.MediaRectangle keeps its earlier value.
            VID.MediaRectangle = Me.GetDefaultSizeLocation(Aliaso)
            'Form data construction
            Dim FormatString As String = UCase(System.IO.Path.GetExtension(FileToOpen)).Remove(0,1)
            ' For example: "MP4 - W: 640 H: 480 - 00:01:35".
            VID.FormString = FormatString & " - W: " & VID.MediaRectangle.Width & " H: " & VID.MediaRectangle.Height & " - " & VID.TimeLength
            ' As in OpenAudio, a movie opened under another alias replaces the one under Jako.
            If Aliaso <> Jako Then ClosePlayback() : Jako = Aliaso
            RaiseEvent Connection(CByte(&H2), 0, 0)
            Return True
        End Function
        ''' <summary>
        ''' Follows the same seek-play, listener-check and ID 2 sequence as PlayAudio. Here the
        ''' listener check sits outside the seeking branch, but its condition still requires seeking
        ''' to be on.
        ''' </summary>
        Public Function PlayMovie() As Boolean
            On Error Resume Next
            If PlaybackSeeking.SeekingOn = True Then
                Me.iReturn = mciSendString("set " & Jako & " time format ms", "", 0, 0)
                If PlaybackSeeking.PlayEndMilliseconds > -1 Then
                    Me.iReturn = mciSendString("play " & Jako & " from " & PlaybackSeeking.PlayStartMilliseconds & " to " & PlaybackSeeking.PlayEndMilliseconds, "", 0, 0)
                Else
                    Me.iReturn = mciSendString("play " & Jako & " from " & PlaybackSeeking.PlayStartMilliseconds, "", 0, 0)
                End If
            End If
            If Me.PositionInMS = 0 And PlaybackSeeking.SeekingOn = True Then
                Dim sts As Object = True
                ' Listeners answer through the by-reference Data2.
                RaiseEvent Connection(0, sts, sts)
                If CBool(sts) = False Then CloseAllPlayback() : RaiseEvent Connection(&H1, 58, 0) : Return False
            End If
            ' Without seeking a plain "play" continues from the current position; a seek-play has
            ' already started, bounded by its end.
            If PlaybackSeeking.SeekingOn = False Then Me.iReturn = mciSendString("play " & Jako & "", "", 0, 0)
            ' As in PlayAudio, with seeking on, the last MCI call before this test is the position
            ' query, so iReturn reflects that query rather than the play.
            If iReturn <> 0 Then
                VID.LastError = GetError(iReturn)
                Return False
            End If
            RaiseEvent Connection(CByte(&H2), "", "")
            Return True
        End Function
        ''' <summary>
        ''' Sends "window ... state restore" to the window of the device under Jako.
        ''' </summary>
        Public Sub RestoreOriginalMovieState()
            On Error Resume Next
            Me.iReturn = mciSendString("window " & Jako & " state restore", "", 0, 0)
        End Sub
        ''' <summary>
        ''' Seeks to the start and then calls PlayMovie. With seeking on, PlayMovie replays from
        ''' PlaybackSeeking's start point rather than the true start.
        ''' </summary>
        Public Sub RestartMovie()
            On Error Resume Next
            Me.iReturn = mciSendString("seek " & Jako & " to start", "", 0, 0)
            PlayMovie()
        End Sub
        ''' <summary>
        ''' "put ... window at" takes left, top, width and height in that order, each separated by a
        ''' space.
        ''' </summary>
        Public Sub SetMovieSizeLocation (ByVal LeftPos As Integer,ByVal Top As Integer,ByVal Width As Integer,ByVal Height As Integer) 
            On Error Resume Next
            Me.iReturn = mciSendString("put " & Jako & " window at " & LeftPos & " " & Top & " " & Width & " " & Height, "", 0, 0)
        End Sub
    End Class
    ''' <summary>
    ''' This type of MCI device is able to play audio cd music. Only 1 Cd drive at time can be used per class
    ''' </summary>
    Public Class CDMCIPlayer
        Inherits MCIShared 
        Public Event Connection (ByVal ID As Byte, ByVal Data1 As Object, ByRef Data2 As Object)   
        ''' <summary>
        ''' SetTimeFormat maps MS to "milliseconds" and MSF and TMSF to their MCI names.
        ''' </summary>
        Private Enum TimeFormat
            MS
            MSF
            TMSF
        End Enum
        ''' <summary>
        ''' Absolute disc position, in milliseconds, where the selected track begins. PositionCDInMS
        ''' subtracts it on read and adds it on write, so callers work in track-relative time.
        ''' </summary>
        Private Offset As Integer ' total audio time in a repro of disc ( pre gap include )
        ''' <summary>
        ''' Only the first three characters are used, so "D:\Track03.cda" opens drive "d:\". The
        ''' device is shareable under the fixed alias "cd". Jako is set to "cd" even when the open
        ''' fails.
        ''' </summary>
        Public Sub OpenDevice( ByVal FileToOpen As String) 
            On Error Resume Next
            iReturn = mciSendString("open " & Chr(34) & LCase(Left(FileToOpen, 3)) & Chr(34) & " type cdaudio alias cd wait shareable", "", 0, 0)
            If iReturn <> 0 Then AUD.LastError = GetError(iReturn)
            Jako = "cd" 'Set it to the default cd. Note that the Beta version can only handle ONE cd at time.
            ' VolumeLevel sets iReturn itself, so the next test checks the volume query. When that
            ' query fails, 1000 is reported instead.
            Dim InitialVolume As Object = VolumeLevel
            If iReturn <> 0 Then AUD.LastError = GetError(iReturn) : InitialVolume = CInt(1000)
            ' Listeners get ID 2 with the mixer balance in Data1 and the starting volume in Data2.
            ' If the balance getter throws, On Error Resume Next skips the event.
            RaiseEvent Connection(CByte(2), SetPlayerBalance, InitialVolume)
        End Sub
        ''' <summary>
        ''' Opens the drive, finds the track start, and either plays from PlaybackSeeking's start
        ''' point inside the track or plays from the track start onwards. Returns False only when
        ''' listeners refuse or the plain play fails.
        ''' </summary>
        Public Function PlayCDTrack( ByVal FileToOpen As String) As Boolean 
            On Error Resume Next
            OpenDevice(FileToOpen)
            Dim fnoext As String = Path.GetFileNameWithoutExtension(FileToOpen)
            ' "Track03" becomes "03" and then 3. String.Replace is case-sensitive even under
            ' Option Compare Text, so "track03" keeps its text. CShort then throws, the assignment
            ' is skipped, and tn stays 0.
            Dim tn As Int16 = CShort(fnoext.Replace("Track", ""))
            ' The seek needs TMSF so that the bare number means a track. The switch to
            ' milliseconds that follows makes the position reply the track's absolute start, for
            ' example 184000, which becomes Offset.
            SetTimeFormat(TimeFormat.TMSF)
            Me.iReturn = mciSendString("seek cd to " & tn.ToString(), "", 0, 0)
            SetTimeFormat(TimeFormat.MS)
            Me.iReturn = mciSendString("status cd position", sReturn, sReturn.Length, 0)
            Offset = CInt(Val(sReturn))
            If PlaybackSeeking.SeekingOn = True Then
                ' Playback starts at PlayStartMilliseconds plus Offset. A reading of 0 when a
                ' positive start was requested raises the ID 0 question to listeners.
                PositionCDInMS = PlaybackSeeking.PlayStartMilliseconds
                If PositionCDInMS = 0 And PlaybackSeeking.PlayStartMilliseconds >0 Then
                    Dim sts As Object = True
                    ' Listeners answer through the by-reference Data2.
                    RaiseEvent Connection(0, sts, sts)
                    If CBool(sts) = False Then CloseAllPlayback() : RaiseEvent Connection(&H1, 58, 0) : Return False
                End If
                ' The seeking path returns here without raising ID 2.
                Return True
            End If
            ' A "play" with no "to" runs from the sought track start until the end of the disc.
            Me.iReturn = mciSendString("play cd", "", 0, 0)
            If iReturn <> 0 Then
                AUD.LastError = GetError(iReturn)
                Return False
            End If
            RaiseEvent Connection(CByte(2), CInt(0), 0)
            Return True
        End Function
        ''' <summary>
        ''' Goes straight to the mixer with no On Error, so a failure there throws to the caller.
        ''' </summary>
        Public Property CDBalance As Int16
            Set(value As Int16)
                Hardware.Mixer.MixerControlling.SetBalance(value)
            End Set
            Get
                Return CShort(Hardware.Mixer.MixerControlling.GetBalance)
            End Get
        End Property
        ''' <summary>
        ''' ForMute is passed to the mixer's SetVolume only. The getter ignores it.
        ''' </summary>
        Public Property VolumeCDLevel(Optional ByVal ForMute As Boolean = False) As Integer
            Set(value As Integer)
                Hardware.Mixer.MixerControlling.SetVolume(value, ForMute)
            End Set
            Get
                Return Hardware.Mixer.MixerControlling.GetVolume
            End Get
        End Property
        Public Sub PausePlayback()
            On Error Resume Next
            Me.iReturn = mciSendString("pause cd", "", 0, 0)
        End Sub
        Public Sub ResumePlayback()
            On Error Resume Next
            Me.iReturn = mciSendString("resume cd", "", 0, 0)
        End Sub
        ''' <summary>
        ''' Stops the disc and then closes every device, which clears Jako. OpenDevice must run
        ''' again before further CD commands.
        ''' </summary>
        Public Sub PlayerStop()
            On Error Resume Next
            iReturn = mciSendString("stop cd", "", 0, 0)
            CloseAllPlayback()
        End Sub
        ''' <summary>
        ''' The getter turns the absolute position into track time: 190500 - 184000 = 6500. The
        ''' setter adds Offset, so asking for 10000 plays from 194000. Math.Abs turns a negative sum
        ''' positive: -190000 + 184000 gives 6000.
        ''' </summary>
        Public Property PositionCDInMS() As Double
            Get
                iReturn = mciSendString("status cd position", sReturn, sReturn.Length, 0)
                Return CInt(Val(sReturn)) - Offset
            End Get
            Set (Position As Double)
                Position = Math.Abs(Position + Offset)
                Me.iReturn = mciSendString("play cd from " + CStr(Position), "", 0, 0)
                If Me.iReturn <> 0 Then AUD.LastError = GetError(Me.iReturn)
            End Set
        End Property
        ''' <summary>
        ''' Builds "set cd time format" followed by the chosen keyword and returns the MCI code
        ''' directly without storing it in iReturn. Both callers ignore the result. The MSF and TMSF
        ''' keywords carry "wait".
        ''' </summary>
        Private Function SetTimeFormat(ByVal TF As TimeFormat) As Integer
            On Error Resume Next
            Dim tformat As String
            Dim mString As String = "set cd time format "
            Select Case TF
                Case TimeFormat.MS
                    tformat = "milliseconds"
                Case TimeFormat.MSF
                    tformat = "msf wait"
                Case TimeFormat.TMSF
                    tformat = "tmsf wait"
                Case Else
                    tformat = "tmsf wait"
            End Select
            mString = mString & " " & tformat
            Return mciSendString(mString, sReturn, sReturn.Length, 0)
        End Function
    End Class
    ''' <summary>
    ''' Opens media under a caller-chosen alias and reads its facts into AUD or VID without touching
    ''' Jako. A player's open passes its own alias to GetAudioInfo here.
    ''' </summary>
    Public Class MCIMediaInfo
        Inherits MCIShared 
        ''' <summary>
        ''' Differs from AudioMCIPlayer.OpenAudio in three ways: it falls back to the long path,
        ''' ".mod" goes to mpegvideo, and a failed open closes only this alias.
        ''' </summary>
        Public Function OpenAudio (ByVal Aliaso As String, ByVal FileToOpen As String) As Boolean
            On Error Resume Next
            Dim shortfile As String = ""
            Dim mString As StringBuilder = New StringBuilder(1024)
            GetShortPathName(FileToOpen, mString, mString.Capacity)
            shortfile = (mString.ToString)
            If shortfile = "" Then shortfile = FileToOpen
            Select Case LCase(System.IO.Path.GetExtension(FileToOpen))
                Case ".avi"
                    Me.iReturn = mciSendString("open " & Chr(34) & shortfile & Chr(34) & " type aviaudio alias " & Aliaso, "", 0, 0)
                Case ".wav"
                    Me.iReturn = mciSendString("open " & Chr(34) & shortfile & Chr(34) & " type waveaudio alias " & Aliaso, "", 0, 0)
                Case ".mid", ".midi"
                    Me.iReturn = mciSendString("open " & Chr(34) & shortfile & Chr(34) & " type sequencer alias " & Aliaso, "", 0, 0)
                Case Else
                    Me.iReturn = mciSendString("open " & Chr(34) & shortfile & Chr(34) & " type mpegvideo alias " & Aliaso, "", 0, 0)
            End Select
            If iReturn <> 0 Then
                AUD.LastError = GetError(iReturn)
                ClosePlaybackAlias(Aliaso)
                Return False
            End If
            Return True
        End Function
        '###################################################################################
        Public Function GetAudioInfo (ByVal Aliaso As String, ByVal FileToOpen As String) As Boolean
            On Error Resume Next
            ResetAud()
            Me.iReturn = mciSendString("set " & Aliaso & " time format ms", "", 0, 0)
            'Using string status
            Me.iReturn = mciSendString("status " & Aliaso & " length", sReturn, 128, 0)
            AUD.Duration = CInt(Val(sReturn))
            Me.iReturn = mciSendString("status " & Aliaso & " bitspersample", sReturn, 128, 0)
            AUD.Bitrate = CInt(Val(sReturn))
            Me.iReturn = mciSendString("status " & Aliaso & " channels", sReturn, 128, 0)
            AUD.StereoModeVal = CShort(Val(sReturn))
            Select Case AUD.StereoModeVal
                Case 0 : AUD.StereoMode = ""
                Case 1 : AUD.StereoMode = "Mono"
                Case 2 : AUD.StereoMode = "Stereo"
            End Select
            ' A missing file makes GetFileInfo throw, and On Error Resume Next leaves AUD.Size
            ' unchanged.
            AUD.Size = My.Computer.FileSystem.GetFileInfo(FileToOpen).Length
            AUD.TimeLength = TimeSpan.FromSeconds(Math.Round(AUD.Duration / 1000)).ToString()
            AUD.Samples = AUD.Duration
            AUD.Frequency = AUD.Frequency
            ConstructFormString(TranslateExtToFileType(FileToOpen))
            ' True only for a positive length, yet AUD has been filled either way.
            If AUD.Duration > 0 Then Return True Else Return False
        End Function
        ''' <summary>
        ''' Makes the same queries as GetAudioInfo but writes them into VID. The "bitspersample"
        ''' reply lands in VID.FrameRate.
        ''' </summary>
        Public Function GetVideoInfo (ByVal Aliaso As String, ByVal FileToOpen As String) As Boolean
            On Error Resume Next
            ResetVid()
            Me.iReturn = mciSendString("set " & Aliaso & " time format ms", "", 0, 0)
            'Using string status
            Me.iReturn = mciSendString("status " & Aliaso & " length", sReturn, 128, 0)
            VID.Duration = CInt(Val(sReturn))
            Me.iReturn = mciSendString("status " & Aliaso & " bitspersample", sReturn, 128, 0)
            VID.FrameRate = CInt(Val(sReturn))
            Me.iReturn = mciSendString("status " & Aliaso & " channels", sReturn, 128, 0)
            VID.StereoModeVal = CShort(Val(sReturn))
            Select Case VID.StereoModeVal
                Case 0 : VID.StereoMode = ""
                Case 1 : VID.StereoMode = "Mono"
                Case 2 : VID.StereoMode = "Stereo"
            End Select
            VID.Size = My.Computer.FileSystem.GetFileInfo(FileToOpen).Length
            VID.TimeLength = TimeSpan.FromSeconds(Math.Round(VID.Duration / 1000)).ToString()
            VID.Samples = CLng(VID.Duration)
            VID.Frequency = VID.Frequency
            ' IIf evaluates both branches every time. For example, with FrameRate 16, StereoMode
            ' "Stereo" and Frequency 0 this gives "AVI - Bitrate: 16 Channel: Stereo Duration:
            ' 00:01:35". A FrameRate of 0 puts " -" there instead.
            VID.FormString = UCase(System.IO.Path.GetExtension(FileToOpen)).Remove(0,1) & CStr(IIf(VID.FrameRate > 0, " - Bitrate: " & VID.FrameRate.ToString, " -")) & CStr(IIf( VID.StereoMode > "","" & " Channel: " & VID.StereoMode ,"")) & CStr(IIf( VID.Frequency > 0, " Frequency: " & CStr(VID.Frequency), "")) & " Duration: " & VID.TimeLength
            If VID.Duration > 0 Then Return True Else Return False
        End Function
    End Class
End Class
