''' <summary>
''' Form code that lets the user pick two folders, with each button opening a folder browser that
''' starts from its own text box and writes the chosen path back there.
''' </summary>
Public Class CivOptions

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub SymSel_Click(sender As System.Object, e As System.EventArgs) Handles SymSel.Click

        Dim sfd As New FolderBrowserDialog
        sfd.Description = "Select Folder"
        sfd.ShowNewFolderButton = False
        ' The current text sets the starting folder only when IsValid accepts it; otherwise the
        ' dialog opens at its default location.
        If IsValid(SymFol.Text) Then sfd.SelectedPath = SymFol.Text
        Dim dlr As DialogResult = sfd.ShowDialog
        If dlr = DialogResult.OK Then SymFol.Text = sfd.SelectedPath

    End Sub

    Private Sub WebSel_Click(sender As System.Object, e As System.EventArgs) Handles WebSel.Click
        Dim sfd As New FolderBrowserDialog
        sfd.Description = "Select Folder"
        sfd.ShowNewFolderButton = False
        If IsValid(WebFol.Text) Then sfd.SelectedPath = WebFol.Text
        Dim dlr As DialogResult = sfd.ShowDialog
        ' Cancelling or closing the dialog leaves the text box unchanged.
        If dlr = DialogResult.OK Then WebFol.Text = sfd.SelectedPath

    End Sub

End Class
