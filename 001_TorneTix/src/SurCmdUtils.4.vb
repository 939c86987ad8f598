Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

''' <summary>Binds the entity points helper, whose name also stands in SupExtCurve and ComPipes (BC30562).</summary>
Partial Public Module SurCmdUtils

    Private Function Points(EntObj As Entity, SegLen As Double) As List(Of Point3d)
        Return SupExtEntity.Points(EntObj, SegLen)
    End Function

End Module
