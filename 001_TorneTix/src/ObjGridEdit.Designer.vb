<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ObjGridEdit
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
        Me.FrmLyo = New System.Windows.Forms.TableLayoutPanel()
        Me.ButtonLayout = New System.Windows.Forms.TableLayoutPanel()
        Me.Cancel = New System.Windows.Forms.Button()
        Me.Accept = New System.Windows.Forms.Button()
        Me.ResFrm = New System.Windows.Forms.GroupBox()
        Me.WrkGrd = New System.Windows.Forms.DataGridView()
        Me.TooStr = New System.Windows.Forms.ToolStrip()
        Me.SelObj = New System.Windows.Forms.ToolStripButton()
        Me.TblNam = New System.Windows.Forms.ToolStripComboBox()
        Me.ActLbl = New System.Windows.Forms.ToolStripLabel()
        Me.ActLst = New System.Windows.Forms.ToolStripComboBox()
        Me.LabOne = New System.Windows.Forms.ToolStripLabel()
        Me.ValOne = New System.Windows.Forms.ToolStripTextBox()
        Me.LabTwo = New System.Windows.Forms.ToolStripLabel()
        Me.ValTwo = New System.Windows.Forms.ToolStripTextBox()
        Me.CmdBeg = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.ClpCpy = New System.Windows.Forms.ToolStripButton()
        Me.FilSav = New System.Windows.Forms.ToolStripButton()
        Me.Print = New System.Windows.Forms.ToolStripButton()
        Me.DrwTbl = New System.Windows.Forms.ToolStripButton()
        Me.ExpExl = New System.Windows.Forms.ToolStripButton()
        Me.ExpWrd = New System.Windows.Forms.ToolStripButton()
        Me.ShoHlp = New System.Windows.Forms.ToolStripButton()
        Me.FrmLyo.SuspendLayout()
        Me.ButtonLayout.SuspendLayout()
        Me.ResFrm.SuspendLayout()
        Me.TooStr.SuspendLayout()
        Me.SuspendLayout()
        '
        'FrmLyo
        '
        Me.FrmLyo.ColumnCount = 1
        Me.FrmLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.FrmLyo.Controls.Add(Me.ButtonLayout, 0, 1)
        Me.FrmLyo.Controls.Add(Me.ResFrm, 0, 0)
        Me.FrmLyo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FrmLyo.Location = New System.Drawing.Point(0, 0)
        Me.FrmLyo.Name = "FrmLyo"
        Me.FrmLyo.RowCount = 2
        Me.FrmLyo.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.FrmLyo.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 33.0!))
        Me.FrmLyo.Size = New System.Drawing.Size(794, 501)
        Me.FrmLyo.TabIndex = 2
        '
        'ButtonLayout
        '
        Me.ButtonLayout.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom), System.Windows.Forms.AnchorStyles)
        Me.ButtonLayout.ColumnCount = 2
        Me.ButtonLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.ButtonLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.ButtonLayout.Controls.Add(Me.Cancel, 1, 0)
        Me.ButtonLayout.Controls.Add(Me.Accept, 0, 0)
        Me.ButtonLayout.Location = New System.Drawing.Point(319, 471)
        Me.ButtonLayout.Name = "ButtonLayout"
        Me.ButtonLayout.RowCount = 1
        Me.ButtonLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.ButtonLayout.Size = New System.Drawing.Size(156, 27)
        Me.ButtonLayout.TabIndex = 7
        '
        'Cancel
        '
        Me.Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Cancel.Location = New System.Drawing.Point(81, 0)
        Me.Cancel.Margin = New System.Windows.Forms.Padding(3, 0, 3, 0)
        Me.Cancel.Name = "Cancel"
        Me.Cancel.Size = New System.Drawing.Size(72, 27)
        Me.Cancel.TabIndex = 1
        Me.Cancel.Text = "Cancel"
        Me.Cancel.UseVisualStyleBackColor = True
        '
        'Accept
        '
        Me.Accept.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Accept.Location = New System.Drawing.Point(3, 0)
        Me.Accept.Margin = New System.Windows.Forms.Padding(3, 0, 3, 0)
        Me.Accept.Name = "Accept"
        Me.Accept.Size = New System.Drawing.Size(72, 27)
        Me.Accept.TabIndex = 0
        Me.Accept.Text = "OK"
        Me.Accept.UseVisualStyleBackColor = True
        '
        'ResFrm
        '
        Me.ResFrm.Controls.Add(Me.WrkGrd)
        Me.ResFrm.Controls.Add(Me.TooStr)
        Me.ResFrm.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ResFrm.Location = New System.Drawing.Point(3, 3)
        Me.ResFrm.Name = "ResFrm"
        Me.ResFrm.Padding = New System.Windows.Forms.Padding(6)
        Me.ResFrm.Size = New System.Drawing.Size(788, 462)
        Me.ResFrm.TabIndex = 0
        Me.ResFrm.TabStop = False
        Me.ResFrm.Text = "Data"
        '
        'WrkGrd
        '
        Me.WrkGrd.AllowUserToAddRows = False
        Me.WrkGrd.AllowUserToDeleteRows = False
        Me.WrkGrd.AllowUserToResizeRows = False
        Me.WrkGrd.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.WrkGrd.Dock = System.Windows.Forms.DockStyle.Fill
        Me.WrkGrd.Location = New System.Drawing.Point(6, 45)
        Me.WrkGrd.Name = "WrkGrd"
        Me.WrkGrd.RowHeadersWidth = 26
        Me.WrkGrd.Size = New System.Drawing.Size(776, 411)
        Me.WrkGrd.TabIndex = 5
        '
        'TooStr
        '
        Me.TooStr.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.TooStr.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SelObj, Me.TblNam, Me.ActLbl, Me.ActLst, Me.LabOne, Me.ValOne, Me.LabTwo, Me.ValTwo, Me.CmdBeg, Me.ToolStripSeparator2, Me.ClpCpy, Me.FilSav, Me.Print, Me.DrwTbl, Me.ExpExl, Me.ExpWrd, Me.ShoHlp})
        Me.TooStr.Location = New System.Drawing.Point(6, 19)
        Me.TooStr.Name = "TooStr"
        Me.TooStr.Padding = New System.Windows.Forms.Padding(0, 0, 0, 3)
        Me.TooStr.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        Me.TooStr.Size = New System.Drawing.Size(776, 26)
        Me.TooStr.TabIndex = 3
        Me.TooStr.Text = "ToolStrip1"
        '
        'SelObj
        '
        Me.SelObj.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.SelObj.Image = My.Resources.Resources.PICKOB_DK
        Me.SelObj.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.SelObj.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.SelObj.Name = "SelObj"
        Me.SelObj.Size = New System.Drawing.Size(23, 20)
        Me.SelObj.Tag = "PICKOB"
        Me.SelObj.Text = "Select Objects"
        '
        'TblNam
        '
        Me.TblNam.AutoSize = False
        Me.TblNam.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.TblNam.Name = "TblNam"
        Me.TblNam.Size = New System.Drawing.Size(198, 23)
        Me.TblNam.Sorted = True
        '
        'ActLbl
        '
        Me.ActLbl.Name = "ActLbl"
        Me.ActLbl.Size = New System.Drawing.Size(45, 20)
        Me.ActLbl.Text = "Action:"
        '
        'ActLst
        '
        Me.ActLst.AutoSize = False
        Me.ActLst.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ActLst.Items.AddRange(New Object() {"Add Value", "Subtract Value", "Multiply Value", "Divide Value", "---------------", "Invert Value", "---------------", "Upper Case", "Lower Case", "Sentence Case", "Title Case", "Find/Replace", "Prefix/Suffix", "Set String", "---------------", "Select Range"})
        Me.ActLst.Name = "ActLst"
        Me.ActLst.Size = New System.Drawing.Size(100, 23)
        '
        'LabOne
        '
        Me.LabOne.Name = "LabOne"
        Me.LabOne.Size = New System.Drawing.Size(38, 20)
        Me.LabOne.Text = "Value:"
        '
        'ValOne
        '
        Me.ValOne.Name = "ValOne"
        Me.ValOne.Size = New System.Drawing.Size(66, 23)
        '
        'LabTwo
        '
        Me.LabTwo.Name = "LabTwo"
        Me.LabTwo.Size = New System.Drawing.Size(38, 20)
        Me.LabTwo.Text = "Value:"
        '
        'ValTwo
        '
        Me.ValTwo.Name = "ValTwo"
        Me.ValTwo.Size = New System.Drawing.Size(66, 23)
        '
        'CmdBeg
        '
        Me.CmdBeg.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.CmdBeg.Image = My.Resources.Resources.COG_DK
        Me.CmdBeg.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.CmdBeg.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.CmdBeg.Name = "CmdBeg"
        Me.CmdBeg.Size = New System.Drawing.Size(23, 20)
        Me.CmdBeg.Tag = "COG"
        Me.CmdBeg.Text = "Process Command"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(6, 23)
        '
        'ClpCpy
        '
        Me.ClpCpy.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ClpCpy.Image = My.Resources.Resources.COPY_DK
        Me.ClpCpy.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ClpCpy.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.ClpCpy.Name = "ClpCpy"
        Me.ClpCpy.Size = New System.Drawing.Size(23, 20)
        Me.ClpCpy.Tag = "COPY"
        Me.ClpCpy.Text = "Copy to Clipboard"
        '
        'FilSav
        '
        Me.FilSav.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.FilSav.Image = My.Resources.Resources.SAVE_DK
        Me.FilSav.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.FilSav.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.FilSav.Name = "FilSav"
        Me.FilSav.Size = New System.Drawing.Size(23, 20)
        Me.FilSav.Tag = "SAVE"
        Me.FilSav.Text = "Save"
        '
        'Print
        '
        Me.Print.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.Print.Image = My.Resources.Resources.PRINT_DK
        Me.Print.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.Print.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.Print.Name = "Print"
        Me.Print.Size = New System.Drawing.Size(23, 20)
        Me.Print.Tag = "PRINT"
        Me.Print.Text = "Print"
        '
        'DrwTbl
        '
        Me.DrwTbl.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.DrwTbl.Image = My.Resources.Resources.CAD_DK
        Me.DrwTbl.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.DrwTbl.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.DrwTbl.Name = "DrwTbl"
        Me.DrwTbl.Size = New System.Drawing.Size(23, 20)
        Me.DrwTbl.Tag = "CAD"
        Me.DrwTbl.Text = "Place as Table"
        '
        'ExpExl
        '
        Me.ExpExl.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ExpExl.Image = My.Resources.Resources.EXCEL_DK
        Me.ExpExl.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ExpExl.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.ExpExl.Name = "ExpExl"
        Me.ExpExl.Size = New System.Drawing.Size(23, 20)
        Me.ExpExl.Tag = "EXCEL"
        Me.ExpExl.Text = "Export To Excel"
        '
        'ExpWrd
        '
        Me.ExpWrd.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ExpWrd.Image = My.Resources.Resources.WORD_DK
        Me.ExpWrd.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ExpWrd.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.ExpWrd.Name = "ExpWrd"
        Me.ExpWrd.Size = New System.Drawing.Size(23, 20)
        Me.ExpWrd.Tag = "WORD"
        Me.ExpWrd.Text = "Export to Word"
        '
        'ShoHlp
        '
        Me.ShoHlp.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.ShoHlp.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ShoHlp.Image = My.Resources.Resources.HELP_DK
        Me.ShoHlp.ImageTransparentColor = System.Drawing.Color.Transparent
        Me.ShoHlp.Name = "ShoHlp"
        Me.ShoHlp.Size = New System.Drawing.Size(23, 20)
        Me.ShoHlp.Tag = "HELP"
        Me.ShoHlp.Text = "Show Help"
        '
        'ObjDataEdit
        '
        Me.ClientSize = New System.Drawing.Size(794, 501)
        Me.Controls.Add(Me.FrmLyo)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(400, 200)
        Me.Name = "ObjDataEdit"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Object Data Editor"
        Me.FrmLyo.ResumeLayout(False)
        Me.ButtonLayout.ResumeLayout(False)
        Me.ResFrm.ResumeLayout(False)
        Me.ResFrm.PerformLayout()
        Me.TooStr.ResumeLayout(False)
        Me.TooStr.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents FrmLyo As TableLayoutPanel
    Friend WithEvents ButtonLayout As TableLayoutPanel
    Friend WithEvents Cancel As Button
    Friend WithEvents Accept As Button
    Friend WithEvents ResFrm As GroupBox
    Friend WithEvents WrkGrd As DataGridView
    Friend WithEvents TooStr As ToolStrip
    Friend WithEvents SelObj As ToolStripButton
    Friend WithEvents TblNam As ToolStripComboBox
    Friend WithEvents ToolStripSeparator2 As ToolStripSeparator
    Friend WithEvents ClpCpy As ToolStripButton
    Friend WithEvents FilSav As ToolStripButton
    Friend WithEvents Print As ToolStripButton
    Friend WithEvents DrwTbl As ToolStripButton
    Friend WithEvents ExpExl As ToolStripButton
    Friend WithEvents ExpWrd As ToolStripButton
    Friend WithEvents ActLbl As ToolStripLabel
    Friend WithEvents ActLst As ToolStripComboBox
    Friend WithEvents LabOne As ToolStripLabel
    Friend WithEvents ValOne As ToolStripTextBox
    Friend WithEvents LabTwo As ToolStripLabel
    Friend WithEvents ValTwo As ToolStripTextBox
    Friend WithEvents CmdBeg As ToolStripButton
    Friend WithEvents ShoHlp As ToolStripButton
End Class
