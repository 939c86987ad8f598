Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

''' <summary>The one home of the helper names MakeInput calls unqualified.</summary>
Partial Module EpaSwmmCmdUtils

    ''' <summary>
    ''' Passes the entity and segment length unchanged to SupExtEntity.Points and returns its list
    ''' as is.
    ''' </summary>
    Private Function Points(ByVal EntObj As Entity, ByVal SegLen As Double) As List(Of Point3d)
        Return SupExtEntity.Points(EntObj, SegLen)
    End Function

    Private Function IsValid(ByVal ChkStr As String) As Boolean
        Return SupExtStrings.IsValid(ChkStr)
    End Function

    Private Function ToDouble(ByVal ChkStr As String) As Double
        Return SupExtStrings.ToDouble(ChkStr)
    End Function

End Module
