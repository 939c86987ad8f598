' Sizes a pond by searching for the contour elevation whose enclosed volume meets a target volume.
' Picking a closed feature line fills the form and enables Accept. Accept offsets that line,
' builds a temporary surface from the two lines, then repeatedly extracts one contour at a trial
' elevation. From that contour it builds a primary surface to the picked line, a flat secondary
' surface and a volume surface between the two. The elevation steps once, then is interpolated
' until the volume is within tolerance or the iteration limit is reached; temporary entities are
' collected in one list and erased before commit.
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.Settings
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Public Class SurPondDesign

#Region "Variables"
    ''' <summary>
    ''' Object id of the picked line; it stays Null until FeaPik_Click accepts a closed line with
    ''' positive area, and Accept_Click opens it as the master line.
    ''' </summary>
    Dim FeaOid As ObjectId = ObjectId.Null
    ''' <summary>
    ''' Surface style names mapped to style ids, filled on load; the three style combo texts are
    ''' used as keys into it when surfaces are created, so each must match an entry.
    ''' </summary>
    Private StyDic As Dictionary(Of String, ObjectId)
    ''' <summary>
    ''' Section name for the registry settings and the help topic key.
    ''' </summary>
    Dim ObjKey As String = "SurPndDes"
#End Region

#Region "Events"
    ''' <summary>
    ''' Runs the volume search. The guard compares the target volume with the area shown in FeaAre,
    ''' so a target not larger than that number is rejected before anything is created.
    ''' </summary>
    Private Sub Accept_Click(ByVal sender As System.Object,
                             ByVal e As System.EventArgs) Handles Accept.Click
        If TarVol.Value > FeaAre.Text.ToDouble Then
            Dim BasPnt As New Point3d
            Dim NewBrk As Boolean = False
            Dim SurNam As String = "Standard"
            Dim EntAll As New List(Of ObjectId)
            Dim SidFea As ObjectId = ObjectId.Null
            Dim MasFea As ObjectId = ObjectId.Null
            Dim TinDoc As CivilDocument = CivilApplication.ActiveDocument
            Dim LocDtb As Database = Core.Application.DocumentManager.MdiActiveDocument.Database
            Using LocTrx As Transaction = LocDtb.TransactionManager.StartTransaction
                Dim MasFeal As FeatureLine = LocTrx.GetObject(FeaOid, OpenMode.ForRead)
                SurNam = MasFeal.StyleName
                Dim LocBtr As BlockTableRecord = LocTrx.GetObject(LocDtb.CurrentSpaceId, OpenMode.ForWrite)
                ' Offsets the master line by BegOfs with a vertical change of BegOfs divided by
                ' SidSlp, e.g. offset 2 at slope 4 gives 0.5; exactly one result is required to
                ' continue.
                Dim NewOff As List(Of ObjectId) = Get3dOffsets(MasFeal.ObjectId, BasPnt, BegOfs.Value, BegOfs.Value / SidSlp.Value)
                If NewOff.Count = 1 Then
                    MasFea = FeaOid
                    SidFea = NewOff(0)
                    Dim SidNam As String = PndNam.Text & "-TMP"
                    Dim SidIds As New ObjectIdCollection(New ObjectId() {SidFea, MasFea})
                    ' The temporary surface between the master and offset lines only supplies
                    ' contours, so it uses the basic style and is queued for erasing.
                    Dim CurSur As ObjectId = TinSurface.Create(SidNam, StyDic(SurfaceStyleBasic(TinDoc)))
                    Dim CurTin As TinSurface = CurSur.GetObject(OpenMode.ForWrite)
                    CurTin.BreaklinesDefinition.AddStandardBreaklines(SidIds, MidOrd.Value, MaxDis.Value, WedDis.Value, Deg2Rad(WedAng.Value))
                    If PrxBrk.Checked Then
                        Dim SidFeal As FeatureLine = LocTrx.GetObject(SidFea, OpenMode.ForRead)
                        ' Proximity lines pair vertices by parameter, so they are added only when
                        ' both lines have the same end parameter.
                        If SidFeal.EndParam = MasFeal.EndParam Then
                            Dim PrxLst As New List(Of ObjectId)
                            ' Steps by whole parameters, drawing one 2D polyline from each master
                            ' vertex to the matching offset vertex; the polylines are erased at
                            ' the end with the other temporary entities.
                            For CurPar As Double = 0 To MasFeal.EndParam
                                Dim MasPnt As Point3d = MasFeal.GetPointAtParameter(CurPar)
                                Dim SidPnt As Point3d = SidFeal.GetPointAtParameter(CurPar)
                                Dim CurPly As New Polyline(2)
                                CurPly.AddVertexAt(0, MasPnt.To2D, 0.0, 0.0, 0.0)
                                CurPly.AddVertexAt(1, SidPnt.To2D, 0.0, 0.0, 0.0)
                                LocBtr.AppendEntity(CurPly)
                                LocTrx.AddNewlyCreatedDBObject(CurPly, True)
                                PrxLst.Add(CurPly.ObjectId)
                            Next
                            CurTin.BreaklinesDefinition.AddProximityBreaklines(New ObjectIdCollection(PrxLst.ToArray), MidOrd.Value)
                            EntAll.AddRange(PrxLst.ToArray)
                        End If
                    End If
                    EntAll.Add(SidFea)
                    EntAll.Add(CurSur)
                    CurTin.Rebuild()
                    Dim ItsCnt As Integer = 0
                    Dim OldVol As Double = 0.0
                    ' Both values start at the top of the picked line. MinEle moves with the
                    ' recorded sample OldVol and is the anchor for interpolation.
                    Dim MinEle As Double = MasFeal.GeometricExtents.MaxPoint.Z
                    ' The search starts at the top of the picked line and rises one unit after the
                    ' first sample.
                    Dim CurEle As Double = MasFeal.GeometricExtents.MaxPoint.Z
                    Dim LopEnd As Boolean = False
                    While LopEnd = False
                        If ItsCnt < MaxItr.Value Then
                            ' Exactly one contour is needed as this trial's pond edge; zero or
                            ' several contours end the search with a message.
                            Dim ConAll As ObjectIdCollection = CurTin.ExtractContoursAt(CurEle)
                            If ConAll.Count = 1 Then
                                SidFea = ConAll(0)
                                Dim MasNam As String = PndNam.Text & "-PRI"
                                Dim PriIds As New ObjectIdCollection(New ObjectId() {SidFea, MasFea})
                                ' The primary surface joins the trial contour to the master line
                                ' and is rebuilt and snapshotted before its volume is used.
                                Dim MasSur As ObjectId = TinSurface.Create(MasNam, StyDic(PriSty.Text))
                                Dim MasTin As TinSurface = MasSur.GetObject(OpenMode.ForWrite)
                                MasTin.BreaklinesDefinition.AddStandardBreaklines(PriIds, MidOrd.Value, MaxDis.Value, WedDis.Value, Deg2Rad(WedAng.Value))
                                MasTin.Rebuild()
                                MasTin.CreateSnapshot()
                                MasTin.RebuildSnapshot()
                                'Equivalent Volume
                                Dim SecNam As String = PndNam.Text & "-SEC"
                                ' The secondary surface is built from the contour alone, giving
                                ' the level at the trial elevation that the volume surface
                                ' compares with the primary surface.
                                Dim SecSur As ObjectId = TinSurface.Create(SecNam, StyDic(SecSty.Text))
                                Dim SecTin As TinSurface = SecSur.GetObject(OpenMode.ForWrite)
                                Dim SecIds As New ObjectIdCollection(New ObjectId() {SidFea})
                                SecTin.BreaklinesDefinition.AddStandardBreaklines(SecIds, MidOrd.Value, MaxDis.Value, WedDis.Value, Deg2Rad(WedAng.Value))
                                SecTin.Rebuild()
                                SecTin.CreateSnapshot()
                                SecTin.RebuildSnapshot()
                                Dim TmpNam As String = PndNam.Text & "-VOL"
                                Dim TmpSur As ObjectId = TinVolumeSurface.Create(TmpNam, SecSur, MasSur, StyDic(VolSty.Text))
                                Dim TmpTin As TinVolumeSurface = TmpSur.GetObject(OpenMode.ForWrite)
                                TmpTin.Rebuild()
                                TmpTin.CreateSnapshot()
                                TmpTin.RebuildSnapshot()
                                ItsCnt += 1
                                Dim DelSur As Boolean = False
                                ' The absolute value is taken, so the sign of the net volume
                                ' between the two surfaces does not affect the search.
                                Dim NewVol As Double = Math.Abs(TmpTin.GetVolumeProperties.UnadjustedNetVolume)
                                ' The first sample only records its volume and elevation. While
                                ' that volume stays zero, every pass lands in this branch and the
                                ' elevation keeps rising by one.
                                If OldVol > 0.0 Then
                                    Dim VolPct As Double = TarVol.Value / NewVol
                                    ' This is the percentage gap between target and new volume:
                                    ' target 1000 with a new volume of 1010 gives about 0.99,
                                    ' which is accepted when TolVal is at least that.
                                    If Math.Abs((1.0 - Math.Abs(VolPct)) * 100) <= TolVal.Value Then
                                        EchoString(ActEdt, "DS> Final Volume " & NewVol.ToString("0.0") & " (" & Variance(NewVol, TarVol.Value).ToString("0.0000") & "% Variance), Elevation " & CurEle.ToString("0.00") & ", in " & ItsCnt & " Iterations", True)
                                        ' The converged contour is never added to EntAll, so it
                                        ' remains as the pond outline.
                                        If PlnWed.Checked Then
                                            Dim MasPly As Polyline = LocTrx.GetObject(SidFea, OpenMode.ForWrite)
                                            Weed(MasPly, WedAng.Value, WedAng.Value / 5, MaxDis.Value)
                                            MasPly.Closed = True
                                        End If
                                        ' Surfaces are kept only on convergence with RetSur
                                        ' checked.
                                        If RetSur.Checked = False Then DelSur = True
                                        LopEnd = True
                                    Else
                                        EntAll.Add(SidFea)
                                        Dim VdiOld As Double = TarVol.Value - OldVol
                                        Dim VdiNew As Double = NewVol - OldVol
                                        ' This is linear interpolation from the first sample,
                                        ' which later passes never move: first 400 at elevation
                                        ' 100, target 1000, new 900 at 101 gives scale 600/500 =
                                        ' 1.2 and next elevation 101.2.
                                        Dim VolSca As Double = VdiOld / VdiNew
                                        Dim PlaOld As Double = (CurEle - MinEle) * VolSca
                                        CurEle = MinEle + PlaOld
                                        DelSur = True
                                    End If
                                Else
                                    OldVol = NewVol
                                    MinEle = CurEle
                                    CurEle += 1.0
                                    EntAll.Add(SidFea)
                                    DelSur = True
                                End If
                                ' Each non-converged trial erases its three surfaces, so the next
                                ' pass creates new ones under the same names.
                                If DelSur = True Then
                                    MasTin.Erase()
                                    SecTin.Erase()
                                    TmpTin.Erase()
                                End If
                            Else
                                MsgBox("Contour Extraction Count Error", MsgBoxStyle.Exclamation, "C3DTools")
                                ' All extracted contours are queued for erasing when the count is
                                ' wrong.
                                EntAll.AddRange(ConAll.ToArray)
                                LopEnd = True
                            End If
                        Else
                            ' Reached after MaxItr trials without meeting tolerance; each trial
                            ' contour has already been queued for erasing.
                            MsgBox("Exceeded " & MaxItr.Value & " Iterations", MsgBoxStyle.Exclamation, "C3DTools")
                            LopEnd = True
                        End If
                    End While
                Else
                    MsgBox("FeatureLine Offset Count Error", MsgBoxStyle.Exclamation, "C3DTools")
                    EntAll.AddRange(NewOff.ToArray)
                End If
                ' Erases every queued temporary entity inside the same transaction, before the
                ' commit.
                ObjectErase(LocDtb, EntAll)
                LocTrx.Commit()
                If NewBrk Then FeatureAdd(SidFea, FeaSit.Text, SurNam, Nothing)
            End Using
            Close()
        Else
            MsgBox("Target Volume Appears Too Small", MsgBoxStyle.Exclamation, Text)
        End If
    End Sub

    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        Close()
    End Sub

    Private Sub FeaPik_Click(sender As Object, e As EventArgs) Handles FeaPik.Click
        Dim DocEdt As Editor = Core.Application.DocumentManager.MdiActiveDocument.Editor
        Dim EntOpt As New PromptEntityOptions(vbLf & "DS> Primary FeatureLine: ")
        EntOpt.SetRejectMessage(vbLf & "DS> Selection Error !")
        EntOpt.AddAllowedClass(GetType(FeatureLine), True)
        Dim EntRes As PromptEntityResult = DocEdt.GetEntity(EntOpt)
        If EntRes.Status = PromptStatus.OK Then
            Using LocTrx As Transaction = Core.Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction
                Dim FeaLin As FeatureLine = LocTrx.GetObject(EntRes.ObjectId, OpenMode.ForRead)
                ' Only closed lines with positive area are taken; otherwise the form fields and
                ' Accept are left unchanged.
                If FeaLin.Closed Then
                    If FeaLin.Area > 0.0 Then
                        FeaOid = EntRes.ObjectId
                        FeaNam.Text = FeaLin.Name
                        FeaSit.Text = SiteName(FeaLin)
                        FeaAre.Text = FeaLin.Area.ToString("0.00")
                        FeaMin.Text = FeaLin.GeometricExtents.MinPoint.Z.ToString("0.00")
                        FeaMax.Text = FeaLin.GeometricExtents.MaxPoint.Z.ToString("0.00")
                        ' The pond name defaults to the line's name, or to the DateTimeKey result
                        ' when the line is unnamed.
                        PndNam.Text = IIf(FeaLin.Name.Length > 0, FeaLin.Name, DateTimeKey(Nothing))
                        ' The default target is ten times the area, rounded, so an area of 250.00
                        ' gives 2500.
                        TarVol.Value = Math.Round((FeaLin.Area * 10), 0)
                        Accept.Enabled = True
                        PndNam.SelectAll()
                        PndNam.Focus()
                    Else
                        EchoString(ActEdt, "DS> FeatureLine contains no area!", True)
                    End If
                Else
                    EchoString(ActEdt, "DS> FeatureLine must be closed!", True)
                End If
                LocTrx.Commit()
            End Using
        End If
    End Sub

    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' These values are read back in MainForm_Load. Breakline values are not stored, because
        ' they are taken from the drawing.
        RegPutValue("C3DTools", ObjKey, "SidSlp", SidSlp.Value)
        RegPutValue("C3DTools", ObjKey, "TolVal", TolVal.Value)
        RegPutValue("C3DTools", ObjKey, "BegOfs", BegOfs.Value)
        RegPutValue("C3DTools", ObjKey, "MaxItr", MaxItr.Value)
        RegPutValue("C3DTools", ObjKey, "PrxBrk", PrxBrk.Checked)
        RegPutValue("C3DTools", ObjKey, "PlnWed", PlnWed.Checked)
        RegPutValue("C3DTools", ObjKey, "RetSur", RetSur.Checked)
    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        If ActEdt.DarkTheme Then SetDark(Me)

        'Get the default settings from the drawing
        Dim BrkSet As SettingsCmdAddSurfaceBreaklines = CivilApplication.ActiveDocument.Settings.GetSettings(Of SettingsCmdAddSurfaceBreaklines)()
        SidSlp.Value = RegGetValue("C3DTools", ObjKey, "SidSlp", SidSlp.Value)
        ' The weeding angle is converted from radians to degrees for the form, and Accept converts
        ' it back before adding breaklines.
        MaxDis.Value = BrkSet.DataOptions.SupplementingDistance.Value
        MidOrd.Value = BrkSet.DataOptions.MidOrdinateDistance.Value
        WedAng.Value = Rad2Deg(BrkSet.DataOptions.WeedingAngle.Value)
        WedDis.Value = BrkSet.DataOptions.WeedingDistance.Value
        BegOfs.Value = RegGetValue("C3DTools", ObjKey, "BegOfs", BegOfs.Value)
        TolVal.Value = RegGetValue("C3DTools", ObjKey, "TolVal", TolVal.Value)
        ' MaxItr falls back to 15 when nothing is stored.
        MaxItr.Value = RegGetValue("C3DTools", ObjKey, "MaxItr", 15)
        PrxBrk.Checked = RegGetValue("C3DTools", ObjKey, "PrxBrk", PrxBrk.Checked)
        PlnWed.Checked = RegGetValue("C3DTools", ObjKey, "PlnWed", PlnWed.Checked)
        RetSur.Checked = RegGetValue("C3DTools", ObjKey, "RetSur", RetSur.Checked)
        ' Called directly because assigning Checked raises CheckedChanged only when the value
        ' changes, so the style controls could otherwise keep their initial enabled state.
        RetSur_CheckedChanged(Nothing, Nothing)

        Using LocTrx As Transaction = Core.Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction
            'Setup Styles
            Dim TinDoc As CivilDocument = CivilApplication.ActiveDocument
            ' A style named Border Only is added if missing, before the dictionary is built, so it
            ' appears in the lists.
            If Not TinDoc.Styles.SurfaceStyles.Contains("Border Only") Then TinDoc.Styles.SurfaceStyles.Add("Border Only")
            StyDic = SurfaceStyleDictionary(TinDoc)
            For Each StyKey As KeyValuePair(Of String, ObjectId) In StyDic
                PriSty.Items.Add(StyKey.Key)
                SecSty.Items.Add(StyKey.Key)
                VolSty.Items.Add(StyKey.Key)
            Next
            PriSty.Text = SurfaceStyleBasic(TinDoc)
            SecSty.Text = SurfaceStyleBasic(TinDoc)
            VolSty.Text = SurfaceStyleBasic(TinDoc)
            LocTrx.Commit()
        End Using
        FeaPik.Focus()
    End Sub

    Private Sub MainForm_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' The border becomes sizable only once the form is shown.
        Me.FormBorderStyle = FormBorderStyle.Sizable
    End Sub

    ''' <summary>
    ''' Style choices matter only when surfaces are retained, so they are enabled only then.
    ''' </summary>
    Private Sub RetSur_CheckedChanged(sender As Object, e As EventArgs) Handles RetSur.CheckedChanged
        PriLbl.Enabled = RetSur.Checked
        PriSty.Enabled = RetSur.Checked
        SecLbl.Enabled = RetSur.Checked
        SecSty.Enabled = RetSur.Checked
        VolLbl.Enabled = RetSur.Checked
        VolSty.Enabled = RetSur.Checked
    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        ActEdt.ShowHelp(ObjKey)
    End Sub
#End Region

End Class
