' Computes cumulative volumes of a Civil 3D surface at a list of elevations and shows them in a
' grid that can be exported. The user builds an ordered list of elevations, either as a stepped
' range or as single values, and PrcLst_Click processes that list. With one surface, a flat
' temporary TIN is raised to each elevation and the cut and fill of a volume surface are read
' back. With a second surface, the volume between the two is split into triangles and measured at
' each step. All work runs inside a transaction that is aborted at the end, so nothing is left in
' the drawing.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.DatabaseServices.Styles

Public Class SurVolumeIncr

    ''' <summary>
    ''' Stays True until MainForm_Load finishes, so the handlers that check it ignore events raised
    ''' while the form is being filled.
    ''' </summary>
    Private IsInit As Boolean = True
    ''' <summary>
    ''' Subkey under "C3DTools" where the interval and both check boxes are saved between sessions,
    ''' and the topic passed to ShowHelp.
    ''' </summary>
    Private ObjKey As String = "SurIncVol"

    Private Sub AddInt_Click(sender As Object, e As EventArgs) Handles AddInt.Click

        Dim BegVal As Double = Convert.ToDouble(BegElv.Value)
        Dim EndVal As Double = Convert.ToDouble(EndElv.Value)
        Dim IncrVal As Double = Convert.ToDouble(IntVal.Value)

        ' A zero or negative step would give no usable range, so nothing is added and the current
        ' list is kept.
        If IncrVal > 0 Then
            Dim DblLst As New List(Of Double)
            SupGenDouble.AddRange(DblLst, BegVal, EndVal, IncrVal)

            AddToList(DblLst)

        End If

        ' Each add button hands focus back to the toolbar when it is done.
        TooBar.Focus()

    End Sub

    Private Sub AddSng_Click(sender As Object, e As EventArgs) Handles AddSng.Click

        Dim DblLst As New List(Of Double) From {Convert.ToDouble(SngElv.Value)}

        AddToList(DblLst)

        TooBar.Focus()

    End Sub

    ''' <summary>
    ''' Switches the cut column between raw and base-relative values. BasElv holds the first row's
    ''' cut volume, so unchecking adds it back to each row and checking subtracts it again. Example:
    ''' BasElv "12.40" and a cut of 0.0 becomes 12.4 on uncheck.
    ''' </summary>
    Private Sub BasUse_Click(sender As Object, e As EventArgs) Handles BasUse.Click

        If Not IsInit Then
            ' BasElv is emptied when processing starts, so this does nothing until a run has
            ' filled it.
            If IsValid(BasElv.Text) Then
                Dim ElvAdj As Double = 0.0

                If Not BasUse.Checked Then
                    ElvAdj += ToDouble(BasElv.Text)
                Else
                    ElvAdj -= ToDouble(BasElv.Text)
                End If

                For R As Integer = 0 To ResGrd.RowCount - 1
                    ResGrd.Item(ColCut.Index, R).Value += Math.Round(ElvAdj, 1)
                Next
            End If
        End If

    End Sub

    Private Sub BegElv_Enter(sender As Object, e As EventArgs) Handles BegElv.Enter
        BegElv.Select(0, BegElv.Text.Length)
    End Sub

    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub

    Private Sub ClrLst_Click(sender As Object, e As EventArgs) Handles ClrLst.Click
        ElvLst.Items.Clear()
    End Sub

    Private Sub EndElv_Enter(sender As Object, e As EventArgs) Handles EndElv.Enter
        EndElv.Select(0, EndElv.Text.Length)
    End Sub

    Private Sub IntVal_Enter(sender As Object, e As EventArgs) Handles IntVal.Enter
        IntVal.Select(0, IntVal.Text.Length)
    End Sub

    ''' <summary>
    ''' Saves the interval and the two check box states so MainForm_Load can restore them next time.
    ''' </summary>
    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        RegPutValue("C3DTools", ObjKey, "IntVal", IntVal.Text)
        RegPutValue("C3DTools", ObjKey, "BasUse", BasUse.Checked)
        RegPutValue("C3DTools", ObjKey, "ShoAre", ShoAre.Checked)
    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        If SupExtEditor.DarkTheme(SupExtEditor.ActEdt) Then
            SetDark(Me)
        End If

        ' The title prefix is added only when no debugger is attached.
        If Not Debugger.IsAttached Then Me.Text = $"C3DTools {Me.Text}"
        ' Defaults apply when no saved value exists: an interval of 5.0 and both boxes unchecked.
        IntVal.Text = CType(RegGetValue("C3DTools", ObjKey, "IntVal", "5.0"), String)
        BasUse.Checked = CType(RegGetValue("C3DTools", ObjKey, "BasUse", False), Boolean)
        ShoAre.Checked = CType(RegGetValue("C3DTools", ObjKey, "ShoAre", False), Boolean)

        Using T As Transaction = ActDbs.TransactionManager.StartTransaction

            Dim SurNam As New List(Of String)(KeyArray(Surfaces.GetNameDict))
            PriNam.Items.AddRange(SurNam.ToArray)
            SecNam.Items.AddRange(SurNam.ToArray)

            ' The first name becomes the primary surface and the second, if there is one, the
            ' secondary. With no surfaces, selection and processing are switched off.
            If SurNam.Count > 0 Then
                PriNam.Text = CType(PriNam.Items(0), String)
                If SurNam.Count > 1 Then
                    SecNam.Text = CType(SecNam.Items(1), String)
                End If
            Else
                PriNam.Enabled = False
                SecNam.Enabled = False
                PrcLst.Enabled = False
            End If

        End Using

        ' Both calls run before IsInit is cleared. SecTog_CheckedChanged sets which secondary
        ' controls are enabled, and ShoAre_Click sets whether the area column is shown.
        SecTog_CheckedChanged(Nothing, Nothing)
        ShoAre_Click(Nothing, Nothing)
        IsInit = False

    End Sub

    ''' <summary>
    ''' Fills the grid with one row per elevation in the list: the elevation, its rise above the
    ''' first elevation, an area, and the cut and fill volumes. Controls are disabled during the run
    ''' and enabled again afterwards.
    ''' </summary>
    Private Sub PrcLst_Click(sender As Object, e As EventArgs) Handles PrcLst.Click

        If ElvLst.Items.Count > 0 Then

            BasElv.Text = ""
            DrawClear(ActEdt)
            ResGrd.Rows.Clear()

            Dim ElvLyr As New List(Of Double)
            ' List entries are "0.00" strings written by AddToList, so CDbl reads them back in
            ' ascending order.
            For Each ElvStr As String In ElvLst.Items
                ElvLyr.Add(CDbl(ElvStr))
            Next

            ProBar.Value = 0
            SetButtons(False)
            ' Lets the form repaint the reset grid and the disabled buttons before the long loop
            ' starts.
            DoEvents()

            Using T As Transaction = ActDbs.TransactionManager.StartTransaction

                Dim BndObjId As ObjectId = Surfaces.GetObjectId(PriNam.Text)
                Dim BndTin As TinSurface = BndObjId.GetObject(OpenMode.ForRead)
                Dim BndExt As List(Of Point3d) = HighLow(Surfaces.GetPoints(PriNam.Text, BndTin.GeometricExtents))

                ' Marks the first point returned by HighLow for the primary surface. DrawClear
                ' above removes the marker from the previous run.
                SupExtEditor.DrawTriangle(ActEdt, BndExt(0), 5)
                ActEdt.UpdateScreen()

                Dim CivDoc As CivilDocument = CivilApplication.ActiveDocument
                ' Both volume surfaces use this style. If it is missing it is created here, and
                ' that creation is undone by the abort at the end.
                If Not CivDoc.Styles.SurfaceStyles.Contains("Border Only") Then CivDoc.Styles.SurfaceStyles.Add("Border Only")
                Dim SrfSty As ObjectId = CivDoc.Styles.SurfaceStyles.Item("Border Only")

                If Not SecTog.Checked Then

                    ' Single-surface mode: a flat TIN with four vertices at Z=0, one at each
                    ' corner of the primary surface's extents, is the comparison surface in a
                    ' volume surface against the primary.
                    Dim NewTin As ObjectId = TinSurface.Create(SupExtDateTime.DateTimeKey(), SrfSty)
                    Dim BndSrf As TinSurface = NewTin.GetObject(OpenMode.ForWrite)
                    Dim BndPts As List(Of Point3d) = Points3D(BndTin.GeometricExtents)
                    Dim Vertex As Point3d

                    For J As Integer = 0 To 3
                        Vertex = New Point3d(BndPts(J).X, BndPts(J).Y, 0)
                        BndSrf.AddVertex(Vertex)
                    Next

                    BndSrf.Rebuild()

                    Dim NewVol As ObjectId = TinVolumeSurface.Create(SupExtDateTime.DateTimeKey(), BndObjId, NewTin, SrfSty)
                    Dim VolSrf As TinVolumeSurface = NewVol.GetObject(OpenMode.ForWrite)

                    Dim I As Integer = 0
                    Dim BasSur As Double = 0.0
                    Dim BasFil As Double = 0.0
                    Dim PreElv As Double = 0.0

                    For Each Elev As Double In ElvLyr
                        ElvLst.SelectedIndex = I
                        ElvLst.TopIndex = I
                        ' RaiseSurface moves the flat TIN by the change from the previous
                        ' elevation, so its level equals the current elevation. Example: 100 then
                        ' 105 raises by 100 and then by 5.
                        BndSrf.RaiseSurface(Elev - PreElv)
                        VolSrf.Rebuild()
                        Dim VolPro As VolumeSurfaceProperties = VolSrf.GetVolumeProperties
                        Dim CutVal As Double = VolPro.UnadjustedCutVolume
                        Dim FilVal As Double = VolPro.UnadjustedFillVolume
                        Dim NetVal As Double = VolPro.UnadjustedNetVolume
                        ' The first elevation's cut volume is shown in BasElv. When BasUse is
                        ' checked, the rounded first cut and fill become baselines that later rows
                        ' subtract, so the first row shows about zero.
                        If I = 0 Then
                            BasElv.Text = CutVal.ToString("0.00")
                            If BasUse.Checked Then
                                BasSur = Math.Round(CutVal, 1)
                                BasFil = Math.Round(FilVal, 1)
                                Dim BasNet As Double = Math.Round(NetVal, 1)
                            End If
                        End If

                        ' Area is the sum of the areas of contours taken from the primary surface
                        ' at this elevation. Only polylines whose Elevation exactly equals Elev
                        ' are counted.
                        Dim CrvObjId As ObjectIdCollection = BndTin.ExtractContoursAt(Elev)
                        Dim IncAre As Double = 0.0

                        If CrvObjId.Count > 0 Then

                            For Each PolyId In CrvObjId

                                Dim CrvId As ObjectId = PolyId
                                Dim CrvPoly As Polyline = CrvId.GetObject(OpenMode.ForWrite)

                                If CrvPoly.Elevation.Equals(Elev) Then
                                    IncAre += CrvPoly.Area
                                End If
                            Next
                        End If

                        Dim R As Integer = ResGrd.Rows.Add

                        ResGrd(0, R).Value = Elev

                        ' Column 1 holds the height above the first elevation in the grid, so the
                        ' first row is 0.
                        If R = 0 Then
                            ResGrd(1, R).Value = 0.0
                        Else
                            Dim FirElv As Double = CDbl(ResGrd(0, 0).Value)
                            Dim NowEle As Double = CDbl(ResGrd(0, R).Value)
                            ResGrd(1, R).Value = (NowEle - FirElv)
                        End If

                        ResGrd(2, R).Value = IncAre
                        ResGrd(3, R).Value = Subtract(CutVal, BasSur)
                        ResGrd(4, R).Value = Subtract(FilVal, BasFil)

                        ' Clearing the current cell and refreshing makes each row appear as it is
                        ' computed.
                        ResGrd.CurrentCell = Nothing
                        ResGrd.Refresh()

                        PreElv = Elev
                        I += 1
                        ProBar.Value = CInt((I / ElvLyr.Count) * 100)

                    Next

                    ' The temporary surfaces are erased explicitly, even though the abort below
                    ' also discards them.
                    BndSrf.Erase()
                    VolSrf.Erase()

                ElseIf SecTog.Checked Then

                    Dim Bd2Obj As ObjectId = Surfaces.GetObjectId(SecNam.Text)
                    Dim Bd2Tin As TinSurface = Bd2Obj.GetObject(OpenMode.ForRead)

                    ModelSpace(ActDbs, OpenMode.ForWrite)

                    ' Two-surface mode: the volume surface between primary and secondary is pasted
                    ' into a new TIN. That TIN is then raised by the value Inverted returns for
                    ' its lowest Z, and it is split into triangles once for all steps.
                    Dim NewVol As ObjectId = TinVolumeSurface.Create(SupExtDateTime.DateTimeKey(), BndObjId, Bd2Obj, SrfSty)
                    Dim VolSrf As TinVolumeSurface = NewVol.GetObject(OpenMode.ForWrite)
                    Dim NewTin As ObjectId = TinSurface.Create(SupExtDateTime.DateTimeKey(), SrfSty)
                    Dim NewSrf As TinSurface = NewTin.GetObject(OpenMode.ForWrite)
                    NewSrf.PasteSurface(NewVol)
                    Dim LowExt As Point3d = NewSrf.GeometricExtents.MinPoint
                    NewSrf.RaiseSurface(Inverted(LowExt.Z))
                    Dim SrfTri As List(Of Triangle) = GetTrianglesBasic(NewSrf)
                    ' The first elevation is the starting level, so its row is all zeros and the
                    ' loop begins at index 1.
                    Dim PreElv As Double = Math.Round(ElvLyr(0), 2)
                    Dim R As Integer = ResGrd.Rows.Add
                    ResGrd(0, R).Value = PreElv
                    ResGrd(1, R).Value = 0.0
                    ResGrd(2, R).Value = 0.0
                    ResGrd(3, R).Value = 0.0
                    ResGrd(4, R).Value = 0.0
                    Dim NowElv As Double = 0.0
                    Dim NowDif As Double = 0.0

                    For J As Integer = 1 To ElvLyr.Count - 1
                        NowElv = ElvLyr(J)
                        ' NowDif adds up the steps, so it always equals the current elevation
                        ' minus the first. Example: 100, 105, 110 gives 5 and then 10.
                        NowDif += (NowElv - PreElv)
                        ElvLst.SelectedIndex = J
                        ElvLst.TopIndex = J
                        ' The same triangle set is measured at each cumulative height. Maximized
                        ' and Flattened build the two lists that Volumes compares to get area, cut
                        ' and fill.
                        Dim MaxList As List(Of Triangle) = TriangleList.Maximized(SrfTri, NowDif)
                        Dim MinList As List(Of Triangle) = TriangleList.Flattened(SrfTri, NowDif)
                        Dim VolResults As Triangulation.VolResults = TriangleList.Volumes(MaxList, MinList, ShoAre.Checked)
                        R = ResGrd.Rows.Add
                        ResGrd(0, R).Value = NowElv
                        ResGrd(1, R).Value = NowDif
                        ResGrd(2, R).Value = VolResults.TotAre
                        ResGrd(3, R).Value = VolResults.CutVol
                        ResGrd(4, R).Value = VolResults.FilVol
                        ResGrd.CurrentCell = Nothing
                        ResGrd.Refresh()
                        PreElv = NowElv
                        ' J / Count stops short of 100 on the last pass, so the bar is set to 100
                        ' after the loop.
                        ProBar.Value = CInt((J / ElvLyr.Count) * 100)
                    Next

                    ResGrd.Columns(2).Visible = ShoAre.Checked
                    ProBar.Value = 100
                    VolSrf.Erase()

                End If

                ' The abort rolls back everything made in this transaction, including surfaces,
                ' contour polylines and an added style, so the drawing is left unchanged.
                T.Abort()

            End Using

            SetButtons(True)
            DoEvents()

        Else

            ' With an empty list no transaction is started and the controls keep their state.
            MsgBox("No Elevations Specified", MsgBoxStyle.Exclamation, Me.Text)

        End If

    End Sub

    ''' <summary>
    ''' Reads the secondary surface's highest and lowest Z into SecTop and SecBot. The Tag holds the
    ''' full value and the Text a two-decimal copy. Range defaults are then reset, and the elevation
    ''' list and results are cleared because they no longer match.
    ''' </summary>
    Private Sub SecNam_SelectedIndexChanged(sender As Object, e As EventArgs) Handles SecNam.SelectedIndexChanged

        If Not IsInit AndAlso SecNam.SelectedIndex > -1 Then

            Using T As Transaction = ActDbs.TransactionManager.StartTransaction

                Dim SurRef As ObjectId = Surfaces.GetObjectId(SecNam.Text)
                Dim CivSur As Autodesk.Civil.DatabaseServices.Surface = SurRef.GetObject(OpenMode.ForRead)

                SecTop.Tag = CivSur.GeometricExtents.MaxPoint.Z
                SecTop.Text = CDbl(SecTop.Tag).ToString("0.00")
                SecBot.Tag = CivSur.GeometricExtents.MinPoint.Z
                SecBot.Text = CDbl(SecBot.Tag).ToString("0.00")

                CheckMinMax()

                ElvLst.Items.Clear()
                ResGrd.Rows.Clear()

                ' Only reads were made here, so the commit changes nothing in the drawing.
                T.Commit()

            End Using

        End If

    End Sub

    Private Sub SecTog_CheckedChanged(sender As Object, e As EventArgs) Handles SecTog.CheckedChanged

        SecNam.Enabled = SecTog.Checked
        SecLb1.Enabled = SecTog.Checked
        SecBot.Enabled = SecTog.Checked
        SecLb2.Enabled = SecTog.Checked
        SecTop.Enabled = SecTog.Checked

        ' Turning on the secondary surface reloads its extents so CheckMinMax uses its top
        ' elevation.
        If SecTog.Checked Then
            SecNam_SelectedIndexChanged(Nothing, Nothing)
        End If

    End Sub

    Private Sub ShoAre_Click(sender As Object, e As EventArgs) Handles ShoAre.Click

        ResGrd.Columns(2).Visible = ShoAre.Checked

    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        ShowHelp(ActEdt, ObjKey)
    End Sub

    Private Sub SngElv_Enter(sender As Object, e As EventArgs) Handles SngElv.Enter
        SngElv.Select(0, SngElv.Text.Length)
    End Sub

    ''' <summary>
    ''' Same as the secondary handler but for the primary surface. It has no IsInit check, so the
    ''' selection made in MainForm_Load also runs it.
    ''' </summary>
    Private Sub SurLst_SelectedIndexChanged(sender As Object, e As EventArgs) Handles PriNam.SelectedIndexChanged

        Using T As Transaction = ActDbs.TransactionManager.StartTransaction

            Dim SurRef As ObjectId = Surfaces.GetObjectId(PriNam.Text)
            Dim CivSur As Autodesk.Civil.DatabaseServices.Surface = SurRef.GetObject(OpenMode.ForRead)

            PriTop.Tag = CivSur.GeometricExtents.MaxPoint.Z
            PriTop.Text = CDbl(PriTop.Tag).ToString("0.00")
            PriBot.Tag = CivSur.GeometricExtents.MinPoint.Z
            PriBot.Text = CDbl(PriBot.Tag).ToString("0.00")

            CheckMinMax()

            ElvLst.Items.Clear()
            ResGrd.Rows.Clear()

            T.Commit()

        End Using

    End Sub

    ''' <summary>
    ''' Merges new values into the list. Each value is formatted as "0.00", and values whose text is
    ''' already present are skipped. The result is sorted by number, not by text, so "1000.00" comes
    ''' after "200.00".
    ''' </summary>
    Private Sub AddToList(DblLst As List(Of Double))

        DblLst.Sort()
        Dim ElvLyr As New List(Of String)
        For Each ElvStr As String In ElvLst.Items
            ElvLyr.Add(ElvStr)
        Next

        For Each ElvVal As Double In DblLst
            Dim ElvStr As String = ElvVal.ToString("0.00")
            If Not ElvLyr.Contains(ElvStr) Then
                ElvLyr.Add(ElvStr)
            End If
        Next

        ElvLyr.Sort(Function(A, B) CDbl(A).CompareTo(CDbl(B)))
        ElvLst.Items.Clear()
        For Each ElvStr As String In ElvLyr
            ElvLst.Items.Add(ElvStr)
        Next

    End Sub

    ''' <summary>
    ''' Turns off the base adjustment and all export buttons while processing, so results can't be
    ''' changed or exported while only partly filled.
    ''' </summary>
    Private Sub SetButtons(BooVal As Boolean)

        BasUse.Enabled = BooVal
        BasElv.Enabled = BooVal
        TbrCpy.Enabled = BooVal
        TbrSav.Enabled = BooVal
        TbrPrt.Enabled = BooVal
        TbrTbl.Enabled = BooVal
        TbrExl.Enabled = BooVal
        TbrWrd.Enabled = BooVal

    End Sub

    ''' <summary>
    ''' The range always starts at the primary surface's lowest Z. The end and single values use the
    ''' secondary's top when it is enabled and the primary's top otherwise. The CDec calls depend on
    ''' the Tags having been filled by the selection handlers.
    ''' </summary>
    Private Sub CheckMinMax()

        BegElv.Value = CDec(PriBot.Tag)

        If Not SecTog.Checked Then
            EndElv.Value = CDec(PriTop.Tag)
            SngElv.Value = CDec(PriTop.Tag)
        Else
            EndElv.Value = CDec(SecTop.Tag)
            SngElv.Value = CDec(SecTop.Tag)
        End If

    End Sub

