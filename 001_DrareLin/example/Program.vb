''' <summary>
''' Usage: DrareLin.Example.exe DriveLetter
''' With CDROM_DISCS naming the stand-in drives' folder (a "&lt;Letter&gt;.toc" per drive) and
''' FREEDB_DATABASE the local CDDB: prints the disc id, then the track table scanned without and
''' with CDDB.
''' </summary>
Module Program
    ' The drive's root listing is, on Linux, the relative folder literally named "D:\"; MONO_IOMAP
    ' takes that backslash for a separator, so its files are made through libc.
    Private Declare Ansi Function CreateRootFile Lib "libc" Alias "creat" (ByVal Path As String, ByVal Mode As Integer) As Integer
    Private Declare Function CloseFile Lib "libc" Alias "close" (ByVal Descriptor As Integer) As Integer

    Sub Main(ByVal Args As String())
        Dim Letter As String = UCase(Args(0))
        Dim Scanner As New ScannerCD
        Dim Query As String() = Scanner.GetCDDBQuery(Letter).Split("+"c)
        If Query.Length < 2 Then
            Console.WriteLine("No disc in drive " & Letter)
            Return
        End If
        Console.WriteLine("Disc id: " & Query(0))
        IO.Directory.CreateDirectory(Letter & ":\")
        For Track As Integer = 1 To CInt(Query(1))
            CloseFile(CreateRootFile(Letter & ":\/Track" & Track.ToString("00") & ".cda", &O644))
        Next

        Scanner.ScanCD(Letter, False)
        PrintTable("Without CDDB")
        Scanner.ScanCD(Letter, True)
        While Not Scanner.ResponseReady
            Threading.Thread.Sleep(50)
        End While
        Threading.Thread.Sleep(100)
        PrintTable("With CDDB: " & Scanner.nArtist & " / " & Scanner.nAlbum & " (" & Scanner.nYear & ", " & Scanner.nGenre & ")")
    End Sub

    Private Sub PrintTable(ByVal Title As String)
        Console.WriteLine(Title)
        For Each Row As PRIBENIXSystem.PRIBENIXData.CDGrabberRow In CDDTable
            Console.WriteLine("  " & Row.Track & ". " & Row.FileName & "  " & Row.PlayTime & "  " & Row.Location)
        Next
    End Sub
End Module
