<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GenInputCls
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Accept = New System.Windows.Forms.Button()
        Me.Cancel = New System.Windows.Forms.Button()
        Me.FrmLyo = New System.Windows.Forms.TableLayoutPanel()
        Me.TxtBox = New System.Windows.Forms.TextBox()
        Me.FloLyo = New System.Windows.Forms.FlowLayoutPanel()
        Me.DesLbl = New System.Windows.Forms.Label()
        Me.FrmLyo.SuspendLayout()
        Me.FloLyo.SuspendLayout()
        Me.SuspendLayout()
        '
        'Accept
        '
        Me.Accept.Location = New System.Drawing.Point(3, 3)
        Me.Accept.Margin = New System.Windows.Forms.Padding(3, 3, 3, 1)
        Me.Accept.Name = "Accept"
        Me.Accept.Size = New System.Drawing.Size(55, 24)
        Me.Accept.TabIndex = 1
        Me.Accept.Text = "OK"
        '
        'Cancel
        '
        Me.Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel.Location = New System.Drawing.Point(3, 29)
        Me.Cancel.Margin = New System.Windows.Forms.Padding(3, 1, 3, 3)
        Me.Cancel.Name = "Cancel"
        Me.Cancel.Size = New System.Drawing.Size(55, 24)
        Me.Cancel.TabIndex = 2
        Me.Cancel.Text = "Cancel"
        '
        'FrmLyo
        '
        Me.FrmLyo.ColumnCount = 2
        Me.FrmLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.FrmLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.FrmLyo.Controls.Add(Me.TxtBox, 0, 1)
        Me.FrmLyo.Controls.Add(Me.FloLyo, 1, 0)
        Me.FrmLyo.Controls.Add(Me.DesLbl, 0, 0)
        Me.FrmLyo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FrmLyo.Location = New System.Drawing.Point(3, 3)
        Me.FrmLyo.Name = "FrmLyo"
        Me.FrmLyo.RowCount = 2
        Me.FrmLyo.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.FrmLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.FrmLyo.Size = New System.Drawing.Size(457, 139)
        Me.FrmLyo.TabIndex = 2
        '
        'TxtBox
        '
        Me.TxtBox.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TxtBox.Location = New System.Drawing.Point(3, 116)
        Me.TxtBox.Name = "TxtBox"
        Me.TxtBox.Size = New System.Drawing.Size(384, 20)
        Me.TxtBox.TabIndex = 0
        '
        'FloLyo
        '
        Me.FloLyo.AutoSize = True
        Me.FloLyo.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.FloLyo.Controls.Add(Me.Accept)
        Me.FloLyo.Controls.Add(Me.Cancel)
        Me.FloLyo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FloLyo.Location = New System.Drawing.Point(393, 3)
        Me.FloLyo.Name = "FloLyo"
        Me.FrmLyo.SetRowSpan(Me.FloLyo, 2)
        Me.FloLyo.Size = New System.Drawing.Size(61, 133)
        Me.FloLyo.TabIndex = 100
        '
        'DesLbl
        '
        Me.DesLbl.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DesLbl.AutoSize = True
        Me.DesLbl.Location = New System.Drawing.Point(3, 3)
        Me.DesLbl.Margin = New System.Windows.Forms.Padding(3)
        Me.DesLbl.Name = "DesLbl"
        Me.DesLbl.Size = New System.Drawing.Size(384, 107)
        Me.DesLbl.TabIndex = 99
        Me.DesLbl.Text = "Description:"
        Me.DesLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'GenInputCls
        '
        Me.AcceptButton = Me.Accept
        Me.AutoSize = True
        Me.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.CancelButton = Me.Cancel
        Me.ClientSize = New System.Drawing.Size(463, 145)
        Me.Controls.Add(Me.FrmLyo)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(475, 175)
        Me.Name = "GenInputCls"
        Me.Padding = New System.Windows.Forms.Padding(3)
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Caption ..."
        Me.FrmLyo.ResumeLayout(False)
        Me.FrmLyo.PerformLayout()
        Me.FloLyo.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Accept As System.Windows.Forms.Button
    Friend WithEvents Cancel As System.Windows.Forms.Button
    Friend WithEvents FrmLyo As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents DesLbl As System.Windows.Forms.Label
    Friend WithEvents TxtBox As System.Windows.Forms.TextBox
    Friend WithEvents FloLyo As System.Windows.Forms.FlowLayoutPanel
    
End Class
