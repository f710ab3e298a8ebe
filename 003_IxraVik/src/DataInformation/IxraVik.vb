Option Compare Text

Imports System.IO
Imports ValraBex.Mathematic
Imports ValraBex.DataRoutines
Imports System.Globalization
Imports System.Data.SqlServerCe
Imports ValraBex
Imports System.Data

Namespace DataInformation

    ''' <summary>
    ''' Handle lyrics subtitle show from a song
    ''' </summary>
    ''' <remarks></remarks>
    Public Class Timeline

        Public FullLyrics As String 'Get all lyrics for current song
        ''' <summary>
        ''' Shared by all instances. Every LoadTimeline call replaces the whole set.
        ''' </summary>
        Public Shared Timelines As New Collection
        Public Sub New()
        End Sub
        ''' <summary>
        ''' Load a timeline lyrics from database for give Song Title(files name of the audio file video file).
        ''' </summary>
        ''' <param name="SongTitle"></param>
        ''' <remarks></remarks>
        Public Sub LoadTimeline(ByVal SongTitle As String)
            On Error Resume Next
            Dim IDsong As String
            Dim TimelineRS As SqlCeDataAdapter
            Dim TimelineBD As SqlCeDataAdapter
            Dim Sql As String

            IDsong = ""
            Timelines.Clear()
            'Reading from Songs Table

            Dim Typ As String
            Dim This As DataTable
            Dim extractfrom As String
            Dim str As String
            Dim CustomTypFound As Boolean
            Dim i As Integer
            Dim ii As Integer
            Dim AudioExtension As Boolean
            Dim VideoExtension As Boolean
            str = IO.Path.GetFileNameWithoutExtension(SongTitle)
            ' The extracted text is removed from the name so the title lookup uses the rest. It is
            ' kept to select a Typ later.
            extractfrom = BetweenCharsIncluded(str, "(", ")")
            str = IO.Path.GetFileNameWithoutExtension(SongTitle)
            If extractfrom > "" Then
                str = Trim(str.Replace(extractfrom, ""))
            End If

            Sql = "Select * from Songs WHERE " & DB.ValidSelectStatement("Title", str)

            ' |DataDirectory| is resolved from the application domain's data directory. Max
            ' Database Size is in megabytes.
            TimelineRS = New SqlCeDataAdapter(Sql, "Data Source=|DataDirectory|\MediaLyrics.sdf;Max Database Size=4090")

            This = New DataTable
            TimelineRS.Fill(This)

            TimelineRS.Dispose()

            If This.Rows.Count = 0 Then
                This.Dispose()
                Exit Sub
            End If

            ' When several songs share the title, only the first returned row is used.
            IDsong = This.Rows(0)("SongID")
            Sql = "Select * from Timeline WHERE " & DB.ValidSelectStatement("SongID", IDsong)

            IDsong = ""
            TimelineBD = New SqlCeDataAdapter(Sql, "Data Source=|DataDirectory|\MediaLyrics.sdf;Max Database Size=4090")
            ' The same table is reused, and the Songs rows are cleared first. Fill adds any
            ' Timeline columns not yet present, so only Timeline rows are read below.
            This.Rows.Clear()
            TimelineBD.Fill(This)

            TimelineBD.Dispose()

            If This.Rows.Count = 0 Then
                This.Dispose()
                Exit Sub
            End If
            ' FullLyrics is reset only once timeline rows exist. Both earlier exits leave it as it
            ' was, even though Timelines was already cleared.
            FullLyrics = ""

            Typ = ""
            CustomTypFound = False
            Dim AudioRows As Boolean = False
            Dim VideoRows As Boolean = False
            AudioExtension = False
            ' InStr is a substring test, case-insensitive through CompareMethod.Text. A shorter
            ' extension that is part of a listed one also matches.
            If InStr(".mp3 .mp1 .mp2 .wav .ogg .aiff .aifc .au .wma .m4a .flac .aac .ac3 .wv .it .xm .s3m .mod .mtm .umx .mo3 .cda .mid .raw .mpa .g729 .g726 .g723 .g721 .gsm .vox .mpc .mp+ .mpga .amr .ra", Path.GetExtension(SongTitle), CompareMethod.Text) > 0 Then
                AudioExtension = True
            End If
            VideoExtension = False
            If InStr(".mpg .mpeg .asf .avi .wmv .swf .mov .vob .mp4 .ifo .flv .f4v .3gp .qt .mkv .rm .ram .ogm .mxf .mj2 .mts .mt2s .ts", Path.GetExtension(SongTitle), CompareMethod.Text) > 0 Then
                VideoExtension = True
            End If
            str = ""

            ' Choice of lyric set. A row Typ other than audio or video that occurs inside
            ' extractfrom wins at once and stops the scan. Otherwise audio rows are used if the
            ' extension is an audio one, then video rows, else "general".
            For ii = 0 To This.Rows.Count - 1
                Typ = LCase(CStr(This.Rows(ii)("Typ")))

                Select Case Typ
                    Case "video"
                        If Not VideoExtension Then Continue For
                        VideoRows = True
                    Case "audio"
                        If Not AudioExtension Then Continue For
                        AudioRows = True
                    Case Else
                        ' With an empty extractfrom, InStr returns 0, so no custom Typ can be
                        ' picked.
                        If InStr(LCase(extractfrom), Typ, CompareMethod.Text) > 0 Then
                            CustomTypFound = True
                            str = Typ
                            Exit For
                        End If
                End Select
            Next

            If CustomTypFound Then
                Typ = str
            Else
                If AudioRows Then
                    Typ = "audio"
                Else
                    If VideoRows Then
                        Typ = "video"
                    Else
                        Typ = "general"
                    End If
                End If
            End If

            For i = 0 To This.Rows.Count - 1
                If LCase(CStr(This.Rows(i)("Typ"))) = Typ Then
                    ' The key is the TimeStart text. It is found only when it equals
                    ' TimeSpan.ToString of whole seconds, such as "00:03:07". A second row with
                    ' the same TimeStart makes Add fail; On Error Resume Next skips it. That row
                    ' still reaches FullLyrics on the next line.
                    Timelines.Add(CStr(This.Rows(i)("Lyrics")), CStr(This.Rows(i)("TimeStart")))
                    FullLyrics &= CStr(This.Rows(i)("Lyrics")) & vbLf
                End If
            Next
            This.Dispose()
        End Sub

        ''' <summary>Return lyrics from the timeline that are between start time from timeline until next start time to timeline
        ''' If CurrentPlayTime time it is equal or bigger than start time from timeline but it is 
        ''' smaller thn the next start time from timeline.
        ''' </summary>
        ''' <param name="CurrentPlayTime">TimeSpan in String just as we use ToString function to extract it. 
        ''' Can be like 00:00:15 for 15 second
        ''' </param>
        ''' <returns>The lyrics may be / maybe not return</returns>
        ''' <remarks></remarks>
        Public Shared Function GetTimeline(ByVal CurrentPlayTime As String) As String
            On Error Resume Next

            If Timelines.Count = 0 Then Return "NO"
            ' Only an exact key match is found, with no range search. Collection keys compare
            ' case-insensitively. The text "NO" is the not-found marker, so a lyric line whose
            ' text is "NO" cannot be told apart from a miss.
            If Timelines.Contains(CurrentPlayTime) Then
                GetTimeline = Timelines.Item(CurrentPlayTime)
            Else
                GetTimeline = "NO"
            End If

        End Function
        ''' <summary>
        ''' Give back lyrics and show them 
        ''' when give CurrentPlayTime in millseconds
        ''' </summary>
        ''' <param name="CurrentPlayTime">always in millsecodns</param>
        ''' <returns>
        ''' The lyrics 
        ''' </returns>
        ''' <remarks></remarks>
        Public Shared Function FindTimelineTimeAndShow(ByVal CurrentPlayTime As Double) As String
            On Error Resume Next
            ' Milliseconds are rounded to whole seconds because timeline keys hold no fractions.
            ' Math.Round rounds halves to even, so 2500 ms gives 2 s and 3500 ms gives 4 s.
            ' Example: 65400 ms gives 65 s, passed on as "00:01:05".
            Dim TimeSpend As TimeSpan = TimeSpan.FromSeconds(Math.Round(CurrentPlayTime / 1000))
            Return FindTimelineTimeAndShow(TimeSpend.ToString)
        End Function

        ''' <summary>
        ''' Access the GetTimeline and if return "NO" then will try to return something 
        ''' time early or lately from GetTimeline
        ''' </summary>
        ''' <param name="CurrentPlayTime">TimeSpan in String, like 00:00:15 for 15 second</param>
        ''' <returns>
        ''' The lyrics 
        ''' </returns>
        ''' <remarks></remarks>
        Public Shared Function FindTimelineTimeAndShow(ByVal CurrentPlayTime As String) As String
            On Error Resume Next
            Dim timelineResponse As String
            Dim ReturnedTime As Double
            Dim passTime As String
            timelineResponse = GetTimeline(CurrentPlayTime)
            If timelineResponse <> "NO" Then
                Return timelineResponse
            End If
            ' The result is used as seconds by TimeSpan.FromSeconds below. A negative time gives
            ' text with a leading minus that never matches a key.
            ReturnedTime = DecyTime(CurrentPlayTime)

            ' Earlier times are tried before later ones, so a line starting 1 to 3 s before the
            ' position wins over one starting after it. Example: for "00:01:05" the order is
            ' 00:01:04, 00:01:03, 00:01:02, then 00:01:06, 00:01:07, 00:01:08.
            For i = 1 To 3
                Dim TimeSpend As TimeSpan = TimeSpan.FromSeconds(ReturnedTime - i)
                passTime = TimeSpend.ToString
                timelineResponse = GetTimeline(passTime)
                If timelineResponse <> "NO" Then
                    Return timelineResponse
                End If
            Next

            ' If nothing is found within 3 s either way, execution falls out of the loop and the
            ' function returns Nothing, not "NO".
            For i = 1 To 3
                Dim TimeSpend As TimeSpan = TimeSpan.FromSeconds(ReturnedTime + i)
                passTime = TimeSpend.ToString
                timelineResponse = GetTimeline(passTime)
                If timelineResponse <> "NO" Then
                    Return timelineResponse
                End If
            Next
        End Function

    End Class

    ''' <summary>
    ''' Controls for easy to use the MCI or Medialib.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class MediaInformation

        Private Shared md As CustomMediaInfoDLL
        Public Shared CurrentAudioDevice As Short
        ''' <summary>
        ''' Open close library
        ''' </summary>
        ''' <param name="vOpen"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function OpenCloseMediaLibrary(ByVal vOpen As Boolean) As Boolean
            On Error Resume Next

            ' Returns True only when the library is open after the call. Closing always returns
            ' False.
            If vOpen Then
                If md Is Nothing Then
                    md = New CustomMediaInfoDLL
                End If
                If (Not md Is Nothing) And md.IsOpened Then

                    md.Option_("Internet", "NO") 'Don't connect to internet
                    md.Option_("Info_Version", "0.7.44.0;Ixvonix Software;")
                    Return True
                Else
                    ' Not kept, so the next call tries to load the library again.
                    md = Nothing
                    Return False
                End If
            Else
                ' Closing when md is Nothing fails; On Error Resume Next skips it.
                md.Close()
                md = Nothing
                Return False
            End If
        End Function

        ''' <summary>
        ''' Represents audio informations
        ''' </summary>
        ''' <remarks></remarks>
        Public Structure AudioInfos
            Dim Bitrate As Integer         'Get the bitrate of the file (general) if availble
            Dim BitrateMin As Integer             'Get the bitrate min
            Dim BitrateMax As Integer             'Get the bitrate max
            Dim BitrateStr As String      'Get the bitrate of the file (general) if availble in string
            Dim Other As String           'For extract other not good integrated exemple: Get<variable>
            Dim Version As Byte           'File version (if have file version inside audio like most ogg files do)
            Dim Samples As Double        'Kind of legth
            Dim Duration As Double       'Duration in seconds
            Dim Frequency As Integer      'Audio Samples Per Second
            Dim StereoMode As String      'Channels
            Dim StereoModeVal As Short    'Audio Channel Mode in integer
            Dim Size As Long              'File size in bytes
            Dim TimeLength As String
            Dim FormString As String        'Contain all informations obtined like samples, frequency, bitrate and ect in string format
            Dim FormatData As String        'Unicode string format of an audio file data. If it is a not a suppored audio file or file extension it will null
            ''' <summary>
            ''' maybe empty
            ''' </summary>
            ''' <remarks></remarks>
            Dim LastError As String
        End Structure

        ''' <summary>
        ''' Resets and initializes the AUD structure.
        ''' </summary>
        ''' <returns>Nothing</returns>
        ''' <remarks></remarks>
        Public Shared Sub ResetAud()
            With AUD
                .Bitrate = 0
                .BitrateMax = 0
                .BitrateMin = 0
                .BitrateStr = ""
                .Other = ""
                .Samples = 0
                .Duration = 0
                .Frequency = 0
                .StereoMode = ""
                .StereoModeVal = 0
                .Size = 0
                .Version = 0
                .TimeLength = "00:00:00"
                .LastError = ""
                .FormString = ""
                .FormatData = ""
            End With
        End Sub

        ''' <summary>
        ''' get audio informations
        ''' </summary>
        ''' <param name="AudioFilePath">audiofilepath is the path of your file</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetAudioInfo(ByVal AudioFilePath As String, Optional ByVal Includetag As Boolean = False, Optional ByVal SomeTagVersion As Byte = 0) As Boolean
            On Error Resume Next
            ' Fields the library does not report keep their reset values rather than the previous
            ' file's.
            ResetAud()
            Dim alias2 As String
            Dim mi As MCI.MCIMediaInfo
            Dim openedHere As Boolean = False
            ' The library is closed again only if this call opened it, so a caller that opened it
            ' keeps it open.
            If md Is Nothing Then
                If OpenCloseMediaLibrary(True) = False Then GoTo MciRoute
                openedHere = True
            End If
            Dim Ext As Helper.AudioFileTypesEnum = Helper.TranslateExtToFileType(AudioFilePath)
            ' A file the library cannot open goes to MCI instead.
            If md.Open(AudioFilePath) = 0 Then
                If openedHere Then OpenCloseMediaLibrary(False)
                GoTo MciRoute
            End If
            md.Option_("Complete_Get", "")
            md.Option_("Internet", "NO")
            AUD.FormString = md.Inform()
            AUD.Size = md.GetInfo(CustomMediaInfoDLL.StreamKind.General, 0, "FileSize", CustomMediaInfoDLL.InfoKind.Text, CustomMediaInfoDLL.InfoKind.Name)
            AUD.BitrateStr = md.GetInfo(CustomMediaInfoDLL.StreamKind.Audio, 0, "BitRate", CustomMediaInfoDLL.InfoKind.Text, CustomMediaInfoDLL.InfoKind.Name)
            AUD.BitrateMax = md.GetInfo(CustomMediaInfoDLL.StreamKind.Audio, 0, "BitRate_Maximum", CustomMediaInfoDLL.InfoKind.Text, CustomMediaInfoDLL.InfoKind.Name)
            AUD.BitrateMin = md.GetInfo(CustomMediaInfoDLL.StreamKind.Audio, 0, "BitRate_Minimum", CustomMediaInfoDLL.InfoKind.Text, CustomMediaInfoDLL.InfoKind.Name)
            ' Duration arrives in milliseconds and is divided by 1000 below.
            AUD.Duration = CInt(md.GetInfo(CustomMediaInfoDLL.StreamKind.Audio, 0, "Duration", CustomMediaInfoDLL.InfoKind.Text, CustomMediaInfoDLL.InfoKind.Name))
            ' The text-to-number conversion fails on an empty or non-numeric string. On Error
            ' Resume Next then leaves Bitrate at 0 from ResetAud, so the format string omits the
            ' bitrate. The same holds for Size, BitrateMax, BitrateMin, StereoModeVal and
            ' Frequency.
            AUD.Bitrate = AUD.BitrateStr
            AUD.StereoModeVal = md.GetInfo(CustomMediaInfoDLL.StreamKind.Audio, 0, "Channels", CustomMediaInfoDLL.InfoKind.Text, CustomMediaInfoDLL.InfoKind.Name)
            ' Any count of 2 or more, including 6, is labelled Stereo.
            Select Case AUD.StereoModeVal
                Case 0
                    AUD.StereoMode = "Unknown"
                Case 1
                    AUD.StereoMode = "Mono"
                Case Else
                    AUD.StereoMode = "Stereo"
            End Select
            AUD.Frequency = md.GetInfo(CustomMediaInfoDLL.StreamKind.Audio, 0, "SamplingRate", CustomMediaInfoDLL.InfoKind.Text, CustomMediaInfoDLL.InfoKind.Name)
            ' Closes the file only; md stays loaded for later calls.
            md.Close()
            With AUD
                ' Example: 215600 ms gives 216 s and "00:03:36".
                .TimeLength = TimeSpan.FromSeconds(Math.Round(AUD.Duration / 1000)).ToString
            End With
            ConstructFormString(Ext)
            If openedHere Then
                OpenCloseMediaLibrary(False)
            End If

            Return True
