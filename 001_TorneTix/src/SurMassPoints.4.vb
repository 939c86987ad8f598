Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

''' <summary>Binds the names this form calls that stand in several helper modules (BC30562).</summary>
Partial Public Class SurMassPoints

    Private Shared Function Points(EntObj As Entity, SegLen As Double) As List(Of Point3d)
        Return SupExtEntity.Points(EntObj, SegLen)
    End Function

End Class
