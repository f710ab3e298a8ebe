' Stand-in for Microsoft.WindowsAPICodePack.Shell.ShellLibrary: a Windows library is a
' "<name>.library-ms" XML file in the user's Libraries folder, listing its folders, which of them
' is the default save folder, and whether the library is pinned to the navigation pane. The
' shell's manage-library dialog is replaced by a plain form listing the library's folders.
Imports System.IO
Imports System.Xml.Linq

Public Class ShellLibrary
    Private Shared ReadOnly Ns As XNamespace = "http://schemas.microsoft.com/windows/2009/library"
    Private ReadOnly FilePath As String
    Private ReadOnly IsReadOnly As Boolean
    Private ReadOnly Folders As New List(Of String)
    Private DefaultFolder As String = ""

    Public Property IsPinnedToNavigationPane As Boolean

    ''' <summary>
    ''' A new library, written by Close. Without overwrite, a library of that name must not exist.
    ''' </summary>
    Public Sub New(ByVal libraryName As String, ByVal overwrite As Boolean)
        FilePath = LibraryFile(libraryName)
        If Not overwrite AndAlso File.Exists(FilePath) Then Throw New IOException("The library " & libraryName & " already exists.")
    End Sub

    Private Sub New(ByVal libraryName As String, ByVal Document As XDocument, ByVal isReadOnly As Boolean)
        FilePath = LibraryFile(libraryName)
        Me.IsReadOnly = isReadOnly
        IsPinnedToNavigationPane = CStr(Document.Root.Element(Ns + "isLibraryPinned")) = "true"
        For Each Location As XElement In Document.Root.Descendants(Ns + "searchConnectorDescription")
            Dim Url As String = Location.Element(Ns + "simpleLocation").Element(Ns + "url").Value
            Folders.Add(Url)
            If CStr(Location.Element(Ns + "isDefaultSaveLocation")) = "true" Then DefaultFolder = Url
        Next
    End Sub

    Private Shared Function LibraryFile(ByVal libraryName As String) As String
        Return Path.Combine(KnownFolders.Libraries.Path, libraryName & ".library-ms")
    End Function

    ''' <summary>
    ''' Reads an existing library; a missing one throws.
    ''' </summary>
    Public Shared Function Load(ByVal libraryName As String, ByVal isReadOnly As Boolean) As ShellLibrary
        Return New ShellLibrary(libraryName, XDocument.Load(LibraryFile(libraryName)), isReadOnly)
    End Function

    ''' <summary>
    ''' The folder new files are saved to: the one marked so, else the first, else "".
    ''' </summary>
    Public ReadOnly Property DefaultSaveFolder As String
        Get
            If DefaultFolder <> "" OrElse Folders.Count = 0 Then Return DefaultFolder
            Return Folders(0)
        End Get
    End Property

    Public Function Contains(ByVal folderPath As String) As Boolean
        Return Folders.Contains(folderPath)
    End Function

    ''' <summary>
    ''' Adds a folder; like the shell, refuses one that does not exist or is already in.
    ''' </summary>
    Public Sub Add(ByVal folderPath As String)
        If Not Directory.Exists(folderPath) Then Throw New DirectoryNotFoundException("The folder " & folderPath & " does not exist.")
        If Contains(folderPath) Then Throw New ArgumentException("The folder " & folderPath & " is already in the library.")
        Folders.Add(folderPath)
    End Sub

    Public Function Remove(ByVal folderPath As String) As Boolean
        If folderPath = DefaultFolder Then DefaultFolder = ""
        Return Folders.Remove(folderPath)
    End Function

    ''' <summary>
    ''' Writes the library unless it was loaded read-only.
    ''' </summary>
    Public Sub Close()
        If IsReadOnly Then Return
        Dim Locations As New XElement(Ns + "searchConnectorDescriptionList",
            Folders.Select(Function(Folder) New XElement(Ns + "searchConnectorDescription",
                New XElement(Ns + "isDefaultSaveLocation", If(Folder = DefaultSaveFolder, "true", "false")),
                New XElement(Ns + "simpleLocation", New XElement(Ns + "url", Folder)))))
        Directory.CreateDirectory(Path.GetDirectoryName(FilePath))
        Call New XDocument(New XElement(Ns + "libraryDescription",
            New XElement(Ns + "isLibraryPinned", If(IsPinnedToNavigationPane, "true", "false")), Locations)).Save(FilePath)
    End Sub

    ''' <summary>
    ''' Shows the library's folders in a dialog titled title, over the window windowHandle.
    ''' </summary>
    Public Shared Function ShowManageLibraryUI(ByVal libraryName As String, ByVal windowHandle As IntPtr, ByVal title As String, ByVal instruction As String, ByVal allowAllLocations As Boolean) As DialogResult
        Dim Library As ShellLibrary = Load(libraryName, True)
        Using Dialog As New Form With {.Text = title, .Name = "ManageLibrary"}
            Dim Folders As New ListBox With {.Dock = DockStyle.Fill}
            Folders.Items.AddRange(Library.Folders.ToArray())
            Dialog.Controls.Add(Folders)
            Dialog.Controls.Add(New Label With {.Text = instruction, .Dock = DockStyle.Top})
            Dim Owner As NativeWindow = NativeWindow.FromHandle(windowHandle)
            Return If(Owner Is Nothing, Dialog.ShowDialog(), Dialog.ShowDialog(Owner))
        End Using
    End Function
End Class
