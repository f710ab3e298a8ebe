Imports System.Collections.Specialized
Imports System.IO

''' <summary>
''' Reads sections of INI files: "[Section]" lines, then "Key=Value" lines, ";" starting a
''' comment. Section and key names ignore case.
''' </summary>
Public Class Ini
    Private Shared CommonFile As String
    Private Shared CustomFile As String

    ''' <summary>
    ''' A file of the language folder, Lang\&lt;MyLang&gt; next to the program.
    ''' </summary>
    Friend Shared Function LangFile(ByVal FileName As String) As String
        Return Path.Combine(My.Application.Info.DirectoryPath, "Lang", Helper.MyLang, FileName)
    End Function

    Public Shared Sub InitCommon(ByVal FileName As String)
        CommonFile = LangFile(FileName)
    End Sub

    Public Shared Sub InitCustom(ByVal FilePath As String)
        CustomFile = FilePath
    End Sub

    ''' <summary>
    ''' The values of a section of the file InitCommon named, in file order.
    ''' </summary>
    Public Shared Function GetINISection(ByVal Section As String) As String()
        Return SectionValues(CommonFile, Section)
    End Function

    Public Shared Function GetINISectionCustom(ByVal Section As String) As String()
        Return SectionValues(CustomFile, Section)
    End Function

    Private Shared Function SectionValues(ByVal FilePath As String, ByVal Section As String) As String()
        Dim Pairs As NameValueCollection = ReadSection(FilePath, Section)
        Return Pairs.AllKeys.Select(Function(Key) Pairs(Key)).ToArray()
    End Function

    ''' <summary>
    ''' The keys and values of a section, in file order. A missing file throws.
    ''' </summary>
    Friend Shared Function ReadSection(ByVal FilePath As String, ByVal Section As String) As NameValueCollection
        Dim Pairs As New NameValueCollection
        Dim InSection As Boolean
        For Each Line As String In File.ReadAllLines(FilePath)
            Line = Line.Trim()
            If Line.StartsWith("[") AndAlso Line.EndsWith("]") Then
                InSection = String.Equals(Line.Substring(1, Line.Length - 2).Trim(), Section, StringComparison.OrdinalIgnoreCase)
            ElseIf InSection AndAlso Not Line.StartsWith(";") AndAlso Line.Contains("=") Then
                Dim Equal As Integer = Line.IndexOf("="c)
                Pairs(Line.Substring(0, Equal).Trim()) = Line.Substring(Equal + 1).Trim()
            End If
        Next
        Return Pairs
    End Function
End Class
