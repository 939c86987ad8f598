' Turns the boundary loops of an AutoCAD Hatch into lightweight Polylines, and also reduces a
' patterned hatch to plain line segments by exploding it. CreateBoundaries adds the polylines to
' the hatch's owner block inside the caller's open transaction, while ToPolylines returns them in
' memory, each tagged as outer or inner. Both builders work the same way. Loops flagged as
' polyline loops copy their bulge vertices directly, and edge loops are rebuilt from their line
' and circular-arc curves, with BulgeFromAngles turning each arc's angles into a bulge.
' ToPolylines then sorts its result with StringPolyline so outer loops come first.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports System.Collections.Generic

Public Module SupExtHatch

    ''' <summary>
    ''' Creates a collection of the Boundary polylines of a Hatch Object
    ''' </summary>
    ''' <param name="HatObj">The Hatch Object</param>
    ''' <returns>A collection of the Polylines</returns>
    Public Function CreateBoundaries(ByVal HatObj As Hatch) As System.Collections.Generic.List(Of ObjectId)
        Dim RetLst As New System.Collections.Generic.List(Of ObjectId)

        Dim DwgDbs As Database
        DwgDbs = HatObj.Database

        Dim ActTrn As Transaction
        ' Relies on a transaction the caller has already started; nothing here starts or commits
        ' one, so the new polylines persist only if that outer transaction commits.
        ActTrn = DwgDbs.TransactionManager.TopTransaction

        Dim OwnBlk As BlockTableRecord
        ' Opening the hatch's owner for write puts each boundary in the same space or block as the
        ' hatch itself.
        OwnBlk = ActTrn.GetObject(HatObj.BlockId, OpenMode.ForWrite)

        Dim NumLoo As Integer, LooIdx As Integer
        NumLoo = HatObj.NumberOfLoops

        For LooIdx = 0 To NumLoo - 1
            Dim CurLoo As HatchLoop
            CurLoo = HatObj.GetLoopAt(LooIdx)

            Dim LooKnd As HatchLoopTypes
            LooKnd = HatObj.LoopTypeAt(LooIdx)

            ' Loop types are bit flags, so the Polyline bit is tested by masking rather than by
            ' comparing the whole value.
            If (HatObj.LoopTypeAt(LooIdx) And HatchLoopTypes.Polyline) = HatchLoopTypes.Polyline Then
                Dim VerCol As BulgeVertexCollection
                VerCol = CurLoo.Polyline

                Dim VerCnt As Integer
                VerCnt = VerCol.Count

                Using Bndry As Polyline = New Polyline(VerCnt)
                    Dim VerIdx As Integer
                    For VerIdx = 0 To VerCol.Count - 1
                        Dim CurVer As BulgeVertex
                        CurVer = VerCol(VerIdx)
                        ' Polyline loops are copied vertex by vertex with their bulges and zero
                        ' widths. Unlike the curve branch, no properties are copied from the hatch
                        ' and Closed is left unset.
                        Bndry.AddVertexAt(VerIdx, CurVer.Vertex, CurVer.Bulge, 0, 0)
                    Next
                    ' The entity must be appended to the block before it is registered with the
                    ' transaction, and only after appending does it carry the ObjectId collected
                    ' below.
                    OwnBlk.AppendEntity(Bndry)
                    ActTrn.AddNewlyCreatedDBObject(Bndry, True)

                    RetLst.Add(Bndry.ObjectId)
                End Using
            Else
                Dim CurBlg As Double = 0.0
                Dim LooCrvs As Curve2dCollection = CurLoo.Curves

                If Not LooCrvs Is Nothing Then
                    Using Hatply As Polyline = New Polyline
                        ' Copies the hatch's common entity properties, such as layer and color,
                        ' onto the new boundary.
                        Hatply.SetPropertiesFrom(HatObj)

                        Dim LooCrv As Curve2d

                        ' Only LineSegment2d and CircularArc2d edges are handled; any other curve
                        ' type in the loop contributes no vertex.
                        For Each LooCrv In LooCrvs
                            If TypeOf LooCrv Is LineSegment2d Then
                                Dim SegCrv As LineSegment2d = LooCrv
                                ' Only the first edge adds its start point, and every later edge
                                ' adds just its end point, so the edges are taken to run end to
                                ' start in order.
                                If Hatply.NumberOfVertices = 0 Then
                                    Hatply.AddVertexAt(Hatply.NumberOfVertices, SegCrv.StartPoint, 0, 0, 0)
                                End If
                                Hatply.AddVertexAt(Hatply.NumberOfVertices, SegCrv.EndPoint, 0, 0, 0)

                            ElseIf TypeOf LooCrv Is CircularArc2d Then
                                Dim CirCrv As CircularArc2d = LooCrv
                                If Hatply.NumberOfVertices = 0 Then
                                    Hatply.AddVertexAt(Hatply.NumberOfVertices, CirCrv.StartPoint, BulgeFromAngles(CirCrv.StartAngle, CirCrv.EndAngle, CirCrv.IsClockWise), 0, 0)
                                End If
                                CurBlg = BulgeFromAngles(CirCrv.StartAngle, CirCrv.EndAngle, CirCrv.IsClockWise)
                                ' A bulge belongs to the vertex where its segment starts, which is
                                ' the current last vertex, so it is set before the arc's end point
                                ' is appended.
                                Hatply.SetBulgeAt(Hatply.NumberOfVertices - 1, CurBlg)
                                Hatply.AddVertexAt(Hatply.NumberOfVertices, CirCrv.EndPoint, 0, 0, 0)
                            End If
                        Next

                        ' If the chain ends on its start point, the duplicate is dropped and the
                        ' polyline is closed. For a square A,B,C,D,A the vertices become A,B,C,D
                        ' with Closed set, and any bulge stored on D still shapes the implied
                        ' D-to-A edge.
                        If Hatply.NumberOfVertices > 1 AndAlso Hatply.GetPoint2dAt(Hatply.NumberOfVertices - 1) = Hatply.GetPoint2dAt(0) Then
                            Hatply.RemoveVertexAt(Hatply.NumberOfVertices - 1)
                            Hatply.Closed = True
                        End If

                        OwnBlk.AppendEntity(Hatply)
                        ActTrn.AddNewlyCreatedDBObject(Hatply, True)

                        RetLst.Add(Hatply.ObjectId)
                    End Using
                End If

            End If

        Next

        Return RetLst
    End Function

    ''' <summary>
    ''' Returns a list of the Hatch Polylines and types(O=Outer/I=Inner)
    ''' </summary>
    ''' <param name="HatObj">The Hatch</param>
    Public Function ToPolylines(ByVal HatObj As Hatch) As System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of String, Polyline))
        ' Unlike CreateBoundaries, this needs no transaction: the polylines are never added to a
        ' database and are left undisposed for the caller.
        Dim RetLst As New System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of String, Polyline))

        Dim NumLoo As Integer
        NumLoo = HatObj.NumberOfLoops

        For LooIdx As Integer = 0 To NumLoo - 1
            Dim LooKnd As HatchLoopTypes
            LooKnd = HatObj.LoopTypeAt(LooIdx)

            Dim CurLoo As HatchLoop
            CurLoo = HatObj.GetLoopAt(LooIdx)

            If (HatObj.LoopTypeAt(LooIdx) And HatchLoopTypes.Polyline) = HatchLoopTypes.Polyline Then
                Dim VerCol As BulgeVertexCollection
                VerCol = CurLoo.Polyline

                Dim VerCnt As Integer
                VerCnt = VerCol.Count

                Dim HatPly As New Polyline(VerCnt)

                For VerIdx As Integer = 0 To VerCol.Count - 1
                    Dim CurVer As BulgeVertex
                    CurVer = VerCol(VerIdx)
                    HatPly.AddVertexAt(VerIdx, CurVer.Vertex, CurVer.Bulge, 0, 0)
                Next

                Dim CurTyp As String = IIf(CurLoo.LoopType.ToString.Contains("External"), "O", "I")
                RetLst.Add(New KeyValuePair(Of String, Polyline)(CurTyp, HatPly))

            Else
                Dim CurBlg As Double = 0.0
                Dim LooCrvs As Curve2dCollection = CurLoo.Curves

                If Not LooCrvs Is Nothing Then
                    ' Built the same way as in CreateBoundaries, including the property copy from
                    ' the hatch and the closing rule, but kept outside any database.
                    Dim HatPly As New Polyline
                    HatPly.SetPropertiesFrom(HatObj)

                    For Each LooCrv As Curve2d In LooCrvs
                        If TypeOf LooCrv Is LineSegment2d Then
                            Dim SegCrv As LineSegment2d = LooCrv
                            If HatPly.NumberOfVertices = 0 Then
                                HatPly.AddVertexAt(HatPly.NumberOfVertices, SegCrv.StartPoint, 0, 0, 0)
                            End If
                            HatPly.AddVertexAt(HatPly.NumberOfVertices, SegCrv.EndPoint, 0, 0, 0)

                        ElseIf TypeOf LooCrv Is CircularArc2d Then
                            Dim CirCrv As CircularArc2d = LooCrv
                            If HatPly.NumberOfVertices = 0 Then
                                HatPly.AddVertexAt(HatPly.NumberOfVertices, CirCrv.StartPoint, BulgeFromAngles(CirCrv.StartAngle, CirCrv.EndAngle, CirCrv.IsClockWise), 0, 0)
                            End If
                            CurBlg = BulgeFromAngles(CirCrv.StartAngle, CirCrv.EndAngle, CirCrv.IsClockWise)
                            HatPly.SetBulgeAt(HatPly.NumberOfVertices - 1, CurBlg)
                            HatPly.AddVertexAt(HatPly.NumberOfVertices, CirCrv.EndPoint, 0, 0, 0)
                        End If
                    Next

                    If HatPly.NumberOfVertices > 1 AndAlso HatPly.GetPoint2dAt(HatPly.NumberOfVertices - 1) = HatPly.GetPoint2dAt(0) Then
                        HatPly.RemoveVertexAt(HatPly.NumberOfVertices - 1)
                        HatPly.Closed = True
                    End If

                    Dim CurTyp As String = IIf(CurLoo.LoopType.ToString.Contains("External"), "O", "I")
                    RetLst.Add(New KeyValuePair(Of String, Polyline)(CurTyp, HatPly))
                End If
            End If
        Next

        'to sort the outers before the inners in the list
        RetLst.Sort(AddressOf StringPolyline)

        Return RetLst
    End Function

    ''' <summary>
    ''' It returns a list of segments from exploding the Hatch
    ''' </summary>
    ''' <param name="HatObj">The Hatch Object</param>
    ''' <returns>The list of segments</returns>
    Public Function ToSegments(ByVal HatObj As Hatch) As System.Collections.Generic.List(Of Segment)
        Dim RetLst As New System.Collections.Generic.List(Of Segment)

        ' Solid fills are skipped by pattern name, case-insensitively, so a solid hatch returns an
        ' empty list.
        If HatObj.PatternName.ToUpper.Contains("SOLID") = False Then
            Dim ResTmp As New DBObjectCollection
            ' Explode fills the collection with new in-memory objects that are not in any
            ' database.
            HatObj.Explode(ResTmp)

            If ResTmp.Count > 0 Then
                For Each TmpObj As DBObject In ResTmp
                    If TypeOf TmpObj Is Line Then
                        ' Only Line objects become segments, built from their 3D start and end
                        ' points. Each exploded object is disposed whether kept or not, so nothing
                        ' from the explosion outlives this call.
                        Using LinCur As Line = CType(TmpObj, Line)
                            RetLst.Add(New Segment(LinCur.StartPoint, LinCur.EndPoint))
                        End Using
                    Else
                        TmpObj.Dispose()
                    End If
                Next
            End If
        End If

        Return RetLst
    End Function

    ''' <summary>
    ''' Converts an arc's start and end angles in radians into a polyline bulge: the tangent of a
    ''' quarter of the swept angle, negated for clockwise arcs.
    ''' </summary>
    Private Function BulgeFromAngles(ByVal StartAngle As Double, ByVal EndAngle As Double, ByVal ClkWis As Boolean) As Double
        Dim RetAux As Double = 0.0
        Dim CurAng As Double

        If StartAngle > EndAngle Then
            ' 8 * Atan(1) is 2π. When the arc crosses the zero angle, shifting the start down one
            ' full turn keeps the sweep positive: start 3π/2 and end π/2 give a start of −π/2 and
            ' a sweep of π.
            CurAng = StartAngle - (8 * Math.Atan(1))
        Else
            CurAng = StartAngle
        End If
        ' For that sweep of π the bulge is tan(π/4) = 1, a semicircle; a quarter arc from 0 to π/2
        ' gives tan(π/8) ≈ 0.414.
        RetAux = Math.Tan((EndAngle - CurAng) / 4)
        If ClkWis Then RetAux = -RetAux

        Return RetAux
    End Function

    Public Function StringPolyline(ByVal PntOne As System.Collections.Generic.KeyValuePair(Of String, Polyline), _
            ByVal PntTwo As System.Collections.Generic.KeyValuePair(Of String, Polyline)) As Integer

        If PntOne.Key = PntTwo.Key Then
            Return 0
        ElseIf PntOne.Key < PntTwo.Key Then
            ' Returning 1 when the first key is smaller ranks it after the second, reversing the
            ' usual ascending order. List.Sort is not stable, so loops sharing a key may not keep
            ' their loop order.
            Return 1
        ElseIf PntOne.Key > PntTwo.Key Then
            Return -1
        End If

        Return 1
    End Function
End Module
