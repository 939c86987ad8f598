' Imports survey point files chosen by the user into the active drawing. The open dialog and the
' move buttons build an ordered grid of file names and folders. Accept reads each file in grid
' order. When matching is on, it keeps only points inside a coordinate window, a number range and
' a description pattern. It can then offset numeric point numbers and flatten elevations, and
' hands each file's survey points to Points.Add under a group name, all inside one transaction.
' Checkbox states are read from the registry on load and written back on close, and the window
' pick hides the form to take two corners from the editor.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports System.IO

Public Class PntFileImport

    ''' <summary>
    ''' Registry subkey for this dialog's saved settings, also passed to ShowHelp as the help key.
    ''' </summary>
    Dim ObjKey As String = "PntFilImp"
    ''' <summary>
    ''' Stays True until MainForm_Load ends. While it is True, GrpFil_CheckedChanged, fired by
    ''' restoring the saved checkbox, does not write PntGrp.Text before the group names are loaded.
    ''' </summary>
    Dim IsInit As Boolean = True

    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click

        'Process Files
        If PrcGrd.RowCount > 0 Then

            ' Total points posted over all files. It picks the final message and limits seeding of
            ' ObjExt to the first file that yields points.
            Dim PntCnt As Integer = 0

            Dim ObjExt, ObjWin As Extents3d
            ' ObjWin is the match window from SupExtExtents3d.Initialize. Only the limits whose
            ' boxes hold text are overwritten below, so a blank box keeps the bound Initialize
            ' gave.
            ObjExt = New Extents3d : SupExtExtents3d.Initialize(ObjWin)

            'Matching criteria
            Dim MatNum As String = PntGrp.Text
            Dim MatPts As New List(Of SurveyPoint)
            ' Northing maps to Y, easting to X and elevation to Z.
            If NorMin.Text.Length > 0 Then SetMinY(ObjWin, ToDouble(NorMin.Text))
            If NorMax.Text.Length > 0 Then SetMaxY(ObjWin, ToDouble(NorMax.Text))
            If EasMin.Text.Length > 0 Then SetMinX(ObjWin, ToDouble(EasMin.Text))
            If EasMax.Text.Length > 0 Then SetMaxX(ObjWin, ToDouble(EasMax.Text))
            If ElvMin.Text.Length > 0 Then SetMinZ(ObjWin, ToDouble(ElvMin.Text))
            If ElvMax.Text.Length > 0 Then SetMaxZ(ObjWin, ToDouble(ElvMax.Text))

            'Prepare & Post Points
            EchoString(ActEdt, "DS> Posting Points to Drawing ... ", False)
            DoEvents()
            ' A single transaction covers every file and is committed once after the loop. An
            ' exception escaping the loop disposes it uncommitted.
            Using DbTrn As Transaction = ActDbs.TransactionManager.StartTransaction

                ' Rows are handled top to bottom, in the order set by the move buttons.
                For X As Integer = 0 To PrcGrd.Rows.Count - 1

                    SetStatus(ActEdt, PrcGrd.Item(0, X).Value)
                    DoEvents()

                    'Read From File
                    MatPts = New List(Of SurveyPoint)
                    ' Column 0 holds the file name and column 1 the folder, which TbrOpn ends with
                    ' a backslash. Joining them gives the full path.
                    Dim SrvPth As String = PrcGrd.Item(1, X).Value & PrcGrd.Item(0, X).Value
                    Dim SrvPts As List(Of SurveyPoint) = PointSupport.PntFileRead(SrvPth)

                    'Prepare & Push
                    If GrpFil.Checked Then MatNum = Path.GetFileNameWithoutExtension(SrvPth)
                    ' A zero count is echoed as a read error whether the file was empty or
                    ' unreadable. MatPts was just reset, so nothing from this row is posted.
                    If SrvPts.Count > 0 Then

                        For Each SrvPnt As SurveyPoint In SrvPts

                            ' Every point passes unless matching is on. Each criterion then
                            ' narrows AddPnt with AndAlso, so all must hold.
                            Dim AddPnt As Boolean = True

                            'Add based on matching criteria
                            If MatApp.Checked Then

                                'Within coordinate limits
                                AddPnt = Encloses(ObjWin, SrvPnt.Location, False)

                                'Number range found
                                If NumRng.Text.Length > 0 Then

                                    ' The range list is rebuilt for each point. Both sides are
                                    ' upper-cased, so an entry "a10" matches point "A10".
                                    Dim MatLst As List(Of String) = Points.RangeList(NumRng.Text)
                                    Dim MatFnd As Boolean = False
                                    For L As Integer = 0 To MatLst.Count - 1
                                        If MatLst(L).ToUpper = SrvPnt.Point.ToUpper Then MatFnd = True : Exit For
                                    Next : AddPnt = AddPnt AndAlso MatFnd

                                End If

                                'Within Raw Description
                                If DesLik.Text.Length > 0 Then
                                    ' A point with an empty raw description skips the pattern test
                                    ' and still passes. The test uses VB Like, so a pattern such
                                    ' as "TREE*" matches "TREE OAK".
                                    If SrvPnt.RawDescription.ToString.Length > 0 Then _
                                    AddPnt = AddPnt AndAlso (SrvPnt.RawDescription Like DesLik.Text)
                                End If

                            End If

                            'Additional Criteria -- Add Number & Flatten
                            If AddPnt Then

                                'Add incremented number
                                If AddNum.Text.Length > 0 Then
                                    ' Only numeric point numbers are shifted. For example, "105"
                                    ' with AddNum "1000" becomes "1105", while "CP1" is left
                                    ' unchanged.
                                    If IsNumeric(SrvPnt.Point) Then
                                        SrvPnt.Point = CStr(ToInteger(SrvPnt.Point) + ToInteger(AddNum.Text))
                                    End If
                                End If

                                'Flatten Elevations
                                If IsNumeric(FltElv.Text) Then SrvPnt.Elevation = ToDouble(FltElv.Text)

                                'Store Point
                                MatPts.Add(SrvPnt)

                            End If

                        Next

                    Else : EchoString(ActEdt, "DS> Error Reading [" & SrvPth & "]", True)
                    End If

                    'Post To Drawing -- Existing Handling, Group Name
                    If MatPts.Count > 0 Then
                        ' MatNum is the PntGrp text or, with GrpFil checked, the file name without
                        ' extension, so "Site.csv" posts to group "Site".
                        Points.Add(MatPts, ExiIgn.Checked, MatNum)
                        ' The zoom box is seeded from a real posted point the first time, not
                        ' grown from the default-constructed extents.
                        If PntCnt = 0 Then ObjExt = New Extents3d(MatPts(0).Location, MatPts(0).Location)
                        For Each SrvPnt As SurveyPoint In MatPts
                            ObjExt.AddPoint(SrvPnt.Location)
                        Next
                        PntCnt += MatPts.Count
                    End If

                Next

                'Done
                SetStatus(ActEdt, "")
                DoEvents()
                ' Committed before zooming, so the zoom takes in the points just posted.
                DbTrn.Commit()

                'Zoom to new stuff
                If ZomRes.Checked Then
                    ZoomWindow(ActEdt, ObjExt.MinPoint, ObjExt.MaxPoint, 0.05F)
                End If

            End Using

            'Done
            If PntCnt > 0 Then
                EchoString(ActEdt, "DS> Posting Points to Drawing ... Done.", True)
                DoEvents()
            Else
                EchoString(ActEdt, "DS> Posting ... No Qualifying Points Found !!!", True)
                DoEvents()
            End If
            ' The form closes after every run, even when no point qualified.
            Close()

        Else : MsgBox("No Files To Process", MsgBoxStyle.Exclamation, Text)
        End If

    End Sub

    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click

        'Simply Close
        Close()

    End Sub

    Private Sub GrpFil_CheckedChanged(sender As Object, e As EventArgs) Handles GrpFil.CheckedChanged

        'Enable Group Controls
        PntGrp.Enabled = Not GrpFil.Checked
        ' IIf returns Object, hence the cast back to Color.
        PntGrp.BackColor = CType(IIf(GrpFil.Checked, SystemColors.Control, SystemColors.Window), Color)
        ' With grouping by file, no preset group is selected because each file's name supplies it.
        PntGrp.SelectedIndex = IIf(GrpFil.Checked, -1, 0)
        ' Skipped during load; MainForm_Load sets the text after filling the list.
        If IsInit = False Then PntGrp.Text = IIf(GrpFil.Checked, "", PntGrp.Items(0))

    End Sub

    ''' <summary>
    ''' Only the five checkbox states persist; range, limit and pattern boxes start empty each time.
    ''' </summary>
    Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        'Save Values
        RegPutValue("C3DTools", ObjKey, "MatApp", MatApp.Checked)
        RegPutValue("C3DTools", ObjKey, "GrpFil", GrpFil.Checked)
        RegPutValue("C3DTools", ObjKey, "ExiUpd", ExiUpd.Checked)
        RegPutValue("C3DTools", ObjKey, "ExiIgn", ExiIgn.Checked)
        RegPutValue("C3DTools", ObjKey, "ZomRes", ZomRes.Checked)

    End Sub

    Private Sub MainForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        'Set Dark Theme
        If DarkTheme(ActEdt) Then SetDark(Me)

        'Form Title
        If Not Debugger.IsAttached Then Text = "C3DTools " & Text

        'Retrieve Values
        MatApp.Checked = CBool(RegGetValue("C3DTools", ObjKey, "MatApp", False))
        ' Setting Checked raises the CheckedChanged handlers. The second argument is the default
        ' used when no value is stored.
        GrpFil.Checked = CBool(RegGetValue("C3DTools", ObjKey, "GrpFil", False))
        ExiUpd.Checked = CBool(RegGetValue("C3DTools", ObjKey, "ExiUpd", True))
        ExiIgn.Checked = CBool(RegGetValue("C3DTools", ObjKey, "ExiIgn", False))
        ZomRes.Checked = CBool(RegGetValue("C3DTools", ObjKey, "ZomRes", True))

        'Enable/Disable Matching Criteria
        MatApp_CheckedChanged(Nothing, Nothing)

        'Populate with Groups
        Using DbTrn As Transaction = ActDbs.TransactionManager.StartTransaction

            'Add Unique Group names
            Dim GrpNms As List(Of String) = Points.GroupNames
            If GrpNms.Count > 0 Then

                PntGrp.Items.AddRange(GrpNms.ToArray)
                ' The first existing group is preselected only when groups are not taken from file
                ' names.
                If GrpFil.Checked = False Then PntGrp.Text = PntGrp.Items(0)

            End If

        End Using

        'Done
        IsInit = False
        ' Focus goes to Cancel so Enter does not start an import by default.
        Cancel.Focus()

    End Sub

    ''' <summary>
    ''' Every criterion's label, its input and the window pick button follow the matching checkbox
    ''' together. Load calls this handler directly to apply the restored state.
    ''' </summary>
    Private Sub MatApp_CheckedChanged(sender As Object, e As EventArgs) Handles MatApp.CheckedChanged

        'Enable / Disable Matching Criteria
        LblNum.Enabled = MatApp.Checked : NumRng.Enabled = MatApp.Checked
        LblNmi.Enabled = MatApp.Checked : NorMin.Enabled = MatApp.Checked
        LblNma.Enabled = MatApp.Checked : NorMax.Enabled = MatApp.Checked
        LblEmi.Enabled = MatApp.Checked : EasMin.Enabled = MatApp.Checked
        LblEma.Enabled = MatApp.Checked : EasMax.Enabled = MatApp.Checked
        LblZmi.Enabled = MatApp.Checked : ElvMin.Enabled = MatApp.Checked
        LblZma.Enabled = MatApp.Checked : ElvMax.Enabled = MatApp.Checked
        LblDes.Enabled = MatApp.Checked : DesLik.Enabled = MatApp.Checked
        WinPik.Enabled = MatApp.Checked

    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click

        'Show Help
        ShowHelp(ActEdt, ObjKey)

    End Sub

    Private Sub TbrOpn_Click(sender As Object, e As EventArgs) Handles TbrOpn.Click

        'Get references
        Dim FilDlg As OpenFileDialog
        FilDlg = New OpenFileDialog

        'File terms
        FilDlg.Filter = ExtFilters(PointSupport.PntImportFilters)
        FilDlg.Title = "Select Data Files"
        ' Several files can be picked at once; each becomes its own grid row.
        FilDlg.Multiselect = True

        'Get Files
        If FilDlg.ShowDialog = Windows.Forms.DialogResult.OK Then

            Dim ImpDir, ImpFil As String
            For Each LclFil As String In FilDlg.FileNames
                ' The trailing backslash lets Accept build the path by plain concatenation.
                ImpDir = Path.GetDirectoryName(LclFil) & "\"
                ImpFil = Path.GetFileName(LclFil)
                ' Rows are appended to those already listed, so the same file picked twice is
                ' imported twice.
                PrcGrd.Rows.Add(ImpFil, ImpDir)
            Next

            'Enable Process
            Accept.Enabled = True

        End If
        FilDlg.Dispose()

    End Sub

    Private Sub TbrNew_Click(sender As Object, e As EventArgs) Handles TbrNew.Click

        'Clear List
        PrcGrd.Rows.Clear()
        ' Accept stays disabled until TbrOpn adds files again.
        Accept.Enabled = False

    End Sub

    Private Sub TbrMdn_Click(sender As Object, e As EventArgs) Handles TbrMdn.Click

        'Move Selection Down
        MoveRowsDown(PrcGrd)

    End Sub

    Private Sub TbrMup_Click(sender As Object, e As EventArgs) Handles TbrMup.Click

        'Move Selection Up
        MoveRowsUp(PrcGrd)

    End Sub

    Private Sub TbrTop_Click(sender As Object, e As EventArgs) Handles TbrTop.Click

        'Move Selection To Top
        MoveRowsToTop(PrcGrd)

    End Sub

    ''' <summary>
    ''' The form is hidden so the user can pick in the drawing, and it is shown again whether or not
    ''' the picks succeed.
    ''' </summary>
    Private Sub WinPik_Click(sender As Object, e As EventArgs) Handles WinPik.Click

        'Hide Dialog
        FormHide(ActEdt, Me, False)

        'Get Points
        Dim PtoOpts As PromptPointOptions = New PromptPointOptions(vbCrLf & "DS> Lower Left Corner:")
        Dim PtoRslt As PromptPointResult = ActEdt.GetPoint(PtoOpts)

        'Process
        If PtoRslt.Status = PromptStatus.OK Then

            'Get Opposite Corner
            Dim CrnOpts As PromptCornerOptions = New PromptCornerOptions(vbCrLf & "DS> Upper Right Corner:", PtoRslt.Value)
            ' The first pick becomes the base of the rubber-band rectangle for the opposite
            ' corner.
            CrnOpts.BasePoint = PtoRslt.Value

            'Get Point
            Dim CrnRslt As PromptPointResult = ActEdt.GetCorner(CrnOpts)

            'Process
            If CrnRslt.Status = PromptStatus.OK Then

                ' Corners are stored as picked, formatted to four decimals, without reordering.
                ' Only the northing and easting limits change, and elevation limits are kept.
                NorMin.Text = Format(PtoRslt.Value.Y, "0.0000")
                EasMin.Text = Format(PtoRslt.Value.X, "0.0000")
                NorMax.Text = Format(CrnRslt.Value.Y, "0.0000")
                EasMax.Text = Format(CrnRslt.Value.X, "0.0000")

            End If

        End If

        'Re-Show Dialog
        FormShow(ActEdt, Me, False)

    End Sub

End Class
