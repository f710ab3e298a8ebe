' Stand-in for Microsoft.WindowsAPICodePack.Shell.KnownFolders: the folders the shell knows by
' name, here only the user's Libraries folder (ApplicationData\Microsoft\Windows\Libraries).
Imports System.IO

Public Class KnownFolders
    Public Class KnownFolder
        Public ReadOnly Property Path As String

        Friend Sub New(ByVal FolderPath As String)
            Path = FolderPath
        End Sub
    End Class

    Public Shared ReadOnly Property Libraries As New KnownFolder(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Microsoft", "Windows", "Libraries"))
End Class
