' Reads and writes audio tags through one shared Tags record, and can make a V1 record from a file
' name. GetTagInfo empties TagsData with ResetTags and then, for MP3 paths only, hands the path
' and version to MP3.MP3Tag.ReadMP3Tag; SetTagInfo hands them to WriteMP3Tag. Because TagsData and
' TAGData are Shared, every IDTagger instance sees the same tag data. GetGenreByte maps a genre
' name to its position in the genres list. Option Compare Text makes the InStr and string
' comparisons in this file ignore letter case.
Option Compare Text
Imports IxraVik.Audio
Imports IxraVik.Audio.MP3
Imports System.Drawing
Imports System.IO

Namespace Audio
Public Class IDTagger

#Region "U.D.Ts//Enums"

    Public Enum TagVersionEnum As Integer
        V1 = 2
        V2 = 4
    End Enum
    ''' <summary>
    ''' Holds one record per ID3 version side by side; in each record, Present tells whether it
    ''' carries data.
    ''' </summary>
    Public Structure Tags
        Public V1 As TagV1Struct
        Public V2 As TagV2Struct
    End Structure
    Public Structure TagV1Struct
        Public Present As Boolean
        Public Title As String
        Public Artist As String
        Public Album As String
        Public Year As String
        Public Comment As String
        Public Genre As Byte
        Public Track As Byte
        Public Version As Byte
    End Structure
    Public Structure TagV2Struct
        Public Present As Boolean

        Public Title As String
        Public Artist As String
        Public Album As String
        Public Year As String

        Public Lyrics As String
        Public Comment As String
        Public Genre As Byte
        Public Track As Byte

        Public User_Text As String
        Public Original_Artist As String
        Public Composer As String
        Public URL As String
        Public Copyright As String
        Public Encoded_By As String
        Public Original_Album As String
        Public Original_Year As String

        Public ArtistPictures() As Image
        Public ArtistPicturesIndex As Byte
        Public AlbumCoverSmall As Image
        Public AlbumCoverBig() As Image
    End Structure
