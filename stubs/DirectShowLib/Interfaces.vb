' Stand-in for DirectShowLib's interfaces and values: the members the program calls, with the
' DirectShow units (seconds for IMediaPosition, hundredths of a decibel for IBasicAudio volume,
' -10000 to 10000 for its balance) and HRESULT returns.
Public Interface IBaseFilter
End Interface

Public Interface IAMDirectSound
End Interface

Public Interface IGraphBuilder
    Function AddFilter(ByVal pFilter As IBaseFilter, ByVal pName As String) As Integer
    Function RenderFile(ByVal lpcwstrFile As String, ByVal lpcwstrPlayList As String) As Integer
End Interface

Public Interface IMediaControl
    Function Run() As Integer
    Function Pause() As Integer
    Function [Stop]() As Integer
End Interface

Public Interface IMediaSeeking
    Function SetTimeFormat(ByVal pFormat As Guid) As Integer
    Function SetPositions(ByVal pCurrent As DsLong, ByVal dwCurrentFlags As AMSeekingSeekingFlags, ByVal pStop As DsLong, ByVal dwStopFlags As AMSeekingSeekingFlags) As Integer
End Interface

Public Interface IMediaPosition
    Function get_Duration(ByRef plength As Double) As Integer
    Function get_CurrentPosition(ByRef pllTime As Double) As Integer
    Function put_CurrentPosition(ByVal llTime As Double) As Integer
    Function get_Rate(ByRef pdRate As Double) As Integer
    Function put_Rate(ByVal dRate As Double) As Integer
End Interface

Public Interface IBasicAudio
    Function get_Volume(ByRef plVolume As Integer) As Integer
    Function put_Volume(ByVal lVolume As Integer) As Integer
    Function get_Balance(ByRef plBalance As Integer) As Integer
    Function put_Balance(ByVal lBalance As Integer) As Integer
End Interface

<Flags()>
Public Enum AMSeekingSeekingFlags
    NoPositioning = 0
    AbsolutePositioning = 1
End Enum

''' <summary>
''' A 64-bit position in the seeking time format.
''' </summary>
Public Class DsLong
    Public ReadOnly Value As Long

    Public Sub New(ByVal Value As Long)
        Me.Value = Value
    End Sub
End Class

''' <summary>
''' Seeking time formats; MediaTime counts 100-nanosecond units.
''' </summary>
Public NotInheritable Class TimeFormat
    Public Shared ReadOnly MediaTime As New Guid("7b785574-8c82-11cf-bc0c-00aa00ac74f6")
End Class

Public NotInheritable Class FilterCategory
    Public Shared ReadOnly AudioRendererCategory As New Guid("e0f158e1-cb04-11d0-bd4e-00a0c911ce86")
End Class

Public NotInheritable Class DsError
    Friend Const E_INVALIDARG As Integer = &H80070057
    Friend Const E_UNEXPECTED As Integer = &H8000FFFF
    Friend Const FileNotFound As Integer = &H80070002
    Friend Const VFW_E_UNSUPPORTED_STREAM As Integer = &H80040265

    ''' <summary>
    ''' Only these four codes get fixed text in this stub; any other code gives "Error 0x" and its
    ''' eight hex digits, whereas DirectShowLib asks DirectShow's AMGetErrorText for the message of
    ''' the code.
    ''' </summary>
    Public Shared Function GetErrorText(ByVal hr As Integer) As String
        Select Case hr
            Case FileNotFound : Return "The system cannot find the file specified."
            Case VFW_E_UNSUPPORTED_STREAM : Return "Cannot play back the file. The format is not supported."
            Case E_INVALIDARG : Return "The parameter is incorrect."
            Case E_UNEXPECTED : Return "Catastrophic failure"
            Case Else : Return "Error 0x" & hr.ToString("X8")
        End Select
    End Function
End Class
