' Provides two Civil 3D profile commands. ExportFile runs a keyword loop whose settings persist in
' the registry under the "ProExtOpt" section. On Proceed it turns selected profiles or polylines
' inside a profile view into station/elevation point lists, then writes each list as a CSV table
' or as a one-polyline DXF/DWG file. GenCommands explodes a picked profile down to its lines,
' chains their endpoints, and draws the result as a polyline in the current model space.
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.Civil

Module ProCmdUtils

#Region "Profile Utilities"
    ''' <summary>
    ''' Each pass of the loop echoes the current settings and asks for one keyword. Bottom, Folder,
    ''' Type and Version change a setting, save it immediately, and loop again. Proceed does the
    ''' export and ends the loop, as does any cancelled prompt.
    ''' </summary>
    Public Sub ExportFile()
        SetCommandHelp(ActEdt, "")

        Dim sRegSec As String = "ProExtOpt"
        ' Each setting falls back to a default when the registry has no value: the drawing's
        ' folder, DXF format, bottom added, and version 2010.
        Dim sFilPth As String = RegGetValue("C3DTools", sRegSec, "FilPth", DwgPath(ActEdt))
        Dim sFilTyp As String = RegGetValue("C3DTools", sRegSec, "FilTyp", "dXf")
        Dim sAddbot As String = RegGetValue("C3DTools", sRegSec, "AddBot", "Yes")
        Dim sDwgVer As String = RegGetValue("C3DTools", sRegSec, "DwgVer", "2010")
        Dim Done As Boolean = False
        While Not Done
            EchoString(ActEdt, "DS> Type: [" + sFilTyp + "], " +
                     "Version: [" + sDwgVer + "], Bottom: [" + sAddbot + "]", True)
            EchoString(ActEdt, "DS> Folder [" + sFilPth + "]", True)
            Dim opt As New PromptKeywordOptions(vbCrLf + "DS> Option:")
            opt.Keywords.Add("Bottom")
            opt.Keywords.Add("Folder")
            opt.Keywords.Add("Type")
            opt.Keywords.Add("Version")
            opt.Keywords.Add("Proceed")
            opt.Keywords.Default = "Proceed"
            Dim pr As PromptResult = ActEdt.GetKeywords(opt)
            ' Pressing Enter returns the default keyword "Proceed", so a bare Enter starts the
            ' export.
            If pr.Status = PromptStatus.OK Or pr.Status = PromptStatus.Keyword Then
                Select Case pr.StringResult
                    Case "Folder"
                        Using fFolderBrowse As New System.Windows.Forms.FolderBrowserDialog
                            fFolderBrowse.Description = "Select Output Folder"
                            fFolderBrowse.ShowNewFolderButton = False
                            fFolderBrowse.SelectedPath = sFilPth
                            If fFolderBrowse.ShowDialog = Windows.Forms.DialogResult.OK Then
                                sFilPth = fFolderBrowse.SelectedPath
                                RegPutValue("C3DTools", sRegSec, "FilPth", sFilPth)
                            End If
                        End Using
                    Case "Type"
                        Dim optFmt As New PromptKeywordOptions(vbCrLf + "DS> Format:")
                        optFmt.Keywords.Add("Csv")
                        optFmt.Keywords.Add("dXf")
                        optFmt.Keywords.Add("dWg")
                        ' The keyword default is the stored type, so Enter keeps the current
                        ' format.
                        optFmt.Keywords.Default = sFilTyp
                        Dim prFmt As PromptResult = ActEdt.GetKeywords(optFmt)
                        If prFmt.Status = PromptStatus.OK Or prFmt.Status = PromptStatus.Keyword Then
                            sFilTyp = prFmt.StringResult
                            RegPutValue("C3DTools", sRegSec, "FilTyp", sFilTyp)
                        End If
                    Case "Bottom"
                        Dim optBot As New PromptKeywordOptions(vbCrLf + "DS> Bottom:")
                        optBot.Keywords.Add("Yes")
                        optBot.Keywords.Add("No")
                        optBot.Keywords.Default = sAddbot
                        Dim prBot As PromptResult = ActEdt.GetKeywords(optBot)
                        If prBot.Status = PromptStatus.OK Or prBot.Status = PromptStatus.Keyword Then
                            sAddbot = prBot.StringResult
                            RegPutValue("C3DTools", sRegSec, "AddBot", sAddbot)
                        End If
                    Case "Version"
                        Dim optVer As New PromptKeywordOptions(vbCrLf + "DS> Version:")
                        optVer.Keywords.Add("2000")
                        optVer.Keywords.Add("2004")
                        optVer.Keywords.Add("2007")
                        optVer.Keywords.Add("2010")
                        optVer.Keywords.Add("2013")
                        optVer.Keywords.Add("2018")
                        ' The offered default comes from the "VerOpt" registry value, falling back
                        ' to the current version, while the choice is saved under "DwgVer".
                        optVer.Keywords.Default = RegGetValue("C3DTools", sRegSec, "VerOpt", sDwgVer)
                        Dim prVer As PromptResult = ActEdt.GetKeywords(optVer)
                        If prVer.Status = PromptStatus.OK Or prVer.Status = PromptStatus.Keyword Then
                            sDwgVer = prVer.StringResult
                            RegPutValue("C3DTools", sRegSec, "DwgVer", sDwgVer)
                        End If
                    Case "Proceed"
                        ActEdt.WriteMessage(vbLf + "DS> Select Profile Objects to Export ...")
                        Dim oFltLst As New List(Of TypedValue)
                        ' The filter admits only Civil 3D profiles and lightweight polylines, the
                        ' two kinds handled below.
                        oFltLst.Add(New TypedValue(DxfCode.Start, "AECC_PROFILE,LWPOLYLINE"))
                        Dim oFltr As New SelectionFilter(oFltLst.ToArray)
                        Dim oSelRes As PromptSelectionResult = ActEdt.GetSelection(oFltr)
                        If oSelRes.Status = PromptStatus.OK Then
                            ' The transaction is used only to read the selected objects and their
                            ' views. Output files are written from separate in-memory databases.
                            Using ActTrn As Transaction = ActDbs.TransactionManager.StartTransaction
                                For Each oPrfObjId As ObjectId In oSelRes.Value.GetObjectIds

                                    Dim sDwgNam As String = ""
                                    Dim sPrfNam As String = "0"
                                    Dim pBotElv As Double = 0
                                    Dim bIsClosed As Boolean = False
                                    ' Each object starts with empty results. If neither branch
                                    ' fills oPntLst, the count check below reports the object as
                                    ' having no points.
                                    Dim oPntLst As New List(Of Point2d)
                                    'Add for Support closed Polyline Profile
                                    If oPrfObjId.ObjectClass.DxfName = "AECC_PROFILE" Then
                                        Dim oNwPrf As Profile = oPrfObjId.GetObject(OpenMode.ForRead)
                                        Dim oPrfPviLst As ProfilePVICollection = oNwPrf.PVIs
                                        ' For a profile, each PVI's station becomes X and its
                                        ' elevation becomes Y, so the exported geometry is in
                                        ' profile units, not drawing coordinates.
                                        For Each oPrfPvi As ProfilePVI In oPrfPviLst
                                            oPntLst.Add(New Point2d(oPrfPvi.Station, oPrfPvi.Elevation))
                                        Next
                                        Dim oNwAln As ObjectId = oNwPrf.AlignmentId
                                        Dim oPrvIds As ObjectIdCollection = CType(oNwAln.GetObject(OpenMode.ForRead), Alignment).GetProfileViewIds()
                                        ' Only the first profile view of the alignment supplies
                                        ' the file name and bottom elevation. With no view, the
                                        ' points are discarded and the object is skipped.
                                        If oPrvIds.Count > 0 Then
                                            Dim oPrfNwPrv As ProfileView = oPrvIds(0).GetObject(OpenMode.ForRead)
                                            sDwgNam = oPrfNwPrv.Name & "-" & oNwPrf.Name
                                            pBotElv = oPrfNwPrv.ElevationMin
                                            sPrfNam = oNwPrf.Name
                                        Else
                                            oPntLst.Clear()
                                        End If
                                    ElseIf oPrfObjId.ObjectClass.DxfName = "LWPOLYLINE" Then 'Support Polyline
                                        Dim oNwPl As Polyline = oPrfObjId.GetObject(OpenMode.ForRead)
                                        bIsClosed = oNwPl.Closed
                                        Dim oFltLstPrv As New List(Of TypedValue)
                                        oFltLstPrv.Add(New TypedValue(DxfCode.Start, "AECC_PROFILE_VIEW"))
                                        Dim oFltrPrv As New SelectionFilter(oFltLstPrv.ToArray)
                                        ' Every profile view in the drawing is collected, but only
                                        ' the first one found is used for the conversion.
                                        Dim oSelResPrv As PromptSelectionResult = ActEdt.SelectAll(oFltrPrv)
                                        If oSelResPrv.Status = PromptStatus.OK Then
                                            Dim oPrfNwPrv As ProfileView = oSelResPrv.Value.GetObjectIds(0).GetObject(OpenMode.ForRead)
                                            ' The polyline is converted only when that view's
                                            ' extents fully contain it. Otherwise no points are
                                            ' collected.
                                            If oPrfNwPrv.GeometricExtents.Encloses(oNwPl.GeometricExtents, False) Then
                                                For i As Integer = 0 To oNwPl.NumberOfVertices - 1
                                                    Dim oPlPnt As Point2d = oNwPl.GetPoint2dAt(i)
                                                    Dim Stn As Double = Double.MinValue, Elv As Double = Double.MinValue
                                                    ' Vertices the view cannot map to a station and
                                                    ' elevation are silently dropped, so the point list
                                                    ' may be shorter than the polyline.
                                                    If oPrfNwPrv.FindStationAndElevationAtXY(oPlPnt.X, oPlPnt.Y, Stn, Elv) Then
                                                        oPntLst.Add(New Point2d(Stn, Elv))
                                                    End If
                                                Next
                                                ' Polylines have no name, so the object id's text
                                                ' form stands in for the profile name in both the
                                                ' file name and the layer name.
                                                sDwgNam = oPrfNwPrv.Name & "-" & AsString(oNwPl.ObjectId)
                                                pBotElv = oPrfNwPrv.ElevationMin
                                                sPrfNam = AsString(oPrfObjId)
                                            End If
                                        End If
                                    End If


                                    ' At least three points are required. Two points would make
                                    ' only a line and could not enclose an area once closed.
                                    If oPntLst.Count > 2 Then
                                        If sFilTyp = "Csv" Then
                                            ' The file goes to folder\viewname-profilename.csv and
                                            ' overwrites any existing file of that name.
                                            Using swCsvFil As New IO.StreamWriter(sFilPth + "\" + sDwgNam + ".csv", False, Text.Encoding.Default)
                                                swCsvFil.WriteLine("Station,Elevation")
                                                For Each sPrfPnt As Point2d In oPntLst
                                                    ' Invariant culture keeps the decimal point as "."
                                                    ' so commas only ever separate the two columns.
                                                    swCsvFil.WriteLine(String.Format(Globalization.CultureInfo.InvariantCulture, "{0},{1}", sPrfPnt.X, sPrfPnt.Y))
                                                Next
                                                swCsvFil.Close()
                                            End Using
                                        ElseIf sFilTyp = "dXf" OrElse sFilTyp = "dWg" Then
                                            Using oDwgDbs As New Database(True, False)
                                            If sAddbot = "Yes" Then
                                                If Not bIsClosed Then
                                                    ' For an open line, two points at the view's minimum
                                                    ' elevation are added under the last and then the
                                                    ' first station. Example: PVIs (0,100), (50,110),
                                                    ' (100,105) with bottom 90 gain (100,90) and (0,90),
                                                    ' giving a closed outline down to the view's base.
                                                    oPntLst.Add(New Point2d(oPntLst(oPntLst.Count - 1).X, pBotElv))
                                                    oPntLst.Add(New Point2d(oPntLst(0).X, pBotElv))
                                                ElseIf bIsClosed Then
                                                    ' A closed source polyline is not dropped to the
                                                    ' bottom. Its first point is repeated at the end
                                                    ' instead.
                                                    oPntLst.Add(oPntLst(0))
                                                End If
                                            End If
                                            'Export Station, elevation to LWPoly
                                            Using oDwgTrn As Transaction = oDwgDbs.TransactionManager.StartTransaction
                                                Dim oMdlSpc As BlockTableRecord = ModelSpace(oDwgDbs, OpenMode.ForWrite)
                                                Dim oPolyLn As New Polyline
                                                ' The layer is named after the profile name, passed
                                                ' through StripSpecial before LayerAdd.
                                                oPolyLn.LayerId = LayerAdd(oDwgDbs, StripSpecial(sPrfNam, ""), -1)
                                                For i As Integer = 0 To oPntLst.Count - 1
                                                    oPolyLn.AddVertexAt(i, oPntLst(i), 0, 0, 0)
                                                Next
                                                ' The exported polyline is always closed, whether or
                                                ' not a bottom was added.
                                                oPolyLn.Closed = True
                                                oMdlSpc.AppendEntity(oPolyLn)
                                                oDwgTrn.AddNewlyCreatedDBObject(oPolyLn, True)
                                                oDwgTrn.Commit()
                                            End Using
                                            If sFilTyp = "dXf" Then
                                                ' DxfOut is called with 16 as its precision argument
                                                ' and with the selected version mapped by
                                                ' DwgVersEnum.
                                                oDwgDbs.DxfOut(sFilPth + "\" + sDwgNam + ".dxf", 16, DwgVersEnum(sDwgVer))
                                            ElseIf sFilTyp = "dWg" Then
                                                ' The extents are zoomed only for DWG output, before
                                                ' saving, so the saved drawing opens on the
                                                ' polyline.
                                                ZoomExtents(oDwgDbs)
                                                oDwgDbs.SaveAs(sFilPth + "\" + sDwgNam + ".dwg", DwgVersEnum(sDwgVer))
                                            End If
                                            End Using
                                        End If
                                    Else
                                        EchoString(ActEdt, "DS> Object (" + AsString(oPrfObjId) + ") No Profile Points Found !!!", True)
                                    End If
                                Next

                                ' Committing here only ends the read transaction. Nothing in the
                                ' active drawing was modified.
                                ActTrn.Commit()
                            End Using
                        End If
                        ' Proceed ends the command even when the selection was cancelled or empty.
                        Done = True
                End Select
            Else
                Done = True
            End If
        End While
    End Sub

    ''' <summary>
    ''' Builds a polyline from the line segments shown by a picked profile, using a read-only pass
    ''' and then a separate write pass.
    ''' </summary>
    Public Sub GenCommands()
        SetCommandHelp(ActEdt, "")

        Dim ochBloRef As New PromptEntityOptions(vbLf + "Select Profile:")
        ochBloRef.SetRejectMessage(vbLf + "Invalid Object Selected")
        ' Only Profile objects, or classes derived from it, can be picked.
        ochBloRef.AddAllowedClass(GetType(Profile), True)
        Dim obrBloRef As PromptEntityResult = ActEdt.GetEntity(ochBloRef)
        If obrBloRef.Status = PromptStatus.OK Then
            Dim oVtxLst As New List(Of Vertex3d)
            Using opTrans As Transaction = ActDbs.TransactionManager.StartTransaction
                Dim oPrfObj As Profile = obrBloRef.ObjectId.GetObject(OpenMode.ForRead)
                Dim oObjCol As DBObjectCollection = New DBObjectCollection
                oPrfObj.Explode(oObjCol)
                ' The first exploded item is assumed to be a block reference holding the profile's
                ' drawn geometry. It is exploded once more to reach the individual lines.
                Using obRef As BlockReference = oObjCol.Item(0)
                    Dim oBlkObjCol As New DBObjectCollection
                    obRef.Explode(oBlkObjCol)
                    For Each oEnt As Autodesk.AutoCAD.DatabaseServices.Entity In oBlkObjCol
                        ' Entities other than Line, such as arcs, add no vertices.
                        If TypeOf (oEnt) Is Line Then
                            Dim oLin As Line = oEnt
                            ' Lines are assumed to be chained end to start. The first line adds
                            ' its start point and every line adds its end point. Example: lines
                            ' A→B, B→C and C→D give A, B, C, D.
                            If oVtxLst.Count = 0 Then
                                Dim oVtx As New Vertex3d
                                oVtx.Point = oLin.StartPoint
                                oVtxLst.Add(oVtx)
                            End If
                            Dim oVtxE As New Vertex3d
                            oVtxE.Point = oLin.EndPoint
                            oVtxLst.Add(oVtxE)
                        End If
                    Next
                    ' The exploded pieces are not added to any database, so they are disposed of
                    ' here once their points have been copied.
                    For Each oBlkObj As DBObject In oBlkObjCol
                        oBlkObj.Dispose()
                    Next
                End Using
                ' Index 0 is disposed of by the Using block above, so only the remaining items are
                ' disposed of here.
                For i As Integer = 1 To oObjCol.Count - 1
                    oObjCol.Item(i).Dispose()
                Next
                ' The profile was only read, so aborting leaves the drawing unchanged.
                opTrans.Abort()
            End Using
            Using opTrans As Transaction = ActDbs.TransactionManager.StartTransaction
                Dim oBlTbSp As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)
                ' The capacity is set to the vertex count. If no lines were found, a polyline with
                ' no vertices is still appended.
                Using oNwPl As New Polyline(oVtxLst.Count)
                    oNwPl.SetDatabaseDefaults()
                    For i As Integer = 0 To oVtxLst.Count - 1
                        ' Each vertex keeps its own bulge, and the point is converted to 2D with
                        ' To2D.
                        oNwPl.AddVertexAt(i, To2D(oVtxLst(i).Point), oVtxLst(i).Bulge, 0, 0)
                    Next
                    oBlTbSp.AppendEntity(oNwPl)
                    opTrans.AddNewlyCreatedDBObject(oNwPl, True)
                End Using
                ' Committing here is what makes the new polyline a permanent part of model space.
                opTrans.Commit()
            End Using
        End If
    End Sub

#End Region

End Module
