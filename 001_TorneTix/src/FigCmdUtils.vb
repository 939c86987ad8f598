' Defines two Civil 3D commands that share the registry section "C3DTools" and the overrule object
' AppSupport.AppOvrObj. The label command works as a toggle: when PrcActTog is off it loads saved
' settings into a dialog, and on OK it saves them back, adds or removes the overrule for each
' entity class, copies the options and a slope colour table onto AppOvrObj, and turns overruling
' on. When PrcActTog is on it only clears that flag and regenerates. The vertex command thins each
' selected figure by deleting interior vertices whose direction change is within a user tolerance,
' all inside one transaction.
Imports System.Math
Imports System.Drawing
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Partial Friend Module FigCmdUtils
    <CommandMethod("C3D", "_-TORRERO_FIGLABINF", CommandFlags.Modal + CommandFlags.NoTileMode)>
    Public Sub Labels()
        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")

        Dim CurSec As String = "FigLabInf"
        ' PrcActTog picks the branch, so each run either shows the dialog or switches labels off.
        ' The off branch leaves the registered overrules and the Prc*Obj flags as they are, so the
        ' next dialog run compares against them.
        If AppSupport.AppOvrObj.PrcActTog = False Then
            Using CurFrm = New FigLabelOpt
                'load from registry
                CurFrm.LabArc.Checked = SupExtRegistry.RegGetValue("C3DTools", CurSec, "LabArc", False)
                CurFrm.LabLin.Checked = SupExtRegistry.RegGetValue("C3DTools", CurSec, "LabLin", False)
                CurFrm.LabFac.Checked = SupExtRegistry.RegGetValue("C3DTools", CurSec, "LabFac", False)
                CurFrm.LabFea.Checked = SupExtRegistry.RegGetValue("C3DTools", CurSec, "LabFea", True)
                CurFrm.LabPln.Checked = SupExtRegistry.RegGetValue("C3DTools", CurSec, "LabPln", False)
                CurFrm.LabPl3.Checked = SupExtRegistry.RegGetValue("C3DTools", CurSec, "LabPl3", True)
                CurFrm.DrwCol.Checked = SupExtRegistry.RegGetValue("C3DTools", CurSec, "DrwCol", False)
                CurFrm.DrwSeg.Checked = SupExtRegistry.RegGetValue("C3DTools", CurSec, "DrwSeg", True)
                CurFrm.DrwVtx.Checked = SupExtRegistry.RegGetValue("C3DTools", CurSec, "DrwVtx", True)
                ' The saved value comes back as a generic object, so CDec converts it to the
                ' Decimal that the numeric control's Value needs.
                CurFrm.MinLen.Value = CDec(SupExtRegistry.RegGetValue("C3DTools", CurSec, "MinLen", 0.0))
                CurFrm.RefObj.Checked = SupExtRegistry.RegGetValue("C3DTools", CurSec, "RefObj", True)
                CurFrm.SegArr.Checked = SupExtRegistry.RegGetValue("C3DTools", CurSec, "SegArr", True)
                CurFrm.SegGrd.Checked = SupExtRegistry.RegGetValue("C3DTools", CurSec, "SegGrd", True)
                CurFrm.SegDis.Checked = SupExtRegistry.RegGetValue("C3DTools", CurSec, "SegDis", True)
                CurFrm.VtxTic.Checked = SupExtRegistry.RegGetValue("C3DTools", CurSec, "VtxTic", True)
                CurFrm.VtxSta.Checked = SupExtRegistry.RegGetValue("C3DTools", CurSec, "VtxSta", True)
                CurFrm.VtxElv.Checked = SupExtRegistry.RegGetValue("C3DTools", CurSec, "VtxElv", True)
                CurFrm.VtxLhl.Checked = SupExtRegistry.RegGetValue("C3DTools", CurSec, "VtxLhl", False)
                CurFrm.VtxOhl.Checked = SupExtRegistry.RegGetValue("C3DTools", CurSec, "VtxOhl", False)

                'slope display setup
                Dim CurCnt As Integer
                ' ColCnt is the number of saved slope rows, stored under keys Col000, Col001 and
                ' so on; for example ColCnt = 3 reads Col000 to Col002.
                CurCnt = SupExtRegistry.RegGetValue("C3DTools", CurSec, "ColCnt", 0)
                If CurCnt > 0 Then
                    For i As Integer = 0 To CurCnt - 1
                        Dim CurLst As String = CStr(SupExtRegistry.RegGetValue("C3DTools", CurSec, "Col" & Format(i, "000"), ""))
                        Dim CurLstRef As List(Of String)
                        ' Each stored row holds four fields joined by "¦", matching the string
                        ' built in the save loop below; Rows.Add indexes fields 0 to 3, so each
                        ' stored string must split into at least four parts.
                        CurLstRef = New List(Of String)(CurLst.Split("¦"c))
                        CurFrm.WrkGrd.Rows.Add(CurLstRef(0), CurLstRef(1), CurLstRef(2), CurLstRef(3))
                    Next
                    CurFrm.GenSmp.PerformClick()
                Else
                    CurFrm.MinVal.Text = "0.0"
                    CurFrm.MaxVal.Text = "1.0"
                    CurFrm.IntVal.Text = "0.1"
                    CurFrm.RngMin.BackColor = Color.FromArgb(96, 96, 96)
                    CurFrm.RngMax.BackColor = Color.FromArgb(192, 192, 192)
                    CurFrm.RngBld.PerformClick()
                End If

                ' ShowModalDialog blocks until the form closes, so DialogResult is final when it
                ' is read on the next line.
                Autodesk.AutoCAD.ApplicationServices.Application.ShowModalDialog(CurFrm)

                ' On Cancel nothing is saved and no overrule state changes; the Using block
                ' disposes the form on both paths.
                If CurFrm.DialogResult = Windows.Forms.DialogResult.OK Then
                    'save to registry
                    SupExtRegistry.RegPutValue("C3DTools", CurSec, "LabArc", CurFrm.LabArc.Checked)
                    SupExtRegistry.RegPutValue("C3DTools", CurSec, "LabLin", CurFrm.LabLin.Checked)
                    SupExtRegistry.RegPutValue("C3DTools", CurSec, "LabFac", CurFrm.LabFac.Checked)
                    SupExtRegistry.RegPutValue("C3DTools", CurSec, "LabFea", CurFrm.LabFea.Checked)
                    SupExtRegistry.RegPutValue("C3DTools", CurSec, "LabPln", CurFrm.LabPln.Checked)
                    SupExtRegistry.RegPutValue("C3DTools", CurSec, "LabPl3", CurFrm.LabPl3.Checked)
                    SupExtRegistry.RegPutValue("C3DTools", CurSec, "DrwCol", CurFrm.DrwCol.Checked)
                    SupExtRegistry.RegPutValue("C3DTools", CurSec, "DrwSeg", CurFrm.DrwSeg.Checked)
                    SupExtRegistry.RegPutValue("C3DTools", CurSec, "DrwVtx", CurFrm.DrwVtx.Checked)
                    SupExtRegistry.RegPutValue("C3DTools", CurSec, "MinLen", CurFrm.MinLen.Value)
                    SupExtRegistry.RegPutValue("C3DTools", CurSec, "RefObj", CurFrm.RefObj.Checked)
                    SupExtRegistry.RegPutValue("C3DTools", CurSec, "SegArr", CurFrm.SegArr.Checked)
                    SupExtRegistry.RegPutValue("C3DTools", CurSec, "SegGrd", CurFrm.SegGrd.Checked)
                    SupExtRegistry.RegPutValue("C3DTools", CurSec, "SegDis", CurFrm.SegDis.Checked)
                    SupExtRegistry.RegPutValue("C3DTools", CurSec, "VtxTic", CurFrm.VtxTic.Checked)
                    SupExtRegistry.RegPutValue("C3DTools", CurSec, "VtxSta", CurFrm.VtxSta.Checked)
                    SupExtRegistry.RegPutValue("C3DTools", CurSec, "VtxElv", CurFrm.VtxElv.Checked)
                    SupExtRegistry.RegPutValue("C3DTools", CurSec, "VtxLhl", CurFrm.VtxLhl.Checked)
                    SupExtRegistry.RegPutValue("C3DTools", CurSec, "VtxOhl", CurFrm.VtxOhl.Checked)

                    'slope display parameters
                    SupExtRegistry.RegPutValue("C3DTools", CurSec, "ColCnt", CurFrm.WrkGrd.RowCount - 1)
                    For i As Integer = 0 To CurFrm.WrkGrd.RowCount - 2
                        Dim CurVal As String = "Col" & Format(i, "000")
                        ' Concatenating with & turns each cell value into text, and the "¦"
                        ' separator is the one the load code splits on.
                        Dim CurLst As String = CStr(CurFrm.WrkGrd.Item(0, i).Value & "¦" &
                                             CurFrm.WrkGrd.Item(1, i).Value & "¦" &
                                             CurFrm.WrkGrd.Item(2, i).Value & "¦" &
                                             CurFrm.WrkGrd.Item(3, i).Value)
                        SupExtRegistry.RegPutValue("C3DTools", CurSec, CurVal, CurLst)
                    Next

                    'run overrules
                    If CurFrm.LabArc.Checked = True And AppSupport.AppOvrObj.PrcArcObj = False Then
                        Overrule.AddOverrule(RXObject.GetClass(GetType(Arc)), AppSupport.AppOvrObj, True)
                    ElseIf CurFrm.LabArc.Checked = False And AppSupport.AppOvrObj.PrcArcObj = True Then
                        Overrule.RemoveOverrule(RXObject.GetClass(GetType(Arc)), AppSupport.AppOvrObj)
                    End If

                    If CurFrm.LabLin.Checked = True And AppSupport.AppOvrObj.PrcLinObj = False Then
                        Overrule.AddOverrule(RXObject.GetClass(GetType(Line)), AppSupport.AppOvrObj, True)
                    ElseIf CurFrm.LabLin.Checked = False And AppSupport.AppOvrObj.PrcLinObj = True Then
                        Overrule.RemoveOverrule(RXObject.GetClass(GetType(Line)), AppSupport.AppOvrObj)
                    End If

                    If CurFrm.LabFac.Checked = True And AppSupport.AppOvrObj.PrcFacObj = False Then
                        Overrule.AddOverrule(RXObject.GetClass(GetType(Face)), AppSupport.AppOvrObj, True)
                    ElseIf CurFrm.LabFac.Checked = False And AppSupport.AppOvrObj.PrcFacObj = True Then
                        Overrule.RemoveOverrule(RXObject.GetClass(GetType(Face)), AppSupport.AppOvrObj)
                    End If

                    If CurFrm.LabPln.Checked = True And AppSupport.AppOvrObj.PrcPlnObj = False Then
                        Overrule.AddOverrule(RXObject.GetClass(GetType(Polyline)), AppSupport.AppOvrObj, True)
                    ElseIf CurFrm.LabPln.Checked = False And AppSupport.AppOvrObj.PrcPlnObj = True Then
                        Overrule.RemoveOverrule(RXObject.GetClass(GetType(Polyline)), AppSupport.AppOvrObj)
                    End If

                    If CurFrm.LabPl3.Checked = True And AppSupport.AppOvrObj.PrcPl3Obj = False Then
                        Overrule.AddOverrule(RXObject.GetClass(GetType(Polyline3d)), AppSupport.AppOvrObj, True)
                    ElseIf CurFrm.LabPl3.Checked = False And AppSupport.AppOvrObj.PrcPl3Obj = True Then
                        Overrule.RemoveOverrule(RXObject.GetClass(GetType(Polyline3d)), AppSupport.AppOvrObj)
                    End If

                    If CurFrm.LabFea.Checked = True And AppSupport.AppOvrObj.PrcFeaObj = False Then
                        ' The Civil 3D FeatureLine type is overruled the same way as the core
                        ' AutoCAD entity types above.
                        Overrule.AddOverrule(RXObject.GetClass(GetType(Autodesk.Civil.DatabaseServices.FeatureLine)), AppSupport.AppOvrObj, True)
                    ElseIf CurFrm.LabFea.Checked = False And AppSupport.AppOvrObj.PrcFeaObj = True Then
                        Overrule.RemoveOverrule(RXObject.GetClass(GetType(Autodesk.Civil.DatabaseServices.FeatureLine)), AppSupport.AppOvrObj)
                    End If

                    ' Display options are copied to the shared AppOvrObj, so they stay in effect
                    ' after the dialog has been disposed.
                    AppSupport.AppOvrObj.DrwSegCol = CurFrm.DrwCol.Checked
                    AppSupport.AppOvrObj.DrwSegLbl = CurFrm.DrwSeg.Checked
                    AppSupport.AppOvrObj.DrwSegArr = CurFrm.SegArr.Checked
                    AppSupport.AppOvrObj.DrwSegGrd = CurFrm.SegGrd.Checked
                    AppSupport.AppOvrObj.DrwSegDis = CurFrm.SegDis.Checked

                    AppSupport.AppOvrObj.DrwVtxLbl = CurFrm.DrwVtx.Checked
                    AppSupport.AppOvrObj.DrwVtxTic = CurFrm.VtxTic.Checked
                    AppSupport.AppOvrObj.DrwVtxSta = CurFrm.VtxSta.Checked
                    AppSupport.AppOvrObj.DrwVtxElv = CurFrm.VtxElv.Checked
                    AppSupport.AppOvrObj.DrwVtxLhl = CurFrm.VtxLhl.Checked

                    ' The control's Decimal value is stored as a Double on the overrule object.
                    AppSupport.AppOvrObj.PrmMinLen = CDbl(CurFrm.MinLen.Value)
                    AppSupport.AppOvrObj.PrcRefObj = CurFrm.RefObj.Checked

                    AppSupport.AppOvrObj.PrcArcObj = CurFrm.LabArc.Checked
                    AppSupport.AppOvrObj.PrcFacObj = CurFrm.LabFac.Checked
                    AppSupport.AppOvrObj.PrcLinObj = CurFrm.LabLin.Checked

                    AppSupport.AppOvrObj.PrcPlnObj = CurFrm.LabPln.Checked
                    AppSupport.AppOvrObj.PrcPl3Obj = CurFrm.LabPl3.Checked
                    AppSupport.AppOvrObj.PrcFeaObj = CurFrm.LabFea.Checked

                    'slope colors
                    Dim CurClr As New Dictionary(Of Double, Color)
                    If CurFrm.WrkGrd.RowCount > 1 Then
                        For i As Integer = 0 To CurFrm.WrkGrd.RowCount - 2
                            Dim CurVal As Double = CDbl(CurFrm.WrkGrd.Item(0, i).Value)
                            Dim CurTmpR As Byte = CByte(CurFrm.WrkGrd.Item(1, i).Value)
                            Dim CurTmpG As Byte = CByte(CurFrm.WrkGrd.Item(2, i).Value)
                            Dim CurTmpB As Byte = CByte(CurFrm.WrkGrd.Item(3, i).Value)
                            CurClr.Add(CurVal, Color.FromArgb(CurTmpR, CurTmpG, CurTmpB))
                        Next
                    End If
                    ' The whole dictionary is replaced rather than merged, so rows deleted in the
                    ' grid disappear from the colour table.
                    AppSupport.AppOvrObj.DrwSlpDic = CurClr

                    'mark that overrules are active
                    AppSupport.AppOvrObj.PrcActTog = True
                    Overrule.Overruling = True
                    SupExtEditor.ActEdt.Regen()
                End If
            End Using
        Else
            SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Overrule Labels Turned Off", True)
            ' Only the flag is cleared here; Overrule.Overruling stays as it is, and the
            ' regenerate redraws the drawing with PrcActTog now off.
            AppSupport.AppOvrObj.PrcActTog = False
            SupExtEditor.ActEdt.Regen()
        End If
    End Sub

    <CommandMethod("C3D", "_-TORRERO_FIGVTXLIN", CommandFlags.Modal + CommandFlags.NoTileMode)>
    Public Sub Linear()
        'reset help string to nothing
        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")

        'shortcut to registry
        Dim CurSec As String = "FigVtxLin"

        'select figures
        SupExtEditor.ActEdt.WriteMessage(vbLf & "DS> Select Figures ...")
        Dim CurMsk As New List(Of TypedValue)
        ' The DXF start-code filter is a comma-separated list of entity type names, so only arcs,
        ' lines, polylines, splines, multilines, feature lines and survey figures can be picked.
        CurMsk.Add(New TypedValue(DxfCode.Start, "ARC,AECC_FEATURE_LINE,AECC_SVFIGURE,LINE,MLINE,POLYLINE,LWPOLYLINE,SPLINE"))
        Dim CurFlt As New SelectionFilter(CurMsk.ToArray)
        Dim CurSel As PromptSelectionResult = SupExtEditor.ActEdt.GetSelection(CurFlt)
        If CurSel.Status = PromptStatus.OK Then
            'request deflection tolerance
            Dim CurTolOpt As New PromptDoubleOptions(vbCrLf & "DS> Deflection Tolerance:")
            ' The last tolerance used is offered as the default, 0.05 on first use; it is saved
            ' again only when the prompt returns OK.
            CurTolOpt.DefaultValue = CDbl(SupExtRegistry.RegGetValue("C3DTools", CurSec, "DefTol", 0.05))
            CurTolOpt.UseDefaultValue = True
            Dim CurTolRes As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(CurTolOpt)

            'set values
            If CurTolRes.Status = PromptStatus.OK Then
                'save to registry
                SupExtRegistry.RegPutValue("C3DTools", CurSec, "DefTol", CurTolRes.Value)

                'set figures
                Dim CurLst As New List(Of ObjectId)(CurSel.Value.GetObjectIds)
                ' All figures are edited in one transaction that commits once at the end. If an
                ' exception leaves the Using block before Commit, the transaction is disposed
                ' without committing, so none of the figures change.
                Using CurTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                    For Each i As ObjectId In CurSel.Value.GetObjectIds
                        'points to delete
                        Dim CurFltLst As New List(Of Integer)
                        'open figure
                        Dim CurFig As Entity = CType(CurTrn.GetObject(i, OpenMode.ForRead), Entity)
                        ' Interior vertices are read as a list, and SetData writes back only
                        ' figures that actually lost vertices.
                        Dim CurDat As List(Of Vertex3d) = SupExtFigures.GetData(CurFig)

                        'loop through the whole vertex list
                        Dim CurPnt As Point3d = Nothing
                        Dim CurPntNxt As Point3d = Nothing
                        Dim CurPntGet As Point3d = Nothing
                        Dim CurAzmIn As Double = Nothing
                        Dim CurAzmOt As Double = Nothing
                        ' The first and last vertices are never tested, so figure endpoints always
                        ' survive. A figure with two or fewer vertices is left unchanged.
                        For j As Integer = 0 To (CurDat.Count - 1)
                            'get current point
                            CurPnt = CurDat(j).Point
                            'only check inside points
                            If j > 0 AndAlso j < (CurDat.Count - 1) Then
                                'get next point
                                CurPntNxt = CurDat(j + 1).Point

                                'calculate angles between points
                                CurAzmIn = SupGenMath.AzimuthNormal(SupGenDouble.Add(SupGenMath.Azimuth(CurPnt, CurPntGet), 180.0))
                                CurAzmOt = SupGenMath.Azimuth(CurPnt, CurPntNxt)

                                'check if current point can be removed (difference taken across north)
                                If SupGenDouble.FuzzEqual(Abs(((CurAzmIn - CurAzmOt + 540.0) Mod 360.0) - 180.0), 0.0, CurTolRes.Value) Then CurFltLst.Add(j)
                            End If

                            'remember previous point
                            CurPntGet = CurPnt
                        Next

                        'plot points to delete
                        If CurFltLst.Count > 0 Then
                            'mark all points for deletion if needed
                            If MapDefault.DisGlyTog = True Then
                                'loop through
                                For Each CurId As Integer In CurFltLst
                                    SupExtEditor.DrawDot(SupExtEditor.ActEdt, CurDat(CurId).Point, 4)
                                Next
                                'explain marking
                                SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Use GMCLEAR to remove temporary markers !!!", True)
                            End If
                            'delete points
                            CurFltLst.Reverse()
                            For Each CurId As Integer In CurFltLst
                                CurDat.RemoveAt(CurId)
                            Next
                            'set new data to figure
                            SupExtFigures.SetData(CurFig, CurDat)
                        End If
                    Next
                    'commit database transaction
                    CurTrn.Commit()
                End Using
            End If
        End If
    End Sub
End Module
