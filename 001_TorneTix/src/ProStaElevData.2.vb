Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

''' <summary>Binds the names this form calls that stand in several helper modules (BC30562).</summary>
Partial Public Class ProStaElevData

    Private Shared Function GetData(CrvObj As Curve) As List(Of Vertex3d)
        Return SupExtFigures.GetData(CrvObj)
    End Function

    Private Shared Function Clockwise(ArcObj As CircularArc3d) As Boolean
        Return SupExtCircularArc.Clockwise(ArcObj)
    End Function

End Class
