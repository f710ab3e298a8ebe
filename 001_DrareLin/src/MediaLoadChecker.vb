Imports System.Timers
''' <summary>
''' Polls every 300 ms and raises DiscLoaded once, when media is present or when the counter reaches
''' 12 (about 3.6 seconds), so listeners must check the drive again.
''' </summary>
Public Class MediaLoadChecker

    Public Delegate Sub DiscLoadedEventHandler()

    Public Shared Event DiscLoaded As DiscLoadedEventHandler

    ' One tick at a time: OnTimedEvent starts the next when its check is done, so slow drive
    ' queries never overlap and the counter and the single raise need no lock.
    Private Shared Timing As New System.Timers.Timer(300) With {.AutoReset = False}
    Private Shared Timeout As Integer = 6
    Public Shared CDRomHandle As IntPtr
    Public Shared CDLetter As String

    Public Shared Sub StartCheck()
        On Error Resume Next
        AddHandler Timing.Elapsed, AddressOf OnTimedEvent
        ' Counter restarts on each call, so every check gets the full wait.
        Timeout = 0
        Timing.Enabled = True
        Timing.Start()
    End Sub


    Private Shared Function IsMediaInDisc() As Boolean
        On Error Resume Next
        Dim MediaPresent As Boolean
        If CDRomHandle <> -1 AndAlso CDRomHandle <> Nothing Then
            Dim bytesReturned As UInteger = 0
            If Declarations.DeviceIoControl(CDRomHandle, 2967552, IntPtr.Zero, Nothing, IntPtr.Zero, Nothing, bytesReturned, IntPtr.Zero) <> 0 Then
                MediaPresent = True
            End If
        End If
        Return MediaPresent
    End Function


    Private Shared Sub OnTimedEvent(ByVal source As Object, ByVal e As ElapsedEventArgs)
        On Error Resume Next
        If IsMediaInDisc() Or Timeout >= 12 Then
            Timing.Stop()
            ' Handler removed so the next StartCheck attaches it only once.
            RemoveHandler Timing.Elapsed, AddressOf OnTimedEvent
            RaiseEvent DiscLoaded()
        Else
            Timing.Start()
        End If
        Timeout += 1
    End Sub


End Class
