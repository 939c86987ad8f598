' Handles the events of a form that writes legal descriptions of parcel boundaries from Civil 3D
' parcels, picked lines and arcs, or picked polylines. Load restores the layout and font from the
' registry, reads the settings into VarDic, builds the number masks and fills the alignment and
' parcel lists. Each selection handler sets BndPln, RefPln and the parcel name, then calls
' ProcessPair. The batch button walks every selected parcel and sends the combined text to the
' editor as HTML. IsInit stops list selection events from processing while the list is being
' reset.
Imports ActApp = Autodesk.AutoCAD.ApplicationServices.Core.Application
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

Partial Public Class ParLegWriter
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Shown in the property grid at the end of Load.
    ''' </summary>
    Private LegSet As LegSetClass
    ''' <summary>
    ''' Key used for the registry values read in Load and for the help topic.
    ''' </summary>
    Private ObjKey As String
    ''' <summary>
    ''' While True, ParLst_SelectedIndexChanged exits at once, so selections made by code do not
    ''' start processing.
    ''' </summary>
    Private IsInit As Boolean
    ''' <summary>
    ''' Number format masks built in Load from the comma and precision settings, for distances,
    ''' coordinates and the two area units.
    ''' </summary>
    Private DisMsk As String
    Private CrdMsk As String
    Private Ar1Msk As String
    Private Ar2Msk As String
    ''' <summary>
    ''' Cleared by the button handlers so that a name from an earlier parcel is not reused.
    ''' </summary>
    Private ParNam As String
    Private ParDes As String
    ''' <summary>
    ''' Optional second polyline passed to ProcessPair along with the boundary; stays Nothing for
    ''' parcel selections.
    ''' </summary>
    Private RefPln As Polyline
    Private BndPln As Polyline
    ''' <summary>
    ''' False while a batch is being built and after a reset; set True once ParPrc_Click has
    ''' produced its output.
    ''' </summary>
    Private PrcClo As Boolean
    ''' <summary>
    ''' Settings filled by VariablesGet and read by key throughout the form; the keys read in Load
    ''' must be present once VariablesGet has run.
    ''' </summary>
    Private VarDic As Dictionary(Of String, Object)

    Friend WithEvents SplCon As System.Windows.Forms.SplitContainer
    Friend WithEvents ParMul As System.Windows.Forms.CheckBox
    Friend WithEvents ParPrc As System.Windows.Forms.Button
    Friend WithEvents ParLst As System.Windows.Forms.ListBox
    Friend WithEvents TbrRev As System.Windows.Forms.ToolStripButton
    Friend WithEvents FntNam As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents FntSiz As System.Windows.Forms.ToolStripComboBox

    '(***FORM CONTROL***)
    ''*STARTUP*
    Private Sub MainForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Applies dark colours to the form when the editor uses a dark theme.
        If DarkTheme(ActEdt) Then SetDark(Me)
        If Not System.Diagnostics.Debugger.IsAttached Then
            ' The branding prefix is added only when no debugger is attached.
            Text = "C3DTools " & Text 'Add Branding
        End If
        For Each FntFam As FontFamily In FontFamily.Families
            FntNam.Items.Add(FntFam.Name)
        Next
        '<Restore Previous Widths>
        SplCon.SplitterDistance = RegGetValue("C3DTools", ObjKey, "SplCon", SplCon.Panel1.Width)
        ParMul.Checked = RegGetValue("C3DTools", ObjKey, "ParMul", False)
        TolVal.Value = RegGetValue("C3DTools", ObjKey, "TolVal", 0.0)
        FntNam.Text = RegGetValue("C3DTools", ObjKey, "FntNam", "Times New Roman")
        FntSiz.Text = RegGetValue("C3DTools", ObjKey, "FntSiz", "11.0")
        '</Restore Previous Widths>
        If FntNam.Text.Length > 0 AndAlso FntSiz.Text.Length > 0 Then
            ' The font is rebuilt only when both the name and the size are non-empty; the size
            ' text is converted to a Single.
            RtfBox.Font = New Font(FntNam.Text, ToSingle(FntSiz.Text), FontStyle.Regular)
            SetRtb.Font = RtfBox.Font
        End If
        'Startup Values
        VariablesGet()
        PrpFieldsSet()
        ' These reads come after VariablesGet, which is what fills VarDic.
        Dim UseCom As Boolean = VarDic("UseCom")
        Dim PrcDis As Integer = VarDic("PrcDis")
        Dim PrcCrd As Integer = VarDic("PrcCrd")
        Dim PrcAr1 As Integer = VarDic("PrcAr1")
        Dim PrcAr2 As Integer = VarDic("PrcAr2")
        ' With UseCom True and PrcDis 2, the mask is "#,##0.00". With UseCom False and PrcDis 0,
        ' StrDup returns an empty string and the mask is "0.", so no digits follow the point.
        DisMsk = IIf(UseCom, "#,##0.", "0.") & StrDup(PrcDis, "0")
        CrdMsk = IIf(UseCom, "#,##0.", "0.") & StrDup(PrcCrd, "0")
        Ar1Msk = IIf(UseCom, "#,##0.", "0.") & StrDup(PrcAr1, "0")
        Ar2Msk = IIf(UseCom, "#,##0.", "0.") & StrDup(PrcAr2, "0")
        Dim IsClicked As Boolean = False
        'Fill Datasources for Alignment and Parcels
        Using TX = ActDbs.TransactionManager.StartTransaction
            If AliLst.Visible Then 'Alignment List
                ' This local list hides the AliLst control, so the control is reached through Me.
                Dim AliLst As List(Of String) = Alignments.GetList
                If AliLst.Count > 0 Then
                    Me.AliLst.Items.AddRange(AliLst.ToArray)
                    Me.AliLst.SelectedIndex = 0
                Else
                    ' With no alignments, the alignment and tolerance controls are disabled rather
                    ' than left empty and active.
                    AliLbl.Enabled = False
                    Me.AliLst.Enabled = False
                    TolLbl.Enabled = False
                    TolVal.Enabled = False
                End If
            End If
            If ParLst.Visible Then
                'Collect the Parcels available in the Site
                Dim ParLst As List(Of String) = Parcels.List
                ' The parcel list is left empty when the site holds no parcels.
                If 0 < ParLst.Count Then
                    Me.ParLst.Items.AddRange(ParLst.ToArray)
                End If
            End If
            '(***CollectDesc***)
            Dim AutNot As Boolean = False
            ' If any curve or line template contains the [PNTDESC] token (compared in upper case),
            ' CollectDesc runs once after the loop instead of once per template.
            For Each Key As String In New List(Of String) From {'CollectDesc
                                                                        "LinSeg", 'LinePath
                                                                        "CrvTan", 'ArcPathTangent
                                                                        "CrvCom", 'ArcPathCompound
                                                                        "CrvRev", 'ArcPathReverse
                                                                        "CrvNon"  'ArcPathNonTangeOrLineBearing
                                                                       }
                If VarDic(Key).ToString.ToUpper.Contains("[PNTDESC]") Then
                    AutNot = True
                End If
            Next
            If AutNot Then CollectDesc()
        End Using
        PrpGrd.SelectedObject = LegSet        'Set the Property Grid SelectedObject
        TplTyp.SelectedIndex = 0
        ' Passing Nothing resets the closure tables to the current unit type.
        ClosureFill(Nothing)                  'Set the Closure Tables to the current UnitType
        'Start Display
        SetLyo.Visible = False                  'First Go Look in Form Designer for 
        RtfPan.Dock = DockStyle.Fill
        RtfPan.Visible = True                   'Finally Go and Set Both of These to False
        RtfBox.Focus()                          'Focus to Rich Text Box
        KeyPreview = True
        ' Selection events are allowed from here on.
        IsInit = False
    End Sub
    ''*SELECTION*
    Private Sub ParLst_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ParLst.SelectedIndexChanged
        If IsInit Then Exit Sub                                 'Do not process during form initializations
        ' Only single-selection mode processes on selection; multi-selection waits for the Process
        ' button.
        If ParLst.SelectionMode <> SelectionMode.One Then Exit Sub
        If IsValid(ParLst.Text) = False Then Exit Sub
        Using TX = ActDbs.TransactionManager.StartTransaction
            ' A parcel has no reference geometry, so RefPln is cleared and the parcel's polyline
            ' becomes the boundary.
            Dim parcel As Parcels.ParcelInfo = Parcels.GetData(ParLst.Text, False)
            RefPln = Nothing
            BndPln = parcel.PlnObj
            ParNam = parcel.ParNam
            ParDes = parcel.DesVal
            ' ProcessPair reads the boundary, reference, name and description fields set just
            ' above.
            ProcessPair()
        End Using
    End Sub
    Private Sub ParPrc_Click(sender As Object, e As EventArgs) Handles ParPrc.Click
        'Jagged transaction Across events - Defect
        '+++++++++++++++++++++++++++++++++++++++++
        ParNam = "" 'This should prevent a set closure name on reset
        RefPln = Nothing
        '+++++++++++++++++++++++++++++++++++++++++
        Dim aryPgs As String = ""
        ClosureFill(Nothing)
        PrcClo = False
        ' The parcels' traverses are added one after another to a fresh RW5 file or clipboard.
        If VarDic("RawOpt") = 1 Then My.Computer.Clipboard.Clear()
        If VarDic("RawOpt") = 2 Then IO.File.Delete(IO.Path.ChangeExtension(DwgFull(ActEdt), ".RW5"))
        Using TX = ActDbs.TransactionManager.StartTransaction
            'Parse all pages
            ProgressInit(ActEdt, "Processing:", ParLst.Items.Count)
            For Cnt As Integer = 0 To ParLst.Items.Count - 1
                ' Unselected items jump to skipitem so that the progress bar is still bumped once
                ' for every list item.
                If ParLst.GetSelected(Cnt) = False Then GoTo skipitem
                Dim parinf As Parcels.ParcelInfo = Parcels.GetData(ParLst.Items(Cnt), False)
                BndPln = parinf.PlnObj
                ' The site name is added to the heading only when the parcel belongs to a named
                ' site.
                If 0 < parinf.SitNam.Length Then
                    aryPgs += "Site: " & parinf.SitNam & ",  Parcel: " & parinf.ParNam & vbCrLf & vbCrLf
                Else
                    aryPgs += "Parcel: " & parinf.ParNam & vbCrLf & vbCrLf
                End If
                ' The begin and end templates are copied fresh from BndBeg and BndEnd for each
                ' parcel, so one parcel's area is not carried into the next.
                VarDic("BegTpl") = VarDic("BndBeg")
                VarDic("EndTpl") = VarDic("BndEnd")
                VarDic("BegTpl") = AreaParse(BndPln.Area, VarDic("BegTpl"))
                ' The traverse text comes first and the area-filled end template is appended after
                ' it.
                Dim brkTxt As String = Poly2String(BndPln, True)
                brkTxt += " " & AreaParse(BndPln.Area, VarDic("EndTpl"))
                aryPgs += brkTxt & vbCrLf & vbCrLf
skipitem:
                ProgressBump(ActEdt)
            Next Cnt
            ProgressStop(ActEdt)
        End Using
        PrcClo = True
        Dim outRtfTxt As String = ""
        ' The pages are wrapped in a simple HTML body, with the header and footer templates
        ' expanded before and after them.
        outRtfTxt &= "<html><body>"
        outRtfTxt &= "<p>" & HeaderFooter(VarDic("Header")) & "</p>"
        outRtfTxt &= "<p>" & aryPgs & "</p>"
        outRtfTxt &= "<p>" & HeaderFooter(VarDic("Footer")) & "</p>"
        outRtfTxt &= "</body></html>"
        ' The wait cursor and DoEvents let the form repaint before and after loading the editor.
        Cursor = Cursors.WaitCursor
        DoEvents()
        SetEditorContent(outRtfTxt)
        Cursor = Cursors.Default
        DoEvents()
        ' Reversing is turned off for batch output; it is turned back on only by SelPln_Click.
        TbrRev.Enabled = False
        DoEvents()
    End Sub
    Private Sub ParMul_CheckedChanged(sender As Object, e As EventArgs) Handles ParMul.CheckedChanged
        ' IsInit is raised so that the SetSelected calls below do not trigger single-parcel
        ' processing.
        IsInit = True
        ParLst.TopIndex = 0
        ParLst.SelectedIndex = -1
        If ParMul.Checked Then
            ParLst.SelectionMode = SelectionMode.MultiExtended
        Else
            ParLst.SelectionMode = SelectionMode.One
        End If
        ' In multi mode every parcel starts selected; in single mode every parcel is cleared.
        For Cnt As Integer = 0 To ParLst.Items.Count - 1
            ParLst.SetSelected(Cnt, ParMul.Checked)
        Next
        ' The Process button is usable only in multi mode; the form state and editor are then
        ' reset.
        ParPrc.Enabled = ParMul.Checked
        PrcClo = False
        ClosureFill(Nothing)
        RtfBox.Clear()
        IsInit = False
    End Sub
    Private Sub RtfBox_KeyDown(sender As System.Object, e As System.Windows.Forms.KeyEventArgs) Handles RtfBox.KeyDown
        ' Ctrl+A selects all of the editor text.
        If e.Control And e.KeyCode = Keys.A Then RtfBox.SelectAll()
    End Sub
    Private Sub SelGeo_Click(sender As Object, e As EventArgs) Handles SelGeo.Click
        'Jagged transaction Across events - Defect
        '+++++++++++++++++++++++++++++++++++++++++
        ParNam = "" 'This should prevent a set closure name on reset
        '+++++++++++++++++++++++++++++++++++++++++
        FormHide(ActEdt, Me, False)
            ' Only ARC and LINE entities can be picked; the same filter is used for the reference
            ' selection.
            Dim slTyp As New List(Of TypedValue) From {
                New TypedValue(DxfCode.Start, "ARC,LINE")}
            Dim slFil As New SelectionFilter(slTyp.ToArray)
            Dim slOpt As New PromptSelectionOptions
            slOpt.MessageForAdding = "DS> Select Boundary Geometry:"
            Dim slRes As PromptSelectionResult = ActEdt.GetSelection(slOpt, slFil)
            If slRes.Status = PromptStatus.OK Then
                ' The current OSMODE is saved so it can be restored afterwards. The origin pick
                ' snaps to endpoints only (1); the direction pick also allows nearest (513).
                Dim oSm As Integer = ActApp.GetSystemVariable("OSMODE")
                ActApp.SetSystemVariable("OSMODE", 1)
                Dim poPo As New PromptPointOptions(vbCrLf & "DS> Origin Point of Legal Description:")
                Dim pdPr As PromptPointResult = ActEdt.GetPoint(poPo)
                Dim spOrg As Point3d
                If pdPr.Status = PromptStatus.OK Then
                    spOrg = pdPr.Value
                    ActApp.SetSystemVariable("OSMODE", 513)
                    Dim cpCo As New PromptPointOptions(vbCrLf & "DS> Second Point to Define Direction:")
                    ' Draws a rubber band from the origin while the direction point is picked.
                    cpCo.UseBasePoint = True
                    cpCo.BasePoint = spOrg
                    Dim rbRb As PromptPointResult = ActEdt.GetPoint(cpCo)
                    If rbRb.Status = PromptStatus.OK Then
                        Dim iOn As New List(Of ObjectId)(slRes.Value.GetObjectIds)
                        Dim idRf As New List(Of ObjectId)
                        Dim refOpt As New PromptSelectionOptions
                        refOpt.MessageForAdding = "DS> Select Reference Geometry:"
                        ' Reference geometry is optional; RefPln is replaced only when something
                        ' was picked here.
                        Dim refRes As PromptSelectionResult = ActEdt.GetSelection(refOpt, slFil)
                        If refRes.Status = PromptStatus.OK Then
                            idRf = New List(Of ObjectId)(refRes.Value.GetObjectIds)
                        End If
                        Using TX = ActDbs.TransactionManager.StartTransaction
                            ' The picked boundary objects are joined into a single polyline.
                            BndPln = ToPolyline(iOn)
                            If 0 < idRf.Count Then
                                RefPln = ToPolyline(idRf)
                            End If
                        End Using
                        ' The boundary is rotated to start at the picked origin only when that
                        ' point is not already its start point.
                        If spOrg.Equals(BndPln.StartPoint) = False Then
                            SetOrigin(BndPln, spOrg)
                        End If
                        ' Compares the picked direction with the boundary's direction at its
                        ' start and with the way back along its closing segment. If it is nearer
                        ' the way back, the boundary is reversed so the description runs the way
                        ' the user pointed.
                        Dim rfVec As Vector3d = rbRb.Value - spOrg        'Determine what direction should be 0
                        ' Example for a closed square (0,0)→(10,0)→(10,10)→(0,10): plVec points
                        ' east, and bkVec is the closing segment's south direction negated, so
                        ' north. A direction pick at (0,5) gives an rfVec pointing north, 0° from
                        ' bkVec and 90° from plVec, so the curve is reversed.
                        Dim plVec As Vector3d = BndPln.GetFirstDerivative(BndPln.StartParam)
                        Dim bkVec As Vector3d = If(BndPln.Closed, BndPln.GetFirstDerivative(BndPln.EndParam).Negate, plVec.Negate)
                        If rfVec.GetAngleTo(bkVec) < rfVec.GetAngleTo(plVec) Then
                            BndPln.ReverseCurve()
                        End If
                        If RefPln IsNot Nothing Then
                            ' The reference is turned so that it ends at the origin, where the
                            ' boundary begins.
                            If spOrg.Equals(RefPln.EndPoint) = False Then
                                RefPln.ReverseCurve()
                            End If
                        End If
                        ProcessPair()
                    End If
                End If
                ' OSMODE is restored whenever the boundary selection succeeded, even if a later
                ' point pick was cancelled.
                ActApp.SetSystemVariable("OSMODE", oSm)
            End If
        ' The form is shown again on every path, including a cancelled selection.
        FormShow(ActEdt, Me, False)
    End Sub
    Private Sub SelPln_Click(sender As Object, e As EventArgs) Handles SelPln.Click
        'Jagged transaction Across events - Defect
        '+++++++++++++++++++++++++++++++++++++++++
        ParNam = "" 'This should prevent a set closure name on reset
        '+++++++++++++++++++++++++++++++++++++++++
        FormHide(ActEdt, Me, False)
        Dim polOpt As New PromptEntityOptions(vbCrLf & "DS> Select Primary Polyline:")
        polOpt.SetRejectMessage("Selection Error !!!")
        ' Exact-match filtering accepts only Polyline itself, not derived polyline types.
        polOpt.AddAllowedClass(GetType(Polyline), True)
        polOpt.AllowNone = False
        Dim polRes As PromptEntityResult = ActEdt.GetEntity(polOpt)
        If polRes.Status = PromptStatus.OK Then
            Dim rflId As ObjectId = ObjectId.Null
            Dim refOpt As New PromptEntityOptions(vbCrLf & "DS> Select Reference Polyline (Enter to Bypass): ")
            refOpt.SetRejectMessage("Selection Error !!!")
            refOpt.AddAllowedClass(GetType(Polyline), True)
            ' Pressing Enter skips the reference polyline.
            refOpt.AllowNone = True
            Dim rflRes As PromptEntityResult = ActEdt.GetEntity(refOpt)
            If rflRes.Status = PromptStatus.OK Then
                rflId = rflRes.ObjectId
            End If
            FormShow(ActEdt, Me, False)
            Using TX = ActDbs.TransactionManager.StartTransaction
                ' Both polylines are opened for read inside the transaction, and ProcessPair runs
                ' before the transaction ends.
                BndPln = polRes.ObjectId.GetObject(OpenMode.ForRead)
                RefPln = Nothing
                If rflId.IsValid Then
                    RefPln = rflId.GetObject(OpenMode.ForRead)
                End If
                ProcessPair()
                ' Reversing is allowed only for directly picked polylines.
                TbrRev.Enabled = True
            End Using
        Else
            FormShow(ActEdt, Me, False)
        End If
    End Sub
    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        ' Help is looked up by the same key used for the registry settings.
        ShowHelp(ActEdt, ObjKey)
    End Sub
End Class
