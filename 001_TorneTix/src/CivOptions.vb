''' <summary>
''' Lets the user browse for two folders, writing each chosen path back into its own text box
''' (SymFol or WebFol) only when the dialog is confirmed.
''' </summary>
Public Class CivOptions
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub SymSel_Click(sender As Object, e As EventArgs) Handles SymSel.Click

        Dim fbd As New FolderBrowserDialog

        fbd.Description = "Select Folder"
        fbd.ShowNewFolderButton = False

        ' The current text seeds the dialog only when IsValid accepts it.
        If IsValid(SymFol.Text) Then fbd.SelectedPath = SymFol.Text

        If fbd.ShowDialog = DialogResult.OK Then
            SymFol.Text = fbd.SelectedPath
        End If
    End Sub

    Private Sub WebSel_Click(sender As Object, e As EventArgs) Handles WebSel.Click

        Dim fbd As New FolderBrowserDialog

        fbd.Description = "Select Folder"
        fbd.ShowNewFolderButton = False

        ' Same seeding rule as for SymFol.
        If IsValid(WebFol.Text) Then fbd.SelectedPath = WebFol.Text

        If fbd.ShowDialog = DialogResult.OK Then
            WebFol.Text = fbd.SelectedPath
        End If
    End Sub

End Class
