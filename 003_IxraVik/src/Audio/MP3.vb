' Reads and writes MP3 metadata: the 128-byte ID3v1 block at the file's end by raw byte access,
' the ID3v2 tag through TagLib, and, in a private routine, the first MPEG frame header and any
' Xing or Info header behind it. Tag values travel through IDTagger's shared TagsData and TAGData
' rather than through return values. The tag versions found are written into Properties.HeadInfo.
' The ID3v1 reader shares the Byty buffer with CvtByteToString, so each field is decoded before
' the next read replaces it. The frame scan fills m_objHeaderBits, which MPEGVersion and
' ChannelMode decode, so those two properties describe the last scanned header.
Option Compare Text

Namespace Audio
Public Class MP3

    ''' <summary>
    ''' Indexes 0 to 6 match the slots GetID3v1Tag fills in IDTagger.TAGData (0 artist, 1 title, 2
    ''' album, 3 year, 4 genre, 5 comment, 6 track), and the array's length also sizes TAGData.
    ''' </summary>
    Public TAGNamesMP3() As String = {"Artist", "Title", "Album", "Year", "Genre", "Comment", "Track", "Artist", "Title", _
                         "Album", "Year", "Genre", "Track", "User Text", "Original Artist", "Composer", _
                               "URL", "Copyright", "Encoded By", "Original Album", "Original Year"}
    ''' <summary>
    ''' Holds HeadInfo, where GetID3v1Tag records the ID3v1 version and GetID3v2Tag records the
    ''' ID3v2 version.
    ''' </summary>
    Public Properties As Mp3AudioProperties

    ''' <summary>
    ''' Filled by MP3Headers from a Xing or Info header, and left at its defaults when neither is
    ''' found.
    ''' </summary>
    Private m_objXingHeader As XingHeaderStructure
    ''' <summary>
    ''' Read buffer shared by the ID3v1 routines and CvtByteToString, which always decodes whatever
    ''' was read last.
    ''' </summary>
    Private Byty() As Byte

    ''' <summary>
    ''' Holds the 24 bits after a frame's 0xFF sync byte, most significant bit first, so index 0 is
    ''' the top bit of the second header byte; MPEGVersion reads bits 3 to 4 and ChannelMode reads
    ''' bits 16 to 17.
    ''' </summary>
    Private m_objHeaderBits As New BitArray(24)

    Public Sub ReadMP3()

    End Sub

    ''' <summary>
    ''' Maps the two version bits of the scanned header; the four cases cover every two-bit string,
    ''' so each header yields a value.
    ''' </summary>
    Private ReadOnly Property MPEGVersion() As MPEGVersionEnum
        Get
            Dim str As String = BitsToString(m_objHeaderBits, 3, 4)

            ' For the header FF FB 90 64, the second byte FB is 11111011, whose bits 3 and 4 are
            ' "11", giving MPEG1.
            If str = "11" Then
                Return MPEGVersionEnum.MPEG1
            ElseIf str = "10" Then
                Return MPEGVersionEnum.MPEG2
            ElseIf str = "00" Then
                Return MPEGVersionEnum.MPEG25
            ElseIf str = "01" Then
                Return MPEGVersionEnum.Reserved
            End If
        End Get
    End Property

    ''' <summary>
    ''' Decodes the top two bits of the fourth header byte; with FF FB 90 64, the byte 64 is
    ''' 01100100, so the bits are "01" and the result is JointStereo.
    ''' </summary>
    Private ReadOnly Property ChannelMode() As ChannelModeEnum
        Get
            Dim str As String = BitsToString(m_objHeaderBits, 16, 17)

            If str = "00" Then
                Return ChannelModeEnum.Stereo
            ElseIf str = "01" Then
                Return ChannelModeEnum.JointStereo
            ElseIf str = "10" Then
                Return ChannelModeEnum.DualChannel
            ElseIf str = "11" Then
                Return ChannelModeEnum.SingleChannel
            End If
        End Get
    End Property

    ''' <summary>
    ''' Each value equals its two-bit field read as a binary number.
    ''' </summary>
    Public Enum ChannelModeEnum As Byte
        Stereo = 0
        JointStereo = 1
        DualChannel = 2
        SingleChannel = 3
    End Enum

    ''' <summary>
    ''' Values equal the version bits read as a binary number, so "11" is MPEG1 = 3.
    ''' </summary>
    Private Enum MPEGVersionEnum As Byte
        MPEG25 = 0
        Reserved = 1
        MPEG2 = 2
        MPEG1 = 3
    End Enum


    Public Structure LameSets
        Public WritingVBRHeader As Boolean
        Public StrictlyEnforceMinBitrate As Boolean
        Public StrictISOCompliance As Boolean
        Public BlockTypeControl As Boolean
        Public ErrorProtection As Boolean
        Public ShortBlocks As Boolean
        Public BitReservoir As Boolean
    End Structure

    ''' <summary>
    ''' ID3v1Version is -1 with no tag, 0 for a plain ID3v1 tag and 1 when the comment holds a track
    ''' number; ID3v2Version is -1 or the version TagLib reports.
    ''' </summary>
    Public Structure HeadersInfo
        Public MPEGVersion As String
        Public HasCRC As Boolean
        Public HasVBR As Boolean
        Public IsCopyrighted As Boolean
        Public IsOriginal As Boolean
        Public HasEmphasis As Boolean
        Public Length As Integer
        Public ID3v1Version As Integer
        Public ID3v2Version As Integer
    End Structure

    ''' <summary>
    ''' Struct that contains mp3 audio properties.
    ''' </summary>
    Public Structure Mp3AudioProperties
        Public Preset As Short
        Public Mode As String
        Public ABR_Custom As String
        Public ABR_Channel As Integer
        Public CBR_Frequency As Long
        Public CBR_Bitrate As Integer
        Public CBR_Custom As String
        Public CBR_Channel As Short
        Public VBR_Custom As String
        Public VBR_Channel As Short
        Public Expert As String
        Public UseVBR As Boolean
        Public HeadInfo As HeadersInfo
        Public Lame As LameSets
    End Structure

    ''' <summary>
    ''' The layout follows the Xing block as MP3Headers copies it: 4-byte flags, frame count and
    ''' file length, a 100-entry TOC with one byte per entry, and a 4-byte quality value.
    ''' </summary>
    Private Structure XingHeaderStructure
        Public Flags As Integer
        Public FrameCount As Integer
        Public FileLenght As Integer
        Public TOC As Integer()
        Public Quality As Integer
    End Structure

    ''' <summary>
    ''' Scans for the first MPEG frame sync and stores its header bits. It then looks for a Xing or
    ''' Info header after the side information, and for a VBRI tag at a fixed distance. Returns True
    ''' once a sync is found, whatever follows it.
    ''' </summary>
    Private Function MP3Headers(ByVal FileName As String) As Boolean
        Dim utf As New System.Text.UTF8Encoding
        Dim Success As Boolean = False
        Dim MpegHead(2) As Byte
        Dim FHeader(3) As Byte
        Dim Found As Integer
        Dim FlagsB(3) As Byte
        Dim FrameCountB(3) As Byte
        Dim LengthB(3) As Byte
        Dim Quality(3) As Byte
        Dim objBitArray As BitArray
        Dim iCount, iTempCount, iBitCount, offset, iSpace, i As Integer
        Dim Klatka(99) As Integer
        Dim XingData(116) As Byte

        Dim FS As System.IO.FileStream
        Try
            ' Read access only, so a read-only file or one another program holds open can be read.
            FS = New System.IO.FileStream(FileName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)

            If FS.CanRead Then
                FS.Position = 0
            Else
                Throw New IO.IOException("Can't read file.")
            End If
        Catch ex As Exception
            ' Every failure to open, including the unreadable-stream case above, surfaces as this
            ' one IOException with a fixed message.
            Throw New IO.IOException("An error occurred while trying to open the file.")
        End Try

        Try
            ' The loop runs only while at least four bytes remain, enough for the 0xFF byte and
            ' the three header bytes read after it.
            While FS.Position + 4 <= FS.Length
                If FS.ReadByte = 255 Then
                    FS.Read(MpegHead, 0, 3)
                    ' BitArray places each byte's least significant bit at the lowest index, so
                    ' bits 7, 6 and 5 are the top three bits of the first byte after 0xFF.
                    objBitArray = New BitArray(MpegHead)
                    ' Together with the eight set bits of 0xFF, these three bits complete the
                    ' 11-bit frame sync.
                    If objBitArray(7) And objBitArray(6) And objBitArray(5) Then
                        ' Found is the stream position just past the four-byte header, and the
                        ' Xing and VBRI offsets below count from it.
                        Found = FS.Position
                        iCount = 0
                        iTempCount = 0
                        ' Copies each byte's bits from high to low, turning BitArray's order into
                        ' the header's written order.
                        For i = 0 To 2
                            For iSpace = 7 To 0 Step -1
                                m_objHeaderBits(iCount) = objBitArray(iTempCount + iSpace)
                                iCount += 1
                            Next
                            iTempCount += 8
                        Next
                        Success = True
                        Exit While
                    End If
                    ' Steps back to the byte after the 0xFF, so a sync that begins inside the
                    ' three bytes just read is still found.
                    FS.Position -= 3
                End If
            End While

            ' The Xing header follows the side information, which is 32 bytes for MPEG1 stereo, 17
            ' for MPEG1 mono or MPEG2/2.5 stereo, and 9 for MPEG2/2.5 mono.
            If MPEGVersion = MPEGVersionEnum.MPEG1 Then
                If ChannelMode = MP3.ChannelModeEnum.SingleChannel Then
                    offset = 17
                Else
                    offset = 32
                End If
            Else
                If ChannelMode = MP3.ChannelModeEnum.SingleChannel Then
                    offset = 9
                Else
                    offset = 17
                End If
            End If
            FS.Position = Found + offset
            'search for Xing header
            FS.Read(FHeader, 0, 4)

            ' "Info" marks the same block in constant-bitrate files; both are parsed the same way
            ' from the 116 bytes after the four-letter tag.
            If utf.GetString(FHeader).ToLower() = "xing" Or utf.GetString(FHeader).ToLower() = "info" Then
                FS.Read(XingData, 0, 116)
                If utf.GetString(FHeader).ToLower() = "xing" Then

                    'flag 4 bytes
                    'frame count 4 bytes
                    'file length 4 bytes
                    'TOC 100 bytes

                End If

                iBitCount = iBitCount - 120

                ' The Xing fields are big-endian, so each group of four bytes is reversed before
                ' BitConverter, which reads low byte first on little-endian systems; frame-count
                ' bytes 00 00 01 F4 become 500.
                For iCount = 3 To 0 Step -1
                    FlagsB(3 - iCount) = XingData(iCount)
                    FrameCountB(3 - iCount) = XingData(4 + iCount)
                    LengthB(3 - iCount) = XingData(8 + iCount)
                    Quality(3 - iCount) = XingData(112 + iCount)
                Next

                ' TOC entries are the 100 bytes at offsets 12 to 111, each widened to an Integer.
                For iCount = 0 To 99
                    Klatka(iCount) = XingData(12 + iCount)
                Next

                m_objXingHeader.Flags = BitConverter.ToInt32(FlagsB, 0)
                m_objXingHeader.FileLenght = BitConverter.ToInt32(LengthB, 0)
                m_objXingHeader.FrameCount = BitConverter.ToInt32(FrameCountB, 0)

                m_objXingHeader.TOC = Klatka
                m_objXingHeader.Quality = BitConverter.ToInt32(Quality, 0)
            End If

            ' A VBRI header sits 32 bytes past the four-byte header, 36 bytes from the frame
            ' start, whatever the version or channel mode.
            FS.Position = Found + 32

            FS.Read(FHeader, 0, 4)

            If utf.GetString(FHeader).ToLower() = "vbri" Then


            End If

        Catch ex As Exception
            ' Only the message is kept, and the original exception type is replaced; the Finally
            ' block closes the stream either way.
            Throw New Exception(ex.Message)
        Finally
            FS.Close()
        End Try

        Return Success
    End Function



    ''' <summary>
    ''' Reads the ID3v2 tag into IDTagger.TagsData.V2: its text frames, lyrics (USLT) and pictures
    ''' (APIC), all of which go to ArtistPictures; AlbumCoverSmall is the front cover, else the
    ''' first picture. ID3v2Version becomes the tag's version, or -1 when there is no tag.
    ''' </summary>
    Public Sub GetID3v2Tag(ByVal FileName As String, ByVal EraseTagData As Boolean)
        ' Any failing statement is skipped and the next one runs; with no pictures, indexing
        ' ArtistPictures(0) fails, so AlbumCoverSmall keeps its earlier value and the genre line
        ' still runs.
        On Error Resume Next
        ' When EraseTagData is False, V2 values from an earlier read, such as Present, remain when
        ' this file has no ID3v2 tag.
        If EraseTagData Then IDTagger.TagsData.V2 = New IDTagger.TagV2Struct
        Properties.HeadInfo.ID3v2Version = -1
        ' 255 is ID3's "no genre", kept unless the tag names one.
        IDTagger.TagsData.V2.Genre = 255
        Using File As TagLib.File = TagLib.File.Create(FileName, "audio/mpeg", TagLib.ReadStyle.None)
            Dim Tag As TagLib.Id3v2.Tag = CType(File.GetTag(TagLib.TagTypes.Id3v2, False), TagLib.Id3v2.Tag)
            ' TagLib gives every MPEG file an ID3v2 tag object; only one read from the file counts.
            If Tag Is Nothing OrElse (File.TagTypesOnDisk And TagLib.TagTypes.Id3v2) = 0 Then Exit Sub
            Properties.HeadInfo.ID3v2Version = Tag.Version
            With IDTagger.TagsData.V2
                .Present = True
                .Title = Tag.Title
                .Artist = Tag.JoinedPerformers
                .Album = Tag.Album
                ' A year of 0 becomes an empty string.
                .Year = If(Tag.Year > 0, CStr(Tag.Year), "")
                .Comment = Tag.Comment
                ' Track numbers above 255 fail the byte conversion, so Track keeps its previous
                ' value.
                .Track = CByte(Tag.Track)
                .Lyrics = Tag.Lyrics
                .Composer = Tag.JoinedComposers
                .Copyright = Tag.Copyright
                ' Takes the first URL link frame of any ID and joins its text values with no
                ' separator, giving an empty string when there is none.
                .URL = String.Join("", Tag.GetFrames(Of TagLib.Id3v2.UrlLinkFrame)().Take(1).SelectMany(Function(Frame) Frame.Text))
                .Encoded_By = TextFrame(Tag, "TENC")
                .Original_Artist = TextFrame(Tag, "TOPE")
                .Original_Album = TextFrame(Tag, "TOAL")
                ' TagLib keeps the original year as TDOR and writes it as TORY into a v2.3 tag.
                .Original_Year = TextFrame(Tag, "TDOR")
                .ArtistPictures = Tag.Pictures.Select(Function(Picture) Helper.BytesToImg(Picture.Data.Data)).ToArray()
                ' FindIndex returns -1 when there is no front cover, and Math.Max turns that into
                ' 0, the first picture; with pictures of types Artist and FrontCover, the index is
                ' 1.
                Dim Front As Integer = Array.FindIndex(Tag.Pictures, Function(Picture) Picture.Type = TagLib.PictureType.FrontCover)
                .AlbumCoverSmall = .ArtistPictures(Math.Max(Front, 0))
                ' Only a named genre replaces the 255 set above.
                If Tag.FirstGenre > "" Then .Genre = New IDTagger().GetGenreByte(Tag.FirstGenre)
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Returns the text of the first text frame with the given four-letter ID, joined without a
    ''' separator, or an empty string when the tag has no such frame.
    ''' </summary>
    Private Shared Function TextFrame(ByVal Tag As TagLib.Id3v2.Tag, ByVal Id As String) As String
        Return String.Join("", Tag.GetFrames(Of TagLib.Id3v2.TextInformationFrame)(TagLib.ByteVector.FromString(Id, TagLib.StringType.Latin1)).Take(1).SelectMany(Function(Frame) Frame.Text))
    End Function

    ''' <summary>
    ''' Writes IDTagger.TagsData.V2 as the file's ID3v2 tag. Its pictures become ArtistPictures,
    ''' AlbumCoverSmall among them as the front cover.
    ''' </summary>
    Public Sub SetID3v2Tag(ByVal FileName As String)
        Using File As TagLib.File = TagLib.File.Create(FileName, "audio/mpeg", TagLib.ReadStyle.None)
            ' Passing True makes TagLib create an ID3v2 tag when the file has none.
            Dim Tag As TagLib.Id3v2.Tag = CType(File.GetTag(TagLib.TagTypes.Id3v2, True), TagLib.Id3v2.Tag)
            With IDTagger.TagsData.V2
                Tag.Title = .Title
                ' An empty artist clears the performers instead of writing an empty entry; the
                ' composer line does the same.
                Tag.Performers = If(.Artist > "", {.Artist}, {})
                Tag.Album = .Album
                ' Val reads the leading number, so "1999" gives 1999 and an empty year gives 0.
                Tag.Year = CUInt(Val(.Year))
                Tag.Comment = .Comment
                ' The genre byte indexes IDTagger's genre names, and a byte not below the table's
                ' length writes no genre.
                Tag.Genres = If(.Genre < New IDTagger().genres.Length, {New IDTagger().genres(.Genre)}, {})
                Tag.Track = .Track
                Tag.Lyrics = .Lyrics
                Tag.Composers = If(.Composer > "", {.Composer}, {})
                Tag.Copyright = .Copyright
                Tag.SetTextFrame("TENC", .Encoded_By)
                Tag.SetTextFrame("TOPE", .Original_Artist)
                Tag.SetTextFrame("TOAL", .Original_Album)
                Tag.SetTextFrame("TDOR", .Original_Year)
                ' All WOAR frames are dropped first, so the one URL written replaces them rather
                ' than adding to them.
                Tag.RemoveFrames("WOAR")
                If .URL > "" Then Tag.AddFrame(New TagLib.Id3v2.UrlLinkFrame("WOAR") With {.Text = {IDTagger.TagsData.V2.URL}})
                ' A missing picture array counts as empty and empty slots are skipped; each
                ' remaining image is stored through ToPicture.
                Tag.Pictures = If(.ArtistPictures, {}).Where(Function(Image) Image IsNot Nothing).Select(AddressOf ToPicture).ToArray()
            End With
            ' Nothing reaches the file until Save, so an exception above leaves the file
            ' unchanged.
            File.Save()
        End Using
    End Sub

    ''' <summary>
    ''' Re-encodes each image as PNG, so the stored bytes can differ from what was read, even for an
    ''' unchanged picture.
    ''' </summary>
    Private Shared Function ToPicture(ByVal Image As Drawing.Image) As TagLib.IPicture
        Dim Png As New IO.MemoryStream
        Image.Save(Png, Drawing.Imaging.ImageFormat.Png)
        ' The type is decided by reference: only the object held in AlbumCoverSmall becomes the
        ' front cover, which matches after GetID3v2Tag because that method stores one of the
        ' ArtistPictures elements there.
        Return New TagLib.Picture(New TagLib.ByteVector(Png.ToArray())) With {.MimeType = "image/png",
            .Type = If(Image Is IDTagger.TagsData.V2.AlbumCoverSmall, TagLib.PictureType.FrontCover, TagLib.PictureType.Artist)}
    End Function

    ''' <summary>
    ''' Reads the 128-byte ID3v1 block at the end of the file into IDTagger.TAGData and records its
    ''' version. Errors are skipped line by line, so the Close calls at the end still run after a
    ''' failed read.
    ''' </summary>
    Public Sub GetID3v1Tag(ByVal FileName As String)

        On Error Resume Next
        Dim fs As New System.IO.FileStream(FileName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
        Dim Reader As New System.IO.BinaryReader(fs)

        ' When present, the tag occupies exactly the last 128 bytes and begins with "TAG".
        fs.Seek(-128, IO.SeekOrigin.End)
        Byty = Reader.ReadBytes(3)
        Tempstring = CvtByteToString
        ' Cleared first, so a file without a tag leaves TAGData as Nothing.
        IDTagger.TAGData = Nothing

        If Tempstring.ToUpper = "TAG" Then

            ' ReDim sets the upper bound, so 21 names give 22 slots; the file's order of title,
            ' artist and album is stored in slots 1, 0 and 2 to follow TAGNamesMP3.
            ReDim IDTagger.TAGData(TAGNamesMP3.Length)

            Byty = Reader.ReadBytes(30)
            Tempstring = CvtByteToString().Replace(vbNullChar, "")
            IDTagger.TAGData(1) = Tempstring.Trim

            Byty = Reader.ReadBytes(30)
            Tempstring = CvtByteToString().Replace(vbNullChar, "")
            IDTagger.TAGData(0) = Tempstring.Trim

            Byty = Reader.ReadBytes(30)
            Tempstring = CvtByteToString().Replace(vbNullChar, "")
            IDTagger.TAGData(2) = Tempstring.Trim

            Byty = Reader.ReadBytes(4)
            Tempstring = CvtByteToString().Replace(vbNullChar, "")
            IDTagger.TAGData(3) = Tempstring.Trim

            Byty = Reader.ReadBytes(30)
            ' ID3v1.1 stores a track in the last comment byte behind a zero byte; a comment ending
            ' 00 07 gives version 1, track 7 and a 28-byte comment.
            If Byty(28) = 0 And Byty(29) <> 0 Then
                Properties.HeadInfo.ID3v1Version = 1
                Tempstring = CvtByteToString(0, 28).Replace(vbNullChar, "")
                IDTagger.TAGData(6) = Byty(29)
            Else
                Properties.HeadInfo.ID3v1Version = 0
                ' A length of 0 makes CvtByteToString decode all 30 bytes.
                Tempstring = CvtByteToString(0, 0).Replace(vbNullChar, "")
                IDTagger.TAGData(6) = 0
            End If

            IDTagger.TAGData(5) = Tempstring.Trim
            ' The genre byte follows the comment and is stored as its number.
            IDTagger.TAGData(4) = Reader.ReadByte

        Else

            Properties.HeadInfo.ID3v1Version = -1

        End If

        Reader.Close()
        fs.Close()

    End Sub

    ''' <summary>
    ''' Writes the whole tag of IDTagger.TagsData.V1 over an existing tag, or else at the end of
    ''' the file.
    ''' </summary>
    Public Sub SetID3v1Tag(ByVal FileName As String)
        ' Using closes the file also when a step fails, such as the seek in a file under 128 bytes.
        Using fs As New System.IO.FileStream(FileName, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.ReadWrite)
            Dim Reader As New System.IO.BinaryReader(fs)

            ' Reads the three bytes where an existing tag would begin.
            fs.Seek(-128, IO.SeekOrigin.End)

            Byty = Reader.ReadBytes(3)
            Tempstring = CvtByteToString()
            If Tempstring.ToUpper = "TAG" Then
                ' Steps back over "TAG" so the new 128 bytes overwrite the old tag exactly.
                fs.Seek(-3, IO.SeekOrigin.Current)
            Else
                ' Without a tag, the block is appended, growing the file by 128 bytes.
                fs.Seek(0, IO.SeekOrigin.End)
            End If
            Dim Writer As New System.IO.BinaryWriter(fs)
            Writer.Write(ID3v1Bytes())
            Writer.Flush()
            Writer.Close()
            Reader.Close()
        End Using
    End Sub

    ''' <summary>
    ''' The 128 bytes of the ID3v1 tag of IDTagger.TagsData.V1: "TAG", title, artist and album of 30
    ''' bytes, year of 4, then with a track ID3v1.1's 28-byte comment, a zero and the track, else a
    ''' 30-byte comment, and the genre byte.
    ''' </summary>
    Private Function ID3v1Bytes() As Byte()
        Dim Tag(127) As Byte
        ' Code page 28591 is ISO-8859-1, one byte per character. Left cuts the text to its field
        ' length, shorter text leaves the array's zeros as padding, and Nothing is written as an
        ' empty field.
        Dim Put As Action(Of String, Integer, Integer) = Sub(Text, Offset, Length) System.Text.Encoding.GetEncoding(28591).GetBytes(Left(If(Text, ""), Length)).CopyTo(Tag, Offset)
        With IDTagger.TagsData.V1
            Put("TAG", 0, 3)
            Put(.Title, 3, 30)
            Put(.Artist, 33, 30)
            Put(.Album, 63, 30)
            Put(.Year, 93, 4)
            ' With a track, the comment stops at 28 bytes, byte 125 stays zero and byte 126 holds
            ' the track, which is how GetID3v1Tag recognises ID3v1.1.
            If .Track > 0 Then
                Put(.Comment, 97, 28)
                Tag(126) = .Track
            Else
                Put(.Comment, 97, 30)
            End If
            Tag(127) = .Genre
        End With
        Return Tag
    End Function

    ''' <summary>
    ''' Decodes Byty as ASCII, either whole or, when Dlugosc is above 0, Dlugosc bytes from
    ''' SkadStart; bytes above 127 come out as "?".
    ''' </summary>
    Private Function CvtByteToString(Optional ByVal SkadStart As Integer = 0, Optional ByVal Dlugosc As Integer = 0) As String
        On Error Resume Next
        If Dlugosc > 0 Then
            Return System.Text.Encoding.ASCII.GetString(Byty, SkadStart, Dlugosc)
        End If
        Return System.Text.Encoding.ASCII.GetString(Byty)
    End Function

    ''' <summary>
    ''' Builds a string of "1" and "0" from intStart to intEnd inclusive, in index order, so (3, 4)
    ''' yields two characters.
    ''' </summary>
    Private Function BitsToString(ByVal objBitArray As BitArray, ByVal intStart As Integer, ByVal intEnd As Integer) As String
        Dim str As String = ""

        For i As Integer = intStart To intEnd
            str &= IIf(objBitArray.Item(i), "1", "0")
        Next

        Return str
    End Function

End Class
End Namespace
