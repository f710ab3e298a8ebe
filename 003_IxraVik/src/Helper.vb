' Gathers process-wide helpers and state, all Shared, so every caller sees one copy. Components
' report status, messages and data through RaiseMyEvent, which fires the Connection event with a
' ConnectionTypes code, three short and three string slots, free text and two ByRef objects. File
' names are mapped to audio or video type enums by extension. Playback trimming takes two calls to
' CalculateSeeking that share the PlaybackSeeking window. BytesToImg turns encoded image bytes
' into a standalone Bitmap.
Option Compare Text

Imports System.Drawing

Public Class Helper
    Public Enum ConnectionTypes
        Ready = 1
        Status = 2
        ErrorStop = 3
        Info = 4
        ErrorExc = 5

        MessageOK = 8
        MessageExc = 9
        MessageInfo = 10
        MessageErr = 11

        Done = 12
        Cancel = 13
        Dane = 20
        IDEzdarzenie = 21
    End Enum

    ''' <summary>
    ''' SIData1 of an IDEzdarzenie event: the player could not render the file.
    ''' </summary>
    Public Const IDEv_AudioRenderError As Short = 1

    ''' <summary>
    ''' Value 0 (CDA) is also what TranslateExtToFileType returns for an unmatched extension, so by
    ''' value alone CDA cannot be told apart from an unknown extension.
    ''' </summary>
    Enum AudioFileTypesEnum
        CDA = 0
        MP3 = 1
        MP2 = 2
        OGG = 3
        WMA = 4
        WAV = 5
        VOX = 6
        MPC = 7
        AU = 8
        G726 = 9
        G723 = 10
        G721 = 11
        AIFF = 12
        AIFC = 13
        AC3 = 14 'utworzony specjalnie dla FFMpeg
        AAC = 15 'utworzony specjalnie dla FFMpeg
    End Enum

    ''' <summary>
    ''' Value 0 (MPG) is likewise the fallback of TranslateVideoExtToFileType; _3GP has an
    ''' underscore because a name cannot start with a digit.
    ''' </summary>
    Enum VideoFileTypesEnum
        MPG = 0
        AVI = 1
        ASF = 2
        WMV = 3
        MP4 = 4
        MKV = 5
        RM = 6
        SWF = 7
        MOV = 8
        VOB = 9
        IFO = 10
        FLV = 11
        _3GP = 12
        QT = 13
    End Enum

    ''' <summary>
    ''' Times are in milliseconds; CalculateSeeking treats -1 as not set and writes SeekingOn as its
    ''' result.
    ''' </summary>
    Structure PlaybackSeekingStructure
        Dim PlayEndMilliseconds As Double
        Dim PlayStartMilliseconds As Double
        Dim SeekingOn As Boolean
    End Structure

    Structure ActionResults
        Dim InitCount As Integer
        Dim OutCount As Integer
        Dim Succes As Boolean
        Dim Proceed As Boolean
        Dim ReturnString As String
    End Structure

    Delegate Sub ConnectionEventHandler(ByVal ID As ConnectionTypes, ByVal SIData1 As Short, ByVal SIData2 As Short, ByVal SIData3 As Short, _
                                        ByVal SIData1Plus As String, ByVal SIData2Plus As String, ByVal SIData3Plus As String, ByVal PlainText As String, _
                                        ByRef AddData As Object, ByRef AddData2 As Object)
    ''' <summary>
    ''' One shared subscriber list serves the whole process; with no subscriber RaiseEvent does
    ''' nothing.
    ''' </summary>
    Public Shared Event Connection As ConnectionEventHandler

    Public Shared ActionState As New ActionResults

    Public Shared FileByte() As Byte

    Public Shared AudioFileTypes As AudioFileTypesEnum

    ''' <summary>
    ''' A handler may replace AddData or AddData2, and the change reaches this method's caller
    ''' because both are passed ByRef at each step.
    ''' </summary>
    Public Shared Sub RaiseMyEvent(ByVal ID As ConnectionTypes, ByVal SIData1 As Short, ByVal SIData2 As Short, ByVal SIData3 As Short, _
                                   ByVal SIData1Plus As String, ByVal SIData2Plus As String, ByVal SIData3Plus As String, ByVal PlainText As String, _
                                   ByRef AddData As Object, ByRef AddData2 As Object)
        RaiseEvent Connection(ID, SIData1, SIData2, SIData3, SIData1Plus, SIData2Plus, SIData3Plus, PlainText, AddData, AddData2)
    End Sub

    ''' <summary>
    ''' GetExtension accepts a full path or a dotted extension: "D:\a\Song.MP3" gives ".MP3",
    ''' lowered to ".mp3", and returns MP3 (1). A bare "mp3" has no dot, gives an empty extension
    ''' and falls through.
    ''' </summary>
    Public Shared Function TranslateExtToFileType(ByVal vPathOrExt As String) As AudioFileTypesEnum
        ' Any exception skips its line; with no matching case the function ends without Return and
        ' yields the default 0, CDA.
        On Error Resume Next
        Dim FormatToCheck As String

        FormatToCheck = LCase(System.IO.Path.GetExtension(vPathOrExt))

        Select Case FormatToCheck
            Case ".cda" : Return AudioFileTypesEnum.CDA
            Case ".mp3" : Return AudioFileTypesEnum.MP3
            Case ".mp2" : Return AudioFileTypesEnum.MP2
            Case ".ogg" : Return AudioFileTypesEnum.OGG
            Case ".vox" : Return AudioFileTypesEnum.VOX
            Case ".g721" : Return AudioFileTypesEnum.G721
            Case ".g723" : Return AudioFileTypesEnum.G723
            Case ".g726" : Return AudioFileTypesEnum.G726
            Case ".mpc" : Return AudioFileTypesEnum.MPC
            Case ".wav" : Return AudioFileTypesEnum.WAV
            Case ".au" : Return AudioFileTypesEnum.AU

            Case ".wma" : Return AudioFileTypesEnum.WMA
            Case ".aifc" : Return AudioFileTypesEnum.AIFC
            Case ".aiff" : Return AudioFileTypesEnum.AIFF
            Case ".aac" : Return AudioFileTypesEnum.AAC
            Case ".ac3" : Return AudioFileTypesEnum.AC3

        End Select
    End Function

    Public Shared Function TranslateVideoExtToFileType(ByVal vPathOrExt As String) As VideoFileTypesEnum
        Dim FormatToCheck As String

        On Error Resume Next
        FormatToCheck = LCase(System.IO.Path.GetExtension(vPathOrExt))
        Select Case FormatToCheck
            Case ".mpg", "mpeg" : Return VideoFileTypesEnum.MPG
            Case ".asf" : Return VideoFileTypesEnum.ASF
            Case ".avi" : Return VideoFileTypesEnum.AVI
            Case ".wmv" : Return VideoFileTypesEnum.WMV
            Case ".mp4" : Return VideoFileTypesEnum.MP4
            Case ".mkv" : Return VideoFileTypesEnum.MKV
            Case ".rm" : Return VideoFileTypesEnum.RM
            Case ".swf" : Return VideoFileTypesEnum.SWF
            Case ".mov" : Return VideoFileTypesEnum.MOV
            Case ".vob" : Return VideoFileTypesEnum.VOB
            Case ".ifo" : Return VideoFileTypesEnum.IFO
            Case ".flv" : Return VideoFileTypesEnum.FLV
            Case ".3gp" : Return VideoFileTypesEnum._3GP
            Case ".qt" : Return VideoFileTypesEnum.QT
        End Select
    End Function

    Public Shared SoundCardCurrentAudioDevice As String
    Public Shared SoundCardCurrentAudioSpeaker As String
    Public Shared SoundCardTable As PRIBENIXData.SoundCardsDataTable
    Public Shared SoundCardSpeakers As PRIBENIXData.SpeakersDataTable


    Public Shared PlaybackSeeking As PlaybackSeekingStructure
    ''' <summary>
    ''' Call with BeforePlayback True to decide SeekingOn from the requested start and end, then
    ''' with False once the duration is known, to clamp or fill in the end; the False branch acts
    ''' only if the first call left SeekingOn True.
    ''' </summary>
    Public Shared Sub CalculateSeeking(ByVal BeforePlayback As Boolean, ByVal DurationToCheck As Double)
        On Error Resume Next
        If BeforePlayback Then
            If PlaybackSeeking.PlayStartMilliseconds > -1 Or PlaybackSeeking.PlayEndMilliseconds > -1 Then
                PlaybackSeeking.SeekingOn = True
                ' Example: start -1 with end 30000 becomes 0 to 30000 with seeking on; start 0
                ' with end -1 turns it off; start 5000 with end -1 stays on.
                Select Case PlaybackSeeking.PlayStartMilliseconds
                    Case -1
                        If PlaybackSeeking.PlayEndMilliseconds > 0 Then
                            PlaybackSeeking.PlayStartMilliseconds = 0
                        Else
                            PlaybackSeeking.SeekingOn = False
                        End If
                    Case 0
                        If Not PlaybackSeeking.PlayEndMilliseconds > 0 Then PlaybackSeeking.SeekingOn = False
                    Case Is > 0
                End Select
            Else
                PlaybackSeeking.SeekingOn = False
            End If
        Else
            ' Example with DurationToCheck 60000: an end of 90000 is clamped to 60000, and an end
            ' of -1 becomes 60000, so start 5000 plays to the end. A duration of 0 or less turns
            ' seeking off.
            If PlaybackSeeking.SeekingOn Then
                If DurationToCheck > 0 Then
                    If PlaybackSeeking.PlayEndMilliseconds > DurationToCheck Then PlaybackSeeking.PlayEndMilliseconds = DurationToCheck
                    If PlaybackSeeking.PlayEndMilliseconds = -1 Then PlaybackSeeking.PlayEndMilliseconds = DurationToCheck
                Else
                    PlaybackSeeking.SeekingOn = False
                End If
            End If
        End If
        ' Runs after either phase: with seeking off, the window becomes 0 to whatever
        ' DurationToCheck was passed in that call.
        If Not PlaybackSeeking.SeekingOn Then
            PlaybackSeeking.PlayStartMilliseconds = 0
            PlaybackSeeking.PlayEndMilliseconds = DurationToCheck
        End If
    End Sub

    ''' <summary>
    ''' Bytes that are Nothing, or that do not decode as an image, yield Nothing instead of an
    ''' exception. The image returned is a copy that no longer needs the closed stream.
    ''' </summary>
    Public Shared Function BytesToImg(ByVal bmpBytes() As Byte) As Image
        ' If FromStream fails, img stays Nothing; New Bitmap and img.Dispose then fail too and are
        ' skipped, so the default Nothing is returned.
        On Error Resume Next
        Dim ms As New System.IO.MemoryStream(bmpBytes)
        Dim img As Image = Image.FromStream(ms)

        ' The copy must be made before img is disposed and the stream closed, because an image
        ' from FromStream keeps reading its stream.
        BytesToImg = New Bitmap(img)
        img.Dispose()
        ms.Close()

    End Function
End Class
