' Event handlers for a Windows Forms dialog, hosted in AutoCAD, that sets up a mass-point
' processing run. The run has an optional boundary, distance, elevation, interval and factor
' filters, a class table, and several output targets. Each "App" checkbox handler enables its
' dependent controls. Load restores every setting from the registry and then calls those handlers,
' so enabled states match the restored values; closing writes the same keys back. Boundary picking
' stores sampled points and extents in form-level state, which the start handler checks before it
' sets PrcAct and calls DoProcess.
Imports System.IO

Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

Partial Public Class SurMassPoints
    Inherits System.Windows.Forms.Form


#Region " Control Handlers "

    ''' <summary>
    ''' Takes no input from sender or e, because load calls it with Nothing to sync the boundary
    ''' controls with the restored checkbox.
    ''' </summary>
    Private Sub BndApp_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles BndApp.CheckedChanged
        BndLbl.Enabled = BndApp.Checked
        BndSel.Enabled = BndApp.Checked
        IntLb1.Enabled = BndApp.Checked
        BndSeg.Enabled = BndApp.Checked
    End Sub

    ''' <summary>
    ''' The form is hidden so the user can pick in the drawing, and it is shown again at the end
    ''' whatever the prompt returned.
    ''' </summary>
    Private Sub BndSel_Click(sender As System.Object, e As System.EventArgs) Handles BndSel.Click
        FormHide(ActEdt, Me, False)

        EchoString(ActEdt, "DS> Select a closed Circle, Mline, Polyline or Spline object ...", True)
        Dim PtrOpt As New PromptEntityOptions(vbLf & "DS> Select Boundary: ")
        PtrOpt.SetRejectMessage(vbLf & "DS> Selection Error !!!")

        ' The True argument makes each allowed class an exact match, so only entities of these
        ' listed types are accepted; any other pick shows the reject message.
        PtrOpt.AddAllowedClass(GetType(Autodesk.AutoCAD.DatabaseServices.Circle), True)
        PtrOpt.AddAllowedClass(GetType(Autodesk.AutoCAD.DatabaseServices.Mline), True)

        PtrOpt.AddAllowedClass(GetType(Autodesk.AutoCAD.DatabaseServices.Polyline), True)
        PtrOpt.AddAllowedClass(GetType(Autodesk.AutoCAD.DatabaseServices.Polyline2d), True)
        PtrOpt.AddAllowedClass(GetType(Autodesk.AutoCAD.DatabaseServices.Polyline3d), True)

        PtrOpt.AddAllowedClass(GetType(Autodesk.AutoCAD.DatabaseServices.Spline), True)

        Dim PtrRes As PromptEntityResult = ActEdt.GetEntity(PtrOpt)
        ' Only an OK result changes BndPts and BndExt; a cancelled or empty prompt keeps the
        ' previously assigned boundary.
        Select Case PtrRes.Status
            Case PromptStatus.OK
                Using TR As Transaction = ActDbs.TransactionManager.StartTransaction()
                    Dim ObjEnt As Entity = PtrRes.ObjectId.GetObject(OpenMode.ForRead)
                    ' The boundary is sampled using the BndSeg text converted to a number, and the
                    ' entity is opened read-only inside the transaction.
                    BndPts = Points(ObjEnt, ToDouble(BndSeg.Text))
                    BndExt = ObjEnt.GeometricExtents
                    ' An empty point list leaves the boundary unusable: PrcTog refuses to start
                    ' while the boundary option is checked and BndPts is empty.
                    If BndPts.Count = 0 Then
                        MsgBox("Invalid Selection, Boundary Inactive", MsgBoxStyle.Exclamation, Text)
                    End If
                End Using
        End Select

        FormShow(ActEdt, Me, False)
    End Sub

    Private Sub ClaAll_Click(sender As System.Object, e As System.EventArgs) Handles ClaAll.Click
        ' Column 0 holds the per-class visibility checkbox; this sets it for every row.
        For I As Integer = 0 To ClaGrd.RowCount - 1
            ClaGrd.Item(0, I).Value = True
        Next
    End Sub

    Private Sub ClaGrd_CurrentCellDirtyStateChanged(sender As Object, e As System.EventArgs) Handles ClaGrd.CurrentCellDirtyStateChanged
        ' Commits a checkbox edit at once, so the new value is stored when clicked rather than
        ' only after focus leaves the cell.
        If ClaGrd.IsCurrentCellDirty Then
            If ClaGrd.Columns(ClaGrd.CurrentCell.ColumnIndex).CellType.Equals(GetType(System.Windows.Forms.DataGridViewCheckBoxCell)) Then
                ClaGrd.CommitEdit(DataGridViewDataErrorContexts.Commit)
            End If
        End If
    End Sub

    Private Sub ClaInv_Click(sender As System.Object, e As System.EventArgs) Handles ClaInv.Click
        For I As Integer = 0 To ClaGrd.RowCount - 1
            ' Flips each row's checkbox value using late-bound Not on the cell's Object value.
            ClaGrd.Item(0, I).Value = Not ClaGrd.Item(0, I).Value
        Next
    End Sub

    Private Sub ClaNon_Click(sender As System.Object, e As System.EventArgs) Handles ClaNon.Click
        For I As Integer = 0 To ClaGrd.RowCount - 1
            ClaGrd.Item(0, I).Value = False
        Next
    End Sub

    Private Sub ClaRes_Click(sender As System.Object, e As System.EventArgs) Handles ClaRes.Click
        ' Rebuilds the table as 256 rows for classes 0 to 255, with only class 2 visible by
        ' default; for example, row 2 becomes checked with text "2 " followed by ClassGridName(2).
        ClaGrd.Rows.Clear()
        For llp As Integer = 0 To 255
            Dim ClaNam As String = ClassGridName(llp)
            Dim ClaVsb As Boolean = IIf(llp = 2, True, False)
            Dim ClaLay As String = ClassGridLayer(llp)
            Dim ClaCol As String = ClassGridColor(llp).ToString
            ClaGrd.Rows.Add(New Object() {ClaVsb, llp.ToString & " " & ClaNam, ClaLay, ClaCol})
        Next
        ' Clearing the current cell leaves no row selected after the rebuild.
        ClaGrd.CurrentCell = Nothing
    End Sub

    Private Sub DisApp_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles DisApp.CheckedChanged
        DisLb1.Enabled = DisApp.Checked
        DisTol.Enabled = DisApp.Checked
        DisLb2.Enabled = DisApp.Checked
        DisRel.Enabled = DisApp.Checked
        DisMod.Enabled = DisApp.Checked
    End Sub

    Private Sub ElvApp_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles ElvApp.CheckedChanged
        MinLbl.Enabled = ElvApp.Checked
        ElvMin.Enabled = ElvApp.Checked
        MaxLbl.Enabled = ElvApp.Checked
        ElvMax.Enabled = ElvApp.Checked
    End Sub

    Private Sub ExtSel_Click(sender As System.Object, e As System.EventArgs) Handles ExtSel.Click
        ' Export filters from the cloud, grid and TIN modules are merged and sorted. That sorted
        ' order is what the FilterIndex mapping below relies on.
        Dim AllFilters As New List(Of String)

        AllFilters.AddRange(CloudSupport.CldExportFilters.ToArray)
        AllFilters.AddRange(GridSupport.GrdExportFilters.ToArray)
        AllFilters.AddRange(TinSupport.TinExportFilters.ToArray)
        AllFilters.Sort()

        Using Dia As New SaveFileDialog
            Dia.Filter = ExtFilters(AllFilters)
            Dia.Title = "Specify Output File"

            If Dia.ShowDialog = DialogResult.OK Then
                Dim Dup As Boolean = False
                For I As Integer = 0 To PrcGrd.RowCount - 1
                    ' Case-insensitive comparison of each source row's folder plus file against
                    ' the chosen name, so the output cannot be one of the listed sources.
                    Dim Pth As String = PrcGrd.Item("PthNam", I).Value.ToString.ToUpper
                    Dim Fil As String = PrcGrd.Item("FilNam", I).Value.ToString.ToUpper
                    Dim Nam As String = Pth & "\" & Fil
                    If Nam = Dia.FileName.ToUpper Then
                        Dup = True
                        Exit For
                    End If
                Next

                If Not Dup Then
                    ExtFil.Text = Dia.FileName
                    ' FilterIndex is 1-based, and index 1 derives the option from the file name.
                    ' Higher indexes map to AllFilters shifted by two, so index 3 selects
                    ' AllFilters(1).
                    FilOpt = GridSupport.GrdOutputOption(If(Dia.FilterIndex > 1, AllFilters(Dia.FilterIndex - 2), Dia.FileName))
                    OutFmt = ComSupport.ExportType(ExtFil.Text)
                    ' Grid size is only editable when the chosen file's export type is GRD.
                    GrdSiz.Enabled = IIf(OutFmt = "GRD", True, False)
                Else
                    MsgBox("The designated File is one of the source files in the list at top!" & vbCrLf & "This file selection was ignored, please try again.", MsgBoxStyle.Critical)
                    ExtFil.Text = ""
                End If
            End If
        End Using
    End Sub

    Private Sub FacApp_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles FacApp.CheckedChanged
        AppLbl.Enabled = FacApp.Checked
        FacOpt.Enabled = FacApp.Checked
        ValLbl.Enabled = FacApp.Checked
        FacVal.Enabled = FacApp.Checked
    End Sub

    Private Sub IntApp_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles IntApp.CheckedChanged
        IntLb2.Enabled = IntApp.Checked
        IntVal.Enabled = IntApp.Checked
        TolLbl.Enabled = IntApp.Checked
        IntTol.Enabled = IntApp.Checked
    End Sub

    ''' <summary>
    ''' Persists every option under "C3DTools" and ObjKey, using the same value names that load
    ''' reads, then saves the class table.
    ''' </summary>
    Private Sub MainForm_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        '  Registry saving
        Call RegPutValue("C3DTools", ObjKey, "BndApp", BndApp.Checked)
        Call RegPutValue("C3DTools", ObjKey, "BndSeg", BndSeg.Value)
        Call RegPutValue("C3DTools", ObjKey, "DisApp", DisApp.Checked)
        Call RegPutValue("C3DTools", ObjKey, "DisTol", DisTol.Value)
        Call RegPutValue("C3DTools", ObjKey, "DisRel", DisRel.Text)
        Call RegPutValue("C3DTools", ObjKey, "DisMod", DisMod.Text)
        Call RegPutValue("C3DTools", ObjKey, "ElvApp", ElvApp.Checked)
        Call RegPutValue("C3DTools", ObjKey, "ElvMin", ElvMin.Value)
        Call RegPutValue("C3DTools", ObjKey, "ElvMax", ElvMax.Value)
        Call RegPutValue("C3DTools", ObjKey, "GrdSiz", GrdSiz.Value)
        Call RegPutValue("C3DTools", ObjKey, "IntApp", IntApp.Checked)
        Call RegPutValue("C3DTools", ObjKey, "IntVal", IntVal.Value)
        Call RegPutValue("C3DTools", ObjKey, "IntTol", IntTol.Value)
        Call RegPutValue("C3DTools", ObjKey, "FacApp", FacApp.Checked)
        Call RegPutValue("C3DTools", ObjKey, "FacOpt", FacOpt.Text)
        Call RegPutValue("C3DTools", ObjKey, "FacVal", FacVal.Value)
        Call RegPutValue("C3DTools", ObjKey, "OutFil", OutFil.Checked)
        Call RegPutValue("C3DTools", ObjKey, "OutGrd", OutGrd.Checked)
        Call RegPutValue("C3DTools", ObjKey, "OutPst", OutPst.Checked)
        Call RegPutValue("C3DTools", ObjKey, "OutPts", OutPts.Checked)
        Call RegPutValue("C3DTools", ObjKey, "OutTin", OutTin.Checked)
        Call RegPutValue("C3DTools", ObjKey, "PntLay", PntLay.Text)

        Call ClassGridSave()

    End Sub

    Private Sub MainForm_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' Works from any control because load sets KeyPreview, letting the form see keys first.
        If e.KeyCode = Keys.Escape Then
            Close()
        End If
    End Sub

    Private Sub MainForm_Load(sender As System.Object, e As System.EventArgs) Handles Me.Load

        If DarkTheme(ActEdt) Then
            SetDark(Me)
        End If

        ' The "C3DTools" title prefix is added only when no debugger is attached.
        If System.Diagnostics.Debugger.IsAttached = False Then
            Text = "C3DTools " & Text
        End If

        '  Registry extraction
        BndApp.Checked = RegGetValue("C3DTools", ObjKey, "BndApp", False)
        BndSeg.Value = RegGetValue("C3DTools", ObjKey, "BndSeg", -1.0)
        DisApp.Checked = RegGetValue("C3DTools", ObjKey, "DisApp", False)
        DisTol.Value = RegGetValue("C3DTools", ObjKey, "DisTol", 2.0)
        DisRel.Text = RegGetValue("C3DTools", ObjKey, "DisRel", "Last")
        DisMod.Text = RegGetValue("C3DTools", ObjKey, "DisMod", "2D")
        ElvApp.Checked = RegGetValue("C3DTools", ObjKey, "ElvApp", False)
        ElvMin.Value = RegGetValue("C3DTools", ObjKey, "ElvMin", -32767.0)
        ElvMax.Value = RegGetValue("C3DTools", ObjKey, "ElvMax", 32767.0)
        GrdSiz.Value = RegGetValue("C3DTools", ObjKey, "GrdSiz", 10.0)
        IntApp.Checked = RegGetValue("C3DTools", ObjKey, "IntApp", False)
        IntVal.Value = RegGetValue("C3DTools", ObjKey, "IntVal", 0.25)
        IntTol.Value = RegGetValue("C3DTools", ObjKey, "IntTol", 0.015)
        FacApp.Checked = RegGetValue("C3DTools", ObjKey, "FacApp", False)
        FacOpt.Text = RegGetValue("C3DTools", ObjKey, "FacOpt", "None")
        FacVal.Value = RegGetValue("C3DTools", ObjKey, "FacVal", 1.0)
        OutFil.Checked = RegGetValue("C3DTools", ObjKey, "OutFil", False)
        OutGrd.Checked = RegGetValue("C3DTools", ObjKey, "OutGrd", False)
        OutPst.Checked = RegGetValue("C3DTools", ObjKey, "OutPst", False)
        OutPts.Checked = RegGetValue("C3DTools", ObjKey, "OutPts", False)
        OutTin.Checked = RegGetValue("C3DTools", ObjKey, "OutTin", True)
        PntLay.Text = RegGetValue("C3DTools", ObjKey, "PntLay", "POINTS")

        ' Handlers are called directly because assigning Checked to its current value raises no
        ' CheckedChanged, which would leave enabled states stale.
        BndApp_CheckedChanged(Nothing, Nothing)
        DisApp_CheckedChanged(Nothing, Nothing)
        ElvApp_CheckedChanged(Nothing, Nothing)
        FacApp_CheckedChanged(Nothing, Nothing)
        IntApp_CheckedChanged(Nothing, Nothing)

        Using T As Transaction = ActDbs.TransactionManager.StartTransaction()
            ' The drawing code decides whether project details are appended to the title. Without
            ' a valid code, the coordinate system column is hidden and TbrSys is disabled.
            DwgCod = Project.DwgCodeGet
            If DwgCod.IsValid Then
                Dim Rec As Project.PrjDatRec = Project.SystemDetails(DwgCod)
                Text &= " - " & Project.DisplayDescription(Rec)
            Else
                PrcGrd.Columns("CrdSys").Visible = False
                TbrSys.Enabled = False
            End If
            T.Commit()
        End Using

        ' Syncs the output controls with the restored output checkboxes.
        OutMth_CheckedChanged(Nothing, Nothing)

        ' The surface and grid names both start from the same DateTimeKey value.
        TinNam.Text = DateTimeKey(Nothing)
        GrdNam.Text = TinNam.Text

        StaLab.Text = "Ready"

        Call ClassGridInit()

        '  Keyboard Response
        KeyPreview = True

        ' IsInit is cleared only after all initial values and the class table are set.
        IsInit = False
    End Sub

    ''' <summary>
    ''' Single handler for all five output checkboxes, enabling each target's name, file or layer
    ''' controls from its own checkbox.
    ''' </summary>
    Private Sub OutMth_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OutGrd.CheckedChanged, OutTin.CheckedChanged, OutPts.CheckedChanged, OutFil.CheckedChanged, OutPst.CheckedChanged
        TinNam.Enabled = OutTin.Checked
        GrdNam.Enabled = OutGrd.Checked
        GrdSiz.Enabled = OutGrd.Checked
        PntLay.Enabled = OutPts.Checked
        ExtFil.Enabled = OutFil.Checked
        ExtSel.Enabled = OutFil.Checked
        PstFil.Enabled = OutPst.Checked
        PstSel.Enabled = OutPst.Checked
    End Sub

    Private Sub PrcTog_Click(sender As System.Object, e As System.EventArgs) Handles PrcTog.Click
        ' PrcAct doubles as the start/stop state: while idle, a click validates and starts; while
        ' active, it stops.
        If Not PrcAct Then
            '   Verifications
            Dim ErrVld As Boolean = True
            Dim ErrMsg As String = ""
            ' Checks run in order (sources, then boundary, then output names), and only the first
            ' failure is reported.
            If PrcGrd.Rows.Count = 0 Then
                ErrMsg = "No Source Files Selected"
                ErrVld = False
            End If
            If ErrVld Then
                If BndApp.Checked And BndPts.Count = 0 Then
                    ErrMsg = "No Boundary Points Assigned"
                    ErrVld = False
                End If
            End If
            If ErrVld Then
                ' Among outputs, only the first missing name in TIN, export file, post-process
                ' order is reported.
                If OutTin.Checked And Not TinNam.Text.IsValid Then
                    ErrMsg = "No Surface Name Designated"
                    ErrVld = False
                ElseIf OutFil.Checked And Not ExtFil.Text.IsValid Then
                    ErrMsg = "No Output File Name Specified"
                    ErrVld = False
                ElseIf OutPst.Checked And Not PstFil.Text.IsValid Then
                    ErrMsg = "No Post Process File Specified"
                    ErrVld = False
                End If
            End If

            If ErrVld Then
                ' The three progress bars are reset, and PrcAct is set before DoProcess is called.
                SetValue(CurPro, 0)
                SetValue(OvrPro, 0)
                SetValue(OutPro, 0)
                PrcTog.Text = "Stop"
                PrcAct = True
                DoProcess()
            Else
                MsgBox(ErrMsg, MsgBoxStyle.Exclamation, "Mass Points Processor")
                Return
            End If
        Else
            ' The stop branch only relabels the button and clears PrcAct; DoEvents then processes
            ' pending window messages.
            PrcTog.Text = "Start"
            PrcAct = False
            DoEvents()
        End If
    End Sub

    Private Sub PstSel_Click(sender As System.Object, e As System.EventArgs) Handles PstSel.Click
        Using Dia As New SaveFileDialog
            Dia.Filter = "MassPoints Zip Database (*.mpz)|*.mpz"
            Dia.Title = "Specify Output File"

            If Dia.ShowDialog() = DialogResult.OK Then
                ' GetTempPath ends with a separator, so C:\out\site.mpz maps to the folder
                ' MPZ-site inside the temp folder.
                Dim Nam As String = Path.GetFileNameWithoutExtension(Dia.FileName)
                Dim Fol As String = Path.GetTempPath() & "MPZ-" & Nam
                ' Any existing cache folder with that base name is deleted recursively so nothing
                ' from an earlier run is left behind.
                If Directory.Exists(Fol) Then
                    Directory.Delete(Fol, True)
                    EchoString(ActEdt, "DS> MassPoints cache folder for [" & Nam & "] removed.", True)
                End If

                PstFil.Text = Dia.FileName
            End If
        End Using
    End Sub

#End Region

End Class 'SurMassPoints