MciRoute:
            ' Clears any partial values before the MCI attempt.
            ResetAud()
            mi = New MCI.MCIMediaInfo
            ' A new GUID gives each MCI session its own alias, so it cannot clash with another
            ' open alias.
            alias2 = System.Guid.NewGuid().ToString()
            If mi.OpenAudio(alias2, AudioFilePath) = True Then
                mi.GetAudioInfo(alias2, AudioFilePath)
                mi.ClosePlaybackAlias(alias2)
                ' Stays False when MCI cannot open the file.
                GetAudioInfo = True
            End If
            mi = Nothing
        End Function

        ''' <summary>
        ''' Constructs audio format string from information gathered by GetAudioInfo() function.
        ''' </summary>
        ''' <param name="Typ">Audio type</param>
        ''' <remarks></remarks>
        Public Shared Sub ConstructFormString(ByVal Typ As Helper.AudioFileTypesEnum)
            On Error Resume Next
            Dim BitrateText As String
            Dim StereoModeText As String
            Dim FrequencyText As String
            ' The test uses the numeric Bitrate but prints BitrateStr. When the bitrate is 0, " -"
            ' stays as a separator. Duration is always appended. Example: "<type> - Bitrate:
            ' 128000 Channel: Stereo Frequency: 44100 Duration: 00:03:36".
            BitrateText = IIf(AUD.Bitrate > 0, " - Bitrate: " & AUD.BitrateStr, " -")
            StereoModeText = IIf(AUD.StereoMode > "", " Channel: " & AUD.StereoMode, "")
            FrequencyText = IIf(AUD.Frequency > 0, " Frequency: " & CStr(AUD.Frequency), "")
            With AUD
                .FormString = Typ.ToString & BitrateText & StereoModeText & FrequencyText & " Duration: " & AUD.TimeLength
            End With
        End Sub

        ''' <summary>
        ''' Constructs video format string from information gathered by GetVideoInfo() function.
        ''' </summary>
        ''' <param name="Typ"></param>
        ''' <remarks></remarks>
        Public Shared Sub ConstructFormString(ByVal Typ As Helper.VideoFileTypesEnum)
            On Error Resume Next
            Dim BitrateText As String
            Dim StereoModeText As String
            Dim FrequencyText As String
            Dim WidthText As String
            Dim HeightText As String
            ' VideoBitrate gates the text, but BitrateStr is what is printed.
            BitrateText = IIf(VID.VideoBitrate > 0, " - Bitrate: " & VID.BitrateStr, " -")
            StereoModeText = IIf(VID.StereoMode > "", " Channel: " & VID.StereoMode, "")
            FrequencyText = IIf(VID.Frequency > 0, " Frequency: " & CStr(VID.Frequency), "")
            WidthText = IIf(VID.MediaRectangle.Width > 0, " Width: " & CStr(VID.MediaRectangle.Width), "")
            HeightText = IIf(VID.MediaRectangle.Height > 0, " Height: " & CStr(VID.MediaRectangle.Height), "")
            With VID
                .FormString = Typ.ToString & BitrateText & StereoModeText & FrequencyText & WidthText & HeightText & " Duration: " & VID.TimeLength
            End With
        End Sub

