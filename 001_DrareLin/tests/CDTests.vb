''' <summary>
''' The stand-in drives' discs (CDROM_DISCS) and the local CDDB (FREEDB_DATABASE) are folders of the
''' tests' own. The drive's root listing is, on Linux, the relative folder literally named "D:\".
''' Disc D: tracks at frames 150, 20000 and 40000, lead-out at 60000 (2, 266 2/3, 533 1/3 and 800 s).
''' </summary>
Public Class CDTests
    Implements IDisposable

    ''' <summary>
    ''' The same CreateFile declaration as CDRom's; here it hands MediaLoadChecker a handle for
    ''' drive E that the test opens itself.
    ''' </summary>
    Private Declare Ansi Function CreateFile Lib "kernel32" Alias "CreateFileA" (ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer,
        ByVal lpSecurityAttributes As IntPtr, ByVal dwCreationDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As IntPtr) As IntPtr
    ' MONO_IOMAP takes the backslash of "D:\" in a managed path for a separator, so the files in
    ' that folder are made and removed through libc.
    Private Declare Ansi Function CreateRootFile Lib "libc" Alias "creat" (ByVal Path As String, ByVal Mode As Integer) As Integer
    Private Declare Function CloseFile Lib "libc" Alias "close" (ByVal Descriptor As Integer) As Integer
    Private Declare Ansi Function RemoveRootFile Lib "libc" Alias "unlink" (ByVal Path As String) As Integer
    Private Declare Ansi Function RemoveRoot Lib "libc" Alias "rmdir" (ByVal Path As String) As Integer
    ''' <summary>
    ''' Each path is the folder "D:\", then a real "/" separator, so libc sees three files inside
    ''' that folder. In ordinal order they are the entries GetCDTracks pairs with tracks 1 to 3.
    ''' </summary>
    Private Shared ReadOnly RootFiles As String() = {"D:\/Track01.cda", "D:\/Track02.cda", "D:\/Track03.cda"}

    Private Const DiscId As String = "1b031e03"
    ''' <summary>
    ''' A fresh folder for each test object, since xUnit makes one per test, so discs and CDDB
    ''' entries never carry over between tests. Cddb lies inside it and is deleted with it in
    ''' Dispose.
    ''' </summary>
    Private ReadOnly Discs As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "discs-" & Guid.NewGuid().ToString("N"))).FullName
    Private ReadOnly Cddb As String = Path.Combine(Discs, "cddb")
    Private ReadOnly Events As New List(Of String)

    Public Sub New()
        Environment.SetEnvironmentVariable("CDROM_DISCS", Discs)
        Environment.SetEnvironmentVariable("FREEDB_DATABASE", Cddb)
        ' Disc D's four start frames: three tracks, then the lead-out at 60000, which the query
        ' reports as 800 seconds (60000 / 75).
        File.WriteAllText(Path.Combine(Discs, "D.toc"), "150 20000" & vbLf & "40000 60000" & vbLf)
        ' The path is relative to the working directory, so this folder and its files are rebuilt
        ' for every test.
        Directory.CreateDirectory("D:\")
        For Each RootFile As String In RootFiles
            CloseFile(CreateRootFile(RootFile, &O644))
        Next
        ' Every event from the CD classes is recorded, so a test can assert their exact sequence,
        ' or that none came.
        AddHandler Helper.Connection, AddressOf Record
        ' CDDTable is module state that outlives a test; clearing it keeps rows from an earlier
        ' scan out of the next one.
        CDDTable.Rows.Clear()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveHandler Helper.Connection, AddressOf Record
        Directory.Delete(Discs, True)
        ' The files go first, because rmdir removes only an empty folder.
        Array.ForEach(RootFiles, Sub(RootFile) RemoveRootFile(RootFile))
        RemoveRoot("D:\")
    End Sub

    Private Sub Record(ByVal ID As Integer, ByVal SIData1 As Short, ByVal SIData2 As Short, ByVal SIData3 As Object, ByVal SIData4 As Short,
        ByVal SIData1Plus As String, ByVal SIData2Plus As String, ByVal SIData3Plus As String, ByVal PlainText As String, ByRef AddData As Object, ByRef AddData2 As Object)
        ' The lock guards the list because a scan with CDDB finishes in the background, where its
        ' events may be raised.
        SyncLock Events
            ' CStr turns SIData3, a number or text, into the last field, e.g. "9,1,40,Some Artist
            ' - Some Album".
            Events.Add(ID & "," & SIData1 & "," & SIData2 & "," & CStr(SIData3))
        End SyncLock
    End Sub

    Private Sub AddEntry(ByVal Category As String, ByVal ParamArray Lines As String())
        Directory.CreateDirectory(Path.Combine(Cddb, Category))
        ' One file per category folder, named by the disc id the query gives for disc D.
        File.WriteAllLines(Path.Combine(Cddb, Category, DiscId), Lines)
    End Sub

    Private Shared Sub WaitFor(ByVal Scanner As ScannerCD)
        ' Ten seconds at most, so a scan that never answers fails the assertions instead of
        ' hanging the run.
        Dim Until As Date = Now.AddSeconds(10)
        While Not Scanner.ResponseReady AndAlso Now < Until
            Threading.Thread.Sleep(20)
        End While
        ' A short pause after the flag, as the example program also takes, before the table and
        ' name fields are read.
        Threading.Thread.Sleep(50)
    End Sub

    Private Shared Function Table() As String()
        ' One "|"-joined string per row lets a single assertion compare whole rows.
        Return CDDTable.Select(Function(Row) String.Join("|", Row.Track, Row.FileName, Row.PlayTime, Row.Duration, Row.FormatString, Row.Other)).ToArray()
    End Function

    <Fact>
    Public Sub MediaLoadChecker_RaisesDiscLoadedOnceADiscIsIn_OrAfterTheTimeout()
        File.WriteAllText(Path.Combine(Discs, "E.toc"), "")
        Dim Loaded As New Threading.AutoResetEvent(False)
        Dim Handler As MediaLoadChecker.DiscLoadedEventHandler = Sub() Loaded.Set()
        AddHandler MediaLoadChecker.DiscLoaded, Handler
        ' These are the same access, share and open values as CDRom's GENERIC_READ,
        ' FILE_SHARE_READ and OPEN_EXISTING. E.toc is still empty, so there is no disc.
        MediaLoadChecker.CDRomHandle = CreateFile("\\.\E:", &H80000000, 1, IntPtr.Zero, 3, 0, IntPtr.Zero)
        MediaLoadChecker.StartCheck()
        ' No event comes within 1.5 s while the drive's TOC is empty.
        Assert.False(Loaded.WaitOne(1500))
        File.WriteAllText(Path.Combine(Discs, "E.toc"), "150 9000")
        ' A TOC with an entry counts as a loaded disc and is reported within a second.
        Assert.True(Loaded.WaitOne(1000))
        ' Without a disc, the next check gives up after its 12 ticks of 300 ms.
        File.WriteAllText(Path.Combine(Discs, "E.toc"), "")
        Dim Started As Date = Now
        MediaLoadChecker.StartCheck()
        Assert.True(Loaded.WaitOne(6000))
        Assert.InRange((Now - Started).TotalSeconds, 3.3, 6)
        ' After raising the event once, the check stops, so no second event follows.
        Assert.False(Loaded.WaitOne(700))
        RemoveHandler MediaLoadChecker.DiscLoaded, Handler
    End Sub

    <Fact>
    Public Sub GetCDDBQuery_GivesDiscIdOffsetsAndDurations()
        Dim Scanner As New ScannerCD
        ' Durations are 150 \ 75 = 2, (20000 - 150) \ 75 = 264, then 20000 \ 75 = 266 twice. A
        ' lowercase letter works too, and a good read raises no event.
        Assert.Equal(DiscId & "+3+150+20000+40000+800<*>2*264*266*266*", Scanner.GetCDDBQuery("d"))
        Assert.Empty(Events)
        ' An empty TOC means no disc: an empty query and exactly one event.
        File.WriteAllText(Path.Combine(Discs, "D.toc"), "")
        Assert.Equal("", Scanner.GetCDDBQuery("D"))
        Assert.Equal({"9,11,22,0"}, Events)
    End Sub

    <Fact>
    Public Sub ScanCD_WithCDDB_FillsTheTableFromTheEntry()
        ' TTITLE2 is given twice and its parts are joined. The empty TTITLE1 leaves the number
        ' name Track2, and EXTT0 lands in Other.
        AddEntry("rock", "# xmcd", "DISCID=" & DiscId, "DTITLE=Some Artist / Some Album", "DYEAR=1999", "DGENRE=Rock",
                 "TTITLE0=First", "TTITLE1=", "TTITLE2=Third, long", "TTITLE2= title", "EXTD=Notes", "EXTT0=Live", "EXTT1=", "EXTT2=")
        Dim Scanner As New ScannerCD
        ' A leftover row that the scan must drop, since exactly three rows are expected.
        CDDTable.Rows.Add(CDDTable.NewCDGrabberRow)
        Scanner.ScanCD("D", True)
        WaitFor(Scanner)
        Assert.True(Scanner.ResponseReady)
        Assert.Equal({"Some Artist", "Some Album", "Rock", "1999", "Notes"}, {Scanner.nArtist, Scanner.nAlbum, Scanner.nGenre, Scanner.nYear, Scanner.nExtended})
        ' Times and frames come from the disc, as without CDDB: 264 s is 00:04:24, and 264 * 75 =
        ' 19800 frames.
        Assert.Equal({"1|First|00:04:24|264|CD Track: Stereo 44100 Khz, Frames: 19800|Live",
                      "2|Track2|00:04:26|266|CD Track: Stereo 44100 Khz, Frames: 19950|",
                      "3|Third, long title|00:04:26|266|CD Track: Stereo 44100 Khz, Frames: 19950|"}, Table())
        Assert.Equal(RootFiles, CDDTable.Select(Function(Row) Row.Location))
        Assert.Equal({"9,2,41,30", "9,1,40,Some Artist - Some Album"}, Events)
    End Sub

    <Fact>
    Public Sub ScanCD_WithCDDB_TakesTheFirstOfSeveralMatches()
        AddEntry("jazz", "DTITLE=Jazz Artist / Jazz Album", "TTITLE0=A", "TTITLE1=B", "TTITLE2=C")
        AddEntry("rock", "DTITLE=Rock Artist / Rock Album", "TTITLE0=D", "TTITLE1=E", "TTITLE2=F")
        Dim Scanner As New ScannerCD
        ' A drive index instead of a letter; index 0 reaches disc D here.
        Scanner.ScanCD(0, True)
        WaitFor(Scanner)
        ' Both categories hold an entry for the disc id; the test expects the jazz one.
        Assert.Equal("Jazz Album", Scanner.nAlbum)
        Assert.Equal({"A", "B", "C"}, CDDTable.Select(Function(Row) Row.FileName))
    End Sub

    <Fact>
    Public Sub ScanCD_WithCDDB_NoMatchClearsTheDiscFacts()
        ' Old values that a failed lookup must clear.
        Dim Scanner As New ScannerCD With {.nArtist = "Old", .nAlbum = "Old"}
        Scanner.ScanCD("D", True)
        WaitFor(Scanner)
        Assert.True(Scanner.ResponseReady)
        Assert.Equal({"", ""}, {Scanner.nArtist, Scanner.nAlbum})
        ' No entry leaves no rows at all, not even number-named ones.
        Assert.Empty(CDDTable)
        Assert.Equal({"9,2,41,30", "9,11,28,0"}, Events)
    End Sub

    <Fact>
    Public Sub ScanCD_WithoutCDDB_NamesTheTracksByNumber()
        Dim Scanner As New ScannerCD
        Scanner.ScanCD("D", False)
        ' Without CDDB the scan is done when the call returns, with no waiting.
        Assert.True(Scanner.ResponseReady)
        Assert.Equal({"1|Track1|00:04:24|264|CD Track: Stereo 44100 Khz, Frames: 19800|",
                      "2|Track2|00:04:26|266|CD Track: Stereo 44100 Khz, Frames: 19950|",
                      "3|Track3|00:04:26|266|CD Track: Stereo 44100 Khz, Frames: 19950|"}, Table())
        Assert.Equal(RootFiles, CDDTable.Select(Function(Row) Row.Location))
    End Sub
End Class