#End Region
#Region "GO"

    ''' <summary>
    ''' One record for the whole process, so a new read through any instance replaces what an
    ''' earlier read left here.
    ''' </summary>
    Public Shared TagsData As Tags

    ''' <summary>
    ''' The ID3v1 fields MP3.GetID3v1Tag read last, each at the index of its name in
    ''' MP3.TAGNamesMP3; Nothing when the file had no ID3v1 tag.
    ''' </summary>
    Public Shared TAGData() As String

    ''' <summary>
    ''' A name's position in this list is its genre byte, which GetGenreByte returns. The list is an
    ''' instance field, so each IDTagger gets its own copy.
    ''' </summary>
    Public genres() As String = { _
        "Blues", "Classic Rock", "Country", "Dance", "Disco", "Funk", "Grunge", "Hip-Hop", _
        "Jazz", "Metal", "New Age", "Oldies", "Other", "Pop", "R&B", "Rap", "Reggae", "Rock", _
        "Techno", "Industrial", "Alternative", "Ska", "Death Metal", "Pranks", "Soundtrack", _
        "Euro-Techno", "Ambient", "Trip-Hop", "Vocal", "Jazz+Funk", "Fusion", "Trance", _
        "Classical", "Instrumental", "Acid", "House", "Game", "Sound Clip", "Gospel", "Noise", _
        "Alt. Rock", "Bass", "Soul", "Punk", "Space", "Meditative", "Instrumental Pop", _
        "Instrumental Rock", "Ethnic", "Gothic", "Darkwave", "Techno-Industrial", "Electronic", _
        "Pop-Folk", "Eurodance", "Dream", "Southern Rock", "Comedy", "Cult", "Gangsta Rap", _
        "Top 40", "Christian Rap", "Pop/Funk", "Jungle", "Native American", "Cabaret", "New Wave", _
        "Psychedelic", "Rave", "Showtunes", "Trailer", "Lo-Fi", "Tribal", "Acid Punk", "Acid Jazz", _
        "Polka", "Retro", "Musical", "Rock & Roll", "Hard Rock", "Folk", "Folk/Rock", "National Folk", _
        "Swing", "Fast-Fusion", "Bebop", "Latin", "Revival", "Celtic", "Bluegrass", "Avantgarde", _
        "Gothic Rock", "Progressive Rock", "Psychedelic Rock", "Symphonic Rock", "Slow Rock", "Big Band", _
        "Chorus", "Easy Listening", "Acoustic", "Humour", "Speech", "Chanson", "Opera", "Chamber Music", _
        "Sonata", "Symphony", "Booty Bass", "Primus", "Porn Groove", "Satire", "Slow Jam", "Club", "Tango", _
        "Samba", "Folklore", "Ballad", "Power Ballad", "Rhythmic Soul", "Freestyle", "Duet", "Punk Rock", _
        "Drum Solo", "A Cappella", "Euro-House", "Dance Hall", "Goa", "Drum & Bass", "Club-House", "Hardcore", _
        "Terror", "Indie", "BritPop", "Negerpunk", "Polsk Punk", "Beat", "Christian Gangsta Rap", "Heavy Metal", _
        "Black Metal", "Crossover", "Contemporary Christian", "Christian Rock", "Merengue", "Salsa", "Thrash Metal", _
        "Anime", "JPop", "Synthpop" _
    }

    Public Function GetGenreByte(ByVal Genre As String) As Byte
        ' Letter case is ignored, so "Blues" gives 0 and "rock" 17; a name not in the list gives
        ' 255, ID3's "no genre".
        Dim Index As Integer = Array.FindIndex(genres, Function(Name) String.Equals(Name, Genre, StringComparison.OrdinalIgnoreCase))
        Return If(Index < 0, CByte(255), CByte(Index))
    End Function

    ''' <summary>
    ''' The result is True on every path: errors are skipped by On Error Resume Next, and a path
    ''' that is not MP3 matches no Case and leaves TagsData empty.
    ''' </summary>
    Public Function GetTagInfo(ByVal AudioFilePath As String, ByVal SomeTagVersion As TagVersionEnum) As Boolean

        On Error Resume Next
        ' Clearing first keeps tags from an earlier file from showing when this file has none or
        ' is not an MP3.
        ResetTags()
        Select Case Helper.TranslateExtToFileType(AudioFilePath)
            Case Helper.AudioFileTypesEnum.MP3

                Dim aMP3Tag As New MP3.MP3Tag()
                aMP3Tag.ReadMP3Tag(AudioFilePath, SomeTagVersion)
                aMP3Tag = Nothing

        End Select
        Return True
    End Function
    ''' <summary>
    ''' The function value stays at its default False for any path that is not MP3, because only the
    ''' MP3 branch assigns it.
    ''' </summary>
    Public Function SetTagInfo(ByVal AudioFilePath As String, ByVal SomeTagVersion As TagVersionEnum) As Boolean
        On Error Resume Next

        Select Case Helper.TranslateExtToFileType(AudioFilePath)
            Case Helper.AudioFileTypesEnum.MP3

                Dim aMP3Tag As New MP3Tag()
                aMP3Tag.WriteMP3Tag(AudioFilePath, SomeTagVersion)
                ' True only when the write raised no error.
                SetTagInfo = Err.Number = 0
                aMP3Tag = Nothing

        End Select
    End Function
    ''' <summary>
    ''' Replaces TagsData with a fresh Tags, in which every string is Nothing, every number is 0 and
    ''' both Present flags are False.
    ''' </summary>
    Public Shared Sub ResetTags()
        On Error Resume Next
        TagsData = New Tags
    End Sub
    ''' <summary>
    ''' Splits a name of the form "Artist - Title". For example, "C:\Music\Queen - Bohemian
    ''' Rhapsody.mp3" gives the file name "Queen - Bohemian Rhapsody.mp3", so Artist is "Queen" and
    ''' Title is "Bohemian Rhapsody.mp3", keeping the extension.
    ''' </summary>
    Public Shared Function ParseArtistTitle(ByVal MediaFileName As String) As TagV1Struct
        On Error Resume Next

        Dim CurTag As New TagV1Struct
        ' Sets the record to its default, so every early Return hands back Present False with all
        ' text fields Nothing.
        CurTag = Nothing

        ' See whether it may be a full path and purify it if so (only file name remaining)
        If InStr(MediaFileName, "\") > 0 Then
            MediaFileName = Path.GetFileName(MediaFileName)
        End If
        ' See whether the 'usual dash' is present and split the input string accordingly...
        If InStr(MediaFileName, "-") > 0 Then
            Dim SplitArray() As String = Split(MediaFileName, "-")
            ' More than one dash, as in "A-B-C", gives three parts and returns the empty record
            ' rather than guessing which dash separates the artist from the title.
            If SplitArray.Length > 2 Then
                ' Invalid 'Audio-ID-String' ?! May contain too many dashes or just does not comply...
                Return CurTag
            End If

            ' try populating the desired tags :P
            CurTag.Artist = Trim(SplitArray(0))
            CurTag.Title = Trim(SplitArray(1))
            ' Rebuilt with a spaced dash, so "Queen-Rhapsody" is stored as "Queen - Rhapsody"
            ' whatever the spacing was in the name.
            CurTag.Comment = Trim(SplitArray(0)) & " - " & Trim(SplitArray(1)) ' Store sort of version in Comments
            CurTag.Present = True
        Else
            CurTag.Present = False
            Return CurTag ' empty - oh well.
        End If

        Return CurTag
    End Function

#End Region
End Class
End Namespace
