Imports Autodesk.AutoCAD.Geometry

Partial Public Class GenCurve
    ''' <summary>Clockwise stands in several modules: the unqualified calls of this class mean the point list one.</summary>
    Private Shared Function Clockwise(ByVal PntLst As List(Of Point3d)) As Boolean
        Return SupExtPoint3d.Clockwise(PntLst)
    End Function
End Class
