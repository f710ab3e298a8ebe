Imports System.Windows.Forms
Imports Microsoft.WindowsAPICodePack.Shell
Imports ValraBex

''' <summary>
''' Usage: PRIBENIXSystem.Example.exe LibraryName Folder [Folder...]
''' Creates the library, adds the folders, prints its default save folder, removes the first
''' folder and deletes the library. The dialogs the jobs show are answered as a user would: the
''' name typed in, Yes to the question.
''' </summary>
Module Program
    Private LibraryName As String

    Sub Main(ByVal Args As String())
        LibraryName = Args(0)
        AddHandler Helper.Connection, Sub(Key, Kind, Text, Extra) Console.WriteLine(Kind.ToString & ": " & Text & " " & Extra)
        Dim User As New Timer With {.Interval = 100}
        AddHandler User.Tick, AddressOf AnswerDialog
        User.Start()

        Dim Libs As New PRIBENIXSystem.Libraries
        Dim LibraryPath As String = KnownFolders.Libraries.Path & "\" & LibraryName & ".library-ms"
        Libs.CreateLibrary()
        For Each Folder As String In Args.Skip(1)
            Helper.cFoldersCol.Add(Folder)
        Next
        Libs.AddFolder(LibraryPath)
        Console.WriteLine("Default save folder: " & Libs.GetDefaultSaveLocation(LibraryPath))
        Helper.cFoldersCol.Clear()
        Helper.cFoldersCol.Add(Args(1))
        Libs.DeleteFolderFromLibrary(LibraryPath)
        Libs.DeleteLibrary(New ShellFileInfo With {.Path = LibraryPath})
    End Sub

    Private Sub AnswerDialog(ByVal Sender As Object, ByVal E As EventArgs)
        For Each Dialog As Form In Application.OpenForms.Cast(Of Form).Where(Function(F) F.Modal).ToArray()
            Dim Boxes As TextBox() = Dialog.Controls.OfType(Of TextBox).ToArray()
            Array.ForEach(Boxes, Sub(Box) Box.Text = LibraryName)
            Dialog.DialogResult = If(Boxes.Length > 0, DialogResult.OK, DialogResult.Yes)
        Next
    End Sub
End Module
