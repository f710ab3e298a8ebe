Imports System.Runtime.InteropServices

''' <summary>
''' An audio CD drive, read through kernel32: open it by letter, read its table of contents, close
''' it.
''' </summary>
Public Class CDRom
    Private Const GENERIC_READ As Integer = &H80000000
    Private Const FILE_SHARE_READ As Integer = 1
    Private Const OPEN_EXISTING As Integer = 3
    Private Const IOCTL_CDROM_READ_TOC As Integer = &H24000
    Private Const DRIVE_CDROM As Integer = 5
    Private Shared ReadOnly NoHandle As New IntPtr(-1)

    Private Declare Ansi Function CreateFile Lib "kernel32" Alias "CreateFileA" (ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer,
        ByVal lpSecurityAttributes As IntPtr, ByVal dwCreationDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As IntPtr) As IntPtr
    Private Declare Function CloseHandle Lib "kernel32" (ByVal hObject As IntPtr) As Integer
    Private Declare Ansi Function GetDriveType Lib "kernel32" Alias "GetDriveTypeA" (ByVal lpRootPathName As String) As Integer

    ''' <summary>
    ''' The table of contents: TrackData(0) to TrackData(n - 1) are the tracks, TrackData(n) the
    ''' lead-out.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure CDROM_TOC
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)>
        Public Length As Byte()
        Public FirstTrack As Byte
        Public LastTrack As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=100)>
        Public TrackData As Helper.TRACK_DATA()
    End Structure

    Public Structure CDRomDriveData
        Public Letter As String
    End Structure

    Public Toc As CDROM_TOC
    Private Handle As IntPtr = NoHandle
    Private TocRead As Boolean

    Public Function OpenCDRom(ByVal Letter As String) As Boolean
        Handle = CreateFile("\\.\" & Left(Letter, 1) & ":", GENERIC_READ, FILE_SHARE_READ, IntPtr.Zero, OPEN_EXISTING, 0, IntPtr.Zero)
        Return Handle <> NoHandle
    End Function

    Public Function ReadTOC() As Boolean
        Dim Size As Integer = Marshal.SizeOf(GetType(CDROM_TOC))
        Dim Buffer As IntPtr = Marshal.AllocHGlobal(Size)
        TocRead = Declarations.DeviceIoControl(Handle, IOCTL_CDROM_READ_TOC, IntPtr.Zero, 0, Buffer, Size, 0, IntPtr.Zero) <> 0
        If TocRead Then Toc = Marshal.PtrToStructure(Of CDROM_TOC)(Buffer)
        Marshal.FreeHGlobal(Buffer)
        Return TocRead
    End Function

    ''' <summary>
    ''' The number of tracks, -1 when no table of contents was read.
    ''' </summary>
    Public Function GetNumTracks() As Integer
        If Not TocRead Then Return -1
        Return Toc.LastTrack - Toc.FirstTrack + 1
    End Function

    ''' <summary>
    ''' Whole seconds, rounded down, between the starts of entries Index - 1 and Index, so track i's
    ''' length for i from 1 to the lead-out; entry 0 gives its own start.
    ''' </summary>
    Public Function GetSeconds(ByVal Index As Integer) As Integer
        Return (StartFrames(Index) - If(Index = 0, 0, StartFrames(Index - 1))) \ 75
    End Function

    ''' <summary>
    ''' The entry's full address in frames, 75 a second.
    ''' </summary>
    Private Function StartFrames(ByVal Index As Integer) As Integer
        Return (Toc.TrackData(Index).Address_1 * 60 + Toc.TrackData(Index).Address_2) * 75 + Toc.TrackData(Index).Address_3
    End Function

    Public Sub CloseCDRom()
        If Handle <> NoHandle Then CloseHandle(Handle)
        Handle = NoHandle
        TocRead = False
    End Sub

    ''' <summary>
    ''' The Index-th CD drive (from 0), in drive letter order.
    ''' </summary>
    Public Shared Function GetCDRomDriveData(ByVal Index As Integer) As CDRomDriveData
        Return (From Letter In "ABCDEFGHIJKLMNOPQRSTUVWXYZ" Where GetDriveType(Letter & ":\") = DRIVE_CDROM
                Select New CDRomDriveData With {.Letter = Letter}).ElementAt(Index)
    End Function
End Class
