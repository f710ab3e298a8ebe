' Reads the header of a Flash file into the shared VID structure and formats its length and size
' for display. SWF files are loaded whole and read byte by byte, with GetNextByte advancing one
' shared index, so the Read calls must run in file order. FLV files are handed to FLVHeaderReader.
' GetVideoInfo resets VID, picks a reader by extension, then derives TimeLength from the
' millisecond Duration and builds FormString from it.
Option Compare Text

Imports System.IO

Namespace Video
Public Class Flash


    Partial Private Class SWFMetaDataReader
        Dim mVersion As Integer = Nothing
        Dim mIsCompressed As Boolean = False
        Dim mbErrorSignature As Boolean

        Dim data() As Byte
        Dim currentIndex As Integer

        Public Function GetHeaderData(ByVal filename As String) As Boolean
            On Error Resume Next

            currentIndex = 0
            mbErrorSignature = False
            Dim stream As FileStream = File.OpenRead(filename)

            ReDim data(stream.Length - 1)
            stream.Read(data, 0, data.Length)
            stream.Close()

            ParseHeader()

            Return Not mbErrorSignature
        End Function


        Private Sub ParseHeader()
            On Error Resume Next
            ReadSignature()

            ' The byte after the three signature bytes is the SWF version.
            mVersion = GetNextByte()

            ReadFileLength()
            ReadFrameSize()
            ReadFrameRate()
            ReadFrameCount()

        End Sub


        Private Sub ReadSignature()
            On Error Resume Next

            Dim b As Byte = GetNextByte()

            ' A compressed file starts with C and is flagged too, so GetHeaderData returns True
            ' only for F, W, S, which Option Compare Text also accepts in lower case.
            If ChrW(b) = "C" Then mIsCompressed = True : mbErrorSignature = True

            If Not ChrW(b) = "F" AndAlso Not ChrW(b) = "C" Then
                mbErrorSignature = True
            End If

            b = GetNextByte()

            If Not ChrW(b) = "W" Then
                mbErrorSignature = True
            End If

            b = GetNextByte()

            If Not ChrW(b) = "S" Then
                mbErrorSignature = True
            End If
        End Sub

        Private Sub ReadFrameRate()
            On Error Resume Next
            ' 8.8 fixed point: the low byte comes first and counts 256ths, the second byte is the
            ' whole-number part, so 00 18 gives 24 and F8 1D gives 29.97.
            Dim fraction_number As Byte = GetNextByte()
            Dim whole_number As Byte = GetNextByte()

            ' FrameRate is an Integer, so the value is rounded on storing: F8 1D gives 29.97,
            ' stored as 30.
            DataInformation.MediaInformation.VID.FrameRate = (whole_number + (fraction_number / 256))

        End Sub

        Private Sub ReadFrameCount()
            On Error Resume Next
            Dim fvalue As Integer = 0
            For i As Integer = 0 To 1
                ' Two bytes, low byte first: 10 02 gives 16 + 2 × 256 = 528 frames.
                fvalue += (CInt(GetNextByte()) << (8 * i))
            Next
            DataInformation.MediaInformation.VID.FrameCount = fvalue

        End Sub
        Private Sub ReadFileLength()
            On Error Resume Next
            ' The four-byte file length is read only to move the index past it.
            GetNextByte()
            GetNextByte()
            GetNextByte()
            GetNextByte()
        End Sub

        Private Function GetNextByte() As Byte
            On Error Resume Next
            ' Past the end of data, the indexing fails and that line is skipped, so 0 is returned
            ' while the index still advances.
            Dim nextByte As Byte = data(currentIndex)
            currentIndex += 1
            Return nextByte
        End Function
    End Class

    Private Class FLVMetaDataReader
        ''' <summary>
        ''' Reads the file's onMetaData through FLVHeaderReader into VID: duration in
        ''' milliseconds, frame size and frame rate. False when the header or metadata is missing.
        ''' </summary>
        Public Function GetHeaderData(ByVal filename As String) As Boolean
            Dim Header As New FLVHeaderReader
            If Not Header.ReadFile(filename) Then Return False
            ' Multiplying by 1000 gives the milliseconds that GetVideoInfo later divides back into
            ' seconds.
            DataInformation.MediaInformation.VID.Duration = Header.Duration * 1000
            DataInformation.MediaInformation.VID.MediaRectangle = New Drawing.Rectangle(0, 0, Header.FrameWidth, Header.FrameHeight)
            DataInformation.MediaInformation.VID.FrameRate = Header.FrameRate
            Return True
        End Function

        ''' <summary>
        ''' Skips offset bytes from the current position, then decodes length bytes with their order
        ''' reversed, that is, as a big-endian double.
        ''' </summary>
        Private Function GetNextDouble(ByVal fileStream As FileStream, ByVal offset As Integer, ByVal length As Integer) As Double
            fileStream.Seek(offset, SeekOrigin.Current)
            Dim buffer(length - 1) As Byte
            Dim nRead As Int32 = fileStream.Read(buffer, 0, length)
            Return ByteArrayToDouble(buffer, True)
        End Function

        Private Function ByteArrayToString(ByVal bytes As Byte()) As String
            Dim str As String = String.Empty

            For Each b As Byte In bytes
                str &= Convert.ToChar(b).ToString
            Next

            Return str
        End Function

        Private Function ByteArrayToDouble(ByVal bytes As Byte(), ByVal readInReverse As Boolean) As Double
            On Error Resume Next
            If bytes.Length <> 8 Then
                Throw New Exception("bytes must be exactly 8 in Length")
            End If
            If readInReverse Then
                ' Reversing puts the bytes in the low-first order BitConverter expects on
                ' little-endian systems.
                Array.Reverse(bytes)
            End If
            Nstr = System.Text.Encoding.ASCII.GetString(bytes)
            Return BitConverter.ToDouble(bytes, 0)
        End Function
    End Class


    Public Function GetVideoInfo(ByVal vPath As String) As Boolean
        On Error Resume Next


        DataInformation.MediaInformation.ResetVid()


        Dim sRet As Boolean

        If LCase(Path.GetExtension(vPath)) = ".swf" Then
            Dim SWF As New SWFMetaDataReader
            sRet = SWF.GetHeaderData(vPath)

        Else
            Dim FLV As New FLVMetaDataReader
            sRet = FLV.GetHeaderData(vPath)
        End If


        With DataInformation.MediaInformation.VID
            ' Rounds milliseconds to whole seconds: 125400 ms gives 125 s, shown as "00:02:05".
            .TimeLength = TimeSpan.FromSeconds(Math.Round(DataInformation.MediaInformation.VID.Duration / 1000)).ToString
        End With


        ' ".flv" becomes "FLV", giving for example "FLV - W: 640 H: 360 - 00:02:05".
        Dim tempstr As String = UCase(Path.GetExtension(vPath)).Remove(0, 1)
        With DataInformation.MediaInformation.VID
            .FormString = tempstr & " - W: " & DataInformation.MediaInformation.VID.MediaRectangle.Width & " H: " & DataInformation.MediaInformation.VID.MediaRectangle.Height & " - " & DataInformation.MediaInformation.VID.TimeLength
        End With

        Return sRet

    End Function

    ''' <summary>
    ''' An FLV file ends with the big-endian four-byte size of its last tag, and that size excludes
    ''' this trailer. So the file length minus the size lands four bytes into the last tag, on its
    ''' 24-bit timestamp.
    ''' </summary>
    Private Function getFLVDuration(ByVal flv As String) As Double
        ' A missing file returns 0.
        If System.IO.File.Exists(flv) Then
            Dim flvFS As New System.IO.FileStream(flv, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read)
            ' We get the 4 bytes indicating the last Tag size
            flvFS.Position = flvFS.Length - 4

            ' We read the size of the last Tag
            Using br As New System.IO.BinaryReader(flvFS)
                Dim TagSizeBuffer As Byte() = br.ReadBytes(4)
                Array.Reverse(TagSizeBuffer)
                Dim TagSize As Integer = BitConverter.ToInt32(TagSizeBuffer, 0)

                ' We get the 3 bytes indicating the last Tag timestamp
                flvFS.Position = flvFS.Length - TagSize
                Dim TagTimeStampBuffer As Byte() = br.ReadBytes(3)
                Array.Reverse(TagTimeStampBuffer)
                ' The three timestamp bytes, reversed, gain a zero fourth byte to form an Int32:
                ' 01 D4 C0 gives 120000 ms, returned as 120 seconds.
                ReDim Preserve TagTimeStampBuffer(3)
                TagTimeStampBuffer(3) = Nothing
                Dim TagTimeStamp As Integer = BitConverter.ToInt32(TagTimeStampBuffer, 0) ' in miliseconds

                Return TagTimeStamp / 1000 ' return Total Seconds
            End Using
        End If

    End Function
End Class
End Namespace
