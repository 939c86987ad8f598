' Removes vertices from a TIN surface the user picks. It can drop the vertices whose elevation is
' off a contour interval, or those that lie close in plan and height to another vertex. The single
' procedure prompts for the surface, an optional boundary that limits which vertices are
' considered, and a mode. It reads each prompt default from registry values keyed by the command
' name and saves the answers back. Both modes run the same steps inside one transaction: collect
' candidate vertex locations, mark locations for deletion, match the marked locations back to
' surface vertices by XY through a sorted list and binary search, then delete, rebuild and commit.
Option Explicit On
Option Strict Off

Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Internal
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.GraphicsInterface
Imports Autodesk.AutoCAD.Runtime

Imports Autodesk.Civil
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.Runtime

Partial Public Module SurCmdUtils
    'Surface Delete Points
    Public Sub DeletePoints()
        SetCommandHelp(ActEdt(), "")
        ' Used as the registry key name, so each setting this command remembers is stored under it
        ' and restored as the next prompt default.
        Dim sCmd As String = "SurDelPts"

        EchoString(ActEdt(), "DS> Important Notice:", True)
        EchoString(ActEdt(), "DS> These tools can be time consuming depending on the size of the surface.", True)
        EchoString(ActEdt(), "DS> You may wish to open the drawing in another session before processing.", True)

        'Pick Object
        Dim pntoSur As New PromptEntityOptions(vbLf & "DS> Select TinSurface: ")
        pntoSur.SetRejectMessage(vbLf & "DS> Selection Error !")
        ' Passing True to AddAllowedClass exact-matches the TIN surface class, so other surface
        ' types are rejected with the message above.
        pntoSur.AddAllowedClass(GetType(TinSurface), True)
        Dim pnteTin As PromptEntityResult = ActEdt.GetEntity(pntoSur)
        ' Cancelling the surface pick ends the command before anything is read or changed.
        If pnteTin.Status <> PromptStatus.OK Then Exit Sub

        'Get Points
        Dim aPnts As New List(Of Point3d)
        Dim oDelAreaRes As PromptEntityResult

        Dim pntoDelArea As New PromptEntityOptions(vbLf & "DS> Optional Limit Boundary Object: ")
        ' Pressing Enter here returns a non-OK status, which leaves aPnts empty so the whole
        ' surface is processed.
        pntoDelArea.AllowNone = True
        oDelAreaRes = ActEdt.GetEntity(pntoDelArea)
        If oDelAreaRes.Status = PromptStatus.OK Then
            Using oTx As Transaction = ActDbs.TransactionManager.StartTransaction()
                Dim aDelAreaPts As List(Of Point3d) = Points(oDelAreaRes.ObjectId.GetObject(OpenMode.ForRead), 0)
                ' A boundary whose computed area is zero, such as an open or degenerate shape, is
                ' ignored and the whole surface is used. The test is on the absolute value, so a
                ' negative area still counts as a valid boundary.
                If Math.Abs(Area(aDelAreaPts)) > 0 Then aPnts = aDelAreaPts
                oTx.Commit()
            End Using
        End If

        'Get Option
        Dim pkoOpt As New PromptKeywordOptions(vbLf & "DS> Option:")
        pkoOpt.Keywords.Add("Contour")
        pkoOpt.Keywords.Add("Relative")
        ' The default comes from the last saved choice and falls back to Relative the first time.
        pkoOpt.Keywords.Default = RegGetValue("C3DTools", sCmd, "KeyOpt", "Relative")
        Dim prsOpt As PromptResult = ActEdt.GetKeywords(pkoOpt)
        If prsOpt.Status <> PromptStatus.OK Then Exit Sub
        ' The mode is saved right away, before the mode's own prompts, so it is remembered even if
        ' a later prompt is cancelled. The numeric settings are saved only after the transaction
        ' commits.
        RegPutValue("C3DTools", sCmd, "KeyOpt", prsOpt.StringResult)

        Select Case prsOpt.StringResult
            Case "Contour"
                'Interval
                Dim pdoInt As New PromptDoubleOptions(vbCrLf & "DS> Interval:")
                pdoInt.DefaultValue = RegGetValue("C3DTools", sCmd, "IntVal", 0.1)
                pdoInt.UseDefaultValue = True
                pdoInt.AllowNegative = False
                Dim pdrInt As PromptDoubleResult = ActEdt.GetDouble(pdoInt)
                If pdrInt.Status <> PromptStatus.OK Then Exit Sub

                'Tolerance
                Dim pdoTol As New PromptDistanceOptions(vbCrLf & "DS> Tolerance:")
                ' GetDistance lets the user type the tolerance or pick two points on screen to
                ' measure it.
                pdoTol.DefaultValue = RegGetValue("C3DTools", sCmd, "TolVal", 0.01)
                pdoTol.UseDefaultValue = True
                pdoTol.AllowNegative = False
                Dim pdrTol As PromptDoubleResult = ActEdt.GetDistance(pdoTol)
                If pdrTol.Status <> PromptStatus.OK Then Exit Sub

                ' The start time feeds the elapsed seconds reported after the commit, so the
                ' figure covers collecting, evaluating and deleting.
                Dim dStartTime As DateTime = Now
                Using oTx As Transaction = ActDbs.TransactionManager.StartTransaction
                    ' The surface is opened for write at once because the same object is later
                    ' used to delete vertices and rebuild.
                    Dim oTinSur As TinSurface = pnteTin.ObjectId.GetObject(OpenMode.ForWrite)

                    'Get Surface Points
                    EchoString(ActEdt(), "DS> Collecting Points ... ", False) : DoEvents()
                    Dim aSurPts As New List(Of Point3d)
                    If aPnts.Count > 0 Then
                        ' The boundary extents are computed once outside the loop and passed with
                        ' the polygon to PntInPoly for every vertex.
                        Dim oExts As Extents3d = Extents(aPnts)
                        For Each oVertex As TinSurfaceVertex In oTinSur.Vertices
                            If PntInPoly(oVertex.Location, oExts, aPnts, False) Then aSurPts.Add(oVertex.Location)
                        Next
                    Else
                        For Each oVertex As TinSurfaceVertex In oTinSur.Vertices
                            aSurPts.Add(oVertex.Location)
                        Next
                    End If
                    EchoString(ActEdt(), "DS> Collecting Points (" & aSurPts.Count & "), Done.", True) : DoEvents()

                    'Find Points 
                    Dim iPerCur As Integer
                    Dim iPerOld As Integer
                    Dim aDelPts As New List(Of Point3d)

                    Dim dInt As Double = pdrInt.Value
                    Dim dTol As Double = pdrTol.Value
                    Dim iEndInc As Integer = aSurPts.Count - 1
                    Dim oScrPnt As Point3d
                    ' The bar is set to 100 steps and bumped only when the whole percentage
                    ' changes, so a surface with many vertices does not bump it once per point.
                    ProgressInit(ActEdt(), "Evaluating:", 100)

                    For i As Integer = 0 To iEndInc
                        oScrPnt = aSurPts(i)
                        ' This measures how far Z sits from the nearest interval multiple.
                        ' For example, with an interval of 0.5 and a tolerance of 0.01, Z 10.26
                        ' gives Round(20.52)*0.5 = 10.5 and a distance of 0.24, so the point is
                        ' marked. Z 10.005 and Z 10.495 are kept.
                        If Math.Abs(oScrPnt.Z - (Math.Round(oScrPnt.Z / dInt) * dInt)) > dTol Then aDelPts.Add(oScrPnt)

                        ' With Option Strict Off, i / iEndInc is a Double that gets rounded into
                        ' the Integer. For example, i = 3 of iEndInc = 7 gives 42.86, stored as
                        ' 43.
                        iPerCur = i / iEndInc * 100
                        If iPerCur <> iPerOld Then
                            ProgressBump(ActEdt())
                            iPerOld = iPerCur
                            DoEvents()
                        End If
                    Next

                    ProgressStop(ActEdt())

                    'Points To Delete
                    If aDelPts.Count > 0 Then
                        'Delete Points
                        EchoString(ActEdt(), "DS> Deleting (" & aDelPts.Count & ") Points ... ", False) : DoEvents()

                        ProgressInit(ActEdt(), "Searching:", oTinSur.Vertices.Count)
                        ' BinarySearch below finds matches only if this sort order agrees with the
                        ' ordering used by Compare3dByXY.
                        aDelPts.Sort(AddressOf Point3dByXY)

                        ' Matching vertices are gathered into a separate list and deleted
                        ' afterwards, so the vertex collection is not changed while it is being
                        ' enumerated.
                        Dim oVerDel As New List(Of TinSurfaceVertex)
                        For Each oVertex As TinSurfaceVertex In oTinSur.Vertices
                            ' Matching is on X and Y only, so a vertex is selected when any marked
                            ' location shares its plan position. A non-negative index from
                            ' BinarySearch means a match was found.
                            If aDelPts.BinarySearch(oVertex.Location, New Compare3dByXY) > -1 Then oVerDel.Add(oVertex)
                            ProgressBump(ActEdt())
                        Next

                        ProgressStop(ActEdt())

                        oTinSur.DeleteVertices(oVerDel)
                        ' Rebuild recomputes the triangulation after the deletion. A surface with
                        ' a snapshot also has the snapshot rebuilt to reflect the change.
                        oTinSur.Rebuild()
                        If oTinSur.HasSnapshot Then oTinSur.RebuildSnapshot()

                        EchoString(ActEdt(), "DS> Deleting (" & aDelPts.Count & ") Points, Done.", True)
                        DoEvents()
                    Else
                        EchoString(ActEdt(), "DS> No Qualifying Points Found !!!", True) : DoEvents()
                    End If

                    EchoString(ActEdt(), "DS> Committing Transaction ... ", False) : DoEvents()
                    ' Nothing is written to the drawing until this commit. Leaving the Using block
                    ' without it discards the deletion.
                    oTx.Commit() : EchoString(ActEdt(), "DS> Committing Transaction ... " & Now.Subtract(dStartTime).TotalSeconds.ToString("0.000 Seconds"), True)
                    DoEvents()
                End Using

                ' These values are remembered only after a successful run and become the next
                ' defaults for the interval and tolerance prompts.
                RegPutValue("C3DTools", sCmd, "IntVal", pdrInt.Value)
                RegPutValue("C3DTools", sCmd, "TolVal", pdrTol.Value)

                ' Regen redraws the drawing so the rebuilt surface is displayed.
                ActEdt.Regen()
            Case "Relative"
                'Horizontal Tolerance
                Dim pdoHT As New PromptDistanceOptions(vbCrLf & "DS> Horizontal Tolerance:")
                pdoHT.DefaultValue = RegGetValue("C3DTools", sCmd, "HorDis", 0.1)
                pdoHT.UseDefaultValue = True
                pdoHT.AllowNegative = False
                Dim pdrHT As PromptDoubleResult = ActEdt.GetDistance(pdoHT)
                If pdrHT.Status <> PromptStatus.OK Then Exit Sub

                'Vertical Tolerance
                Dim pdoVT As New PromptDistanceOptions(vbCrLf & "DS> Vertical Tolerance:")
                pdoVT.DefaultValue = RegGetValue("C3DTools", sCmd, "VerDis", 0.6)
                pdoVT.UseDefaultValue = True
                pdoVT.AllowNegative = False
                Dim pdrVT As PromptDoubleResult = ActEdt.GetDistance(pdoVT)
                If pdrVT.Status <> PromptStatus.OK Then Exit Sub

                'Retain Point
                Dim pkoRet As New PromptKeywordOptions(vbLf & "DS> Retain Point:")
                pkoRet.Keywords.Add("High")
                pkoRet.Keywords.Add("Low")
                pkoRet.Keywords.Default = RegGetValue("C3DTools", sCmd, "RetPnt", "Low")
                Dim prsRet As PromptResult = ActEdt.GetKeywords(pkoRet)
                If prsRet.Status <> PromptStatus.OK Then Exit Sub

                Dim dStartTime As DateTime = Now
                ' -1 means keep the lower point and delete the higher one of a close pair, and 1
                ' means the reverse.
                Dim iSorDir As Integer = IIf(prsRet.StringResult = "Low", -1, 1)

                Using oTx As Transaction = ActDbs.TransactionManager.StartTransaction
                    Dim oTinSur As TinSurface = pnteTin.ObjectId.GetObject(OpenMode.ForWrite)

                    'Get Surface Points
                    EchoString(ActEdt(), "DS> Collecting Points ... ", False) : DoEvents()
                    Dim aSurPts As New List(Of Point3d)
                    If aPnts.Count > 0 Then
                        Dim oExts As Extents3d = Extents(aPnts)
                        For Each oVertex As TinSurfaceVertex In oTinSur.Vertices
                            If PntInPoly(oVertex.Location, oExts, aPnts, False) Then aSurPts.Add(oVertex.Location)
                        Next
                    Else
                        For Each oVertex As TinSurfaceVertex In oTinSur.Vertices
                            aSurPts.Add(oVertex.Location)
                        Next
                    End If
                    EchoString(ActEdt(), "DS> Collecting Points (" & aSurPts.Count & "), Done.", True) : DoEvents()

                    'Find Points 
                    Dim iPerCur As Integer
                    Dim iPerOld As Integer
                    Dim aIdxPts As New List(Of Integer)
                    Dim aDelPts As New List(Of Point3d)
                    Dim i As Integer
                    Dim j As Integer

                    Dim dTolVer As Double = pdrVT.Value
                    Dim dTolHor As Double = pdrHT.Value
                    Dim iEndInc As Integer = aSurPts.Count - 1
                    Dim iIncHi As Integer
                    Dim iIncLo As Integer
                    ProgressInit(ActEdt(), "Evaluating:", 100)

                    ' Reversing the order Point3dByZ produces puts the list in order of falling Z
                    ' as the index rises, which the window searches below depend on.
                    aSurPts.Sort(AddressOf Point3dByZ)
                    aSurPts.Reverse()

                    For i = 0 To iEndInc
                        If Not aIdxPts.Contains(i) Then
                            iIncLo = 0
                            iIncHi = iEndInc

                            'Search Lower index first
                            If i > 1 Then
                                For j = i - 1 To 0 Step -1
                                    If Math.Abs(aSurPts(i).Z - aSurPts(j).Z) > dTolVer Then
                                        iIncLo = j
                                        Exit For
                                    End If
                                Next
                            End If

                            'Search Higher index
                            If i < iEndInc Then
                                For j = i + 1 To iEndInc
                                    If aSurPts(i).Z - aSurPts(j).Z > dTolVer Then
                                        iIncHi = j
                                        Exit For
                                    End If
                                Next
                            End If

                            'Find Points
                            For j = iIncLo To iIncHi
                                If Not (i.Equals(j) OrElse aIdxPts.Contains(i)) Then
                                    Dim dDifZ As Double = aSurPts(i).Z - aSurPts(j).Z

                                    If Math.Abs(dDifZ) <= dTolVer Then
                                        Dim dDifX As Double = aSurPts(i).X - aSurPts(j).X
                                        Dim dDifY As Double = aSurPts(i).Y - aSurPts(j).Y

                                        ' The horizontal test is the plan distance between the two
                                        ' points. For example, with HT 0.1, VT 0.6 and Low
                                        ' retained, a point i at (0,0,10.4) and a point j at
                                        ' (0.05,0,10.0) give dDifZ 0.4 and a distance of 0.05, so
                                        ' i is marked. When j's turn comes its dDifZ is -0.4, so j
                                        ' is kept. Points of equal Z never mark each other.
                                        If Math.Sqrt(dDifY * dDifY + dDifX * dDifX) <= dTolHor Then
                                            If iSorDir = -1 And dDifZ > 0 Then
                                                'Mark High Point for Delete
                                                aDelPts.Add(aSurPts(i))
                                            ElseIf iSorDir = 1 And dDifZ < 0 Then
                                                'Mark Low Point for Delete
                                                aDelPts.Add(aSurPts(i))
                                            End If
                                        End If
                                    End If
                                End If
                            Next

                            iPerCur = i / iEndInc * 100
                            If iPerCur <> iPerOld Then
                                ProgressBump(ActEdt())
                                iPerOld = iPerCur
                                DoEvents()
                            End If
                        End If
                    Next

                    ProgressStop(ActEdt())

                    'Points To Delete
                    If aDelPts.Count > 0 Then
                        'Delete Points
                        EchoString(ActEdt(), "DS> Deleting (" & aDelPts.Count & ") Points ... ", False) : DoEvents()

                        ' This sort must agree with Compare3dByXY for the binary search to find
                        ' the marked locations. Unlike the Contour branch, this search runs
                        ' without a progress bar.
                        aDelPts.Sort(AddressOf Point3dByXY)

                        Dim oVerDel As New List(Of TinSurfaceVertex)
                        For Each oVertex As TinSurfaceVertex In oTinSur.Vertices
                            If aDelPts.BinarySearch(oVertex.Location, New Compare3dByXY) > -1 Then oVerDel.Add(oVertex)
                        Next

                        oTinSur.DeleteVertices(oVerDel)
                        oTinSur.Rebuild()
                        If oTinSur.HasSnapshot Then oTinSur.RebuildSnapshot()

                        EchoString(ActEdt(), "DS> Deleting (" & aDelPts.Count & ") Points, Done.", True)
                        DoEvents()
                    Else
                        EchoString(ActEdt(), "DS> No Qualifying Points Found !!!", True) : DoEvents()
                    End If

                    EchoString(ActEdt(), "DS> Committing Transaction ... ", False) : DoEvents()
                    oTx.Commit() : EchoString(ActEdt(), "DS> Committing Transaction ... " & Now.Subtract(dStartTime).TotalSeconds.ToString("0.000 Seconds"), True)
                    DoEvents()
                End Using

                ' The retain choice and both tolerances are saved only after the transaction has
                ' committed, so a cancelled run leaves the previous defaults in place.
                RegPutValue("C3DTools", sCmd, "RetPnt", prsRet.StringResult)
                RegPutValue("C3DTools", sCmd, "HorDis", pdrHT.Value)
                RegPutValue("C3DTools", sCmd, "VerDis", pdrVT.Value)

                ActEdt.Regen()
        End Select
    End Sub

End Module
