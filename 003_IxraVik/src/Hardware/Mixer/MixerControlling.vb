Option Explicit On
Imports System.Text
Imports System.Runtime.InteropServices

Namespace Hardware.Mixer

Public Class MixerControlling

    ' Const Values
    Public Const MAXPNAMELEN As Integer = 32
    ''' <summary>
    ''' As a device ID, -1 selects the wave mapper rather than a single device.
    ''' </summary>
    Public Const WAVE_MAPPER As Integer = -1

    'Device ID
    Public Shared CurrentMixer As Integer
#Region "API Declarations"

    ' Structure for audio capabilities
    <StructLayout(LayoutKind.Sequential, Pack:=1, CharSet:=CharSet.Auto)> _
    Public Structure WaveFormatEx
#Region "WaveFormat"
        ''' <summary>
        ''' Pack 1 gives 18 bytes with no padding: 2+2+4+4+2+2+2.
        ''' </summary>
        Dim FormatTag As Short      ' format type
        Dim Channels As Short       ' number of channels
        Dim SamplesPerSec As Int32     ' sample rate
        Dim AvgBytesPerSec As Int32    ' for buffer estimation
        Dim BlockAlign As Short     ' block size of data
        Dim BitsPerSample As Short  ' number of bits per sample of mono data
        Dim ExtraDataSize As Short  ' the count in bytes of the size of extra information