#Region "Toolbar"

    Private Sub TbrCpy_Click(sender As Object, e As EventArgs) Handles TbrCpy.Click

        SupExtDataGrid.SendToClipboard(ResGrd)

    End Sub

    Private Sub TbrSav_Click(sender As Object, e As EventArgs) Handles TbrSav.Click

        SupExtDataGrid.SendToFile(ResGrd)

    End Sub

    Private Sub TbrPrt_Click(sender As Object, e As EventArgs) Handles TbrPrt.Click

        SupExtDataGrid.SendToBrowser(ResGrd)

    End Sub

    Private Sub TbrTbl_Click(sender As Object, e As EventArgs) Handles TbrTbl.Click

        ' The grid's Tag is set to a title from the primary surface name just before the table
        ' export.
        ResGrd.Tag = PriNam.Text & " Cumulative Volume"
        SupExtDataGrid.SendToTable(ResGrd)

    End Sub

    Private Sub TbrExl_Click(sender As Object, e As EventArgs) Handles TbrExl.Click

        ' The Excel and Word exports both pass False as their second argument.
        SupExtDataGrid.SendToExcel(ResGrd, False)

    End Sub

    Private Sub TbrWrd_Click(sender As Object, e As EventArgs) Handles TbrWrd.Click

        SupExtDataGrid.SendToWord(ResGrd, False)

    End Sub

#End Region

End Class
