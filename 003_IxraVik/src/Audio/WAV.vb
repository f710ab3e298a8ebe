' Reads tag text from RIFF files and copies it into the shared IDTagger.TagsData.V2 record.
' GetWAVTag creates a RIFFHeader, which opens the file and first walks the top-level chunks to
' note each one's name, data offset and length. It then returns to each LIST/INFO chunk and each
' "id3 " chunk holding an ID3v2.3 tag, and collects their text items into InfoItems and ID3Items,
' naming them from parallel lookup tables. GetWAVTag passes each item by that name to SetV2Item,
' ID3 items first and INFO items after, so an INFO value replaces an ID3 value mapped to the same
' field. Option Compare Text makes every string comparison here ignore case, including chunk ids,
' tag ids and the Select Case on names.
Option Compare Text

Namespace Audio
Public Class WAV

    Public Properties As WAVAudioProperties

#Region "Metadata handling"

    Public Sub GetWAVTag(ByVal FileName As String)
        ' Each failing statement is skipped and the next one runs, so a damaged file leaves V2
        ' holding whatever was set before the failure.
        On Error Resume Next

        Dim RH As New RIFFHeader
        RH.ReadTags(FileName)

        ' ReadTags leaves an item array as Nothing when it found no items of that kind, so each
        ' array is checked before the loop.
        If Not IsNothing(RH.ID3Items) Then
            For Each I As RIFFHeader.ID3Item In RH.ID3Items
                SetV2Item(I.FriendlyName, I.Data)
            Next
        End If

        If Not IsNothing(RH.InfoItems) Then
            For Each I As RIFFHeader.InfoItem In RH.InfoItems
                SetV2Item(I.FriendlyName, I.Data)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Puts a tag item into IDTagger.TagsData.V2 by its friendly name; a name V2 has no field for is
    ''' skipped.
    ''' </summary>
    Private Shared Sub SetV2Item(ByVal FriendlyName As String, ByVal Data As String)
        ' V2 is shared state. Present is set even when the name matches no field, and an error in
        ' one conversion (for example CByte) leaves that field unchanged.
        On Error Resume Next
        With IDTagger.TagsData.V2
            .Present = True
            Select Case FriendlyName
                Case "Title" : .Title = Data
                Case "Artist" : .Artist = Data
                Case "Album" : .Album = Data
                Case "Year" : .Year = Data
                Case "Comment" : .Comment = Data
                ' Val reads the leading number, so "3/12" gives 3. A value above 255, such as
                ' "300", makes CByte fail, and the assignment is skipped.
                Case "Track" : .Track = CByte(Val(Data))
                Case "Composer" : .Composer = Data
                Case "Copyright", "Copyright message" : .Copyright = Data
                Case "URL" : .URL = Data
                Case "Encoded by" : .Encoded_By = Data
                Case "Original artist" : .Original_Artist = Data
                Case "Original album" : .Original_Album = Data
                Case "Original release year" : .Original_Year = Data
                ' A new IDTagger is created on each call, only to turn the genre text into its
                ' byte code.
                Case "Genre" : .Genre = New IDTagger().GetGenreByte(Data)
            End Select
        End With
    End Sub

    Public Sub SetWAVTag(ByVal FileName As String)

    End Sub

#End Region

