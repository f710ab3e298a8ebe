Imports IxraVik.Audio
Imports IxraVik.DataInformation

''' <summary>
''' Reads and writes ID3v1, ID3v2 and WAV tags through MP3, WAV and IDTagger, and checks the results
''' in the shared IDTagger.TagsData or with TagLib; GetMeData is also checked against a tagged MP3.
''' </summary>
Public Class TagTests
    Implements IDisposable

    Private ReadOnly Media As New MediaFiles

    Public Sub Dispose() Implements IDisposable.Dispose
        Media.Dispose()
    End Sub

    ''' <summary>
    ''' Pads Value with NUL bytes up to Length, as fixed tag fields are; a longer value is kept
    ''' whole and makes the field longer.
    ''' </summary>
    Private Shared Function Field(ByVal Value As String, ByVal Length As Integer) As Byte()
        Return Text.Encoding.ASCII.GetBytes(Value.PadRight(Length, ChrW(0)))
    End Function

    ''' <summary>
    ''' An MP3 ending in an ID3v1 tag; with a track, ID3v1.1.
    ''' </summary>
    Private Function Mp3WithV1(ByVal Track As Byte) As String
        ' Appends the 128-byte tag (3 + 30 + 30 + 30 + 4 + 30 + 1) after the audio frames; the
        ' last comment byte carries Track, and the final byte is genre 17.
        Dim Song As String = Media.Mp3("V1.mp3", 1)
        Dim Comment As Byte() = Field("Nice", 30)
        Comment(29) = Track
        Using Stream As New FileStream(Song, FileMode.Append)
            For Each Part As Byte() In {Field("TAG", 3), Field("Title One", 30), Field("Band", 30), Field("Record", 30), Field("1999", 4), Comment, New Byte() {17}}
                Stream.Write(Part, 0, Part.Length)
            Next
        End Using
        Return Song
    End Function

    Private Function Mp3WithV2() As String
        Dim Song As String = Media.Mp3("V2.mp3", 1)
        Using File As TagLib.File = TagLib.File.Create(Song)
            File.Tag.Title = "Title Two"
            File.Tag.Performers = {"Band"}
            File.Tag.Album = "Record"
            File.Tag.Year = 2004
            File.Tag.Genres = {"Jazz"}
            File.Tag.Track = 3
            File.Tag.Lyrics = "la la la"
            ' The two pictures are told apart by width: 3 is the artist picture and 4 the front
            ' cover.
            File.Tag.Pictures = {New TagLib.Picture(New TagLib.ByteVector(MediaFiles.Png(3))) With {.Type = TagLib.PictureType.Artist},
                                 New TagLib.Picture(New TagLib.ByteVector(MediaFiles.Png(4))) With {.Type = TagLib.PictureType.FrontCover}}
            File.Save()
        End Using
        Return Song
    End Function

    <Fact>
    Public Sub GetID3v1Tag_ReadsVersion10And11_AndKnowsNoTag()
        Dim Reader As New MP3
        Reader.GetID3v1Tag(Mp3WithV1(5))
        Assert.Equal(1, Reader.Properties.HeadInfo.ID3v1Version)
        ' TAGData lists the fields in its own order, artist before title, with genre and track as
        ' text; a track of 5 makes the version 1.
        Assert.Equal({"Band", "Title One", "Record", "1999", "17", "Nice", "5"}, IDTagger.TAGData.Take(7))
        Reader.GetID3v1Tag(Mp3WithV1(0))
        ' A zero track byte reads as version 0 and keeps the comment; a file without a tag gives
        ' version -1 and no TAGData.
        Assert.Equal(0, Reader.Properties.HeadInfo.ID3v1Version)
        Assert.Equal({"Nice", "0"}, IDTagger.TAGData.Skip(5).Take(2))
        Reader.GetID3v1Tag(Media.Mp3("Plain.mp3", 1))
        Assert.Equal(-1, Reader.Properties.HeadInfo.ID3v1Version)
        Assert.Null(IDTagger.TAGData)
    End Sub

    <Fact>
    Public Sub GetTagInfo_ReadsV1AndV2_NothingFromOtherFiles()
        Dim Tagger As New IDTagger
        Assert.True(Tagger.GetTagInfo(Mp3WithV1(5), IDTagger.TagVersionEnum.V1))
        With IDTagger.TagsData.V1
            Assert.Equal({"Title One", "Band", "Record", "1999", "Nice"}, {.Title, .Artist, .Album, .Year, .Comment})
            Assert.Equal({17, 5, 1}, {.Genre, .Track, .Version})
        End With
        Assert.True(Tagger.GetTagInfo(Mp3WithV2(), IDTagger.TagVersionEnum.V2))
        ' Reading the file that has only ID3v2 leaves V1 marked as not present.
        Assert.False(IDTagger.TagsData.V1.Present)
        With IDTagger.TagsData.V2
            Assert.Equal({"Title Two", "Band", "Record", "2004", "la la la"}, {.Title, .Artist, .Album, .Year, .Lyrics})
            ' Jazz reads back as genre 8; both the artist picture and the front cover land in
            ' ArtistPictures, and the front cover alone is AlbumCoverSmall.
            Assert.Equal({8, 3}, {.Genre, .Track})
            Assert.Equal({3, 4}, .ArtistPictures.Select(Function(Picture) Picture.Width))
            Assert.Equal(4, .AlbumCoverSmall.Width)
        End With
        File.WriteAllText(Path.Combine(Media.Folder, "notes.txt"), "TAG")
        ' A text file that starts with "TAG" is not read as a tag.
        Tagger.GetTagInfo(Path.Combine(Media.Folder, "notes.txt"), IDTagger.TagVersionEnum.V2)
        Assert.False(IDTagger.TagsData.V2.Present)
        Dim Reader As New MP3
        Reader.GetID3v2Tag(Media.Mp3("Plain.mp3", 1), True)
        Assert.Equal(-1, Reader.Properties.HeadInfo.ID3v2Version)
        Assert.False(IDTagger.TagsData.V2.Present)
    End Sub

    <Fact>
    Public Sub SetTagInfo_V1_WritesTheWholeTagOnce()
        Dim Song As String = Media.Mp3("Plain.mp3", 1)
        Dim Length As Long = New FileInfo(Song).Length
        Dim Tagger As New IDTagger
        IDTagger.TagsData.V1 = New IDTagger.TagV1Struct With {.Title = "A title longer than the thirty bytes", .Artist = "Band", .Album = "Record", .Year = "2001", .Comment = "Note", .Genre = 9, .Track = 4}
        Tagger.SetTagInfo(Song, IDTagger.TagVersionEnum.V1)
        IDTagger.TagsData.V1.Track = 0
        IDTagger.TagsData.V1.Comment = "A comment of all thirty bytes!"
        Tagger.SetTagInfo(Song, IDTagger.TagVersionEnum.V1)
        ' Two writes add 128 bytes only once, because the second write replaces the tag the first
        ' one appended.
        Assert.Equal(Length + 128, New FileInfo(Song).Length)
        Tagger.GetTagInfo(Song, IDTagger.TagVersionEnum.V1)
        With IDTagger.TagsData.V1
            ' The title is cut to 30 bytes; with Track 0 the comment keeps all 30 of its bytes and
            ' the version is 0.
            Assert.Equal({"A title longer than the thirty", "Band", "Record", "2001", "A comment of all thirty bytes!"}, {.Title, .Artist, .Album, .Year, .Comment})
            Assert.Equal({9, 0, 0}, {.Genre, .Track, .Version})
        End With
    End Sub

    <Fact>
    Public Sub SetTagInfo_V2_WritesWhatGetTagInfoAndTagLibReadBack()
        Dim Song As String = Media.Mp3("Plain.mp3", 1)
        Dim Cover As Image = Helper.BytesToImg(MediaFiles.Png(6))
        IDTagger.TagsData.V2 = New IDTagger.TagV2Struct With {.Title = "Title", .Artist = "Band", .Album = "Record", .Year = "2010", .Comment = "Note",
            .Genre = 17, .Track = 2, .Lyrics = "words", .Composer = "Writer", .Copyright = "(c) Band", .URL = "http://example.org/", .Encoded_By = "Encoder",
            .Original_Artist = "First Band", .Original_Album = "First Record", .Original_Year = "1980", .AlbumCoverSmall = Cover, .ArtistPictures = {Cover}}
        Call New IDTagger().SetTagInfo(Song, IDTagger.TagVersionEnum.V2)
        Using File As TagLib.File = TagLib.File.Create(Song)
            ' One cover is given both as AlbumCoverSmall and as an artist picture, yet TagLib
            ' finds a single FrontCover picture; genre 17 reads as Rock.
            Assert.Equal({"Title", "Band", "Record", "Rock", "words", "Writer"}, {File.Tag.Title, File.Tag.FirstPerformer, File.Tag.Album, File.Tag.FirstGenre, File.Tag.Lyrics, File.Tag.FirstComposer})
            Assert.Equal(TagLib.PictureType.FrontCover, Assert.Single(File.Tag.Pictures).Type)
        End Using
        Call New IDTagger().GetTagInfo(Song, IDTagger.TagVersionEnum.V2)
        With IDTagger.TagsData.V2
            Assert.Equal({"Title", "Band", "Record", "2010", "Note", "words", "Writer", "(c) Band", "http://example.org/", "Encoder", "First Band", "First Record", "1980"},
                         {.Title, .Artist, .Album, .Year, .Comment, .Lyrics, .Composer, .Copyright, .URL, .Encoded_By, .Original_Artist, .Original_Album, .Original_Year})
            Assert.Equal({17, 2}, {.Genre, .Track})
            Assert.Equal(6, .AlbumCoverSmall.Width)
        End With
    End Sub

    <Fact>
    Public Sub SetTagInfo_V2_ATagWithoutGenreKeepsNone()
        Dim Song As String = Media.Mp3("Plain.mp3", 1)
        Using File As TagLib.File = TagLib.File.Create(Song)
            File.Tag.Title = "Title"
            File.Save()
        End Using
        Call New IDTagger().GetTagInfo(Song, IDTagger.TagVersionEnum.V2)
        ' A tag without a genre reads as 255, and writing it back leaves the genre list empty
        ' instead of storing 255.
        Assert.Equal(255, IDTagger.TagsData.V2.Genre)
        IDTagger.TagsData.V2.Title = "New title"
        Call New IDTagger().SetTagInfo(Song, IDTagger.TagVersionEnum.V2)
        Using File As TagLib.File = TagLib.File.Create(Song)
            Assert.Equal("New title", File.Tag.Title)
            Assert.Empty(File.Tag.Genres)
        End Using
    End Sub

    <Fact>
    Public Sub ParseArtistTitle_AndGetGenreByte()
        ' The name is taken from the path and trimmed around " - "; the extension stays in the
        ' title, and Comment joins the two parts with a single " - ".
        Dim Parsed As IDTagger.TagV1Struct = IDTagger.ParseArtistTitle("C:\Music\ Band  -  Song .mp3")
        Assert.True(Parsed.Present)
        Assert.Equal({"Band", "Song .mp3", "Band - Song .mp3"}, {Parsed.Artist, Parsed.Title, Parsed.Comment})
        ' A hyphen inside the artist part, or no separator at all, gives no result.
        Assert.False(IDTagger.ParseArtistTitle("X-Y - Song.mp3").Present)
        Assert.False(IDTagger.ParseArtistTitle("Song.mp3").Present)
        Dim Tagger As New IDTagger
        ' Blues gives 0, Rock 17 and Synthpop 147.
        Assert.Equal({0, 17, 147}, {Tagger.GetGenreByte("Blues"), Tagger.GetGenreByte("Rock"), Tagger.GetGenreByte("Synthpop")})
        ' Any letter case; a name not in the list is ID3's "no genre".
        Assert.Equal({17, 255}, {Tagger.GetGenreByte("rock"), Tagger.GetGenreByte("No such genre")})
    End Sub

    Private Shared Function Chunk(ByVal Name As String, ByVal Data As Byte()) As Byte()
        ' Builds a RIFF chunk from the 4-byte id, the BitConverter length, the data and New
        ' Byte(Length Mod 2 - 1): an odd length gives New Byte(0), one pad byte, and an even
        ' length gives New Byte(-1), which is empty.
        Return Field(Name, 4).Concat(BitConverter.GetBytes(Data.Length)).Concat(Data).Concat(New Byte(Data.Length Mod 2 - 1) {}).ToArray()
    End Function

    <Fact>
    Public Sub GetWAVTag_ReadsInfoAndId3Chunks()
        ' Odd-sized items and chunks are followed by a pad byte, as ffmpeg writes them.
        Dim Info As Byte() = Field("INFO", 4).Concat(Chunk("ICRD", Field("1999", 5))).Concat(Chunk("INAM", Field("Song Title", 12))).Concat(Chunk("IART", Field("Band", 4))).
            Concat(Chunk("IGNR", Field("Rock", 5))).Concat(Chunk("ITRK", Field("7", 2))).ToArray()
        IDTagger.ResetTags()
        ' A 3-byte JUNK chunk plus its pad byte comes before the LIST chunk, so the reader has to
        ' skip chunks by their size; IGNR "Rock" becomes genre 17 and ITRK "7" becomes track 7.
        Call New WAV().GetWAVTag(Media.Wav("Info.wav", 0.1, Chunks:=Chunk("JUNK", Field("x", 3)).Concat(Chunk("LIST", Info)).ToArray()))
        With IDTagger.TagsData.V2
            Assert.Equal({"Song Title", "Band", "1999"}, {.Title, .Artist, .Year})
            Assert.Equal({17, 7}, {.Genre, .Track})
        End With

        ' ID3v2.3 frame sizes are plain big-endian numbers (a copyright of 300 bytes here); text is
        ' Latin-1, or UTF-16 after its byte order mark.
        Dim Frame As Func(Of String, Byte(), Byte()) = Function(Id, Data) Field(Id, 4).Concat(BitConverter.GetBytes(Data.Length).Reverse()).Concat({0, 0}).Concat(Data).ToArray()
        Dim Latin As Func(Of String, Byte()) = Function(Value) {CByte(0)}.Concat(Field(Value, Value.Length)).ToArray()
        ' TXXX with the description Composer fills Composer, WXXX is passed over so URL stays
        ' Nothing, and TPE1 is UTF-16 after FF FE; ten zero bytes end the frames.
        Dim Id3 As Byte() = Field("ID3", 3).Concat({3, 0, 0, 0, 0, 1, 0}).Concat(Frame("TIT2", Latin("Other Title"))).Concat(Frame("TALB", Latin("Record"))).
            Concat(Frame("TXXX", Latin("Composer" & ChrW(0) & "Writer"))).Concat(Frame("WXXX", Latin("skipped"))).Concat(Frame("TCOP", Latin(New String("c"c, 299)))).
            Concat(Frame("TPE1", New Byte() {1, &HFF, &HFE}.Concat(Text.Encoding.Unicode.GetBytes("Bänd")).ToArray())).Concat(New Byte(9) {}).ToArray()
        IDTagger.ResetTags()
        Call New WAV().GetWAVTag(Media.Wav("Id3.wav", 0.1, Chunks:=Chunk("id3 ", Id3)))
        With IDTagger.TagsData.V2
            Assert.Equal({"Other Title", "Record", "Writer", Nothing, New String("c"c, 299), "Bänd"}, {.Title, .Album, .Composer, .URL, .Copyright, .Artist})
        End With

        ' A missing file gives no tags, and the read ends.
        IDTagger.ResetTags()
        ' Runs the read in a task with a 5 s limit, so a read that never returns fails the test
        ' instead of hanging it.
        Dim Missing As Task = Task.Run(Sub() Call New WAV().GetWAVTag(Path.Combine(Media.Folder, "Missing.wav")))
        Assert.True(Missing.Wait(5000))
        Assert.False(IDTagger.TagsData.V2.Present)
    End Sub

    <Fact>
    Public Sub GetMeData_TakesLyricsAndPicturesFromTheMp3Tag()
        Dim Song As String = Mp3WithV2()
        IDTagger.ResetTags()
        Dim Finder As New LyricsCovers
        Finder.GetMeData(Song, LyricsCovers.WhereGetData.AllUserSet)
        ' With no option set, AllUserSet takes no lyrics from the tag; PicturesMP3 alone reads the
        ' tag's lyrics and both pictures, and the LyricsMP3 option makes AllUserSet read the
        ' lyrics too.
        Assert.Equal("", IDTagger.TagsData.V2.Lyrics)
        Finder.GetMeData(Song, LyricsCovers.WhereGetData.PicturesMP3)
        Assert.Equal("la la la", IDTagger.TagsData.V2.Lyrics)
        Assert.Equal(2, IDTagger.TagsData.V2.ArtistPictures.Length)
        ValraBex.Reg.SetValue(True, "Options\Media", "LyricsMP3", "True", Microsoft.Win32.RegistryValueKind.String)
        IDTagger.ResetTags()
        Finder.GetMeData(Song, LyricsCovers.WhereGetData.AllUserSet)
        Assert.Equal("la la la", IDTagger.TagsData.V2.Lyrics)
    End Sub
End Class
