''' <summary>
''' A modal pick-list dialog: OK, Cancel or a double-click on a selected item closes it with the
''' matching DialogResult. Callers fill TagLst with one description per list item, in list order,
''' and the selected item's description appears in DesTxt. When shown, a multi-extended list starts
''' with every item selected; otherwise the select-all and select-none buttons are disabled. IsInit
''' stays True until Shown ends, so descriptions are not displayed while the initial selection is
''' made.
''' </summary>
Public Class GenSelectCls
    Private IsInit As Boolean = True
    ''' <summary>
    ''' Filled by the caller before showing the dialog.
    ''' </summary>
    Friend TagLst As List(Of String) = New List(Of String)

    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click
        DialogResult = DialogResult.OK : Close()
    End Sub

    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        DialogResult = DialogResult.Cancel : Close()
    End Sub

    Private Sub LstBox_DoubleClick(sender As Object, e As EventArgs) Handles LstBox.DoubleClick
        ' Double-clicking empty space does not accept.
        If LstBox.SelectedItems.Count > 0 Then DialogResult = DialogResult.OK : Close()
    End Sub

    Private Sub LstBox_SelectedIndexChanged(sender As Object, e As EventArgs) Handles LstBox.SelectedIndexChanged
        ' Descriptions show only after loading, for a single selection, and when every item has
        ' one; TagLst index matches list index.
        If Not IsInit AndAlso LstBox.SelectedItems.Count = 1 AndAlso TagLst.Count >= LstBox.Items.Count Then
            DesTxt.Text = TagLst.Item(LstBox.SelectedIndex)
        End If
    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub

    Private Sub MainForm_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        If LstBox.SelectionMode = SelectionMode.MultiExtended Then
            SelAll.PerformClick()
        Else
            SelNon.Enabled = False : SelAll.Enabled = False
        End If
        IsInit = False : DesTxt.Text = "" : DoEvents()
    End Sub

    Private Sub SelAll_Click(sender As Object, e As EventArgs) Handles SelAll.Click
        ' Selecting several items leaves the count above one, so DesTxt is not updated.
        LstBox.Focus() : For i As Integer = 0 To LstBox.Items.Count - 1 : LstBox.SetSelected(i, True) : Next
    End Sub

    Private Sub SelNon_Click(sender As Object, e As EventArgs) Handles SelNon.Click
        LstBox.Focus() : For i As Integer = 0 To LstBox.Items.Count - 1 : LstBox.SetSelected(i, False) : Next
    End Sub

End Class
