' Gathers lyrics, artist pictures and album covers for one media file into the shared
' Audio.IDTagger.TagsData.V2 fields, trying several sources in a fixed order. GetMeData clears
' those fields and then calls the private lookups in turn: the library databases, the lyrics
' database and text files on disk for lyrics, then the library databases and image files on disk
' for pictures, and last the file's own tag. Each later lyrics or picture source is gated on its
' field still being empty, so the first source to fill a field keeps it, except in the tag step,
' where the tag's values win and the earlier ones are only a fallback. The methods return nothing
' and write straight into the shared V2 fields, each under On Error Resume Next. Option Compare
' Text makes every string comparison, Select Case and InStr call below case-insensitive.
Option Compare Text

Imports System.Drawing
Imports System.IO

Namespace DataInformation

Public Class LyricsCovers

    ''' <summary>
    ''' Resets the shared lyrics, picture and cover fields, then walks the sources. GetFrom is a set
    ''' of WhereGetData bits: when it is AllUserSet (zero) each step follows its Options\Media
    ''' registry switch, otherwise only the steps whose bit is set run and the registry value makes
    ''' no difference.
    ''' </summary>
    Public Sub GetMeData(ByVal MediaFilePath As String, ByVal GetFrom As WhereGetData)
        On Error Resume Next
        Dim RegIsTrue As Boolean
        Audio.IDTagger.TagsData.V2.Lyrics = ""
        Audio.IDTagger.TagsData.V2.ArtistPictures = Nothing
        Audio.IDTagger.TagsData.V2.ArtistPicturesIndex = 0
        Audio.IDTagger.TagsData.V2.AlbumCoverBig = Nothing
        Audio.IDTagger.TagsData.V2.AlbumCoverSmall = Nothing
        RegIsTrue = True
        ' And binds tighter than Or, so this reads as (registry switch And GetFrom = AllUserSet)
        ' Or (GetFrom has the LyricsLibrary bit). For GetFrom = LyricsDisk Or PicturesMP3 = 72, 72
        ' And 2 = 0 skips this step, while the disk lyrics step (72 And 8 = 8) and the tag step
        ' (72 And 64 = 64) run. The last argument True asks GetDataHML for lyrics as well as
        ' pictures.
        If CBool(ValraBex.Reg.GetValue(RegIsTrue, "Options\Media", "LibraryConnect", False)) And GetFrom = WhereGetData.AllUserSet Or (GetFrom And WhereGetData.LyricsLibrary) <> 0 Then
            'Lyrics from media library files 
            GetDataHML(MediaFilePath, "", "", 1, False, True)
        End If
        ' The shared lyrics database is tried only when the library lookup left the lyrics empty.
        If Audio.IDTagger.TagsData.V2.Lyrics = "" Then
            RegIsTrue = True
            If CBool(ValraBex.Reg.GetValue(RegIsTrue, "Options\Media", "LyricsShared", False)) And GetFrom = WhereGetData.AllUserSet Or (GetFrom And WhereGetData.SharedLyrics) <> 0 Then
                'Lyrics from MediaLyrics DB
                GetLyricsFromLyricsDB(MediaFilePath)
            End If
        End If

        If Audio.IDTagger.TagsData.V2.Lyrics = "" Then
            RegIsTrue = True
            If CBool(ValraBex.Reg.GetValue(RegIsTrue, "Options\Media", "LyricsDisk", False)) And GetFrom = WhereGetData.AllUserSet Or (GetFrom And WhereGetData.LyricsDisk) <> 0 Then
                'Lyrics from disk files 
                GetLyricsDataFromDisk(MediaFilePath)
            End If
        End If
        'Pictures first checks
        If Audio.IDTagger.TagsData.V2.ArtistPictures.Length = 0 Then
            RegIsTrue = True
            ' Same library lookup as above, but with FetchLyrics False so lyrics already found by
            ' the database or disk steps are not replaced by the library row.
            If CBool(ValraBex.Reg.GetValue(RegIsTrue, "Options\Media", "LibraryPicturesConnect", False)) And GetFrom = WhereGetData.AllUserSet Or (GetFrom And WhereGetData.PicturesLibrary) <> 0 Then
                'Pictures from media library files 
                GetDataHML(MediaFilePath, "", "", 1, False, False)
            End If
        End If
        If Audio.IDTagger.TagsData.V2.ArtistPictures.Length = 0 Then
            RegIsTrue = True
            If CBool(ValraBex.Reg.GetValue(RegIsTrue, "Options\Media", "PicturesDisk", False)) And GetFrom = WhereGetData.AllUserSet Or (GetFrom And WhereGetData.PicturesDisk) <> 0 Then
                ' Pictures from disk files
                GetPicturesFromDisk(MediaFilePath)
            End If
        End If

        ' The tag step runs while either lyrics or pictures are still missing, and fills in what
        ' the earlier sources did not find.
        If Audio.IDTagger.TagsData.V2.ArtistPictures.Length = 0 Or Audio.IDTagger.TagsData.V2.Lyrics = "" Then
            RegIsTrue = True
            ' OptVal1 holds the LyricsMP3 registry switch, counted only when GetFrom is
            ' AllUserSet; the next test ORs it with the PicturesMP3 switch and with either tag
            ' bit, so any one of the four triggers the tag read, and that single read may fill
            ' lyrics and pictures alike.
            Dim OptVal1 As Boolean = CBool(ValraBex.Reg.GetValue(RegIsTrue, "Options\Media", "LyricsMP3", False)) And GetFrom = WhereGetData.AllUserSet
            RegIsTrue = True
            If OptVal1 Or CBool(ValraBex.Reg.GetValue(RegIsTrue, "Options\Media", "PicturesMP3", False)) And GetFrom = WhereGetData.AllUserSet Or (GetFrom And WhereGetData.LyricsMP3) <> 0 Or (GetFrom And WhereGetData.PicturesMP3) <> 0 Then
                'Lyrics and pictures from MP3 files 
                GetMP3Data(MediaFilePath)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Looks up lyrics by the file's base name in the Songs table of MediaLibraryFiles.sdf and,
    ''' when that gives no lyrics, in the CDAudioTracks table of CDCataloger.sdf; only the first
    ''' matching row of each query is read.
    ''' </summary>
    Private Sub GetLyricsHML(ByVal MediaFileName As String)
        'Return the lyrics on a specific file
        On Error Resume Next
        Dim Path As String = (System.IO.Path.Combine(ValraBex.DB.DataDir, "MediaLibraryFiles.sdf"))
        If Not My.Computer.FileSystem.FileExists(Path) Then Exit Sub
        Dim DtblSet As New DataTable
        Dim SQLPrg As String
        SQLPrg = "Select * from Songs WHERE " & ValraBex.DB.ValidSelectStatement("Title", System.IO.Path.GetFileNameWithoutExtension(MediaFileName))
        Dim DtpAdp As New SqlServerCe.SqlCeDataAdapter(SQLPrg, "Data Source=|DataDirectory|\MediaLibraryFiles.sdf;Max Database Size=4090")
        DtpAdp.Fill(DtblSet)
        DtpAdp.Dispose()
        If DtblSet.Rows.Count > 0 Then
            Dim TheRow As DataRow = DtblSet.Rows.Item(0)
            Audio.IDTagger.TagsData.V2.Lyrics = TheRow.Item("Lyrics")
        End If
        'See if the lyrics are already loaded
        If Audio.IDTagger.TagsData.V2.Lyrics > "" Then
            DtblSet.Dispose()
            Exit Sub
        End If
        ' When the name holds a dash, only the text between the first and second dash is kept,
        ' trimmed, for the CD query: "Artist - Song" gives "Song", and "A - B - C" gives "B".
        If InStr(MediaFileName, "-") > 0 Then
            Dim Flds() As String = Split(MediaFileName, "-")
            MediaFileName = Trim(Flds.GetValue(1))
        End If
        'Let's check the CDCataloger database CDAudioTracks table
        SQLPrg = "Select * from CDAudioTracks WHERE " & ValraBex.DB.ValidSelectStatement("Title", System.IO.Path.GetFileNameWithoutExtension(MediaFileName))
        DtpAdp = New SqlServerCe.SqlCeDataAdapter(SQLPrg, "Data Source=|DataDirectory|\CDCataloger.sdf;Max Database Size=4090")
        DtpAdp.Fill(DtblSet)
        DtpAdp.Dispose()
        If DtblSet.Rows.Count > 0 Then
            Dim TheRow As DataRow = DtblSet.Rows.Item(0)
            Audio.IDTagger.TagsData.V2.Lyrics = TheRow.Item("Lyrics")
        End If
        DtblSet.Dispose()
    End Sub

    ''' <summary>
    ''' Finds the file's row in the library Songs table by base name, then uses its Artist and Album
    ''' to load artist pictures and album covers from the other library databases. Nothing happens
    ''' when the library file is not found under My Documents or no Songs row matches, and only the
    ''' first matching row is used. V2.Present is set as soon as a Songs row is found, even if no
    ''' picture or cover follows.
    ''' </summary>
    Public Sub GetDataHML(ByVal MediaFileName As String, ByVal ArtistName As String, ByVal AlbumName As String, ByVal IleLoadPic As Short, ByVal RandomPic As Boolean, ByVal FetchLyrics As Boolean)
        'Return the artists and covers stored on Media Library files database on a specific file name
        On Error Resume Next
        Dim MLDir As String = (System.IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.MyDocuments, "Ixvonix Software Databases\Home Multimedia Library\MediaLibraryFiles.sdf"))
        If Not My.Computer.FileSystem.FileExists(MLDir) Then Exit Sub
        Dim I, J As Integer
        Dim DtblSet As New DataTable
        Dim SQLPrg As String
        SQLPrg = "Select * from Songs WHERE " & ValraBex.DB.ValidSelectStatement("Title", System.IO.Path.GetFileNameWithoutExtension(MediaFileName))
        Dim DtpAdp As New SqlServerCe.SqlCeDataAdapter(SQLPrg, "Data Source=|DataDirectory|\MediaLibraryFiles.sdf;Max Database Size=4090")
        DtpAdp.Fill(DtblSet)
        DtpAdp.Dispose()
        If DtblSet.Rows.Count > 0 Then
            Audio.IDTagger.TagsData.V2.Present = True
            Dim TheRow As DataRow = DtblSet.Rows.Item(0)
            If FetchLyrics Then Audio.IDTagger.TagsData.V2.Lyrics = TheRow.Item("Lyrics")
            ' Names passed in by the caller take priority; the row's Artist and Album are used
            ' only when the matching argument is empty.
            If CStr(TheRow.Item("Artist")) > "" And ArtistName = "" Then ArtistName = TheRow.Item("Artist")
            If CStr(TheRow.Item("Album")) > "" And AlbumName = "" Then AlbumName = TheRow.Item("Album")
            'Get down artist pictures
            If ArtistName > "" Then
                SQLPrg = "Select * from ArtistPictures WHERE " & ValraBex.DB.ValidSelectStatement("Artist", ArtistName)
                DtpAdp = New SqlServerCe.SqlCeDataAdapter(SQLPrg, "Data Source=|DataDirectory|\MediaLibraryArtistPictures.sdf;Max Database Size=4090")
                ' Rows are cleared before each refill because Fill adds to what the table already
                ' holds, and the code reads Rows.Item(0) or Item(I) after each query.
                DtblSet.Rows.Clear()
                DtpAdp.Fill(DtblSet)
                DtpAdp.Dispose()
                ' With RandomPic the rows just fetched are not used; GetPictureFromIndex runs its
                ' own query and stores a single randomly chosen picture.
                If RandomPic Then
                    GetPictureFromIndex(-1, ArtistName)
                Else
                    If DtblSet.Rows.Count > 0 Then
                        Dim DtblPicSrc As New DataTable
                        For I = 0 To DtblSet.Rows.Count - 1
                            ' IleLoadPic caps how many picture rows are loaded: with 5 rows and
                            ' IleLoadPic = 3 the loop stops before I = 3, so at most indices 0 to
                            ' 2 are filled; a value of 0 or less loads none.
                            If I + 1 > IleLoadPic Then Exit For
                            TheRow = DtblSet.Rows.Item(I)
                            Dim PictureSrcID As String = TheRow.Item("SourceID")
                            TheRow = Nothing
                            SQLPrg = "Select * from Sources WHERE " & ValraBex.DB.ValidSelectStatement("SourceID", PictureSrcID)
                            DtpAdp = New SqlServerCe.SqlCeDataAdapter(SQLPrg, "Data Source=|DataDirectory|\MediaLibraryArtistPicturesSources.sdf;Max Database Size=4090")
                            DtblPicSrc.Rows.Clear()
                            DtpAdp.Fill(DtblPicSrc)
                            DtpAdp.Dispose()
                            If DtblPicSrc.Rows.Count > 0 Then
                                TheRow = DtblPicSrc.Rows.Item(0)
                                ReDim Preserve Audio.IDTagger.TagsData.V2.ArtistPictures(I)
                                Audio.IDTagger.TagsData.V2.ArtistPictures(I) = Helper.BytesToImg(TheRow.Item("SourceData"))
                                TheRow = Nothing
                            End If
                        Next
                        DtblPicSrc.Dispose()
                    End If
                End If
            End If
            'Get down album covers
            If AlbumName > "" And ArtistName > "" Then
                ' Albums are matched on artist and title together, which is why a cover lookup
                ' needs both names.
                SQLPrg = "Select * from Albums WHERE " & ValraBex.DB.ValidSelectStatement("Artist", ArtistName) & " AND " & ValraBex.DB.ValidSelectStatement("Title", AlbumName)
                DtpAdp = New SqlServerCe.SqlCeDataAdapter(SQLPrg, "Data Source=|DataDirectory|\MediaLibraries.sdf;Max Database Size=4090")
                DtblSet.Rows.Clear()
                DtpAdp.Fill(DtblSet)
                DtpAdp.Dispose()
                If DtblSet.Rows.Count > 0 Then
                    TheRow = DtblSet.Rows.Item(0)
                    'Fetch the smallest picture 
                    Audio.IDTagger.TagsData.V2.AlbumCoverSmall = Helper.BytesToImg(TheRow.Item("Cover"))
                    'Get the Big pictures
                    Dim LstDd() As String = Split(TheRow.Item("CoversIDs"), "*")
                    TheRow = Nothing
                    Dim DtblCovers As New DataTable
                    ' CoversIDs is a "*"-separated list and the big cover array gets one slot per
                    ' piece: "12*15*" splits into three pieces, so slots 0 and 1 get covers 12 and
                    ' 15, while slot 2, like any empty or unmatched ID, stays Nothing.
                    ReDim Audio.IDTagger.TagsData.V2.AlbumCoverBig(LstDd.Length - 1)
                    For J = 0 To LstDd.Length - 1
                        If LstDd(J) > "" Then
                            SQLPrg = "Select * from AlbumCovers WHERE " & ValraBex.DB.ValidSelectStatement("CoverID", LstDd(J))
                            DtpAdp = New SqlServerCe.SqlCeDataAdapter(SQLPrg, "Data Source=|DataDirectory|\AlbumsCovers.sdf;Max Database Size=4090")
                            DtblCovers.Rows.Clear()
                            DtpAdp.Fill(DtblCovers)
                            DtpAdp.Dispose()
                            If DtblCovers.Rows.Count > 0 Then
                                TheRow = DtblCovers.Rows.Item(0)
                                Audio.IDTagger.TagsData.V2.AlbumCoverBig(J) = Helper.BytesToImg(TheRow.Item("Cover"))
                                TheRow = Nothing
                            End If
                        End If
                    Next
                    DtblCovers.Dispose()
                End If
            End If
            TheRow = Nothing
        End If
        DtblSet.Dispose()
    End Sub

    ''' <summary>
    ''' Stores one artist picture as a one-element V2.ArtistPictures array and sets V2.Present when
    ''' the picture's source row exists. A PicNumber of -1 with two or more picture rows picks a row
    ''' at random; every other case, including any other PicNumber, uses the first row.
    ''' </summary>
    Private Sub GetPictureFromIndex(ByVal PicNumber As Short, ByVal ArtistName As String)
        'Fetch a specific picture number
        On Error Resume Next
        Dim DtblSet As New DataTable
        Dim SQLPrg, PictureSrcID As String
        SQLPrg = "Select * from ArtistPictures WHERE " & ValraBex.DB.ValidSelectStatement("Artist", ArtistName)
        Dim DtpAdp As New SqlServerCe.SqlCeDataAdapter(SQLPrg, "Data Source=|DataDirectory|\MediaLibraryArtistPictures.sdf;Max Database Size=4090")
        DtblSet.Rows.Clear()
        DtpAdp.Fill(DtblSet)
        DtpAdp.Dispose()
        Dim TheRow As DataRow
        If PicNumber = -1 And DtblSet.Rows.Count > 1 Then
            Randomize()
            ' Ticks is reduced modulo Integer.MaxValue so the seed fits an Int32.
            Dim oRandom As New Random(CInt(Date.Now.Ticks Mod Integer.MaxValue))
            ' Random.Next excludes its upper bound, so with 4 rows this yields 1 to 4, which the
            ' row lookup below turns into index 0 to 3.
            PicNumber = oRandom.Next(1, DtblSet.Rows.Count + 1)
        Else
            PicNumber = 1
        End If
        TheRow = DtblSet.Rows.Item(PicNumber - 1)
        PictureSrcID = TheRow.Item("SourceID")
        TheRow = Nothing
        SQLPrg = "Select * from Sources WHERE " & ValraBex.DB.ValidSelectStatement("SourceID", PictureSrcID)
        DtpAdp = New SqlServerCe.SqlCeDataAdapter(SQLPrg, "Data Source=|DataDirectory|\MediaLibraryArtistPicturesSources.sdf;Max Database Size=4090")
        Dim DtblPicSrc As New DataTable
        DtblPicSrc.Rows.Clear()
        DtpAdp.Fill(DtblPicSrc)
        DtpAdp.Dispose()
        If DtblPicSrc.Rows.Count > 0 Then
            ReDim Audio.IDTagger.TagsData.V2.ArtistPictures(0)
            TheRow = DtblPicSrc.Rows.Item(0)
            Audio.IDTagger.TagsData.V2.ArtistPictures(0) = Helper.BytesToImg(TheRow.Item("SourceData"))
            TheRow = Nothing
            Audio.IDTagger.TagsData.V2.Present = True
        End If
    End Sub

    ''' <summary>
    ''' Finds lyrics in MediaLyrics.sdf in two steps: a Songs row matching the file title gives a
    ''' SongID, then the Lyrics table gives the text for that ID. One title can have several Songs
    ''' rows told apart by Tag: "video" and "audio" rows match on the file's extension, other tags
    ''' match text in the bracketed part of the file name, and an untagged row is the fallback.
    ''' </summary>
    Private Sub GetLyricsFromLyricsDB(ByVal TheFile As String)
        'Get the lyrics from MediaLyrics.sdf databse
        On Error Resume Next
        Dim SongID As String = ""
        Dim Path As String = (System.IO.Path.Combine(ValraBex.DB.DataDir, "MediaLyrics.sdf"))
        If Not My.Computer.FileSystem.FileExists(Path) Then Exit Sub
        Dim I As Integer
        Dim FoundOK As Boolean
        Dim TagM, TxtFile, LyrcFromBracket As String
        Dim FileTitle As String = System.IO.Path.GetFileNameWithoutExtension(TheFile)
        Dim Expression1 As String = "(" 'CDNbr Add Multiple supoort (Between "(" and ")" chars)
        Dim Expression2 As String = ")"
        ' Whatever BetweenCharsIncluded returns is cut from the title before the query; if it
        ' returns "(Live)" for "Song (Live)", the query uses "Song" and "(Live)" stays in
        ' LyrcFromBracket for tag matching.
        LyrcFromBracket = ValraBex.DataRoutines.BetweenCharsIncluded(FileTitle, Expression1, Expression2)
        TxtFile = System.IO.Path.GetFileNameWithoutExtension(TheFile)
        If LyrcFromBracket > "" Then TxtFile = Trim(TxtFile.Replace(LyrcFromBracket, ""))
        Dim SQLPrg As String = "Select * from Songs WHERE " & ValraBex.DB.ValidSelectStatement("Title", TxtFile)
        Dim DtpAdp As New SqlServerCe.SqlCeDataAdapter(SQLPrg, "Data Source=|DataDirectory|\MediaLyrics.sdf;Max Database Size=4090")
        Dim DtblSet As New DataTable
        DtpAdp.Fill(DtblSet)
        DtpAdp.Dispose()
        TagM = ""
        If DtblSet.Rows.Count = 0 Then
            DtblSet.Dispose()
            Exit Sub
        End If
        FoundOK = False
        ' InStr is a substring test made case-insensitive by Option Compare Text, so ".MP3"
        ' matches the audio list. An empty extension makes InStr return 1, so a file with no
        ' extension matches whichever "video" or "audio" row comes first.
        For I = 0 To DtblSet.Rows.Count - 1
            TagM = DtblSet.Rows.Item(I).Item("Tag") 'Chech is this is a video lyrics
            SongID = DtblSet.Rows.Item(I).Item("SongID")
            Select Case TagM
                Case "video"
                    If InStr(".mpg .mpeg .asf .avi .wmv .swf .mov .vob .mp4 .ifo .flv .f4v .3gp .qt .mkv .rm .ram .ogm .mxf .mj2 .mts .mt2s .ts", IO.Path.GetExtension(TheFile)) > 0 Then
                        FoundOK = True
                        Exit For
                    End If
                Case "audio"
                    If InStr(".mp3 .mp1 .mp2 .wav .ogg .aiff .aifc .au .wma .m4a .flac .aac .ac3 .wv .it .xm .s3m .mod .mtm .umx .mo3 .cda .mid .raw .mpa .g729 .g726 .g723 .g721 .gsm .vox .mpc .mp+ .mpga .amr .ra", IO.Path.GetExtension(TheFile)) > 0 Then
                        FoundOK = True
                        Exit For
                    End If
                Case Else
                    If InStr(LyrcFromBracket, TagM) > 0 Then
                        FoundOK = True
                        Exit For
                    End If
            End Select
        Next
        ' SongID still holds the last row visited, so if no row has an empty Tag either, that last
        ' row's ID is used for the lyrics query.
        If Not FoundOK Then
            'Song was not lyrics using media type either, maybe lyrics both for mp3 or video
            For I = 0 To DtblSet.Rows.Count - 1
                TagM = DtblSet.Rows.Item(I).Item("Tag")
                If TagM = "" Then
                    SongID = DtblSet.Rows.Item(I).Item("SongID")
                    Exit For
                End If
            Next
        End If
        SQLPrg = "Select * from Lyrics WHERE " & ValraBex.DB.ValidSelectStatement("SongID", SongID)
        SongID = ""
        DtpAdp = New SqlServerCe.SqlCeDataAdapter(SQLPrg, "Data Source=|DataDirectory|\MediaLyrics.sdf;Max Database Size=4090")
        DtblSet.Rows.Clear()
        DtpAdp.Fill(DtblSet)
        DtpAdp.Dispose()
        If DtblSet.Rows.Count > 0 Then Audio.IDTagger.TagsData.V2.Lyrics = DtblSet.Rows.Item(0).Item("LyricsText")
        DtblSet.Dispose()
    End Sub

    ''' <summary>
    ''' Reads lyrics from a .txt file named after the media file, in the CustomLyricsFolder registry
    ''' folder when that folder exists, else in a "Lyrics" subfolder beside the media file. For
    ''' "D:\Music\Song.mp3" with no custom folder it reads "D:\Music\Lyrics\Song.txt", decoded with
    ''' Encoding.Default.
    ''' </summary>
    Private Sub GetLyricsDataFromDisk(ByVal vFilePath As String)
        'Fetch lyrics data from disk data files
        On Error Resume Next
        Dim LyricFolder As String
        Dim LyricPath As String
        Dim UseLyrics As Boolean
        Dim RegIsTrue As Boolean = True
        LyricFolder = Trim(CStr(ValraBex.Reg.GetValue(RegIsTrue, "Options\Playback", "CustomLyricsFolder", Nothing)))
        If Not My.Computer.FileSystem.DirectoryExists(LyricFolder) Then LyricFolder = ""
        RegIsTrue = True
        UseLyrics = CBool(ValraBex.Reg.GetValue(RegIsTrue, "Options\Playback", "LyricsDisk", False))
        If LyricFolder = "" Then
            'Use the default path  
            LyricFolder = System.IO.Path.Combine(IO.Path.GetDirectoryName(vFilePath), "Lyrics")
        End If
        LyricPath = System.IO.Path.Combine(LyricFolder, System.IO.Path.GetFileName(vFilePath))
        LyricPath = System.IO.Path.ChangeExtension(LyricPath, ".txt")
        If My.Computer.FileSystem.FileExists(LyricPath) Then
            Audio.IDTagger.TagsData.V2.Lyrics = My.Computer.FileSystem.ReadAllText(LyricPath, System.Text.Encoding.Default)
        End If
    End Sub

    ''' <summary>
    ''' Loads every image named after the media file, one per extension in the list, from the
    ''' CustomPicturesFolder registry folder or else a "Pictures" subfolder beside the media file,
    ''' into V2.ArtistPictures; with no match the array is set to Nothing.
    ''' </summary>
    Private Sub GetPicturesFromDisk(ByVal PicturePath As String)
        'Fetch an album cover from jpg, gif and bmp files 
        On Error Resume Next
        Dim PictureFolder As String
        Dim GotPictureToo As Boolean
        ' The space-separated list becomes an array by swapping each space for "^" and splitting
        ' on it.
        Dim PicObjs As String = (".jpg .jpeg .exif .gif .bmp .png .tif .tiff .emf .ico .wmf").Replace(Space(1), "^")
        Dim ValidExt() As String = Split(PicObjs, "^")
        Dim J As Integer
        Dim ThePicture As String
        Dim RegIsTrue As Boolean = True
        PictureFolder = CStr(ValraBex.Reg.GetValue(RegIsTrue, "Options\Playback", "CustomPicturesFolder", Nothing))
        If Not My.Computer.FileSystem.DirectoryExists(PictureFolder) Then PictureFolder = ""
        If PictureFolder = "" Then
            'Use the default path  
            PictureFolder = System.IO.Path.Combine(IO.Path.GetDirectoryName(PicturePath), "Pictures")
        End If
        GotPictureToo = False
        ' The array always keeps one spare slot at its end: each hit fills the spare slot and then
        ' adds a new one. With Song.jpg and Song.png found it ends at length 3, and the trim after
        ' the loop cuts it to 2.
        ReDim Audio.IDTagger.TagsData.V2.ArtistPictures(0)
        For J = 0 To ValidExt.Length - 1
            ThePicture = System.IO.Path.Combine(PictureFolder, System.IO.Path.GetFileName(PicturePath))
            ' ChangeExtension replaces the media extension, so "Song.mp3" is tried as "Song.jpg",
            ' "Song.jpeg" and so on, each existing one adding a picture.
            ThePicture = System.IO.Path.ChangeExtension(ThePicture, ValidExt(J))
            If My.Computer.FileSystem.FileExists(ThePicture) Then
                GotPictureToo = True
                ' Read from the file's bytes, so the file is not held open while the Bitmap lives.
                Audio.IDTagger.TagsData.V2.ArtistPictures(Audio.IDTagger.TagsData.V2.ArtistPictures.Length - 1) = New Bitmap(New MemoryStream(File.ReadAllBytes(ThePicture)))
                ReDim Preserve Audio.IDTagger.TagsData.V2.ArtistPictures(Audio.IDTagger.TagsData.V2.ArtistPictures.Length)
            End If
        Next
        If GotPictureToo Then
            ReDim Preserve Audio.IDTagger.TagsData.V2.ArtistPictures(Audio.IDTagger.TagsData.V2.ArtistPictures.Length - 2)
        Else
            Audio.IDTagger.TagsData.V2.ArtistPictures = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Reads the file's tag through IDTagger.GetTagInfo with TagVersionEnum.V2, then merges field
    ''' by field: a value from the tag wins, and an empty one is refilled from what the earlier
    ''' sources stored in Found.
    ''' </summary>
    Private Sub GetMP3Data(ByVal FilePath As String)
        'Fetch the pictures from MP3 file
        On Error Resume Next
        Dim GetTag As New Audio.IDTagger
        ' The tag read starts from empty tags, so what the earlier sources found is kept aside
        ' and put back where the tag gives none.
        Dim Found As Audio.IDTagger.TagV2Struct = Audio.IDTagger.TagsData.V2
        ' A failed read clears lyrics and pictures, so the merge below puts back the earlier
        ' values rather than keeping anything left in those fields.
        If Not GetTag.GetTagInfo(FilePath, Audio.IDTagger.TagVersionEnum.V2) Then
            Audio.IDTagger.TagsData.V2.Lyrics = ""
            Audio.IDTagger.TagsData.V2.ArtistPictures = Nothing
        End If
        ' Each field falls back on its own, so a tag with lyrics but no pictures keeps its lyrics
        ' alongside the pictures found earlier.
        With Audio.IDTagger.TagsData.V2
            If .Lyrics = "" Then .Lyrics = Found.Lyrics
            If .ArtistPictures Is Nothing OrElse .ArtistPictures.Length = 0 Then .ArtistPictures = Found.ArtistPictures
            If .AlbumCoverSmall Is Nothing Then .AlbumCoverSmall = Found.AlbumCoverSmall
            If .AlbumCoverBig Is Nothing Then .AlbumCoverBig = Found.AlbumCoverBig
        End With
        GetTag = Nothing
    End Sub

    ''' <summary>
    ''' Bit flags for GetMeData's GetFrom, combined with Or since each is a distinct bit; AllUserSet
    ''' = 0 sets no bit, which hands every decision to the registry switches.
    ''' </summary>
    Public Enum WhereGetData
        AllUserSet = 0
        LyricsLibrary = 2
        SharedLyrics = 4
        LyricsDisk = 8
        LyricsMP3 = 16
        PicturesLibrary = 128
        PicturesDisk = 32
        PicturesMP3 = 64
    End Enum

End Class

End Namespace
