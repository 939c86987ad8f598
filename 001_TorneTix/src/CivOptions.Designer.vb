<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CivOptions
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.components = New System.ComponentModel.Container()
        Me.SetFrm = New System.Windows.Forms.GroupBox()
        Me.SetLyo = New System.Windows.Forms.TableLayoutPanel()
        Me.UseNam = New System.Windows.Forms.CheckBox()
        Me.UseAzi = New System.Windows.Forms.CheckBox()
        Me.DynUpd = New System.Windows.Forms.CheckBox()
        Me.PlnLtp = New System.Windows.Forms.CheckBox()
        Me.TooTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.FrmLyo = New System.Windows.Forms.TableLayoutPanel()
        Me.OthFrm = New System.Windows.Forms.GroupBox()
        Me.OthLyo = New System.Windows.Forms.TableLayoutPanel()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.DecTol = New System.Windows.Forms.NumericUpDown()
        Me.FolFrm = New System.Windows.Forms.GroupBox()
        Me.FolLyo = New System.Windows.Forms.TableLayoutPanel()
        Me.LblWeb = New System.Windows.Forms.Label()
        Me.LblSym = New System.Windows.Forms.Label()
        Me.SymFol = New System.Windows.Forms.TextBox()
        Me.SymSel = New System.Windows.Forms.Button()
        Me.WebFol = New System.Windows.Forms.TextBox()
        Me.WebSel = New System.Windows.Forms.Button()
        Me.AliFrm = New System.Windows.Forms.GroupBox()
        Me.AliLyo = New System.Windows.Forms.TableLayoutPanel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.StaTxt = New System.Windows.Forms.TextBox()
        Me.OfsTxt = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.FmtTxt = New System.Windows.Forms.TextBox()
        Me.MidLab = New System.Windows.Forms.Label()
        Me.MidOrd = New System.Windows.Forms.NumericUpDown()
        Me.SetFrm.SuspendLayout()
        Me.SetLyo.SuspendLayout()
        Me.FrmLyo.SuspendLayout()
        Me.OthFrm.SuspendLayout()
        Me.OthLyo.SuspendLayout()
        CType(Me.DecTol, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.FolFrm.SuspendLayout()
        Me.FolLyo.SuspendLayout()
        Me.AliFrm.SuspendLayout()
        Me.AliLyo.SuspendLayout()
        CType(Me.MidOrd, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'SetFrm
        '
        Me.SetFrm.AutoSize = True
        Me.SetFrm.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.SetFrm.Controls.Add(Me.SetLyo)
        Me.SetFrm.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SetFrm.Location = New System.Drawing.Point(3, 3)
        Me.SetFrm.Name = "SetFrm"
        Me.FrmLyo.SetRowSpan(Me.SetFrm, 2)
        Me.SetFrm.Size = New System.Drawing.Size(129, 220)
        Me.SetFrm.TabIndex = 0
        Me.SetFrm.TabStop = False
        Me.SetFrm.Text = "Settings"
        '
        'SetLyo
        '
        Me.SetLyo.AutoSize = True
        Me.SetLyo.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.SetLyo.ColumnCount = 1
        Me.SetLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.SetLyo.Controls.Add(Me.UseNam, 0, 3)
        Me.SetLyo.Controls.Add(Me.UseAzi, 0, 1)
        Me.SetLyo.Controls.Add(Me.DynUpd, 0, 0)
        Me.SetLyo.Controls.Add(Me.PlnLtp, 0, 2)
        Me.SetLyo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SetLyo.Location = New System.Drawing.Point(3, 16)
        Me.SetLyo.Name = "SetLyo"
        Me.SetLyo.RowCount = 4
        Me.SetLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.SetLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.SetLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.SetLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.SetLyo.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.SetLyo.Size = New System.Drawing.Size(123, 201)
        Me.SetLyo.TabIndex = 5
        '
        'UseNam
        '
        Me.UseNam.AutoSize = True
        Me.UseNam.Location = New System.Drawing.Point(3, 58)
        Me.UseNam.Margin = New System.Windows.Forms.Padding(3, 1, 3, 1)
        Me.UseNam.Name = "UseNam"
        Me.UseNam.Size = New System.Drawing.Size(108, 17)
        Me.UseNam.TabIndex = 3
        Me.UseNam.Text = "Use Point Names"
        Me.TooTip.SetToolTip(Me.UseNam, "If checked on point names will be used instead of point numbers.")
        Me.UseNam.UseVisualStyleBackColor = True
        '
        'UseAzi
        '
        Me.UseAzi.AutoSize = True
        Me.UseAzi.Location = New System.Drawing.Point(3, 20)
        Me.UseAzi.Margin = New System.Windows.Forms.Padding(3, 1, 3, 1)
        Me.UseAzi.Name = "UseAzi"
        Me.UseAzi.Size = New System.Drawing.Size(97, 17)
        Me.UseAzi.TabIndex = 1
        Me.UseAzi.Text = "North Azimuths"
        Me.TooTip.SetToolTip(Me.UseAzi, "If checked on reports show north azimiths instead of bearings.")
        Me.UseAzi.UseVisualStyleBackColor = True
        '
        'DynUpd
        '
        Me.DynUpd.AutoSize = True
        Me.DynUpd.Location = New System.Drawing.Point(3, 1)
        Me.DynUpd.Margin = New System.Windows.Forms.Padding(3, 1, 3, 1)
        Me.DynUpd.Name = "DynUpd"
        Me.DynUpd.Size = New System.Drawing.Size(110, 17)
        Me.DynUpd.TabIndex = 0
        Me.DynUpd.Text = "Dynamic Updates"
        Me.TooTip.SetToolTip(Me.DynUpd, "If checked on, updateable objects will change automatically.")
        Me.DynUpd.UseVisualStyleBackColor = True
        '
        'PlnLtp
        '
        Me.PlnLtp.AutoSize = True
        Me.PlnLtp.Location = New System.Drawing.Point(3, 39)
        Me.PlnLtp.Margin = New System.Windows.Forms.Padding(3, 1, 3, 1)
        Me.PlnLtp.Name = "PlnLtp"
        Me.PlnLtp.Size = New System.Drawing.Size(117, 17)
        Me.PlnLtp.TabIndex = 2
        Me.PlnLtp.Text = "Polyline3d Overrule"
        Me.TooTip.SetToolTip(Me.PlnLtp, "If checked will overrule built-in generation allowing 3dPolylines to display line" &
        "types")
        Me.PlnLtp.UseVisualStyleBackColor = True
        '
        'FrmLyo
        '
        Me.FrmLyo.ColumnCount = 2
        Me.FrmLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.FrmLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.FrmLyo.Controls.Add(Me.OthFrm, 1, 1)
        Me.FrmLyo.Controls.Add(Me.SetFrm, 0, 0)
        Me.FrmLyo.Controls.Add(Me.FolFrm, 0, 2)
        Me.FrmLyo.Controls.Add(Me.AliFrm, 1, 0)
        Me.FrmLyo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FrmLyo.Location = New System.Drawing.Point(0, 0)
        Me.FrmLyo.Name = "FrmLyo"
        Me.FrmLyo.RowCount = 3
        Me.FrmLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.FrmLyo.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.FrmLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.FrmLyo.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.FrmLyo.Size = New System.Drawing.Size(463, 301)
        Me.FrmLyo.TabIndex = 4
        '
        'OthFrm
        '
        Me.OthFrm.AutoSize = True
        Me.OthFrm.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.OthFrm.Controls.Add(Me.OthLyo)
        Me.OthFrm.Location = New System.Drawing.Point(138, 76)
        Me.OthFrm.Name = "OthFrm"
        Me.OthFrm.Size = New System.Drawing.Size(204, 71)
        Me.OthFrm.TabIndex = 2
        Me.OthFrm.TabStop = False
        Me.OthFrm.Text = "Other"
        '
        'OthLyo
        '
        Me.OthLyo.AutoSize = True
        Me.OthLyo.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.OthLyo.ColumnCount = 2
        Me.OthLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.OthLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.OthLyo.Controls.Add(Me.MidLab, 0, 0)
        Me.OthLyo.Controls.Add(Me.Label5, 0, 1)
        Me.OthLyo.Controls.Add(Me.DecTol, 1, 1)
        Me.OthLyo.Controls.Add(Me.MidOrd, 1, 0)
        Me.OthLyo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.OthLyo.Location = New System.Drawing.Point(3, 16)
        Me.OthLyo.Name = "OthLyo"
        Me.OthLyo.RowCount = 2
        Me.OthLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.OthLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.OthLyo.Size = New System.Drawing.Size(198, 52)
        Me.OthLyo.TabIndex = 1
        '
        'Label5
        '
        Me.Label5.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(1, 32)
        Me.Label5.Margin = New System.Windows.Forms.Padding(1, 0, 0, 0)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(131, 13)
        Me.Label5.TabIndex = 4
        Me.Label5.Text = "Points Decimal Tolerance:"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'DecTol
        '
        Me.DecTol.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DecTol.Location = New System.Drawing.Point(135, 29)
        Me.DecTol.Maximum = New Decimal(New Integer() {16, 0, 0, 0})
        Me.DecTol.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.DecTol.Name = "DecTol"
        Me.DecTol.Size = New System.Drawing.Size(60, 20)
        Me.DecTol.TabIndex = 1
        Me.DecTol.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.DecTol.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'FolFrm
        '
        Me.FolFrm.AutoSize = True
        Me.FolFrm.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.FrmLyo.SetColumnSpan(Me.FolFrm, 2)
        Me.FolFrm.Controls.Add(Me.FolLyo)
        Me.FolFrm.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FolFrm.Location = New System.Drawing.Point(3, 229)
        Me.FolFrm.Name = "FolFrm"
        Me.FolFrm.Size = New System.Drawing.Size(457, 69)
        Me.FolFrm.TabIndex = 3
        Me.FolFrm.TabStop = False
        Me.FolFrm.Text = "Folders"
        '
        'FolLyo
        '
        Me.FolLyo.AutoSize = True
        Me.FolLyo.ColumnCount = 3
        Me.FolLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.FolLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.FolLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.FolLyo.Controls.Add(Me.LblWeb, 0, 1)
        Me.FolLyo.Controls.Add(Me.LblSym, 0, 0)
        Me.FolLyo.Controls.Add(Me.SymFol, 1, 0)
        Me.FolLyo.Controls.Add(Me.SymSel, 2, 0)
        Me.FolLyo.Controls.Add(Me.WebFol, 1, 1)
        Me.FolLyo.Controls.Add(Me.WebSel, 2, 1)
        Me.FolLyo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FolLyo.Location = New System.Drawing.Point(3, 16)
        Me.FolLyo.Name = "FolLyo"
        Me.FolLyo.RowCount = 2
        Me.FolLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.FolLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.FolLyo.Size = New System.Drawing.Size(451, 50)
        Me.FolLyo.TabIndex = 0
        '
        'LblWeb
        '
        Me.LblWeb.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.LblWeb.AutoSize = True
        Me.LblWeb.Location = New System.Drawing.Point(9, 31)
        Me.LblWeb.Margin = New System.Windows.Forms.Padding(1, 0, 0, 0)
        Me.LblWeb.Name = "LblWeb"
        Me.LblWeb.Size = New System.Drawing.Size(41, 13)
        Me.LblWeb.TabIndex = 6
        Me.LblWeb.Text = "Cache:"
        Me.LblWeb.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'LblSym
        '
        Me.LblSym.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.LblSym.AutoSize = True
        Me.LblSym.Location = New System.Drawing.Point(1, 6)
        Me.LblSym.Margin = New System.Windows.Forms.Padding(1, 0, 0, 0)
        Me.LblSym.Name = "LblSym"
        Me.LblSym.Size = New System.Drawing.Size(49, 13)
        Me.LblSym.TabIndex = 4
        Me.LblSym.Text = "Symbols:"
        Me.LblSym.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'SymFol
        '
        Me.SymFol.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SymFol.Location = New System.Drawing.Point(53, 2)
        Me.SymFol.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.SymFol.Name = "SymFol"
        Me.SymFol.Size = New System.Drawing.Size(368, 20)
        Me.SymFol.TabIndex = 0
        '
        'SymSel
        '
        Me.SymSel.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.SymSel.Location = New System.Drawing.Point(427, 2)
        Me.SymSel.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.SymSel.Name = "SymSel"
        Me.SymSel.Size = New System.Drawing.Size(21, 21)
        Me.SymSel.TabIndex = 1
        Me.SymSel.Text = "..."
        Me.SymSel.UseVisualStyleBackColor = True
        '
        'WebFol
        '
        Me.WebFol.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.WebFol.Location = New System.Drawing.Point(53, 27)
        Me.WebFol.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.WebFol.Name = "WebFol"
        Me.WebFol.Size = New System.Drawing.Size(368, 20)
        Me.WebFol.TabIndex = 2
        '
        'WebSel
        '
        Me.WebSel.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.WebSel.Location = New System.Drawing.Point(427, 27)
        Me.WebSel.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.WebSel.Name = "WebSel"
        Me.WebSel.Size = New System.Drawing.Size(21, 21)
        Me.WebSel.TabIndex = 3
        Me.WebSel.Text = "..."
        Me.WebSel.UseVisualStyleBackColor = True
        '
        'AliFrm
        '
        Me.AliFrm.AutoSize = True
        Me.AliFrm.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.AliFrm.Controls.Add(Me.AliLyo)
        Me.AliFrm.Location = New System.Drawing.Point(138, 3)
        Me.AliFrm.Name = "AliFrm"
        Me.AliFrm.Size = New System.Drawing.Size(263, 67)
        Me.AliFrm.TabIndex = 1
        Me.AliFrm.TabStop = False
        Me.AliFrm.Text = "Alignment"
        '
        'AliLyo
        '
        Me.AliLyo.AutoSize = True
        Me.AliLyo.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.AliLyo.ColumnCount = 4
        Me.AliLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.AliLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.AliLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.AliLyo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.AliLyo.Controls.Add(Me.Label1, 0, 1)
        Me.AliLyo.Controls.Add(Me.Label2, 0, 0)
        Me.AliLyo.Controls.Add(Me.StaTxt, 1, 0)
        Me.AliLyo.Controls.Add(Me.OfsTxt, 1, 1)
        Me.AliLyo.Controls.Add(Me.Label3, 2, 0)
        Me.AliLyo.Controls.Add(Me.FmtTxt, 3, 0)
        Me.AliLyo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.AliLyo.Location = New System.Drawing.Point(3, 16)
        Me.AliLyo.Name = "AliLyo"
        Me.AliLyo.RowCount = 2
        Me.AliLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.AliLyo.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.AliLyo.Size = New System.Drawing.Size(257, 48)
        Me.AliLyo.TabIndex = 1
        '
        'Label1
        '
        Me.Label1.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(6, 29)
        Me.Label1.Margin = New System.Windows.Forms.Padding(1, 0, 0, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(38, 13)
        Me.Label1.TabIndex = 6
        Me.Label1.Text = "Offset:"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label2
        '
        Me.Label2.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(1, 5)
        Me.Label2.Margin = New System.Windows.Forms.Padding(1, 0, 0, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(43, 13)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "Station:"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'StaTxt
        '
        Me.StaTxt.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.StaTxt.Location = New System.Drawing.Point(47, 2)
        Me.StaTxt.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.StaTxt.Name = "StaTxt"
        Me.StaTxt.Size = New System.Drawing.Size(79, 20)
        Me.StaTxt.TabIndex = 0
        '
        'OfsTxt
        '
        Me.OfsTxt.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OfsTxt.Location = New System.Drawing.Point(47, 26)
        Me.OfsTxt.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.OfsTxt.Name = "OfsTxt"
        Me.OfsTxt.Size = New System.Drawing.Size(79, 20)
        Me.OfsTxt.TabIndex = 1
        '
        'Label3
        '
        Me.Label3.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(130, 5)
        Me.Label3.Margin = New System.Windows.Forms.Padding(1, 0, 0, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(42, 13)
        Me.Label3.TabIndex = 8
        Me.Label3.Text = "Format:"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'FmtTxt
        '
        Me.FmtTxt.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.FmtTxt.Location = New System.Drawing.Point(175, 2)
        Me.FmtTxt.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.FmtTxt.Name = "FmtTxt"
        Me.FmtTxt.Size = New System.Drawing.Size(79, 20)
        Me.FmtTxt.TabIndex = 2
        '
        'MidLab
        '
        Me.MidLab.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.MidLab.AutoSize = True
        Me.MidLab.Location = New System.Drawing.Point(17, 6)
        Me.MidLab.Margin = New System.Windows.Forms.Padding(1, 0, 0, 0)
        Me.MidLab.Name = "MidLab"
        Me.MidLab.Size = New System.Drawing.Size(115, 13)
        Me.MidLab.TabIndex = 6
        Me.MidLab.Text = "Curve Middle Ordinate:"
        Me.MidLab.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'MidOrd
        '
        Me.MidOrd.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MidOrd.DecimalPlaces = 2
        Me.MidOrd.Increment = New Decimal(New Integer() {1, 0, 0, 131072})
        Me.MidOrd.Location = New System.Drawing.Point(135, 3)
        Me.MidOrd.Maximum = New Decimal(New Integer() {100, 0, 0, 65536})
        Me.MidOrd.Minimum = New Decimal(New Integer() {1, 0, 0, 131072})
        Me.MidOrd.Name = "MidOrd"
        Me.MidOrd.Size = New System.Drawing.Size(60, 20)
        Me.MidOrd.TabIndex = 0
        Me.MidOrd.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.MidOrd.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'CivOptions
        '
        Me.BackColor = System.Drawing.SystemColors.Window
        Me.Controls.Add(Me.FrmLyo)
        Me.Name = "CivOptions"
        Me.Size = New System.Drawing.Size(463, 301)
        Me.SetFrm.ResumeLayout(False)
        Me.SetFrm.PerformLayout()
        Me.SetLyo.ResumeLayout(False)
        Me.SetLyo.PerformLayout()
        Me.FrmLyo.ResumeLayout(False)
        Me.FrmLyo.PerformLayout()
        Me.OthFrm.ResumeLayout(False)
        Me.OthFrm.PerformLayout()
        Me.OthLyo.ResumeLayout(False)
        Me.OthLyo.PerformLayout()
        CType(Me.DecTol, System.ComponentModel.ISupportInitialize).EndInit()
        Me.FolFrm.ResumeLayout(False)
        Me.FolFrm.PerformLayout()
        Me.FolLyo.ResumeLayout(False)
        Me.FolLyo.PerformLayout()
        Me.AliFrm.ResumeLayout(False)
        Me.AliFrm.PerformLayout()
        Me.AliLyo.ResumeLayout(False)
        Me.AliLyo.PerformLayout()
        CType(Me.MidOrd, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents SetFrm As GroupBox
    Friend WithEvents DynUpd As CheckBox
    Friend WithEvents UseNam As CheckBox
    Friend WithEvents UseAzi As CheckBox
    Friend WithEvents TooTip As ToolTip
    Friend WithEvents FrmLyo As TableLayoutPanel
    Friend WithEvents SetLyo As TableLayoutPanel
    Friend WithEvents PlnLtp As CheckBox
    Friend WithEvents AliFrm As GroupBox
    Friend WithEvents AliLyo As TableLayoutPanel
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents StaTxt As TextBox
    Friend WithEvents OfsTxt As TextBox
    Friend WithEvents FolFrm As GroupBox
    Friend WithEvents FolLyo As TableLayoutPanel
    Friend WithEvents LblWeb As Label
    Friend WithEvents LblSym As Label
    Friend WithEvents SymFol As TextBox
    Friend WithEvents SymSel As Button
    Friend WithEvents WebFol As TextBox
    Friend WithEvents WebSel As Button
    Friend WithEvents Label3 As Label
    Friend WithEvents FmtTxt As TextBox
    Friend WithEvents OthFrm As GroupBox
    Friend WithEvents OthLyo As TableLayoutPanel
    Friend WithEvents Label5 As Label
    Friend WithEvents DecTol As NumericUpDown
    Friend WithEvents MidLab As Label
    Friend WithEvents MidOrd As NumericUpDown
End Class
