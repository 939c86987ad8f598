Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Partial Public Module Surfaces

    ''' <summary>The points with the named surface's elevation at their XY (points off the surface are left out).</summary>
    Public Function Samples(SurNam As String, PntLst As List(Of Point3d)) As List(Of Point3d)
        Dim RetLst As New List(Of Point3d)
        Dim SurOid As ObjectId = GetObjectId(SurNam)
        If SurOid.IsNull Then Return RetLst
        Dim CivSur As Autodesk.Civil.DatabaseServices.Surface = SurOid.GetObject(OpenMode.ForRead)
        For Each PntObj As Point3d In PntLst
            Try
                RetLst.Add(New Point3d(PntObj.X, PntObj.Y, CivSur.FindElevationAtXY(PntObj.X, PntObj.Y)))
            Catch ex As System.Exception
            End Try
        Next
        Return RetLst
    End Function

End Module
