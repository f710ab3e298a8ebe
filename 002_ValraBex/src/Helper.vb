Option Compare Text

Imports System.Runtime.CompilerServices

''' <summary>
''' State and messages shared by every part of the program: the main window, the language, the
''' form focus names, the event the program listens to, and the message and input dialogs.
''' </summary>
Public Class Helper

    ''' <summary>
    ''' Alone (0) is the value of an unlisted form name and of a player with no form in focus.
    ''' </summary>
    Public Enum MyFormsFocuses
        Alone
        Processor
        ReplaceSearch
        VisualAnalyser
        MathAnalyser
        BuyTicketsOnline
        DrawManager
        CheckGameHits
        GamesDatabases
        StatisticsFinancial
        LottoNotepad
        NumbersReports
        FileViewer
        Cryptography
        DrivesInfo
        PicturesConventer
        FolderInformation
        MacrosEditor
        StartManager
        Synchronizer
        FTPClient
        FTPSites
        GeneralOptions
        LinkValidator
        CDDVDWriter
        MainPictureView
        TextEditor
        FileSearcher
        LinkEditor
        DictionariesManager
        ArchiverOptions
        Renamer
        CopyMoveTo
        WindowsExplorer
        WindowsManager
        DailyScheduler
        PlaylistManager
        PlaybackScheduler
        Bookmarks
        MediaPlayer
        VideoPlayer
        StatisticsPlayback
        WeeklyScheduler
        FullScreen
        SmallPlayer
        DirectCreator
        Cddb
        RadioStation
        LyricsEditor
        AudioEditor
        CDGrabber
        Recorder
        VisualEditor
        Predictions
        Tagger
        CDCataloger
        PhotoAlbums
        PlaylistDatabase
        MediaLibrary
        MediaScanner
        MathSystemsEditor
        CreateTickets
        ManageMyTickets
        MathematicalSystems
        SystemPerformance
        GetDrawingsOnline
        HistorySearch
        LicenseStatus
        PlaylistConventer
        EasyPlaylistEditor
        PlaylistConverterWizard
        PlaylistDatabaseWizard
        PlaylisterWizard
    End Enum

    ''' <summary>
    ''' How the program shows a message raised through RaiseMyEvent.
    ''' </summary>
    Public Enum ConnectionTypes
        Info
        Error_
        MsgBoxError
    End Enum

    ''' <summary>
    ''' The message groups of the language file Messages.dat: each is a section whose keys are the
    ''' message numbers that SI reads.
    ''' </summary>
    Public Enum Messkeys
        Error_
        Warning_Data_Collection
        General
    End Enum

    Public Structure InputDialogResult
        Public Accepted As Boolean
        Public UserAnswer As String
    End Structure

    ''' <summary>
    ''' The main window, set by the program when it starts.
    ''' </summary>
    Public Shared ProcessorHwnd As IntPtr
    ''' <summary>
    ''' The folder under Lang\ next to the program that holds the language files.
    ''' </summary>
    Public Shared MyLang As String = "en"
    Public Shared SoftName As String = My.Application.Info.ProductName
    ''' <summary>
    ''' The folders the user picked, 1-based.
    ''' </summary>
    Public Shared cFoldersCol As New Collection
    Public Shared InputDialogSet As InputDialogResult

    Public Delegate Sub MyEventHandler(ByVal Key As Messkeys, ByVal Kind As ConnectionTypes, ByVal Text As String, ByVal Extra As String)
    ''' <summary>
    ''' The program handles this event and shows the message the way Kind asks.
    ''' </summary>
    Public Shared Event Connection As MyEventHandler

    Public Shared Sub RaiseMyEvent(ByVal Key As Messkeys, ByVal Kind As ConnectionTypes, ByVal Text As String, Optional ByVal Extra As String = "")
        RaiseEvent Connection(Key, Kind, Text, Extra)
    End Sub

    ''' <summary>
    ''' Shows message MessageID of the group and returns the user's answer. Each further part is
    ''' either text, added after the message, or another message number (0 for none), added on a
    ''' line of its own.
    ''' </summary>
    Public Shared Function Message(ByVal Key As Messkeys, ByVal MessageID As Integer, ByVal Part2 As Object, ByVal Part3 As Object, ByVal Style As MsgBoxStyle) As MsgBoxResult
        Dim Text As String = Key.SI(MessageID)
        For Each Part As Object In {Part2, Part3}
            If TypeOf Part Is String Then
                Text &= " " & Part
            ElseIf CInt(Part) > 0 Then
                Text &= vbCrLf & Key.SI(Part)
            End If
        Next
        Return MsgBox(Text, Style, SoftName)
    End Function

    ''' <summary>
    ''' Asks the user for a line of text. An empty answer or Cancel leaves Accepted False.
    ''' </summary>
    Public Shared Sub SetInputDialog(ByVal Title As String, ByVal Prompt As String)
        InputDialogSet.UserAnswer = InputBox(Prompt, Title)
        InputDialogSet.Accepted = InputDialogSet.UserAnswer <> ""
    End Sub

    ''' <summary>
    ''' The text between the first StartMarker and the EndMarker after it, "" when either is
    ''' missing.
    ''' </summary>
    Public Shared Function BetweenChars(ByVal Text As String, ByVal StartMarker As String, ByVal EndMarker As String) As String
        Dim Included As String = DataRoutines.BetweenCharsIncluded(Text, StartMarker, EndMarker)
        If Included = "" Then Return ""
        Return Included.Substring(StartMarker.Length, Included.Length - StartMarker.Length - EndMarker.Length)
    End Function
End Class

<HideModuleName()>
Public Module MesskeysExtensions
    ''' <summary>
    ''' Message Number of the group, read from the language file Messages.dat.
    ''' </summary>
    <Extension()>
    Public Function SI(ByVal Group As Helper.Messkeys, ByVal Number As Integer) As String
        Return Ini.ReadSection(Ini.LangFile("Messages.dat"), Group.ToString)(CStr(Number))
    End Function
End Module
