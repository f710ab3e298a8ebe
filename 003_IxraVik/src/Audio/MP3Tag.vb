Option Compare Text

Namespace Audio
Partial Public Class MP3
    ''' <summary>
    ''' Reads and writes the tag of an MP3 file, of the version asked, through IDTagger.TagsData.
    ''' </summary>
    Public Class MP3Tag
        ''' <summary>
        ''' For V2 the tag is handed to GetID3v2Tag and nothing is copied here. For V1, GetID3v1Tag
        ''' leaves its fields in IDTagger.TAGData by position: artist, title, album, year, genre,
        ''' comment, track. CByte throws if the genre or track text is not a whole number from 0 to
        ''' 255.
        ''' </summary>
        Public Sub ReadMP3Tag(ByVal FilePath As String, ByVal Version As IDTagger.TagVersionEnum)
            Dim File As New MP3
            If Version = IDTagger.TagVersionEnum.V2 Then
                File.GetID3v2Tag(FilePath, False)
                Return
            End If
            File.GetID3v1Tag(FilePath)
            ' When TAGData is Nothing, TagsData.V1 is left as it was, Present included.
            If IDTagger.TAGData Is Nothing Then Return
            With IDTagger.TagsData.V1
                .Present = True
                .Artist = IDTagger.TAGData(0)
                .Title = IDTagger.TAGData(1)
                .Album = IDTagger.TAGData(2)
                .Year = IDTagger.TAGData(3)
                .Genre = CByte(IDTagger.TAGData(4))
                .Comment = IDTagger.TAGData(5)
                .Track = CByte(IDTagger.TAGData(6))
                .Version = CByte(File.Properties.HeadInfo.ID3v1Version)
            End With
        End Sub

        Public Sub WriteMP3Tag(ByVal FilePath As String, ByVal Version As IDTagger.TagVersionEnum)
            Dim File As New MP3
            ' Any version other than V2 is written as a v1 tag.
            If Version = IDTagger.TagVersionEnum.V2 Then File.SetID3v2Tag(FilePath) Else File.SetID3v1Tag(FilePath)
        End Sub
    End Class
End Class
End Namespace