#End Region
    End Structure 'WAVEFORMAT

    ''' <summary>
    ''' With CharSet.Auto and an Auto Declare, the wide form is used on Unicode systems and szPname
    ''' takes 64 bytes. Marshal.SizeOf follows that layout.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> _
    Public Structure WaveOutCaps
        Dim wMid As Short
        Dim wPid As Short
        Dim vDriverVersion As Integer ' version of the driver
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=MAXPNAMELEN)> _
        Dim szPname As String ' product name (NULL terminated string)
        Dim dwFormats As Integer ' formats standard formats
        Dim wChannel As Short ' number of sources supported
        Dim wReserved1 As Short ' packing
        Dim dwSupport As Integer ' functionality supported by driver
    End Structure 'WAVEOUTCAPS

    ' Structure for formatting capabilities
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> _
    Public Structure WaveInCaps
        Dim wMid As UShort
        Dim wPid As UShort
        Dim vDriverVersion As UInt32
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=MAXPNAMELEN)> _
        Dim szPname As String
        Dim dwFormats As UInt32
        Dim wChannels As UShort
        Dim wReserved1 As UShort
    End Structure

    ' Declarations to be used from the winmm API dll
    Private Declare Auto Function waveOutGetDevCaps Lib "winmm.dll" (ByVal uDeviceID As Integer, ByRef lpCaps As WaveOutCaps, ByVal uSize As Integer) As Integer

    ''' <summary>
    ''' Calls that pass IntPtr.Zero bind to the public IntPtr overload below.
    ''' </summary>
    Private Declare Function waveOutSetVolume Lib "winmm.dll" (ByVal hwo As Integer, ByVal dwVolume As UInteger) As Integer

    Private Declare Function waveOutGetID Lib "winmm.dll" (ByVal hWaveOut As Integer, ByRef lpuDeviceID As Integer) As Integer

    Private Declare Function waveOutMessage Lib "winmm.dll" (ByVal hWaveOut As Integer, ByVal msg As Integer, ByVal dw1 As Integer, ByVal dw2 As Integer) As Integer

    <DllImport("winmm.dll")> _
    Public Shared Function waveOutGetVolume(ByVal hwo As IntPtr, ByRef dwVolume As System.UInt32) As Int32
    End Function

    <DllImport("winmm.dll")> _
    Public Shared Function waveOutSetVolume(ByVal hwo As IntPtr, ByVal dwVolume As System.UInt32) As Int32
    End Function

    <DllImport("winmm.dll")> _
    Public Shared Function waveInGetNumDevs() As Int32
    End Function

    <DllImport("winmm.dll")> _
    Public Shared Function waveOutGetNumDevs() As Int32
    End Function

    <DllImport("winmm.dll")> _
    Public Shared Function waveInGetDevCaps(ByVal uDeviceID As Int32, ByRef lpCaps As WaveInCaps, _
       ByVal uSize As Int32) As Int32
    End Function

    <DllImport("winmm.dll", ExactSpelling:=True)> _
    Public Shared Function waveInOpen(ByRef lphWaveIn As IntPtr, ByVal uDeviceID As IntPtr, _
       ByRef lpFormat As IxraVik.Audio.WAV.WaveFormatEx, ByVal dwCallback As IntPtr, _
       ByVal dwInstance As IntPtr, ByVal dwFlags As Int32) As Int32
    End Function

    <DllImport("winmm.dll", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Shared Function waveInClose(ByVal hwi As IntPtr) As Int32
    End Function

    <DllImport("winmm.dll", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Shared Function waveInGetDevCaps(ByVal uDeviceID As IntPtr, _
       ByRef pwic As WaveInCaps, ByVal cbwic As UInt32) As Int32
    End Function

    <DllImport("winmm.dll", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Shared Function waveInGetErrorText(ByVal mmrError As Int32, _
       ByVal pszText As System.Text.StringBuilder, ByVal cchText As UInt32) As Int32
    End Function

    <DllImport("winmm.dll", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Shared Function waveInGetID(ByVal hwi As IntPtr, ByRef puDeviceID As UInt32) As Int32
    End Function

    <DllImport("winmm.dll", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Shared Function waveInMessage(ByVal deviceID As UIntPtr, ByVal uMsg As UInt32, ByRef dwParam1 As UInt32, ByRef dwParam2 As UInt32) As UInt32
    End Function

#End Region

    ''' <summary>
    ''' SetVolume stores the packed two-channel value here unless muting. SetMute(False) replays its
    ''' left-channel word.
    ''' </summary>
    Private Shared CurrentVolume As UInteger

    Public Shared Function GetBalance() As Integer
        ' Always returns 32768 (&H8000). No device is queried.
        Return &H8000
    End Function

    Public Shared Function SetBalance(ByVal VolumeValue As Integer) As Integer
        On Error Resume Next
    End Function

    Public Shared Function GetVolume() As Integer
        ' On Error Resume Next continues after any runtime error, so these methods do not raise
        ' errors to callers.
        On Error Resume Next
        ' A zero handle is taken by winmm as device identifier 0. The return code is not checked.
        Dim Volume As UInteger
        waveOutGetVolume(IntPtr.Zero, Volume)
        ' Only the low word, the left channel, is returned, in the range 0 to 65535. For
        ' &HC0004000 this gives &H4000 (16384).
        Return Volume And &HFFFF
    End Function

    Public Shared Sub SetVolume(ByVal Level As Integer, Optional ByVal ForMute As Boolean = False)
        On Error Resume Next
        Dim NewVolume As UInteger

        ' Level is copied into both halves: the low word sets the left channel and the high word
        ' the right. Level &H4000 gives &H40004000.
        NewVolume = CUInt(Level And &HFFFF) Or (CUInt(Level And &HFFFF) << 16)
        waveOutSetVolume(IntPtr.Zero, NewVolume)

        ' A mute writes 0 to the device but keeps the stored level, so SetMute(False) can restore
        ' it.
        If Not ForMute Then
            CurrentVolume = NewVolume
        End If

    End Sub

    Public Shared Function GetMute() As Boolean
        On Error Resume Next
        ' Mute is inferred from a left-channel level of 0, with no separate flag.
        If GetVolume() = 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Shared Sub SetMute(ByVal boolMute As Boolean)
        On Error Resume Next

        Dim wavcap As New WaveOutCaps

        waveOutGetDevCaps(WAVE_MAPPER, wavcap, Marshal.SizeOf(GetType(WaveOutCaps)))

        If boolMute Then
            SetVolume(0, True)
        Else
            SetVolume(CInt(CurrentVolume And &HFFFF), True)
        End If
    End Sub

    Public Shared Sub EnumAudioDevs()
        On Error Resume Next

        Dim AudioDevs As New ArrayList()
        Dim DevFlag As Integer = 3
        Dim lpCaps As New WaveOutCaps()
        Dim Count As Integer

        ' With zero devices the loop body never runs. Device IDs run from 0 to count minus 1.
        For Count = 0 To waveOutGetNumDevs() - 1
            lpCaps = New WaveOutCaps

            waveOutGetDevCaps(Count, lpCaps, Marshal.SizeOf(GetType(WaveOutCaps)))

            ' The name up to its NUL, if the marshalled string still holds one.
            AudioDevs.Add(lpCaps.szPname.Split(ChrW(0))(0).Trim)

        Next

    End Sub

End Class

End Namespace
