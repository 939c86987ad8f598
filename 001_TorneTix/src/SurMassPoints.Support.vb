Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

''' <summary>Binds the names this form calls that stand in several helper modules (BC30562).</summary>
Partial Public Class SurMassPoints

    Private Shared Function Points(EntObj As Entity, SegLen As Double) As List(Of Point3d)
        Return SupExtEntity.Points(EntObj, SegLen)
    End Function

    Private Shared Function ToDouble(TxtVal As String) As Double
        Return SupExtStrings.ToDouble(TxtVal)
    End Function

    Private Shared Sub SetDark(Ctl As Control)
        SupExtControls.SetDark(Ctl)
    End Sub

End Class
