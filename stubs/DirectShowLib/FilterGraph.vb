' Stand-in for DirectShowLib's FilterGraph. DirectShow is a renderer and is not rebuilt: RenderFile
' reads the file's real duration through Debian's libmediainfo and fails with an HRESULT on a file
' it cannot read or that holds no audio or video; Run, Pause and Stop drive a clock that the
' position follows at the set rate; volume and balance are kept. Nothing is heard.
Imports System.Runtime.InteropServices

Public Class FilterGraph
    Implements IGraphBuilder, IMediaControl, IMediaSeeking, IMediaPosition, IBasicAudio

    Private Declare Function MediaInfo_New Lib "libmediainfo.so.0" Alias "MediaInfoA_New" () As IntPtr
    Private Declare Sub MediaInfo_Delete Lib "libmediainfo.so.0" Alias "MediaInfoA_Delete" (ByVal Handle As IntPtr)
    <DllImport("libmediainfo.so.0", EntryPoint:="MediaInfoA_Open")>
    Private Shared Function MediaInfo_Open(ByVal Handle As IntPtr, ByVal FileName As String) As UIntPtr
    End Function
    <DllImport("libmediainfo.so.0", EntryPoint:="MediaInfoA_Get")>
    Private Shared Function MediaInfo_Get(ByVal Handle As IntPtr, ByVal StreamKind As Integer, ByVal StreamNumber As UIntPtr, ByVal Parameter As String, ByVal KindOfInfo As Integer, ByVal KindOfSearch As Integer) As IntPtr
    End Function

    Private Renderer As IBaseFilter
    Private DurationSeconds As Double = -1
    Private Running As Boolean
    Private PositionAtStart As Double
    Private Started As DateTime
    Private Rate As Double = 1.0
    Private Volume As Integer
    Private Balance As Integer

    ''' <summary>
    ''' This stub keeps only the last filter and ignores its name; a real DirectShow graph holds
    ''' every filter added, each under its name.
    ''' </summary>
    Public Function AddFilter(ByVal pFilter As IBaseFilter, ByVal pName As String) As Integer Implements IGraphBuilder.AddFilter
        Renderer = pFilter
        Return 0
    End Function

    Public Function RenderFile(ByVal lpcwstrFile As String, ByVal lpcwstrPlayList As String) As Integer Implements IGraphBuilder.RenderFile
        If Not IO.File.Exists(lpcwstrFile) Then Return DsError.FileNotFound
        Dim Info As IntPtr = MediaInfo_New()
        Try
            If MediaInfo_Open(Info, lpcwstrFile) = UIntPtr.Zero Then Return DsError.VFW_E_UNSUPPORTED_STREAM
            Dim Streams As String = Field(Info, 0, "AudioCount") & Field(Info, 0, "VideoCount")
            Dim Milliseconds As Double
            If Streams = "" OrElse Not Double.TryParse(Field(Info, 0, "Duration"), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, Milliseconds) Then Return DsError.VFW_E_UNSUPPORTED_STREAM
            DurationSeconds = Milliseconds / 1000
            Return 0
        Finally
            MediaInfo_Delete(Info)
        End Try
    End Function

    Private Shared Function Field(ByVal Info As IntPtr, ByVal StreamKind As Integer, ByVal Name As String) As String
        Return Marshal.PtrToStringAnsi(MediaInfo_Get(Info, StreamKind, UIntPtr.Zero, Name, 1, 0))
    End Function

    Private ReadOnly Property Rendered As Boolean
        Get
            Return DurationSeconds >= 0
        End Get
    End Property

    Private Function Position() As Double
        If Not Running Then Return PositionAtStart
        Return Math.Min(DurationSeconds, PositionAtStart + (DateTime.Now - Started).TotalSeconds * Rate)
    End Function

    Private Sub MoveTo(ByVal Seconds As Double)
        PositionAtStart = Math.Max(0, Math.Min(DurationSeconds, Seconds))
        Started = DateTime.Now
    End Sub

    Public Function Run() As Integer Implements IMediaControl.Run
        If Not Rendered Then Return DsError.E_UNEXPECTED
        If Not Running Then MoveTo(PositionAtStart)
        Running = True
        Return 0
    End Function

    Public Function Pause() As Integer Implements IMediaControl.Pause
        If Not Rendered Then Return DsError.E_UNEXPECTED
        PositionAtStart = Position()
        Running = False
        Return 0
    End Function

    Public Function [Stop]() As Integer Implements IMediaControl.Stop
        Return Pause()
    End Function

    Public Function SetTimeFormat(ByVal pFormat As Guid) As Integer Implements IMediaSeeking.SetTimeFormat
        Return If(pFormat = TimeFormat.MediaTime, 0, DsError.E_INVALIDARG)
    End Function

    ''' <summary>
    ''' Only an absolute current position is applied here; the stop position and relative seeks are
    ''' ignored and 0 is returned, while DirectShow's IMediaSeeking also honors relative positioning
    ''' and stop positions.
    ''' </summary>
    Public Function SetPositions(ByVal pCurrent As DsLong, ByVal dwCurrentFlags As AMSeekingSeekingFlags, ByVal pStop As DsLong, ByVal dwStopFlags As AMSeekingSeekingFlags) As Integer Implements IMediaSeeking.SetPositions
        If (dwCurrentFlags And AMSeekingSeekingFlags.AbsolutePositioning) <> 0 Then MoveTo(pCurrent.Value / 10000000.0)
        Return 0
    End Function

    Public Function get_Duration(ByRef plength As Double) As Integer Implements IMediaPosition.get_Duration
        plength = Math.Max(0, DurationSeconds)
        Return If(Rendered, 0, DsError.E_UNEXPECTED)
    End Function

    Public Function get_CurrentPosition(ByRef pllTime As Double) As Integer Implements IMediaPosition.get_CurrentPosition
        pllTime = Position()
        Return 0
    End Function

    Public Function put_CurrentPosition(ByVal llTime As Double) As Integer Implements IMediaPosition.put_CurrentPosition
        MoveTo(llTime)
        Return 0
    End Function

    Public Function get_Rate(ByRef pdRate As Double) As Integer Implements IMediaPosition.get_Rate
        pdRate = Rate
        Return 0
    End Function

    Public Function put_Rate(ByVal dRate As Double) As Integer Implements IMediaPosition.put_Rate
        If dRate <= 0 Then Return DsError.E_INVALIDARG
        MoveTo(Position())
        Rate = dRate
        Return 0
    End Function

    Public Function get_Volume(ByRef plVolume As Integer) As Integer Implements IBasicAudio.get_Volume
        plVolume = Volume
        Return 0
    End Function

    Public Function put_Volume(ByVal lVolume As Integer) As Integer Implements IBasicAudio.put_Volume
        If lVolume < -10000 OrElse lVolume > 0 Then Return DsError.E_INVALIDARG
        Volume = lVolume
        Return 0
    End Function

    Public Function get_Balance(ByRef plBalance As Integer) As Integer Implements IBasicAudio.get_Balance
        plBalance = Balance
        Return 0
    End Function

    Public Function put_Balance(ByVal lBalance As Integer) As Integer Implements IBasicAudio.put_Balance
        If lBalance < -10000 OrElse lBalance > 10000 Then Return DsError.E_INVALIDARG
        Balance = lBalance
        Return 0
    End Function
End Class
