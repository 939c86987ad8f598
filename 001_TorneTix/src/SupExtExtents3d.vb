Imports System.Runtime.CompilerServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Public Module SupExtExtents3d
    ''' <summary>Sets the extents to a box that holds everything (no limit set yet).</summary>
    Public Sub Initialize(ByRef ExtVal As Extents3d)
        ' MinPoint is set to -Double.MaxValue on every axis and MaxPoint to +Double.MaxValue, so
        ' IsValid returns True for this box. Encloses is True for any finite point, and the
        ' SetMin/SetMax subs can then narrow one side at a time.
        ExtVal = New Extents3d(New Point3d(-Double.MaxValue, -Double.MaxValue, -Double.MaxValue), New Point3d(Double.MaxValue, Double.MaxValue, Double.MaxValue))
    End Sub

    ''' <summary>False for empty (inverted) extents.</summary>
    Public Function IsValid(ByVal ExtVal As Extents3d) As Boolean
        ' Each axis must have min <= max. A box whose two corners are equal, a single point, still
        ' counts as valid, while min (0,0,0) with max (-1,5,5) gives False.
        Return ExtVal.MinPoint.X <= ExtVal.MaxPoint.X And ExtVal.MinPoint.Y <= ExtVal.MaxPoint.Y And ExtVal.MinPoint.Z <= ExtVal.MaxPoint.Z
    End Function

    Public Function Width(ByVal ExtVal As Extents3d) As Double
        ' The result is not clamped, so an inverted box gives a negative width. On the Initialize
        ' box, MaxValue minus -MaxValue overflows to positive infinity.
        Return ExtVal.MaxPoint.X - ExtVal.MinPoint.X
    End Function

    Public Function Height(ByVal ExtVal As Extents3d) As Double
        Return ExtVal.MaxPoint.Y - ExtVal.MinPoint.Y
    End Function

    Public Function Depth(ByVal ExtVal As Extents3d) As Double
        Return ExtVal.MaxPoint.Z - ExtVal.MinPoint.Z
    End Function

    ''' <summary>Width over height.</summary>
    Public Function Aspect(ByVal ExtVal As Extents3d) As Double
        ' Double division raises no error here. A box 10 wide and 4 high gives 2.5, a zero height
        ' gives infinity, and a single point gives NaN.
        Return Width(ExtVal) / Height(ExtVal)
    End Function

    ''' <summary>Whether two boxes share any part (edges included); PlnOnl True ignores elevation.</summary>
    Public Function Overlaps(ByVal ExtOne As Extents3d, ByVal ExtTwo As Extents3d, ByVal PlnOnl As Boolean) As Boolean
        ' Two ranges meet when each one's min is at most the other's max, so boxes that only
        ' touch, one's max X equal to the other's min X, count. When PlnOnl is True, OrElse skips
        ' the Z test.
        Return ExtOne.MinPoint.X <= ExtTwo.MaxPoint.X And ExtTwo.MinPoint.X <= ExtOne.MaxPoint.X And
            ExtOne.MinPoint.Y <= ExtTwo.MaxPoint.Y And ExtTwo.MinPoint.Y <= ExtOne.MaxPoint.Y And
            (PlnOnl OrElse (ExtOne.MinPoint.Z <= ExtTwo.MaxPoint.Z And ExtTwo.MinPoint.Z <= ExtOne.MaxPoint.Z))
    End Function

    ''' <summary>Whether the point lies in the box (edges included); PlnOnl True ignores elevation.</summary>
    <Extension()>
    Public Function Encloses(ByVal ExtVal As Extents3d, ByVal PntVal As Point3d, ByVal PlnOnl As Boolean) As Boolean
        Return PntVal.X >= ExtVal.MinPoint.X And PntVal.X <= ExtVal.MaxPoint.X And PntVal.Y >= ExtVal.MinPoint.Y And PntVal.Y <= ExtVal.MaxPoint.Y And
            (PlnOnl OrElse (PntVal.Z >= ExtVal.MinPoint.Z And PntVal.Z <= ExtVal.MaxPoint.Z))
    End Function

    ''' <summary>Whether the box holds the other box whole.</summary>
    <Extension()>
    Public Function Encloses(ByVal ExtVal As Extents3d, ByVal ExtOth As Extents3d, ByVal PlnOnl As Boolean) As Boolean
        ' Both corners inside means the whole box is inside, because a box is convex. PlnOnl is
        ' passed on to both point tests.
        Return Encloses(ExtVal, ExtOth.MinPoint, PlnOnl) And Encloses(ExtVal, ExtOth.MaxPoint, PlnOnl)
    End Function

    ''' <summary>The box grown by the distance on every side.</summary>
    Public Function ExpandBy(ByVal ExtVal As Extents3d, ByVal DisVal As Double) As Extents3d
        ' A negative distance shrinks the box. A box 2 wide shrunk by 2 has its min X greater than
        ' its max X, so IsValid returns False.
        Return New Extents3d(New Point3d(ExtVal.MinPoint.X - DisVal, ExtVal.MinPoint.Y - DisVal, ExtVal.MinPoint.Z - DisVal),
                             New Point3d(ExtVal.MaxPoint.X + DisVal, ExtVal.MaxPoint.Y + DisVal, ExtVal.MaxPoint.Z + DisVal))
    End Function

    ''' <summary>The four plan corners, counter-clockwise from the lower left, at elevation 0.</summary>
    Public Function Points2D(ByVal ExtVal As Extents3d) As List(Of Point3d)
        Dim MinPnt As Point3d = ExtVal.MinPoint, MaxPnt As Point3d = ExtVal.MaxPoint
        ' Z is dropped, so a box at any elevation gives the same four corners.
        Return New List(Of Point3d) From {New Point3d(MinPnt.X, MinPnt.Y, 0), New Point3d(MaxPnt.X, MinPnt.Y, 0),
                                           New Point3d(MaxPnt.X, MaxPnt.Y, 0), New Point3d(MinPnt.X, MaxPnt.Y, 0)}
    End Function

    ''' <summary>
    ''' The box is rebuilt from one changed coordinate and the other corner as it was. ByRef is what
    ''' carries the new value back into the caller's variable.
    ''' </summary>
    Public Sub SetMinX(ByRef ExtVal As Extents3d, ByVal NewVal As Double)
        ExtVal = New Extents3d(New Point3d(NewVal, ExtVal.MinPoint.Y, ExtVal.MinPoint.Z), ExtVal.MaxPoint)
    End Sub

    Public Sub SetMinY(ByRef ExtVal As Extents3d, ByVal NewVal As Double)
        ExtVal = New Extents3d(New Point3d(ExtVal.MinPoint.X, NewVal, ExtVal.MinPoint.Z), ExtVal.MaxPoint)
    End Sub

    Public Sub SetMinZ(ByRef ExtVal As Extents3d, ByVal NewVal As Double)
        ExtVal = New Extents3d(New Point3d(ExtVal.MinPoint.X, ExtVal.MinPoint.Y, NewVal), ExtVal.MaxPoint)
    End Sub

    Public Sub SetMaxX(ByRef ExtVal As Extents3d, ByVal NewVal As Double)
        ExtVal = New Extents3d(ExtVal.MinPoint, New Point3d(NewVal, ExtVal.MaxPoint.Y, ExtVal.MaxPoint.Z))
    End Sub

    Public Sub SetMaxY(ByRef ExtVal As Extents3d, ByVal NewVal As Double)
        ExtVal = New Extents3d(ExtVal.MinPoint, New Point3d(ExtVal.MaxPoint.X, NewVal, ExtVal.MaxPoint.Z))
    End Sub

    Public Sub SetMaxZ(ByRef ExtVal As Extents3d, ByVal NewVal As Double)
        ExtVal = New Extents3d(ExtVal.MinPoint, New Point3d(ExtVal.MaxPoint.X, ExtVal.MaxPoint.Y, NewVal))
    End Sub
End Module