#Region "Utilities"

    ''' <summary>
    ''' Holds one file's parse: ReadTags opens the stream, fills RiffFrames and then the item
    ''' arrays, and closes the stream at the end. The Read* helpers each consume bytes from the
    ''' current stream position.
    ''' </summary>
    Private Class RIFFHeader
        Private RIFFfile As IO.FileStream
        Private RIFFLength As Long
        Private RIFFType As String
        ''' <summary>
        ''' This table runs parallel to ID3TagFriendlyName: entry i here is named by entry i there,
        ''' so both must keep the same order and length. For example, TPE1 is at the same index as
        ''' "Artist".
        ''' </summary>
        Private ID3TagName As String() = {"TALB", "TBPM", "TCMP", "TCOM", _
                                          "TCON", "TCOP", "TDAT", "TDLY", _
                                          "TENC", "TEXT", "TFLT", "TIME", _
                                          "TIT1", "TIT2", "TIT3", "TKEY", _
                                          "TLAN", "TLEN", "TMED", "TOAL", _
                                          "TOFN", "TOLY", "TOPE", "TORY", _
                                          "TOWN", "TPE1", "TPE2", "TPE3", _
                                          "TPE4", "TPOS", "TPUB", "TRCK", _
                                          "TRDA", "TRSN", "TRSO", "TSIZ", _
                                          "TSRC", "TSSE", "TYER"}
        Private ID3TagFriendlyName As String() = {"Album", "BPM", "Compilation", "Composer", _
                                                  "Genre", "Copyright message", "Date", "Playlist delay", _
                                                  "Encoded by", "Lyricist", "File type", "Time", _
                                                  "Style", "Title", "Subtitle/Description", "Initial key", _
                                                  "Language", "Length", "Media type", "Original album", _
                                                  "Original filename", "Original lyricist", "Original artist", "Original release year", _
                                                  "File owner/licensee", "Artist", "Album Artist", "Conductor", _
                                                  "Remixed", "Part of a set", "Label", "Track", _
                                                  "Recording dates", "Internet radio station name", "Internet radio station owner", "Size", _
                                                  "ISRC", "Software/Hardware and settings used for encoding", "Year"}

        ''' <summary>
        ''' This table runs parallel to INFOTagFriendlyName. Because comparison ignores case, "itrk"
        ''' and "ITRK" match the same ids, and the first match wins, which gives "Track" either way.
        ''' </summary>
        Private INFOTagName As String() = {"IART", "ICMT", "ICOP", "ICRD", "IGNR", "INAM", "ISRC", "IPRD", _
                                           "TORG", "LOCA", "TVER", "TURL", "TLEN", "ITCH", "TRCK", "itrk", _
                                           "ISRF", "ITRK"}
        Private INFOTagFriendlyName As String() = {"Artist", "Comment", "Copyright", "Year", "Genre", "Title", "ISRC", "Album", _
                                                   "Label", "Location", "Version", "URL", "Length", "Technician", "Track", "Track", _
                                                   "Source", "Track"}
        ''' <summary>
        ''' Each array grows by one slot for each entry found and stays Nothing when none are found.
        ''' </summary>
        Public RiffFrames As RiffFrame() = Nothing
        Public InfoItems As InfoItem() = Nothing
        Public ID3Items As ID3Item() = Nothing

        ''' <summary>
        ''' Two passes over the file. The first records the chunks, and the second seeks back to
        ''' each LIST and "id3 " chunk to read its items. It returns False early if the file is
        ''' missing or is not RIFF.
        ''' </summary>
        Public Function ReadTags(ByVal Filename As String) As Boolean
            On Error Resume Next

            If My.Computer.FileSystem.FileExists(Filename) Then
                RIFFfile = IO.File.Open(Filename, IO.FileMode.Open, IO.FileAccess.Read)
                RIFFfile.Seek(0, IO.SeekOrigin.Begin)
                If ReadFourCC() = "RIFF" Then

                Else
                    ' Not a RIFF file: nothing in it is read as tags.
                    RIFFfile.Close()
                    Return False
                End If
                ' The size is a little-endian 32-bit value. The multipliers are Doubles so that
                ' 255 * 16777216 does not overflow Integer. For example, bytes 24 08 00 00 give 36
                ' + 8*256 = 2084.
                RIFFLength = RIFFfile.ReadByte + RIFFfile.ReadByte * 256.0 + RIFFfile.ReadByte * 65536.0 + RIFFfile.ReadByte * 16777216.0
            Else
                ' No file, no stream: the chunk loop below would never end.
                Return False
            End If

            ' The form type (such as WAVE) is read only to move past it. It is not checked, so any
            ' RIFF form is scanned.
            RIFFType = ReadFourCC()
            Do While RIFFfile.Position < RIFFfile.Length
                If IsNothing(RiffFrames) Then
                    ReDim RiffFrames(0)
                Else
                    ' ReDim Preserve to the old Length raises the upper bound by one, adding an
                    ' empty slot at the end.
                    ReDim Preserve RiffFrames(RiffFrames.Length)
                End If
                RiffFrames(RiffFrames.Length - 1).Name = ReadFourCC()
                ' Length covers only the chunk data, not its 8-byte header nor the pad byte that
                ' follows odd-sized data.
                RiffFrames(RiffFrames.Length - 1).Length = ReadDWord()
                RiffFrames(RiffFrames.Length - 1).StartOfData = RIFFfile.Position
                ' Odd lengths are rounded up to the pad byte. For example, Length 5 seeks 6 bytes
                ' and Length 4 seeks 4. A seek past the end makes Position exceed Length, which
                ' ends the loop.
                RIFFfile.Seek(RiffFrames(RiffFrames.Length - 1).Length + (RiffFrames(RiffFrames.Length - 1).Length And 1), IO.SeekOrigin.Current)
            Loop

            For Each RF As RiffFrame In RiffFrames
                If RF.Name = "LIST" Then
                    RIFFfile.Seek(RF.StartOfData, IO.SeekOrigin.Begin)
                    ' The first four data bytes of a LIST chunk name the list type, and only INFO
                    ' lists are read as tags.
                    If ReadFourCC() = "INFO" Then
                        ' The end is clamped to the file length, so a chunk that claims more bytes
                        ' than the file holds stops at end of file.
                        Dim InfoEnd As Long = Math.Min(RF.StartOfData + RF.Length, RIFFfile.Length)
                        Do While RIFFfile.Position < InfoEnd
                            If IsNothing(InfoItems) Then
                                ReDim InfoItems(0)
                            Else
                                ReDim Preserve InfoItems(InfoItems.Length)
                            End If
                            InfoItems(InfoItems.Length - 1).TAGNAME = ReadFourCC()
                            ' Each INFO item is a FourCC id, a little-endian byte count, then
                            ' text, and a NUL pad byte after an odd count.
                            Dim ItemLength As Long = ReadDWord()
                            ' The pad byte is read together with the text, and ReadString drops
                            ' NUL bytes. For example, ItemLength 5 holding "Song" plus NUL reads 6
                            ' bytes and yields "Song".
                            InfoItems(InfoItems.Length - 1).Data = ReadString(ItemLength + (ItemLength And 1))
                            ' An id missing from the table keeps its raw four-letter name, which
                            ' SetV2Item then ignores.
                            InfoItems(InfoItems.Length - 1).FriendlyName = InfoItems(InfoItems.Length - 1).TAGNAME
                            For II As Integer = 0 To INFOTagName.Length - 1
                                If INFOTagName(II) = InfoItems(InfoItems.Length - 1).TAGNAME Then
                                    InfoItems(InfoItems.Length - 1).FriendlyName = INFOTagFriendlyName(II)
                                    Exit For
                                End If
                            Next
                        Loop
                    End If
                End If
                If RF.Name = "id3 " Then
                    RIFFfile.Seek(RF.StartOfData, IO.SeekOrigin.Begin)
                    ' Only an ID3 header whose major version byte is 3 is parsed. The four bytes
                    ' read are "ID3" plus that version byte.
                    If ReadFourCC() = "ID3" & Chr(3) Then
                        ' Skips the rest of the 10-byte ID3 header: the revision byte, the flags
                        ' byte and the 4-byte tag size.
                        RIFFfile.Seek(6, IO.SeekOrigin.Current)
                        Dim ID3End As Long = Math.Min(RF.StartOfData + RF.Length, RIFFfile.Length)
                        Do While RIFFfile.Position < ID3End
                            Dim TAGNAME As String = ReadFourCC()
                            ' An ID3v2.3 frame size is a plain 32-bit big-endian number. For
                            ' example, 00 00 02 01 gives 2*256 + 1 = 513.
                            Dim DataLen As Long = RIFFfile.ReadByte * 16777216.0 + RIFFfile.ReadByte * 65536.0 + RIFFfile.ReadByte * 256.0 + RIFFfile.ReadByte
                            ' The two frame flag bytes are skipped unread.
                            RIFFfile.ReadByte()
                            RIFFfile.ReadByte()
                            ' Only text frames (ids starting with T) are kept. Any other frame is
                            ' skipped by its size further down.
                            If TAGNAME(0) = "T" Then
                                If IsNothing(ID3Items) Then
                                    ReDim ID3Items(0)
                                Else
                                    ReDim Preserve ID3Items(ID3Items.Length)
                                End If
                                ID3Items(ID3Items.Length - 1).TAGNAME = TAGNAME
                                Dim StrData As String = ReadStringTag(DataLen)
                                If TAGNAME = "TXXX" Then
                                    ' A TXXX frame holds a description, a NUL, then the value. The
                                    ' description becomes the name, so a TXXX described as "Year"
                                    ' fills the Year field.
                                    ID3Items(ID3Items.Length - 1).FriendlyName = StrData.Substring(0, StrData.IndexOf(Chr(0)))
                                    ID3Items(ID3Items.Length - 1).Data = StrData.Substring(StrData.IndexOf(Chr(0)) + 1)
                                Else
                                    ID3Items(ID3Items.Length - 1).Data = StrData
                                    ID3Items(ID3Items.Length - 1).FriendlyName = ID3Items(ID3Items.Length - 1).TAGNAME
                                    For II As Integer = 0 To ID3TagName.Length - 1
                                        If ID3TagName(II) = ID3Items(ID3Items.Length - 1).TAGNAME Then
                                            ID3Items(ID3Items.Length - 1).FriendlyName = ID3TagFriendlyName(II)
                                            Exit For
                                        End If
                                    Next
                                End If

                            Else
                                ' Four NUL bytes mark the start of tag padding, so no frames
                                ' follow.
                                If TAGNAME = vbNullChar & vbNullChar & vbNullChar & vbNullChar Then
                                    Exit Do
                                Else
                                    RIFFfile.Seek(DataLen, IO.SeekOrigin.Current)
                                End If
                            End If
                        Loop
                    End If
                End If

            Next


            RIFFfile.Close()
            RIFFfile.Dispose()
        End Function

        Private Sub Dispose()
            ID3TagName = Nothing
            ID3TagFriendlyName = Nothing
            INFOTagName = Nothing
            INFOTagFriendlyName = Nothing
            RiffFrames = Nothing
            InfoItems = Nothing
            ID3Items = Nothing
        End Sub

        Public Function ReadStringTag(ByVal I As Long) As String
            Dim B As Byte
            Dim Ret As String
            B = RIFFfile.ReadByte
            Dim UNICODE As Boolean
            Dim BigEndian As Boolean
            Ret = ""
            I -= 1
            If B = 0 Then
                UNICODE = False
            Else
                B = RIFFfile.ReadByte
                B = RIFFfile.ReadByte
                UNICODE = True
                ' Only the second order-mark byte decides which byte of each pair is treated as
                ' the high byte: FE FF is big-endian, FF FE little-endian.
                If B = &HFF Then
                    BigEndian = True
                Else
                    BigEndian = False
                End If
                I -= 2
            End If

            ' The count is clamped to the bytes left, so an oversized frame size reads only to end
            ' of file. NUL characters are kept in the result.
            Dim Remaining As Long = RIFFfile.Length - RIFFfile.Position
            If I > Remaining Then I = Remaining
            Dim SB As New System.Text.StringBuilder()

            Do While I > 0
                B = RIFFfile.ReadByte
                I -= 1
                If UNICODE Then
                    Dim BS As Byte
                    BS = RIFFfile.ReadByte
                    I -= 1
                    If BigEndian Then
                        ' Big-endian: bytes 00 41 give 0*256 + 65, which is "A".
                        SB.Append(ChrW(B * 256 + BS))
                    Else
                        ' Little-endian: bytes 41 00 give 65 + 0*256, which is "A".
                        SB.Append(ChrW(B + BS * 256))
                    End If
                Else
                    ' Chr maps the byte through the current ANSI code page.
                    SB.Append(Chr(B))
                End If
            Loop

            Ret = SB.ToString()
            Return Ret
        End Function

        Public Function ReadString(ByVal I As Long) As String
            Dim B As Byte
            Dim Ret As String
            Ret = ""
            Dim Remaining As Long = RIFFfile.Length - RIFFfile.Position
            If I > Remaining Then I = Remaining
            Dim SB As New System.Text.StringBuilder()
            Do While I > 0
                B = RIFFfile.ReadByte
                If B <> 0 Then SB.Append(Chr(B))
                I -= 1
            Loop
            Ret = SB.ToString()
            Return Ret
        End Function

        Public Function ReadFourCC() As String
            On Error Resume Next
            ' A read past the end makes ReadByte return -1 and Chr fail. The next statement is
            ' then skipped, so the result stays empty rather than Nothing.
            ReadFourCC = ""
            ReadFourCC = Chr(RIFFfile.ReadByte) & Chr(RIFFfile.ReadByte) & Chr(RIFFfile.ReadByte) & Chr(RIFFfile.ReadByte)
        End Function

        Public Function ReadDWord() As Long
            On Error Resume Next
            ' This is a little-endian 32-bit read. For example, bytes 10 00 00 00 give 16.
            ReadDWord = RIFFfile.ReadByte + RIFFfile.ReadByte * 256.0 + RIFFfile.ReadByte * 65536.0 + RIFFfile.ReadByte * 16777216.0
        End Function

        Private Function ReadDWordRevProtected() As Long
            On Error Resume Next
            ' This is a big-endian read with 7 bits per byte (ID3 synchsafe form). For example,
            ' bytes 00 00 02 01 give 2*128 + 1 = 257.
            ReadDWordRevProtected = RIFFfile.ReadByte * 2097152.0 + RIFFfile.ReadByte * 16384.0 + RIFFfile.ReadByte * 128.0 + RIFFfile.ReadByte
        End Function

        Public Structure RiffFrame
            Dim Name As String
            ''' <summary>
            ''' StartOfData is the absolute offset just past the 8-byte chunk header.
            ''' </summary>
            Dim StartOfData As Long
            Dim Length As Long
        End Structure
        Public Structure InfoItem
            Dim TAGNAME As String
            Dim FriendlyName As String
            Dim Data As String
        End Structure
        Public Structure ID3Item
            Dim TAGNAME As String
            Dim FriendlyName As String
            Dim Data As String
        End Structure
    End Class

#Region "Sub classes"

    ''' <summary>
    ''' Pack:=1 with sequential layout keeps the fields back to back, 18 bytes in all, with no
    ''' alignment gaps.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=1, CharSet:=System.Runtime.InteropServices.CharSet.Auto)> _
    Public Structure WaveFormatEx
        Public FormatTag As Short
        Public Channels As Short
        Public SamplesPerSec As Integer
        Public AvgBytesPerSec As Integer
        Public BlockAlign As Short
        Public BitsPerSample As Short
        Public ExtraDataSize As Short
    End Structure

    Public Structure WAVAudioProperties
        Public PCM_BitsPerSample As Integer
        Public PCM_Frequency As Integer
        Public PCM_Channel As Integer
        Public PCM_ChannelMask As Integer
        Public ALAW_Frequency As Integer
        Public ALAW_Channel As Integer
        Public ULAW_Frequency As Integer
        Public ULAW_Channel As Integer
        Public ADPCM_Frequency As Integer
        Public ADPCM_Channel As Integer
        Public GSM_Frequency As Integer
        Public GSM_Channels As Integer
        Public IMA_Frequency As Integer
        Public IMA_Channels As Integer
        Public MSADPCM_Frequency As Integer
        Public MSADPCM_Channels As Integer
    End Structure


#End Region

#End Region

    
End Class
End Namespace
