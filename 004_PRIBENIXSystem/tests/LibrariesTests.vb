Imports Microsoft.WindowsAPICodePack.Shell

''' <summary>
''' Each test works on a library of its own name in the user's Libraries folder, and on two
''' folders of its own; library paths reach the jobs the way Windows gives them.
''' </summary>
Public Class LibrariesTests
    Implements IDisposable

    ''' <summary>
    ''' Test plus the first 8 of the 32 hex digits a GUID gives in N format; xUnit builds a new
    ''' instance for each test, so each test gets its own name.
    ''' </summary>
    Private ReadOnly Name As String = "Test" & Guid.NewGuid().ToString("N").Substring(0, 8)
    ''' <summary>
    ''' Created in the temp folder when the instance is built and removed in Dispose;
    ''' Directory.Delete without recursion needs them still empty then.
    ''' </summary>
    Private ReadOnly Folders As String() = {NewFolder(), NewFolder()}
    ''' <summary>
    ''' Each Connection event as "Kind: Text | Extra", in order; tests compare the whole list, so
    ''' any extra event fails them.
    ''' </summary>
    Private ReadOnly Events As New List(Of String)
    Private ReadOnly Libs As New Libraries

    Public Sub New()
        ' Connection and cFoldersCol are reached through the type, so they outlive each instance:
        ' the handler is removed in Dispose and the picks cleared here, or one test's events and
        ' folders would leak into the next.
        AddHandler ValraBex.Helper.Connection, AddressOf Record
        ValraBex.Helper.cFoldersCol.Clear()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveHandler ValraBex.Helper.Connection, AddressOf Record
        ' File.Delete does nothing for a missing file, so tests that never made the library, or
        ' deleted it, still clean up.
        File.Delete(LibraryFile)
        Array.ForEach(Folders, Sub(Folder) Directory.Delete(Folder))
    End Sub

    Private Sub Record(ByVal Key As ValraBex.Helper.Messkeys, ByVal Kind As ValraBex.Helper.ConnectionTypes, ByVal Text As String, ByVal Extra As String)
        Events.Add(Kind.ToString & ": " & Text & " | " & Extra)
    End Sub

    Private Shared Function NewFolder() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName
    End Function

    Private ReadOnly Property LibraryFile As String
        Get
            Return Path.Combine(KnownFolders.Libraries.Path, Name & ".library-ms")
        End Get
    End Property

    ''' <summary>
    ''' LibraryPath is what the jobs receive; LibraryFile is for the test's own file checks.
    ''' </summary>
    Private ReadOnly Property LibraryPath As String
        Get
            Return KnownFolders.Libraries.Path & "\" & Name & ".library-ms"
        End Get
    End Property

    Private Sub NewLibrary(ByVal ParamArray FolderPaths As String())
        ' True lets it replace a library of the same name.
        Dim Library As New ShellLibrary(Name, True)
        Array.ForEach(FolderPaths, AddressOf Library.Add)
        Library.Close()
    End Sub

    Private Sub PickFolders(ByVal ParamArray FolderPaths As String())
        ' The jobs take their folders from cFoldersCol, so this plays the user's folder choice.
        Array.ForEach(FolderPaths, Sub(Folder) ValraBex.Helper.cFoldersCol.Add(Folder))
    End Sub

    <Fact>
    Public Sub GetDefaultSaveLocation_OfALibrary()
        ' No library file yet, so no save location.
        Assert.Null(Libs.GetDefaultSaveLocation(LibraryPath))
        NewLibrary(Folders)
        ' The first folder added is expected as the default save location.
        Assert.Equal(Folders(0), Libs.GetDefaultSaveLocation(LibraryPath))
    End Sub

    <Fact>
    Public Sub AddFolder_AddsThePickedFoldersSkippingThoseIn()
        NewLibrary(Folders(0))
        PickFolders(Folders)
        Assert.True(Libs.AddFolder(LibraryPath))
        Dim Library As ShellLibrary = ShellLibrary.Load(Name, True)
        Assert.True(Library.Contains(Folders(0)) AndAlso Library.Contains(Folders(1)))
        ' Folders(0) was already in the library: only Folders(1) is reported, so skipping is
        ' silent.
        Assert.Equal({"Info: Folder added to the library: | " & Folders(1)}, Events)
    End Sub

    <Fact>
    Public Sub AddFolder_ReportsAFolderItCannotAdd()
        NewLibrary()
        ' Appending -missing names a folder that was never created.
        PickFolders(Folders(0) & "-missing")
        Assert.False(Libs.AddFolder(LibraryPath))
        ' Assert.Single fails unless exactly one event came, and returns it.
        Assert.StartsWith("MsgBoxError: The folder could not be added to the library. | The folder ", Assert.Single(Events))
    End Sub

    <Fact>
    Public Sub DeleteFolderFromLibrary_RemovesTheFoldersKeepingTheLibrary()
        NewLibrary(Folders)
        PickFolders(Folders(0))
        Assert.True(Libs.DeleteFolderFromLibrary(LibraryPath))
        Dim Library As ShellLibrary = ShellLibrary.Load(Name, True)
        Assert.False(Library.Contains(Folders(0)))
        Assert.True(Library.Contains(Folders(1)))
        ' The warning comes before the removal is reported; both carry an empty Extra.
        Assert.Equal({"MsgBoxError: The folders are removed from the library only; they stay on the disk. | ",
                      "Info: The folders were removed from the library. | "}, Events)
        ' A library that cannot be read ends in the error branch.
        File.Delete(LibraryFile)
        ' Events.Last, since the two events of the first call are still in the list.
        Assert.False(Libs.DeleteFolderFromLibrary(LibraryPath))
        Assert.StartsWith("Error_: The folder could not be removed from the library -  | ", Events.Last())
    End Sub

    <Fact>
    Public Sub IsLibraryPath_OnlyForPathsInTheLibrariesFolder()
        Assert.True(Libraries.IsLibraryPath(LibraryPath))
        Assert.False(Libraries.IsLibraryPath(Folders(0)))
    End Sub

    <Fact>
    Public Sub CreateLibrary_NamedInTheDialog_Pinned_OnceOnly()
        Using Cancel As New DialogAnswer(DialogResult.Cancel, Name)
            Assert.False(Libs.CreateLibrary())
        End Using
        Assert.False(File.Exists(LibraryFile))
        Assert.Empty(Events)

        Using Dialog As New DialogAnswer(DialogResult.OK, Name)
            Assert.True(Libs.CreateLibrary())
            Assert.Contains("Name of the new library:", Dialog.Shown)
        End Using
        Assert.True(ShellLibrary.Load(Name, True).IsPinnedToNavigationPane)
        Assert.Equal("Info: Library created: | " & Name, Events.Last())

        Using Again As New DialogAnswer(DialogResult.OK, Name)
            ' The name is now taken, so a second creation fails and reports an error.
            Assert.False(Libs.CreateLibrary())
        End Using
        Assert.StartsWith("Error_: The operation failed. | ", Events.Last())
    End Sub

    <Fact>
    Public Sub DeleteLibrary_AfterConfirmation()
        NewLibrary(Folders(0))
        Dim Selected As New ValraBex.ShellFileInfo With {.Path = LibraryPath}
        Using No As New DialogAnswer(DialogResult.No)
            Assert.False(Libs.DeleteLibrary(Selected))
            Assert.Contains("Delete the library " & Name, No.Shown)
            Assert.DoesNotContain("system's own", No.Shown)
        End Using
        Assert.True(File.Exists(LibraryFile))
        Using Yes As New DialogAnswer(DialogResult.Yes)
            Assert.True(Libs.DeleteLibrary(Selected))
        End Using
        Assert.False(File.Exists(LibraryFile))
        Assert.Equal({"Info: Library deleted: | " & Name}, Events)
    End Sub

    <Fact>
    Public Sub DeleteLibrary_WarnsFirstForABuiltInLibrary()
        Using No As New DialogAnswer(DialogResult.No)
            ' Music is answered No after its warning, so the built-in library is never touched.
            Assert.False(Libs.DeleteLibrary(New ValraBex.ShellFileInfo With {.Path = KnownFolders.Libraries.Path & "\Music.library-ms"}))
            Assert.Contains("This library is one of the system's own." & vbCrLf & "Delete the library Music", No.Shown)
        End Using
        Assert.Empty(Events)
    End Sub

    <Fact>
    Public Sub ShowUI_ListsTheLibrarysFolders()
        NewLibrary(Folders)
        Using Dialog As New DialogAnswer(DialogResult.OK)
            Libs.ShowUI(LibraryPath)
            ' Title Name, | and an empty message, then one empty label or list entry, then the two
            ' folders in the order added.
            Assert.Equal(Name & "|||" & Folders(0) & "|" & Folders(1), Dialog.Shown)
        End Using
    End Sub
End Class
