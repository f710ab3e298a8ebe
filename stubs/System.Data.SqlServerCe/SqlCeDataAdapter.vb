' Stand-in for SQL Server Compact's SqlCeDataAdapter, handing on to SQLite (Mono.Data.Sqlite): the
' ".sdf" file a connection string names is a SQLite database. "|DataDirectory|" is the
' AppDomain's DataDirectory, backslashes in the path are taken as slashes, and a missing file
' fails as SQL Server Compact's does instead of being created.
Imports System.Data.Common
Imports Mono.Data.Sqlite

Public Class SqlCeDataAdapter
    Inherits DbDataAdapter

    Public Sub New(ByVal selectCommandText As String, ByVal selectConnectionString As String)
        SelectCommand = New SqliteCommand(selectCommandText, New SqliteConnection(SqliteConnectionString(selectConnectionString)))
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then SelectCommand.Connection.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    Private Shared Function SqliteConnectionString(ByVal SqlCeConnectionString As String) As String
        Dim Given As New DbConnectionStringBuilder With {.ConnectionString = SqlCeConnectionString}
        Dim DataSource As String = CStr(Given("Data Source")).Replace("|DataDirectory|", CStr(AppDomain.CurrentDomain.GetData("DataDirectory")) & "\").Replace("\", "/")
        Return New DbConnectionStringBuilder From {{"Data Source", DataSource}, {"FailIfMissing", "True"}}.ConnectionString
    End Function
End Class
