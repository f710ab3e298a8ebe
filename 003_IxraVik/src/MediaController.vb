' Holds the application's shared playback state in one static PlaybackModel, together with the
' enums that describe it: loop and fit modes, screen placement, the window that started playback
' and the kind of player. CurrentPlayFocus maps between form names and the ControlFocus field of
' that shared state. It reads through M.AsgFormaToName and writes through a name-by-name Select
' Case. Because of Option Compare Text, the name matching in that switch ignores case.
Option Compare Text
Imports System.Drawing
Imports M = ValraBex.SoftInterface

Public Class MediaController

    ''' <summary>
    ''' Values are fixed explicitly and stored as a Byte, so their numbers can be saved or compared
    ''' directly.
    ''' </summary>
    Public Enum LoopModes As Byte
        SingleFile = 0
        InOrder = 1
        Shuffle = 2
        Repeat = 3
    End Enum

    Public Enum FitsMode
        Normal
        Fit
        Clip
        Fixed
        ZoomIn
        ZoomOut
    End Enum

    Public Enum OnScreen
        Closed = 0
        Primary = 1
        Secondary = 2
    End Enum

    Public Enum PlayInvokes As Byte
        MainForma
        MiniPlayer
        FullScreen
        Library
    End Enum

    Public Enum PlayerType
        Audio = 0
        Video = 1
        Picture = 2
    End Enum

    Public Enum DefaultPlayer
        Main
        MiniPlayer
        FullScreen
    End Enum

    Public Enum PlayActions As Byte
        p_play
        p_pause
        p_stop
        p_previous
        p_next
        p_rewind
        p_forward
        p_shuffle
        p_seek
        p_repeat
        p_current
        p_first
    End Enum
    Public Shared Property CurrentPlayFocus As String
        Get
            Return M.AsgFormaToName(PLAYSTATE.ControlFocus)
        End Get
        Set(ByVal Value As String)
            ' Several names map to differently named focus values; for example, "SimpleScheduler"
            ' sets PlaybackScheduler and "BookScheduler" sets Bookmarks.
            Select Case Value
                Case "DailyScheduler"
                    PLAYSTATE.ControlFocus = ValraBex.Helper.MyFormsFocuses.DailyScheduler
                Case "PlaylistManager"
                    PLAYSTATE.ControlFocus = ValraBex.Helper.MyFormsFocuses.PlaylistManager
                Case "EasyEditor"
                    PLAYSTATE.ControlFocus = ValraBex.Helper.MyFormsFocuses.EasyPlaylistEditor
                Case "SimpleScheduler"
                    PLAYSTATE.ControlFocus = ValraBex.Helper.MyFormsFocuses.PlaybackScheduler
                Case "WeeklyScheduler"
                    PLAYSTATE.ControlFocus = ValraBex.Helper.MyFormsFocuses.WeeklyScheduler
                Case "BookScheduler"
                    PLAYSTATE.ControlFocus = ValraBex.Helper.MyFormsFocuses.Bookmarks
                Case "MediaPlayer"
                    PLAYSTATE.ControlFocus = ValraBex.Helper.MyFormsFocuses.MediaPlayer
                Case "PlaylistDatabase"
                    PLAYSTATE.ControlFocus = ValraBex.Helper.MyFormsFocuses.PlaylistDatabase
                Case "MediaScan"
                    PLAYSTATE.ControlFocus = ValraBex.Helper.MyFormsFocuses.MediaScanner
                Case "SmallPlayer"
                    PLAYSTATE.ControlFocus = ValraBex.Helper.MyFormsFocuses.SmallPlayer
                ' VB Case blocks do not fall through, so "VideoPlayer" leaves ControlFocus
                ' unchanged, as does any name not listed.
                Case "VideoPlayer"
                ' Only the empty name sets the Alone focus.
                Case ""
                    PLAYSTATE.ControlFocus = ValraBex.Helper.MyFormsFocuses.Alone
            End Select
        End Set
    End Property


    Public Structure ScreensState
        Public Main As OnScreen
        Public SmallPlayer As OnScreen
        Public FullScreen As OnScreen
    End Structure


    ''' <summary>
    ''' Holds one volume field and one balance field for each of the four back ends named by the
    ''' suffixes.
    ''' </summary>
    Public Structure CurrentVolumes
        Public VolumeAPI As Integer
        Public VolumeDX As Integer
        Public VolumeWMP As Integer
        Public VolumeMCI As Integer
        Public BalanceAPI As Integer
        Public BalanceDX As Integer
        Public BalanceWMP As Integer
        Public BalanceMCI As Integer
    End Structure

    Public Structure PlaybackModel

        Public State As Byte
        Public Screens As ScreensState
        Public SchedulerSuspended As Boolean

        Public ControlFocus As ValraBex.Helper.MyFormsFocuses
        Public ControlPlaiyng As ValraBex.Helper.MyFormsFocuses
        Public MediaFilePlayed As String
        Public DecrypFilePath As String
        Public MediaFilePlayedToShow As String
        Public MediaFileTitle As String
        Public DefaultPlayer As DefaultPlayer
        Public DefaultViewer As DefaultPlayer
        Public FormPlaying As PlayInvokes
        Public Cover As Image
        Public Duration As Double
        Public DurationOrg As Double
        Public EAXEnabled As Boolean
        Public DirectEnabled As Boolean
        Public LoopMode As LoopModes
        Public StatSource As String
        Public Ikon As Image
        Public FirstStarted As PlayerType
        Public BothPlayers As Boolean
        Public BothPlayAudioOn As Boolean
        Public BothPlayVideoOn As Boolean
        Public PlayerTyp As PlayerType
        Public TimeLength As String
        Public VideoFit As FitsMode
        Public PictureFit As FitsMode
        Public Volumes As CurrentVolumes

        Public VideoCurrentPlayer As Byte

    End Structure

    ''' <summary>
    ''' PlaybackModel is a Structure, so copying PLAYSTATE into a local makes a copy. Changes must
    ''' be written through PLAYSTATE itself, as in PLAYSTATE.ControlFocus = value, to reach the
    ''' shared state.
    ''' </summary>
    Public Shared PLAYSTATE As PlaybackModel

End Class
