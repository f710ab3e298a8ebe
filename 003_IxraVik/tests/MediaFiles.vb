Imports Mono.Data.Sqlite

''' <summary>
''' The media files and databases the tests work on, made in a folder of their own.
''' </summary>
Friend Class MediaFiles
    Implements IDisposable

    Public ReadOnly Folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "media-" & Guid.NewGuid().ToString("N"))).FullName
    Private ReadOnly Databases As New List(Of String)

    Public Sub New()
        ValraBex.Helper.SoftName = "IxraVikTests"
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("Software\IxraVikTests", False)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
        Databases.ForEach(AddressOf File.Delete)
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("Software\IxraVikTests", False)
    End Sub

    ''' <summary>
    ''' A PCM WAV of silence; Chunks, whole RIFF chunks, follow its data.
    ''' </summary>
    Public Function Wav(ByVal Name As String, ByVal Seconds As Double, Optional ByVal Channels As Short = 2, Optional ByVal Bits As Short = 16, Optional ByVal Chunks As Byte() = Nothing) As String
        Const Rate As Integer = 44100
        Dim DataSize As Integer = CInt(Seconds * Rate) * Channels * Bits \ 8
        Chunks = If(Chunks, {})
        Dim FilePath As String = Path.Combine(Folder, Name)
        Using Writer As New BinaryWriter(File.Create(FilePath))
            Writer.Write("RIFF".ToCharArray())
            Writer.Write(36 + DataSize + Chunks.Length)
            Writer.Write("WAVEfmt ".ToCharArray())
            Writer.Write(16)
            Writer.Write(1S)
            Writer.Write(Channels)
            Writer.Write(Rate)
            Writer.Write(Rate * Channels * Bits \ 8)
            Writer.Write(CShort(Channels * Bits \ 8))
            Writer.Write(Bits)
            Writer.Write("data".ToCharArray())
            Writer.Write(DataSize)
            Writer.Write(New Byte(DataSize - 1) {})
            Writer.Write(Chunks)
        End Using
        Return FilePath
    End Function

    ''' <summary>
    ''' An MP3 of silent MPEG-1 layer III frames, 128 kbit/s, 44100 Hz, stereo: 38.28 frames a
    ''' second.
    ''' </summary>
    Public Function Mp3(ByVal Name As String, ByVal Seconds As Double) As String
        Dim FilePath As String = Path.Combine(Folder, Name)
        Using Writer As New BinaryWriter(File.Create(FilePath))
            For Frame As Integer = 1 To CInt(Seconds * 44100 / 1152)
                Writer.Write(New Byte() {&HFF, &HFB, &H90, 0})
                Writer.Write(New Byte(412) {})
            Next
        End Using
        Return FilePath
    End Function

    ''' <summary>
    ''' An AVI of a 320x240 video stream at 25 frames a second, with empty frames.
    ''' </summary>
    Public Function Avi(ByVal Name As String, ByVal Seconds As Integer) As String
        Dim Frames As Integer = Seconds * 25
        Dim Chunk As Func(Of String, IEnumerable(Of Byte), IEnumerable(Of Byte)) =
            Function(Id, Data) Text.Encoding.ASCII.GetBytes(Id).Concat(BitConverter.GetBytes(Data.Count())).Concat(Data)
        Dim Numbers As Func(Of Integer(), IEnumerable(Of Byte)) = Function(Values) Values.SelectMany(AddressOf BitConverter.GetBytes)
        Dim Mjpg As Integer = BitConverter.ToInt32(Text.Encoding.ASCII.GetBytes("MJPG"), 0)
        Dim Header As IEnumerable(Of Byte) = Chunk("avih", Numbers({40000, 0, 0, &H10, Frames, 0, 1, 0, 320, 240, 0, 0, 0, 0}))
        Dim Stream As IEnumerable(Of Byte) = Chunk("strh", Text.Encoding.ASCII.GetBytes("vids").Concat(Numbers({Mjpg, 0, 0, 0, 1, 25, 0, Frames, 0, -1, 0, 0, 240 << 16 Or 320}))).
            Concat(Chunk("strf", Numbers({40, 320, 240, 24 << 16 Or 1, Mjpg, 320 * 240 * 3, 0, 0, 0, 0})))
        Dim Body As IEnumerable(Of Byte) = Text.Encoding.ASCII.GetBytes("AVI ").
            Concat(Chunk("LIST", Text.Encoding.ASCII.GetBytes("hdrl").Concat(Header).Concat(Chunk("LIST", Text.Encoding.ASCII.GetBytes("strl").Concat(Stream))))).
            Concat(Chunk("LIST", Text.Encoding.ASCII.GetBytes("movi").Concat(Enumerable.Range(0, Frames).SelectMany(Function(Frame) Chunk("00dc", New Byte(7) {})))))
        Dim FilePath As String = Path.Combine(Folder, Name)
        File.WriteAllBytes(FilePath, Chunk("RIFF", Body).ToArray())
        Return FilePath
    End Function

    ''' <summary>
    ''' A standard MIDI file of one note 2 s long: 96 ticks a quarter note at the default 120
    ''' quarter notes a minute, the note ending after 384 ticks.
    ''' </summary>
    Public Function Midi(ByVal Name As String) As String
        Dim Events As Byte() = {0, &H90, 60, 64, &H83, 0, &H80, 60, 64, 0, &HFF, &H2F, 0}
        Dim FilePath As String = Path.Combine(Folder, Name)
        File.WriteAllBytes(FilePath, Text.Encoding.ASCII.GetBytes("MThd").Concat({0, 0, 0, 6, 0, 0, 0, 1, 0, 96}).
            Concat(Text.Encoding.ASCII.GetBytes("MTrk")).Concat({0, 0, 0, CByte(Events.Length)}).Concat(Events).ToArray())
        Return FilePath
    End Function

    Public Shared Function Png(ByVal Width As Integer) As Byte()
        Using Picture As New Bitmap(Width, 2), Stream As New MemoryStream
            Picture.Save(Stream, Imaging.ImageFormat.Png)
            Return Stream.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Creates the database Name.sdf in the program's database folder from its schema and fills it
    ''' with Rows: the table's name, then its values in column order.
    ''' </summary>
    Public Sub Database(ByVal Name As String, ByVal ParamArray Rows As Object()())
        Directory.CreateDirectory(ValraBex.DB.DataDir)
        Databases.Add(Path.Combine(ValraBex.DB.DataDir, Name & ".sdf"))
        Using Connection As New SqliteConnection("Data Source=" & Databases.Last())
            Connection.Open()
            Using Schema As New SqliteCommand(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Databases", Name & ".sql")), Connection)
                Schema.ExecuteNonQuery()
            End Using
            For Each Row As Object() In Rows
                Using Insert As New SqliteCommand("INSERT INTO " & Row(0) & " VALUES (" & String.Join(",", Enumerable.Range(1, Row.Length - 1).Select(Function(I) "@p" & I)) & ")", Connection)
                    For I As Integer = 1 To Row.Length - 1
                        Insert.Parameters.AddWithValue("@p" & I, Row(I))
                    Next
                    Insert.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub
End Class
