' Derives polyline data from an AutoCAD arc: the bulge for its sweep, its winding direction, the
' point halfway through its parameter range, and an equivalent two-vertex polyline built from the
' bulge and the end points.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Public Module SupExtArc

    Public Function Bulge(ArcObj As Arc) As Double
        ' Bulge is the tangent of a quarter of the included angle; a half circle (TotalAngle = π)
        ' gives tan(π/4) = 1.
        Bulge = Math.Tan(ArcObj.TotalAngle / 4)
    End Function

    Public Function Clockwise(ArcObj As Arc) As Boolean
        Dim PtsArr As Point3d() = {ArcObj.StartPoint, ArcObj.EndPoint, ArcObj.Center}
        Dim PtsLst As New List(Of Point3d)(PtsArr)
        Clockwise = SupExtPoint3d.Clockwise(PtsLst)
    End Function

    Public Function MidPoint(ArcObj As Arc) As Point3d
        MidPoint = ArcObj.GetPointAtParameter(0.5 * (ArcObj.StartParam + ArcObj.EndParam))
    End Function

    Public Function ToPolyline(ArcObj As Arc) As Polyline
        ToPolyline = New Polyline
        ToPolyline.SetPropertiesFrom(ArcObj)
        Dim BlgVal As Double = Bulge(ArcObj)
        ' The bulge goes on the start vertex because it describes the segment leaving that vertex;
        ' the closing vertex gets 0.
        ToPolyline.AddVertexAt(0, To2D(ArcObj.StartPoint), BlgVal, 0, 0)
        ToPolyline.AddVertexAt(1, To2D(ArcObj.EndPoint), 0, 0, 0)
    End Function

End Module
