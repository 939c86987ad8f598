Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.DatabaseServices

Partial Public Module Surfaces

    ''' <summary>A new TIN surface of that name and the basic style, triangulated from the points (in the open transaction).</summary>
    Public Function QuickMakeTin(ByVal PntLst As List(Of Point3d), ByVal SurNam As String) As ObjectId
        Dim CivDoc As CivilDocument = CivilApplication.ActiveDocument
        Dim StyNam As String = SurfaceStyleBasic(CivDoc)
        Dim SurOid As ObjectId = TinSurface.Create(SurNam, If(StyNam Is Nothing, ObjectId.Null, CivDoc.Styles.SurfaceStyles(StyNam)))
        Dim TinSur As TinSurface = SurOid.GetObject(OpenMode.ForWrite)
        TinSur.AddVertices(New Point3dCollection(PntLst.ToArray))
        Return SurOid
    End Function

End Module
