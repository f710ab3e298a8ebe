Imports System.Drawing
Imports System.Runtime.InteropServices

''' <summary>
''' What the CD classes share: the TOC entry, the track table of the disc scanned last, its cover,
''' and the event through which they tell the program what happens.
''' </summary>
Public Module Helper
    ''' <summary>
    ''' An entry of a CD's table of contents as the drive reports it: Address_1, Address_2 and
    ''' Address_3 are the entry's start in minutes, seconds and frames (75 a second).
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure TRACK_DATA
        Public Reserved As Byte
        Public Control As Byte
        Public TrackNumber As Byte
        Public Reserved1 As Byte
        Public Address_0 As Byte
        Public Address_1 As Byte
        Public Address_2 As Byte
        Public Address_3 As Byte
    End Structure

    Public CDDTable As New PRIBENIXData.CDGrabberDataTable
    Public PicCover As Image

    ''' <summary>
    ''' ID, the three message numbers and the rest as IxraVik's Connection event has them;
    ''' SIData3 is either a number or text.
    ''' </summary>
    Public Delegate Sub ConnectionEventHandler(ByVal ID As Integer, ByVal SIData1 As Short, ByVal SIData2 As Short, ByVal SIData3 As Object, ByVal SIData4 As Short,
        ByVal SIData1Plus As String, ByVal SIData2Plus As String, ByVal SIData3Plus As String, ByVal PlainText As String, ByRef AddData As Object, ByRef AddData2 As Object)
    Public Event Connection As ConnectionEventHandler

    Public Sub RaiseMyEvent(ByVal ID As Integer, ByVal SIData1 As Short, ByVal SIData2 As Short, ByVal SIData3 As Object, ByVal SIData4 As Short,
        ByVal SIData1Plus As String, ByVal SIData2Plus As String, ByVal SIData3Plus As String, ByVal PlainText As String, ByRef AddData As Object, ByRef AddData2 As Object)
        RaiseEvent Connection(ID, SIData1, SIData2, SIData3, SIData4, SIData1Plus, SIData2Plus, SIData3Plus, PlainText, AddData, AddData2)
    End Sub
End Module
