Imports IxraVik.DataInformation
Imports IxraVik.DataInformation.LyricsCovers

''' <summary>
''' Checks LyricsCovers.GetMeData against the library and lyrics databases and against files on
''' disk; every result is read from the shared IDTagger.TagsData.V2.
''' </summary>
Public Class LyricsCoversTests
    Implements IDisposable

    Private ReadOnly Media As New MediaFiles
    Private ReadOnly Song As String

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own folder, registry key
    ''' and 1-second Song.mp3, and starts from reset tags.
    ''' </summary>
    Public Sub New()
        Song = Media.Mp3("Song.mp3", 1)
        Audio.IDTagger.ResetTags()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Media.Dispose()
    End Sub

    ''' <summary>
    ''' Turns on one Options\Media setting, stored as the string "True"; the tests below show that
    ''' with AllUserSet, GetMeData looks only in sources turned on this way.
    ''' </summary>
    Private Shared Sub SetOption(ByVal Name As String)
        ValraBex.Reg.SetValue(True, "Options\Media", Name, "True", Microsoft.Win32.RegistryValueKind.String)
    End Sub

    Private Shared ReadOnly Property V2 As Audio.IDTagger.TagV2Struct
        Get
            Return Audio.IDTagger.TagsData.V2
        End Get
    End Property

    ''' <summary>
    ''' Every picture is a PNG two pixels high whose width tells it apart: 3 and 4 are artist
    ''' pictures, 5 is the small album cover and 6 the big one, so the assertions read widths to see
    ''' which row a picture came from.
    ''' </summary>
    Private Sub LibraryDatabases()
        Media.Database("MediaLibraryFiles", {"Songs", "song", "Band", "Record", "library lyrics"})
        Media.Database("MediaLibraryArtistPictures", {"ArtistPictures", "Band", 1}, {"ArtistPictures", "Band", 2})
        Media.Database("MediaLibraryArtistPicturesSources", {"Sources", 1, MediaFiles.Png(3)}, {"Sources", 2, MediaFiles.Png(4)})
        Media.Database("MediaLibraries", {"Albums", "Band", "Record", MediaFiles.Png(5), "1*9*"})
        Media.Database("AlbumsCovers", {"AlbumCovers", 1, MediaFiles.Png(6)})
    End Sub

    <Fact>
    Public Sub GetMeData_FromTheLibraryDatabases()
        LibraryDatabases()
        Dim Finder As New LyricsCovers
        Finder.GetMeData(Song, WhereGetData.AllUserSet)
        ' With no option set, AllUserSet looks in no source, so the lyrics stay empty.
        Assert.Equal("", V2.Lyrics)
        SetOption("LibraryConnect")
        Finder.GetMeData(Song, WhereGetData.AllUserSet)
        Assert.Equal("library lyrics", V2.Lyrics)
        ' There are two artist-picture rows, but only the first (width 3) comes back by default;
        ' AlbumCoverBig has three places and only the first is filled.
        Assert.Equal(3, Assert.Single(V2.ArtistPictures).Width)
        Assert.Equal(5, V2.AlbumCoverSmall.Width)
        Assert.Equal({6, 0, 0}, V2.AlbumCoverBig.Select(Function(Cover) If(Cover Is Nothing, 0, Cover.Width)))
        ' The artist and album given win over the song's; several pictures may be asked for.
        Finder.GetDataHML(Song, "Band", "Other", 2, False, False)
        Assert.Equal({3, 4}, V2.ArtistPictures.Select(Function(Picture) Picture.Width))
    End Sub

    <Fact>
    Public Sub GetMeData_FromTheLyricsDatabase_ByTypeAndTag()
        ' Each song row carries a kind (live, video or audio), and the row for Other has none;
        ' each lyrics text names its row, so the assertions show which row was chosen.
        Media.Database("MediaLyrics", {"Songs", 1, "Song", "live"}, {"Songs", 2, "Song", "video"}, {"Songs", 3, "Song", "audio"}, {"Songs", 4, "Other", ""},
                       {"Lyrics", 1, "live lyrics"}, {"Lyrics", 2, "video lyrics"}, {"Lyrics", 3, "audio lyrics"}, {"Lyrics", 4, "any lyrics"})
        Dim Finder As New LyricsCovers
        Finder.GetMeData(Song, WhereGetData.LyricsLibrary)
        ' LyricsLibrary alone finds nothing here; the MediaLyrics rows are reached through
        ' SharedLyrics.
        Assert.Equal("", V2.Lyrics)
        Finder.GetMeData(Song, WhereGetData.SharedLyrics)
        ' The kind comes from the file: .mp3 picks the audio row, .avi the video row, and "(live)"
        ' in the name the live row, even though all three share the title Song.
        Assert.Equal("audio lyrics", V2.Lyrics)
        Finder.GetMeData(Path.Combine(Media.Folder, "Song.avi"), WhereGetData.SharedLyrics)
        Assert.Equal("video lyrics", V2.Lyrics)
        Finder.GetMeData(Path.Combine(Media.Folder, "Song (live).wav"), WhereGetData.SharedLyrics)
        Assert.Equal("live lyrics", V2.Lyrics)
        ' The tag step, asked for the missing pictures, keeps the lyrics a file without a tag has.
        Finder.GetMeData(Path.Combine(Media.Folder, "Song (live).wav"), WhereGetData.SharedLyrics Or WhereGetData.PicturesMP3)
        Assert.Equal("live lyrics", V2.Lyrics)
        Finder.GetMeData(Path.Combine(Media.Folder, "Other.mp3"), WhereGetData.SharedLyrics)
        ' A title with a single row whose kind is empty gets that row for an .mp3.
        Assert.Equal("any lyrics", V2.Lyrics)
        SetOption("LyricsShared")
        Finder.GetMeData(Song, WhereGetData.AllUserSet)
        Assert.Equal("audio lyrics", V2.Lyrics)
    End Sub

    <Fact>
    Public Sub GetMeData_FromFilesOnDisk()
        Directory.CreateDirectory(Path.Combine(Media.Folder, "Lyrics"))
        File.WriteAllText(Path.Combine(Media.Folder, "Lyrics", "Song.txt"), "disk lyrics")
        Directory.CreateDirectory(Path.Combine(Media.Folder, "Pictures"))
        File.WriteAllBytes(Path.Combine(Media.Folder, "Pictures", "Song.png"), MediaFiles.Png(8))
        File.WriteAllBytes(Path.Combine(Media.Folder, "Pictures", "Song.jpg"), MediaFiles.Png(9))
        Dim Finder As New LyricsCovers
        Finder.GetMeData(Song, WhereGetData.LyricsDisk Or WhereGetData.PicturesDisk)
        Assert.Equal("disk lyrics", V2.Lyrics)
        ' Both pictures named after the song are taken, the .jpg (width 9) before the .png (width
        ' 8).
        Assert.Equal({9, 8}, V2.ArtistPictures.Select(Function(Picture) Picture.Width))
        Finder.GetMeData(Song, WhereGetData.LyricsDisk)
        ' Without PicturesDisk the earlier pictures are not kept, and ArtistPictures is Nothing
        ' again.
        Assert.Null(V2.ArtistPictures)
        ' A custom lyrics folder that exists is used instead of the one beside the file.
        Dim Custom As String = Directory.CreateDirectory(Path.Combine(Media.Folder, "Custom")).FullName
        File.WriteAllText(Path.Combine(Custom, "Song.txt"), "custom lyrics")
        ' The custom folder is set under Options\Playback, but AllUserSet looks on disk only once
        ' the LyricsDisk option is on.
        ValraBex.Reg.SetValue(True, "Options\Playback", "CustomLyricsFolder", Custom, Microsoft.Win32.RegistryValueKind.String)
        SetOption("LyricsDisk")
        Finder.GetMeData(Song, WhereGetData.AllUserSet)
        Assert.Equal("custom lyrics", V2.Lyrics)
    End Sub
End Class
