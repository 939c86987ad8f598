' Runs an interactive feature line command: a chain of keyword prompts leads to edits or checks on
' the elevation points of selected Civil 3D feature lines. Each keyword and distance prompt takes
' its default from RegGetValue and passes the accepted answer to RegPutValue under the
' C3DTools/FeaEdtCmd keys PriOpt, ElvOpt, AddOpt and DisInt, so one run's answers become the next
' run's defaults. Under Elevation, Add inserts elevation points on arc segments, at a fixed
' spacing, or with surface elevations; Compare draws surface-minus-point differences as text;
' Remove deletes the elevation points. Each branch opens its objects in one transaction and
' commits once, after all selected feature lines are processed.
Imports System.Reflection
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.Civil.DatabaseServices
Module FeaCmdUtils

    Public Sub EditCommands()

        ' Sets an empty help string on the active editor before the first prompt appears.
        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, _
                      "")

        '--------------------------------------------------------------------------------
        'Examples:
        '
        'DS - Deltas from Surfaces
        '
        '  Primary Option:
        '       DS>Primary Option: [Import/Elevation/eXport] <Elevation>: 
        '
        '  Secondary Options:
        '       DS>Elevation Option? [Add/Compare/Remove]: 
        '            DS>Add Option? [Curves/Increment/Surface] <Surface>: 
        '       
        '--------------------------------------------------------------------------------

        Const sCmd As String = "FeaEdtCmd"

        ' Only the primary keyword prompt uses this result. Each nested prompt gets its own
        ' variable (res0, res1, Res7, res9, res5), so a later answer never overwrites the primary
        ' one.
        Dim res As PromptResult

        '--------------------------------------------------------------------------------
        'PRIMARY OPTION
        '--------------------------------------------------------------------------------

        ' To begin, set your primary options
        ' to the linework naming standards:
        Dim pko As PromptKeywordOptions = _
         New PromptKeywordOptions(vbLf & "DS> Primary Option: ")

        pko.Keywords.Add("Elevation")

        ' AllowNone accepts a bare Enter, which lets the stored default keyword stand as the
        ' answer.
        pko.AllowNone = True

        ' Reads the last primary choice stored under PriOpt, with Elevation as the fallback. This
        ' starts the read, prompt, write-back cycle that every keyword and distance prompt in the
        ' method repeats.
        pko.Keywords.Default = RegGetValue("C3DTools", _
                                            sCmd, _
                                            "PriOpt", _
                                            "Elevation")

        ' Tell the prompt to display the
        ' keywords and get the result

        res = SupExtEditor.ActEdt.GetKeywords(pko)

        ' A cancel or any other non-OK status ends the command before RegPutValue runs, so an
        ' aborted prompt leaves the saved default unchanged.
        If res.Status <> PromptStatus.OK Then Exit Sub

        ' Stores the accepted keyword under the same PriOpt key that was read above, so the next
        ' run offers it as the default.
        RegPutValue("C3DTools", _
                    sCmd, _
                    "PriOpt", _
                    res.StringResult)

        Dim sOpt As String = res.StringResult

        ' The Case labels must match the strings given to Keywords.Add, because the keyword's name
        ' is what StringResult carries into these comparisons.
        Select Case sOpt

            Case "Import"


            Case "Elevation"

                '--------------------------------------------------------------------------------
                'SECONDARY OPTION - ELEVATION OPTION
                '--------------------------------------------------------------------------------
                ' Ask a question using keywords:
                Dim eko As PromptKeywordOptions = _
                 New PromptKeywordOptions(vbLf & "DS> Elevation Option: ")

                ' These three keywords match the Case labels of the Select on res0 one for one.
                ' The ElvOpt fallback is Remove, so on a first run, pressing Enter and then
                ' selecting feature lines deletes their elevation points.
                eko.Keywords.Add("Add")
                eko.Keywords.Add("Compare")
                eko.Keywords.Add("Remove")

                eko.AllowNone = True

                eko.Keywords.Default = RegGetValue("C3DTools", _
                                                    sCmd, _
                                                    "ElvOpt", _
                                                    "Remove")

                '----------------------------------------------------------------------------------------------------
                Dim res0 As PromptResult = _
                ActEdt.GetKeywords(eko)

                If res0.Status <> PromptStatus.OK Then Exit Sub

                ' Written only after an OK result, so the ElvOpt default changes only when a
                ' secondary choice is actually accepted.
                RegPutValue("C3DTools", _
                            sCmd, _
                            "ElvOpt", _
                            res0.StringResult)

                Select Case res0.StringResult

                    Case "Add"

                        Dim ako As PromptKeywordOptions = _
                         New PromptKeywordOptions(vbLf & "DS> Add Option: ")

                        ' Curves places points only on arc segments, Increment spaces them along
                        ' the whole line, and Surface also takes each new point's elevation from a
                        ' picked surface. The AddOpt fallback is Increment.
                        ako.Keywords.Add("Curves")
                        ako.Keywords.Add("Increment")
                        ako.Keywords.Add("Surface")

                        ako.AllowNone = True

                        ako.Keywords.Default = RegGetValue("C3DTools", _
                                                            sCmd, _
                                                            "AddOpt", _
                                                            "Increment")

                        Dim res1 As PromptResult = _
                        ActEdt.GetKeywords(ako)

                        If res1.Status <> PromptStatus.OK Then Exit Sub

                        RegPutValue("C3DTools", _
                                    sCmd, _
                                    "AddOpt", _
                                    res1.StringResult)

                        Select Case res1.StringResult

                            Case "Curves"

                                '----------------------------------------------------------------------------
                                ActEdt.WriteMessage(vbLf & "DS> Select Featurelines ...")

                                ' Select the featurelines
                                Dim aFeatureLinesTypedValues As _
                                New List(Of TypedValue)
                                ' DxfCode.Start filters on the entity's DXF type name, so the
                                ' selection set holds only feature line objects. The later
                                ' GetObject results are assigned to FeatureLine variables on that
                                ' basis.
                                aFeatureLinesTypedValues.Add( _
                                New TypedValue( _
                                DxfCode.Start, "AECC_FEATURE_LINE"))
                                Dim aFeatureLinesFilter As _
                                New SelectionFilter( _
                                aFeatureLinesTypedValues.ToArray)

                                Dim Res7 As PromptSelectionResult = _
                                ActEdt.GetSelection(aFeatureLinesFilter)

                                ' Any non-OK selection status ends the command before the distance
                                ' interval is asked for, so nothing is stored or edited.
                                If Res7.Status <> PromptStatus.OK Then Exit Sub

                                '-------------------------------------------------------------------------------
                                Dim rdo As PromptDistanceOptions = _
                                    New PromptDistanceOptions(vbCrLf & "DS> Distance Interval:")
                                rdo.AllowZero = False 'Don't allow user to enter zero
                                rdo.AllowNegative = False 'Don't allow a negative value
                                'Assign default value if set previously  by user

                                rdo.DefaultValue = RegGetValue("C3DTools", _
                                                               sCmd, _
                                                               "DisInt", _
                                                               10.0#)
                                ' UseDefaultValue lets Enter accept the interval read from DisInt,
                                ' which is 10.0 on first use. The zero and negative bans keep
                                ' res9.Value strictly positive, which the stepping loops below
                                ' need: a zero step would never advance.
                                rdo.UseDefaultValue = True

                                'Get distance value from user
                                Dim res9 As PromptDoubleResult =  ActEdt.GetDistance(rdo)
                                If res9.Status <> PromptStatus.OK Then Exit Sub

                                ' DisInt is the one key all three Add branches read and write, so
                                ' an interval entered for Curves becomes the default for Increment
                                ' and Surface as well.
                                RegPutValue("C3DTools", _
                                    sCmd, _
                                    "DisInt", _
                                    res9.Value)

                                '---------------------------------------------------------------------

                                Using acTrans As Transaction = ActDbs.TransactionManager.StartTransaction()

                                    ' Every selected feature line is edited inside this one
                                    ' transaction. If an exception escapes a per-point Try,
                                    ' disposal without Commit discards the edits made to all lines
                                    ' so far.
                                    Dim aFeatureLines As ObjectId() = _
                                        Res7.Value.GetObjectIds

                                    For Each aId As ObjectId In aFeatureLines

                                        ' Opened for write because InsertElevationPoint changes
                                        ' the feature line.
                                        Dim aFeatureline As _
                                        FeatureLine = aId.GetObject(OpenMode.ForWrite)

                                        ' The loop below reads aFeaVertices as consecutive
                                        ' vertices carrying a Bulge. It indexes aMidPoints by the
                                        ' same segment number, so aMidPoints(aIndx) must lie on
                                        ' the segment from vertex aIndx to vertex aIndx + 1.
                                        Dim aFeaVertices As _
                                        List(Of Vertex3d) = SupExtFigures.GetData(aFeatureline)

                                        Dim aMidPoints As List(Of Point3d) = _
                                            SupExtCurve.MidPoints(aFeatureline)

                                        ' Walks each segment by its start vertex and stops at
                                        ' Count - 2 so v1 always exists. A line with fewer than
                                        ' two vertices runs no iterations.
                                        For aIndx As Integer = 0 To aFeaVertices.Count - 2

                                            Dim v0 As Vertex3d = aFeaVertices(aIndx + 0)
                                            Dim v1 As Vertex3d = aFeaVertices(aIndx + 1)

                                            ' A nonzero bulge marks the segment from v0 to v1 as
                                            ' an arc. Straight segments get no points in this
                                            ' branch.
                                            If v0.Bulge <> 0.0# Then

                                                ' Distance along the feature line to the arc's start
                                                ' vertex. Every insertion station on this arc is
                                                ' measured from it.
                                                Dim aDis0 As Double = _
                                                aFeatureline.GetDistAtPoint(v0.Point)

                                                ' The three-point CircularArc3d constructor builds
                                                ' the arc through start, segment midpoint and end.
                                                ' Using disposes the arc once the loop over its
                                                ' stations ends.
                                                Using acCirArc As CircularArc3d = _
                                                New CircularArc3d(v0.Point, aMidPoints(aIndx), v1.Point)

                                                    'Inset distance interval by "Distance Out"
                                                    ' so we do not insert points too close to the
                                                    ' start and end of the circular curve.
                                                    Dim InSt As Double = aDis0 + res9.Value

                                                    ' Stations run from one interval past the arc start
                                                    ' to one interval before its end. Example: an arc
                                                    ' starting at station 100 with 2D length 45 and
                                                    ' interval 10 gives InSt = 110 and InEn = 135, so
                                                    ' points go in at 110, 120 and 130. An arc shorter
                                                    ' than twice the interval gives InSt greater than
                                                    ' InEn, and no point is added.
                                                    Dim InEn As Double = aDis0 + SupExtCircularArc.ArcLength2D(acCirArc) - res9.Value

                                                    Dim Int As Double = res9.Value

                                                    'Do loop using appropriate loop syntax
                                                    For intervals As Double = InSt To InEn Step Int

                                                        ' GetPointAtDist turns the station back into a point
                                                        ' on the line. GetClosestPointTo with extend False
                                                        ' keeps the insertion position on the line itself,
                                                        ' not on an extension of it.
                                                        Dim aPt1 As Point3d = aFeatureline.GetPointAtDist(intervals)
                                                        Dim aPt2 As Point3d = aFeatureline.GetClosestPointTo(aPt1, False)

                                                        'The actual point insertion command.  Trap errors
                                                        'to avoid creating points that are not so easy to delete.
                                                        Try
                                                            ' Each station is tried on its own, so a failed
                                                            ' insertion is reported and skipped while the loops
                                                            ' go on with the remaining stations and lines.
                                                            aFeatureline.InsertElevationPoint(aPt2)
                                                        Catch ex As Exception
                                                            ' Reports the snapped point aPt2 with two decimals,
                                                            ' so the user can locate the station that could not
                                                            ' take a point.
                                                            Call SupExtEditor.EchoString(ActEdt, _
                                                                "DS> Unable to add point at (" & _
                                                                SupExtPoint3d.ToStringXYZ(aPt2, "0.00") & _
                                                                ")", True)

                                                        End Try

                                                    Next    'Do

                                                End Using

                                            End If

                                        Next

                                    Next

                                    ' One commit keeps the insertions from all selected lines
                                    ' together.
                                    acTrans.Commit()

                                End Using

                                ' Each Add branch ends the command itself instead of falling
                                ' through the nested Select blocks.
                                Exit Sub

                            Case "Increment"

                                '----------------------------------------------------------------------------
                                ActEdt.WriteMessage(vbLf & "DS> Select Featurelines ...")

                                ' Select the featurelines
                                Dim aFeatureLinesTypedValues As _
                                New List(Of TypedValue)
                                ' Uses the same feature line filter, selection and DisInt interval
                                ' prompt as Curves, so both branches behave alike up to the point
                                ' placement.
                                aFeatureLinesTypedValues.Add( _
                                New TypedValue( _
                                DxfCode.Start, "AECC_FEATURE_LINE"))

                                Dim aFeatureLinesFilter As _
                                New SelectionFilter( _
                                aFeatureLinesTypedValues.ToArray)

                                Dim Res7 As PromptSelectionResult = _
                                ActEdt.GetSelection(aFeatureLinesFilter)

                                If Res7.Status <> PromptStatus.OK Then Exit Sub

                                '-------------------------------------------------------------------------------
                                Dim rdo As PromptDistanceOptions = _
                                    New PromptDistanceOptions(vbCrLf & "DS> Distance Interval:")
                                rdo.AllowZero = False 'Don't allow user to enter zero
                                rdo.AllowNegative = False 'Don't allow a negative value
                                'Assign default value if set previously  by user

                                rdo.DefaultValue = RegGetValue("C3DTools", _
                                                               sCmd, _
                                                               "DisInt", _
                                                               10.0#)
                                rdo.UseDefaultValue = True

                                'Get distance value from user
                                Dim res9 As PromptDoubleResult = _
                                ActEdt.GetDistance(rdo)
                                If res9.Status <> PromptStatus.OK Then Exit Sub

                                RegPutValue("C3DTools", _
                                    sCmd, _
                                    "DisInt", _
                                    res9.Value)

                                '---------------------------------------------------------------------
                                Using acTrans As Transaction = ActDbs.TransactionManager.StartTransaction()

                                    Dim aFeatureLines As ObjectId() = _
                                        Res7.Value.GetObjectIds

                                    For Each aId As ObjectId In aFeatureLines

                                        ' Opened for write so elevation points can be inserted.
                                        Dim aFeatureline As _
                                        FeatureLine = aId.GetObject(OpenMode.ForWrite)

                                        'Get the vertices from the featureline.
                                        Dim aFeaVertices As _
                                        List(Of Vertex3d) = SupExtFigures.GetData(aFeatureline)

                                        Dim aMidPoints As List(Of Point3d) = _
                                            SupExtCurve.MidPoints(aFeatureline)

                                        ' GET ELEVATION POINTS:

                                        'Get the points along the featureline at a fixed interval.
                                        Dim aPts As List(Of Point3d) = _
                                            SupExtEntity.Points(aFeatureline, _
                                                            res9.Value)

                                        '----------------------------------------------------------------------------------------
                                        'Insert points on the featureline.

                                        For Each aPt As Point3d In aPts

                                            'Find the station value at the coordinates x,y,z
                                            Dim aDis0 As Double = aFeatureline.GetDistAtPoint(aPt)

                                            'Find the nearest point on the curve to the point
                                            Dim aPt1 As Point3d = aFeatureline.GetClosestPointTo(aPt, False)

                                            'The actual point insertion command.  Trap errors
                                            'to avoid creating points that are not so easy to delete.
                                            Try
                                                ' Each point from SupExtEntity.Points is first
                                                ' snapped onto the line with GetClosestPointTo, so a
                                                ' point lying slightly off the line is still placed
                                                ' on it. A failure is echoed with its coordinates
                                                ' and the loop carries on.
                                                aFeatureline.InsertElevationPoint(aPt1)
                                            Catch ex As Exception
                                                Call SupExtEditor.EchoString(ActEdt, _
                                                    "DS> Unable to add point at (" & _
                                                    SupExtPoint3d.ToStringXYZ(aPt1, "0.00") & _
                                                    ")", True)

                                            End Try

                                        Next    'Next aPt

                                    Next    'Next aId

                                    ' Insertions on every selected line are committed together
                                    ' once all points have been tried.
                                    acTrans.Commit()

                                End Using
                                Exit Sub

                            ' Surface asks for the surface first, then the feature lines and the
                            ' interval. The surface is only read; the feature lines are written.
                            Case "Surface"

                                '----------------------------------------------------------------------------
                                'Get the TIN surface object
                                Dim eo As PromptEntityOptions = _
                                    New PromptEntityOptions(vbLf & _
                                                            "DS> Select Surface: ")
                                ' The editor API requires SetRejectMessage to be called before
                                ' AddAllowedClass on a class-filtered entity prompt.
                                eo.SetRejectMessage(vbLf & _
                                                    "DS> Selection Error !")
                                ' Exact-match class filters allow only a TinSurface or GridSurface
                                ' to be picked. Any other entity shows the reject message and the
                                ' prompt repeats.
                                eo.AddAllowedClass(GetType(TinSurface), True)
                                eo.AddAllowedClass(GetType(GridSurface), True)

                                Dim res5 As PromptEntityResult = SupExtEditor.ActEdt.GetEntity(eo)
                                If res5.Status <> PromptStatus.OK Then Exit Sub
                                '----------------------------------------------------------------------------------------
                                ActEdt.WriteMessage(vbLf & "DS> Select Featurelines ...")

                                ' Select the featurelines
                                Dim aFeatureLinesTypedValues As _
                                New List(Of TypedValue)
                                aFeatureLinesTypedValues.Add( _
                                New TypedValue( _
                                DxfCode.Start, "AECC_FEATURE_LINE"))
                                Dim aFeatureLinesFilter As _
                                New SelectionFilter( _
                                aFeatureLinesTypedValues.ToArray)

                                Dim Res7 As PromptSelectionResult = _
                                ActEdt.GetSelection(aFeatureLinesFilter)

                                If Res7.Status <> PromptStatus.OK Then Exit Sub

                                '-------------------------------------------------------------------------------
                                Dim rdo As PromptDistanceOptions = _
                                    New PromptDistanceOptions(vbCrLf & "DS> Distance Interval:")
                                rdo.AllowZero = False 'Don't allow user to enter zero
                                rdo.AllowNegative = False 'Don't allow a negative value
                                'Assign default value if set previously  by user

                                rdo.DefaultValue = RegGetValue("C3DTools", _
                                                               sCmd, _
                                                               "DisInt", _
                                                               10.0#)
                                rdo.UseDefaultValue = True

                                'Get distance value from user
                                Dim res9 As PromptDoubleResult = _
                                ActEdt.GetDistance(rdo)
                                If res9.Status <> PromptStatus.OK Then Exit Sub

                                RegPutValue("C3DTools", _
                                    sCmd, _
                                    "DisInt", _
                                    res9.Value)

                                '---------------------------------------------------------------------
                                Using acTrans As Transaction = ActDbs.TransactionManager.StartTransaction()

                                    'Access the surface information
                                    Dim aSurfId As ObjectId = res5.ObjectId
                                    ' Opened as the base Surface type so that FindElevationAtXY
                                    ' serves either allowed surface class.
                                    Dim aSurface As _
                                    Autodesk.Civil.DatabaseServices.Surface = _
                                    aSurfId.GetObject(OpenMode.ForRead)

                                    Dim aFeatureLines As ObjectId() = _
                                        Res7.Value.GetObjectIds

                                    For Each aId As ObjectId In aFeatureLines

                                        Dim aFeatureline As _
                                        FeatureLine = aId.GetObject(OpenMode.ForWrite)

                                        ' Stations are measured on SupExtCurve.Flattened of the
                                        ' base curve, so they step by plan distance rather than 3D
                                        ' length. Using disposes that curve after each feature
                                        ' line.
                                        Using acCurve As Curve = _
                                            SupExtCurve.Flattened(aFeatureline.BaseCurve)

                                            Dim aDis0 As Double = res9.Value

                                            Dim aRange As Double = _
                                            SupExtCurve.Length2D(acCurve)

                                            ' Stations start at one interval, not zero, and stop
                                            ' at the 2D length. Example: interval 10 and length 35
                                            ' give stations 10, 20 and 30. The start point gets no
                                            ' new point, and the end gets one only when the length
                                            ' is an exact multiple of the interval.
                                            For aDis1 As Double = aDis0 To aRange Step aDis0

                                                Dim aPt1 As Point3d = _
                                                    acCurve.GetPointAtDist(aDis1)

                                                ' Each plan point is snapped back onto the feature
                                                ' line without extension. The surface is sampled at
                                                ' that snapped XY.
                                                Dim aPt2 As Point3d = _
                                                    aFeatureline.GetClosestPointTo(aPt1, False)

                                                ' Using the coordinates of the nearest point
                                                ' to the parameter point on the curve:

                                                'Find the elevation on the surface
                                                Dim aElevDes As Double = _
                                                    aSurface.FindElevationAtXY(aPt2.X, aPt2.Y)

                                                ' This point carries the surface elevation at the
                                                ' snapped XY position.
                                                Dim aPt2New As Point3d = New Point3d(aPt2.X, aPt2.Y, aElevDes)

                                                ' aPt3 is the line point nearest the
                                                ' surface-elevation point. It is used only to report
                                                ' a failed insertion; the inserted point is aPt2New
                                                ' itself.
                                                Dim aPt3 As Point3d = _
                                                    aFeatureline.GetClosestPointTo(aPt2New, False)

                                                'The actual point insertion command.  Trap errors
                                                'to avoid creating points that are not so easy to delete.
                                                Try
                                                    ' The point goes in with the surface elevation.
                                                    aFeatureline.InsertElevationPoint(aPt2New)
                                                Catch ex As Exception
                                                    Call SupExtEditor.EchoString(ActEdt, _
                                                        "DS> Unable to add point at (" & _
                                                        SupExtPoint3d.ToStringXYZ(aPt3, "0.00") & _
                                                        ")", True)

                                                End Try

                                            Next    'Step

                                        End Using

                                    Next    'Next aId

                                    ' All surface-based insertions are kept together by one commit
                                    ' after every selected line has been processed.
                                    acTrans.Commit()

                                End Using
                                Exit Sub

                            ' Any other Add keyword ends the command without changes.
                            Case Else
                                Exit Sub

                        End Select   'res1.StringResult

                    ' Compare only draws. It takes the feature lines first, then one surface, and
                    ' labels each elevation point whose Z differs from the surface.
                    Case "Compare"

                        ActEdt.WriteMessage(vbLf & "DS> Select Featurelines ...")

                        ' Select the featurelines
                        Dim aFeatureLinesTypedValues As _
                        New List(Of TypedValue)
                        aFeatureLinesTypedValues.Add( _
                        New TypedValue(DxfCode.Start, _
                        "AECC_FEATURE_LINE"))
                        Dim aFeatureLinesFilter As _
                        New SelectionFilter( _
                        aFeatureLinesTypedValues.ToArray)

                        Dim Res7 As PromptSelectionResult = _
                        ActEdt.GetSelection(aFeatureLinesFilter)

                        If Res7.Status <> PromptStatus.OK Then Exit Sub

                        '----------------------------------------------------------------------------------------
                        'Get the TIN surface object
                        Dim eo As PromptEntityOptions = _
                            New PromptEntityOptions(vbLf & _
                                                    "DS> Select Surface: ")
                        eo.SetRejectMessage(vbLf & _
                                            "DS> Selection Error !")
                        ' Same exact-match TinSurface and GridSurface filter as the Surface
                        ' branch, with the reject message set beforehand.
                        eo.AddAllowedClass(GetType(TinSurface), True)
                        eo.AddAllowedClass(GetType(GridSurface), True)

                        Dim res5 As PromptEntityResult = SupExtEditor.ActEdt.GetEntity(eo)
                        If res5.Status <> PromptStatus.OK Then Exit Sub

                        Call SupExtEditor.DrawClear(SupExtEditor.ActEdt)

                        ' This one text size sets the label height and scales the label's offset
                        ' from its point.
                        Dim aTextSize As Double = SupExtEditor.TextSize(SupExtEditor.ActEdt)

                        Using acTrans As Transaction = ActDbs.TransactionManager.StartTransaction()

                            'Access the surface information
                            Dim aSurfId0 As ObjectId = res5.ObjectId
                            Dim aSurface As _
                            Autodesk.Civil.DatabaseServices.Surface = _
                            aSurfId0.GetObject(OpenMode.ForRead)

                            Dim aFeatureLines As ObjectId() = _
                                Res7.Value.GetObjectIds

                            For Each aId As ObjectId In aFeatureLines

                                Dim aFeatureline As _
                                FeatureLine = aId.GetObject(OpenMode.ForWrite)

                                ' GET THE ELEVATION POINT COORDINATES OF THE FEATURELINE:

                                'Get the elevation points from the featureline.
                                Dim aPoints As Point3dCollection = aFeatureline.GetPoints(Autodesk.Civil.FeatureLinePointType.ElevationPoint)

                                ' GET INDIVIDUAL POINTS IN COLLECTION:

                                For Each acPt3d As Point3d In aPoints

                                    'Find the elevation on the surface
                                    Dim aElevSrf As Double = aSurface.FindElevationAtXY(acPt3d.X, acPt3d.Y)

                                    ' Points that FuzzEqual accepts as matching within 0.00000001
                                    ' get no label, so only actual differences are drawn.
                                    If FuzzEqual(aElevSrf, acPt3d.Z, 0.00000001) Then


                                    Else
                                        ' AutoCAD color index 3 (green) marks a surface above the
                                        ' point, and 1 (red) a surface at or below it. Example:
                                        ' surface 101.25 against point Z 100.00 picks 3.
                                        Dim aColor As Integer = CInt(IIf(aElevSrf > acPt3d.Z, 3, 1))

                                        ' The anchor is moved through SupExtPoint3d.North by three
                                        ' text heights and then SupExtPoint3d.East by one and a
                                        ' half, so the offset grows with text size. The label is
                                        ' the SupGenDouble.Subtract result for surface elevation
                                        ' and point Z, formatted 0.000.
                                        Call SupExtEditor.DrawText(SupExtEditor.ActEdt, _
                                                              SupExtPoint3d.East(SupExtPoint3d.North(acPt3d, aTextSize * 3.0), aTextSize * 1.5), _
                                                              SupGenDouble.Subtract(aElevSrf, acPt3d.Z).ToString("0.000"), _
                                                              aTextSize, _
                                                              45, _
                                                              aColor)

                                    End If

                                Next 'acPt3d

                            Next    'Next aId

                            ' The GetObject calls open their objects through this transaction;
                            ' committing ends it without any change to the database.
                            acTrans.Commit()

                        End Using

                        Exit Sub

                    ' Remove deletes every elevation point on each selected feature line, with no
                    ' interval or surface prompt.
                    Case "Remove"

                        ActEdt.WriteMessage(vbLf & "DS> Select Featurelines ...")

                        ' Select the featurelines
                        Dim aFeatureLinesTypedValues As _
                        New List(Of TypedValue)
                        aFeatureLinesTypedValues.Add( _
                        New TypedValue(DxfCode.Start, _
                        "AECC_FEATURE_LINE"))
                        Dim aFeatureLinesFilter As _
                        New SelectionFilter( _
                        aFeatureLinesTypedValues.ToArray)

                        Dim Res7 As PromptSelectionResult = _
                        ActEdt.GetSelection(aFeatureLinesFilter)

                        If Res7.Status <> PromptStatus.OK Then Exit Sub

                        Using acTrans As Transaction = ActDbs.TransactionManager.StartTransaction()

                            Dim aFeatureLines As ObjectId() = _
                                Res7.Value.GetObjectIds

                            For Each aId As ObjectId In aFeatureLines

                                ' Opened for write because DeleteElevationPoint changes the
                                ' feature line.
                                Dim aFeatureline As _
                                FeatureLine = aId.GetObject(OpenMode.ForWrite)

                                ' Lines without elevation points are skipped before GetPoints is
                                ' called.
                                If aFeatureline.ElevationPointsCount <= 0 Then Continue For

                                'Get the points from the featureline.
                                Dim aPoints As Point3dCollection = _
                                    aFeatureline.GetPoints(Autodesk.Civil.FeatureLinePointType.ElevationPoint)

                                ' Each elevation point is deleted by the coordinates GetPoints
                                ' returned for it.
                                For Each acPt3d As Point3d In aPoints

                                    ' No Try guards this call, so one failure ends the command
                                    ' without reaching Commit.
                                    aFeatureline.DeleteElevationPoint(acPt3d)

                                Next 'acPt3d

                            Next    'Next aId

                            ' Reached only if every deletion succeeded, so the deletions on all
                            ' selected lines are kept together or none are.
                            acTrans.Commit()

                        End Using

                        Exit Sub

                    Case Else

                        ' Any other Elevation keyword ends the command with nothing changed.
                        Exit Sub

                End Select    'res0.StringResult

            Case "eXport"


        End Select

    End Sub

End Module
