Imports System.IO

''' <summary>
''' The program's databases. They live in DataDir, which is also what "|DataDirectory|" in a
''' connection string stands for.
''' </summary>
Public Class DB
    Public Shared ReadOnly DataDir As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "Ixvonix Software Databases", "Home Multimedia Library")

    Shared Sub New()
        AppDomain.CurrentDomain.SetData("DataDirectory", DataDir)
    End Sub

    ''' <summary>
    ''' The condition "Column = 'Value'" for a WHERE clause, with the quotes in Value doubled.
    ''' </summary>
    Public Shared Function ValidSelectStatement(ByVal Column As String, ByVal Value As String) As String
        Return Column & " = '" & Value.Replace("'", "''") & "'"
    End Function
End Class
