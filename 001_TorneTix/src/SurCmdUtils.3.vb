Imports Autodesk.AutoCAD.DatabaseServices

''' <summary>Binds the names this module calls that stand in several helper modules (BC30562).</summary>
Partial Public Module SurCmdUtils

    Private Sub CheckAdd(OidLst As List(Of ObjectId), Oid As ObjectId)
        If Not OidLst.Contains(Oid) Then OidLst.Add(Oid)
    End Sub

    Private Function Average(ValLst As List(Of Double)) As Double
        Return SupGenDouble.Average(ValLst)
    End Function

End Module
