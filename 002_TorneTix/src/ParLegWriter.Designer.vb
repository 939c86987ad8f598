<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class ParLegWriter
    Inherits System.Windows.Forms.Form

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then components.Dispose()
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer
    Friend WithEvents LftLyo As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents SelGeo As System.Windows.Forms.Button
    Friend WithEvents SelPln As System.Windows.Forms.Button
    Friend WithEvents ShoHlp As System.Windows.Forms.Button
    Friend WithEvents CloBtn As System.Windows.Forms.Button
    Friend WithEvents TbrBar As System.Windows.Forms.ToolStrip
    Friend WithEvents EdtMnu As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents EdtPst As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents EdtSel As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents EdtCpy As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents EdtCut As System.Windows.Forms.ToolStripMenuItem

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.TooTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.SplCon = New System.Windows.Forms.SplitContainer With {.Name = "SplCon", .Dock = DockStyle.Fill, .SplitterDistance = 260}
        Me.LftLyo = New System.Windows.Forms.TableLayoutPanel With {.Name = "LftLyo", .Dock = DockStyle.Fill, .ColumnCount = 2}
        Me.TopLyo = New System.Windows.Forms.TableLayoutPanel With {.Name = "TopLyo", .Dock = DockStyle.Top, .ColumnCount = 3, .AutoSize = True}
        Me.ActMod = New System.Windows.Forms.Button With {.Name = "ActMod", .Text = "Settings"}
        Me.ShoHlp = New System.Windows.Forms.Button With {.Name = "ShoHlp", .Text = "Help"}
        Me.CloBtn = New System.Windows.Forms.Button With {.Name = "CloBtn", .Text = "Close", .DialogResult = DialogResult.Cancel}
        Me.ParLbl = New System.Windows.Forms.Label With {.Name = "ParLbl", .Text = "Parcels:", .AutoSize = True}
        Me.ParMul = New System.Windows.Forms.CheckBox With {.Name = "ParMul", .Text = "Multiple", .AutoSize = True}
        Me.ParLst = New System.Windows.Forms.ListBox With {.Name = "ParLst", .Dock = DockStyle.Fill, .Height = 120}
        Me.ParPrc = New System.Windows.Forms.Button With {.Name = "ParPrc", .Text = "Process", .Enabled = False}
        Me.PlnLbl = New System.Windows.Forms.Label With {.Name = "PlnLbl", .Text = "Polylines:", .AutoSize = True}
        Me.SelPln = New System.Windows.Forms.Button With {.Name = "SelPln", .Text = "Select"}
        Me.GeoLbl = New System.Windows.Forms.Label With {.Name = "GeoLbl", .Text = "Lines/Arcs:", .AutoSize = True}
        Me.SelGeo = New System.Windows.Forms.Button With {.Name = "SelGeo", .Text = "Select"}
        Me.AliLbl = New System.Windows.Forms.Label With {.Name = "AliLbl", .Text = "Alignment:", .AutoSize = True}
        Me.AliLst = New System.Windows.Forms.ComboBox With {.Name = "AliLst", .DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill}
        Me.TolLbl = New System.Windows.Forms.Label With {.Name = "TolLbl", .Text = "Offset Tolerance:", .AutoSize = True}
        Me.TolVal = New System.Windows.Forms.NumericUpDown With {.Name = "TolVal", .DecimalPlaces = 2, .Maximum = 100000, .Dock = DockStyle.Fill}
        Me.CloLyo = New System.Windows.Forms.TableLayoutPanel With {.Name = "CloLyo", .Dock = DockStyle.Fill, .ColumnCount = 2, .AutoSize = True}
        Me.Label7 = New System.Windows.Forms.Label With {.Name = "Label7", .Text = "Closure", .AutoSize = True}
        Me.CloNor = New System.Windows.Forms.Label With {.Name = "CloNor", .AutoSize = True}
        Me.CloEas = New System.Windows.Forms.Label With {.Name = "CloEas", .AutoSize = True}
        Me.CloAzi = New System.Windows.Forms.Label With {.Name = "CloAzi", .AutoSize = True}
        Me.CloDis = New System.Windows.Forms.Label With {.Name = "CloDis", .AutoSize = True}
        Me.CloTot = New System.Windows.Forms.Label With {.Name = "CloTot", .AutoSize = True}
        Me.CloRat = New System.Windows.Forms.Label With {.Name = "CloRat", .AutoSize = True}
        Me.RtfPan = New System.Windows.Forms.Panel With {.Name = "RtfPan", .Dock = DockStyle.Fill}
        Me.TbrBar = New System.Windows.Forms.ToolStrip With {.Name = "TbrBar"}
        Me.FntNam = New System.Windows.Forms.ToolStripComboBox With {.Name = "FntNam"}
        Me.FntSiz = New System.Windows.Forms.ToolStripComboBox With {.Name = "FntSiz", .Width = 50}
        Me.TbrLft = New System.Windows.Forms.ToolStripButton With {.Name = "TbrLft", .Text = "Left"}
        Me.TbrCen = New System.Windows.Forms.ToolStripButton With {.Name = "TbrCen", .Text = "Center"}
        Me.TbrRgt = New System.Windows.Forms.ToolStripButton With {.Name = "TbrRgt", .Text = "Right"}
        Me.BotFou = New System.Windows.Forms.ToolStripSeparator With {.Name = "BotFou"}
        Me.TbrRev = New System.Windows.Forms.ToolStripButton With {.Name = "TbrRev", .Text = "Reverse", .Enabled = False}
        Me.RtfTxt = New System.Windows.Forms.ToolStripButton With {.Name = "RtfTxt", .Text = "To Drawing"}
        Me.RtfFil = New System.Windows.Forms.ToolStripButton With {.Name = "RtfFil", .Text = "Save File"}
        Me.TbrBro = New System.Windows.Forms.ToolStripButton With {.Name = "TbrBro", .Text = "Browser"}
        Me.TbrWav = New System.Windows.Forms.ToolStripButton With {.Name = "TbrWav", .Text = "Speak"}
        Me.RtfBox = New System.Windows.Forms.RichTextBox With {.Name = "RtfBox", .Dock = DockStyle.Fill}
        Me.EdtMnu = New System.Windows.Forms.ContextMenuStrip(Me.components) With {.Name = "EdtMnu"}
        Me.EdtCut = New System.Windows.Forms.ToolStripMenuItem With {.Name = "EdtCut", .Text = "Cut"}
        Me.EdtCpy = New System.Windows.Forms.ToolStripMenuItem With {.Name = "EdtCpy", .Text = "Copy"}
        Me.EdtPst = New System.Windows.Forms.ToolStripMenuItem With {.Name = "EdtPst", .Text = "Paste"}
        Me.EdtSel = New System.Windows.Forms.ToolStripMenuItem With {.Name = "EdtSel", .Text = "Select All"}
        Me.SetLyo = New System.Windows.Forms.TableLayoutPanel With {.Name = "SetLyo", .Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 3, .Visible = False}
        Me.TplFrm = New System.Windows.Forms.GroupBox With {.Name = "TplFrm", .Text = "Templates", .Dock = DockStyle.Fill}
        Me.TplLyo = New System.Windows.Forms.TableLayoutPanel With {.Name = "TplLyo", .Dock = DockStyle.Fill, .ColumnCount = 2}
        Me.Label2 = New System.Windows.Forms.Label With {.Name = "Label2", .Text = "Template:", .AutoSize = True}
        Me.TplTyp = New System.Windows.Forms.ComboBox With {.Name = "TplTyp", .DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill}
        Me.TplBar = New System.Windows.Forms.ToolStrip With {.Name = "TplBar", .Dock = DockStyle.Fill}
        Me.TplUdo = New System.Windows.Forms.ToolStripButton With {.Name = "TplUdo", .Text = "Undo"}
        Me.TplRdo = New System.Windows.Forms.ToolStripButton With {.Name = "TplRdo", .Text = "Redo"}
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator
        Me.TplBld = New System.Windows.Forms.ToolStripButton With {.Name = "TplBld", .Text = "Bold"}
        Me.TplIta = New System.Windows.Forms.ToolStripButton With {.Name = "TplIta", .Text = "Italic"}
        Me.TplUnd = New System.Windows.Forms.ToolStripButton With {.Name = "TplUnd", .Text = "Underline"}
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator
        Me.TplCut = New System.Windows.Forms.ToolStripButton With {.Name = "TplCut", .Text = "Cut"}
        Me.TplCpy = New System.Windows.Forms.ToolStripButton With {.Name = "TplCpy", .Text = "Copy"}
        Me.TplPst = New System.Windows.Forms.ToolStripButton With {.Name = "TplPst", .Text = "Paste"}
        Me.SetRtb = New System.Windows.Forms.RichTextBox With {.Name = "SetRtb", .Dock = DockStyle.Fill}
        Me.KeyLbl = New System.Windows.Forms.Label With {.Name = "KeyLbl", .Text = "Keywords:", .AutoSize = True}
        Me.KeyWds = New System.Windows.Forms.ComboBox With {.Name = "KeyWds", .DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill}
        Me.KeyIns = New System.Windows.Forms.Button With {.Name = "KeyIns", .Text = "Insert"}
        Me.PrpFrm = New System.Windows.Forms.GroupBox With {.Name = "PrpFrm", .Text = "Settings", .Dock = DockStyle.Fill}
        Me.PrpGrd = New System.Windows.Forms.PropertyGrid With {.Name = "PrpGrd", .Dock = DockStyle.Fill}
        Me.BtnLyo = New System.Windows.Forms.TableLayoutPanel With {.Name = "BtnLyo", .Dock = DockStyle.Fill, .ColumnCount = 5, .AutoSize = True}
        Me.SetImp = New System.Windows.Forms.Button With {.Name = "SetImp", .Text = "Import"}
        Me.SetExp = New System.Windows.Forms.Button With {.Name = "SetExp", .Text = "Export"}
        Me.SetSav = New System.Windows.Forms.Button With {.Name = "SetSav", .Text = "Save"}
        Me.SetRes = New System.Windows.Forms.Button With {.Name = "SetRes", .Text = "Defaults"}
        Me.SetUnd = New System.Windows.Forms.Button With {.Name = "SetUnd", .Text = "Undo"}
        Me.SuspendLayout()
        '
        'Top: mode, help and close; left side: parcels, picks, alignment and closure
        '
        Me.TopLyo.Controls.AddRange({Me.ActMod, Me.ShoHlp, Me.CloBtn})
        Me.LftLyo.Controls.AddRange({Me.ParLbl, Me.ParMul, Me.ParLst})
        Me.LftLyo.SetColumnSpan(Me.ParLst, 2)
        Me.LftLyo.Controls.Add(Me.ParPrc) : Me.LftLyo.SetColumnSpan(Me.ParPrc, 2)
        Me.LftLyo.Controls.AddRange({Me.PlnLbl, Me.SelPln, Me.GeoLbl, Me.SelGeo, Me.AliLbl, Me.AliLst, Me.TolLbl, Me.TolVal})
        Me.CloLyo.Controls.Add(Me.Label7) : Me.CloLyo.SetColumnSpan(Me.Label7, 2)
        For Each CapVal In {New With {.Txt = "North:", .Lbl = Me.CloNor}, New With {.Txt = "East:", .Lbl = Me.CloEas}, New With {.Txt = "Azimuth:", .Lbl = Me.CloAzi},
                            New With {.Txt = "Distance:", .Lbl = Me.CloDis}, New With {.Txt = "Total:", .Lbl = Me.CloTot}, New With {.Txt = "Ratio:", .Lbl = Me.CloRat}}
            Me.CloLyo.Controls.Add(New System.Windows.Forms.Label With {.Text = CapVal.Txt, .AutoSize = True})
            Me.CloLyo.Controls.Add(CapVal.Lbl)
        Next
        Me.LftLyo.Controls.Add(Me.CloLyo) : Me.LftLyo.SetColumnSpan(Me.CloLyo, 2)
        Me.SplCon.Panel1.Controls.Add(Me.LftLyo)
        '
        'Right side: the description editor (RtfPan) or the settings editor (SetLyo)
        '
        Me.FntSiz.Items.AddRange({"8", "9", "10", "11", "12", "14", "16"})
        Me.TbrBar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FntNam, Me.FntSiz, Me.TbrLft, Me.TbrCen, Me.TbrRgt, Me.BotFou, Me.TbrRev, Me.RtfTxt, Me.RtfFil, Me.TbrBro, Me.TbrWav})
        Me.EdtMnu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.EdtCut, Me.EdtCpy, Me.EdtPst, Me.EdtSel})
        Me.RtfBox.ContextMenuStrip = Me.EdtMnu
        Me.RtfPan.Controls.Add(Me.RtfBox)
        Me.RtfPan.Controls.Add(Me.TbrBar)
        Me.TplBar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TplUdo, Me.TplRdo, Me.ToolStripSeparator4, Me.TplBld, Me.TplIta, Me.TplUnd, Me.ToolStripSeparator2, Me.TplCut, Me.TplCpy, Me.TplPst})
        Me.TplLyo.Controls.AddRange({Me.Label2, Me.TplTyp, Me.TplBar})
        Me.TplLyo.SetColumnSpan(Me.TplBar, 2)
        Me.TplLyo.Controls.Add(Me.SetRtb) : Me.TplLyo.SetColumnSpan(Me.SetRtb, 2)
        Me.TplLyo.Controls.AddRange({Me.KeyLbl, Me.KeyWds, New System.Windows.Forms.Label, Me.KeyIns})
        Me.TplFrm.Controls.Add(Me.TplLyo)
        Me.PrpFrm.Controls.Add(Me.PrpGrd)
        Me.BtnLyo.Controls.AddRange({Me.SetImp, Me.SetExp, Me.SetSav, Me.SetRes, Me.SetUnd})
        Me.SetLyo.RowStyles.Add(New RowStyle(SizeType.Percent, 50))
        Me.SetLyo.RowStyles.Add(New RowStyle(SizeType.Percent, 50))
        Me.SetLyo.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        Me.SetLyo.Controls.AddRange({Me.TplFrm, Me.PrpFrm, Me.BtnLyo})
        Me.SplCon.Panel2.Controls.Add(Me.RtfPan)
        Me.SplCon.Panel2.Controls.Add(Me.SetLyo)
        Me.TooTip.SetToolTip(Me.ActMod, "Configuration Editor")
        '
        'ParLegWriter
        '
        Me.CancelButton = Me.CloBtn
        Me.ClientSize = New System.Drawing.Size(900, 600)
        Me.Controls.Add(Me.SplCon)
        Me.Controls.Add(Me.TopLyo)
        Me.Name = "ParLegWriter"
        Me.Text = "Legal Description Writer"
        Me.ResumeLayout(False)
    End Sub

End Class
