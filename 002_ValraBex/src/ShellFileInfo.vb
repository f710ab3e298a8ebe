''' <summary>
''' A file or folder of the shell, as the program's browser hands it on.
''' </summary>
Public Class ShellFileInfo
    Public Property Path As String
End Class
