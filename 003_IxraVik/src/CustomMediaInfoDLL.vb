' Wraps the native MediaInfo library through P/Invoke. The constructor creates a native handle,
' and every other call works on that handle. The expected order is New, Open, any queries (Inform,
' GetInfo, Count_Get, Option_, State_Get), then Close, while the finalizer deletes the handle. The
' query methods return the library's UTF-16 text pointers converted to strings. Most methods
' swallow errors, so a failed call gives an empty or default result rather than an exception.
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal
Public Class CustomMediaInfoDLL

#Region "DLL"

    Private Handle As IntPtr
    ''' <summary>
    ''' False only when creating the handle threw, such as when the DLL or its entry point cannot be
    ''' loaded.
    ''' </summary>
    Private IsOpenedMD As Boolean
    Public ReadOnly Property IsOpened() As Boolean
        Get
            Return IsOpenedMD
        End Get
    End Property

    'Enums
    Public Enum StreamKind As UInteger
        ''' <summary>
        ''' Members count up from 0 in this order and are passed to the library as plain numbers, so
        ''' the order must match the library's own numbering.
        ''' </summary>
        General
        Video
        Audio
        Text
        Chapters
        Image
        Menu
        Max
    End Enum
    Public Enum InfoKind As UInteger
        ''' <summary>
        ''' Like StreamKind, these are passed by position starting at 0, so the member order
        ''' matters.
        ''' </summary>
        Name
        Text
        Measure
        Options
        NameText
        MeasureText
        Info
        HowTo
        Max
    End Enum
    Public Enum InfoOptions As UInteger
        ShowInInform
        Reserved
        ShowInSupported
        TypeOfValue
        Max
    End Enum

    'Import of DLL functions
    <DllImport("MediaInfo.DLL", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Private Shared Function MediaInfo_New() As IntPtr
    End Function
    <DllImport("MediaInfo.DLL", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Private Shared Sub MediaInfo_Delete(ByVal Handle As IntPtr)
    End Sub
    ''' <summary>
    ''' VBByRefStr passes the string by reference as a native UTF-16 buffer, because CharSet is
    ''' Unicode.
    ''' </summary>
    <DllImport("MediaInfo.DLL", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Private Shared Function MediaInfo_Open(ByVal Handle As IntPtr, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef FileName As String) As UIntPtr
    End Function
    <DllImport("MediaInfo.DLL", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Private Shared Sub MediaInfo_Close(ByVal Handle As IntPtr)
    End Sub
    <DllImport("MediaInfo.DLL", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Private Shared Function MediaInfo_Inform(ByVal Handle As IntPtr, ByVal Reserved As UIntPtr) As IntPtr
    End Function
    <DllImport("MediaInfo.DLL", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Private Shared Function MediaInfo_GetI(ByVal Handle As IntPtr, ByVal StreamKind As UIntPtr, ByVal StreamNumber As UIntPtr, ByVal Parameter As UIntPtr, ByVal KindOfInfo As UIntPtr) As IntPtr
    End Function
    <DllImport("MediaInfo.DLL", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Private Shared Function MediaInfo_Get(ByVal Handle As IntPtr, ByVal StreamKind As UIntPtr, ByVal StreamNumber As UIntPtr, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef Parameter As String, ByVal KindOfInfo As UIntPtr, ByVal KindOfSearch As UIntPtr) As IntPtr
    End Function
    <DllImport("MediaInfo.DLL", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Private Shared Function MediaInfo_Option(ByVal Handle As IntPtr, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef Option_ As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef Value As String) As IntPtr
    End Function
    <DllImport("MediaInfo.DLL", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Private Shared Function MediaInfo_State_Get(ByVal Handle As IntPtr) As UIntPtr
    End Function
    <DllImport("MediaInfo.DLL", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Private Shared Function MediaInfo_Count_Get(ByVal Handle As IntPtr, ByVal StreamKind As UIntPtr, ByVal StreamNumber As IntPtr) As UIntPtr
    End Function

    'MediaInfoDLL functions
    Public Sub New()
        Try
            ' The flag is set before the native call, so it stays True unless that call throws.
            IsOpenedMD = True
            Handle = MediaInfo_New()
        Catch ex As Exception
            IsOpenedMD = False
        End Try
    End Sub
    Public Function Open(ByVal FileName As String) As Integer
        ' The library's UIntPtr result is narrowed to Integer.
        Return MediaInfo_Open(Handle, FileName)
    End Function
    Public Sub Close()
        On Error Resume Next
        ' Close is skipped when the handle is zero or negative; a 64-bit handle is read whole.
        ' Errors are ignored.
        If Not Handle.ToInt64 <= 0 Then MediaInfo_Close(Handle)
    End Sub
    ''' <summary>
    ''' The native handle is deleted when the instance is dropped, if the library loaded.
    ''' </summary>
    Protected Overrides Sub Finalize()
        On Error Resume Next
        If IsOpenedMD And Handle <> IntPtr.Zero Then MediaInfo_Delete(Handle)
        MyBase.Finalize()
    End Sub
    Public Function Inform() As String
        On Error Resume Next
        Return PtrToStringUni(MediaInfo_Inform(Handle, 0))
    End Function
    ''' <summary>
    ''' This overload selects the parameter by its numeric index within the stream.
    ''' </summary>
    Public Function GetInfo(ByVal StreamKind As StreamKind, ByVal StreamNumber As Integer, ByVal Parameter As Integer, Optional ByVal KindOfInfo As InfoKind = InfoKind.Text) As String
        On Error Resume Next
        Return PtrToStringUni(MediaInfo_GetI(Handle, StreamKind, StreamNumber, Parameter, KindOfInfo))
    End Function
    ''' <summary>
    ''' This overload selects the parameter by name. KindOfSearch sets which kind of entry the name
    ''' is matched against, and by default it is the name.
    ''' </summary>
    Public Function GetInfo(ByVal StreamKind As StreamKind, ByVal StreamNumber As Integer, ByVal Parameter As String, Optional ByVal KindOfInfo As InfoKind = InfoKind.Text, Optional ByVal KindOfSearch As InfoKind = InfoKind.Name) As String
        On Error Resume Next
        Return PtrToStringUni(MediaInfo_Get(Handle, StreamKind, StreamNumber, Parameter, KindOfInfo, KindOfSearch))
    End Function
    Public Function GetInfoObject(ByVal StreamKind As StreamKind, ByVal StreamNumber As Integer, ByVal Parameter As String, Optional ByVal KindOfInfo As InfoKind = InfoKind.Text, Optional ByVal KindOfSearch As InfoKind = InfoKind.Name) As IntPtr
        On Error Resume Next
        ' Returns the raw native pointer instead of a string, for callers that read it themselves.
        Return MediaInfo_Get(Handle, StreamKind, StreamNumber, Parameter, KindOfInfo, KindOfSearch)
    End Function
    Public Function Option_(ByVal Option__ As String, Optional ByVal Value As String = "") As String
        On Error Resume Next
        ' Value defaults to an empty string, which is passed as is.
        Return PtrToStringUni(MediaInfo_Option(Handle, Option__, Value))
    End Function
    Public Function State_Get() As Integer
        On Error Resume Next
        Return MediaInfo_State_Get(Handle)
    End Function
    Public Function Count_Get(ByVal StreamKind As StreamKind, Optional ByVal StreamNumber As UInt32 = UInt32.MaxValue) As Integer
        ' UInt32.MaxValue is the default that means no stream number was given. It is sent to the
        ' library as -1.
        If StreamNumber = UInt32.MaxValue Then
            Dim Temp As Int64 = -1
            Return MediaInfo_Count_Get(Handle, StreamKind, Temp)
        Else
            Return MediaInfo_Count_Get(Handle, StreamKind, StreamNumber)
        End If
    End Function

#End Region

End Class
