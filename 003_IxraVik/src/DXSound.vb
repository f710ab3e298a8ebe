' Defines a nested player class, PlayerDirectSound, on top of DirectXEffect, which supplies shared
' error-code and effect enumerations and a range check. Starting a CD track goes through
' StartCDPlayback into StartMasterPlayback, which calls PlayerStop (StopSound, then CloseSound)
' and then resets volume through the VolumePlay property, which forwards to SetPlayerVolume.
' Equalizer state is a private flag that only the EqualizerEnable setter writes and that
' SetEqualizerSettings reads before passing a band gain on. Many routines run under On Error
' Resume Next, so a runtime error moves execution to the next statement instead of reaching the
' caller. Option Compare Text makes string comparisons in this file case-insensitive.
Option Compare Text

Imports DirectShowLib

''' <summary>
''' Serves as a container: both classes are nested, so outside code refers to them as
''' DXSound.PlayerDirectSound and DXSound.DirectXEffect.
''' </summary>
Public Class DXSound

#Region "Declarations"

    ''' <summary>
    ''' Inheriting DirectXEffect gives this class the nested enumerations and the Friend Shared
    ''' CheckParam, although signatures here still qualify the enums with DirectXEffect.
    ''' </summary>
    Public Class PlayerDirectSound
        Inherits DirectXEffect

#Region "Properties"
        ''' <summary>
        ''' Starts False, so SetEqualizerSettings forwards nothing until EqualizerEnable is set to
        ''' True; the EqualizerEnable setter is the only code that writes it.
        ''' </summary>
        Private bEqualizerEnabled As Boolean
        Private bEAXEnabled As Boolean
        Private bDirectXEnabled As Boolean

        ''' <summary>
        ''' Protected so derived classes can set it; EnableTimer copies it into a local Byte.
        ''' </summary>
        Protected NumerTimer As Byte

#End Region

#Region "Methods"

        Public Event PlaybackProgress(ByVal pPercent As Short, ByVal CurrentMilisec As Long, ByVal LeftMilisec As Long)
        ''' <summary>
        ''' ByRef lets a handler replace the Description string, and the raising code then sees the
        ''' replacement after RaiseEvent returns.
        ''' </summary>
        Public Event PlayError(ByRef Description As String)

        ''' <summary>
        ''' All three parameters are ByRef, so handlers can change ID, Data1 and Data2 as the raiser
        ''' sees them.
        ''' </summary>
        Public Event Connection(ByRef ID As Byte, ByRef Data1 As String, ByRef Data2 As Integer)




#Region "Sound Routines, main functions"


        ''' <summary>
        ''' Stops and closes the current sound, then sets volume to 100 through VolumePlay; no
        ''' Return is reached, so the Boolean result stays at its default, False.
        ''' </summary>
        Public Function StartMasterPlayback(ByVal MediaFile As String) As Boolean


            ' Lets the volume reset still run if PlayerStop raises an error.
            On Error Resume Next


            ' Called without arguments, so ClearSeek takes its default of True.
            PlayerStop()

            ' Goes through the VolumePlay setter, which passes 100 on to SetPlayerVolume.
            VolumePlay = 100


        End Function

        Public Property BufferLength() As Short
            Get


            End Get
            Set(ByVal Value As Short)


            End Set
        End Property

        Public Property PlaybackPosition() As Integer
            Get


            End Get
            Set(ByVal Value As Integer)


            End Set
        End Property

        Private Sub SeekSound(ByVal Position As Integer)

        End Sub

        Private Function LastError() As Short
            On Error Resume Next

        End Function

        ''' <summary>
        ''' Integer-backed, so stored numbers 0 to 3 convert directly to a layout for
        ''' SetOutputSpeakersConfig.
        ''' </summary>
        Public Enum enumSpeakersConfig As Integer
            SPEAKERS_STEREO = 0
            SPEAKERS_QUADRAPHONIC = 1
            SPEAKERS_5_1 = 2
            SPEAKERS_7_1 = 3
        End Enum

        Private Function PlaySound() As Short
            On Error Resume Next

        End Function
        Private Sub CloseSound()
            On Error Resume Next


        End Sub
        Private Sub StopSound()
            On Error Resume Next

        End Sub
        ''' <summary>
        ''' Results use DirectXEffect.enumErrorCodes: 0 means success, negative values name
        ''' failures.
        ''' </summary>
        Public Function SetPlayerOutputDevice(ByVal nOutputIndex As Short) As DirectXEffect.enumErrorCodes


        End Function

        Public Function PauseSound() As DirectXEffect.enumErrorCodes


        End Function

        Public Function ResumeSound() As DirectXEffect.enumErrorCodes


        End Function

        Public Function SetEqualizerBand(ByVal nBandIndex As Short, ByVal dwFrequency As UInteger, ByVal nBandwidthHz As Short, ByVal bSet As Boolean) As DirectXEffect.enumErrorCodes


        End Function

        Public Function SetEqualizerBandGain(ByVal nBandIndex As Short, ByVal nGainDecibel As Short) As DirectXEffect.enumErrorCodes


        End Function

        Public Function SetOutputSpeakersConfig(ByVal nNewConfig As enumSpeakersConfig) As DirectXEffect.enumErrorCodes


        End Function
        Public Function SetRatePerc(ByVal fRatePerc As Single) As DirectXEffect.enumErrorCodes


        End Function
        Public Function SetPitch(ByVal nPitch As Short) As DirectXEffect.enumErrorCodes


        End Function

        ''' <summary>
        ''' Unlike its neighbours it returns a Short; VolumeBalance discards that result.
        ''' </summary>
        Public Function SetPlayerBalance(ByVal nValue As Integer) As Short


        End Function

        Public Function SetTempoPerc(ByVal fTempoPerc As Single) As DirectXEffect.enumErrorCodes


        End Function

        Private Function GetSoundDuration() As Integer


        End Function

        Public Function ReadSoundInfo() As Short


        End Function

        Public Function SetPlayerVolume(ByVal vValue As Integer) As Integer


        End Function

        Public Function GetPlayerVolume() As Integer


        End Function

        ''' <summary>
        ''' Hands MediaFile to StartMasterPlayback and returns its Boolean; SeekTo defaults to -1
        ''' when omitted.
        ''' </summary>
        Public Function StartCDPlayback(ByVal MediaFile As String, Optional ByRef SeekTo As Integer = -1) As Boolean


            On Error Resume Next


            Return StartMasterPlayback(MediaFile)

        End Function

        Public Function StartInternetPlayback(ByVal MediaFile As String, Optional ByRef SeekTo As Integer = -1) As Boolean

            On Error Resume Next


        End Function


        Public Function GetStreamFileData() As Boolean
            On Error Resume Next

        End Function

        Public Function StartStreamPlayback(ByVal MediaFile As String) As Boolean


        End Function

