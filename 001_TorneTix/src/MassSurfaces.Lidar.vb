Imports Autodesk.AutoCAD.Geometry

' The members of the own TIN that the lidar building pads (SurLidarUtils.BuildingPads) call.
Namespace Mass

    Partial Public Class TinSurface

        ''' <summary>The triangles with a side of at least MinLen (the gaps over buildings in ground points).</summary>
        Public ReadOnly Property Triangles(ByVal MinLen As Double) As List(Of Triangle)
            Get
                Return _Triangles.Where(Function(TriPnt) TriPnt(0).DistanceTo(TriPnt(1)) >= MinLen OrElse TriPnt(1).DistanceTo(TriPnt(2)) >= MinLen OrElse TriPnt(2).DistanceTo(TriPnt(0)) >= MinLen).
                                 Select(Function(TriPnt) New Triangle(TriPnt(0), TriPnt(1), TriPnt(2))).ToList
            End Get
        End Property

    End Class

End Namespace

Partial Public Class Triangle
    Public ReadOnly Property PointA As Point3d
        Get
            Return P1
        End Get
    End Property
    Public ReadOnly Property PointB As Point3d
        Get
            Return P2
        End Get
    End Property
    Public ReadOnly Property PointC As Point3d
        Get
            Return P3
        End Get
    End Property
End Class
