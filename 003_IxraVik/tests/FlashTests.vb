Imports IxraVik.DataInformation.MediaInformation

Public Class FlashTests
    Implements IDisposable

    Private ReadOnly Media As New MediaFiles

    Public Sub Dispose() Implements IDisposable.Dispose
        Media.Dispose()
    End Sub

    ''' <summary>
    ''' Each call with the same name overwrites the earlier file.
    ''' </summary>
    Private Function Save(ByVal Name As String, ByVal Data As IEnumerable(Of Byte)) As String
        File.WriteAllBytes(Path.Combine(Media.Folder, Name), Data.ToArray())
        Return Path.Combine(Media.Folder, Name)
    End Function

    ''' <summary>
    ''' A SWF header: signature, version, length, the frame RECT (0 to 11000 by 0 to 8000 twips,
    ''' 15-bit fields), 23.98 frames a second (FA 17 in 8.8 fixed point) and 300 frames.
    ''' </summary>
    Private Function Swf(ByVal Signature As String) As String
        ' "01111" is the 5-bit field width, 15, followed by four 15-bit values. That makes 65
        ' bits, which are padded to 72, or 9 bytes.
        Dim Bits As String = "01111" & String.Concat({0, 11000, 0, 8000}.Select(Function(Value) Convert.ToString(Value, 2).PadLeft(15, "0"c)))
        Bits = Bits.PadRight(((Bits.Length + 7) \ 8) * 8, "0"c)
        Dim Rect As IEnumerable(Of Byte) = Enumerable.Range(0, Bits.Length \ 8).Select(Function(I) Convert.ToByte(Bits.Substring(I * 8, 8), 2))
        ' After the signature come version 10, the 4-byte length (40) and the RECT. Then FA 17
        ' gives the frame rate and 44 01 gives 300 frames, little-endian.
        Return Save("Movie.swf", Text.Encoding.ASCII.GetBytes(Signature).Concat({10, 40, 0, 0, 0}).Concat(Rect).Concat({&HFA, &H17, 44, 1, 0, 0}))
    End Function

    Private Shared Function Amf(ByVal Name As String, ByVal Value As Double) As IEnumerable(Of Byte)
        ' A number property: a 2-byte big-endian name length, the name, type 0, then the double
        ' reversed to big-endian.
        Return {CByte(0), CByte(Name.Length)}.Concat(Text.Encoding.ASCII.GetBytes(Name)).Concat({CByte(0)}).Concat(BitConverter.GetBytes(Value).Reverse())
    End Function

    Private Function Flv(ByVal WithMetadata As Boolean) As String
        ' A 9-byte file header followed by the first 4-byte previous-tag size of 0.
        Dim Header As Byte() = {&H46, &H4C, &H56, 1, 5, 0, 0, 0, 9, 0, 0, 0, 0}
        ' Holds only a type 9 tag with one data byte, so there is no onMetaData.
        If Not WithMetadata Then Return Save("Clip.flv", Header.Concat({9, 0, 0, 1, 0, 0, 0, 0, 0, 0, 0, 0}))
        ' A string marker, the 10-byte name, then marker 8 with a count of 4 properties.
        Dim Script As IEnumerable(Of Byte) = {CByte(2), CByte(0), CByte(10)}.Concat(Text.Encoding.ASCII.GetBytes("onMetaData")).Concat({8, 0, 0, 0, 4}).
            Concat(Amf("duration", 125.4)).Concat(Amf("width", 640)).Concat(Amf("height", 360)).Concat(Amf("framerate", 25))
        ' Tag type 18. The data size has only its low byte set, so Script must stay under 256
        ' bytes.
        Return Save("Clip.flv", Header.Concat({18, 0, 0, CByte(Script.Count()), 0, 0, 0, 0, 0, 0, 0}).Concat(Script))
    End Function

    <Fact>
    Public Sub GetVideoInfo_ReadsAnUncompressedSwfHeader_RefusesACompressedOne()
        Assert.True(New Video.Flash().GetVideoInfo(Swf("FWS")))
        ' 11000 and 8000 twips divided by 20 give 550 by 400 pixels.
        Assert.Equal(New Rectangle(0, 0, 550, 400), VID.MediaRectangle)
        Assert.Equal({24, 300}, {VID.FrameRate, VID.FrameCount})
        ' A SWF sets no duration, so the time reads 00:00:00.
        Assert.Equal("SWF - W: 550 H: 400 - 00:00:00", VID.FormString)
        Assert.False(New Video.Flash().GetVideoInfo(Swf("CWS")))
    End Sub

    <Fact>
    Public Sub GetVideoInfo_ReadsAnFlvsMetadata()
        Assert.True(MediaInformation.GetVideoInfo(Flv(True)))
        ' 125.4 seconds times 1000 gives 125400, which rounds to 00:02:05 in FormString.
        Assert.Equal(125400, VID.Duration)
        Assert.Equal(New Rectangle(0, 0, 640, 360), VID.MediaRectangle)
        Assert.Equal(25, VID.FrameRate)
        Assert.Equal("FLV - W: 640 H: 360 - 00:02:05", VID.FormString)
        Assert.False(New Video.Flash().GetVideoInfo(Flv(False)))
        Assert.Equal("Not a valid FLV (Flash) metadata", VID.LastError)
    End Sub
End Class
