''' <summary>
''' Usage: IxraVik.Example.exe MediaFile [LyricsDatabaseFolder Time]
''' Prints the file's type, plays it a moment through DirectShow with its duration and position,
''' prints its MCI info and plays it a moment through MCI, and with a folder holding
''' MediaLyrics.sdf, prints the lyrics line at Time ("hh:mm:ss").
''' </summary>
Module Program
    Sub Main(ByVal Args As String())
        Dim MediaFile As String = Args(0)
        Console.WriteLine("Type: " & Helper.TranslateExtToFileType(MediaFile).ToString)

        Dim Player As New DXShow.AudioPlayback
        If Player.PlayerStart(MediaFile) Then
            Threading.Thread.Sleep(1500)
            Console.WriteLine("DirectShow: " & AUD.FormString & ", at " & Player.PositionInMS & " ms")
            Player.PlayerStop()
        Else
            Console.WriteLine("DirectShow cannot play it: " & AUD.LastError)
        End If

        Dim Info As New MCI.MCIMediaInfo
        If Info.OpenAudio("info", MediaFile) Then
            Info.GetAudioInfo("info", MediaFile)
            Info.ClosePlaybackAlias("info")
            Console.WriteLine("MCI: " & AUD.FormString & ", " & AUD.Size & " bytes")
            Dim MCIPlayer As New MCI.AudioMCIPlayer
            MCIPlayer.Filename = MediaFile
            MCIPlayer.OpenAudio(MediaFile, MCIPlayer.Jako)
            MCIPlayer.PlayAudio()
            Threading.Thread.Sleep(1500)
            Console.WriteLine("MCI: " & MCIPlayer.GetPlayingStatus.TrimEnd(" "c, ChrW(0)) & " at " & MCIPlayer.PositionInMS & " ms")
            MCIPlayer.ClosePlayback()
        Else
            Console.WriteLine("MCI cannot open it: " & AUD.LastError)
        End If

        If Args.Length > 2 Then
            ' The folder given stands in for the program's database folder, which DB makes the
            ' "|DataDirectory|" when first used.
            Console.WriteLine("Program databases: " & ValraBex.DB.DataDir)
            AppDomain.CurrentDomain.SetData("DataDirectory", Args(1))
            Call New DataInformation.Timeline().LoadTimeline(MediaFile)
            Console.WriteLine("Lyrics at " & Args(2) & ": " & DataInformation.Timeline.FindTimelineTimeAndShow(Args(2)))
        End If
    End Sub
End Module
