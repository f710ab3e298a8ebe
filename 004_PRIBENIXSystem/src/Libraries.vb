' Manages Windows shell libraries through the Windows API Code Pack. It reads a library's default
' save folder, adds or removes the folders held in cFoldersCol, creates and deletes libraries, and
' opens the shell's manage dialog. Each method that takes a path first turns it into a bare
' library name with GetLibName. The Boolean methods use their own return variable as a failure
' flag: Catch sets it True, Finally reports success only while it is still False, and the method
' returns its negation.
Option Compare Text

Imports Microsoft.WindowsAPICodePack.Shell
Imports System.IO
Imports ValraBex
Imports ValraBex.Helper

Public Class Libraries

    ''' <summary>
    ''' Get default save location
    ''' </summary>
    ''' <param name="vLibraryPath">Library to retrieve from</param>
    ''' <returns>Default save folder of library</returns>
    Public Function GetDefaultSaveLocation(vLibraryPath As String) As String
        ' If loading fails, libConfig stays Nothing and the later lines are skipped by Resume
        ' Next, so the function returns Nothing instead of raising.
        On Error Resume Next
        Dim libConfig As ShellLibrary
        Dim libName As String
        Dim SaveLocation As String

        libName = GetLibName(vLibraryPath)
        libConfig = ShellLibrary.Load(libName, False)
        SaveLocation = libConfig.DefaultSaveFolder
        libConfig.Close()

        GetDefaultSaveLocation = SaveLocation

    End Function

    ''' <summary>
    ''' Add folders to a library
    ''' </summary>
    ''' <param name="vLibraryPath">Library to add folders to</param>
    ''' <returns>Success</returns>
    Public Function AddFolder(vLibraryPath As String) As Boolean
        Dim CurrentFolder As String = ""
        Dim [lib] As ShellLibrary
        Dim libName As String
        Dim i As Integer

        Try
            libName = GetLibName(vLibraryPath)
            [lib] = ShellLibrary.Load(libName, False)
            ' The loop runs from 1 to Count, so the collection is indexed from one; an empty
            ' collection runs no iteration and the method still reports success.
            For i = 1 To cFoldersCol.Count
                CurrentFolder = cFoldersCol.Item(i)
                ' Folders already in the library are skipped so that none is added twice.
                If [lib].Contains(CurrentFolder) Then
                    Continue For
                End If
                [lib].Add(CurrentFolder)
            Next
            [lib].Close()
        Catch ex As Exception
            AddFolder = True
            ' The library loaded before the failure is closed too.
            If [lib] IsNot Nothing Then [lib].Close()
            RaiseMyEvent(Messkeys.Error_, ConnectionTypes.MsgBoxError, Messkeys.Error_.SI(74), ex.Message)
        Finally
            ' On success the info message carries CurrentFolder, which is the last folder
            ' processed, or an empty string when the collection was empty.
            If AddFolder = False Then RaiseMyEvent(Messkeys.Error_, ConnectionTypes.Info, Messkeys.Error_.SI(71), CurrentFolder)
        End Try
        Return Not AddFolder
    End Function

    ''' <summary>
    ''' Delete folder from library (not from HDD)
    ''' </summary>
    ''' <param name="vLibraryPath">Library to remove folders from</param>
    ''' <returns>Success</returns>
    Public Function DeleteFolderFromLibrary(vLibraryPath As String) As Boolean
        Dim CurrentFolder As String = ""
        Dim [lib] As ShellLibrary
        Dim libName As String
        Dim i As Integer

        Try
            ' The message is raised before the library is loaded, so it appears even when loading
            ' then fails.
            RaiseMyEvent(Messkeys.Error_, ConnectionTypes.MsgBoxError, Messkeys.Warning_Data_Collection.SI(89))
            libName = GetLibName(vLibraryPath)
            [lib] = ShellLibrary.Load(libName, False)
            For i = 1 To cFoldersCol.Count
                CurrentFolder = cFoldersCol.Item(i)
                [lib].Remove(CurrentFolder)
            Next
            [lib].Close()
        Catch ex As Exception
            DeleteFolderFromLibrary = True
            If [lib] IsNot Nothing Then [lib].Close()
            ' CurrentFolder still holds the folder being removed when the exception occurred, so
            ' the error names that folder.
            RaiseMyEvent(Messkeys.Error_, ConnectionTypes.Error_, Messkeys.Warning_Data_Collection.SI(3) & " - " & Path.GetFileName(CurrentFolder), ex.Message)
        Finally
            If DeleteFolderFromLibrary = False Then RaiseMyEvent(Messkeys.Error_, ConnectionTypes.Info, Messkeys.General.SI(134))
        End Try
        Return Not DeleteFolderFromLibrary

    End Function

    ''' <summary>
    ''' Checks if a path is a library
    ''' </summary>
    ''' <param name="vPath">Path to check</param>
    ''' <returns>True when path is a library</returns>
    Public Shared Function IsLibraryPath(vPath As String) As Boolean
        ' A Nothing path raises on StartsWith, which Resume Next skips, leaving the default result
        ' False.
        On Error Resume Next
        Dim LibraryPath As String = KnownFolders.Libraries.Path

        ' For example, the Libraries folder path followed by "\Music.library-ms" starts with
        ' LibraryPath and yields True; StartsWith is a .NET method, so Option Compare Text does
        ' not make this test case-insensitive.
        If vPath.StartsWith(LibraryPath) Then IsLibraryPath = True : Exit Function

    End Function

    ''' <summary>
    ''' Create a new library
    ''' </summary>
    ''' <returns>Success</returns>
    Public Function CreateLibrary() As Boolean
        Dim Name As String = ""
        Dim [lib] As ShellLibrary

        SetInputDialog(SoftName, Messkeys.Warning_Data_Collection.SI(168))
        ' When the dialog is cancelled, the function exits with its default False and raises no
        ' message.
        If InputDialogSet.Accepted = True Then
            Name = InputDialogSet.UserAnswer
        Else
            Exit Function
        End If

        Try
            [lib] = New ShellLibrary(Name, False)
            ' The new library is pinned to the navigation pane before Close writes it out.
            [lib].IsPinnedToNavigationPane = True
            [lib].Close()
        Catch ex As Exception
            CreateLibrary = True
            RaiseMyEvent(Messkeys.Error_, ConnectionTypes.Error_, Messkeys.General.SI(11), ex.Message)
        Finally
            If CreateLibrary = False Then RaiseMyEvent(Messkeys.Error_, ConnectionTypes.Info, Messkeys.Warning_Data_Collection.SI(166), Name)
        End Try
        Return Not CreateLibrary
    End Function

    ''' <summary>
    ''' Deletes a library
    ''' </summary>
    ''' <param name="SelectedLib">Library to be removed</param>
    ''' <returns>Success</returns>
    Public Function DeleteLibrary(SelectedLib As ShellFileInfo) As Boolean
        Dim LibName As String = GetLibName(SelectedLib.Path)
        Dim LibPath As String
        ' Under Option Compare Text, Select Case matches these names regardless of case, so
        ' "music" also gets the extra built-in-library warning.
        Select Case LibName
            Case "Music", "Audio", "Video", "Documents", "Pictures"
                If Message(
                        Messkeys.Warning_Data_Collection,
                        170,
                        169,
                        LibName, MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2) = MsgBoxResult.No Then Return False
            Case Else
                If Message(
                        Messkeys.Warning_Data_Collection,
                        169,
                        LibName, 0, MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2) = MsgBoxResult.No Then Return False
        End Select

        Try
            ' GetLibName stripped the extension, so the file name is rebuilt as name plus
            ' ".library-ms" inside the Libraries known folder.
            LibPath = IO.Path.Combine(KnownFolders.Libraries.Path, LibName & ".library-ms")
            File.Delete(LibPath)
        Catch ex As Exception
            DeleteLibrary = True
            RaiseMyEvent(Messkeys.Error_, ConnectionTypes.Error_, Messkeys.General.SI(11), ex.Message)
        Finally
            If DeleteLibrary = False Then RaiseMyEvent(Messkeys.Error_, ConnectionTypes.Info, Messkeys.Warning_Data_Collection.SI(167), LibName)
        End Try
        Return Not DeleteLibrary

    End Function

    ''' <summary>
    ''' Shows library management dialog
    ''' </summary>
    ''' <param name="vPath">Path of library</param>
    Public Sub ShowUI(vPath As String)
        On Error Resume Next
        Dim LibName As String

        LibName = GetLibName(vPath)
        ' The library name doubles as the dialog title, the instruction text is empty, and the
        ' final True allows locations of every kind to be added.
        ShellLibrary.ShowManageLibraryUI(LibName, ProcessorHwnd, LibName, "", True)

    End Sub

    ''' <summary>
    ''' Get library name from path
    ''' </summary>
    ''' <param name="vPath">Path to library (standard path)</param>
    ''' <returns>Library name</returns>
    Private Function GetLibName(vPath As String) As String
        On Error Resume Next
        Dim LibName As String

        ' For example, "<Libraries>\Music.library-ms" becomes "library-ms\Music.library-ms". The
        ' prepended prefix gives BetweenChars a fixed start marker, and the extension gives it the
        ' end marker.
        LibName = "library-ms" & vPath.Replace(KnownFolders.Libraries.Path, "")
        ' All backslashes are dropped, including any in a path that lies outside the Libraries
        ' folder and so was not shortened above.
        LibName = LibName.Replace("\", "")
        GetLibName = BetweenChars(LibName, "library-ms", ".library-ms")

    End Function
End Class
