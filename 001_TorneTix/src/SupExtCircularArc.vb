Imports Autodesk.AutoCAD.Geometry

Public Module SupExtCircularArc
    ''' <summary>The length of the arc in plan (its sweep over the plan chord).</summary>
    Public Function ArcLength2D(ByVal ArcObj As CircularArc3d) As Double
        Dim SwpAng As Double = Math.Abs(ArcObj.EndAngle - ArcObj.StartAngle)
        Dim ChdLen As Double = New Point2d(ArcObj.StartPoint.X, ArcObj.StartPoint.Y).GetDistanceTo(New Point2d(ArcObj.EndPoint.X, ArcObj.EndPoint.Y))
        If SwpAng = 0 Then Return ChdLen
        Return SwpAng * ChdLen / (2 * Math.Sin(SwpAng / 2))
    End Function

    ''' <summary>True when the arc turns clockwise seen from above.</summary>
    Public Function Clockwise(ByVal ArcObj As CircularArc3d) As Boolean
        Return ArcObj.Normal.Z < 0
    End Function
End Module
