' Reads a CD's table of contents to build a freedb disc ID and query, looks the disc up on a
' background worker, and fills CDDTable with one row per track from the reply. DoScanCD is the
' entry point: with CDDB lookup it clears the public fields and calls QueryServer, whose DoWork
' runs GetCDDBQuery and the freedb Query and Read calls. RunWorkerCompleted then copies the disc
' entry into the public fields and the table. Czasy carries the per-track seconds from DoWork to
' RunWorkerCompleted. ResponseReady turns True once the work ends, on success and on failure
' alike.
Option Compare Text
Imports System.IO
Imports Freedb
Imports System.Collections.Specialized

Public Class ScannerCD

    Private WithEvents BackgroundWorker1 As New System.ComponentModel.BackgroundWorker
    Private cdEntry As CDEntry
    Public nArtist As String
    Public nAlbum As String
    Public nYear As String
    Public nGenre As String
    Public nExtended As String
    ''' <summary>
    ''' Star-separated track lengths in seconds, taken from the part of the query string after
    ''' "&lt;*&gt;".
    ''' </summary>
    Private Czasy As String
    Private DriveLetter As String
    Public ResponseReady As Boolean
    Public CoverPicReady As Boolean

    ''' <summary>
    ''' Adds the decimal digits of n, so 125 gives 1+2+5 = 8; zero or a negative n gives 0.
    ''' </summary>
    Protected Shared Function cddb_sum(ByVal n As Integer) As Integer
        Dim ret As Integer = 0
        While n > 0
            ret += (n Mod 10)
            n \= 10
        End While
        Return ret
    End Function

    ''' <summary>
    ''' Returns "discid+count+offsets+seconds&lt;*&gt;times*", or "" when no track count can be
    ''' read.
    ''' </summary>
    Public Function GetCDDBQuery(ByVal vDrive As String) As String
        On Error Resume Next
        Dim cd As New CDRom
        cd.OpenCDRom(vDrive)
        cd.ReadTOC()
        Dim t, t0 As Helper.TRACK_DATA
        Dim n_tracks As Integer
        Dim discid As ULong
        Dim length, offset, n, i As Integer
        Dim t_offset As Double
        Dim query As String
        Dim query_prefix, query_suffix, hexID As String
        Dim seconds As Integer
        Dim TracksTime As String = ""
        Dim cdLength As Integer
        n_tracks = cd.GetNumTracks()
        If n_tracks = -1 Then
            RaiseMyEvent(9, 11, 22, 0, 0, "", "", "", "", 0, 0)
            cd.CloseCDRom()
            Return ""
        End If
        query = n_tracks.ToString
        length = 0
        offset = 0
        t_offset = 0
        cdLength = 0
        i = 0
        While i < n_tracks
            t = cd.Toc.TrackData(i)
            ' Address_1 and Address_2 are minutes and seconds. At 75 frames a second, 2:05 with
            ' Address_3 = 10 gives 125*75+10 = 9385 frames.
            n = ((t.Address_1 * 60) + t.Address_2) * 75
            t_offset = n + t.Address_3
            ' Adds the digit sum of each track's start in seconds, so 2:05 adds cddb_sum(125) = 8.
            length += (cddb_sum(t.Address_1 * 60 + t.Address_2))
            seconds = cd.GetSeconds(i)
            cdLength += seconds
            TracksTime &= seconds & "*"
            query &= "+" & String.Format("{0}", t_offset)
            i += 1
        End While
        ' After the loop, i equals n_tracks, so this entry is the lead-out after the last track,
        ' and its seconds close both lists.
        TracksTime &= cd.GetSeconds(i) & "*"
        t = cd.Toc.TrackData(i)
        offset = t.Address_1 * 60 + t.Address_2
        query &= "+" & offset
        t = cd.Toc.TrackData(n_tracks)
        t0 = cd.Toc.TrackData(0)
        ' Replaces the loop's sum: the disc length is the lead-out's start in seconds minus the
        ' first track's start in seconds.
        cdLength = (((CInt(t.Address_1) * 60) + t.Address_2)) - (((CInt(t0.Address_1) * 60) + t0.Address_2))
        ' Packs the digit-sum total mod 255 into the top byte, the length into the next 16 bits
        ' and the track count into the low byte. For example, sum 40, 2400 s and 10 tracks give
        ' 0x28096000 | 0x0A, written as "2809600a".
        discid = ((CUInt(length) Mod 255) << 24) Or CUInt(cdLength << 8) Or CUInt(n_tracks)
        hexID = String.Format("{0:x8}", discid)
        query_prefix = hexID & "+" & query
        cd.CloseCDRom()
        cd = Nothing
        query_suffix = query_prefix & "<*>" & TracksTime
        Return query_suffix
    End Function


    Public Sub QueryServer(ByVal vDrive As String)
        On Error Resume Next
        DriveLetter = vDrive
        BackgroundWorker1.RunWorkerAsync()
    End Sub

    Private Sub BackgroundWorker1_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        On Error Resume Next
        Dim query As String

        Dim querySplit() As String
        query = GetCDDBQuery(DriveLetter)
        ' Setting Cancel sends RunWorkerCompleted down its branch that clears the public fields.
        If query = "" Then RaiseMyEvent(9, 11, 2, 0, 0, "", "", "", "", 0, 0) : e.Cancel = True : Exit Sub
        querySplit = Split(query, "<*>")
        query = querySplit(0)
        Czasy = querySplit(1)
        Dim fdb As New FreedbHelper()
        Dim ReplyCode As String
        Dim result As QueryResultCollection
        fdb.UserName = "test"
        fdb.Hostname = "abc.company"
        fdb.ClientName = "FreedbDemo"
        fdb.Version = "1.0"
        Dim res As QueryResult = New QueryResult("")
        result = New QueryResultCollection()
        ReplyCode = fdb.Query(query, res, result)
        ' With 210 or 211 the first listed match is used. With 200, res already holds the match
        ' from Query.
        If ReplyCode = "210" OrElse ReplyCode = "211" Then
            res = result(0)
        ElseIf ReplyCode <> "200" Then
            RaiseMyEvent(9, 11, 28, 0, 0, "", "", "", "", 0, 0) : e.Cancel = True : Exit Sub
        End If

        Dim read As StringCollection
        read = New StringCollection()
        cdEntry = New CDEntry(read)
        ReplyCode = fdb.Read(res, cdEntry)

        ' Read must answer 210; any other code ends the lookup as a failure.
        If ReplyCode <> "210" Then
            RaiseMyEvent(9, 11, 28, 0, 0, "", "", "", "", 0, 0) : e.Cancel = True : Exit Sub
        End If

    End Sub
    Private Sub BackgroundWorker1_RunWorkerCompleted(ByVal sender As System.Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted
        On Error Resume Next
        If Not e.Cancelled Then
            nAlbum = cdEntry.Title
            nArtist = cdEntry.Artist
            nGenre = cdEntry.Genre
            nYear = cdEntry.Year
            nExtended = cdEntry.ExtendedData
            Dim CDFiles() As String
            ' Entry i-1 of the drive's sorted root listing becomes the Location of track i.
            CDFiles = IO.Directory.GetFileSystemEntries(UCase(DriveLetter) & ":\")
            ' Linux lists a folder in no set order; the drive's root comes sorted on Windows.
            Array.Sort(CDFiles, StringComparer.Ordinal)
            Dim TracksTime() As String
            TracksTime = Split(Czasy, "*")

            Dim i As Integer
            For i = 1 To cdEntry.Tracks.Count
                Dim tr As Track
                Dim duration As Short
                Dim myIcon As Byte()
                tr = cdEntry.Tracks(i - 1)
                duration = TracksTime(i)
                myIcon = New Object
                Dim r = CDDTable.NewCDGrabberRow
                r.Icon = myIcon
                ' For example, 200 seconds shows as "00:03:20".
                r.PlayTime = TimeSpan.FromSeconds(Math.Round(duration)).ToString
                r.FileName = tr.Title
                If r.FileName = "" Then r.FileName = "Track" & i
                r.Track = CByte(i)
                r.Other = tr.ExtendedData
                r.Duration = duration
                ' At 75 frames a second, 200 seconds shows 15000 frames.
                r.FormatString = "CD Track: Stereo 44100 Khz, Frames: " & duration * 75
                r.Location = CDFiles(i - 1)
                CDDTable.AddCDGrabberRow(r)
            Next
            RaiseMyEvent(9, 1, 40, nArtist & " - " & nAlbum, 0, "", "", "", "", 0, 0)
            ResponseReady = True
        Else
            nArtist = ""
            nAlbum = ""
            nGenre = ""
            nYear = ""
            nExtended = ""
            ' Clears the cover picture too, so a failed lookup leaves no data from an earlier
            ' disc.
            PicCover = Nothing
            CoverPicReady = False
            ResponseReady = True
            Exit Sub
        End If
    End Sub
    Public Function ScanCD(ByVal CDPath As String, ByVal IncludeCDDB As Boolean) As Boolean
        On Error Resume Next
        DoScanCD(CDPath, IncludeCDDB)
    End Function
    Public Function ScanCD(ByVal CDIndex As Integer, ByVal IncludeCDDB As Boolean) As Boolean
        On Error Resume Next
        DoScanCD(CDRom.GetCDRomDriveData(CDIndex).Letter, IncludeCDDB)
    End Function

    Private Sub DoScanCD(ByVal CDPath As String, ByVal IncludeCDDB As Boolean)
        On Error Resume Next
        ' The table is emptied before either path fills it again.
        CDDTable.Rows.Clear()
        If IncludeCDDB Then
            ' Stays False until RunWorkerCompleted runs after the asynchronous query.
            Me.ResponseReady = False
            RaiseMyEvent(9, 2, 41, IIf(IncludeCDDB, 30, 0), 0, "", "", "", "", 0, 0)
            nArtist = ""
            nAlbum = ""
            nGenre = ""
            nYear = ""
            nExtended = ""
            PicCover = Nothing
            CoverPicReady = False
            Me.QueryServer(CDPath)
        Else
            Dim CDTracks As New CDInfo
            CDTracks.GetCDTracks(CDPath)
            CDTracks = Nothing

            ' Without a lookup, the flag is set as soon as GetCDTracks returns.
            Me.ResponseReady = True
        End If
    End Sub
End Class