#Region "Reset Structures"
        ''' <summary>
        ''' Represents video informations
        ''' </summary>
        ''' <remarks></remarks>
        Public Structure VideoInfos
            Dim Other As String
            Dim Version As Byte 'File version (if have file version inside video like some or most ogg or avi files do)
            Dim Samples As Long
            Dim Duration As Double
            Dim Frequency As Integer
            Dim StereoMode As String
            Dim StereoModeVal As Short
            Dim Size As Long
            Dim BitrateStr As String
            Dim AudioBitrate As Single
            Dim VideoBitrate As Single
            Dim TimeLength As String
            Dim LastError As String
            Dim FormString As String        'Contain all informations obtined like samples, frequency, bitrate and ect in string format
            Dim FormatData As String        'Unicode string format of an audio file data. If it is a not a suppored audio file or file extension it will null
            Dim MediaRectangle As System.Drawing.Rectangle
            Dim FrameRate As Integer
            Dim FrameCount As Integer
        End Structure

        ''' <summary>
        ''' Resets and initializes the VID (Video Informations) structure.
        ''' </summary>
        ''' <returns>Nothing</returns>
        ''' <remarks></remarks>
        Public Shared Sub ResetVid()
            ' BitrateStr, AudioBitrate, VideoBitrate, LastError and MediaRectangle are not reset
            ' here.
            With VID
                .FrameRate = 0
                .FrameCount = 0
                .Other = ""
                .Samples = 0
                .Duration = 0
                .Frequency = 0
                .StereoMode = ""
                .StereoModeVal = 0
                .Size = 0
                .Version = 0
                .TimeLength = "00:00:00"
                .FormString = ""
                .FormatData = ""
            End With
        End Sub

#End Region

        ''' <summary>
        ''' One shared structure each. Every GetAudioInfo or reset overwrites the previous file's
        ''' values.
        ''' </summary>
        Public Shared VID As VideoInfos
        Public Shared AUD As AudioInfos
    End Class

End Namespace

Namespace My.Resources

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                ' Created on first use, then reused.
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("IxraVik.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                ' Nothing means lookups use the current thread's CurrentUICulture.
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property
    End Module
End Namespace

Namespace My

    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "10.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        ''' <summary>
        ''' Synchronized wraps the settings so access is thread-safe.
        ''' </summary>
        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property
    End Class
End Namespace

Namespace My

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()> _
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")> _
        Friend ReadOnly Property Settings() As Global.IxraVik.My.MySettings
            Get
                Return Global.IxraVik.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