#End Region

        ''' <summary>
        ''' The getter narrows GetPlayerVolume's Integer to Short; if that conversion overflows,
        ''' Resume Next skips the Return and the getter yields 0.
        ''' </summary>
        Public Property VolumePlay() As Short
            Get

                On Error Resume Next

                Return GetPlayerVolume()
            End Get
            Set(ByVal Value As Short)

                On Error Resume Next



                ' The Short widens to Integer, and the returned Integer is discarded.
                SetPlayerVolume(Value)

            End Set
        End Property

        ''' <summary>
        ''' Get reports the constant 50 whatever Set last passed; reading the property back does not
        ''' reflect SetPlayerBalance.
        ''' </summary>
        Public Property VolumeBalance() As Short
            Get
                On Error Resume Next


                Return 50
            End Get
            Set(ByVal Value As Short)

                On Error Resume Next


                SetPlayerBalance(Value)

            End Set
        End Property


        ''' <summary>
        ''' Stops before closing; under Resume Next, CloseSound still runs if StopSound fails.
        ''' ClearSeek is not consulted here.
        ''' </summary>
        Public Sub PlayerStop(Optional ByVal ClearSeek As Boolean = True)


            On Error Resume Next

            StopSound()
            CloseSound()


        End Sub

        Public Sub DisableTimer()

        End Sub

        Public Sub EnableTimer()


            On Error Resume Next

            Dim lNum As Byte

            lNum = NumerTimer

        End Sub

        ''' <summary>
        ''' Percent is ByRef, so a callee could write back to the caller's variable; DisableTimer
        ''' runs first.
        ''' </summary>
        Public Sub SeekTo(ByRef Percent As Integer)


            On Error Resume Next


            DisableTimer()

        End Sub

        ''' <summary>
        ''' Forwards the gain only while the equalizer flag is True; for example, with
        ''' EqualizerEnable False, SetEqualizerSettings(3, 6) changes nothing and reports nothing,
        ''' and the enumErrorCodes result of SetEqualizerBandGain is dropped in any case.
        ''' </summary>
        Public Sub SetEqualizerSettings(ByVal NrEq As Short, ByRef Dane As Short)
            On Error Resume Next
            If bEqualizerEnabled = True Then SetEqualizerBandGain(NrEq, Dane)

        End Sub

        ''' <summary>
        ''' Pauses and then resumes, in that order, discarding both error codes; Resume Next keeps
        ''' ResumeSound running if PauseSound fails.
        ''' </summary>
        Public Sub ChangeSoundCard()

            On Error Resume Next

            PauseSound()
            ResumeSound()

        End Sub

        Public Sub ChangeSpeakers()

            On Error Resume Next


        End Sub

#Region "Properties"
        ''' <summary>
        ''' Overridable, so a derived player can intercept enabling; the getter sets its result by
        ''' assigning to the property name.
        ''' </summary>
        Public Overridable Property EqualizerEnable() As Boolean
            Get

                On Error Resume Next

                EqualizerEnable = bEqualizerEnabled

            End Get
            Set(ByVal value As Boolean)

                On Error Resume Next


                bEqualizerEnabled = value

            End Set
        End Property

        Public Sub EAXEnable(ByVal NrEffect As Short, ByVal vReverb As Single, ByVal vDecay As Single, ByVal vRatio As Single, ByVal vWet As Single)

        End Sub

        ''' <summary>
        ''' DXEffekts.DX_NO_EFFECT (-1) is the value for no effect; 0 to 8 select individual
        ''' effects.
        ''' </summary>
        Public Sub EnableDXEffect(ByVal NrEffect As DirectXEffect.DXEffekts)

        End Sub

        Public Sub PlayerPause()

        End Sub

        ''' <summary>
        ''' WriteOnly: the Short widens to Single for SetTempoPerc, so 110 arrives as 110.0, and the
        ''' error code is discarded.
        ''' </summary>
        Public WriteOnly Property SetPlaybackSpeed() As Short
            Set(ByVal Value As Short)
                SetTempoPerc(Value)

            End Set
        End Property

        ''' <summary>
        ''' Same widening as SetPlaybackSpeed, into SetRatePerc.
        ''' </summary>
        Public WriteOnly Property SetPlaybackRate() As Short
            Set(ByVal Value As Short)

                SetRatePerc(Value)

            End Set
        End Property


        ''' <summary>
        ''' Passes the Short unchanged to SetPitch and drops its enumErrorCodes result.
        ''' </summary>
        Public WriteOnly Property SetPlaybackPitch() As Short
            Set(ByVal Value As Short)

                SetPitch(Value)

            End Set
        End Property

#End Region

        ''' <summary>
        ''' Reads the file data with CloseFile False and fills file data only on success; since
        ''' ReadDJData returns True, FillFileData runs and True is returned, even if FillFileData
        ''' errors under Resume Next.
        ''' </summary>
        Public Function OpenAudioFileForProcess(ByVal FileToRead As String, ByVal OpenFor As Byte) As Boolean
            On Error Resume Next


            If ReadDJData(FileToRead, OpenFor, False) = True Then

                FillFileData(FileToRead)
                Return True

            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' CloseFile defaults to True for direct callers, while OpenAudioFileForProcess passes
        ''' False; the result is True whatever the arguments.
        ''' </summary>
        Public Function ReadDJData(ByVal FileToRead As String, ByVal OpenFor As Byte, Optional ByVal CloseFile As Boolean = True) As Boolean

            On Error Resume Next

            Return True
        End Function

        Public Sub FillFileData(ByVal AudioFilePath As String)

        End Sub

