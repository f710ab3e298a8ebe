' Holds AU audio frequency and channel as integers, plus an input frequency kept as text.
Option Compare Text

Namespace Audio
Public Class AUH
    Public Properties As AUAudioProperties

    Structure AUAudioProperties
        Public Frequency As Integer
        Public Channel As Integer
        Public InputFrequency As String
    End Structure
End Class
End Namespace
