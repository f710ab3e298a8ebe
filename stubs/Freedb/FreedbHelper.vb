' Stand-in for the Freedb client's FreedbHelper. The freedb server can't be had: queries and reads
' go to a local xmcd database laid out as freedb's own files are, one folder per category holding
' one file per disc id, in the folder named by the setting FREEDB_DATABASE (an environment
' variable). Answers carry the CDDB codes: 200 one match, 211 several, 202 none; 210 for a read,
' 401 when the entry is missing.
Imports System.IO

Public Class FreedbHelper
    Public Property UserName As String
    Public Property Hostname As String
    Public Property ClientName As String
    Public Property Version As String

    Private Shared ReadOnly Property Database As String
        Get
            Return Environment.GetEnvironmentVariable("FREEDB_DATABASE")
        End Get
    End Property

    ''' <summary>
    ''' Looks up the disc of a query "discid+count+offsets+length". One match lands in result,
    ''' several in results.
    ''' </summary>
    Public Function Query(ByVal querystring As String, ByRef result As QueryResult, ByRef results As QueryResultCollection) As String
        Dim DiscId As String = querystring.Split("+"c)(0)
        Dim Matches As New QueryResultCollection
        If Database <> "" AndAlso Directory.Exists(Database) Then
            For Each Category As String In Directory.GetDirectories(Database).OrderBy(Function(Folder) Folder, StringComparer.Ordinal)
                If File.Exists(Path.Combine(Category, DiscId)) Then
                    Dim Entry As New CDEntry(ReadLines(Path.Combine(Category, DiscId)))
                    Matches.Add(New QueryResult(Path.GetFileName(Category) & " " & DiscId & " " & Entry.Artist & " / " & Entry.Title))
                End If
            Next
        End If
        Select Case Matches.Count
            Case 0
                Return "202"
            Case 1
                result = Matches(0)
                Return "200"
            Case Else
                results.AddRange(Matches)
                Return "211"
        End Select
    End Function

    ''' <summary>
    ''' Reads the entry of a query result.
    ''' </summary>
    Public Function Read(ByVal queryResult As QueryResult, ByRef cdEntry As CDEntry) As String
        Dim EntryFile As String = Path.Combine(If(Database, ""), If(queryResult.Category, ""), If(queryResult.Discid, ""))
        If Database = "" OrElse Not File.Exists(EntryFile) Then Return "401"
        cdEntry = New CDEntry(ReadLines(EntryFile))
        Return "210"
    End Function

    Private Shared Function ReadLines(ByVal EntryFile As String) As StringCollection
        Dim Lines As New StringCollection
        Lines.AddRange(File.ReadAllLines(EntryFile))
        Return Lines
    End Function
End Class

''' <summary>
''' One match of a query: "category discid artist / title".
''' </summary>
Public Class QueryResult
    Public ReadOnly Property Category As String
    Public ReadOnly Property Discid As String

    Public Sub New(ByVal queryResultLine As String)
        Dim Fields As String() = queryResultLine.Split(New Char() {" "c}, 3)
        If Fields.Length >= 2 Then
            Category = Fields(0)
            Discid = Fields(1)
        End If
    End Sub
End Class

Public Class QueryResultCollection
    Inherits List(Of QueryResult)
End Class
