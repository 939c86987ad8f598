''' <summary>
''' Dialog whose Accept and Cancel buttons set the matching DialogResult before closing, so a caller
''' using ShowDialog can tell which was pressed.
''' </summary>
Public Class GenInputCls
    Dim IsInit As Boolean = True

    Private Sub Accept_Click(sender As System.Object, e As System.EventArgs) Handles Accept.Click

        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()

    End Sub

    Private Sub Cancel_Click(sender As System.Object, e As System.EventArgs) Handles Cancel.Click

        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()

    End Sub
    Private Sub MainForm_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        IsInit = False
        SupGenSystem.DoEvents()
    End Sub


End Class
