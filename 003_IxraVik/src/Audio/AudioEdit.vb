' Declares only a progress event, whose ByRef pCancel lets a handler pass a Boolean back.
Option Compare Text

Namespace Audio
Public Class AudioEdit
    Public Event Progres(ByVal pFile As Integer, ByVal pTotal As Integer, ByRef pCancel As Boolean)

End Class
End Namespace
