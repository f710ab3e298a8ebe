''' <summary>
''' The disc's own facts, without CDDB.
''' </summary>
Public Class CDInfo
    ''' <summary>
    ''' Fills CDDTable with the tracks of the disc in the drive of CDPath ("D" or "D:\..."), named
    ''' by number, each paired with the drive's root entry at its position.
    ''' </summary>
    Public Sub GetCDTracks(ByVal CDPath As String)
        Dim Drive As New CDRom
        Drive.OpenCDRom(CDPath)
        Drive.ReadTOC()
        Dim CDFiles As String() = IO.Directory.GetFileSystemEntries(UCase(Left(CDPath, 1)) & ":\")
        ' Linux lists a folder in no set order; the drive's root comes sorted on Windows.
        Array.Sort(CDFiles, StringComparer.Ordinal)
        For Track As Integer = 1 To Drive.GetNumTracks()
            Dim Duration As Short = Drive.GetSeconds(Track)
            Dim Row As PRIBENIXData.CDGrabberRow = CDDTable.NewCDGrabberRow
            Row.PlayTime = TimeSpan.FromSeconds(Duration).ToString
            Row.FileName = "Track" & Track
            Row.Track = Track
            Row.Other = ""
            Row.Duration = Duration
            Row.FormatString = "CD Track: Stereo 44100 Khz, Frames: " & Duration * 75
            Row.Location = CDFiles(Track - 1)
            CDDTable.AddCDGrabberRow(Row)
        Next
        Drive.CloseCDRom()
    End Sub
End Class
