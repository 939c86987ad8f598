' Creates, copies, exports, rotates and summarizes Civil 3D surface elevation labels for one TIN
' or grid surface that the user picks, through a single command with nine top-level options. Every
' branch runs inside one transaction that opens right after the surface pick. Most exits jump to
' the Sub2Go label, so labels created before a cancelled prompt are still committed. Prompt
' defaults are read from and written back to registry values under the SurElvLab key, so each
' option remembers the user's last answer. Where elevations are written to a file or summarized,
' they are re-queried from the chosen surface at each label's location, and labels tied to another
' surface are skipped with one warning echoed after the commit.
Imports System.Text

Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.DatabaseServices.Styles

Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Partial Public Module SurCmdUtils

    ''' <summary>
    ''' Registers the command as SurElvLab in the C3DTools group; Modal means it cannot start while
    ''' another command is active.
    ''' </summary>
    <CommandMethod("C3DTools", "SurElvLab", CommandFlags.Modal)>
    Public Sub ElevLabels()

        SetCommandHelp(ActEdt(), "")
        '---------------------------------------------------------------
        Dim CmdPtySta As String = "SurElvLab"
        '=========================================================================
        Dim mPtyOpts As New PromptEntityOptions(vbLf & "DS> Select Surface: ")
        mPtyOpts.SetRejectMessage(vbLf & "DS> Selection Error !")
        ' Passing True for exactMatch restricts the pick to exactly these two surface classes, so
        ' the TinSurface and GridSurface type tests in the High/Low branch cover every surface
        ' that can reach them.
        mPtyOpts.AddAllowedClass(GetType(TinSurface), True)
        mPtyOpts.AddAllowedClass(GetType(GridSurface), True)
        Dim mPtyRes As PromptEntityResult = ActEdt().GetEntity(mPtyOpts)
        ' Cancelling the surface pick leaves before any transaction starts, so nothing needs to be
        ' rolled back.
        If mPtyRes.Status <> PromptStatus.OK Then Exit Sub
        '---------------------------------------------------------------
        Dim mDebug As String = ""
        ' One-element filter array used only by the Convert branch to build its selection filter
        ' by DXF entity name.
        Dim mTypVal(0) As TypedValue
        Dim mSurOid As ObjectId = mPtyRes.ObjectId
        ' The active document's database; the Duplicate branch reads its layer table through it.
        Dim mActDb As Database = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database
        ' One transaction spans every branch; objects opened with ObjectId.GetObject use this top
        ' transaction, and it is committed only at Sub2Go.
        Using mActTrn As Transaction = mActDb.TransactionManager.StartTransaction()
            ' The surface is opened for read only; the branches use it for elevation queries,
            ' vertex and cell scans, and its name and description, and never modify it.
            Dim mSurObj As Autodesk.Civil.DatabaseServices.Surface = mActTrn.GetObject(mSurOid, OpenMode.ForRead)
            '---------------------------------------------------------------
            Dim mPtyOpts1 As New PromptKeywordOptions(vbCrLf & "DS> Option ")
            mPtyOpts1.Keywords.Add("Add")
            mPtyOpts1.Keywords.Add("Convert")
            mPtyOpts1.Keywords.Add("Duplicate")
            mPtyOpts1.Keywords.Add("Export")
            mPtyOpts1.Keywords.Add("High")
            mPtyOpts1.Keywords.Add("Import")
            mPtyOpts1.Keywords.Add("Low")
            mPtyOpts1.Keywords.Add("Rotate")
            mPtyOpts1.Keywords.Add("Stats")
            ' The last option chosen, stored under PriOpt, becomes the default keyword; Add is
            ' offered when nothing has been stored yet.
            mPtyOpts1.Keywords.Default = RegGetValue("C3DTools", CmdPtySta, "PriOpt", "Add")
            Dim mPtyRes1 As PromptResult = ActEdt().GetKeywords(mPtyOpts1)
            ' Exit Sub here leaves the Using block without committing, which loses nothing because
            ' no object has been changed yet.
            If mPtyRes1.Status <> PromptStatus.OK Then Exit Sub
            ' The choice is saved only after a successful prompt, so a cancelled prompt keeps the
            ' previous default.
            RegPutValue("C3DTools", CmdPtySta, "PriOpt", mPtyRes1.StringResult)
            ' The keyword text selects one branch; High and Low share a branch that reads the
            ' keyword again to pick the target elevation.
            Select Case mPtyRes1.StringResult
                Case "Add"
                    '---------------------------------------------------------
                    '   Add Spot Elevations
                    '---------------------------------------------------------
                    Dim mPtyOpts2 As New PromptKeywordOptions(vbLf & "DS> Option:")
                    mPtyOpts2.Keywords.Add("Alignment")
                    mPtyOpts2.Keywords.Add("Objects")
                    mPtyOpts2.AllowNone = True
                    ' Objects is the default the first time; after that the last stored AddOpt
                    ' value is offered.
                    mPtyOpts2.Keywords.Default = RegGetValue("C3DTools", CmdPtySta, "AddOpt", "Objects")
                    Dim mPtyRes2 As PromptResult = ActEdt().GetKeywords(mPtyOpts2)
                    ' Cancelling jumps to Sub2Go instead of exiting, so the transaction is still
                    ' committed; every later prompt uses the same pattern.
                    If mPtyRes2.Status <> PromptStatus.OK Then GoTo Sub2Go
                    RegPutValue("C3DTools", CmdPtySta, "AddOpt", mPtyRes2.StringResult)
                    Select Case mPtyRes2.StringResult
                        Case "Alignment"
                            '---------------------------------------------
                            Dim mAlignInfo As AlignInfo = SelectAlignment()
                            If Not mAlignInfo.HorOid.IsValid Then GoTo Sub2Go
                            Dim mBegSta As Double
                            Dim mEndSta As Double
                            '---------------------------------------------
                            '   Beg Station
                            '---------------------------------------------
                            Dim mPtyBeg As New PromptDoubleOptions(vbCrLf & "DS> Begin Station:")
                            ' The alignment's own start station is the default, so pressing Enter
                            ' at both station prompts labels its full length.
                            mPtyBeg.DefaultValue = mAlignInfo.BegSta
                            mPtyBeg.UseDefaultValue = True
                            Dim mPtySta As PromptDoubleResult = ActEdt().GetDouble(mPtyBeg)
                            If mPtySta.Status <> PromptStatus.OK Then GoTo Sub2Go
                            mBegSta = mPtySta.Value
                            '---------------------------------------------
                            '   End Station
                            '---------------------------------------------
                            Dim mPtyEnd As New PromptDoubleOptions(vbCrLf & "DS> Ending Station:")
                            ' The ending-station default is the alignment's end station, paired
                            ' with the begin-station default above.
                            mPtyEnd.DefaultValue = mAlignInfo.EndSta
                            mPtyEnd.UseDefaultValue = True
                            Dim mPtyRes5 As PromptDoubleResult = ActEdt().GetDouble(mPtyEnd)
                            If mPtyRes5.Status <> PromptStatus.OK Then GoTo Sub2Go
                            mEndSta = mPtyRes5.Value
                            '---------------------------------------------
                            '   Station Interval
                            '---------------------------------------------
                            Dim mPtyInt As New PromptDoubleOptions(vbCrLf & "DS> Station Interval:")
                            ' The interval defaults to the stored StaInt, or 25.0 the first time;
                            ' zero is refused because a zero step would never advance the station
                            ' loop below.
                            mPtyInt.DefaultValue = RegGetValue("C3DTools", CmdPtySta, "StaInt", 25.0)
                            mPtyInt.UseDefaultValue = True
                            mPtyInt.AllowZero = False
                            Dim mPtyRes6 As PromptDoubleResult = ActEdt().GetDouble(mPtyInt)
                            If mPtyRes6.Status <> PromptStatus.OK Then GoTo Sub2Go
                            Dim mStaInt As Double = mPtyRes6.Value
                            '---------------------------------------------
                            '   Offsets
                            '---------------------------------------------
                            Dim mPtyOfs As New PromptStringOptions(vbCrLf & "DS> Offsets (Comma Separated):")
                            ' Offsets are typed as one comma-separated string; the stored default
                            ' gives labels at -10, 0 and 10 at each station.
                            mPtyOfs.DefaultValue = RegGetValue("C3DTools", CmdPtySta, "OfsLst", "-10.0,0.0,10.0")
                            mPtyOfs.UseDefaultValue = True
                            Dim mPtyRes7 As PromptResult = ActEdt().GetString(mPtyOfs)
                            If mPtyRes7.Status <> PromptStatus.OK Then GoTo Sub2Go
                            '---------------------------------------------
                            '   Build Points
                            '---------------------------------------------
                            Dim mPts3d As New List(Of Point3d)
                            ' The interval and offsets are stored only after every prompt in this
                            ' branch has succeeded.
                            RegPutValue("C3DTools", CmdPtySta, "StaInt", mPtyRes6.Value)
                            RegPutValue("C3DTools", CmdPtySta, "OfsLst", mPtyRes7.StringResult)
                            ' Each piece of the split string becomes one offset; with the default
                            ' list and stations 0 to 100 at 25 this gives 5 stations x 3 offsets =
                            ' 15 labels.
                            Dim mOfsLst As New List(Of String)(mPtyRes7.StringResult.Split(","))
                            ' VB evaluates the bounds and step once and includes mEndSta when a
                            ' step lands on it exactly; with a positive interval and an end
                            ' station below the begin station, the body never runs.
                            For mSta As Double = mBegSta To mEndSta Step mStaInt
                                Dim mBrg As Double = 0.0
                                Dim lkX As Double
                                Dim lkY As Double
                                Dim rx As Double
                                Dim ry As Double
                                ' The bearing is measured between the points at offsets -1 and +1,
                                ' that is, across the alignment at this station; if either
                                ' PointLocation call fails, mBrg stays 0.0 for every label at the
                                ' station.
                                If PointLocation(mAlignInfo.HorOid, mSta, -1.0, lkY, lkX) Then
                                    If PointLocation(mAlignInfo.HorOid, mSta, 1.0, ry, rx) Then
                                        mBrg = AngleMath(lkX, lkY, rx, ry)
                                    End If
                                End If
                                For Each mOfs In mOfsLst
                                    Dim x As Double
                                    Dim y As Double
                                    ' Each offset is located at the same station; an offset for
                                    ' which PointLocation fails is skipped without a message.
                                    If PointLocation(mAlignInfo.HorOid, mSta, mOfs.ToDouble, x, y) Then
                                        Dim mPt2d As New Point2d(y, x)
                                        ' Create ties the new label to the chosen surface, so the
                                        ' label text shows that surface's elevation rather than
                                        ' any value computed here.
                                        Dim mSpotElevId As ObjectId = SurfaceElevationLabel.Create(mSurOid, mPt2d)
                                        Dim mSpotElevObj As SurfaceElevationLabel = mSpotElevId.GetObject(OpenMode.ForWrite)
                                        ' The new label is opened for write through the top
                                        ' transaction so that its rotation can be set to the
                                        ' bearing found above.
                                        mSpotElevObj.RotationAngle = mBrg
                                    End If
                                Next
                            Next

                        Case "Objects"
                            '---------------------------------------------
                            Dim mSelOpts As PromptSelectionResult = ActEdt().GetSelection()
                            If mSelOpts.Status <> PromptStatus.OK Then GoTo Sub2Go
                            ' Per the prompt text, an increment of 0.0 asks for each object's
                            ' vertices; negative distances are refused.
                            Dim mPtyDst As New PromptDistanceOptions(vbCrLf & "DS> Increment Distance (0.0 for Vertices)")
                            mPtyDst.AllowZero = True
                            mPtyDst.AllowNegative = False
                            mPtyDst.AllowNone = True
                            ' The stored AddInc value is the default, 0.0 the first time.
                            mPtyDst.DefaultValue = RegGetValue("C3DTools", CmdPtySta, "AddInc", 0.0)
                            mPtyDst.UseDefaultValue = True
                            Dim mPtyRes4 As PromptDoubleResult = ActEdt().GetDistance(mPtyDst)
                            If mPtyRes4.Status <> PromptStatus.OK Then GoTo Sub2Go
                            Dim mPts3d As New List(Of Point3d)
                            Dim mInc As Double = mPtyRes4.Value
                            ' The increment is stored only after the distance prompt succeeds.
                            RegPutValue("C3DTools", CmdPtySta, "AddInc", mInc)
                            Dim mSelObjIds As New ObjectIdCollection(mSelOpts.Value.GetObjectIds())
                            For Each mBasObjId As ObjectId In mSelObjIds
                                ' Each selected object is cast to Entity, and its points for the
                                ' chosen increment are appended, so points from all objects share
                                ' one list.
                                Dim mPts As List(Of Point3d) = CType(mBasObjId.GetObject(OpenMode.ForRead), Autodesk.AutoCAD.DatabaseServices.Entity).Points(mInc)
                                mPts3d.AddRange(mPts.ToArray())
                            Next
                            ' The combined list goes through PurgeDups, then one label is created
                            ' per remaining point; To2D drops the Z because the label reads its
                            ' elevation from the surface.
                            PurgeDups(mPts3d, False)
                            For Each mPt As Point3d In mPts3d
                                Dim mSpotElevId As ObjectId = SurfaceElevationLabel.Create(mSurOid, mPt.To2D())
                            Next

                        ' Any other result from the secondary prompt goes straight to the commit
                        ' without creating labels.
                        Case Else
                            GoTo Sub2Go

                    End Select

                Case "Convert"
                    '---------------------------------------------------------
                    '   Add Spot Elevations from Points
                    '---------------------------------------------------------
                    ActEdt().WriteMessage(vbLf & "DS> Select Nodal Objects ...")
                    ' The filter lets the user select only COGO points, block references, MText,
                    ' points and single-line text, by DXF name.
                    mTypVal.SetValue(New TypedValue(DxfCode.Start, "AECC_COGO_POINT,INSERT,MTEXT,POINT,TEXT"), 0)
                    Dim mSelFio As New SelectionFilter(mTypVal)
                    Dim mSelOpts As PromptSelectionResult = ActEdt().GetSelection(mSelFio)
                    If mSelOpts.Status <> PromptStatus.OK Then GoTo Sub2Go
                    ' Ids are copied into a collection before the loop, because objects may be
                    ' erased while it runs.
                    Dim mSelObjIds As New ObjectIdCollection(mSelOpts.Value.GetObjectIds())

                    ' DELOBJ is read once: 0 keeps the source objects, and any other value erases
                    ' each object that produced a label.
                    Dim mDelObj As Boolean = IIf(Autodesk.AutoCAD.ApplicationServices.Core.Application.GetSystemVariable("DELOBJ") = 0, False, True)

                    For Each mBasObjId As ObjectId In mSelObjIds
                        Dim mBasPt As Point2d = Point2d.Origin
                        '--------------------------------------------------------
                        Dim mCadObj As DBObject = mActTrn.GetObject(mBasObjId, OpenMode.ForWrite)
                        ' Block references, MText, points and text each supply their insertion or
                        ' position point, flattened to 2D.
                        If TypeOf mCadObj Is BlockReference Then
                            mBasPt = CType(mCadObj, BlockReference).Position.To2D()
                        ElseIf TypeOf mCadObj Is MText Then
                            mBasPt = CType(mCadObj, MText).Location.To2D()
                        ElseIf TypeOf mCadObj Is DBPoint Then
                            mBasPt = CType(mCadObj, DBPoint).Position.To2D()
                        ElseIf TypeOf mCadObj Is DBText Then
                            mBasPt = CType(mCadObj, DBText).Position.To2D()
                        ElseIf TypeOf mCadObj Is CogoPoint Then
                            Dim mCoPt As CogoPoint = mActTrn.GetObject(mBasObjId, OpenMode.ForWrite)
                            ' COGO points are placed by Easting and Northing, which map to X and Y
                            ' of the label location.
                            mBasPt = New Point2d(mCoPt.Easting, mCoPt.Northing)
                        End If
                        ' An object at exactly (0,0), or one that matched none of the type tests,
                        ' keeps the Origin value, gets no label and is not erased.
                        If mBasPt <> Point2d.Origin Then
                            Dim mSpotElevId As ObjectId = SurfaceElevationLabel.Create(mSurOid, mBasPt)
                            If mDelObj Then
                                mCadObj.Erase()
                            End If
                        End If
                    Next

                Case "Duplicate"
                    '---------------------------------------------------------
                    '   Add Spot Elevations from Existing
                    '---------------------------------------------------------
                    Dim mTypeVals(0) As TypedValue
                    ActEdt().WriteMessage(vbLf & "DS> Select Spot Elevations ...")
                    ' Only surface elevation labels can be selected.
                    mTypeVals.SetValue(New TypedValue(DxfCode.Start, "AECC_SURFACE_ELEVATION_LABEL"), 0)
                    Dim mSelFio As New SelectionFilter(mTypeVals)
                    Dim mSelOpts As PromptSelectionResult = ActEdt().GetSelection(mSelFio)
                    If mSelOpts.Status <> PromptStatus.OK Then GoTo Sub2Go
                    Dim mPyKeyOpts As New PromptKeywordOptions(vbLf & "DS> Freeze Original Layers:")
                    mPyKeyOpts.Keywords.Add("Yes")
                    mPyKeyOpts.Keywords.Add("No")
                    mPyKeyOpts.AllowNone = True
                    ' DupFrz stores whether originals are frozen; Yes is the default the first
                    ' time.
                    mPyKeyOpts.Keywords.Default = RegGetValue("C3DTools", CmdPtySta, "DupFrz", "Yes")
                    Dim mPyKeyRes As PromptResult = ActEdt().GetKeywords(mPyKeyOpts)
                    If mPyKeyRes.Status <> PromptStatus.OK Then GoTo Sub2Go
                    Dim mLayOids As New List(Of ObjectId)
                    ' The answer is stored before the labels are processed, so it is remembered
                    ' even if a later step fails.
                    RegPutValue("C3DTools", CmdPtySta, "DupFrz", mPyKeyRes.StringResult)
                    For Each mBasOid As ObjectId In mSelOpts.Value.GetObjectIds()
                        Dim mESeleva As SurfaceElevationLabel = CType(mBasOid.GetObject(OpenMode.ForRead), SurfaceElevationLabel)
                        Dim mCurVid As ObjectId = mESeleva.FeatureId
                        ' Labels already tied to the chosen surface are skipped; each label tied
                        ' to another surface gets a new label on the chosen surface at the same
                        ' location.
                        If Not mCurVid.Equals(mSurOid) Then
                            Dim mNewEid As ObjectId = SurfaceElevationLabel.Create(mSurOid, mESeleva.Location)
                            Dim mSectVobj As SurfaceElevationLabel = CType(mNewEid.GetObject(OpenMode.ForWrite), SurfaceElevationLabel)
                            ' Style, anchor marker, leader settings, mask, rotation, dragged label
                            ' position and pin state are copied so that the new label matches the
                            ' old one.
                            mSectVobj.StyleId = mESeleva.StyleId
                            mSectVobj.AnchorMarkerStyleId = mESeleva.AnchorMarkerStyleId
                            mSectVobj.AnchorMarkerRotationAngle = mESeleva.AnchorMarkerRotationAngle
                            mSectVobj.LeaderAttachment = mESeleva.LeaderAttachment
                            mSectVobj.LeaderTailVisibility = mESeleva.LeaderTailVisibility
                            mSectVobj.LeaderVisibility = mESeleva.LeaderVisibility
                            mSectVobj.Mask = mESeleva.Mask
                            mSectVobj.RotationAngle = mESeleva.RotationAngle
                            mSectVobj.LabelLocation = mESeleva.LabelLocation
                            mSectVobj.Pinned = mESeleva.Pinned
                            ' The copy goes on the current layer, not the source layer, so it
                            ' stays visible when the source layers are frozen below; the source
                            ' label's layer is then collected for freezing.
                            mSectVobj.LayerId = ActDbs.Clayer
                            '-----------------------------------------------------
                            Call CheckAdd(mLayOids, mESeleva.LayerId)
                        End If
                    Next
                    ' Any answer other than Yes stops here, and the copies are committed without
                    ' freezing anything.
                    If mPyKeyRes.StringResult <> "Yes" Then GoTo Sub2Go
                    '---------------------------------------------------------
                    '   Freeze original objects
                    '---------------------------------------------------------
                    Dim mCurLydObjId As ObjectId = mActDb.LayerTableId
                    Dim mCurLydObj As LayerTable = mCurLydObjId.GetObject(OpenMode.ForRead)
                    ' Each collected source layer is frozen, which hides the original labels along
                    ' with everything else on those layers.
                    For Each mLayObid As ObjectId In mLayOids
                        Dim mLayerTableRecord As LayerTableRecord = mLayObid.GetObject(OpenMode.ForWrite)
                        mLayerTableRecord.IsFrozen = True
                    Next

                Case "Export"
                    '---------------------------------------------------------
                    '   Export Spot Elevations
                    '---------------------------------------------------------
                    Dim mTypeVals(0) As TypedValue
                    ActEdt().WriteMessage(vbLf & "DS> Select Spot Elevations ...")
                    ' Only surface elevation labels can be selected for export.
                    mTypeVals.SetValue(New TypedValue(DxfCode.Start, "AECC_SURFACE_ELEVATION_LABEL"), 0)
                    Dim mSelFio As New SelectionFilter(mTypeVals)
                    Dim mSelOpts As PromptSelectionResult = ActEdt().GetSelection(mSelFio)
                    If mSelOpts.Status <> PromptStatus.OK Then GoTo Sub2Go
                    Dim mSelObjIds As New ObjectIdCollection(mSelOpts.Value.GetObjectIds())
                    '---------------------------------------------------------
                    '   Get File
                    '---------------------------------------------------------
                    Using mSavFil As New Windows.Forms.SaveFileDialog
                        ' The filter index is never read; the output format comes from the
                        ' extension of the chosen file name.
                        mSavFil.Filter = "All Supported Formats|*.auf;*.csv|Autodesk Uploadable File (*.auf)|*.auf|Comma Separated Values File (*.csv)|*.csv"
                        mSavFil.Title = "Specify Output File"
                        mSavFil.DefaultExt = "csv"
                        ' The suggested name is the drawing path from DwgFull with its extension
                        ' changed to .csv.
                        mSavFil.FileName() = System.IO.Path.ChangeExtension(DwgFull(ActEdt()), ".csv")
                        ' Cancelling the dialog writes nothing; the branch still falls through to
                        ' the commit.
                        If mSavFil.ShowDialog() = Windows.Forms.DialogResult.OK Then
                            Dim mFilNam As String = mSavFil.FileName
                            ' The extension is upper-cased without its dot, for example Spots.auf
                            ' gives AUF; any extension other than AUF or CSV produces an empty
                            ' file.
                            Dim mFilTyp As String = System.IO.Path.GetExtension(mFilNam).Replace(".", "").ToUpper
                            ' False overwrites an existing file; the text is written in the
                            ' system's default ANSI code page.
                            Using mOutFil As New System.IO.StreamWriter(mFilNam, False, System.Text.Encoding.Default)
                                For Each mBasOid As ObjectId In mSelObjIds
                                    Dim mElevLabObj As SurfaceElevationLabel = mActTrn.GetObject(mBasOid, OpenMode.ForRead)
                                    '---------------------------------
                                    Dim mElevLabFid As ObjectId = mElevLabObj.FeatureId
                                    ' Only labels on the chosen surface are written; any other
                                    ' label sets the warning that is echoed after the commit.
                                    If mElevLabFid = mSurOid Then
                                        Dim mLocat As Point2d = mElevLabObj.Location
                                        ' The elevation is queried from the surface at the label's
                                        ' XY, not read from the label text.
                                        Dim mElevat As Double = mSurObj.FindElevationAtXY(mLocat.X, mLocat.Y)
                                        If mFilTyp = "AUF" Then
                                            ' AUF rows use the label's handle as a numeric point
                                            ' number, unique within the drawing, followed by Y, X,
                                            ' elevation and a description.
                                            Dim mPntNam As Int64 = mBasOid.Handle.Value
                                            ' Commas are removed from the surface name and
                                            ' description so the description cannot add columns to
                                            ' the comma-delimited row.
                                            Dim mPntDes As String = mSurObj.Name.Replace(",", "") & " - " & mSurObj.Description.Replace(",", "")
                                            mOutFil.WriteLine("{0},{1},{2},{3},{4}", mPntNam, mLocat.Y, mLocat.X, mElevat, mPntDes)
                                        ElseIf mFilTyp = "CSV" Then
                                            ' CSV rows are plain X,Y,Z in the order of the label
                                            ' location.
                                            mOutFil.WriteLine("{0},{1},{2}", mLocat.X, mLocat.Y, mElevat)
                                        End If
                                    Else
                                        mDebug = "DS> One or more labels did not belong to the selected surface."
                                    End If
                                Next
                                mOutFil.Close()
                            End Using
                        End If
                    End Using

                Case "High", "Low"
                    '---------------------------------------------------------
                    '   Add High/Low Spot Elevations from Surface Min/Max
                    '---------------------------------------------------------
                    Dim mPts3d As New List(Of Point3d)
                    ' The general properties give the surface's overall minimum and maximum
                    ' elevation; the chosen keyword decides which one is matched.
                    Dim mSurPro As GeneralSurfaceProperties = mSurObj.GetGeneralProperties()
                    Dim mZ As Double = IIf(mPtyRes1.StringResult = "High", mSurPro.MaximumElevation, mSurPro.MinimumElevation)
                    If TypeOf mSurObj Is TinSurface Then
                        Dim mTinSur As TinSurface = mSurObj
                        For Each mVerObj As TinSurfaceVertex In mTinSur.Vertices
                            Dim mLoc3d As Point3d = mVerObj.Location
                            ' A vertex matches when its Z is within 1e-8 of that extreme, so
                            ' several vertices sharing the peak or low elevation all get labels.
                            If mLoc3d.Z.FuzzEqual(mZ, 0.00000001) Then mPts3d.Add(mVerObj.Location)
                        Next
                    ElseIf TypeOf mSurObj Is GridSurface Then
                        Dim mGrdSur As GridSurface = mSurObj
                        For Each mCelObj As GridSurfaceCell In mGrdSur.Cells
                            ' Invalid cells are skipped; each valid cell adds whichever of its
                            ' four corners reach the extreme, so a corner shared by neighbouring
                            ' cells can be added once per cell.
                            If mCelObj.IsValid Then
                                Dim mBotLftPt As Point3d = mCelObj.BottomLeftVertex.Location
                                Dim mTopLftPt As Point3d = mCelObj.TopLeftVertex.Location
                                Dim mTopRgtPt As Point3d = mCelObj.TopRightVertex.Location
                                Dim mBotRgtPt As Point3d = mCelObj.BottomRightVertex.Location
                                If mBotLftPt.Z.FuzzEqual(mZ, 0.00000001) Then mPts3d.Add(mBotLftPt)
                                If mTopLftPt.Z.FuzzEqual(mZ, 0.00000001) Then mPts3d.Add(mTopLftPt)
                                If mTopRgtPt.Z.FuzzEqual(mZ, 0.00000001) Then mPts3d.Add(mTopRgtPt)
                                If mBotRgtPt.Z.FuzzEqual(mZ, 0.00000001) Then mPts3d.Add(mBotRgtPt)
                            End If
                        Next
                    End If
                    ' PurgeDups runs on the matching points, then one label is created per
                    ' remaining point.
                    PurgeDups(mPts3d, False)
                    For Each mPt As Point3d In mPts3d
                        Dim mSpotElevId As ObjectId = SurfaceElevationLabel.Create(mSurOid, mPt.To2D())
                    Next

                Case "Import"
                    Using mOpnFil As New Windows.Forms.OpenFileDialog
                        ' The four filters share the same extensions and differ only in column
                        ' order and delimiter; the dialog's FilterIndex, counted from 1, decides
                        ' how each line is parsed.
                        mOpnFil.Filter = "Ascii X,Y,Z File|*.asc;*.csv;*.txt" &
                                "|Ascii X Y Z File|*.asc;*.csv;*.txt" &
                                "|Ascii Y,X,Z File|*.asc;*.csv;*.txt" &
                                "|Ascii Y X Z File|*.asc;*.csv;*.txt"
                        Dim mFilTmp As String
                        Dim mFilNam As String
                        Dim mStrLst As List(Of String)
                        Dim mPtyIdx As Integer
                        Dim mPtxIdx As Integer
                        Dim mPtzIdx As Integer
                        Dim mPtyVal As Double
                        Dim mPtxVal As Double
                        Dim mPtzVal As Double
                        Dim mPtxFil As Point2d
                        If mOpnFil.ShowDialog() = Windows.Forms.DialogResult.OK Then
                            mFilNam = mOpnFil.FileName
                            Using mInpFil As New System.IO.StreamReader(mFilNam, System.Text.Encoding.Default)
                                ' Peek returns -1 at the end of the stream, so every line is read,
                                ' blank ones included.
                                Do While mInpFil.Peek() >= 0
                                    mFilTmp = mInpFil.ReadLine
                                    mStrLst = New List(Of String)
                                    Select Case mOpnFil.FilterIndex
                                        Case 1, 3
                                            ' The comma formats, filters 1 and 3, split on commas
                                            ' only.
                                            mStrLst.AddRange(mFilTmp.Split(","))
                                        Case 2, 4
                                            ' The space formats, filters 2 and 4, turn tabs into
                                            ' spaces and pass the line through StripDouble before
                                            ' splitting on single spaces.
                                            mFilTmp = mFilTmp.Replace(vbTab, " ").StripDouble()
                                            mStrLst.AddRange(mFilTmp.Split(" "))
                                    End Select
                                    ' Lines that do not split into exactly three fields, such as
                                    ' blank lines or rows with extra columns, are ignored.
                                    If mStrLst.Count = 3 Then
                                        Select Case mOpnFil.FilterIndex
                                            ' Filters 1 and 2 read X then Y; filters 3 and 4 read
                                            ' Y then X; Z is always the third field.
                                            Case 1, 2
                                                mPtyIdx = 1
                                                mPtxIdx = 0
                                                mPtzIdx = 2
                                            Case 3, 4
                                                mPtyIdx = 0
                                                mPtxIdx = 1
                                                mPtzIdx = 2
                                        End Select
                                        ' All three fields must parse as numbers, so a text header
                                        ' is skipped; Z is only checked here, because the label
                                        ' still shows the surface elevation.
                                        If Double.TryParse(mStrLst(mPtyIdx), mPtyVal) AndAlso
                                                Double.TryParse(mStrLst(mPtxIdx), mPtxVal) AndAlso
                                                Double.TryParse(mStrLst(mPtzIdx), mPtzVal) Then
                                            mPtxFil = New Point2d(mPtxVal, mPtyVal)
                                            Dim mSpotElevId As ObjectId = SurfaceElevationLabel.Create(mSurOid, mPtxFil)
                                        End If
                                    End If
                                Loop
                                mInpFil.Close()
                            End Using
                        End If
                    End Using


                Case "Rotate"
                    '---------------------------------------------------------
                    '   Rotate existing spot elevations to match previous
                    '   work
                    '---------------------------------------------------------
                    Dim mTypeVals(0) As TypedValue
                    ActEdt().WriteMessage(vbLf & "DS> Select Spot Elevations ...")
                    mTypeVals.SetValue(New TypedValue(DxfCode.Start, "AECC_SURFACE_ELEVATION_LABEL"), 0)
                    Dim mSelFio As New SelectionFilter(mTypeVals)
                    Dim mSelOpts As PromptSelectionResult = ActEdt().GetSelection(mSelFio)
                    If mSelOpts.Status <> PromptStatus.OK Then GoTo Sub2Go
                    ' The selected ids are copied into a list so that both rotate methods and the
                    ' progress count use the same set.
                    Dim mObjidLst As New List(Of ObjectId)(mSelOpts.Value.GetObjectIds())
                    Dim mPtyDou1 As New PromptDoubleOptions(vbCrLf & "DS> Relative Rotation Angle:")
                    ' The relative angle defaults to 0, which adds nothing; a nonzero value is
                    ' added after the absolute rotation is set.
                    mPtyDou1.DefaultValue = 0.0
                    mPtyDou1.UseDefaultValue = True
                    Dim mPtyRes4 As PromptDoubleResult = ActEdt().GetDouble(mPtyDou1)
                    If mPtyRes4.Status <> PromptStatus.OK Then GoTo Sub2Go
                    Dim mPtyOpt4 As New PromptKeywordOptions(vbCrLf & "DS> Rotate Option:")
                    mPtyOpt4.Keywords.Add("Figures")
                    mPtyOpt4.Keywords.Add("Snap")
                    mPtyOpt4.AllowNone = True
                    ' MthOpt stores the rotate method; Figures is the default the first time.
                    mPtyOpt4.Keywords.Default = RegGetValue("C3DTools", CmdPtySta, "MthOpt", "Figures")
                    Dim mPtyRes5 As PromptResult = ActEdt().GetKeywords(mPtyOpt4)
                    If mPtyRes5.Status <> PromptStatus.OK Then GoTo Sub2Go
                    RegPutValue("C3DTools", CmdPtySta, "MthOpt", mPtyRes5.StringResult)

                    Select Case mPtyRes5.StringResult
                        Case "Figures"
                            Dim mFigLstTv As New List(Of TypedValue)
                            ActEdt().WriteMessage(vbLf & "DS> Select Direction Figures ...")
                            ' The filter limits the direction selection, by DXF name, to the
                            ' listed linework types.
                            mFigLstTv.Add(New TypedValue(DxfCode.Start, "ARC,AECC_FEATURE_LINE,AECC_SVFIGURE,LINE,MLINE,POLYLINE,LWPOLYLINE,SPLINE"))
                            Dim mSelFilt As New SelectionFilter(mFigLstTv.ToArray())
                            Dim mSelSet As PromptSelectionResult = ActEdt().GetSelection(mSelFilt)
                            If mSelSet.Status <> PromptStatus.OK Then GoTo Sub2Go
                            ' The progress indicator is sized to the label count and bumped once
                            ' per label, including labels that are skipped.
                            ProgressInit(ActEdt(), "Processing:", mObjidLst.Count)
                            For Each mSpotElevId As ObjectId In mObjidLst
                                Dim mSpotElevObj As SurfaceElevationLabel = mSpotElevId.GetObject(OpenMode.ForWrite)
                                Dim mCurVid As ObjectId = mSpotElevObj.FeatureId
                                ' Labels tied to another surface are left unchanged.
                                If mCurVid.Equals(mSurOid) Then
                                    Dim mCurLoc As Point3d = mSpotElevObj.Location.To3D
                                    '---------------------------------------------
                                    '   Get Direction
                                    '---------------------------------------------
                                    For Each mFigId As ObjectId In mSelSet.Value.GetObjectIds()
                                        Dim mFigCur As Curve = mFigId.GetObject(OpenMode.ForRead)
                                        ' Passing False for extend keeps the closest point on the
                                        ' figure itself rather than on its extension.
                                        Dim mPt3dLoc As Point3d = mFigCur.GetClosestPointTo(mCurLoc, False)
                                        ' A figure is used only if the label lies on it within
                                        ' 0.0001 units, and the first such figure is used; a label
                                        ' on no figure keeps its rotation before the relative
                                        ' angle is added.
                                        If mPt3dLoc.DistanceTo(mCurLoc, False) < 0.0001 Then
                                            Dim mAngle As Double = mFigCur.DirectionAtPoint(mPt3dLoc, 0.1)
                                            ' The direction from DirectionAtPoint at that point is
                                            ' converted by Azimuth2Math before it is stored as the
                                            ' label rotation.
                                            mSpotElevObj.RotationAngle = Azimuth2Math(mAngle)
                                            Exit For
                                        End If
                                    Next
                                    '---------------------------------------------
                                    If mPtyRes4.Value.Equals(0.0) Then
                                    Else
                                        ' The entered relative angle, passed through ToRadians, is
                                        ' added to the rotation the label has at this point.
                                        mSpotElevObj.RotationAngle += mPtyRes4.Value.ToRadians()
                                    End If
                                End If
                                ProgressBump(ActEdt())
                            Next
                            ProgressStop(ActEdt())

                        Case "Snap"
                            ProgressInit(ActEdt(), "Processing:", mObjidLst.Count)
                            For Each mSpotElevId As ObjectId In mObjidLst
                                Dim mSpotElevObj As SurfaceElevationLabel = mSpotElevId.GetObject(OpenMode.ForWrite)
                                Dim mCurVid As ObjectId = mSpotElevObj.FeatureId
                                If mCurVid.Equals(mSurOid) Then
                                    Dim mPt3dCur As Point3d = mSpotElevObj.Location.To3D
                                    Try
                                        ' Object snap runs from the label location, first to the
                                        ' nearest point on geometry, then to an endpoint near that
                                        ' point; the rotation is the angle between the two snapped
                                        ' points.
                                        Dim mPt3dLoc As Point3d = ActEdt.Snap("_NEA", mPt3dCur)
                                        Dim mPt3dSnp As Point3d = ActEdt.Snap("_END", mPt3dLoc)
                                        Dim mAngle As Double = AngleMath(mPt3dLoc, mPt3dSnp)
                                        mSpotElevObj.RotationAngle = mAngle
                                        '---------------------------------------------
                                    Catch ex As System.Exception
                                    End Try
                                    If mPtyRes4.Value.Equals(0.0) Then
                                    Else
                                        ' As in Figures, the relative angle is added after any
                                        ' snapped rotation.
                                        mSpotElevObj.RotationAngle += mPtyRes4.Value.ToRadians()
                                    End If
                                End If
                                ProgressBump(ActEdt())
                            Next
                            ProgressStop(ActEdt())

                        Case Else
                            GoTo Sub2Go

                    End Select
                Case "Stats"
                    '---------------------------------------------------------
                    '   Spot Elevation Statistics
                    '---------------------------------------------------------
                    Dim mValLst As New List(Of TypedValue)
                    ' The display format is built by FormatStr from LUPREC, the drawing's linear
                    ' precision, so the values in the placed MText follow the unit settings.
                    Dim mStaFrm As String = FormatStr(ActDbs.Luprec, False)

                    ' The stored template uses \P, the MText paragraph break, so each statistic
                    ' lands on its own line; [Min], [Max] and [Avg] are the placeholders filled
                    ' below.
                    Dim mTemStr As String = RegGetValue("C3DTools", CmdPtySta, "StaTpl", "Min: [Min]\PMax: [Max]\PAvg: [Avg]")
                    ActEdt().WriteMessage(vbLf & "DS> Select Elevation Labels ...")
                    mValLst.Add(New TypedValue(DxfCode.Start, "AECC_SURFACE_ELEVATION_LABEL"))
                    Dim mSelFilt As New SelectionFilter(mValLst.ToArray())
                    Dim mSelSet As PromptSelectionResult = ActEdt().GetSelection(mSelFilt)
                    If mSelSet.Status <> PromptStatus.OK Then GoTo Sub2Go
                    Dim mZstLst As New List(Of Double)
                    For Each mSpotElevId As ObjectId In mSelSet.Value.GetObjectIds()
                        Dim mSpotElev As SurfaceElevationLabel = mActTrn.GetObject(mSpotElevId, OpenMode.ForRead)
                        Dim mCurVid As ObjectId = mSpotElev.FeatureId
                        ' As in Export, each elevation comes from the surface at the label
                        ' location, and labels tied to another surface set the warning.
                        If mCurVid = mSurOid Then
                            Dim mCurPt2d As Point2d = mSpotElev.Location
                            Dim mCurElv As Double = mSurObj.FindElevationAtXY(mCurPt2d.X, mCurPt2d.Y)
                            mZstLst.Add(mCurElv)
                        Else
                            mDebug = "DS> One or more labels did not belong to the selected surface."
                        End If
                    Next
                    ' The statistics are echoed unformatted first; the point prompt then decides
                    ' whether any MText is placed.
                    EchoString(ActEdt(), "DS> Minimum:" & Minimum(mZstLst), True)
                    EchoString(ActEdt(), "DS> Maximum:" & Maximum(mZstLst), True)
                    EchoString(ActEdt(), "DS> Average:" & Average(mZstLst), True)
                    EchoString(ActEdt(), "DS> Template:" & mTemStr, True)
                    Dim mPttOpt As New PromptPointOptions(vbLf & "DS> Label Point:")
                    ' Template is offered as a keyword on the point prompt; choosing it edits and
                    ' stores the template but places no MText in this run.
                    mPttOpt.Keywords.Add("Template")
                    Dim mPttRes As PromptPointResult = ActEdt().GetPoint(mPttOpt)
                    If mPttRes.Status = PromptStatus.OK Then
                        ' The placeholders are filled with values formatted by mStaFrm, and the
                        ' MText is added at the picked point in the space returned by ActSpc.
                        ContainsReplace(mTemStr, "[Min]", Minimum(mZstLst).ToString(mStaFrm))
                        ContainsReplace(mTemStr, "[Max]", Maximum(mZstLst).ToString(mStaFrm))
                        ContainsReplace(mTemStr, "[Avg]", Average(mZstLst).ToString(mStaFrm))
                        AddMtext(ActSpc(), mPttRes.Value, mTemStr)
                    ElseIf mPttRes.Status = PromptStatus.Keyword Then
                        Select Case mPttRes.StringResult
                            Case "Template"
                                Dim mPtyStr As New PromptStringOptions(vbCrLf & "DS> Template:")
                                mPtyStr.DefaultValue = mTemStr
                                mPtyStr.UseDefaultValue = True
                                Dim mPtyStrRes As PromptResult = ActEdt().GetString(mPtyStr)
                                If mPtyStrRes.Status = PromptStatus.OK Then
                                    mTemStr = mPtyStrRes.StringResult
                                    RegPutValue("C3DTools", CmdPtySta, "StaTpl", mTemStr)
                                End If
                        End Select
                    End If
                ' Unknown keywords take no action and still reach the commit.
                Case Else

            End Select
' Common exit: every branch, whether finished or cancelled after the option prompt, ends here, so
' labels already created are committed.
Sub2Go:
            mActTrn.Commit()
        End Using
        ' The warning is echoed once, after the commit, however many labels were skipped.
        If mDebug.Length > 0 Then
            EchoString(ActEdt(), mDebug, True)
        End If
    End Sub

End Module
