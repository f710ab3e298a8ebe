Imports System.Windows.Forms

''' <summary>
''' Usage: ValraBex.Example.exe captions.ini Section Position
''' Opens a form, restores and saves its placement, makes it full screen, and prints the caption
''' at Position of the file's Section and the language file's own title caption.
''' </summary>
Module Program
    Sub Main(ByVal Args As String())
        Dim GenForm As New Form With {.Name = "GenOptions", .Text = "Example"}
        GenForm.Show()
        Reg.SetValue(True, "Options\WindowsModes", "WindowsPosition", "True", Microsoft.Win32.RegistryValueKind.String)
        Console.WriteLine("Restored: " & SoftInterface.WinSetIn(GenForm, True).ToString & " " & GenForm.Bounds.ToString)
        GenForm.Left += 10
        SoftInterface.WinSetOut(GenForm, True)
        Console.WriteLine("Saved: " & GenForm.Bounds.ToString)
        Application.DoEvents()
        SoftInterface.WinFull(GenForm)
        For Wait As Integer = 1 To 20
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Next
        Console.WriteLine("Full screen: " & GenForm.Bounds.ToString)
        Console.WriteLine(SoftInterface.GetCaption("Example", "Title", "(no language file)"))
        SoftInterface.PreprocessCustom(Args(0), Args(1))
        Console.WriteLine(SoftInterface.GetCaption(Args(1), Args(2), "(no such caption)"))
        GenForm.Close()
    End Sub
End Module
