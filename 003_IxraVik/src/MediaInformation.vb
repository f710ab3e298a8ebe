' Keeps the media details of the last file read in the shared VID and AUD structures and fills
' them by file type. Files ending in .swf or .flv go to the Flash reader. Everything else, audio
' included, is opened through an MCI wrapper under a fresh GUID alias, queried and closed. The
' Reset methods set fields to zero or empty, with "00:00:00" as the time, and ConstructFormString
' turns AUD into a one-line summary.
Option Compare Text

Public Class MediaInformation
    Public Shared CurrentAudioDevice As Short

    Public Structure AudioInfos
        Dim Bitrate As Integer
        Dim BitrateMin As Integer
        Dim BitrateMax As Integer
        Dim BitrateStr As String
        Dim Other As String
        Dim Version As Byte
        Dim Samples As Long
        Dim Duration As Integer
        Dim Frequency As Integer
        Dim StereoMode As String
        Dim StereoModeVal As Short
        Dim Size As Long
        Dim TimeLength As String
        Dim FormString As String
        Dim FormatData As String
        Dim LastError As String
    End Structure

    Public Structure VideoInfos
        Dim Other As String
        Dim Version As Byte
        Dim Samples As Long
        Dim Duration As Integer
        Dim Frequency As Integer
        Dim StereoMode As String
        Dim StereoModeVal As Short
        Dim Size As Long
        Dim TimeLength As String
        Dim LastError As String

        Dim FormString As String
        Dim FormatData As String

        Dim MediaRectangle As Drawing.Rectangle
        Dim FrameRate As Integer
        Dim FrameCount As Integer
    End Structure

    Public Shared VID As VideoInfos
    Public Shared AUD As AudioInfos

    ''' <summary>
    ''' MediaRectangle and LastError are not touched here, so they carry over from the previous
    ''' file.
    ''' </summary>
    Public Shared Sub ResetVid()
        VID.FrameRate = 0
        VID.FrameCount = 0
        VID.Other = ""
        VID.Samples = 0
        VID.Duration = 0
        VID.Frequency = 0
        VID.StereoMode = ""
        VID.StereoModeVal = 0
        VID.Size = 0
        VID.Version = 0
        VID.TimeLength = "00:00:00"
        VID.FormString = ""
        VID.FormatData = ""
    End Sub

    Public Shared Sub ResetAud()
        AUD.Bitrate = 0
        AUD.BitrateMax = 0
        AUD.BitrateMin = 0
        AUD.BitrateStr = ""
        AUD.Other = ""
        AUD.Samples = 0
        AUD.Duration = 0
        AUD.Frequency = 0
        AUD.StereoMode = ""
        AUD.StereoModeVal = 0
        AUD.Size = 0
        AUD.Version = 0
        AUD.TimeLength = "00:00:00"
        AUD.LastError = ""
        AUD.FormString = ""
        AUD.FormatData = ""
    End Sub

    Public Shared Function GetVideoInfo(ByVal VideoFilePath As String, Optional ByVal Includetag As Boolean = False, Optional ByVal SomeTagVersion As Byte = Nothing) As Boolean
        On Error Resume Next
        ' LCase makes the match case-insensitive, so ".FLV" also goes to the Flash reader.
        Select Case LCase(IO.Path.GetExtension(VideoFilePath))
            Case ".swf", ".flv"
                Dim Fl As New IxraVik.Video.Flash
                Return Fl.GetVideoInfo(VideoFilePath)

            Case Else
                Dim B As Boolean

                Dim MCImp As New MCI.MCIMediaInfo
                ' A new GUID per call gives an alias that no other open media uses, and the same
                ' string is used to query and close it.
                Dim newid As String = Guid.NewGuid.ToString

                ' B stays False when the file cannot be opened.
                If MCImp.OpenAudio(newid, VideoFilePath) Then
                    B = MCImp.GetVideoInfo(newid, VideoFilePath)
                    MCImp.ClosePlaybackAlias(newid)
                End If
                MCImp = Nothing

                Return B
        End Select
    End Function

    Public Shared Function GetAudioInfo(ByVal AudioFilePath As String, Optional ByVal Includetag As Boolean = False, Optional ByVal SomeTagVersion As Byte = Nothing) As Boolean
        On Error Resume Next
        ResetAud()
        GetAudioInfo = False
        Dim MCImp As New MCI.MCIMediaInfo
        Dim newid As String = Guid.NewGuid.ToString

        ' GetAudioInfo returns True whenever the open succeeds, whatever the query does.
        If MCImp.OpenAudio(newid, AudioFilePath) Then

            MCImp.GetAudioInfo(newid, AudioFilePath)
            MCImp.ClosePlaybackAlias(newid)

            GetAudioInfo = True
        End If

        MCImp = Nothing
    End Function

    Public Shared Sub ConstructFormString(ByVal Typ As Helper.AudioFileTypesEnum)
        On Error Resume Next
        ' Suppose the bitrate is above 0, BitrateStr is "128 kbps", StereoMode is "Stereo",
        ' Frequency is 44100 and TimeLength is "00:03:20". The result is the enum member's name
        ' followed by " - Bitrate: 128 kbps Channel: Stereo Frequency: 44100 Duration: 00:03:20".
        ' A zero bitrate leaves just " -".
        Dim BitrateStr As String = IIf(AUD.Bitrate > 0, " - Bitrate: " & AUD.BitrateStr, " -")
        ' Under Option Compare Text, > "" holds for any non-empty mode.
        Dim ChanStr As String = IIf(AUD.StereoMode > "", " Channel: " & AUD.StereoMode, "")
        Dim FreqStr As String = IIf(AUD.Frequency > 0, " Frequency: " & AUD.Frequency, "")

        AUD.FormString = Typ.ToString & BitrateStr & ChanStr & FreqStr & " Duration: " & AUD.TimeLength
    End Sub
End Class
