Imports System.Reflection

''' <summary>
''' Plays the user at the next modal dialog: types Text into its text boxes, if any, and closes it
''' with Result. Shown keeps what the dialog showed: its title, its message, its labels and its
''' list items.
''' </summary>
Friend Class DialogAnswer
    Implements IDisposable

    Private ReadOnly Clock As New Timer With {.Interval = 50}
    Private ReadOnly Result As DialogResult
    Private ReadOnly Text As String
    Public Shown As String

    Public Sub New(ByVal Result As DialogResult, Optional ByVal Text As String = "")
        Me.Result = Result
        Me.Text = Text
        AddHandler Clock.Tick, AddressOf Answer
        Clock.Start()
    End Sub

    Private Sub Answer(ByVal Sender As Object, ByVal E As EventArgs)
        Dim Dialog As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(F) F.Modal)
        If Dialog Is Nothing Then Return
        Clock.Stop()
        ' Mono's message box draws its message itself and keeps it in this field.
        Dim Message As FieldInfo = Dialog.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
        Shown = Dialog.Text & "|" & If(Message Is Nothing, "", Message.GetValue(Dialog)) &
            String.Concat(Dialog.Controls.OfType(Of Label).Select(Function(Label) Label.Text).Concat(
                Dialog.Controls.OfType(Of ListBox).SelectMany(Function(List) List.Items.Cast(Of String))).Select(Function(Item) "|" & Item))
        For Each Box As TextBox In Dialog.Controls.OfType(Of TextBox)()
            Box.Text = Text
        Next
        Dialog.DialogResult = Result
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Clock.Dispose()
    End Sub
End Class
