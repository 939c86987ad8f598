' Switches the form between a rich-text description view and a configuration view, routes
' edit-menu clicks to the matching toolbar handlers, and keeps layout settings between runs.
' ActMod toggles which of RtfPan and SetLyo is visible and docked to fill. It enables LftLyo only
' while the text view is shown, and it clears RtfBox on each switch. On closing, the splitter
' width, the tolerance and the font choices are written to the registry under "C3DTools" and
' ObjKey, and RefPln and BndPln are disposed if they are set. Pressing Escape closes the form,
' which runs that same closing path.
Imports Autodesk.AutoCAD.DatabaseServices

Partial Public Class ParLegWriter
    Inherits System.Windows.Forms.Form

    Friend WithEvents TbrLft As System.Windows.Forms.ToolStripButton
    Friend WithEvents TbrCen As System.Windows.Forms.ToolStripButton
    Friend WithEvents TbrRgt As System.Windows.Forms.ToolStripButton
    Friend WithEvents BotFou As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents RtfTxt As System.Windows.Forms.ToolStripButton
    Friend WithEvents RtfFil As System.Windows.Forms.ToolStripButton
    Friend WithEvents RtfBox As System.Windows.Forms.RichTextBox
    Public WithEvents TplFrm As System.Windows.Forms.GroupBox
    Friend WithEvents SetRtb As System.Windows.Forms.RichTextBox
    Friend WithEvents TplBar As System.Windows.Forms.ToolStrip
    Friend WithEvents TplUdo As System.Windows.Forms.ToolStripButton
    Friend WithEvents TplRdo As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents TplBld As System.Windows.Forms.ToolStripButton
    Friend WithEvents TplIta As System.Windows.Forms.ToolStripButton
    Friend WithEvents TplUnd As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents TplCut As System.Windows.Forms.ToolStripButton
    Friend WithEvents TplCpy As System.Windows.Forms.ToolStripButton
    Friend WithEvents TplPst As System.Windows.Forms.ToolStripButton
    Public WithEvents KeyWds As System.Windows.Forms.ComboBox
    Public WithEvents KeyIns As System.Windows.Forms.Button
    Public WithEvents KeyLbl As System.Windows.Forms.Label
    Friend WithEvents BtnLyo As System.Windows.Forms.TableLayoutPanel
    Public WithEvents SetImp As System.Windows.Forms.Button
    Public WithEvents SetExp As System.Windows.Forms.Button
    Friend WithEvents SetLyo As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents TplLyo As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents TooTip As System.Windows.Forms.ToolTip
    ''' <summary>
    ''' Refreshed each time the configuration view is shown, so it redraws with the current values.
    ''' </summary>
    Friend WithEvents PrpGrd As System.Windows.Forms.PropertyGrid
    Friend WithEvents PrpFrm As System.Windows.Forms.GroupBox
    Public WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents TplTyp As System.Windows.Forms.ComboBox
    Public WithEvents SetSav As System.Windows.Forms.Button
    ''' <summary>
    ''' Its Value is written to the registry as "TolVal" when the form closes.
    ''' </summary>
    Friend WithEvents TolVal As System.Windows.Forms.NumericUpDown
    Friend WithEvents AliLst As System.Windows.Forms.ComboBox
    Public WithEvents AliLbl As System.Windows.Forms.Label
    Public WithEvents TolLbl As System.Windows.Forms.Label
    Public WithEvents PlnLbl As System.Windows.Forms.Label
    Public WithEvents GeoLbl As System.Windows.Forms.Label
    Public WithEvents ParLbl As System.Windows.Forms.Label
    Friend WithEvents TbrBro As System.Windows.Forms.ToolStripButton
    Public WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents TopLyo As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents ActMod As System.Windows.Forms.Button
    Friend WithEvents RtfPan As System.Windows.Forms.Panel
    Friend WithEvents TbrWav As System.Windows.Forms.ToolStripButton
    Public WithEvents SetRes As System.Windows.Forms.Button
    Public WithEvents SetUnd As System.Windows.Forms.Button

    ''' <summary>
    ''' The toggle hinges on RtfPan.Visible: if the text panel is showing, the configuration layout
    ''' replaces it, and otherwise the reverse happens. The tooltip is then set to name the view
    ''' that a further click would open.
    ''' </summary>
    Private Sub ActMod_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ActMod.Click
        If RtfPan.Visible Then
            RtfPan.Visible = False
            SetLyo.Visible = True
            ' The left layout stays disabled while the configuration view is shown and is enabled
            ' again with the text view.
            LftLyo.Enabled = False
            SetLyo.Dock = DockStyle.Fill
            PrpGrd.Refresh()
            SupGenSystem.DoEvents()
            TooTip.SetToolTip(ActMod, "Description Editor")
        Else
            SetLyo.Visible = False
            RtfPan.Visible = True
            LftLyo.Enabled = True
            RtfPan.Dock = DockStyle.Fill
            TooTip.SetToolTip(ActMod, "Configuration Editor")
        End If
        ' This runs in both branches, so any text in RtfBox is discarded on every switch.
        RtfBox.Clear()
    End Sub

    ''' <summary>
    ''' Each edit-menu handler forwards to its toolbar counterpart with Nothing for sender and e, so
    ''' those toolbar handlers must not read their arguments.
    ''' </summary>
    Private Sub EdtPst_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EdtPst.Click
        TbrPst_Click(Nothing, Nothing)
    End Sub

    Private Sub EdtSel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EdtSel.Click
        TbrSel_Click(Nothing, Nothing)
    End Sub

    Private Sub EdtCpy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EdtCpy.Click
        TbrCpy_Click(Nothing, Nothing)
    End Sub

    Private Sub EdtCut_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EdtCut.Click
        TbrCut_Click(Nothing, Nothing)
    End Sub

    Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' save the layout for the next run of the program
        SupExtRegistry.RegPutValue("C3DTools", ObjKey, "SplCon", Me.SplCon.Panel1.Width)
        SupExtRegistry.RegPutValue("C3DTools", ObjKey, "TolVal", Me.TolVal.Value)
        SupExtRegistry.RegPutValue("C3DTools", ObjKey, "FntNam", Me.FntNam.Text)
        SupExtRegistry.RegPutValue("C3DTools", ObjKey, "FntSiz", Me.FntSiz.Text)
        ' Checked for Nothing because either object may not have been assigned by the time the
        ' form closes.
        If RefPln IsNot Nothing Then
            RefPln.Dispose()
        End If
        If BndPln IsNot Nothing Then
            BndPln.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Close raises FormClosing, so closing with Escape also saves the layout and disposes RefPln
    ''' and BndPln, the same as closing by any other means.
    ''' </summary>
    Private Sub MainForm_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        ' Need this MANUAL entry as DIALOG does not autoescape..
        If e.KeyCode = Keys.Escape Then Me.Close()
    End Sub
End Class