#End Region


    End Class

#End Region

    ''' <summary>
    ''' Base of PlayerDirectSound; holds shared enumerations, an IAMDirectSound field and a range
    ''' check.
    ''' </summary>
    Public Class DirectXEffect

#Region "Declarations"

#Region "Enumerations"
        ''' <summary>
        ''' Success is NOERROR = 0, failures span -1 to -120, and the one positive member,
        ''' WARNING_TRIGGER_REMOVED = 1, is a warning, so result &lt; 0 tests for failure. Values
        ''' are explicit, so -99 listed before -98 does not change either number.
        ''' </summary>
        Public Enum enumErrorCodes As Integer
            NOERROR = 0
            ERR_INVALID_PLAYER = -1
            ERR_NOT_ENOUGH_MEMORY = -2
            ERR_VALUE_OUT_OF_RANGE = -3
            ERR_INVALID_WINDOW = -4
            ERR_INVALID_DS_CARD = -5
            ERR_INVALID_FILE = -6
            ERR_INVALID_PLAYLIST_FILE = -7
            ERR_CANNOT_CREATE_FILE = -8
            ERR_INVALID_SOURCE_POS = -9
            ERR_INVALID_DEST_POS = -10
            ERR_INVALID_MIXER = -11
            ERR_FX_EFFECT_UNAVAILABLE = -12
            ERR_BUFFERING = -13
            ERR_ALREADY_INITIALIZED = -14
            ERR_INTERNET_UNAVAILABLE = -15
            ERR_TIMEOUT = -16
            ERR_EAX_UNAVAILABLE = -17
            ERR_DMOFX_UNAVAILABLE = -18
            ERR_DIRECTX_OLDER = -19
            ERR_SOUND_NOT_LOADED = -20
            ERR_INVALID_FORMAT = -21
            ERR_INVALID_DRIVER = -22
            ERR_CANNOT_LOAD_FOR_MIXING = -23
            ERR_NOT_LOADED_FOR_MIXING = -24
            ERR_CHANGING_TEMPO = -25
            ERR_CHANGING_RATE = -26
            ERR_CHANGING_PITCH = -27
            ERR_EQUALIZER_BAND_UNAVAILABLE = -28
            ERR_FEEDBACK_ALREADY_AVAILABLE = -29
            ERR_FEEDBACK_NOT_CREATED = -30
            ERR_CANNOT_FADE_ON_SAME_PLAYER = -31
            ERR_FADER_NOT_READY = -32
            ERR_TRIGGER_ALREADY_EXISTS = -33
            ERR_TRIGGER_NOT_FOUND = -34
            ERR_INVALID_CD_DRIVE = -35
            ERR_CD_DRIVE_NOT_READY = -36
            ERR_CD_INVALID_TRACK = -37
            ERR_CD_INVALID_ACTION = -38
            ERR_CD_INVALID_IDENTIF_CODE = -39
            ERR_CD_IDENTIF_UNAVAIL = -40
            ERR_CD_TRACK_NOAUDIO = -41
            ERR_CD_DRIVE_BUSY = -42
            ERR_CANNOT_FADE_PLAYER_A = -43
            ERR_CANNOT_FADE_PLAYER_B = -44
            ERR_CANNOT_FADE_SMALL_SONGS = -45
            ERR_FADER_BOTH_PLAYING = -46
            ERR_CANNOT_LOAD_FOR_FADING = -47
            ERR_INFO_UNAVAILABLE = -48
            ERR_NOT_INITIALIZED = -49
            ERR_INVALID_INPUT_DEVICE = -50
            ERR_INVALID_INPUT_CHANNEL = -51
            ERR_INVALID_RECORDER = -52
            ERR_INVALID_INPUT_FORMAT = -53
            ERR_OPENING_REC_SILENCE_LOGFILE = -54
            ERR_CD_COVER_URL_NOT_AVAILABLE = -55
            ERR_CD_COVER_FILE_NOT_AVAILABLE = -56
            ERR_CDDB_QUERY_FAILED = -57
            ERR_CDDB_INFO_NOT_AVAIL = -58
            ERR_CDDB_DATA_NOT_AVAIL = -59
            ERR_CDDB_SERVERS_NOT_AVAIL = -60
            ERR_CDDB_CONNECTION_FAILURE = -61
            ERR_CD_MCI_ERROR = -62
            ERR_INTERNET_NOT_CONNECTED = -63
            ERR_RECORDER_BUSY = -64
            ERR_SOUND_WAVEFORM_NOT_ANALYSED = -65
            ERR_SPEAKERS_DISABLED = -66
            ERR_SPEAKER_REAR_UNSUPPORTED = -67
            ERR_SPEAKER_CENTER_LFE_UNSUPPORTED = -68
            ERR_SPEAKER_REAR_CENTER_UNSUPPORTED = -69
            ERR_SPEAKER_NEEDS_MONO = -70
            ERR_INVALID_SPEAKERS_CONFIG = -71
            ERR_SOUND_WAV_NOT_IN_MEMORY = -72
            ERR_RECORDER_EMPTY = -73
            ERR_REVERSED_SOUND_NOT_AVAIL = -74
            ERR_INVALID_EQUALIZER_FILE = -75
            ERR_EQUALIZER_BAND_NOT_AVAIL = -76
            ERR_ACM_CODEC_FORMAT_UNSUPPORTED = -77
            ERR_ACM_CODEC_CANCEL = -78
            ERR_WAV_DATA_NOT_ENOUGH_ROOM = -79
            ERR_INVALID_POSITION = -80
            ERR_NO_SELECTION_AVAIL = -81
            ERR_INVALID_EXPORT_SETTINGS = -82
            ERR_ENCODER_NOT_AVAILABLE = -83
            ERR_ENCODER_ERROR = -84
            ERR_CANNOT_MIX_REMOTE_URL = -85
            ERR_FTP_CONNECTION_FAILED = -86
            ERR_FTP_DIRECTORY_NOT_FOUND = -87
            ERR_FTP_UPLOAD_FAILURE = -88
            ERR_FTP_UPLOAD_CANCELED = -89
            ERR_SOCKET_NOT_AVAILABLE = -90
            ERR_DSP_INVALID_DLL = -91
            ERR_DSP_FUNCTION_NOT_AVAIL = -92
            ERR_DSP_INVALID_ID = -93
            ERR_DSP_FAILURE = -94
            ERR_DSP_IS_NOT_EXTERNAL = -95
            ERR_REVERSE_NOT_AVAILABLE = -96
            ERR_MEMORY_REC_SESSION = -97
            ERROR_TOO_MANY_PLAYERS = -99
            ERR_UNAVAIL_EDITION = -98
            ERR_GENERIC = -100
            ERR_VST_FILE_NOT_FOUND = -101
            ERR_VST_INVALID_ID = -102
            ERR_VST_FAILURE = -103
            ERR_VST_NOT_LOADED = -104
            ERR_VST_NOT_COMPATIBLE = -105
            ERR_VST_NO_EDITOR_AVAIL = -106
            ERR_VST_EDITOR_IS_VISIBLE = -107
            ERR_VST_INVALID_PROGRAM = -108
            ERR_INVALID_EDITOR = -109
            ERR_EDITOR_BUSY = -110
            ERR_EDITOR_EMPTY = -111
            ERR_ALREADY_EXISTS = -112
            ERR_NOT_FOUND = -113
            ERR_PLAYER_BUSY = -114
            ERR_DELAYED_PLAYBACK_OVERLAP = -115
            ERR_NO_UNDO_AVAILABLE = -116
            ERR_RAW_PCM_WITHOUT_HEADER = -117
            ERR_INCOHERENT_REC_SESSION = -118
            ERR_INVALID_FILTER_NAME = -119
            ERR_INVALID_FILTER_TYPE = -120

            WARNING_TRIGGER_REMOVED = 1
        End Enum
        ''' <summary>
        ''' Numbers 0 to 8 pick an effect, for example DX_PARAMEQ = 7; -1 means none.
        ''' </summary>
        Public Enum DXEffekts
            DX_NO_EFFECT = -1
            DX_CHORUS = 0
            DX_COMPRESSOR = 1
            DX_DISTORTION = 2
            DX_ECHO = 3
            DX_FLANGER = 4
            DX_GARGLE = 5
            DX_I3DL2REVERB = 6
            DX_PARAMEQ = 7
            DX_REVERB = 8
        End Enum

