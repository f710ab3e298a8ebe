' Holds frequency, channel and mode values for AIFC, and frequency, channel and BPS values for
' AIFF, as separate integers.
Option Compare Text

Namespace Audio
Public Class AIF
    Public Properties As AIFAudioProperties

    Structure AIFAudioProperties
        Dim AIFC_Frequency As Integer
        Dim AIFC_Channel As Integer
        Dim AIFC_Mode As Integer

        Dim AIFF_Frequency As Integer
        Dim AIFF_Channel As Integer
        Dim AIFF_BPS As Integer
    End Structure
End Class
End Namespace
