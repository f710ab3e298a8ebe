Imports Microsoft.Win32

''' <summary>
''' The program's settings, under HKEY_CURRENT_USER\Software\&lt;SoftName&gt;. Each call reports
''' through its ByRef flag: a call that finds nothing or fails sets it to False and leaves it
''' untouched otherwise, so callers set it to True before every call.
''' </summary>
Public Class Reg
    Public Enum ERegRoot
        eRegRoot_HKeyCurrentUser
    End Enum

    Private Shared Function OpenKey(ByVal Key As String, ByVal Writable As Boolean) As RegistryKey
        Dim KeyPath As String = "Software\" & Helper.SoftName & "\" & Key
        If Writable Then Return Registry.CurrentUser.CreateSubKey(KeyPath)
        Return Registry.CurrentUser.OpenSubKey(KeyPath)
    End Function

    ''' <summary>
    ''' The stored value, or DefaultValue when the key or the value is missing.
    ''' </summary>
    Public Shared Function GetValue(ByRef Succeeded As Boolean, ByVal Key As String, ByVal Name As String, ByVal DefaultValue As Object) As Object
        Try
            Using RegKey As RegistryKey = OpenKey(Key, False)
                Dim Value As Object = If(RegKey Is Nothing, Nothing, RegKey.GetValue(Name))
                If Value IsNot Nothing Then Return Value
            End Using
        Catch
        End Try
        Succeeded = False
        Return DefaultValue
    End Function

    Public Shared Function KeyExists(ByRef Succeeded As Boolean, ByVal Key As String, ByVal Root As ERegRoot) As Boolean
        Try
            Using RegKey As RegistryKey = OpenKey(Key, False)
                If RegKey IsNot Nothing Then Return True
            End Using
        Catch
        End Try
        Succeeded = False
        Return False
    End Function

    ''' <summary>
    ''' Writes the value, creating the key when it is missing.
    ''' </summary>
    Public Shared Sub SetValue(ByRef Succeeded As Boolean, ByVal Key As String, ByVal Name As String, ByVal Value As Object, ByVal Kind As RegistryValueKind)
        Try
            Using RegKey As RegistryKey = OpenKey(Key, True)
                RegKey.SetValue(Name, Value, Kind)
            End Using
        Catch
            Succeeded = False
        End Try
    End Sub
End Class
