' Pulls basic properties from Flash media headers. ReadFile loads at most the first 1024 bytes of
' a file and checks the FLV signature and the onMetaData name at offset 27. It then finds each
' metadata key by searching those bytes as text and decodes the 8-byte number after it. The
' results are exposed through read-only properties that stay 0 until ReadFile has run. Rect
' decodes a bit-packed rectangle from an SWFReader.
Option Compare Text

Imports System.IO
Imports System.Text
Imports System.Math
Imports System.BitConverter
Imports System.Array

Namespace Video
Partial Public Class Flash
Public Class FLVHeaderReader
    Dim SWFBinReader As SWFReader = Nothing

    Dim m_signature As String = String.Empty

    Dim m_frameWidth As Integer = 0

    Dim m_frameHeight As Integer = 0

    Dim m_frameRate As Single = 0

    REM Number of audio bits per second.
    Dim m_audioRate As Single = 0
#Region "MyProperties"

    Public ReadOnly Property VideoRate() As Single
        Get
            Return m_videoRate
        End Get
    End Property


    Public ReadOnly Property Signature() As String
        Get
            Return m_signature
        End Get
    End Property
    Public ReadOnly Property AudioRate() As Single
        Get
            Return m_audioRate
        End Get
    End Property
#End Region

    REM Number of video bits per second.
    Dim m_videoRate As Single = 0

    REM Total number of frames.
    Dim m_frameCount As UInt16 = 0

    REM Duration of the movie.
    Dim m_duration As Double = 0
#Region "MyProperties"
    Public ReadOnly Property FrameWidth() As Integer
        Get
            Return m_frameWidth
        End Get
    End Property

    Public ReadOnly Property FrameHeight() As Integer
        Get
            Return m_frameHeight
        End Get
    End Property

    Public ReadOnly Property FrameRate() As Single
        Get
            Return m_frameRate
        End Get
    End Property

    Public ReadOnly Property Duration() As Double
        Get
            Return m_duration
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Errors never throw: if the file cannot be opened, the buffer stays zeroed, the signature
    ''' check fails, LastError is set and False is returned.
    ''' </summary>
    Public Function ReadFile(ByRef FileToCheck As String) As Boolean
        On Error Resume Next

        Dim br As BinaryReader
        Dim HeaderText As String = ""
        Dim signature As Byte()

        Dim FS As FileStream
        FS = New FileStream(FileToCheck, FileMode.Open, FileAccess.Read)

        Dim HeaderBytes As Byte()
        Dim readCount As Integer
        readCount = 1024
        If (FS.Length < readCount) Then readCount = FS.Length

        ReDim HeaderBytes(readCount)
        FS.Read(HeaderBytes, 0, readCount)
        Dim myMemStream As System.IO.MemoryStream
        myMemStream = New MemoryStream(HeaderBytes)
        br = New BinaryReader(myMemStream)
        br.BaseStream.Position = 0

        ' Each byte becomes one Char, so an index in HeaderText equals a byte offset in the
        ' stream, which the IndexOf lookups below rely on.
        HeaderText = ByteArrayToString(HeaderBytes)

        ' Read the signature-u.
        signature = br.ReadBytes(3)
        m_signature = Encoding.ASCII.GetString(signature)
        ' With Option Compare Text, this check and the "onMetaData" check below ignore case.
        If m_signature <> "FLV" Then
            DataInformation.MediaInformation.VID.LastError = "Not a valid FLV (Flash) file signature"
            FS.Close()
            FS.Dispose()
            br.Close()
            Return False
        End If
        '28 HEAD lenght
        br.BaseStream.Position = 27

        signature = br.ReadBytes(10)
        m_signature = Encoding.ASCII.GetString(signature)
        If m_signature <> "onMetaData" Then
            DataInformation.MediaInformation.VID.LastError = "Not a valid FLV (Flash) metadata"
            FS.Close()
            FS.Dispose()
            br.Close()
            Return False
        End If
        ' Each offset skips the key name plus one type byte: "duration" has 8 letters, so the read
        ' starts at its index + 9. A key absent from the buffer gives IndexOf -1, so the read
        ' starts at offset 8.
        br.BaseStream.Position = HeaderText.IndexOf("duration") + 9
        m_duration = getNextDouble(br.BaseStream)

        br.BaseStream.Position = HeaderText.IndexOf("width") + 6
        ' The Double is rounded to Integer when stored in the width and height fields.
        m_frameWidth = getNextDouble(br.BaseStream)

        br.BaseStream.Position = HeaderText.IndexOf("height") + 7
        m_frameHeight = getNextDouble(br.BaseStream)

        br.BaseStream.Position = HeaderText.IndexOf("videodatarate") + 14
        m_videoRate = getNextDouble(br.BaseStream)

        br.BaseStream.Position = HeaderText.IndexOf("audiodatarate") + 14
        m_audioRate = getNextDouble(br.BaseStream)

        br.BaseStream.Position = HeaderText.IndexOf("framerate") + 10
        m_frameRate = getNextDouble(br.BaseStream)

        If m_frameWidth = 0 Or m_frameHeight = 0 Then
            m_frameWidth = 320
            m_frameHeight = 240
        End If

        FS.Close()
        FS.Dispose()
        br.Close()

        Return True
    End Function

    Private Function getNextDouble(ByVal fileStream As Stream) As Double
        Dim eightBytes As Byte() = New Byte(7) {}

        fileStream.Read(eightBytes, 0, 8)
        Reverse(eightBytes)

        Return ToDouble(eightBytes, 0)
    End Function


    ''' <summary>
    ''' Convert.ToChar maps each byte 0–255 to the Char with the same code, keeping one character
    ''' per byte.
    ''' </summary>
    Private Function ByteArrayToString(ByRef bytes As Byte()) As String
        On Error Resume Next
        Dim d As String = String.Empty
        Dim b As Byte

        For Each b In bytes
            d += Convert.ToChar(b).ToString
        Next
        ByteArrayToString = d
    End Function
End Class

Public Class Rect
    Dim m_xMin As Integer
    Public ReadOnly Property XMin() As Integer
        Get
            Return m_xMin
        End Get
    End Property

    Dim m_xMax As Integer
    Public ReadOnly Property XMax() As Integer
        Get
            Return m_xMax
        End Get
    End Property

    Dim m_yMin As Integer
    Public ReadOnly Property YMin() As Integer
        Get
            Return m_yMin
        End Get
    End Property

    Dim m_yMax As Integer
    Public ReadOnly Property YMax() As Integer
        Get
            Return m_yMax
        End Get
    End Property

    ''' <summary>
    ''' Example: a 5-bit count of 15 makes each of the four values 15 bits wide, so 65 bits in all,
    ''' read as xMin, xMax, yMin, yMax.
    ''' </summary>
    Sub New(ByVal swf As SWFReader)
        'get 5 unsigned bits (A UB value)
        'to determine how many bits to read 
        'for the signed values below.

        Dim bitCount As Integer = CInt(swf.ReadUB(5))

        m_xMin = swf.ReadSB(bitCount)
        m_xMax = swf.ReadSB(bitCount)
        m_yMin = swf.ReadSB(bitCount)
        m_yMax = swf.ReadSB(bitCount)
    End Sub

End Class
End Class
End Namespace
