' Runs the traverse entry window inside AutoCAD, with one grid row per observation and a second
' grid that lists the points used for closure checks. Grid rows come from a field data file, from
' typing, or from the shared grid helpers, and CoordCalc fills the Raw coordinate columns either
' in one pass from row 0 or row by row as the user leaves a row. Saving writes every column to a
' .drd text file, or only point numbers, Raw coordinates and descriptions to one of the coordinate
' formats. Option check boxes and layer choices are read from the registry in MainForm_Load before
' MenuReact applies them, and they are written back in MainForm_FormClosing.
Option Explicit On

Imports System.Text
Imports System.IO

Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

Partial Public Class PntAddTraverse
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Code below finds these columns by the strings "BakPnt", "BalNor" and so on, so those strings
    ''' must match the column names in the grid.
    ''' </summary>
    Friend WithEvents BakPnt As DataGridViewTextBoxColumn
    Friend WithEvents HorAng As DataGridViewTextBoxColumn
    Friend WithEvents VerAng As DataGridViewTextBoxColumn
    Friend WithEvents SlpDis As DataGridViewTextBoxColumn
    Friend WithEvents InsHgt As DataGridViewTextBoxColumn
    Friend WithEvents RodHgt As DataGridViewTextBoxColumn
    Friend WithEvents StoPnt As DataGridViewTextBoxColumn
    Friend WithEvents RawNor As DataGridViewTextBoxColumn
    Friend WithEvents RawEas As DataGridViewTextBoxColumn
    Friend WithEvents RawElv As DataGridViewTextBoxColumn
    ''' <summary>
    ''' The three Bal columns are blanked and hidden each time coordinates are recalculated from the
    ''' first row.
    ''' </summary>
    Friend WithEvents BalNor As DataGridViewTextBoxColumn
    Friend WithEvents BalEas As DataGridViewTextBoxColumn
    Friend WithEvents BalElv As DataGridViewTextBoxColumn
    Friend WithEvents PntDes As DataGridViewTextBoxColumn

    ''' <summary>
    ''' The grid is disabled for the whole pass because WrkGrd_RowValidating runs CoordCalc only
    ''' while the grid is enabled, so no per-row recalculation can start during the full one.
    ''' </summary>
    Private Sub CalCrd_Click(sender As Object, e As EventArgs)

        WrkGrd.Enabled = False

        ' Starting at row 0 recomputes every row, so any Bal values left from an earlier result no
        ' longer match and are cleared below.
        CoordCalc(0)

        For Row As Integer = 0 To WrkGrd.Rows.Count - 1

            WrkGrd.Item("BalNor", Row).Value = ""
            WrkGrd.Item("BalEas", Row).Value = ""
            WrkGrd.Item("BalElv", Row).Value = ""

        Next Row

        WrkGrd.Columns("BalNor").Visible = False
        WrkGrd.Columns("BalEas").Visible = False
        WrkGrd.Columns("BalElv").Visible = False

        ' Re-enabling only after the Bal columns are reset lets per-row recalculation on
        ' validation resume.
        WrkGrd.Enabled = True

        WrkGrd.Focus()

    End Sub

    ''' <summary>
    ''' Each option is stored under "C3DTools" and ObjKey with the same names MainForm_Load reads.
    ''' The ShoCom box is stored under "ImpCom", and both methods must keep that pairing.
    ''' </summary>
    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs)

        RegPutValue("C3DTools", ObjKey, "ColBsp", ColBsp.Checked)
        RegPutValue("C3DTools", ObjKey, "ColVer", ColVer.Checked)
        RegPutValue("C3DTools", ObjKey, "ColIns", ColIns.Checked)
        RegPutValue("C3DTools", ObjKey, "ColRod", ColRod.Checked)
        RegPutValue("C3DTools", ObjKey, "ColNor", ColNor.Checked)
        RegPutValue("C3DTools", ObjKey, "ColEas", ColEas.Checked)
        RegPutValue("C3DTools", ObjKey, "ColElv", ColElv.Checked)
        RegPutValue("C3DTools", ObjKey, "ColDes", ColDes.Checked)
        RegPutValue("C3DTools", ObjKey, "PrcEnt", PrcEnt.Checked)
        RegPutValue("C3DTools", ObjKey, "AutRow", AutRow.Checked)
        RegPutValue("C3DTools", ObjKey, "ImpCom", ShoCom.Checked)
        RegPutValue("C3DTools", ObjKey, "PltTrp", PltTrp.Checked)
        RegPutValue("C3DTools", ObjKey, "PltTp1", PltTp1.Text)
        RegPutValue("C3DTools", ObjKey, "PltTrl", PltTrl.Checked)
        RegPutValue("C3DTools", ObjKey, "PltTl1", PltTl1.Text)
        RegPutValue("C3DTools", ObjKey, "PltSsp", PltSsp.Checked)
        RegPutValue("C3DTools", ObjKey, "PltSp1", PltSp1.Text)
        RegPutValue("C3DTools", ObjKey, "PltSsl", PltSsl.Checked)
        RegPutValue("C3DTools", ObjKey, "PltSl1", PltSl1.Text)
        RegPutValue("C3DTools", ObjKey, "DisScl", DisScl.Text)

    End Sub

    ''' <summary>
    ''' Works for any focused control because MainForm_Load sets KeyPreview, so the form sees key
    ''' presses first.
    ''' </summary>
    Private Sub MainForm_KeyDown(sender As Object, e As KeyEventArgs)

        If e.KeyCode = Keys.Escape Then Close()

    End Sub

    ''' <summary>
    ''' The "C3DTools " prefix is added to the caption only when no debugger is attached.
    ''' </summary>
    Private Sub MainForm_Load(sender As Object, e As EventArgs)

        If DarkTheme(ActEdt) = True Then Call SetDark(Me)
        Text = FrmCap
        If Debugger.IsAttached = False Then Text = "C3DTools " & Text

        ' Each value is read under the name FormClosing writes, and the last argument is the
        ' default given with it.
        ColBsp.Checked = RegGetValue("C3DTools", ObjKey, "ColBsp", True)
        ColVer.Checked = RegGetValue("C3DTools", ObjKey, "ColVer", True)
        ColIns.Checked = RegGetValue("C3DTools", ObjKey, "ColIns", True)
        ColRod.Checked = RegGetValue("C3DTools", ObjKey, "ColRod", True)
        ColNor.Checked = RegGetValue("C3DTools", ObjKey, "ColNor", True)
        ColEas.Checked = RegGetValue("C3DTools", ObjKey, "ColEas", True)
        ColElv.Checked = RegGetValue("C3DTools", ObjKey, "ColElv", True)
        ColDes.Checked = RegGetValue("C3DTools", ObjKey, "ColDes", True)
        PrcEnt.Checked = RegGetValue("C3DTools", ObjKey, "PrcEnt", False)
        AutRow.Checked = RegGetValue("C3DTools", ObjKey, "AutRow", False)
        ShoCom.Checked = RegGetValue("C3DTools", ObjKey, "ImpCom", False)
        PltTrp.Checked = RegGetValue("C3DTools", ObjKey, "PltTrp", True)
        PltTp1.Text = RegGetValue("C3DTools", ObjKey, "PltTp1", "Traverse")
        PltTrl.Checked = RegGetValue("C3DTools", ObjKey, "PltTrl", True)
        PltTl1.Text = RegGetValue("C3DTools", ObjKey, "PltTl1", "Traverse")
        PltSsp.Checked = RegGetValue("C3DTools", ObjKey, "PltSsp", True)
        PltSp1.Text = RegGetValue("C3DTools", ObjKey, "PltSp1", "Traverse")
        PltSsl.Checked = RegGetValue("C3DTools", ObjKey, "PltSsl", False)
        PltSl1.Text = RegGetValue("C3DTools", ObjKey, "PltSl1", "Traverse")
        DisScl.Text = RegGetValue("C3DTools", ObjKey, "DisScl", "1.00")

        ' The drawing's layer and linetype names fill the plot combo boxes inside a committed
        ' transaction. Both linetype boxes start at "Continuous" whatever was chosen last time,
        ' because their text is not stored.
        Using Trans = ActDbs.TransactionManager.StartTransaction

            ModelSpace(ActDbs, OpenMode.ForWrite)

            Dim LayNam() As String = LayerList(ActDbs, False).ToArray
            Dim LinNam() As String = LtypeList(ActDbs, False).ToArray

            PltTp1.Items.AddRange(LayNam)
            PltTl1.Items.AddRange(LayNam)
            PltTl2.Items.AddRange(LinNam)
            PltTl2.Text = "Continuous"

            PltSp1.Items.AddRange(LayNam)
            PltSl1.Items.AddRange(LayNam)
            PltSl2.Items.AddRange(LinNam)
            PltSl2.Text = "Continuous"

            Trans.Commit()

        End Using

        ' Header clicks never re-sort rows, so the rows keep the order they were entered or loaded
        ' in, which the row-indexed CoordCalc calls depend on.
        For Col As Integer = 0 To WrkGrd.Columns.Count - 1

            WrkGrd.Columns(Col).SortMode = DataGridViewColumnSortMode.NotSortable

        Next Col

        ' Runs after the check boxes are loaded so the columns open with the saved visibility.
        Call MenuReact(Nothing, Nothing)

        KeyPreview = True

    End Sub

    ''' <summary>
    ''' Shared handler that ignores its arguments, which lets Load and TbrNew_Click call it with
    ''' Nothing. BakPnt, VerAng and the other optional columns each follow one check box.
    ''' </summary>
    Private Sub MenuReact(sender As Object, e As EventArgs)

        WrkGrd.Columns("BakPnt").Visible = ColBsp.Checked
        WrkGrd.Columns("VerAng").Visible = ColVer.Checked
        WrkGrd.Columns("InsHgt").Visible = ColIns.Checked
        WrkGrd.Columns("RodHgt").Visible = ColRod.Checked
        WrkGrd.Columns("RawNor").Visible = ColNor.Checked
        WrkGrd.Columns("RawEas").Visible = ColEas.Checked
        WrkGrd.Columns("RawElv").Visible = ColElv.Checked
        WrkGrd.Columns("PntDes").Visible = ColDes.Checked

    End Sub

    ''' <summary>
    ''' Row editing is handed to the shared grid helpers, and the WrkGrd and CloGrd buttons use the
    ''' same calls.
    ''' </summary>
    Private Sub RowAdd_Click(sender As Object, e As EventArgs)

        Call SupExtDataGrid.RowAdd(WrkGrd)

    End Sub

    Private Sub RowDel_Click(sender As Object, e As EventArgs)

        Call SupExtDataGrid.RowDelete(WrkGrd)

    End Sub

    Private Sub RowIns_Click(sender As Object, e As EventArgs)

        Call SupExtDataGrid.RowInsert(WrkGrd)

    End Sub

    Private Sub RowMdn_Click(sender As Object, e As EventArgs)

        Call SupExtDataGrid.MoveRowsDown(WrkGrd)

    End Sub

    Private Sub RowMup_Click(sender As Object, e As EventArgs)

        Call SupExtDataGrid.MoveRowsUp(WrkGrd)

    End Sub

    ''' <summary>
    ''' Shows or hides only rows whose ShtCod cell is "--", leaving every other row as it is. The
    ''' loop stops at Count - 2 and leaves out the last grid row, as the save routine does.
    ''' Suspending layout avoids a redraw for each row.
    ''' </summary>
    Private Sub ShoCom_Click(sender As Object, e As EventArgs)

        Me.WrkGrd.SuspendLayout()

        ProgressInit(ActEdt, "Evaluating:", WrkGrd.Rows.Count - 2)

        For Row As Integer = 0 To WrkGrd.Rows.Count - 2

            If WrkGrd.Item("ShtCod", Row).Value = "--" Then

                WrkGrd.Rows(Row).Visible = ShoCom.Checked

            End If

            ProgressBump(ActEdt)

        Next Row

        ProgressStop(ActEdt)

        WrkGrd.ResumeLayout()

    End Sub

    ''' <summary>
    ''' The filter lists every readable extension in one combined entry first, then one entry per
    ''' format.
    ''' </summary>
    Private Sub TbrOpn_Click(sender As Object, e As EventArgs)

        Dim FilExp As New OpenFileDialog

        FilExp.Filter = "All Supported Formats|*.drd;*.lup;*.prj;*.fbk;*.gsi;*.gts7;*.rw5;*.sdr|AASHTO SDMS Project (*.prj)|*.prj|" &
        "Autodesk Fieldbook (*.fbk)|*.fbk|" &
        "AlreMex Raw Data (*.drd)|*.drd|" &
        "Leica GSI Raw File (*.gsi)|*.gsi|" &
        "MinePro Loop File (*.lup)|*.lup|" &
        "Sokkia SDR File (*.sdr)|*.sdr|" &
        "Topcon FC-6/GTS-7 File (*.gts7)|*.gts7|" &
        "Tripod Data Systems (*.rw5)|*.rw5"

        FilExp.Title = "Select Data Source"

        If FilExp.ShowDialog = DialogResult.OK Then

            ' Pending window messages are processed before the load so the closed dialog is
            ' repainted first.
            SupGenSystem.DoEvents()

            Call FileLoad(FilExp.FileName)
            ' CurFil and the caption are set only after FileLoad returns.
            CurFil = FilExp.FileName
            Text = FrmCap & " - [" & CurFil & "]"

        End If

        WrkGrd.Focus()
        ' Clearing the current cell leaves no cell selected after the load.
        WrkGrd.CurrentCell = Nothing

    End Sub

    ''' <summary>
    ''' The grid is disabled while its rows are cleared, then the caption and CurFil are reset so no
    ''' file is shown as open.
    ''' </summary>
    Private Sub TbrNew_Click(sender As Object, e As EventArgs)

        WrkGrd.Enabled = False
        WrkGrd.Rows.Clear()

        Call MenuReact(Nothing, Nothing)

        Text = FrmCap

        WrkGrd.Enabled = True
        WrkGrd.Focus()
        CurFil = ""

    End Sub

    ''' <summary>
    ''' A save happens only when the grid has rows. The chosen extension, upper-cased without its
    ''' dot, picks the format.
    ''' </summary>
    Private Sub TbrSav_Click(sender As Object, e As EventArgs)

        If WrkGrd.Rows.Count > 0 Then

            Dim FilExp As New SaveFileDialog

            FilExp.Filter = "AlreMex Raw Data (*.drd)|*.drd|" &
            "Autodesk Uploadable File (COORDS ONLY)|*.auf|" &
            "Carlson Survey/SurvCADD CRD (COORDS ONLY)|*.crd|" &
            "Tripod Data Systems CR5 (COORDS ONLY)|*.cr5"

            FilExp.Title = "Create Data File"
            FilExp.FilterIndex = 0
            FilExp.OverwritePrompt = False

            If FilExp.ShowDialog = DialogResult.OK Then

                Dim FilNam As String = FilExp.FileName
                Dim FilExt As String = Path.GetExtension(FilNam).ToUpper.Replace(".", "")

                If FilExt = "DRD" Then

                    Using File As New StreamWriter(FilNam, False, Encoding.Default)

                        ' The .drd layout is a header line, a count line, then one line per row.
                        ' The count is Count - 1, so a grid of 4 rows writes "3" followed by 3
                        ' data lines.
                        File.WriteLine("AlreMex RawData 1.0")
                        File.WriteLine(Format(WrkGrd.Rows.Count - 1))

                        For Rows As Integer = 0 To WrkGrd.Rows.Count - 2

                            Dim DatLin As String = ""

                            For Cols As Integer = 0 To WrkGrd.Columns.Count - 1

                                ' A separator goes before every column except the first, so N
                                ' columns give N - 1 separators, and an empty cell still keeps its
                                ' place.
                                DatLin = DatLin & IIf(Cols = 0, "", "¦")
                                DatLin &= Trim(WrkGrd.Item(Cols, Rows).Value)

                            Next Cols

                            File.WriteLine(DatLin)

                        Next Rows

                        File.Close()

                    End Using

                    ' Only a .drd save becomes the current file shown in the caption.
                    CurFil = FilNam
                    Text = FrmCap & " - [" & CurFil & "]"

                Else

                    ' For the coordinate formats, each row becomes a SurveyPoint built from
                    ' StoPnt, the Raw columns and PntDes. PntDes supplies both descriptions, and a
                    ' False result from PntFileWrite is reported in a message box.
                    Dim SurPnt As New List(Of SurveyPoint)

                    For Rows As Integer = 0 To WrkGrd.Rows.Count - 2

                        Dim NewPnt As New SurveyPoint

                        NewPnt.Point = WrkGrd.Item("StoPnt", Rows).Value
                        NewPnt.Northing = WrkGrd.Item("RawNor", Rows).Value
                        NewPnt.Easting = WrkGrd.Item("RawEas", Rows).Value
                        NewPnt.Elevation = WrkGrd.Item("RawElv", Rows).Value
                        NewPnt.RawDescription = WrkGrd.Item("PntDes", Rows).Value
                        NewPnt.FullDescription = WrkGrd.Item("PntDes", Rows).Value
                        SurPnt.Add(NewPnt)

                    Next Rows

                    If PntFileWrite(FilNam, SurPnt) = False Then MsgBox("Error Writing File", vbExclamation, FrmCap)

                End If

            End If

        End If

        WrkGrd.Focus()

    End Sub

    Private Sub TbrCut_Click(sender As Object, e As EventArgs)

        Call SupExtDataGrid.Cut(WrkGrd)

    End Sub

    Private Sub TbrCpy_Click(sender As Object, e As EventArgs)

        Call SupExtDataGrid.Copy(WrkGrd)

    End Sub

    Private Sub TbrExl_Click(sender As Object, e As EventArgs)

        Call SupExtDataGrid.SendToExcel(WrkGrd, False)

    End Sub

    Private Sub TbrHlp_Click(sender As Object, e As EventArgs)

        Call ShowHelp(ActEdt, ObjKey)

    End Sub

    Private Sub TbrPrt_Click(sender As Object, e As EventArgs)

        Call SupExtDataGrid.SendToBrowser(WrkGrd)

    End Sub

    Private Sub TbrPst_Click(sender As Object, e As EventArgs)

        Call SupExtDataGrid.Paste(WrkGrd)

    End Sub

    Private Sub TbrTbl_Click(sender As Object, e As EventArgs)

        Call SupExtDataGrid.SendToTable(WrkGrd)

    End Sub

    Private Sub TbrWrd_Click(sender As Object, e As EventArgs)

        Call SupExtDataGrid.SendToWord(WrkGrd, False)

    End Sub

    ''' <summary>
    ''' Commits an edit as soon as the cell changes, so a toggled cell has its new value at once
    ''' instead of when focus leaves it.
    ''' </summary>
    Private Sub WrkGrd_CurrentCellDirtyStateChanged(sender As Object, e As EventArgs)

        If WrkGrd.IsCurrentCellDirty Then

            WrkGrd.CommitEdit(DataGridViewDataErrorContexts.Commit)

        End If

    End Sub

    ''' <summary>
    ''' New rows start with RecTog set to True.
    ''' </summary>
    Private Sub WrkGrd_DefaultValuesNeeded(sender As Object, e As DataGridViewRowEventArgs)

        e.Row.Cells("RecTog").Value = True

    End Sub

    ''' <summary>
    ''' With PrcEnt checked, leaving a row recalculates from the next row. For example, leaving row
    ''' 4 calls CoordCalc(5). The Enabled test skips this while CalCrd_Click or TbrNew_Click has the
    ''' grid disabled.
    ''' </summary>
    Private Sub WrkGrd_RowValidating(sender As Object, e As DataGridViewCellCancelEventArgs)

        If PrcEnt.Checked = True Then

            If WrkGrd.Enabled = True Then

                Call CoordCalc(e.RowIndex + 1)

            End If

        End If

    End Sub

    Private Sub CloAdd_Click(sender As Object, e As EventArgs)

        Call SupExtDataGrid.RowAdd(CloGrd)

    End Sub

    ''' <summary>
    ''' Begin, end and compare numbers are required. The nested tests report the first one missing
    ''' and compute nothing.
    ''' </summary>
    Private Sub CloCal_Click(sender As Object, e As EventArgs)

        Dim CloDst As Double
        Dim CloNrt As Double
        Dim CloEst As Double
        Dim CurLoc As Point3d
        Dim PntLoc As Point3d

        If BegNum.Text.Length > 0 Then

            If EndNum.Text.Length > 0 Then

                If CmpNum.Text.Length > 0 Then

                    ' Walks the CloGrd rows except the last, looks up each point in TrvPts, and
                    ' adds each leg's length to CloDst. The first row only sets the starting
                    ' location.
                    For Row As Integer = 0 To CloGrd.RowCount - 2

                        PntLoc = PointList.LocationOf(TrvPts, CloGrd.Item(0, Row).Value)

                        If Row > 0 Then

                            CloDst = CloDst + Distance(CurLoc, PntLoc, False)
                            CloNrt = CloNrt + Math.Abs(PntLoc.Y - CurLoc.Y)
                            CloEst = CloEst + Math.Abs(PntLoc.X - CurLoc.X)

                        End If

                        CurLoc = PntLoc

                    Next Row

                    Dim BegLoc As Point3d = PointList.LocationOf(TrvPts, BegNum.Text)
                    Dim EndLoc As Point3d = PointList.LocationOf(TrvPts, EndNum.Text)
                    Dim CmpLoc As Point3d = PointList.LocationOf(TrvPts, CmpNum.Text)

                    ' The northing, easting and elevation differences run from the begin point to
                    ' the end point. CloErr is their horizontal separation, to 6 decimals, and
                    ' CloDis is the walked length, to 3.
                    CloNor.Text = Format(EndLoc.Y - BegLoc.Y, FormatStr(6, False))
                    CloEas.Text = Format(EndLoc.X - BegLoc.X, FormatStr(6, False))
                    CloElv.Text = Format(EndLoc.Z - BegLoc.Z, FormatStr(6, False))
                    CloAzi.Text = FmtDmsAng(Azimuth(EndLoc, BegLoc), 0)
                    CloErr.Text = Format(Distance(EndLoc, BegLoc, False), FormatStr(6, False))
                    CloDis.Text = Format(CloDst, FormatStr(3, False))

                    ' The ratio is walked length over misclosure. For example, 1500 over 0.05
                    ' gives 30000 and shows "1/30,000". Values above a million are capped, and a
                    ' zero misclosure shows "1/Infinity" rather than dividing.
                    Dim OveDis As Double = Distance(EndLoc, BegLoc, False)

                    If OveDis > 0 Then

                        Dim RawRat As Double = CloDst / OveDis

                        If RawRat > 1000000 Then

                            CloRat.Text = "1/1,000,000+"

                        Else

                            CloRat.Text = "1/" & Format(RawRat, "#,###,###")

                        End If

                    Else

                        CloRat.Text = "1/Infinity"

                    End If

                    ' An angle is shown only when both foresight fields pass IsValid. It is the
                    ' azimuth from the compare point to its foresight minus the azimuth from the
                    ' end point to its foresight.
                    If IsValid(EndFor.Text) = True And IsValid(CmpFor.Text) = True Then

                        Dim BegAzi As Double = Azimuth(PointList.LocationOf(TrvPts, EndNum.Text), PointList.LocationOf(TrvPts, EndFor.Text))
                        Dim CmpAzi As Double = Azimuth(PointList.LocationOf(TrvPts, CmpNum.Text), PointList.LocationOf(TrvPts, CmpFor.Text))

                        CloAng.Text = FmtDmsAng(CmpAzi - BegAzi, 0)

                    End If

                Else

                    MsgBox("Compare Number not Specified", vbExclamation, FrmCap)

                End If

            Else

                MsgBox("Ending Number not Specified", vbExclamation, FrmCap)

            End If

        Else

            MsgBox("Begin Number not Specified", vbExclamation, FrmCap)

        End If

    End Sub

    ''' <summary>
    ''' Empties the closure grid, then calls ClosureClear.
    ''' </summary>
    Private Sub CloClr_Click(sender As Object, e As EventArgs)

        CloGrd.Rows.Clear()

        Call ClosureClear()

    End Sub

    Private Sub CloDel_Click(sender As Object, e As EventArgs)

        Call SupExtDataGrid.RowDelete(CloGrd)

    End Sub

    Private Sub CloIns_Click(sender As Object, e As EventArgs)

        Call SupExtDataGrid.RowInsert(CloGrd)

    End Sub

End Class
