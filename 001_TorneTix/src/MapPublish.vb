' Runs a wizard form that gathers settings for publishing drawing content to a KML/KMZ file or an
' HTM page, and writes them to a chosen output file path. MainForm_Load reads every setting from
' the registry and MainForm_FormClosing writes the same keys back, so the two lists must stay in
' step. Pages are tabs of TabCon whose headers are shrunk out of sight, so only the wizard buttons
' move between them. Block and image assignments live in KmlGrd, which can be saved to or loaded
' from a settings file whose path is remembered between sessions.
Imports System.IO
Imports System.Text
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Partial Public Class MapPublish
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' WithEvents lets the Handles clause on GeoFillChecksChanged bind to the three fill radio
    ''' buttons; the other handlers here have no Handles clause and run only where they are attached
    ''' separately.
    ''' </summary>
    Friend WithEvents FilFlo As FlowLayoutPanel
    Friend WithEvents GeoFno As RadioButton
    Friend WithEvents GeoFal As RadioButton
    Friend WithEvents GeoFda As RadioButton
    ''' <summary>
    ''' Stored under the GeoFpv registry key with a default of 50; usable only while GeoFal is
    ''' checked.
    ''' </summary>
    Friend WithEvents GeoFpv As NumericUpDown
    Friend WithEvents GeoFlb As Label
    Friend WithEvents GeoEdg As CheckBox

    ''' <summary>
    ''' Close raises FormClosing, so settings are saved to the registry even when the user cancels.
    ''' </summary>
    Private Sub Cancel_Click(sender As Object, e As EventArgs)
        Close()
    End Sub
    ''' <summary>
    ''' The colour swatches are panels whose BackColor is the setting itself; cancelling the dialog
    ''' leaves the colour unchanged.
    ''' </summary>
    Private Sub ColChg_Click(sender As Object, e As EventArgs)
        Dim btn As Panel = sender
        Using dlg As New ColorDialog With {.FullOpen = True, .Color = btn.BackColor}
            If dlg.ShowDialog = Windows.Forms.DialogResult.OK Then
                btn.BackColor = dlg.Color
            End If
        End Using
    End Sub
    ''' <summary>
    ''' With KML output checked, KmlAsc picks the .kml filter and KmlZip picks the .kmz filter; any
    ''' other combination falls back to .htm. Prefilling FileName opens the dialog at the current
    ''' path.
    ''' </summary>
    Private Sub FilSel_Click(sender As Object, e As EventArgs)
        Using dlg As New SaveFileDialog
            If OutKml.Checked = True And KmlAsc.Checked = True Then
                dlg.Filter = "Keyhole Markup Language Files (*.kml)|*.kml"
            ElseIf OutKml.Checked = True And KmlZip.Checked = True Then
                dlg.Filter = "Keyhole Markup Zipped Files (*.kmz)|*.kmz"
            Else
                dlg.Filter = "Hypertext Markup Language Files (*.htm)|*.htm"
            End If
            dlg.Title = "Specify Output File"
            dlg.FileName = FilNam.Text
            If dlg.ShowDialog = Windows.Forms.DialogResult.OK Then
                FilNam.Text = dlg.FileName
            End If
        End Using
    End Sub
    ''' <summary>
    ''' The form is hidden so the user can pick objects in the drawing. Any status other than OK,
    ''' including a cancelled pick, clears OidLst rather than keeping the earlier selection.
    ''' </summary>
    Private Sub GeoSel_Click(sender As Object, e As EventArgs)
        FormHide(ActEdt, Me, False)
        Dim Res As PromptSelectionResult = ActEdt.GetSelection
        If Res.Status = PromptStatus.OK Then
            OidLst = New List(Of ObjectId)(Res.Value.GetObjectIds)
        Else
            OidLst.Clear()
        End If
        FormShow(ActEdt, Me, False)
    End Sub
    ''' <summary>
    ''' The fill value and its label apply only to the GeoFal option, so they are disabled for the
    ''' other two.
    ''' </summary>
    Private Sub GeoFillChecksChanged(sender As Object, e As EventArgs) Handles GeoFno.CheckedChanged, GeoFal.CheckedChanged, GeoFda.CheckedChanged
        GeoFpv.Enabled = GeoFal.Checked : GeoFlb.Enabled = GeoFal.Checked
    End Sub
    ''' <summary>
    ''' The layer list is active only with GeoUsl, and the selection button only with GeoUsd.
    ''' </summary>
    Private Sub GeoOrganizeEvent(sender As Object, e As EventArgs)
        GeoLay.Enabled = GeoUsl.Checked : GeoSel.Enabled = GeoUsd.Checked
    End Sub

    ''' <summary>
    ''' Opens the default browser at a page about getting the API key that GmpKey holds.
    ''' </summary>
    Private Sub GmpBro_Click(sender As Object, e As EventArgs)
        Process.Start("https://developers.google.com/maps/documentation/javascript/tutorial#api_key")
    End Sub
    ''' <summary>
    ''' Block names become dictionary keys with empty values, and Dictionary.Add throws on a
    ''' repeated key, so the names from BlockList need to be distinct. The transaction exists only
    ''' for reading and is disposed without commit.
    ''' </summary>
    Private Sub KmlBlk_Click(sender As Object, e As EventArgs)
        Dim lst As New Dictionary(Of String, String)
        Using ActDbs.TransactionManager.StartTransaction
            For Each nam As String In BlockList(ActDbs, False, False)
                lst.Add(nam, "")
            Next
        End Using
        Dim res As String = SelectItem("Select Block", lst, False)
        ' An empty result means nothing was chosen, so the grid is left alone.
        If res.Length > 0 Then
            ' With no current cell, one row is added and its first cell made current. Rows.Add(1)
            ' returns the new row's index, so the name always has a row to go into.
            If KmlGrd.CurrentCell Is Nothing Then KmlGrd.CurrentCell = KmlGrd.Rows(KmlGrd.Rows.Add(1)).Cells(0)
            KmlGrd.Item("BlkNam", KmlGrd.CurrentCell.RowIndex).Value = res
            ' Flags the cell as changed so the grid treats the new value as an edit.
            KmlGrd.NotifyCurrentCellDirty(True)
        End If
    End Sub
    Private Sub KmlBro_Click(sender As Object, e As EventArgs)
        SendToBrowser(KmlGrd)
    End Sub
    Private Sub KmlExl_Click(sender As Object, e As EventArgs)
        SendToExcel(KmlGrd, False)
    End Sub
    Private Sub KmlImg_Click(sender As Object, e As EventArgs)
        Using dlg As New OpenFileDialog
            dlg.Filter = "Portable Network Graphics Files (*.png)|*.png"
            dlg.Title = "Select Image File"
            If dlg.ShowDialog = Windows.Forms.DialogResult.OK Then
                ' Same row handling as block selection: a row is added if no cell is current, then
                ' the image path goes into ImgFil.
                If KmlGrd.CurrentCell Is Nothing Then KmlGrd.CurrentCell = KmlGrd.Rows(KmlGrd.Rows.Add(1)).Cells(0)
                KmlGrd.Item("ImgFil", KmlGrd.CurrentCell.RowIndex).Value = dlg.FileName
                KmlGrd.NotifyCurrentCellDirty(True)
            End If
        End Using
    End Sub
    Private Sub KmlLinkOptionChange(sender As Object, e As EventArgs)
        ' Width and height only matter when images are embedded, so those controls follow KmlEmb.
        KmlWlb.Enabled = KmlEmb.Checked : KmlWid.Enabled = KmlEmb.Checked : KmlHlb.Enabled = KmlEmb.Checked : KmlHgt.Enabled = KmlEmb.Checked
    End Sub
    Private Sub KmlOpn_Click(sender As Object, e As EventArgs)
        Using dlg As New OpenFileDialog
            dlg.Filter = "KML Settings (*.mks)|*.mks"
            dlg.Title = "Select Settings File"
            If dlg.ShowDialog = Windows.Forms.DialogResult.OK Then
                Dim lstnam As String = dlg.FileName
                LoadFile(lstnam)
                ' The path is kept in KmlSet, saved as LstSet on close, and reloaded by
                ' MainForm_Load at the next start.
                KmlSet = lstnam
            End If
        End Using
    End Sub
    Private Sub KmlSav_Click(sender As Object, e As EventArgs)
        'Make sure we have something to process
        If KmlGrd.RowCount > 1 Then
            Using dlg As New SaveFileDialog
                dlg.Filter = "MapPublish KML Settings (*.mks)|*.mks"
                ' OverwritePrompt is off, and the StreamWriter opens without append, so an
                ' existing file is replaced silently.
                dlg.Title = "Specify Output File" : dlg.OverwritePrompt = False
                If dlg.ShowDialog = Windows.Forms.DialogResult.OK Then
                    Dim FilNam As String = dlg.FileName
                    Using sw As New StreamWriter(FilNam, False, Encoding.Default)
                        ' The file holds a header line, then the row count, then one line per row
                        ' with BlkNam, ImgFil, ImgScl and ImgCol separated by "¦". For example,
                        ' RowCount 3 writes the count 2 and rows 0 and 1.
                        sw.WriteLine(FilKey & " 1.0")
                        sw.WriteLine(KmlGrd.RowCount - 1)
                        For Pos As Int32 = 0 To KmlGrd.RowCount - 2
                            Dim curlin As String = ""
                            ' Concatenating an empty cell value adds nothing, so missing fields
                            ' become empty text between separators.
                            curlin &= KmlGrd.Item("BlkNam", Pos).Value : curlin &= "¦"
                            curlin &= KmlGrd.Item("ImgFil", Pos).Value : curlin &= "¦"
                            curlin &= KmlGrd.Item("ImgScl", Pos).Value : curlin &= "¦"
                            curlin &= KmlGrd.Item("ImgCol", Pos).Value
                            sw.WriteLine(curlin)
                        Next
                        sw.Close()
                    End Using
                End If
            End Using
        Else
            MsgBox("Nothing To Process")
        End If
    End Sub
    Private Sub KmlTbl_Click(sender As Object, e As EventArgs)
        SendToTable(KmlGrd)
    End Sub
    Private Sub KmlWrd_Click(sender As Object, e As EventArgs)
        SendToWord(KmlGrd, False)
    End Sub

    ''' <summary>
    ''' Serves both layer buttons: LayAll selects every layer and the other button clears every
    ''' selection.
    ''' </summary>
    Private Sub LayAllNonClick(sender As Object, e As EventArgs)
        For Pos As Int32 = 0 To GeoLay.Items.Count - 1
            GeoLay.SetSelected(Pos, sender Is LayAll)
        Next
    End Sub
    Private Sub LeaBak_SelectedIndexChanged(sender As Object, e As EventArgs)
        ' Changing the background, or the current overlay cell, reruns UpdateCheck and then
        ' UpdateRange in that order.
        UpdateCheck() : UpdateRange()
    End Sub
    Private Sub LeaOvl_CurrentCellChanged(sender As Object, e As EventArgs)
        UpdateCheck() : UpdateRange()
    End Sub
    Private Sub LeaOvl_CurrentCellDirtyStateChanged(sender As Object, e As EventArgs)
        If LeaOvl.IsCurrentCellDirty Then
            ' Commits checkbox edits at once, so CurrentCellChanged and later reads see the new
            ' value without the user leaving the cell.
            If LeaOvl.Columns(LeaOvl.CurrentCell.ColumnIndex).CellType.Equals(GetType(DataGridViewCheckBoxCell)) Then
                LeaOvl.CommitEdit(DataGridViewDataErrorContexts.Commit)
            End If
        End If
    End Sub
    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs)
        ' Each key name here must match the one read in MainForm_Load, or the value is lost at the
        ' next start.
        RegPutValue("C3DTools", ObjKey, "OutKml", OutKml.Checked)
        RegPutValue("C3DTools", ObjKey, "OutLea", OutLea.Checked)
        RegPutValue("C3DTools", ObjKey, "OutGmp", OutGmp.Checked)
        RegPutValue("C3DTools", ObjKey, "GmpKey", GmpKey.Text)
        RegPutValue("C3DTools", ObjKey, "GmpOpt", GmpOpt.SelectedIndex)
        RegPutValue("C3DTools", ObjKey, "GeoUsd", GeoUsd.Checked)
        RegPutValue("C3DTools", ObjKey, "GeoUsl", GeoUsl.Checked)
        RegPutValue("C3DTools", ObjKey, "GeoEdg", GeoEdg.Checked)
        RegPutValue("C3DTools", ObjKey, "GeoFno", GeoFno.Checked)
        RegPutValue("C3DTools", ObjKey, "GeoFal", GeoFal.Checked)
        RegPutValue("C3DTools", ObjKey, "GeoFda", GeoFda.Checked)
        RegPutValue("C3DTools", ObjKey, "GeoFpv", GeoFpv.Value)
        RegPutValue("C3DTools", ObjKey, "ColAdj", ColAdj.Value)
        RegPutValue("C3DTools", ObjKey, "LinWid", LinWid.Value)
        RegPutValue("C3DTools", ObjKey, "LeaBak", LeaBak.Text)
        RegPutValue("C3DTools", ObjKey, "FntNam", FntNam.Text)
        RegPutValue("C3DTools", ObjKey, "FntSiz", FntSiz.Text)
        ' Colours are stored as ARGB integers and rebuilt with Color.FromArgb on load.
        RegPutValue("C3DTools", ObjKey, "FtrBak", FtrBak.BackColor.ToArgb)
        RegPutValue("C3DTools", ObjKey, "FtrFor", FtrFor.BackColor.ToArgb)
        RegPutValue("C3DTools", ObjKey, "FtrHgt", FtrHgt.Value)
        RegPutValue("C3DTools", ObjKey, "FtrTxt", FtrTxt.Text)
        RegPutValue("C3DTools", ObjKey, "HdrBak", HdrBak.BackColor.ToArgb)
        RegPutValue("C3DTools", ObjKey, "HdrFor", HdrFor.BackColor.ToArgb)
        RegPutValue("C3DTools", ObjKey, "HdrHgt", HdrHgt.Value)
        RegPutValue("C3DTools", ObjKey, "HdrTxt", HdrTxt.Text)
        RegPutValue("C3DTools", ObjKey, "IndBak", IndBak.BackColor.ToArgb)
        RegPutValue("C3DTools", ObjKey, "IndFor", IndFor.BackColor.ToArgb)
        RegPutValue("C3DTools", ObjKey, "IndWid", IndWid.Value)
        RegPutValue("C3DTools", ObjKey, "IndZom", IndZom.Text)
        RegPutValue("C3DTools", ObjKey, "ShoNow", ShoNow.Checked)
        RegPutValue("C3DTools", ObjKey, "ZomIni", ZomIni.Text)
        RegPutValue("C3DTools", ObjKey, "KmlLnk", KmlLnk.Checked)
        RegPutValue("C3DTools", ObjKey, "KmlEmb", KmlEmb.Checked)
        RegPutValue("C3DTools", ObjKey, "KmlWid", KmlWid.Text)
        RegPutValue("C3DTools", ObjKey, "KmlHgt", KmlHgt.Text)
        RegPutValue("C3DTools", ObjKey, "KmlAsc", KmlAsc.Checked)
        RegPutValue("C3DTools", ObjKey, "KmlZip", KmlZip.Checked)
        RegPutValue("C3DTools", ObjKey, "KmlPrp", KmlPrp.Checked)
        RegPutValue("C3DTools", ObjKey, "KmlNod", KmlNod.Checked)
        RegPutValue("C3DTools", ObjKey, "LstSet", KmlSet)
    End Sub
    Private Sub MainForm_KeyDown(sender As Object, e As KeyEventArgs)
        ' This works because MainForm_Load sets KeyPreview, so the form sees keys before its child
        ' controls do.
        If e.KeyCode = Keys.Escape Then Close()
    End Sub
    Private Sub MainForm_Load(sender As Object, e As EventArgs)
        If DarkTheme(ActEdt) = True Then SetDark(Me)
        ' The title gets a prefix only outside the debugger.
        If System.Diagnostics.Debugger.IsAttached = False Then Me.Text = "C3DTools " & Me.Text
        ' OrgCap keeps the base title so page changes can append the current tab name to it.
        OrgCap = Me.Text : Me.Text = OrgCap & " - Begin"
        For Each fam As FontFamily In FontFamily.Families
            FntNam.Items.Add(fam.Name)
        Next
        BuildAllLayers()

        ' A one-pixel item height with fixed sizing hides the tab headers, so only the Back and
        ' Next buttons can change pages.
        TabCon.ItemSize = New Size(0, 1)
        TabCon.SizeMode = TabSizeMode.Fixed

        ' Each value falls back to the given default when the registry holds none. The colour
        ' defaults reuse the control's current colour.
        OutKml.Checked = RegGetValue("C3DTools", ObjKey, "OutKml", False)
        OutLea.Checked = RegGetValue("C3DTools", ObjKey, "OutLea", True)
        OutGmp.Checked = RegGetValue("C3DTools", ObjKey, "OutGmp", False)
        GmpKey.Text = RegGetValue("C3DTools", ObjKey, "GmpKey", "")
        GmpOpt.SelectedIndex = RegGetValue("C3DTools", ObjKey, "GmpOpt", 0)
        GeoUsd.Checked = RegGetValue("C3DTools", ObjKey, "GeoUsd", False)
        GeoUsl.Checked = RegGetValue("C3DTools", ObjKey, "GeoUsl", True)
        GeoEdg.Checked = RegGetValue("C3DTools", ObjKey, "GeoEdg", False)
        GeoFno.Checked = RegGetValue("C3DTools", ObjKey, "GeoFno", True)
        GeoFal.Checked = RegGetValue("C3DTools", ObjKey, "GeoFal", False)
        GeoFda.Checked = RegGetValue("C3DTools", ObjKey, "GeoFda", False)
        GeoFpv.Value = RegGetValue("C3DTools", ObjKey, "GeoFpv", 50.0)
        ColAdj.Value = RegGetValue("C3DTools", ObjKey, "ColAdj", 1.0)
        LinWid.Value = RegGetValue("C3DTools", ObjKey, "LinWid", 1.0)
        LeaBak.Text = RegGetValue("C3DTools", ObjKey, "LeaBak", "<None>")
        FntNam.Text = RegGetValue("C3DTools", ObjKey, "FntNam", "Arial")
        FntSiz.Text = RegGetValue("C3DTools", ObjKey, "FntSiz", "12pt")
        FtrBak.BackColor = Drawing.Color.FromArgb(RegGetValue("C3DTools", ObjKey, "FtrBak", FtrBak.BackColor.ToArgb))
        FtrFor.BackColor = Drawing.Color.FromArgb(RegGetValue("C3DTools", ObjKey, "FtrFor", FtrFor.BackColor.ToArgb))
        FtrHgt.Value = RegGetValue("C3DTools", ObjKey, "FtrHgt", 30)
        FtrTxt.Text = RegGetValue("C3DTools", ObjKey, "FtrTxt", "")
        HdrBak.BackColor = Drawing.Color.FromArgb(RegGetValue("C3DTools", ObjKey, "HdrBak", HdrBak.BackColor.ToArgb))
        HdrFor.BackColor = Drawing.Color.FromArgb(RegGetValue("C3DTools", ObjKey, "HdrFor", HdrFor.BackColor.ToArgb))
        HdrHgt.Value = RegGetValue("C3DTools", ObjKey, "HdrHgt", 50)
        HdrTxt.Text = RegGetValue("C3DTools", ObjKey, "HdrTxt", "<b>{FileName}</b><br>{LongDate}")
        IndBak.BackColor = Drawing.Color.FromArgb(RegGetValue("C3DTools", ObjKey, "IndBak", IndBak.BackColor.ToArgb))
        IndFor.BackColor = Drawing.Color.FromArgb(RegGetValue("C3DTools", ObjKey, "IndFor", IndFor.BackColor.ToArgb))
        IndWid.Value = RegGetValue("C3DTools", ObjKey, "IndWid", 10)
        IndZom.Text = RegGetValue("C3DTools", ObjKey, "IndZom", "18")
        ShoNow.Checked = RegGetValue("C3DTools", ObjKey, "ShoNow", True)
        ZomIni.Text = RegGetValue("C3DTools", ObjKey, "ZomIni", "16")
        KmlLnk.Checked = RegGetValue("C3DTools", ObjKey, "KmlLnk", True)
        KmlEmb.Checked = RegGetValue("C3DTools", ObjKey, "KmlEmb", False)
        KmlWid.Text = RegGetValue("C3DTools", ObjKey, "KmlWid", "640")
        KmlHgt.Text = RegGetValue("C3DTools", ObjKey, "KmlHgt", "480")
        KmlAsc.Checked = RegGetValue("C3DTools", ObjKey, "KmlAsc", True)
        KmlZip.Checked = RegGetValue("C3DTools", ObjKey, "KmlZip", False)
        KmlPrp.Checked = RegGetValue("C3DTools", ObjKey, "KmlPrp", True)
        KmlNod.Checked = RegGetValue("C3DTools", ObjKey, "KmlNod", False)
        KmlSet = RegGetValue("C3DTools", ObjKey, "LstSet", "")
        ' Reloads the last settings file. KmlSet is empty if no file was ever opened.
        LoadFile(KmlSet)

        Using ActDbs.TransactionManager.StartTransaction
            ' Each layer name is added to GeoLay and selected when its dictionary value is True.
            For Each KVP As KeyValuePair(Of String, Boolean) In LayerVisDictionary(ActDbs, True)
                Dim pos As Int32 = GeoLay.Items.Add(KVP.Key)
                GeoLay.SetSelected(pos, KVP.Value)
            Next
        End Using
        DwgCod = Project.DwgCodeGet

        ' KeyPreview enables the Escape handler, and IsInit is cleared only after every control
        ' has been filled.
        KeyPreview = True : IsInit = False

    End Sub
    Private Sub OutOptionChanged(sender As Object, e As EventArgs)
        ' The key and option controls are active only with OutGmp output.
        GmpLb1.Enabled = OutGmp.Checked : GmpKey.Enabled = OutGmp.Checked : GmpBro.Enabled = OutGmp.Checked : GmpLb2.Enabled = OutGmp.Checked : GmpOpt.Enabled = OutGmp.Checked
        If OutKml.Checked = True Then
            ' The output path is the drawing's path with its extension swapped. For example,
            ' Site.dwg becomes Site.kml with KmlAsc checked, Site.kmz otherwise, or Site.htm for
            ' non-KML output.
            FilNam.Text = Path.ChangeExtension(DwgFull(ActEdt), "." & IIf(KmlAsc.Checked = True, "kml", "kmz"))
        Else
            FilNam.Text = Path.ChangeExtension(DwgFull(ActEdt), "." & "htm")
        End If
        ' Under the debugger the name is replaced by a fixed test path that keeps the chosen
        ' extension.
        If Debugger.IsAttached = True Then FilNam.Text = "D:\Temp\Test" & Path.GetExtension(FilNam.Text)
    End Sub
    Private Sub PrgBak_Click(sender As Object, e As EventArgs)
        ' Back depends on the current page and the output choices. From TabGeo it returns to
        ' TabBeg and disables Back. From TabHtm it goes to TabLea when OutLea is checked, or to
        ' TabGeo when OutGmp is, and otherwise stays put. From TabFin it goes to TabHtm when
        ' either web output is chosen, or else to TabKml, and restores the Next caption. Any other
        ' page is left unchanged, but the title is still refreshed.
        Select Case TabCon.SelectedTab.Name
            Case "TabGeo" : TabCon.SelectedTab = TabBeg : PrgBak.Enabled = False
            Case "TabLea" : TabCon.SelectedTab = TabGeo
            Case "TabHtm"
                If OutLea.Checked = True Then
                    TabCon.SelectedTab = TabLea
                ElseIf OutGmp.Checked = True Then
                    TabCon.SelectedTab = TabGeo
                End If
            Case "TabKml" : TabCon.SelectedTab = TabGeo
            Case "TabFin"
                If OutLea.Checked = True OrElse OutGmp.Checked = True Then
                    TabCon.SelectedTab = TabHtm
                Else
                    TabCon.SelectedTab = TabKml
                End If
                PrgFor.Text = "Next >"
        End Select : Me.Text = OrgCap & " - " & TabCon.SelectedTab.Text
    End Sub

End Class
