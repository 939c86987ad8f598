' Command routines for LAS/LAZ lidar files in AutoCAD Civil 3D. Each public Sub is a standalone
' command: it prompts through Windows file dialogs and the active editor, reads points, and then
' either writes a derived .laz file next to the source or draws entities, writes an HTML report,
' or builds a temporary surface in the active drawing. Points are read and written through two
' interfaces. The LidarReader/LidarWriter pair follows a GetPoint, Set..., AddPoint and finally
' SaveAs sequence. The LASzip.Net.laszip object is driven by open_reader, read_point and
' close_reader, or by clean, open_writer, write_point and close_writer. Commands that remember
' answers keep them through SupExtRegistry under "C3DTools", with one section per command name
' held in sCmd. Long loops report progress with EchoString timings and
' ProgressInit/ProgressBump/ProgressStop, and call DoEvents so the editor can repaint.
Imports System.IO
Imports System.Text
Imports System.Windows.Forms
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.DatabaseServices
Imports TinSurface = TorneTix.Mass.TinSurface

''' <summary>
''' Holds no module-level fields, so the commands share nothing except registry values, files on
''' disk and the active drawing; every routine keeps its working data in locals.
''' </summary>
Public Module SurLidarUtils
    ''' <summary>
    ''' Reads the ground-class points of one lidar file, triangulates them, merges the triangles
    ''' into outline polygons with the Clipper library, and draws each merged outline whose area
    ''' reaches a minimum as a closed polyline in model space. The minimum length goes to the
    ''' triangulation and the minimum area to the final filter; both answers are remembered in the
    ''' registry.
    ''' </summary>
    Public Sub BuildingPads()
        ' -----------------------------------------------------------------------------------
        ' Clean dangling command line.
        ' -----------------------------------------------------------------------------------
        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")

        ' -----------------------------------------------------------------------------------
        ' Vars...
        ' -----------------------------------------------------------------------------------
        Dim sCmd As String = "SurLidPad"
        Dim sFil As String
        Dim oDyn As PromptDoubleOptions
        Dim oLen As PromptDoubleResult
        Dim oDyn1 As PromptDoubleOptions
        Dim oAre As PromptDoubleResult
        Dim pnts As List(Of Point3d)
        Dim dtmStart As DateTime
        Dim uiTot As UInt32
        Dim uiCtr As UInt32
        Dim oBtr As BlockTableRecord
        Dim tris As List(Of Triangle)
        Dim tinSur As TinSurface
        Dim dtmStartPads As DateTime
        ' Integer scale factor for Clipper coordinates, set to 10000 before the triangles are
        ' converted and used again to divide the results back; the same value must be used in both
        ' directions or the outlines land in the wrong place.
        Dim iScaPow As Double
        Dim oClpEng As ClipperLib.Clipper
        Dim pths As List(Of List(Of ClipperLib.IntPoint))

        ' -----------------------------------------------------------------------------------
        ' Get file from user.
        ' -----------------------------------------------------------------------------------
        Using oDlg As New OpenFileDialog
            oDlg.Filter = "All Supported Formats|*.las;*.laz" &
                          "|Lidar Format File (*.las)|*.las" &
                          "|Lidar Compressed File (*.laz)|*.laz"
            oDlg.Title = "Select Lidar File"
            oDlg.Multiselect = False
            ' A cancelled dialog ends the command before any prompt or registry write.
            If oDlg.ShowDialog = DialogResult.OK Then
                sFil = oDlg.FileName
            Else
                Exit Sub
            End If

            ' -----------------------------------------------------------------------------------
            ' Get length.
            ' -----------------------------------------------------------------------------------
            oDyn = New PromptDoubleOptions(vbNewLine & "DS> Minimum Length:")
            ' The prompt default comes from the registry section for this command, falling back to
            ' 5.0 the first time; the value entered becomes next run's default once both prompts
            ' succeed.
            oDyn.DefaultValue = SupExtRegistry.RegGetValue("C3DTools", sCmd, "MinLen", 5.0)
            oDyn.UseDefaultValue = True
            oLen = SupExtEditor.ActEdt.GetDouble(oDyn)
            ' Any non-OK status (Escape, an invalid entry) leaves the command without reading the
            ' file.
            If oLen.Status <> PromptStatus.OK Then Exit Sub

            ' -----------------------------------------------------------------------------------
            ' Get area.
            ' -----------------------------------------------------------------------------------
            oDyn1 = New PromptDoubleOptions(vbNewLine & "DS> Minimum Area:")
            ' Same pattern as the length prompt, with a first-run default of 100.0 square drawing
            ' units for the area filter applied at the end.
            oDyn1.DefaultValue = SupExtRegistry.RegGetValue("C3DTools", sCmd, "MinAre", 100.0)
            oDyn1.UseDefaultValue = True
            oAre = SupExtEditor.ActEdt.GetDouble(oDyn1)
            If oAre.Status <> PromptStatus.OK Then Exit Sub

            ' -----------------------------------------------------------------------------------
            ' Save registry.
            ' -----------------------------------------------------------------------------------
            SupExtRegistry.RegPutValue("C3DTools", sCmd, "MinLen", oLen.Value)
            ' The two values are stored only after both prompts return OK, so cancelling at the
            ' area prompt keeps the previously stored length as well.
            SupExtRegistry.RegPutValue("C3DTools", sCmd, "MinAre", oAre.Value)

            ' -----------------------------------------------------------------------------------
            ' Collect points.
            ' -----------------------------------------------------------------------------------
            pnts = New List(Of Point3d)
            ' Start time for the file-reading timing that is echoed once the points are loaded.
            dtmStart = Now

            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Reading Lidar File ... ", False)
            SupGenSystem.DoEvents()

            Using lidFile As New LidarReader
                ' When Open returns False the read loop is skipped and the command continues with
                ' an empty point list.
                If lidFile.Open(sFil) Then
                    uiTot = lidFile.PointCount
                    ' Points are read strictly in file order; each GetPoint call advances the
                    ' reader and exposes that record through Easting, Northing, Elevation and
                    ' Classification.
                    For uiCtr = 0 To uiTot - 1
                        lidFile.GetPoint()
                        ' Only classification 2, which the LAS standard reserves for ground, is
                        ' kept; every other class is read and discarded, so the triangulation
                        ' below sees ground returns only.
                        If lidFile.Classification = 2 Then pnts.Add(New Point3d(lidFile.Easting, lidFile.Northing, lidFile.Elevation))
                    Next
                End If

                ' -----------------------------------------------------------------------------------
                ' Close Lidar.
                ' -----------------------------------------------------------------------------------
                lidFile.Close()
            End Using

            ' Re-echoes the same label with the elapsed seconds appended. The first echo passed
            ' False and this one True, so the text appears to complete in place.
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Reading Lidar File ... " &
                                    (Now.Subtract(dtmStart).TotalSeconds).ToString("0.0000 Seconds"), True)
            SupGenSystem.DoEvents()

            ' -----------------------------------------------------------------------------------
            ' Plot Pads.
            ' -----------------------------------------------------------------------------------
            Using oTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                ' Model space is opened for write inside the transaction; the polylines appended
                ' below persist only because the transaction is committed at the end.
                oBtr = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, OpenMode.ForWrite)

                ' -----------------------------------------------------------------------------------
                ' Get list of triangles in 2D 3-point poly objects.
                ' -----------------------------------------------------------------------------------
                tris = New List(Of Triangle)
                ' The surface is the TorneTix.Mass.TinSurface aliased in the Imports, not the
                ' Civil 3D surface class, so no drawing object is created here.
                tinSur = New TinSurface
                ' SetPoints must come before Build, and Build before Triangles, because the
                ' triangle list is read from the built triangulation.
                tinSur.SetPoints(pnts)
                tinSur.Build(True)
                ' The minimum length entered by the user is handed to Triangles. The returned list
                ' replaces the empty list assigned just above, and each Triangle supplies three
                ' corner points.
                tris = tinSur.Triangles(oLen.Value)
                ' Drops the surface reference once its triangles have been extracted, so it can be
                ' collected before the polygon work starts.
                tinSur = Nothing

                ' -----------------------------------------------------------------------------------
                ' Process Triangles.
                ' -----------------------------------------------------------------------------------
                dtmStartPads = Now

                SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Polygon Analysis/Drawing ... ", False)
                SupGenSystem.DoEvents()

                ' -----------------------------------------------------------------------------------
                ' Intialize Clipper for resulting triangles.
                ' -----------------------------------------------------------------------------------
                iScaPow = 10000.0
                ' Clipper works on 64-bit integer coordinates, so every corner below is multiplied
                ' by iScaPow and converted with CLng, which rounds to the nearest whole number.
                ' For example, X = 1234.56789 becomes 12345678.9 and then 12345679, so four
                ' decimal places survive the round trip. Z is dropped.
                oClpEng = New ClipperLib.Clipper(0)
                For Each tri As Triangle In tris
                    Dim pth As New List(Of ClipperLib.IntPoint)
                    pth.Add(New ClipperLib.IntPoint(CLng(tri.PointA.X * iScaPow), CLng(tri.PointA.Y * iScaPow)))
                    pth.Add(New ClipperLib.IntPoint(CLng(tri.PointB.X * iScaPow), CLng(tri.PointB.Y * iScaPow)))
                    pth.Add(New ClipperLib.IntPoint(CLng(tri.PointC.X * iScaPow), CLng(tri.PointC.Y * iScaPow)))
                    ' Every triangle goes in as a closed subject path and no clip paths are added,
                    ' so the union below simply merges touching or overlapping triangles into
                    ' larger regions.
                    oClpEng.AddPath(pth, ClipperLib.PolyType.ptSubject, True)
                Next

                ' -----------------------------------------------------------------------------------
                ' Join triangles.
                ' -----------------------------------------------------------------------------------
                pths = New List(Of List(Of ClipperLib.IntPoint))
                ' Union with even-odd filling; when Execute returns False nothing is drawn, but
                ' the transaction is still committed. The result paths are the boundaries of the
                ' merged regions, and Clipper can return both outer and hole boundaries in the
                ' same list.
                If oClpEng.Execute(ClipperLib.ClipType.ctUnion, pths, ClipperLib.PolyFillType.pftEvenOdd) Then
                    If pths.Count > 0 Then
                        For Each pth As List(Of ClipperLib.IntPoint) In pths
                            Dim ent As New Polyline
                            For i As Integer = 0 To pth.Count - 1
                                ' Each integer vertex is divided by iScaPow to get back to drawing
                                ' units; zero bulge and zero widths give straight, thin segments.
                                ' The polyline is 2D, so the pad outlines carry no elevation from
                                ' the lidar points.
                                ent.AddVertexAt(i, New Point2d(pth(i).X / iScaPow, pth(i).Y / iScaPow), 0, 0, 0)
                            Next
                            ' Closing the polyline adds the segment from the last Clipper vertex
                            ' back to the first, because Clipper does not repeat the start point.
                            ent.Closed = True

                            ' The area filter is inclusive. With the default of 100, a merged
                            ' region of 10 by 12 units (120) is drawn, while one of 8 by 10 (80)
                            ' is discarded.
                            If ent.Area >= oAre.Value Then
                                ent.SetDatabaseDefaults()
                                oBtr.AppendEntity(ent)
                                ' New entities must be registered with the transaction after
                                ' AppendEntity; otherwise they are not committed with it.
                                oTrn.AddNewlyCreatedDBObject(ent, True)
                            Else
                                ' Rejected polylines never entered the database, so they are
                                ' disposed here instead of being left to the transaction.
                                ent.Dispose()
                            End If
                        Next
                    End If
                End If

                oClpEng = Nothing

                SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Polygon Analysis/Drawing ... " &
                                        (Now.Subtract(dtmStartPads).TotalSeconds).ToString("0.0000 Seconds"), True)
                SupGenSystem.DoEvents()

                ' Commits every appended outline at once; if an exception occurs earlier, the
                ' Using block disposes the transaction uncommitted and no outlines remain.
                oTrn.Commit()
            End Using

        End Using
    End Sub

    ''' <summary>
    ''' Reclassifies every point of the chosen lidar files by comparing its elevation with a
    ''' reference TIN built from web elevation samples. Points no more than a tolerance above the
    ''' reference (or below it) become class 2; all others, and any point inside a chosen closed
    ''' figure, become class 0. The result is written to a new " (Grounded)" .laz file for each
    ''' source.
    ''' </summary>
    Public Sub ClassGround()

        ' -----------------------------------------------------------------------------------
        ' Clean dangling command line.
        ' -----------------------------------------------------------------------------------
        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")

        ' -----------------------------------------------------------------------------------
        ' Vars...
        ' -----------------------------------------------------------------------------------
        Dim sCmd As String = "SurLidGnd"
        Dim oDlg As OpenFileDialog

        ' -----------------------------------------------------------------------------------
        ' Select files.
        ' -----------------------------------------------------------------------------------
        oDlg = New OpenFileDialog
        oDlg.Filter = "All Supported Formats|*.las;*.laz" &
                      "|Lidar Format File (*.las)|*.las" &
                      "|Lidar Compressed File (*.laz)|*.laz"
        oDlg.Title = "Select Lidar Files"
        ' Several files may be chosen; the keep-out figures and the tolerance gathered next are
        ' applied to all of them.
        oDlg.Multiselect = True
        If oDlg.ShowDialog = DialogResult.OK Then

            ' -----------------------------------------------------------------------------------
            ' Get keep-outs...
            ' -----------------------------------------------------------------------------------
            Dim oClosed As New List(Of List(Of Point3d))

            Dim lstFilters As New List(Of TypedValue)
            ' The DXF start filter limits the selection to lightweight polylines; other entities
            ' picked are silently ignored. Closure is not tested, so the vertex list of any
            ' polyline is used as a boundary.
            lstFilters.Add(New TypedValue(DxfCode.Start, "LwPolyline"))
            Dim oFilter As New SelectionFilter(lstFilters.ToArray)

            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Class 0 Closed Figures (Buildings) <Enter for None>...", True)
            ' Pressing Enter or cancelling yields a non-OK status; the keep-out list then stays
            ' empty and the per-point boundary test below is skipped entirely.
            Dim oRes As PromptSelectionResult = SupExtEditor.ActEdt.GetSelection(oFilter)
            If oRes.Status = PromptStatus.OK Then

                Using oTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction

                    For Each oObjId As ObjectId In oRes.Value.GetObjectIds
                        Dim oPln As Polyline
                        ' The object is opened read-only; the cast to Polyline is safe because the
                        ' selection filter admitted only LwPolyline entities.
                        oPln = oObjId.GetObject(OpenMode.ForRead)

                        Dim oPnts As List(Of Point3d) = SupExtCurve.Points(oPln)

                        ' Each polyline's vertex list becomes one keep-out boundary. A point
                        ' inside any of them is written with class 0 whatever its elevation.
                        oClosed.Add(oPnts)
                    Next

                    ' Nothing was modified, so committing only closes the read transaction.
                    oTrn.Commit()
                End Using

            End If

            ' -----------------------------------------------------------------------------------
            ' Get tolerance.
            ' -----------------------------------------------------------------------------------
            Dim oDyn1 As New PromptDoubleOptions(vbNewLine & "DS> Elevation Tolerance:")
            ' Tolerance default is 1.0 drawing units the first time and the last value entered
            ' afterwards.
            oDyn1.DefaultValue = SupExtRegistry.RegGetValue("C3DTools", sCmd, "ElvTol", 1.0)
            oDyn1.UseDefaultValue = True
            Dim oTol As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(oDyn1)
            ' Cancelling the tolerance prompt ends the command without touching any file.
            If oTol.Status = PromptStatus.OK Then

                SupExtRegistry.RegPutValue("C3DTools", sCmd, "ElvTol", oTol.Value)

                ' Each file is processed independently from here on: it gets its own reference
                ' surface, output file and summary line.
                For Each sFil As String In oDlg.FileNames

                    Dim dtmStart As DateTime = Now

                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Processing [" &
                                            Path.GetFileNameWithoutExtension(sFil) & "] ... ", False)
                    SupGenSystem.DoEvents()

                    Dim sNew As String
                    ' The output sits next to the source with " (Grounded)" appended and a .laz
                    ' extension. An existing file of that name is deleted first; File.Delete
                    ' raises no error when the file is absent.
                    sNew = SupGenSystem.FileNameAppended(sFil, " (Grounded)", ".laz")
                    File.Delete(sNew)

                    ' -----------------------------------------------------------------------------------
                    ' Open file.
                    ' -----------------------------------------------------------------------------------
                    Dim lasLid As New LASzip.Net.laszip
                    lasLid.open_reader(sFil, True)

                    ' The source's bounding box is taken straight from the header minimum and
                    ' maximum values, without reading any points.
                    Dim bxLid As New Extents3d(New Point3d(lasLid.header.min_x, lasLid.header.min_y, lasLid.header.min_z),
                                           New Point3d(lasLid.header.max_x, lasLid.header.max_y, lasLid.header.max_z))
                    ' The box is enlarged by ExpandBy with 20 divided by SupGenUnits.UnitScale(2,
                    ' -1) before web samples are requested for it.
                    bxLid = SupExtExtents3d.ExpandBy(bxLid, 20 / SupGenUnits.UnitScale(2, -1))

                    Dim dtmStartWeb As DateTime = Now

                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Obtaining Web Elevations ... ", False)
                    SupGenSystem.DoEvents()

                    ' ComWebElev is created with WebProvider.None and used only for its TilePoints
                    ' call, then released below.
                    Dim iElvWebPts As New ComWebElev(ComWebElev.WebProvider.None)
                    Dim sCrdSys As String = Project.DwgCodeGet
                    ' The box is converted from the drawing's coordinate system code to "LL84" for
                    ' the tile request. The sampled points are converted back with FromLatLon, so
                    ' the reference TIN lies in drawing coordinates like the lidar points.
                    Dim bxTrg As Extents3d = Project.TransformExtents(sCrdSys, "LL84", bxLid)
                    Dim pntsWeb0 As List(Of Point3d) = iElvWebPts.TilePoints(bxTrg, 15)
                    Dim pntsWeb1 As List(Of Point3d) = Project.FromLatLon(pntsWeb0, 2)

                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Obtaining Web Elevations ... " &
                                            (Now.Subtract(dtmStartWeb).TotalSeconds).ToString("0.0000 Seconds"), True)
                    SupGenSystem.DoEvents()

                    ' Reports how many reference points came back; a count of 3 or fewer skips
                    ' this file below.
                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Total of (" & pntsWeb1.Count &
                                                    ") Reference Surface Points Obtained.", True)

                    iElvWebPts = Nothing

                    ' A TIN needs more than three samples here. With three or fewer, the file gets
                    ' no surface and no output, although its earlier output was already deleted.
                    If pntsWeb1.Count > 3 Then

                        ' The temporary surface takes its name from SupExtDateTime.DateTimeKey, so
                        ' it is named after the current time rather than the file.
                        Dim sLayNew As String = SupExtDateTime.DateTimeKey(Nothing)

                        Using oTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                            ' -----------------------------------------------------------------------------------
                            ' Create Web Elev TIN.
                            ' -----------------------------------------------------------------------------------
                            If Not CivilApplication.ActiveDocument.Styles.SurfaceStyles.Contains("Border Only") Then
                                CivilApplication.ActiveDocument.Styles.SurfaceStyles.Add("Border Only")
                            End If

                            Dim oObjIdSty As ObjectId = CivilApplication.ActiveDocument.Styles.SurfaceStyles.Item("Border Only")
                            ' The surface is created in the active drawing. Vertices are added and
                            ' Rebuild is called before any elevation query, because ElevationAt
                            ' reads the rebuilt triangulation.
                            Dim oObjIdWeb As ObjectId = Autodesk.Civil.DatabaseServices.TinSurface.Create(sLayNew, oObjIdSty)
                            Dim oTinWeb As Autodesk.Civil.DatabaseServices.TinSurface = oObjIdWeb.GetObject(OpenMode.ForWrite)
                            oTinWeb.AddVertices(SupExtPntCollection.ToCollection(pntsWeb1))
                            oTinWeb.Rebuild()

                            ' -----------------------------------------------------------------------------------
                            ' Open new output file.
                            ' -----------------------------------------------------------------------------------
                            Dim lasOut As New LASzip.Net.laszip
                            ' clean() resets the output object; a non-zero return skips the
                            ' comparison, so no output file is written for this source.
                            Dim fErr As Int32 = lasOut.clean()
                            If fErr = 0 Then

                                Dim dtmStartGnd = Now

                                ' lstDif collects the elevation difference of each point classed
                                ' as ground; the summary's minimum, maximum, average and median
                                ' are computed from it alone.
                                Dim lstDif As New List(Of Double)
                                Dim iGnd As UInt32 = 0
                                Dim uiTot As UInt32

                                SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Comparing Lidar Elevations ... ", False)
                                SupGenSystem.DoEvents()

                                ' These header fields are copied to the output: version, point
                                ' counts, bounds, offsets, scales and point format. Every other
                                ' field keeps the value that clean() left.
                                lasOut.header.version_major = lasLid.header.version_major
                                lasOut.header.version_minor = lasLid.header.version_minor
                                lasOut.header.number_of_point_records = lasLid.header.number_of_point_records
                                lasOut.header.extended_number_of_point_records = lasLid.header.extended_number_of_point_records
                                lasOut.header.min_x = lasLid.header.min_x
                                lasOut.header.min_y = lasLid.header.min_y
                                lasOut.header.min_z = lasLid.header.min_z
                                lasOut.header.max_x = lasLid.header.max_x
                                lasOut.header.max_y = lasLid.header.max_y
                                lasOut.header.max_z = lasLid.header.max_z
                                lasOut.header.x_offset = lasLid.header.x_offset
                                lasOut.header.y_offset = lasLid.header.y_offset
                                lasOut.header.z_offset = lasLid.header.z_offset
                                lasOut.header.x_scale_factor = lasLid.header.x_scale_factor
                                lasOut.header.y_scale_factor = lasLid.header.y_scale_factor
                                lasOut.header.z_scale_factor = lasLid.header.z_scale_factor
                                lasOut.header.point_data_format = lasLid.header.point_data_format
                                ' The writer is opened only after the header fields above are set,
                                ' because open_writer writes the header from those values. A
                                ' non-zero result skips the point loop.
                                fErr = lasOut.open_writer(sNew, True)

                                If fErr = 0 Then

                                    Dim pnt3d As New Point3d
                                    Dim dblDif As Double = 0.0
                                    Dim dblElvTin As Double = 0.0
                                    Dim crds(2) As Double
                                    ' Uses the legacy point count and falls back to the extended
                                    ' count when the legacy field is zero.
                                    uiTot = lasLid.header.number_of_point_records
                                    If uiTot = 0 Then uiTot = lasLid.header.extended_number_of_point_records
                                    Dim fPer As Int32
                                    ' The progress bar gets 100 steps, and the loop bumps it once
                                    ' per whole-percent change rather than once per point.
                                    SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Evaluating:", 100)
                                    For i As Integer = 0 To uiTot - 1
                                        lasLid.read_point()
                                        lasLid.get_coordinates(crds)
                                        ' Coordinates are copied unchanged from reader to writer.
                                        ' Only classification, intensity and RGB are set on the
                                        ' output point after them; other point fields are not
                                        ' copied here.
                                        lasOut.set_coordinates(crds)
                                        ' Every point starts as class 0, so any point rejected by
                                        ' the keep-out, the surface or the tolerance test is
                                        ' written as class 0.
                                        lasOut.point.classification = 0
                                        pnt3d = New Point3d(crds(0), crds(1), crds(2))

                                        ' -----------------------------------------------------------------------------------
                                        ' Test keep-out, then elevation.
                                        ' -----------------------------------------------------------------------------------
                                        Dim boKpo As Boolean = False
                                        ' The keep-out test runs before the surface query, so
                                        ' points inside a figure cost no elevation lookup; Exit
                                        ' For stops at the first enclosing boundary.
                                        If oClosed.Count > 0 Then
                                            For Each oPntsClos As List(Of Point3d) In oClosed
                                                If SupExtPoint3d.Encloses(oPntsClos, pnt3d) Then
                                                    boKpo = True
                                                    Exit For
                                                End If
                                            Next
                                        End If

                                        If Not boKpo Then

                                            ' The lidar point's XY is looked up on the temporary
                                            ' web TIN to get the reference elevation at that spot.
                                            dblElvTin = CivCommon.ElevationAt(oTinWeb, pnt3d)

                                            ' Only reference elevations greater than -32000 are
                                            ' compared; anything at or below that value leaves the
                                            ' point as class 0.
                                            If dblElvTin > -32000.0 Then

                                                dblDif = crds(2) - dblElvTin
                                                ' The comparison is one-sided. With tolerance 1.0
                                                ' and reference 100.5, a point at 101.3 (difference
                                                ' 0.8) and one at 99.0 (difference -1.5) both become
                                                ' ground, while one at 102.0 (difference 1.5) stays
                                                ' class 0.
                                                If dblDif < oTol.Value Then
                                                    lasOut.point.classification = 2
                                                    lstDif.Add(dblDif)
                                                    ' Ground count used for the Ground and Other figures
                                                    ' in the summary.
                                                    iGnd += 1
                                                End If

                                            End If
                                        End If

                                        lasOut.point.intensity = lasLid.point.intensity
                                        ' RGB is copied element by element into the output point's
                                        ' existing array, and intensity is copied just above.
                                        lasLid.point.rgb.CopyTo(lasOut.point.rgb, 0)
                                        fErr = lasOut.write_point()

                                        ' Integer percent of points done. For example, point 5000
                                        ' of 20000 gives 25; the bar moves only when this value
                                        ' changes.
                                        Dim fNowPer As Int32 = CInt(i / uiTot * 100.0)
                                        If fNowPer <> fPer Then
                                            SupExtEditor.ProgressBump(SupExtEditor.ActEdt)
                                            fPer = fNowPer
                                            SupGenSystem.DoEvents()
                                        End If

                                        ' Checked after the progress update, so a failed
                                        ' write_point stops the loop for this file once that
                                        ' point's percent has been reported.
                                        If fErr <> 0 Then Exit For
                                    Next
                                    SupExtEditor.ProgressStop(SupExtEditor.ActEdt)
                                End If

                                SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Comparing Lidar Elevations ... " &
                                                        (Now.Subtract(dtmStartGnd).TotalSeconds).ToString("0.0000 Seconds"), True)
                                SupGenSystem.DoEvents()

                                ' Other is the total minus ground, so it includes keep-out points,
                                ' points the surface rejected and points over tolerance; the four
                                ' statistics describe the ground differences only.
                                SupExtEditor.EchoString(SupExtEditor.ActEdt,
                                                            "DS> File: [" &
                                                            Path.GetFileNameWithoutExtension(sFil) &
                                                            String.Format("] Ground: {0}, Other: {1}, Min: {2}, Max: {3}, Avg: {4}, Med: {5}",
                                                                  New Object() {iGnd, uiTot - iGnd,
                                                                  SupGenDouble.Minimum(lstDif).ToString("0.00"),
                                                                  SupGenDouble.Maximum(lstDif).ToString("0.00"),
                                                                  SupGenDouble.Average(lstDif).ToString("0.00"),
                                                                  SupGenDouble.Median(lstDif).ToString("0.00")}), True)
                                SupGenSystem.DoEvents()

                            End If
                            ' -----------------------------------------------------------------------------------
                            ' Close Lidar.
                            ' -----------------------------------------------------------------------------------
                            lasLid.close_reader()
                            ' The reader is closed and released at the end of each pass; the next
                            ' file gets a new laszip object.
                            lasLid = Nothing

                            ' -----------------------------------------------------------------------------------
                            ' Close output.
                            ' -----------------------------------------------------------------------------------
                            lasOut.close_writer()
                            ' Closing the writer completes the output .laz file for this source.
                            lasOut = Nothing

                            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Processing [" &
                                        Path.GetFileNameWithoutExtension(sFil) & "] ... " &
                                        (Now.Subtract(dtmStart).TotalSeconds).ToString("0.00 Seconds"), True)
                            SupGenSystem.DoEvents()

                            ' -----------------------------------------------------------------------------------
                            ' Cleanup.
                            ' -----------------------------------------------------------------------------------
                            oTinWeb.Erase()
                            ' The temporary surface is erased and the transaction aborted, so the
                            ' reference TIN built for this file is not kept in the drawing.
                            oTrn.Abort()
                        End Using
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Colors lidar points from a raster image already attached to the drawing. Each point inside
    ''' the image's footprint takes the color of the pixel under it; every other point keeps its own
    ''' color. Each selected file produces a " (Colored)" .laz copy.
    ''' </summary>
    Public Sub ColorByImage()
        ' -----------------------------------------------------------------------------------
        ' Clean dangling command line.
        ' -----------------------------------------------------------------------------------
        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")

        ' -----------------------------------------------------------------------------------
        ' Check for images.
        ' -----------------------------------------------------------------------------------
        If Not SupExtEditor.HasImages(SupExtEditor.ActEdt) Then
            ' Without any image in the drawing there is nothing to sample, so the command stops
            ' before any dialog.
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Current Drawing Contains No Images !!!", True)
            Exit Sub
        End If

        ' -----------------------------------------------------------------------------------
        ' Prompt user.
        ' -----------------------------------------------------------------------------------
        Dim oDlg = New OpenFileDialog
        oDlg.Filter = "All Supported Formats|*.las;*.laz" &
                      "|Lidar Format File (*.las)|*.las" &
                      "|Lidar Compressed File (*.laz)|*.laz"
        oDlg.Title = "Select Lidar Files"
        oDlg.Multiselect = True

        ' A cancelled dialog ends the command before the image prompt.
        If oDlg.ShowDialog <> DialogResult.OK Then Exit Sub

        ' -----------------------------------------------------------------------------------
        ' Prompt user for image.
        ' -----------------------------------------------------------------------------------
        Dim oDyn1 = New PromptEntityOptions(vbLf & "Select Image:")
        oDyn1.SetRejectMessage(vbLf & "DS> Selection Error !")
        ' Only RasterImage entities (and, with the True flag, derived classes) can be picked; any
        ' other pick shows the reject message and prompts again.
        oDyn1.AddAllowedClass(GetType(RasterImage), True)
        Dim oImg As PromptEntityResult = SupExtEditor.ActEdt.GetEntity(oDyn1)
        If oImg.Status <> PromptStatus.OK Then Exit Sub

        ' The transaction is used to open the picked image and its definition; the bitmap, corners
        ' and file name taken from them serve every file in the loop below.
        Using oTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
            Dim oBtr As BlockTableRecord
            oBtr = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, OpenMode.ForWrite)
            Dim oRis As RasterImage
            oRis = oImg.ObjectId.GetObject(OpenMode.ForRead)
            Dim oDef As RasterImageDef
            oDef = oRis.ImageDefId.GetObject(OpenMode.ForRead)
            Dim bxImg As List(Of Point3d)
            ' The image's corner points form the footprint polygon used in the per-point enclosure
            ' test.
            bxImg = SupExtRasterRef.Corners(oRis)
            Dim sImg As String = oDef.SourceFileName
            Dim oMap As System.Drawing.Bitmap
            ' The bitmap is loaded once from the definition's source file and reused for every
            ' point of every selected file.
            oMap = SupExtImage.LoadByStream(sImg)

            ' -----------------------------------------------------------------------------------
            ' Create new files.
            ' -----------------------------------------------------------------------------------
            For Each sFil As String In oDlg.FileNames

                ' Output is written next to each source with " (Colored)" appended and a .laz
                ' extension.
                Dim sNew = SupGenSystem.FileNameAppended(sFil, " (Colored)", ".laz")
                Using oLidIn As New LidarReader
                    Dim pntPix As New System.Drawing.Point

                    If oLidIn.Open(sFil) Then

                        Using oLidOut As New LidarWriter

                            oLidOut.HasIntensity = True
                            ' HasIntensity and HasColor are set before any point is added, so the
                            ' output carries both fields.
                            oLidOut.HasColor = True

                            Dim fPerOld, fPerNew As Integer
                            SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Analyzing: ", 100)
                            ' The loop bound comes from the reader's point count, and the reader
                            ' is then walked one record at a time.
                            Dim uiTot As UInt32 = oLidIn.PointCount
                            For uiCtr As UInt32 = 0 To uiTot - 1

                                oLidIn.GetPoint()

                                ' The source color is the default; it is replaced only when the
                                ' point falls inside the image footprint.
                                Dim oClr = oLidIn.Color

                                Dim oPnt3d = New Point3d(oLidIn.Easting, oLidIn.Northing, oLidIn.Elevation)

                                If SupExtPoint3d.Encloses(bxImg, oPnt3d) Then
                                    ' PixelCoord maps the drawing XY to a bitmap column and row,
                                    ' and GetPixel reads the color there.
                                    pntPix = SupExtRasterRef.PixelCoord(oRis, oPnt3d)
                                    oClr = oMap.GetPixel(pntPix.X, pntPix.Y)
                                End If

                                ' The same record pattern is used throughout the module: set
                                ' position, class, intensity and color, then AddPoint stores the
                                ' record in the writer until SaveAs.
                                oLidOut.SetPoint(oLidIn.Easting, oLidIn.Northing, oLidIn.Elevation)
                                oLidOut.SetClass(oLidIn.Classification)
                                oLidOut.SetIntensity(oLidIn.Intensity)
                                oLidOut.SetColor(oClr)
                                oLidOut.AddPoint()

                                ' Integer percent of points done, used to bump the progress bar
                                ' about 100 times per file.
                                fPerNew = CInt(uiCtr / uiTot * 100)

                                If fPerNew <> fPerOld Then
                                    SupExtEditor.ProgressBump(SupExtEditor.ActEdt)
                                    fPerOld = fPerNew
                                    SupGenSystem.DoEvents()
                                End If

                            Next

                            SupExtEditor.ProgressStop(SupExtEditor.ActEdt)

                            ' SaveAs writes every point added so far. On failure a message box
                            ' names the source file and the loop goes on to the next file.
                            If Not oLidOut.SaveAs(sNew) Then
                                MsgBox("DS> Error Creating File [" &
                                       Path.GetFileNameWithoutExtension(sFil).ToUpper & "]", MsgBoxStyle.Critical)
                            End If

                        End Using
                    End If

                    ' Close runs whether or not Open succeeded, before the reader is disposed.
                    oLidIn.Close()

                End Using

            Next

            oMap = Nothing

            ' Nothing in the drawing changes here; committing just ends the read transaction.
            oTrn.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Merges all points of several lidar files into a single .laz file chosen with a save dialog.
    ''' Each point's position, class, intensity and color is copied as read, with no coordinate
    ''' transformation.
    ''' </summary>
    Public Sub CombineFiles()
        ' -----------------------------------------------------------------------------------
        ' Clean dangling command line.
        ' -----------------------------------------------------------------------------------
        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")

        ' -----------------------------------------------------------------------------------
        ' Process...
        ' -----------------------------------------------------------------------------------
        Dim sCmd As String = "SurLidCom"

        ' -----------------------------------------------------------------------------------
        ' Prompt user for source files.
        ' -----------------------------------------------------------------------------------
        Using oDlgSrc As New OpenFileDialog
            oDlgSrc.Filter = "All Supported Formats|*.las;*.laz" &
                             "|Lidar Format File (*.las)|*.las" &
                             "|Lidar Compressed File (*.laz)|*.laz"
            oDlgSrc.Title = "Select Source Lidar Files"
            oDlgSrc.Multiselect = True
            If oDlgSrc.ShowDialog = DialogResult.OK Then

                ' -----------------------------------------------------------------------------------
                ' Prompt user for output file.
                ' -----------------------------------------------------------------------------------
                Using oDlg As New SaveFileDialog
                    ' The output can only be saved as compressed .laz.
                    oDlg.Filter = "Lidar Compressed File (*.laz)|*.laz"
                    oDlg.Title = "Output Lidar File"
                    If oDlg.ShowDialog = DialogResult.OK Then

                        ' One writer receives the points of every source file in turn; nothing is
                        ' written until SaveAs after the last file.
                        Using oLidOut As New LidarWriter

                            oLidOut.HasIntensity = True
                            oLidOut.HasColor = True

                            ' The progress bar counts files, not points, and advances once per
                            ' file even when that file could not be opened.
                            SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Processing: ", oDlgSrc.FileNames.Length)

                            For Each sFil As String In oDlgSrc.FileNames
                                ' -----------------------------------------------------------------------------------
                                ' Open file.
                                ' -----------------------------------------------------------------------------------
                                Using oLidIn As New LidarReader
                                    ' A file that fails to open adds no points and produces no
                                    ' message; merging continues with the next file.
                                    If oLidIn.Open(sFil) Then
                                        Dim uiTot As UInt32 = oLidIn.PointCount
                                        For uiCtr As UInt32 = 0 To uiTot - 1

                                            oLidIn.GetPoint()

                                            ' Coordinates pass through unchanged, so sources in
                                            ' different coordinate systems are combined as they
                                            ' are.
                                            oLidOut.SetPoint(oLidIn.Easting, oLidIn.Northing, oLidIn.Elevation)
                                            oLidOut.SetClass(oLidIn.Classification)
                                            oLidOut.SetIntensity(oLidIn.Intensity)
                                            oLidOut.SetColor(oLidIn.Color)
                                            oLidOut.AddPoint()

                                        Next
                                    End If

                                    oLidIn.Close()

                                End Using

                                SupExtEditor.ProgressBump(SupExtEditor.ActEdt)
                                SupGenSystem.DoEvents()

                            Next

                            SupExtEditor.ProgressStop(SupExtEditor.ActEdt)

                            ' The merged file is saved once; a failure is reported with the output
                            ' file's name.
                            If Not oLidOut.SaveAs(oDlg.FileName) Then
                                MsgBox("DS> Error Creating File [" &
                                       Path.GetFileNameWithoutExtension(oDlg.FileName).ToUpper & "]", MsgBoxStyle.Critical)
                            End If

                        End Using
                    End If
                End Using
            End If
        End Using

    End Sub

    ''' <summary>
    ''' Converts surface and point files of the supported import formats into .laz files placed
    ''' beside each source. .las files go through LidarConverter; cloud, grid and TIN formats are
    ''' loaded and exported through CloudFile. Points taken from grids and TINs are all written as
    ''' class 2. Grid sources can be thinned with a step value that is asked for only when a grid
    ''' file is among the selection.
    ''' </summary>
    Public Sub ConvertFiles()

        ' -----------------------------------------------------------------------------------
        ' Clean dangling command line.
        ' -----------------------------------------------------------------------------------
        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")

        ' -----------------------------------------------------------------------------------
        ' Process...
        ' -----------------------------------------------------------------------------------
        Dim sCmd As String = "SurLidCnv"

        ' -----------------------------------------------------------------------------------
        ' Prompt user for files.
        ' -----------------------------------------------------------------------------------
        Dim oDlg As New OpenFileDialog
        ' The dialog filter combines the cloud, grid and TIN import filters, sorted, and
        ' SupGenSystem.ExtFilters builds the filter string from them.
        Dim lstExt As New List(Of String)
        lstExt.AddRange(CloudSupport.CldImportFilters.ToArray)
        lstExt.AddRange(GridSupport.GrdImportFilters.ToArray)
        lstExt.AddRange(TinSupport.TinImportFilters.ToArray)
        lstExt.Sort()
        oDlg.Filter = SupGenSystem.ExtFilters(lstExt)
        oDlg.Title = "Select Surface Files"
        oDlg.Multiselect = True
        Dim sSrc As String = Project.DwgCodeGet
        If oDlg.ShowDialog = DialogResult.OK Then

            Dim boAnyGrid As Boolean = False
            ' The grid step defaults to 1 the first time; after that the stored value is offered.
            Dim iStp As Integer = SupExtRegistry.RegGetValue("C3DTools", sCmd, "IntVal", 1)

            For Each sFil As String In oDlg.FileNames
                ' The extension is upper-cased without its dot. For example, "C:\data\tile.xyz"
                ' gives "XYZ".
                Dim sExt As String = Path.GetExtension(sFil).Replace(".", "").ToUpper
                For Each sFmt As String In GridSupport.GrdImportFilters
                    ' A grid filter entry matches when its upper-cased text ends with a dot, the
                    ' extension and a closing parenthesis. For example, an entry "Some Grid
                    ' (*.XYZ)" matches the extension XYZ.
                    If sFmt.ToUpper.EndsWith("." & sExt & ")") Then
                        boAnyGrid = True
                        Exit For
                    End If
                Next sFmt
            Next sFil

            ' The step is asked for only when at least one selected file is a grid. Zero and
            ' negative answers are refused, and a cancelled prompt keeps the stored step without
            ' writing the registry.
            If boAnyGrid Then
                Dim oInt As New PromptIntegerOptions(vbNewLine & "DS> Grid Step Value:")
                oInt.AllowZero = False
                oInt.AllowNegative = False
                oInt.DefaultValue = iStp
                oInt.UseDefaultValue = True
                Dim oRes As PromptIntegerResult
                oRes = SupExtEditor.ActEdt.GetInteger(oInt)
                If oRes.Status = PromptStatus.OK Then
                    iStp = oRes.Value
                    SupExtRegistry.RegPutValue("C3DTools", sCmd, "IntVal", oRes.Value)
                End If
            End If

            ' GetUpperBound(0) is the file count minus one, so five files give a bar of four steps
            ' while the loop bumps it five times.
            SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Processing:", oDlg.FileNames.GetUpperBound(0))
            For Each sSrcFil As String In oDlg.FileNames
                Dim sTrgFil As String = Path.ChangeExtension(sSrcFil, ".laz")
                ' The target is the same path with a .laz extension. A source that is already .laz
                ' has a target equal to itself (compared case-insensitively), so it is skipped
                ' without echo or progress bump.
                If sSrcFil.ToUpper.Equals(sTrgFil.ToUpper) Then Continue For
                Dim dtmStart As DateTime = Now
                Dim sFil As String = Path.GetFileNameWithoutExtension(sSrcFil)
                SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Converting [" & sFil & "] ... ", False)
                SupGenSystem.DoEvents()
                ' Checks run in this order: a literal .LAS extension first, then cloud, grid and
                ' TIN filters. A file matching none of them is echoed and counted but produces no
                ' output.
                If Path.GetExtension(sSrcFil).ToUpper = ".LAS" Then
                    ' LidarConverter writes directly from the .las source to the .laz target path.
                    LidarConverter.ProcessFile(sSrcFil, sTrgFil)
                ElseIf SupGenSystem.ExtContains(CloudSupport.CldImportFilters, Path.GetExtension(sSrcFil)) Then
                    Using oCldFil As New CloudFile
                        oCldFil.Import(sSrcFil, False)
                        ' The CloudFile is exported and disposed within the Using block.
                        oCldFil.Export(sTrgFil)
                    End Using
                ElseIf SupGenSystem.ExtContains(GridSupport.GrdImportFilters, Path.GetExtension(sSrcFil)) Then
                    Dim oGrdFil As New GridFile
                    oGrdFil.Import(sSrcFil, False)
                    Using oCldFil As New CloudFile
                        ' With a step above 1, the step is added to the file name. For example,
                        ' step 3 turns "tile.laz" into "tile (3 Steps).laz", so thinned and
                        ' full-density exports can sit side by side.
                        sTrgFil = IIf(iStp > 1, SupGenSystem.FileNameAppended(sTrgFil, " (" & iStp & " Steps)", ""), sTrgFil)
                        ' The grid's points are requested with the chosen step value.
                        oCldFil.AddList(oGrdFil.Points(iStp))
                        ' Every point taken from a grid is written as class 2 (ground), since grid
                        ' data carries no classification of its own.
                        oCldFil.SetClassValue(2)
                        oCldFil.Export(sTrgFil)
                    End Using
                    oGrdFil = Nothing
                ElseIf SupGenSystem.ExtContains(TinSupport.TinImportFilters, Path.GetExtension(sSrcFil)) Then
                    Dim oTinFil As New TinFile
                    oTinFil.Import(sSrcFil, False)
                    Using oCldFil As New CloudFile
                        ' TIN vertices become cloud points and, as with grids, are all written as
                        ' class 2.
                        oCldFil.AddList(oTinFil.Points)
                        oCldFil.SetClassValue(2)
                        oCldFil.Export(sTrgFil)
                    End Using
                    oTinFil = Nothing
                End If
                SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Converting [" & sFil & "] ... " &
                                        (Now.Subtract(dtmStart).TotalSeconds).ToString("0.0000 Seconds"), True)
                SupGenSystem.DoEvents()

                ' Bumped once per converted file, after its timing echo.
                SupExtEditor.ProgressBump(SupExtEditor.ActEdt)

            Next
            SupExtEditor.ProgressStop(SupExtEditor.ActEdt)
        End If
    End Sub

    ''' <summary>
    ''' Writes a copy of one lidar file that keeps only the points whose XY lies inside a picked
    ''' closed object. The copy is named " (Cropped)" and keeps each kept point's class, intensity
    ''' and color.
    ''' </summary>
    Public Sub CropBoundary()
        ' -----------------------------------------------------------------------------------
        ' Clean dangling command line.
        ' -----------------------------------------------------------------------------------
        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
        ' -----------------------------------------------------------------------------------
        ' Get file from user.
        ' -----------------------------------------------------------------------------------
        Using oDlg As New OpenFileDialog
            oDlg.Filter = "All Supported Formats|*.las;*.laz" &
                          "|Lidar Format File (*.las)|*.las" &
                          "|Lidar Compressed File (*.laz)|*.laz"
            oDlg.Title = "Select Lidar File"
            oDlg.Multiselect = False
            If oDlg.ShowDialog = DialogResult.OK Then
                Dim sOld As String = oDlg.FileName
                ' The target name is echoed before the entity prompt so the user sees where the
                ' result will go.
                Dim sNew As String = SupGenSystem.FileNameAppended(sOld, " (Cropped)", ".laz")
                SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Target File: " & sNew, True)
                SupGenSystem.DoEvents()

                Dim oDyn = New PromptEntityOptions(vbLf & "DS> Select Closed Object: ")
                oDyn.SetRejectMessage(vbLf & "DS> Selection Error !")
                ' No class restriction is added to the prompt, so any entity can be picked; the
                ' vertex-count check below is the only validation.
                Dim oEnt As PromptEntityResult = SupExtEditor.ActEdt.GetEntity(oDyn)
                If oEnt.Status = PromptStatus.OK Then

                    Using oTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction

                        Dim oCrv As Autodesk.AutoCAD.DatabaseServices.Entity = oEnt.ObjectId.GetObject(OpenMode.ForRead)
                        ' The boundary is the entity's point list as returned by
                        ' SupExtEntity.Points with -1.
                        Dim pnts As List(Of Point3d) = SupExtEntity.Points(oCrv, -1)
                        ' At least three points are needed to enclose an area; with fewer, the
                        ' message below is echoed and no file is read.
                        If pnts.Count > 2 Then

                            ' The boundary's bounding box acts as a quick first filter, so the
                            ' slower polygon test runs only for points inside the box.
                            Dim bxLim As Extents3d = SupExtPoint3d.Extents(pnts)

                            Using oLidIn As New LidarReader
                                Dim oPntPix As New System.Drawing.Point
                                If oLidIn.Open(sOld) Then
                                    Using oLidOut As New LidarWriter
                                        oLidOut.HasIntensity = True
                                        oLidOut.HasColor = True
                                        SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Analyzing: ", 100)
                                        Dim uiTot As UInt32 = oLidIn.PointCount
                                        Dim fPerOld, fPerNew As Integer
                                        For uiCtr As UInt32 = 0 To uiTot - 1
                                            oLidIn.GetPoint()
                                            Dim oClr = oLidIn.Color
                                            Dim oPnt3d = New Point3d(oLidIn.Easting, oLidIn.Northing, oLidIn.Elevation)
                                            ' Box test first, then the exact polygon test; only
                                            ' points passing both are written.
                                            If SupExtExtents3d.Encloses(bxLim, oPnt3d, True) Then
                                                If SupExtPoint3d.Encloses(pnts, oPnt3d) Then
                                                    oLidOut.SetPoint(oLidIn.Easting, oLidIn.Northing, oLidIn.Elevation)
                                                    oLidOut.SetClass(oLidIn.Classification)
                                                    oLidOut.SetIntensity(oLidIn.Intensity)
                                                    oLidOut.SetColor(oClr)
                                                    oLidOut.AddPoint()
                                                End If
                                            End If
                                            ' Integer percent of points read, bumped once per
                                            ' change so the bar gets about 100 steps.
                                            fPerNew = CInt(uiCtr / uiTot * 100)
                                            If fPerNew <> fPerOld Then
                                                SupExtEditor.ProgressBump(SupExtEditor.ActEdt)
                                                fPerOld = fPerNew
                                                SupGenSystem.DoEvents()
                                            End If
                                        Next
                                        SupExtEditor.ProgressStop(SupExtEditor.ActEdt)

                                        ' SaveAs runs even when no point passed the tests; a
                                        ' failure is reported with the source file's name.
                                        If Not oLidOut.SaveAs(sNew) Then
                                            MsgBox("DS> Error Creating File [" &
                                                   Path.GetFileNameWithoutExtension(sOld).ToUpper & "]", MsgBoxStyle.Critical)
                                        End If
                                    End Using
                                End If
                                oLidIn.Close()
                            End Using
                        Else
                            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Insufficient Points in Selected Object !!!", True)
                        End If
                        ' The entity was only read; committing closes the transaction.
                        oTrn.Commit()
                    End Using
                End If
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Creates a .laz file from drawing data: points taken from selected objects, the vertices of a
    ''' Civil 3D TIN or grid surface, or surface elevations sampled on a regular grid. Every
    ''' exported point is written with classification 2, as the command echoes before asking for the
    ''' data source.
    ''' </summary>
    Public Sub DrawingMake()
        ' -----------------------------------------------------------------------------------
        ' Clean dangling command line.
        ' -----------------------------------------------------------------------------------
        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
        ' -----------------------------------------------------------------------------------
        ' Get target file.
        ' -----------------------------------------------------------------------------------
        Dim oDlgTrg As New SaveFileDialog
        oDlgTrg.Filter = "Lidar Compressed File (*.laz)|*.laz"
        oDlgTrg.Title = "Output Lidar File"
        ' Cancelling the save dialog ends the command before any prompt.
        If oDlgTrg.ShowDialog = DialogResult.OK Then
            ' -----------------------------------------------------------------------------------
            ' Get data source.
            ' -----------------------------------------------------------------------------------
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> NOTE: All Points Export with Classification 2 (Ground)", True)
            Dim oKey = New PromptKeywordOptions(vbNewLine & "DS> Data Source:")
            oKey.Keywords.Add("Objects")
            oKey.Keywords.Add("Gridsurface")
            oKey.Keywords.Add("Tinsurface")
            oKey.Keywords.Default = "Objects"
            ' AllowNone lets Enter through. Both OK and None are accepted below, and the Select
            ' Case routes on the keyword string.
            oKey.AllowNone = True
            Dim oSrc As PromptResult = SupExtEditor.ActEdt.GetKeywords(oKey)
            If oSrc.Status = PromptStatus.OK Or oSrc.Status = PromptStatus.None Then
                Dim oPnts As New List(Of Point3d)
                ' "Objects" takes points from a general selection. Any other keyword, Gridsurface
                ' or Tinsurface alike, goes to the surface branch, where the picked entity's
                ' actual type decides how vertices are read.
                Select Case oSrc.StringResult
                    Case "Objects"
                        ' -----------------------------------------------------------------------------------
                        ' Get objects from user.
                        ' -----------------------------------------------------------------------------------
                        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Select Surface Objects ...", True)
                        Dim oSS As PromptSelectionResult = SupExtEditor.ActEdt.GetSelection()
                        If oSS.Status = PromptStatus.OK Then
                            Dim oIDs As List(Of ObjectId) = New List(Of ObjectId)(oSS.Value.GetObjectIds)
                            Using oTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                                For Each oID As ObjectId In oSS.Value.GetObjectIds
                                    Dim oEnt As Autodesk.AutoCAD.DatabaseServices.Entity = oID.GetObject(OpenMode.ForRead)
                                    ' Each selected entity contributes the points returned by
                                    ' SupExtEntity.Points with -1, all appended to one list.
                                    oPnts.AddRange(SupExtEntity.Points(oEnt, -1))
                                Next
                                oTrn.Commit()
                            End Using
                            ' The combined list is passed through PurgeDups and then PurgeZero
                            ' before export.
                            SupExtPoint3d.PurgeDups(oPnts, False)
                            SupExtPoint3d.PurgeZero(oPnts)
                        End If
                    Case Else
                        ' -----------------------------------------------------------------------------------
                        ' Get surface object ID.
                        ' -----------------------------------------------------------------------------------
                        Dim oRes = New PromptEntityOptions(vbLf & "DS> Select Surface: ")
                        oRes.SetRejectMessage(vbLf & "DS> Selection Error !")
                        oRes.AddAllowedClass(GetType(Autodesk.Civil.DatabaseServices.TinSurface), True)
                        ' Both Civil 3D surface types can be picked; the reject message appears
                        ' for anything else.
                        oRes.AddAllowedClass(GetType(GridSurface), True)
                        Dim oRes1 As PromptEntityResult = SupExtEditor.ActEdt.GetEntity(oRes)
                        If oRes1.Status = PromptStatus.OK Then
                            ' -----------------------------------------------------------------------------------
                            ' Start transaction...
                            ' -----------------------------------------------------------------------------------
                            Dim oID As ObjectId = oRes1.ObjectId
                            Dim oDoc As CivilDocument = CivilApplication.ActiveDocument
                            Dim oDwg As Database = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database
                            Using oTrn As Transaction = oDwg.TransactionManager.StartTransaction
                                ' -----------------------------------------------------------------------------------
                                ' Get surface.
                                ' -----------------------------------------------------------------------------------
                                Dim oSur As Autodesk.Civil.DatabaseServices.Surface
                                oSur = oID.GetObject(OpenMode.ForRead)
                                ' A distance prompt allows the interval to be typed or picked as
                                ' two points. Negative values are refused, and 0 switches to
                                ' vertex export.
                                Dim oRes2 As New PromptDistanceOptions(vbNewLine & "DS> Interval (0.0 for None):")
                                oRes2.AllowNegative = False
                                oRes2.AllowNone = True
                                oRes2.DefaultValue = 10.0
                                oRes2.UseDefaultValue = True
                                Dim oRes3 As PromptDoubleResult = SupExtEditor.ActEdt.GetDistance(oRes2)
                                If oRes3.Status = PromptStatus.OK Then
                                    Dim dtmStart As DateTime = Now
                                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Collecting Points ... ", False)
                                    SupGenSystem.DoEvents()
                                    ' Exactly 0.0 exports the surface's own vertices; any positive
                                    ' interval samples the surface on a regular XY grid instead.
                                    If oRes3.Value.Equals(0.0) Then
                                        ' -----------------------------------------------------------------------------------
                                        ' Get vertices...
                                        ' -----------------------------------------------------------------------------------
                                        If TypeOf oSur Is Autodesk.Civil.DatabaseServices.TinSurface Then
                                            Dim oTINsur As Autodesk.Civil.DatabaseServices.TinSurface = oSur
                                            ' For a TIN surface every vertex location is exported.
                                            For Each oVer As TinSurfaceVertex In oTINsur.Vertices
                                                oPnts.Add(oVer.Location)
                                            Next
                                        ElseIf TypeOf oSur Is GridSurface Then
                                            Dim oGRDsur As GridSurface = oSur
                                            ' For a grid surface the vertex collection comes from
                                            ' GetVertices(False), and each vertex location is
                                            ' exported.
                                            Dim oVers As GridSurfaceVertexCollection = oGRDsur.GetVertices(False)
                                            For Each oVer As GridSurfaceVertex In oVers
                                                oPnts.Add(oVer.Location)
                                            Next
                                        End If
                                    ElseIf oRes3.Value > 0 Then
                                        ' -----------------------------------------------------------------------------------
                                        ' Get elevations at intervals...
                                        ' -----------------------------------------------------------------------------------
                                        Dim oProps As GeneralSurfaceProperties
                                        ' The sampling grid spans the surface's minimum and
                                        ' maximum X and Y from its general properties.
                                        oProps = oSur.GetGeneralProperties
                                        Dim dblMinX As Double = oProps.MinimumCoordinateX
                                        Dim dblMinY As Double = oProps.MinimumCoordinateY
                                        Dim dblMaxX As Double = oProps.MaximumCoordinateX
                                        Dim dblMaxY As Double = oProps.MaximumCoordinateY
                                        ' Column count rounds the span over the interval plus one
                                        ' with CInt, which rounds halves to even. For example, X
                                        ' from 0 to 100 with interval 10 gives 11 columns, while X
                                        ' from 0 to 95 gives 10.5, which becomes 10.
                                        Dim iCntX As Int32 = CInt((dblMaxX - dblMinX) / oRes3.Value + 1)
                                        Dim iCntY As Int32 = CInt((dblMaxY - dblMinY) / oRes3.Value + 1)
                                        ' The step is recomputed from the count so that the
                                        ' last column and row lie on the far edges.
                                        Dim dblStpY As Double = (dblMaxY - dblMinY) / (iCntY - 1)
                                        ' Continuing the example, 95 divided by 9 gives a step of
                                        ' about 10.56, so the first column is at 0 and the tenth
                                        ' at 95.
                                        Dim dblStpX As Double = (dblMaxX - dblMinX) / (iCntX - 1)
                                        Dim dblY As Double = dblMinY
                                        For iY As Integer = 0 To iCntY - 1
                                            ' X restarts at the minimum for each row, while Y
                                            ' carries on from the previous row.
                                            Dim dblX As Double = dblMinX
                                            For iX As Integer = 0 To iCntX - 1
                                                Try
                                                    ' A sample outside the surface, or in a hole, throws
                                                    ' PointNotOnEntityException; the empty Catch drops
                                                    ' that sample and the grid walk continues.
                                                    Dim dblZ As Double = oSur.FindElevationAtXY(dblX, dblY)
                                                    oPnts.Add(New Point3d(dblX, dblY, dblZ))
                                                Catch ex As Autodesk.Civil.PointNotOnEntityException
                                                End Try
                                                dblX += dblStpX
                                            Next
                                            dblY += dblStpY
                                        Next
                                    End If
                                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Collecting Points ... " &
                                                            (Now.Subtract(dtmStart).TotalSeconds).ToString("0.0000 Seconds"), True)
                                    SupGenSystem.DoEvents()
                                End If
                                ' The surface was only read; committing closes the transaction.
                                oTrn.Commit()
                            End Using
                        End If
                End Select
                ' -----------------------------------------------------------------------------------
                ' Create Lidar File.
                ' -----------------------------------------------------------------------------------
                If oPnts.Count > 0 Then
                    ' The file is written only when at least one point was collected; otherwise
                    ' the user is told that no points were collected.
                    Dim dtmStart As DateTime = Now
                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Creating Lidar File ... ", False)
                    SupGenSystem.DoEvents()
                    Using oFil As New CloudFile
                        oFil.AddList(oPnts)
                        ' Every point gets class 2 regardless of source, matching the note echoed
                        ' when the command started.
                        oFil.SetClassValue(2)
                        ' Export writes to the path from the save dialog shown at the start.
                        oFil.Export(oDlgTrg.FileName)
                    End Using
                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Creating Lidar File ... " &
                                        (Now.Subtract(dtmStart).TotalSeconds).ToString("0.00 Seconds"), True)
                    SupGenSystem.DoEvents()
                Else
                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> No Points Collected !!!", True)
                    SupGenSystem.DoEvents()
                End If

            End If
        End If

    End Sub

    ''' <summary>
    ''' Draws each selected lidar file's header extent as a closed, extruded polyline with a
    ''' centered multiline label. The label gives the file name, LAS version, creation date,
    ''' projection, size, elevation range and point count, and optionally per-class and
    ''' colored-point counts, which require reading every point. Extents are moved into the
    ''' drawing's coordinate system when the file's projection differs. After all files, the labels
    ''' are set to a common height and the view zooms to show every tile.
    ''' </summary>
    Public Sub DrawTiles()
        ' -----------------------------------------------------------------------------------
        ' Clean dangling command line.
        ' -----------------------------------------------------------------------------------
        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")

        ' -----------------------------------------------------------------------------------
        ' Vars...
        ' -----------------------------------------------------------------------------------
        Dim sCmd As String = "SurLidTil"

        ' -----------------------------------------------------------------------------------
        ' Prompt for file.
        ' -----------------------------------------------------------------------------------
        Dim oDlgSrc As New OpenFileDialog
        oDlgSrc.Filter = "All Supported Formats|*.las;*.laz" &
                         "|Lidar Format File (*.las)|*.las" &
                         "|Lidar Compressed File (*.laz)|*.laz"
        oDlgSrc.Title = "Select Lidar Files"
        oDlgSrc.Multiselect = True

        If oDlgSrc.ShowDialog = DialogResult.OK Then

            ' -----------------------------------------------------------------------------------
            ' Vars...
            ' -----------------------------------------------------------------------------------
            Dim dbsDwg As Database = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database

            ' -----------------------------------------------------------------------------------
            ' Ask user question...
            ' -----------------------------------------------------------------------------------
            Dim oKey = New PromptKeywordOptions(vbNewLine & "DS> Include Point Class Counts (Slower)")
            oKey.Keywords.Add("Yes")
            oKey.Keywords.Add("No")
            ' The default keyword is the answer stored from the previous run, or "Yes" the first
            ' time.
            oKey.Keywords.Default = SupExtRegistry.RegGetValue("C3DTools", sCmd, "IncCls", "Yes")
            oKey.AllowNone = True

            ' -----------------------------------------------------------------------------------
            ' Process only if user response given...
            ' -----------------------------------------------------------------------------------
            Dim oRes As PromptResult = SupExtEditor.ActEdt.GetKeywords(oKey)

            ' Enter (None) or a keyword (OK) continues; Escape ends the command without drawing
            ' anything.
            If oRes.Status = PromptStatus.OK Or oRes.Status = PromptStatus.None Then

                ' -----------------------------------------------------------------------------------
                ' Vars...
                ' -----------------------------------------------------------------------------------
                Dim bx3d As New Extents3d

                ' -----------------------------------------------------------------------------------
                ' Vars...
                ' -----------------------------------------------------------------------------------
                Dim bxIDs As New List(Of ObjectId)
                ' Starts at Double.MaxValue so the first tile's text height replaces it; it ends
                ' as the smallest scaled label height among all tiles.
                Dim dblTxt As Double = Double.MaxValue

                ' -----------------------------------------------------------------------------------
                ' Vars...
                ' -----------------------------------------------------------------------------------
                Dim lasLid As New LASzip.Net.laszip

                ' -----------------------------------------------------------------------------------
                ' Update registry...
                ' -----------------------------------------------------------------------------------
                SupExtRegistry.RegPutValue("C3DTools", sCmd, "IncCls", oRes.StringResult)

                ' -----------------------------------------------------------------------------------
                ' Vars...
                ' -----------------------------------------------------------------------------------
                Dim boIncCls As Boolean = IIf(oRes.StringResult = "Yes", True, False)

                Using oTrns As Transaction = dbsDwg.TransactionManager.StartTransaction

                    ' Model space is opened for write through its object ID, within the
                    ' transaction started just above.
                    Dim oBTR As BlockTableRecord = SymbolUtilityServices.GetBlockModelSpaceId(dbsDwg).GetObject(OpenMode.ForWrite)
                    ' -----------------------------------------------------------------------------------
                    ' Vars...
                    ' -----------------------------------------------------------------------------------
                    Dim dtmStart As DateTime = Now

                    ' -----------------------------------------------------------------------------------
                    ' Vars...
                    ' -----------------------------------------------------------------------------------
                    Dim sPrjCgeDwg As String
                    ' The drawing's coordinate system code is fetched once and compared with each
                    ' file's code inside the loop.
                    sPrjCgeDwg = Project.DwgCodeGet

                    ' -----------------------------------------------------------------------------------
                    ' Vars...
                    ' -----------------------------------------------------------------------------------
                    Dim iFil As Integer = 1
                    ' The total file count feeds the "File n of m" status text.
                    Dim iCnt As Integer = oDlgSrc.FileNames.Length

                    ' -----------------------------------------------------------------------------------
                    ' Iterate...
                    ' -----------------------------------------------------------------------------------
                    For Each sFil As String In oDlgSrc.FileNames

                        ' -----------------------------------------------------------------------------------
                        ' Flag...
                        ' -----------------------------------------------------------------------------------
                        SupExtEditor.SetStatus(SupExtEditor.ActEdt, "DS> File " & iFil & " of " & iCnt)
                        SupGenSystem.DoEvents()

                        ' -----------------------------------------------------------------------------------
                        ' Local vars...
                        ' -----------------------------------------------------------------------------------
                        Dim sPrjCge As String
                        ' The file's own projection code is looked up from the file; it may come
                        ' back empty, which disables the transform below.
                        sPrjCge = Project.FindProjection(sFil)

                        ' -----------------------------------------------------------------------------------
                        ' Report on file contents.
                        ' -----------------------------------------------------------------------------------
                        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Processing: [" & Path.GetFileName(sFil) & "]  CGEOCS: [" & sPrjCge & "]", True)

                        ' -----------------------------------------------------------------------------------
                        ' Open file.
                        ' -----------------------------------------------------------------------------------
                        lasLid.open_reader(sFil, True)

                        ' -----------------------------------------------------------------------------------
                        ' Get base point and max elevation.
                        ' -----------------------------------------------------------------------------------
                        Dim pnt3dMin As New Point3d(lasLid.header.min_x, lasLid.header.min_y, lasLid.header.min_z)
                        ' Only header bounds are used for the tile outline, so no points are read
                        ' unless class counts were requested.
                        Dim pnt3dMax As New Point3d(lasLid.header.max_x, lasLid.header.max_y, lasLid.header.max_z)

                        ' -----------------------------------------------------------------------------------
                        ' Get extents.
                        ' -----------------------------------------------------------------------------------
                        Dim bx3dLid As New Extents3d
                        bx3dLid.AddPoint(pnt3dMin)
                        bx3dLid.AddPoint(pnt3dMax)
                        ' The four XY corners of the header box are taken here; the polyline below
                        ' uses exactly four of them.
                        Dim pnts As List(Of Point3d) = SupExtExtents3d.Points2D(bx3dLid)

                        ' -----------------------------------------------------------------------------------
                        ' Get point count.
                        ' -----------------------------------------------------------------------------------
                        Dim uiTot As UInt32 = lasLid.header.number_of_point_records
                        ' Falls back to the extended point count when the legacy count field is
                        ' zero.
                        If uiTot = 0 Then uiTot = lasLid.header.extended_number_of_point_records

                        ' -----------------------------------------------------------------------------------
                        ' Transform if necessary...
                        ' -----------------------------------------------------------------------------------
                        If (SupExtStrings.IsValid(sPrjCgeDwg) And SupExtStrings.IsValid(sPrjCge)) Then
                            If Not sPrjCgeDwg.ToUpper.Equals(sPrjCge.ToUpper) Then
                                ' The transform runs only when both codes are valid and differ,
                                ' ignoring case. Corners are transformed one by one, and the min
                                ' and max points used for label placement and dimensions are
                                ' transformed as well.
                                pnt3dMin = Project.TransformPoint(sPrjCge, sPrjCgeDwg, pnt3dMin)
                                pnt3dMax = Project.TransformPoint(sPrjCge, sPrjCgeDwg, pnt3dMax)
                                pnts = Project.TransformPoints(sPrjCge, sPrjCgeDwg, pnts)
                            End If
                        End If

                        ' -----------------------------------------------------------------------------------
                        ' Draw polygon perimeter.
                        ' -----------------------------------------------------------------------------------
                        Dim oEnt As New Polyline(4)
                        oEnt.SetDatabaseDefaults()
                        For i As Integer = 0 To 3
                            oEnt.AddVertexAt(i, SupExtPoint3d.To2D(pnts.Item(i)), 0, 0, 0)
                        Next
                        ' The outline sits at the highest elevation and is extruded downward by
                        ' the negative thickness. For example, Z from 120 to 150 gives elevation
                        ' 150 and thickness -30, so the tile spans the file's full vertical range.
                        oEnt.Elevation = pnt3dMax.Z
                        oEnt.Thickness = -(pnt3dMax.Z - pnt3dMin.Z)
                        oEnt.Closed = True
                        oBTR.AppendEntity(oEnt)
                        ' Registered with the transaction, the outline also feeds the running
                        ' extents used for the final zoom.
                        oTrns.AddNewlyCreatedDBObject(oEnt, True)

                        ' -----------------------------------------------------------------------------------
                        ' Expand extents.
                        ' -----------------------------------------------------------------------------------
                        bx3d.AddExtents(oEnt.GeometricExtents)

                        ' -----------------------------------------------------------------------------------
                        ' Build text.
                        ' -----------------------------------------------------------------------------------
                        Dim sTxt As String
                        ' Name plus extension, the same result as GetFileName.
                        sTxt = Path.GetFileNameWithoutExtension(sFil) & Path.GetExtension(sFil)
                        sTxt = sTxt & vbNewLine & "LAS " & lasLid.header.version_major & "." &
                                                                       lasLid.header.version_minor & " Format"
                        If lasLid.header.file_creation_year > 0 Then
                            ' The header stores a year and a day of the year, so the date is built
                            ' as January 1 plus the day number minus one; day 32 gives February 1
                            ' of that year. A year of 0 omits the line.
                            sTxt = sTxt & vbNewLine & "DATE: " & New Date(lasLid.header.file_creation_year, 1, 1).AddDays(lasLid.header.file_creation_day - 1)
                        End If
                        ' The PROJ line is added only when a projection code was found for the
                        ' file.
                        If SupExtStrings.IsValid(sPrjCge) Then sTxt = sTxt & vbNewLine & "PROJ: " & sPrjCge
                        Dim sW As String = Format(pnt3dMax.X - pnt3dMin.X, "0.00")
                        Dim sH As String = Format(pnt3dMax.Y - pnt3dMin.Y, "0.00")
                        ' Width, height and depth are taken from the header box after any
                        ' transform, formatted to two decimals.
                        Dim sD As String = Format(pnt3dMax.Z - pnt3dMin.Z, "0.00")
                        sTxt = sTxt & vbNewLine & "(" & sW & "w " & sH & "h " & sD & "d)"
                        ' The elevation range line is skipped for flat data, where the depth is
                        ' zero.
                        If pnt3dMax.Z - pnt3dMin.Z > 0 Then
                            sTxt = sTxt & vbNewLine & Format(pnt3dMin.Z, "0.00") & " to " & Format(pnt3dMax.Z, "0.00")
                        End If
                        If uiTot > 0 Then
                            sTxt = sTxt & vbNewLine & Format(uiTot, "0") & " Total Points"
                            ' Class counts need a full pass over every point, which is why the
                            ' prompt warns that this is slower.
                            If boIncCls Then
                                ' -----------------------------------------------------------------------------------
                                ' Get point count by class.
                                ' -----------------------------------------------------------------------------------
                                Dim dic As New SortedDictionary(Of Byte, UInt32)
                                ' Counts points whose red, green and blue sum is above zero; the
                                ' sum is taken in Long so three large 16-bit values cannot
                                ' overflow.
                                Dim iClr As UInt32 = 0
                                SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Analyzing: ", 100)
                                Dim fPerOld, fPerNew As Integer
                                For uiCtr As Integer = 0 To uiTot - 1
                                    lasLid.read_point()
                                    ' Classification bytes are keys of a SortedDictionary, so the
                                    ' label lists classes in ascending numeric order.
                                    If dic.ContainsKey(lasLid.point.classification) = False Then
                                        dic.Add(lasLid.point.classification, 1)
                                    Else
                                        dic.Item(lasLid.point.classification) = dic.Item(lasLid.point.classification) + 1
                                    End If
                                    Dim rgb = lasLid.point.rgb
                                    If CLng(rgb(0)) + CLng(rgb(1)) + CLng(rgb(2)) > 0 Then
                                        iClr += 1
                                    End If
                                    ' Integer percent of points read, bumped once per change so
                                    ' the progress bar gets about 100 steps.
                                    fPerNew = CInt(uiCtr / uiTot * 100)
                                    If fPerNew <> fPerOld Then
                                        SupExtEditor.ProgressBump(SupExtEditor.ActEdt)
                                        fPerOld = fPerNew
                                        SupGenSystem.DoEvents()
                                    End If
                                Next
                                SupExtEditor.ProgressStop(SupExtEditor.ActEdt)
                                For Each kvp As KeyValuePair(Of Byte, UInt32) In dic
                                    ' One label line per class: the count, the class name from
                                    ' CldClassString, and the numeric code in parentheses.
                                    sTxt = sTxt & vbNewLine & kvp.Value & " " & CloudSupport.CldClassString(kvp.Key) & " (" & kvp.Key & ")"
                                Next
                                sTxt = sTxt & vbNewLine & "(" & Format(iClr, "0") & ") Colored Points"
                            End If
                        End If

                        ' -----------------------------------------------------------------------------------
                        ' Create text object.
                        ' -----------------------------------------------------------------------------------
                        Dim oRef As New MText
                        oRef.SetDatabaseDefaults()
                        ' Middle-center attachment puts the text's center at the box center
                        ' computed below.
                        oRef.Attachment = AttachmentPoint.MiddleCenter
                        Dim dblY As Double = pnt3dMin.Y + (pnt3dMax.Y - pnt3dMin.Y) * (0.5)
                        Dim dblX As Double = pnt3dMin.X + (pnt3dMax.X - pnt3dMin.X) * (0.5)
                        Dim dblZ As Double = pnt3dMin.Z + (pnt3dMax.Z - pnt3dMin.Z) * (0.5)
                        oRef.Location = New Point3d(dblX, dblY, dblZ)
                        ' MText uses \P as its paragraph break, so the vbNewLine separators are
                        ' converted before assignment.
                        oRef.Contents = sTxt.Replace(vbNewLine, "\P")
                        oBTR.AppendEntity(oRef)
                        oTrns.AddNewlyCreatedDBObject(oRef, True)

                        ' -----------------------------------------------------------------------------------
                        ' Fit text in box.
                        ' -----------------------------------------------------------------------------------
                        Dim dblScl As Double = (pnt3dMax.X - pnt3dMin.X) / oRef.ActualWidth * 0.75
                        ' Scales the label about its own location until it spans 75% of the tile
                        ' width. For example, a 1000-unit tile with 400-unit-wide text gives a
                        ' factor of 1000 / 400 * 0.75 = 1.875.
                        oRef.TransformBy(Matrix3d.Scaling(dblScl, oRef.Location))
                        ' Keeps the smallest resulting height so that every label can later be set
                        ' to a size that fits the narrowest tile.
                        dblTxt = Math.Min(dblTxt, oRef.TextHeight)

                        ' -----------------------------------------------------------------------------------
                        ' Store text for resizing later.
                        ' -----------------------------------------------------------------------------------
                        bxIDs.Add(oRef.ObjectId)

                        ' The same laszip object is reused for the next file, so the reader must
                        ' be closed before the next open_reader.
                        lasLid.close_reader()

                        iFil += 1

                    Next
                    ' Clears the "File n of m" status once all files are drawn.
                    SupExtEditor.SetStatus(SupExtEditor.ActEdt, "")

                    ' -----------------------------------------------------------------------------------
                    ' Size text larger.
                    ' -----------------------------------------------------------------------------------
                    If dblTxt > 1.0 Then
                        ' When the smallest fitted height is above 1.0, every label is reset to it
                        ' so all tiles read at one size; otherwise each label keeps its own fitted
                        ' height.
                        For Each oID As ObjectId In bxIDs
                            Dim oTxt As MText = oID.GetObject(OpenMode.ForWrite)
                            oTxt.TextHeight = dblTxt
                        Next
                    End If

                    ' Commits every outline and label at once; the zoom below runs after the
                    ' commit.
                    oTrns.Commit()
                End Using

                ' -----------------------------------------------------------------------------------
                ' Zoom to capture all.
                ' -----------------------------------------------------------------------------------
                Dim dblMinXVew As Double = bx3d.MinPoint.X - ((bx3d.MaxPoint.X - bx3d.MinPoint.X) * 0.05)
                Dim dblMinYVew As Double = bx3d.MinPoint.Y - ((bx3d.MaxPoint.Y - bx3d.MinPoint.Y) * 0.05)
                Dim dblMaxXVew As Double = bx3d.MaxPoint.X + ((bx3d.MaxPoint.X - bx3d.MinPoint.X) * 0.05)
                Dim dblMaxYVew As Double = bx3d.MaxPoint.Y + ((bx3d.MaxPoint.Y - bx3d.MinPoint.Y) * 0.05)
                ' Zooms to the combined extents of all outlines, with the 0.05 margin passed to
                ' ZoomWindow.
                SupExtEditor.ZoomWindow(SupExtEditor.ActEdt, bx3d.MinPoint, bx3d.MaxPoint, 0.05)

            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds an HTML table describing the selected lidar files. Each file gets a row with its
    ''' name, size, date, version, flight, point count, coordinate system and XYZ extents, and
    ''' optionally its per-class counts. A totals row follows. The report is saved as
    ''' LidarReport.htm in the first file's folder and opened with the default viewer.
    ''' </summary>
    Public Sub ListReport()
        ' -----------------------------------------------------------------------------------
        ' Clean dangling command line.
        ' -----------------------------------------------------------------------------------
        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")

        ' -----------------------------------------------------------------------------------
        ' Vars...
        ' -----------------------------------------------------------------------------------
        Dim sCmd As String = "SurLidLst"

        ' -----------------------------------------------------------------------------------
        ' Select files.
        ' -----------------------------------------------------------------------------------
        Dim oDlgCreate As OpenFileDialog
        oDlgCreate = New OpenFileDialog
        oDlgCreate.Filter = "All Supported Formats|*.las;*.laz" &
                            "|Lidar Format File (*.las)|*.las" &
                            "|Lidar Compressed File (*.laz)|*.laz"
        oDlgCreate.Title = "Select Lidar Files"
        oDlgCreate.Multiselect = True
        If oDlgCreate.ShowDialog = DialogResult.OK Then

            Dim oDyn As New PromptKeywordOptions(vbNewLine & "DS> Include Point Class Counts (Slower)")
            oDyn.AllowNone = True
            oDyn.Keywords.Add("Yes")
            oDyn.Keywords.Add("No")
            ' The default keyword is the answer stored from the previous run, or "Yes" the first
            ' time.
            oDyn.Keywords.Default = SupExtRegistry.RegGetValue("C3DTools", sCmd, "IncCls", "Yes")
            Dim oRes As PromptResult = SupExtEditor.ActEdt.GetKeywords(oDyn)

            If oRes.Status = PromptStatus.OK Or oRes.Status = PromptStatus.None Then

                ' Accumulates the extents of every file that opens, for the min and max cells of
                ' the totals row.
                Dim bxLid As New Extents3d
                Dim boIncCls As Boolean = IIf(oRes.StringResult = "Yes", True, False)
                Dim dtmStart As DateTime = Now

                SupExtRegistry.RegPutValue("C3DTools", sCmd, "IncCls", oRes.StringResult)

                ' The report goes to the folder of the first selected file; files from other
                ' folders are still listed, but the Path cell shows this folder only.
                Dim sPth As String = Path.GetDirectoryName(oDlgCreate.FileNames(0))

                ' Every cell's text is wrapped in the same font tag built from MapDefault
                ' settings; the header and data cell prefixes and suffixes also pad the text with
                ' non-breaking spaces.
                Dim sFtAs As String = "<font face='" & MapDefault.HtmFntNam & "' size='" & MapDefault.HtmFntSiz & "'>"
                Dim sFtdn As String = "</font>"
                Dim sThAs As String = "<th>" & sFtAs & "&nbsp;"
                Dim sThdn As String = "&nbsp;" & sFtdn & "</th>"
                Dim sTdAs As String = "<td>" & sFtAs & "&nbsp;"
                Dim sTddn As String = "&nbsp;" & sFtdn & "</td>"

                ' Reserves 100000 characters up front so the builder rarely needs to grow while
                ' rows are appended.
                Dim oWeb As New StringBuilder(100000)
                oWeb.Append("<html><body style='background-color: " & MapDefault.HtmBakCol & "; color: " & MapDefault.HtmForCol & ";'>")
                oWeb.Append("<title>Lidar File Report</title>")
                oWeb.Append(sFtAs & "<b>Lidar File Report</b>" & sFtdn & "<br><br>")
                oWeb.Append("<table style='border-collapse: collapse' border='1' bordercolor='" & MapDefault.HtmBdrCol & "' cellpadding='2'>")
                oWeb.Append("<tr>")
                ' Replace injects an align attribute into the shared cell prefix, a pattern used
                ' for all right-aligned and top-aligned cells below.
                oWeb.Append(sTdAs.Replace("<td>", "<td align='right'>") & "Path:" & sTddn)
                oWeb.Append(sTdAs & sPth & sTddn)
                oWeb.Append("</tr>")
                oWeb.Append("<tr>")
                oWeb.Append(sTdAs.Replace("<td>", "<td align='right'>") & "Date:" & sTddn)
                oWeb.Append(sTdAs & Now.ToString & sTddn)
                oWeb.Append("</tr>")
                oWeb.Append("</table>")
                oWeb.Append("<br>")
                ' Second table: one header row, one row per readable file, then the totals row.
                oWeb.Append("<table style='border-collapse: collapse' border='1' bordercolor='" & MapDefault.HtmBdrCol & "' cellspacing='0' cellpadding='2'>")
                ' -----------------------------------------------------------------------------------
                ' Table heading...
                ' -----------------------------------------------------------------------------------
                oWeb.Append("<tr>")
                oWeb.Append(sThAs & "Name" & sThdn)
                oWeb.Append(sThAs & "Size" & sThdn)
                oWeb.Append(sThAs & "Date" & sThdn)
                oWeb.Append(sThAs & "Vers" & sThdn)
                oWeb.Append(sThAs & "Flight" & sThdn)
                oWeb.Append(sThAs & "Points" & sThdn)
                oWeb.Append(sThAs & "CrdSys" & sThdn)
                oWeb.Append(sThAs & "NorMin" & sThdn)
                oWeb.Append(sThAs & "EasMin" & sThdn)
                oWeb.Append(sThAs & "NorMax" & sThdn)
                oWeb.Append(sThAs & "EasMax" & sThdn)
                oWeb.Append(sThAs & "ElvMin" & sThdn)
                oWeb.Append(sThAs & "ElvMax" & sThdn)
                If boIncCls Then
                    ' The Classifications column exists only when counts were requested, so rows
                    ' add the matching cell under the same condition.
                    oWeb.Append(sThAs & "Classifications" & sThdn)
                End If
                oWeb.Append("</tr>")

                ' Running totals of bytes and points for files that opened successfully.
                Dim ulSizTot As ULong = 0
                Dim ulPntTot As ULong = 0

                ' Class counts summed across all files, sorted by class code, for the totals row.
                Dim dicCls As New SortedDictionary(Of Byte, UInt32)

                SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Evaluating Selected Files ... ", False)
                SupGenSystem.DoEvents()
                SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Evaluating:", oDlgCreate.FileNames.Length)

                Dim lstSrcFils As New List(Of String)(oDlgCreate.FileNames)
                ' Rows appear in the alphabetical order of the full paths, not in the order the
                ' dialog returned.
                lstSrcFils.Sort()

                For Each sFil As String In lstSrcFils

                    ' -----------------------------------------------------------------------------------
                    ' File info.
                    ' -----------------------------------------------------------------------------------
                    Dim infFil As New FileInfo(sFil)
                    ' The projection code fills the CrdSys column; it is looked up whether or not
                    ' the file opens.
                    Dim sPrj As String = Project.FindProjection(sFil)

                    ' -----------------------------------------------------------------------------------
                    ' Process each... 
                    ' Intialize...
                    ' -----------------------------------------------------------------------------------
                    Using oLidIn As New LidarReader

                        ' Per-file class text; it stays empty when counts are not requested or the
                        ' file has no points.
                        Dim sCls As String = ""

                        If oLidIn.Open(sFil) Then

                            ' Only files that open contribute to the combined extents.
                            bxLid.AddExtents(oLidIn.Extents)

                            ' -----------------------------------------------------------------------------------
                            ' Calculate if necessary...
                            ' -----------------------------------------------------------------------------------
                            If oLidIn.PointCount > 0 AndAlso boIncCls Then

                                ' -----------------------------------------------------------------------------------
                                ' Get point count by class.
                                ' -----------------------------------------------------------------------------------
                                Dim dic As New SortedDictionary(Of Byte, UInt32)
                                ' Full pass over the file counting points per classification byte;
                                ' this is the slow part the prompt warns about.
                                For iCtr As Integer = 0 To oLidIn.PointCount - 1
                                    oLidIn.GetPoint()
                                    If dic.ContainsKey(oLidIn.Classification) = False Then
                                        dic.Add(oLidIn.Classification, 1)
                                    Else
                                        dic.Item(oLidIn.Classification) = dic.Item(oLidIn.Classification) + 1
                                    End If
                                Next iCtr

                                ' -----------------------------------------------------------------------------------
                                ' Concat to class string...
                                ' -----------------------------------------------------------------------------------
                                For Each kvp As KeyValuePair(Of Byte, UInt32) In dic

                                    ' Adds a line break before every entry except the first, so
                                    ' each class appears on its own line in the cell.
                                    sCls = sCls & IIf(sCls.Length > 0, "<br>", "")

                                    ' Spaces in the class name become non-breaking spaces so that
                                    ' count, name and code stay on one line inside the cell.
                                    sCls = sCls & kvp.Value & "&nbsp;" & CloudSupport.CldClassString(kvp.Key).Replace(" ", "&nbsp;") & "&nbsp;(" & kvp.Key & ")"

                                    ' Merges this file's counts into the report-wide totals used
                                    ' in the final row.
                                    If Not dicCls.ContainsKey(kvp.Key) Then
                                        dicCls.Add(kvp.Key, kvp.Value)
                                    Else
                                        dicCls.Item(kvp.Key) += kvp.Value
                                    End If

                                Next

                            End If

                            ' -----------------------------------------------------------------------------------
                            ' Start row.
                            ' -----------------------------------------------------------------------------------
                            oWeb.Append("<tr>")

                            ' -----------------------------------------------------------------------------------
                            ' Create row.
                            ' -----------------------------------------------------------------------------------
                            oWeb.Append(sTdAs.Replace("<td>", "<td valign='top'>") & System.IO.Path.GetFileName(sFil) & sTddn)
                            ' Size in kilobytes with thousands separators. For example, 1,536,000
                            ' bytes gives 1500, shown as "1,500KB".
                            oWeb.Append(sTdAs.Replace("<td>", "<td align='right' valign='top'>") & (infFil.Length / 1024).ToString("N0") & "KB" & sTddn)
                            oWeb.Append(sTdAs.Replace("<td>", "<td valign='top'>") & infFil.LastWriteTime.ToString & sTddn)
                            oWeb.Append(sTdAs.Replace("<td>", "<td valign='top'>") & oLidIn.Version.Major & "." & oLidIn.Version.Minor & sTddn)
                            oWeb.Append(sTdAs.Replace("<td>", "<td valign='top'>") & oLidIn.Flight & sTddn)
                            oWeb.Append(sTdAs.Replace("<td>", "<td align='right' valign='top'>") & oLidIn.PointCount.ToString("N0") & sTddn)
                            oWeb.Append(sTdAs.Replace("<td>", "<td valign='top'>") & sPrj & sTddn)
                            ' Columns run northing (Y) before easting (X), matching the NorMin and
                            ' EasMin headings.
                            oWeb.Append(sTdAs.Replace("<td>", "<td align='right' valign='top'>") & oLidIn.Extents.MinPoint.Y.ToString("0.00") & sTddn)
                            oWeb.Append(sTdAs.Replace("<td>", "<td align='right' valign='top'>") & oLidIn.Extents.MinPoint.X.ToString("0.00") & sTddn)
                            oWeb.Append(sTdAs.Replace("<td>", "<td align='right' valign='top'>") & oLidIn.Extents.MaxPoint.Y.ToString("0.00") & sTddn)
                            oWeb.Append(sTdAs.Replace("<td>", "<td align='right' valign='top'>") & oLidIn.Extents.MaxPoint.X.ToString("0.00") & sTddn)
                            oWeb.Append(sTdAs.Replace("<td>", "<td align='right' valign='top'>") & oLidIn.Extents.MinPoint.Z.ToString("0.00") & sTddn)
                            oWeb.Append(sTdAs.Replace("<td>", "<td align='right' valign='top'>") & oLidIn.Extents.MaxPoint.Z.ToString("0.00") & sTddn)
                            If boIncCls Then
                                ' The non-breaking padding is removed from this cell's prefix and
                                ' suffix, leaving the class list unpadded.
                                oWeb.Append(sTdAs.Replace("<td>", "<td valign='top'>").Replace("&nbsp;", "") & sCls & sTddn.Replace("&nbsp;", ""))
                            End If

                            ' -----------------------------------------------------------------------------------
                            ' End row.
                            ' -----------------------------------------------------------------------------------
                            oWeb.Append("</tr>")

                            ' Only files that opened are added to the totals, so the totals row
                            ' matches the listed rows.
                            ulSizTot += Convert.ToUInt64(infFil.Length)
                            ulPntTot += oLidIn.PointCount

                        Else

                            ' An unreadable file gets an echoed error and no table row.
                            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Error Reading [" & sFil & "] !!!", True)

                        End If

                        ' Close runs whether or not Open succeeded, before the reader is disposed.
                        oLidIn.Close()

                    End Using

                    ' Progress advances once per file, readable or not.
                    SupExtEditor.ProgressBump(SupExtEditor.ActEdt)
                    SupGenSystem.DoEvents()

                Next

                SupExtEditor.ProgressStop(SupExtEditor.ActEdt)

                ' Totals row: the empty cells sit under Name, Date, Vers, Flight and CrdSys, so
                ' size, points and extents line up under their headings.
                oWeb.Append("<tr>")
                oWeb.Append("<td>&nbsp;</td>")
                ' Total size in kilobytes, computed from the byte total in the same way as each
                ' row.
                oWeb.Append(sTdAs.Replace("<td>", "<td align='right' valign='top'>") & (ulSizTot / 1024).ToString("N0") & "KB" & sTddn)
                oWeb.Append("<td>&nbsp;</td>")
                oWeb.Append("<td>&nbsp;</td>")
                oWeb.Append("<td>&nbsp;</td>")
                oWeb.Append(sTdAs.Replace("<td>", "<td align='right' valign='top'>") & ulPntTot.ToString("N0") & sTddn)
                oWeb.Append("<td>&nbsp;</td>")
                oWeb.Append(sTdAs.Replace("<td>", "<td align='right' valign='top'>") & bxLid.MinPoint.Y.ToString("0.00") & sTddn)
                oWeb.Append(sTdAs.Replace("<td>", "<td align='right' valign='top'>") & bxLid.MinPoint.X.ToString("0.00") & sTddn)
                oWeb.Append(sTdAs.Replace("<td>", "<td align='right' valign='top'>") & bxLid.MaxPoint.Y.ToString("0.00") & sTddn)
                oWeb.Append(sTdAs.Replace("<td>", "<td align='right' valign='top'>") & bxLid.MaxPoint.X.ToString("0.00") & sTddn)
                oWeb.Append(sTdAs.Replace("<td>", "<td align='right' valign='top'>") & bxLid.MinPoint.Z.ToString("0.00") & sTddn)
                oWeb.Append(sTdAs.Replace("<td>", "<td align='right' valign='top'>") & bxLid.MaxPoint.Z.ToString("0.00") & sTddn)
                ' The totals cell lists the merged counts per class, in ascending class order, in
                ' the same format as the per-file cells.
                If boIncCls Then
                    Dim sCls As String = ""
                    For Each kvp As KeyValuePair(Of Byte, UInt32) In dicCls
                        sCls = sCls & IIf(sCls.Length > 0, "<br>", "")
                        sCls = sCls & kvp.Value & "&nbsp;" & CloudSupport.CldClassString(kvp.Key).Replace(" ", "&nbsp;") & "&nbsp;(" & kvp.Key & ")"
                    Next
                    oWeb.Append(sTdAs.Replace("<td>", "<td valign='top'>").Replace("&nbsp;", "") & sCls & sTddn.Replace("&nbsp;", ""))
                End If
                oWeb.Append("</tr>")

                ' -----------------------------------------------------------------------------------
                ' Terminate web.
                ' -----------------------------------------------------------------------------------
                oWeb.Append("</table>")
                oWeb.Append("</body></html>")

                SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Evaluating Selected Files ... " &
                                                                        (Now.Subtract(dtmStart).TotalSeconds).ToString("0.00 Seconds"), True)
                SupGenSystem.DoEvents()

                ' -----------------------------------------------------------------------------------
                ' Assign web file string name...
                ' -----------------------------------------------------------------------------------
                Dim sWeb As String = sPth & "\LidarReport.htm"

                ' -----------------------------------------------------------------------------------
                ' Write web file.
                ' -----------------------------------------------------------------------------------
                Using oStm As New StreamWriter(sWeb, False, System.Text.Encoding.Default)
                    ' The report is written with the system default encoding and overwrites any
                    ' earlier LidarReport.htm in that folder.
                    oStm.Write(oWeb.ToString)
                    ' After the writer closes, the saved file is handed to Process.Start, which
                    ' opens it with whatever program is registered for .htm files.
                    oStm.Close()
                End Using

                ' -----------------------------------------------------------------------------------
                ' Display web file.
                ' -----------------------------------------------------------------------------------
                System.Diagnostics.Process.Start(sWeb)

            End If

        End If
    End Sub

    ''' <summary>
    ''' Plots points of chosen classes from one or more lidar files as DBPoint entities, limited to
    ''' a picked rectangular window. Points are moved into the drawing's coordinate system when a
    ''' file's projection differs. Any point that carries color is given that color. A file whose
    ''' header box misses the window is skipped without reading its points.
    ''' </summary>
    Public Sub PlotPoints()
        ' -----------------------------------------------------------------------------------
        ' Clean dangling command line.
        ' -----------------------------------------------------------------------------------
        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
        ' -----------------------------------------------------------------------------------
        ' Warn user.
        ' -----------------------------------------------------------------------------------
        Dim sMsg As String = ""
        sMsg = sMsg & "Beware that CAD engines tend to slow down significantly and/or become unresponsive or unstable with massive amounts of points.  A separate session is highly recommended." & vbNewLine & vbNewLine
        sMsg = sMsg & "Are you sure you want to continue?"
        ' Only Yes continues; any other answer ends the command without opening a dialog.
        Dim response As MsgBoxResult = MsgBox(sMsg, MsgBoxStyle.YesNo, "Lidar Tools")
        If response = MsgBoxResult.Yes Then
            Dim oDlg = New OpenFileDialog
            oDlg.Filter = "All Supported Formats|*.las;*.laz" &
                          "|Lidar Format File (*.las)|*.las" &
                          "|Lidar Compressed File (*.laz)|*.laz"
            oDlg.Title = "Select Lidar Files"
            oDlg.Multiselect = True
            If oDlg.ShowDialog = DialogResult.OK Then
                Dim oDwg As Database = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database

                ' -----------------------------------------------------------------------------------
                ' Get classifications.
                ' -----------------------------------------------------------------------------------
                Dim oDyn = New PromptStringOptions(vbNewLine & "DS> Classes (Comma Separated):")
                ' The default class list is "2"; the answer's status is not checked, so the string
                ' result is used as entered.
                oDyn.DefaultValue = "2"
                oDyn.UseDefaultValue = True
                Dim oCls As PromptResult = SupExtEditor.ActEdt.GetString(oDyn)
                Dim lstCls As New List(Of String)
                ' "*" fills the list with the numbers 0 through 256 as strings. Otherwise the
                ' entry is split on commas with no trimming, and the list is later matched by
                ' string, so classes should be typed without spaces, as in "2,6".
                If oCls.StringResult = "*" Then
                    For i As Integer = 0 To 256
                        lstCls.Add(i)
                    Next
                Else
                    lstCls.AddRange(oCls.StringResult.Split(","c))
                End If

                ' -----------------------------------------------------------------------------------
                ' Vars...
                ' -----------------------------------------------------------------------------------
                Dim bxLim As New Extents3d

                ' -----------------------------------------------------------------------------------
                ' Vars...
                ' -----------------------------------------------------------------------------------
                Dim oDlg1 = New PromptPointOptions(vbNewLine & "DS> First Corner:")
                Dim oPnt1 As PromptPointResult = SupExtEditor.ActEdt.GetPoint(oDlg1)
                If oPnt1.Status = PromptStatus.OK Then
                    Dim oDlg2 = New PromptCornerOptions(vbNewLine & "DS> Other Corner:", oPnt1.Value)
                    ' The corner prompt rubber-bands from the first point; only the XY of the two
                    ' points matters, because the window test ignores Z.
                    Dim oPnt2 As PromptPointResult = SupExtEditor.ActEdt.GetCorner(oDlg2)
                    If oPnt2.Status = PromptStatus.OK Then

                        ' -----------------------------------------------------------------------------------
                        ' Get limit.
                        ' -----------------------------------------------------------------------------------
                        bxLim.AddPoint(oPnt1.Value)
                        ' Adding both corners to an empty Extents3d orders them, so the window is
                        ' valid whichever corner was picked first.
                        bxLim.AddPoint(oPnt2.Value)

                        ' -----------------------------------------------------------------------------------
                        ' Vars...
                        ' -----------------------------------------------------------------------------------
                        Dim dtmStart As DateTime = Now

                        ' -----------------------------------------------------------------------------------
                        ' Vars...
                        ' -----------------------------------------------------------------------------------
                        Dim pnts As New List(Of Point3d)

                        ' -----------------------------------------------------------------------------------
                        ' Vars...
                        ' -----------------------------------------------------------------------------------
                        Dim pnts2dClr As New Dictionary(Of Integer, System.Drawing.Color)

                        ' -----------------------------------------------------------------------------------
                        ' Vars...
                        ' -----------------------------------------------------------------------------------
                        Dim sPrjCgeDwg As String
                        ' The drawing's coordinate system code, compared with each file's code to
                        ' decide whether a transform is needed.
                        sPrjCgeDwg = Project.DwgCodeGet

                        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Collecting Qualifying Points ... ", False)
                        SupGenSystem.DoEvents()

                        For Each sFil As String In oDlg.FileNames

                            ' -----------------------------------------------------------------------------------
                            '   Anticpate qualifying points. Do not round and do not recolor.
                            ' -----------------------------------------------------------------------------------
                            Dim boIn As Boolean = True

                            ' -----------------------------------------------------------------------------------
                            '   Get projection.
                            ' -----------------------------------------------------------------------------------
                            Dim sPrjCge As String = Project.FindProjection(sFil)

                            Dim oPrj As ProjectX = Nothing
                            ' A transform object is created only when both codes are valid and
                            ' differ, ignoring case; it is disposed after the file is read.
                            If SupExtStrings.IsValid(sPrjCge) AndAlso SupExtStrings.IsValid(sPrjCgeDwg) Then
                                If Not sPrjCge.ToUpper.Equals(sPrjCgeDwg.ToUpper) Then
                                    oPrj = New ProjectX(sPrjCge, sPrjCgeDwg)
                                End If
                            End If

                            ' -----------------------------------------------------------------------------------
                            '   Open file.
                            '   Initialize old and minimum values.
                            ' -----------------------------------------------------------------------------------
                            Dim lasLid As New LASzip.Net.laszip
                            lasLid.open_reader(sFil, True)

                            Dim ptsInfMin As New Point3d(lasLid.header.min_x, lasLid.header.min_y, lasLid.header.min_z)
                            Dim ptsInfMax As New Point3d(lasLid.header.max_x, lasLid.header.max_y, lasLid.header.max_z)

                            If oPrj IsNot Nothing Then
                                ' The header corners go through the file's transform before the
                                ' window test, so that test works in drawing coordinates.
                                oPrj.TransformPoint(ptsInfMin)
                                oPrj.TransformPoint(ptsInfMax)
                            End If

                            ' -----------------------------------------------------------------------------------
                            '   If necessary, check bounding rectangle.
                            ' -----------------------------------------------------------------------------------
                            If ptsInfMax.X < bxLim.MinPoint.X Then
                                ' The file is skipped when its header box lies entirely left of,
                                ' right of, below or above the window; partial overlap still reads
                                ' every point.
                                boIn = False
                            ElseIf ptsInfMin.X > bxLim.MaxPoint.X Then
                                boIn = False
                            ElseIf ptsInfMax.Y < bxLim.MinPoint.Y Then
                                boIn = False
                            ElseIf ptsInfMin.Y > bxLim.MaxPoint.Y Then
                                boIn = False
                            End If

                            ' -----------------------------------------------------------------------------------
                            '   If necessary, look through file and get points.
                            '   Add class if not already present.
                            ' -----------------------------------------------------------------------------------
                            If boIn Then
                                Dim uiCls As Byte = 0
                                Dim pnt(2) As Double
                                Dim uiTot As UInt32 = lasLid.header.number_of_point_records
                                ' Falls back to the extended point count when the legacy count
                                ' field is zero.
                                If uiTot = 0 Then uiTot = lasLid.header.extended_number_of_point_records

                                For i As Integer = 0 To uiTot - 1
                                    lasLid.read_point()
                                    lasLid.get_coordinates(pnt)
                                    ' The raw classification byte is passed through
                                    ' CloudSupport.ClassValue, and the result's decimal text is
                                    ' what is matched against the class list.
                                    uiCls = CloudSupport.ClassValue(lasLid.point.classification)
                                    If lstCls.Contains(uiCls.ToString) Then
                                        If oPrj IsNot Nothing Then
                                            ' The transform runs only for points of a wanted
                                            ' class, and before the window test, so the comparison
                                            ' uses drawing coordinates.
                                            oPrj.TransformXYZ(pnt(0), pnt(1), pnt(2))
                                        End If
                                        ' Both window bounds are inclusive, so points exactly on
                                        ' the picked edges are plotted.
                                        If pnt(0) >= bxLim.MinPoint.X AndAlso pnt(0) <= bxLim.MaxPoint.X Then
                                            If pnt(1) >= bxLim.MinPoint.Y AndAlso pnt(1) <= bxLim.MaxPoint.Y Then
                                                pnts.Add(New Point3d(pnt(0), pnt(1), pnt(2)))
                                                Dim rgb As UInt16() = lasLid.point.rgb
                                                ' Colors above 256 are treated as 16-bit and divided
                                                ' by 256. For example, 65535 becomes 255.996, which
                                                ' converts to 256, and is then clamped to 255 below;
                                                ' channels of 256 or less are left as they are.
                                                If rgb(0) > 256 OrElse rgb(1) > 256 OrElse rgb(2) > 256 Then
                                                    rgb(0) /= 256
                                                    rgb(1) /= 256
                                                    rgb(2) /= 256
                                                End If
                                                ' A point counts as colored when the sum of the four
                                                ' rgb array elements is above zero; an uncolored
                                                ' point gets no dictionary entry and keeps the
                                                ' default color.
                                                If CLng(rgb(0)) + CLng(rgb(1)) + CLng(rgb(2)) + CLng(rgb(3)) > 0 Then
                                                    rgb(0) = Math.Min(rgb(0), 255)
                                                    rgb(1) = Math.Min(rgb(1), 255)
                                                    rgb(2) = Math.Min(rgb(2), 255)
                                                    ' The key is the point's index in pnts. That list
                                                    ' spans all files, so each colored point has its own
                                                    ' key, and the plotting loop looks the color up by
                                                    ' the same index.
                                                    pnts2dClr.Add(pnts.Count - 1, System.Drawing.Color.FromArgb(rgb(0), rgb(1), rgb(2)))
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                            lasLid.close_reader()
                            ' The reader is released for each file; the next file creates a new
                            ' laszip object.
                            lasLid = Nothing

                            If oPrj IsNot Nothing Then
                                ' Disposes the file's transform so that the next file builds its
                                ' own from its own projection code.
                                oPrj.Dispose()
                                oPrj = Nothing
                            End If

                        Next 'sFil

                        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Collecting Qualifying Points ... " &
                                                (Now.Subtract(dtmStart).TotalSeconds).ToString("0.00 Seconds"), True)
                        SupGenSystem.DoEvents()


                        ' -----------------------------------------------------------------------------------
                        ' Plot points.
                        ' -----------------------------------------------------------------------------------
                        If pnts.Count > 0 Then

                            Dim dtm As DateTime = Now
                            Dim sLayNew As String = SupExtDateTime.DateTimeKey(Nothing)

                            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Plotting (" & pnts.Count & " Points) ... ", False)
                            SupGenSystem.DoEvents()

                            Dim oDwgAct As Database = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database
                            ' All points are appended in one transaction, committed once after the
                            ' loop.
                            Using oTrn As Transaction = oDwgAct.TransactionManager.StartTransaction

                                ' Model space is opened through oDwg, the same active drawing
                                ' database captured before the prompts.
                                Dim oBTR As BlockTableRecord = SymbolUtilityServices.GetBlockModelSpaceId(oDwg).GetObject(OpenMode.ForWrite)

                                For i As Integer = 0 To pnts.Count - 1
                                    Dim oDBP As New DBPoint(pnts(i))
                                    oDBP.SetDatabaseDefaults()
                                    ' The dictionary lookup is skipped entirely when no point
                                    ' carried color.
                                    If pnts2dClr.Count > 0 Then
                                        If pnts2dClr.ContainsKey(i) Then
                                            oDBP.Color = SupExtColorAcd.System2Color(pnts2dClr(i))
                                        End If
                                    End If
                                    oBTR.AppendEntity(oDBP)
                                    oTrn.AddNewlyCreatedDBObject(oDBP, True)
                                Next

                                oTrn.Commit()
                            End Using

                            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Plotting (" & pnts.Count & " Points) ... " &
                                                    (Now.Subtract(dtm).TotalSeconds).ToString("0.00 Seconds"), True)
                            SupGenSystem.DoEvents()

                        End If

                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Reprojects the selected lidar files from a typed source coordinate system code to a typed
    ''' target code. Each point's XYZ is passed through a single ProjectX transform, and class,
    ''' intensity and color are kept. Each result is written as "&lt;name&gt; (&lt;target&gt;).laz"
    ''' next to its source.
    ''' </summary>
    Public Sub ProjectTo()
        ' -----------------------------------------------------------------------------------
        ' Clean dangling command line.
        ' -----------------------------------------------------------------------------------
        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
        ' -----------------------------------------------------------------------------------
        ' Get files.
        ' -----------------------------------------------------------------------------------
        Dim oDlg As New OpenFileDialog
        oDlg.Filter = "All Supported Formats|*.las;*.laz" &
                      "|Lidar Format File (*.las)|*.las" &
                      "|Lidar Compressed File (*.laz)|*.laz"
        oDlg.Title = "Select Lidar Files"
        oDlg.Multiselect = True
        If oDlg.ShowDialog = DialogResult.OK Then
            Dim sOptSrc As PromptStringOptions
            Dim sResSrc As PromptResult
            Dim sOptTrg As PromptStringOptions
            Dim sResTrg As PromptResult
            sOptSrc = New PromptStringOptions(vbNewLine & "DS> Source File(s) System Code:")
            ' The code is taken as typed, with no list or validation; it is upper-cased below
            ' before reaching ProjectX.
            sResSrc = SupExtEditor.ActEdt.GetString(sOptSrc)
            If sResSrc.Status = PromptStatus.OK Then
                sOptTrg = New PromptStringOptions(vbNewLine & "DS> Target File(s) System Code:")
                sResTrg = SupExtEditor.ActEdt.GetString(sOptTrg)
                If sResTrg.Status = PromptStatus.OK Then
                    Dim sSrc As String = sResSrc.StringResult.ToUpper
                    Dim sTrg As String = sResTrg.StringResult.ToUpper
                    ' One transform object serves every selected file and is disposed after the
                    ' last one.
                    Using oPrjF As New ProjectX(sSrc, sTrg)
                        For Each sFilSrc As String In oDlg.FileNames
                            ' Full path without extension, the base for the output name.
                            Dim sFtlTrg As String = Path.GetDirectoryName(sFilSrc) & "\" & Path.GetFileNameWithoutExtension(sFilSrc)
                            ' A "(SOURCE)" tag in the name is removed before the target tag is
                            ' added. For example, with source AAA and target BBB, "tile (AAA)"
                            ' becomes "tile (BBB).laz". The match uses the upper-cased code, so
                            ' only a tag written in capitals is removed.
                            If sFtlTrg.Contains("(" & sSrc & ")") Then sFtlTrg = sFtlTrg.Replace("(" & sSrc & ")", "").Trim
                            ' The target tag uses the code exactly as typed, not the upper-cased
                            ' form.
                            Dim sRes As String = sFtlTrg & " (" & sResTrg.StringResult & ").laz"
                            Dim iOld, iNew As Integer

                            Using oLidIn As New LidarReader
                                Dim pnt As New System.Drawing.Point

                                If oLidIn.Open(sFilSrc) Then

                                    Using oLidOut As New LidarWriter

                                        oLidOut.HasIntensity = True
                                        oLidOut.HasColor = True

                                        SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Analyzing: ", 100)
                                        Dim uiTot As UInt32 = oLidIn.PointCount
                                        For i As UInt32 = 0 To uiTot - 1
                                            oLidIn.GetPoint()
                                            Dim dblX As Double = oLidIn.Easting
                                            Dim dblY As Double = oLidIn.Northing
                                            Dim dblZ As Double = oLidIn.Elevation
                                            ' TransformXYZ updates the three variables in place,
                                            ' so the transformed values are what SetPoint
                                            ' receives.
                                            oPrjF.TransformXYZ(dblX, dblY, dblZ)
                                            oLidOut.SetPoint(dblX, dblY, dblZ)
                                            oLidOut.SetClass(oLidIn.Classification)
                                            oLidOut.SetIntensity(oLidIn.Intensity)
                                            oLidOut.SetColor(oLidIn.Color)
                                            oLidOut.AddPoint()

                                            ' Integer percent of points processed, bumped once per
                                            ' change so the bar gets about 100 steps per file.
                                            iNew = CInt(i / uiTot * 100)

                                            If iNew <> iOld Then
                                                SupExtEditor.ProgressBump(SupExtEditor.ActEdt)
                                                iOld = iNew
                                                SupGenSystem.DoEvents()
                                            End If

                                        Next
                                        SupExtEditor.ProgressStop(SupExtEditor.ActEdt)
                                        ' A failed save reports the source file's name and moves
                                        ' on to the next file.
                                        If Not oLidOut.SaveAs(sRes) Then
                                            MsgBox("DS> Error Creating File [" & Path.GetFileNameWithoutExtension(sFilSrc).ToUpper & "]", MsgBoxStyle.Critical)
                                        End If
                                    End Using
                                End If

                                oLidIn.Close()

                            End Using

                        Next

                    End Using
                End If
            End If
        End If 'oDlg
    End Sub

    ''' <summary>
    ''' Rotates every point of the selected lidar files about a picked base point by an entered
    ''' angle, leaving elevations unchanged. Each result is written as a " (Rotated)" .laz copy.
    ''' </summary>
    Public Sub Rotate()
        ' -----------------------------------------------------------------------------------
        ' Clean dangling command line.
        ' -----------------------------------------------------------------------------------
        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")

        ' -----------------------------------------------------------------------------------
        ' Get files.
        ' -----------------------------------------------------------------------------------
        Dim oDlg = New OpenFileDialog
        oDlg.Filter = "All Supported Formats|*.las;*.laz" &
                      "|Lidar Format File (*.las)|*.las" &
                      "|Lidar Compressed File (*.laz)|*.laz"
        oDlg.Title = "Select Lidar Files"
        oDlg.Multiselect = True
        Dim sWhich As String = "All"
        If oDlg.ShowDialog = DialogResult.OK Then

            ' -----------------------------------------------------------------------------------
            ' Get base point.
            ' -----------------------------------------------------------------------------------
            Dim oDlg1 = New PromptPointOptions(vbNewLine & "DS> Base Point:")
            Dim oPnt1 As PromptPointResult = SupExtEditor.ActEdt.GetPoint(oDlg1)
            If oPnt1.Status = PromptStatus.OK Then

                ' -----------------------------------------------------------------------------------
                ' Get rotation angle.
                ' -----------------------------------------------------------------------------------
                Dim oDyn1 = New PromptDoubleOptions(vbNewLine & "DS> Clockwise Rotation:")
                ' No default is offered, so a value must be entered.
                Dim oDbl1 As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(oDyn1)
                If oDbl1.Status = PromptStatus.OK Then
                    ' An angle of exactly 0.0 is rejected with a message and no files are written.
                    If Not oDbl1.Value.Equals(0.0) Then

                        For Each sFil As String In oDlg.FileNames

                            ' Output goes next to each source with " (Rotated)" appended and a
                            ' .laz extension.
                            Dim sNew = SupGenSystem.FileNameAppended(sFil, " (Rotated)", ".laz")
                            Using oLidIn As New LidarReader
                                Dim pnt As New System.Drawing.Point

                                If oLidIn.Open(sFil) Then

                                    Using oLidOut As New LidarWriter

                                        oLidOut.HasIntensity = True
                                        oLidOut.HasColor = True

                                        Dim fPerOld, fPerNew As Integer
                                        SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Analyzing: ", 100)
                                        Dim uiTot As UInt32 = oLidIn.PointCount
                                        For uiCtr As UInt32 = 0 To uiTot - 1

                                            oLidIn.GetPoint()

                                            Dim oPnt As New Point3d(oLidIn.Easting, oLidIn.Northing, oLidIn.Elevation)

                                            ' Each point is converted to an azimuth and horizontal
                                            ' distance from the base point; the angle is added to
                                            ' the azimuth and the point is rebuilt with
                                            ' SupGenMath.PntPolar at the same distance.
                                            Dim dblAzi As Double = SupGenMath.Azimuth(oPnt1.Value, oPnt)
                                            Dim dblDis As Double = SupGenMath.Distance(oPnt1.Value, oPnt, False)
                                            Dim dblAziNew As Double = dblAzi + oDbl1.Value
                                            ' The original Z is passed through, so only the
                                            ' horizontal position changes.
                                            Dim oPntNew = SupGenMath.PntPolar(oPnt1.Value, dblAziNew, dblDis, oPnt.Z)

                                            oLidOut.SetPoint(oPntNew.X, oPntNew.Y, oPntNew.Z)
                                            oLidOut.SetClass(oLidIn.Classification)
                                            oLidOut.SetIntensity(oLidIn.Intensity)
                                            oLidOut.SetColor(oLidIn.Color)
                                            oLidOut.AddPoint()

                                            ' Integer percent of points processed, bumped once per
                                            ' change.
                                            fPerNew = CInt(uiCtr / uiTot * 100)

                                            If fPerNew <> fPerOld Then
                                                SupExtEditor.ProgressBump(SupExtEditor.ActEdt)
                                                fPerOld = fPerNew
                                                SupGenSystem.DoEvents()
                                            End If

                                        Next

                                        SupExtEditor.ProgressStop(SupExtEditor.ActEdt)

                                        ' A failed save reports the source file's name and moves
                                        ' on to the next file.
                                        If Not oLidOut.SaveAs(sNew) Then
                                            MsgBox("DS> Error Creating File [" &
                                                   Path.GetFileNameWithoutExtension(sFil).ToUpper & "]", MsgBoxStyle.Critical)
                                        End If

                                    End Using
                                End If

                                oLidIn.Close()

                            End Using

                        Next
                    Else
                        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Rotation Angle = 0.0, Nothing to Do !!!", True)
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Scales every point of the selected lidar files about a picked base point by an entered
    ''' factor, applied to XY, to Z, or to all three. Class, intensity and color are kept, and each
    ''' result is written as a " (Scaled)" .laz copy.
    ''' </summary>
    Public Sub Scale()
        ' -----------------------------------------------------------------------------------
        ' Clean dangling command line.
        ' -----------------------------------------------------------------------------------
        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")

        ' -----------------------------------------------------------------------------------
        ' Get files.
        ' -----------------------------------------------------------------------------------
        Dim oDlg = New OpenFileDialog
        oDlg.Filter = "All Supported Formats|*.las;*.laz" &
                      "|Lidar Format File (*.las)|*.las" &
                      "|Lidar Compressed File (*.laz)|*.laz"
        oDlg.Title = "Select Lidar Files"
        oDlg.Multiselect = True
        Dim sWhich As String = "All"
        If oDlg.ShowDialog = DialogResult.OK Then

            ' -----------------------------------------------------------------------------------
            ' Get base point.
            ' -----------------------------------------------------------------------------------
            Dim oDlg1 = New PromptPointOptions(vbNewLine & "DS> Base Point:")
            Dim oPnt1 As PromptPointResult = SupExtEditor.ActEdt.GetPoint(oDlg1)
            If oPnt1.Status = PromptStatus.OK Then

                ' -----------------------------------------------------------------------------------
                ' Get scale factor.
                ' -----------------------------------------------------------------------------------
                Dim oDyn1 = New PromptDoubleOptions(vbNewLine & "DS> Scale Factor:")
                ' The default factor of 1.0 means that accepting it changes nothing, and the check
                ' below then stops the command.
                oDyn1.DefaultValue = 1.0
                oDyn1.UseDefaultValue = True
                ' The prompt sets no zero or negative limits, so such factors reach the point
                ' loop.
                Dim oDbl1 As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(oDyn1)
                If oDbl1.Status = PromptStatus.OK Then
                    ' A factor of exactly 1.0 is rejected with a message and no files are written.
                    If Not oDbl1.Value.Equals(1.0) Then

                        ' -----------------------------------------------------------------------------------
                        ' Get scale component.
                        ' -----------------------------------------------------------------------------------
                        Dim oKey = New PromptKeywordOptions(vbNewLine & "DS> Scale Dimension:")
                        oKey.Keywords.Add("All")
                        oKey.Keywords.Add("XY")
                        oKey.Keywords.Add("Z")
                        oKey.Keywords.Default = "All"
                        ' Enter accepts the default "All"; both OK and None statuses continue
                        ' below.
                        oKey.AllowNone = True
                        Dim oDyn2 As PromptResult = SupExtEditor.ActEdt.GetKeywords(oKey)
                        If oDyn2.Status = PromptStatus.OK Or oDyn2.Status = PromptStatus.None Then
                            ' The keyword picks which coordinates are scaled: "All", "XY" or "Z".
                            sWhich = oDyn2.StringResult

                            For Each sFil As String In oDlg.FileNames

                                ' Output goes next to each source with " (Scaled)" appended and a
                                ' .laz extension.
                                Dim sNew = SupGenSystem.FileNameAppended(sFil, " (Scaled)", ".laz")
                                Using oLidIn As New LidarReader
                                    Dim pnt As New System.Drawing.Point

                                    If oLidIn.Open(sFil) Then

                                        Using oLidOut As New LidarWriter

                                            oLidOut.HasIntensity = True
                                            oLidOut.HasColor = True

                                            Dim fPerOld, fPerNew As Integer
                                            SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Analyzing: ", 100)
                                            Dim uiTot As UInt32 = oLidIn.PointCount
                                            For uiCtr As UInt32 = 0 To uiTot - 1

                                                oLidIn.GetPoint()

                                                ' For "Z" only, the horizontal factor is 1.0, so X
                                                ' and Y come out equal to their input.
                                                Dim dXY As Double = If(sWhich = "Z", 1.0, oDbl1.Value)
                                                Dim dY As Double = oPnt1.Value.Y + (oLidIn.Northing - oPnt1.Value.Y) * dXY
                                                ' Each offset from the base point is multiplied by
                                                ' the factor. With base (100, 200, 50), factor 2 and
                                                ' point (110, 205, 60), X becomes 120 and Y becomes
                                                ' 210.
                                                Dim dX As Double = oPnt1.Value.X + (oLidIn.Easting - oPnt1.Value.X) * dXY
                                                ' The original elevation is set first; for "All" and
                                                ' "Z" it is replaced just below, while for "XY" it
                                                ' is kept.
                                                oLidOut.SetPoint(dX, dY, oLidIn.Elevation)

                                                ' Elevation is scaled from the base point's elevation.
                                                If sWhich = "All" Or sWhich = "Z" Then
                                                    Dim dZ1 As Double = oLidIn.Elevation
                                                    ' Continuing the example, Z becomes 50 + (60 - 50) *
                                                    ' 2 = 70.
                                                    Dim dZ2 As Double = oPnt1.Value.Z + (dZ1 - oPnt1.Value.Z) * oDbl1.Value
                                                    oLidOut.SetElevation(dZ2)
                                                End If
                                                oLidOut.SetClass(oLidIn.Classification)
                                                oLidOut.SetIntensity(oLidIn.Intensity)
                                                oLidOut.SetColor(oLidIn.Color)
                                                oLidOut.AddPoint()

                                                ' Integer percent of points processed, bumped once
                                                ' per change.
                                                fPerNew = CInt(uiCtr / uiTot * 100)

                                                If fPerNew <> fPerOld Then
                                                    SupExtEditor.ProgressBump(SupExtEditor.ActEdt)
                                                    fPerOld = fPerNew
                                                    SupGenSystem.DoEvents()
                                                End If

                                            Next

                                            SupExtEditor.ProgressStop(SupExtEditor.ActEdt)

                                            ' A failed save reports the source file's name and
                                            ' moves on to the next file.
                                            If Not oLidOut.SaveAs(sNew) Then
                                                MsgBox("DS> Error Creating File [" &
                                                       Path.GetFileNameWithoutExtension(sFil).ToUpper & "]", MsgBoxStyle.Critical)
                                            End If

                                        End Using
                                    End If

                                    oLidIn.Close()

                                End Using

                            Next
                        End If
                    Else
                        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Scale Factor = 1.00, Nothing to Do !!!", True)
                    End If

                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Splits one lidar file into rectangular tiles of an entered width and height, writing a
    ''' separate .laz file for each tile that contains points. Tile files are named with row and
    ''' column numbers counted from the top-left tile. All records are loaded into memory first, and
    ''' every tile then scans the whole list.
    ''' </summary>
    Public Sub SplitFile()
        ' -----------------------------------------------------------------------------------
        ' Clean dangling command line.
        ' -----------------------------------------------------------------------------------
        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
        ' -----------------------------------------------------------------------------------
        ' Vars..
        ' -----------------------------------------------------------------------------------
        Dim sCmd As String
        sCmd = "SurLidSpl"

        ' -----------------------------------------------------------------------------------
        ' Prompt user for file.
        ' -----------------------------------------------------------------------------------
        Using oDlgSrc As New OpenFileDialog
            oDlgSrc.Filter = "All Supported Formats|*.las;*.laz" &
                             "|Lidar Format File (*.las)|*.las" &
                             "|Lidar Compressed File (*.laz)|*.laz"
            oDlgSrc.Title = "Select Source Lidar File"
            oDlgSrc.Multiselect = False
            If oDlgSrc.ShowDialog = DialogResult.OK Then
                Dim sSrc As String = oDlgSrc.FileName

                ' -----------------------------------------------------------------------------------
                ' User input W/H.
                ' -----------------------------------------------------------------------------------
                Dim oRes1 As New PromptDoubleOptions(vbNewLine & "DS> Tile Width: ")
                ' Tile width and height default to 1000 drawing units the first time and to the
                ' stored values afterwards.
                oRes1.DefaultValue = SupExtRegistry.RegGetValue("C3DTools", sCmd, "TilWid", 1000.0)
                oRes1.UseDefaultValue = True
                Dim oWid As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(oRes1)
                If oWid.Status <> PromptStatus.OK Then Exit Sub

                Dim oRes2 As New PromptDoubleOptions(vbNewLine & "DS> Tile Height: ")
                oRes2.DefaultValue = SupExtRegistry.RegGetValue("C3DTools", sCmd, "TilHgt", 1000.0)
                oRes2.UseDefaultValue = True
                Dim oHgt As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(oRes2)
                ' Cancelling either prompt ends the command before any registry write.
                If oHgt.Status <> PromptStatus.OK Then Exit Sub

                ' -----------------------------------------------------------------------------------
                ' Save W/H.
                ' -----------------------------------------------------------------------------------
                SupExtRegistry.RegPutValue("C3DTools", sCmd, "TilWid", oWid.Value)
                ' The sizes are stored only after both prompts succeed.
                SupExtRegistry.RegPutValue("C3DTools", sCmd, "TilHgt", oHgt.Value)

                ' -----------------------------------------------------------------------------------
                ' Open source file.
                ' -----------------------------------------------------------------------------------
                Dim lstRecs As New List(Of CloudSupport.CloudPoint)
                Using lidSrc As New LidarReader
                    If lidSrc.Open(sSrc) Then

                        ' The reader's extents set the tiling grid; no point is read until the
                        ' records are collected below.
                        Dim bxFil As Extents3d = lidSrc.Extents
                        Dim uiTot As UInt32 = lidSrc.PointCount

                        ' -----------------------------------------------------------------------------------
                        ' Calculate nearest cell boundary for surrounding points.
                        ' -----------------------------------------------------------------------------------
                        Dim Y1 As Double = SupGenDouble.RoundBy(bxFil.MinPoint.Y, SupGenDouble.Negative(oHgt.Value))
                        ' The minimums are passed to SupGenDouble.RoundBy with the negated tile
                        ' size and the maximums with the positive size, giving the grid's outer
                        ' boundaries.
                        Dim X1 As Double = SupGenDouble.RoundBy(bxFil.MinPoint.X, SupGenDouble.Negative(oWid.Value))
                        Dim Y2 As Double = SupGenDouble.RoundBy(bxFil.MaxPoint.Y, oHgt.Value)
                        Dim X2 As Double = SupGenDouble.RoundBy(bxFil.MaxPoint.X, oWid.Value)
                        ' A maximum on a tile line is left as it is, and the half-open tile test
                        ' needs one more tile beyond it for the points on that edge.
                        If Y2 <= bxFil.MaxPoint.Y Then Y2 += oHgt.Value
                        ' For example, with width 1000 and a maximum X of exactly 3000, X2 is
                        ' raised to 4000, so points at X = 3000 have a tile starting at 3000 to
                        ' fall into.
                        If X2 <= bxFil.MaxPoint.X Then X2 += oWid.Value

                        ' -----------------------------------------------------------------------------------
                        ' Calculate # cells.
                        ' -----------------------------------------------------------------------------------
                        Dim R As Integer = CInt((Y2 - Y1) / oHgt.Value)
                        ' Row and column counts are the grid span divided by the tile size. For
                        ' example, Y1 = 0, Y2 = 3000 and height 1000 give R = 3; R * C sizes the
                        ' progress bar.
                        Dim C As Integer = CInt((X2 - X1) / oWid.Value)

                        ' -----------------------------------------------------------------------------------
                        ' Input from file to memory.
                        ' -----------------------------------------------------------------------------------
                        Dim dtmStart As DateTime = Now

                        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Collecting (" & uiTot & ") Records ... ", False)
                        SupGenSystem.DoEvents()

                        For i As UInt32 = 0 To uiTot - 1
                            ' Every record is held in memory, because each tile rescans the full
                            ' list; memory use grows with the file's point count.
                            lstRecs.Add(lidSrc.GetRecord)
                        Next

                        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Collecting (" & uiTot & ") Records ... " &
                                                (Now.Subtract(dtmStart).TotalSeconds).ToString("0.0000 Seconds"), True)
                        SupGenSystem.DoEvents()

                        ' -----------------------------------------------------------------------------------
                        ' Loops through cells left to right, top to bottom.
                        ' Loops through records in memory.
                        ' Cell encloses point if >= min and < max.
                        ' -----------------------------------------------------------------------------------
                        dtmStart = Now

                        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Evaluaing (" & R * C & ") Cells ... ", False)
                        SupGenSystem.DoEvents()

                        ' One progress step per cell, including empty cells.
                        SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Processing:", R * C)

                        ' Rows are walked from the top down. Continuing the example, Y takes the
                        ' values 2000, 1000 and 0, and r1 = (3000 - Y) / 1000 numbers them 1, 2
                        ' and 3.
                        For Y As Double = Y2 - oHgt.Value To Y1 Step -oHgt.Value
                            Dim r1 As Integer = CInt((Y2 - Y) / oHgt.Value)
                            For X As Double = X1 To X2 - oWid.Value Step oWid.Value
                                ' Columns are numbered from 1 at the left edge. For example, with
                                ' X1 = 500 and width 1000, the cell starting at X = 1500 gets c1 =
                                ' 2.
                                Dim c1 As Integer = CInt((X - X1) / oWid.Value + 1.0)

                                ' Row and column go into the file name as three-digit numbers, for
                                ' example "name R001 C002.laz" next to the source.
                                Dim sNew As String = SupGenSystem.FileNameAppended(sSrc, " R" & r1.ToString("000") & " C" & c1.ToString("000"), ".laz")
                                Using oLidOut As New LidarWriter
                                    ' Echo is turned off for the per-tile writers so that many
                                    ' tiles do not flood the command line.
                                    oLidOut.CommandEcho = False
                                    oLidOut.HasIntensity = True
                                    oLidOut.HasColor = True
                                    Dim uiCnt As UInt32 = 0
                                    ' A full pass over all records for each cell: R * C * N
                                    ' comparisons in total.
                                    For i As UInt32 = 0 To lstRecs.Count - 1
                                        ' The test is half-open, with the minimum included and the
                                        ' maximum excluded, so a point on a shared edge belongs
                                        ' only to the cell above it or to its right, and no point
                                        ' is written twice.
                                        If lstRecs(i).Y >= Y Then
                                            If lstRecs(i).Y < Y + oHgt.Value Then
                                                If lstRecs(i).X >= X Then
                                                    If lstRecs(i).X < X + oWid.Value Then
                                                        oLidOut.SetPoint(lstRecs(i).X, lstRecs(i).Y, lstRecs(i).Z)
                                                        oLidOut.SetClass(lstRecs(i).C)
                                                        oLidOut.SetIntensity(lstRecs(i).I)
                                                        ' Color is passed as separate red, green and blue
                                                        ' values taken from the stored record.
                                                        oLidOut.SetColor(lstRecs(i).R, lstRecs(i).G, lstRecs(i).B)
                                                        oLidOut.AddPoint()
                                                        uiCnt += 1
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next
                                    ' Only cells that received at least one point are saved; empty
                                    ' cells call Abort and leave no file behind.
                                    If uiCnt > 0 Then
                                        If Not oLidOut.SaveAs(sNew) Then
                                            MsgBox("DS> Error Creating File [" & Path.GetFileNameWithoutExtension(sNew).ToUpper & "]", MsgBoxStyle.Critical)
                                        End If
                                    Else
                                        oLidOut.Abort()
                                    End If

                                End Using

                                ' Progress advances once per cell, whether or not it produced a
                                ' file.
                                SupExtEditor.ProgressBump(SupExtEditor.ActEdt)
                                SupGenSystem.DoEvents()
                            Next
                        Next
                        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Evaluaing (" & R * C & ") Cells ... " &
                                                (Now.Subtract(dtmStart).TotalSeconds).ToString("0.0000 Seconds"), True)
                        SupGenSystem.DoEvents()

                        SupExtEditor.ProgressStop(SupExtEditor.ActEdt)

                    End If
                    ' Close runs whether or not Open succeeded, before the reader is disposed.
                    lidSrc.Close()
                End Using
            End If
        End Using
    End Sub

End Module
