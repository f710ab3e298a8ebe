Option Compare Text

Namespace Video
Partial Public Class Flash
    ''' <summary>
    ''' Reads the bit fields packed in a SWF file's bytes, most significant bit first, from a start
    ''' byte on.
    ''' </summary>
    Public Class SWFReader
        Private ReadOnly Data As Byte()
        Private BitPosition As Integer

        Public Sub New(ByVal Data As Byte(), ByVal StartIndex As Integer)
            Me.Data = Data
            BitPosition = StartIndex * 8
        End Sub

        ''' <summary>
        ''' The byte after the last one read from, where the next whole-byte field starts.
        ''' </summary>
        Public ReadOnly Property NextByteIndex As Integer
            Get
                Return (BitPosition + 7) \ 8
            End Get
        End Property

        ''' <summary>
        ''' An unsigned value of Bits bits.
        ''' </summary>
        Public Function ReadUB(ByVal Bits As Integer) As Long
            Dim Value As Long = 0
            For Bit As Integer = 1 To Bits
                Value = (Value << 1) Or ((Data(BitPosition \ 8) >> (7 - BitPosition Mod 8)) And 1)
                BitPosition += 1
            Next
            Return Value
        End Function

        ''' <summary>
        ''' A two's complement signed value of Bits bits: 5 bits 11111 give -1.
        ''' </summary>
        Public Function ReadSB(ByVal Bits As Integer) As Integer
            Dim Value As Long = ReadUB(Bits)
            If Bits > 0 AndAlso (Value >> (Bits - 1)) = 1 Then Value -= 1L << Bits
            Return CInt(Value)
        End Function
    End Class

    Partial Private Class SWFMetaDataReader
        ''' <summary>
        ''' Reads the frame size RECT after the length field into VID.MediaRectangle, in pixels
        ''' (twips / 20), and leaves the reader on the next field.
        ''' </summary>
        Private Sub ReadFrameSize()
            Dim Reader As New SWFReader(data, currentIndex)
            Dim Frame As New Rect(Reader)
            DataInformation.MediaInformation.VID.MediaRectangle = New Drawing.Rectangle(0, 0, (Frame.XMax - Frame.XMin) \ 20, (Frame.YMax - Frame.YMin) \ 20)
            currentIndex = Reader.NextByteIndex
        End Sub
    End Class
End Class
End Namespace