#End Region

        ''' <summary>
        ''' Dim at class level is Private, so PlayerDirectSound cannot reach this DirectShowLib
        ''' interface field directly.
        ''' </summary>
        Dim DS As IAMDirectSound


#End Region

        ''' <summary>
        ''' Shared, so it is called on the class with a DXEffekts value and needs no instance.
        ''' </summary>
        Public Shared Sub GetEffectProperties(ByVal ef As DXEffekts)

        End Sub

#Region "Verifications (Internal)"
        ''' <summary>
        ''' Bounds are inclusive: CheckParam("Rate", 150, 0, 100) throws ArgumentException with
        ''' message "The value of Rate (150) must be in the range 0 - 100", while 0 or 100 pass. A
        ''' NaN value fails both comparisons and is accepted. Friend Shared keeps it callable within
        ''' the assembly without an instance.
        ''' </summary>
        Friend Shared Sub CheckParam(ByVal ParamName As String, ByVal value As Single, ByVal minValue As Single, ByVal maxValue As Single)

            If value < minValue OrElse value > maxValue Then
                ' The & operator turns the Single values into text with the current culture's
                ' number format.
                Throw New ArgumentException(
                        "The value of " & ParamName & " (" & value & ") must be in the range " & minValue & " - " & maxValue)
            End If
        End Sub

#End Region


    End Class


End Class
