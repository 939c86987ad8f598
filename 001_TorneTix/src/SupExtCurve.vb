Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

''' <summary>
''' Plan (2D) measures of curves.
''' </summary>
Public Module SupExtCurve

    ''' <summary>The middle point of each segment (vertex to vertex) along the curve.</summary>
    Public Function MidPoints(ByVal CrvObj As Curve) As List(Of Point3d)
        Dim PntLst As New List(Of Point3d)
        Dim VtxLst As List(Of Vertex3d) = SupExtFigures.GetData(CrvObj)
        For i As Integer = 0 To VtxLst.Count - 2
            PntLst.Add(CrvObj.GetPointAtDist((CrvObj.GetDistAtPoint(VtxLst(i).Point) + CrvObj.GetDistAtPoint(VtxLst(i + 1).Point)) / 2.0))
        Next
        Return PntLst
    End Function

    ''' <summary>A new polyline at elevation 0 through the curve's vertices and bulges (the caller disposes it).</summary>
    Public Function Flattened(ByVal CrvObj As Curve) As Curve
        Dim PlnObj As New Polyline
        Dim VtxLst As List(Of Vertex3d) = SupExtFigures.GetData(CrvObj)
        For i As Integer = 0 To VtxLst.Count - 1
            PlnObj.AddVertexAt(i, New Point2d(VtxLst(i).Point.X, VtxLst(i).Point.Y), VtxLst(i).Bulge, 0, 0)
        Next
        Return PlnObj
    End Function

    ''' <summary>Flattened copy of the curve with this id.</summary>
    Public Function Flattened(ByVal CrvOid As ObjectId) As Curve
        Return Flattened(CType(CrvOid.GetObject(OpenMode.ForRead), Curve))
    End Function

    ''' <summary>Plan length of the curve.</summary>
    Public Function Length2D(ByVal CrvObj As Curve) As Double
        Using FlaObj As Curve = Flattened(CrvObj)
            Return FlaObj.Length
        End Using
    End Function

End Module

''' <summary>
''' Plan measures of geometric arcs.
''' </summary>
Public Module SupExtCircularArc

    ''' <summary>Plan length of the arc (its chord and sweep taken in XY).</summary>
    Public Function ArcLength2D(ByVal ArcObj As CircularArc3d) As Double
        Dim ChdLen As Double = New Point2d(ArcObj.StartPoint.X, ArcObj.StartPoint.Y).GetDistanceTo(New Point2d(ArcObj.EndPoint.X, ArcObj.EndPoint.Y))
        Dim SwpAng As Double = ArcObj.EndAngle - ArcObj.StartAngle
        If SwpAng <= 0 OrElse ChdLen = 0 Then Return ChdLen
        Return SwpAng * ChdLen / (2.0 * Math.Sin(SwpAng / 2.0))
    End Function

End Module
