Imports System.Runtime.CompilerServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

''' <summary>Binds the names this module calls that stand in several helper modules (BC30562).</summary>
Partial Public Module SurCmdUtils

    ''' <summary>
    ''' Adds Oid only when the list does not already hold it, so repeated calls leave one entry per
    ''' id; the Contains check scans the whole list each time.
    ''' </summary>
    Private Sub CheckAdd(OidLst As List(Of ObjectId), Oid As ObjectId)
        If Not OidLst.Contains(Oid) Then OidLst.Add(Oid)
    End Sub

    Private Function Average(ValLst As List(Of Double)) As Double
        Return SupGenDouble.Average(ValLst)
    End Function

    ''' <summary>
    ''' Passes the entity and SegLen straight to SupExtEntity.Points and returns that list
    ''' unchanged.
    ''' </summary>
    Private Function Points(EntObj As Entity, SegLen As Double) As List(Of Point3d)
        Return SupExtEntity.Points(EntObj, SegLen)
    End Function

    ''' <summary>
    ''' Callers that pass no FuzAmt get 0.00000001, which is handed on with both values to
    ''' SupGenDouble.FuzzEqual.
    ''' </summary>
    <Extension()>
    Private Function FuzzEqual(PriVal As Double, SecVal As Double, Optional FuzAmt As Double = 0.00000001) As Boolean
        Return SupGenDouble.FuzzEqual(PriVal, SecVal, FuzAmt)
    End Function

    <Extension()>
    Private Function ToRadians(OrgVal As Double) As Double
        Return SupGenDouble.ToRadians(OrgVal)
    End Function

    <Extension()>
    Private Function StripDouble(OrgStr As String) As String
        Return SupExtStrings.StripDouble(OrgStr)
    End Function

End Module
