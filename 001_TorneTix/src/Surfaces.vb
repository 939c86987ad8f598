Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.DatabaseServices

''' <summary>Civil surfaces of the active drawing: picking, lookup by name, points, triangles and styles.</summary>
Public Module Surfaces

    ''' <summary>A picked surface: its id, description and type ("TIN" or "GRD").</summary>
    Public Structure SurfaceInfo
        Public ValRes As Boolean
        Public SurDes As String
        Public ObjOid As ObjectId
        Public SurTyp As String
    End Structure

    ''' <summary>Prompts for a TIN or grid surface.</summary>
    Public Function EditorSelect() As SurfaceInfo
        Dim SurInf As New SurfaceInfo With {.SurDes = "", .SurTyp = ""}
        Dim EntOpt As New PromptEntityOptions(vbLf & "DS> Select Surface: ")
        EntOpt.SetRejectMessage(vbLf & "DS> Selection Error !")
        EntOpt.AddAllowedClass(GetType(TinSurface), True)
        EntOpt.AddAllowedClass(GetType(GridSurface), True)
        Dim EntRes As PromptEntityResult = ActEdt.GetEntity(EntOpt)
        If EntRes.Status = PromptStatus.OK Then
            Using LocTrx As Transaction = ActDbs.TransactionManager.StartTransaction
                Dim CivSur As Surface = LocTrx.GetObject(EntRes.ObjectId, OpenMode.ForRead)
                SurInf.ObjOid = EntRes.ObjectId
                SurInf.SurDes = CivSur.Description
                SurInf.SurTyp = If(TypeOf CivSur Is GridSurface, "GRD", "TIN")
                SurInf.ValRes = True
                LocTrx.Commit()
            End Using
        End If
        Return SurInf
    End Function

    ''' <summary>Surface names to ids, sorted by name.</summary>
    Public Function GetNameDict() As SortedDictionary(Of String, ObjectId)
        Dim NamDic As New SortedDictionary(Of String, ObjectId)(StringComparer.OrdinalIgnoreCase)
        Using LocTrx As Transaction = ActDbs.TransactionManager.StartTransaction
            For Each SurOid As ObjectId In CivilApplication.ActiveDocument.GetSurfaceIds
                Dim CivSur As Surface = LocTrx.GetObject(SurOid, OpenMode.ForRead)
                NamDic(CivSur.Name) = SurOid
            Next
            LocTrx.Commit()
        End Using
        Return NamDic
    End Function

    ''' <summary>The id of the surface with that name (Null when none).</summary>
    Public Function GetObjectId(SurNam As String) As ObjectId
        Dim NamDic As SortedDictionary(Of String, ObjectId) = GetNameDict()
        Return If(NamDic.ContainsKey(SurNam), NamDic(SurNam), ObjectId.Null)
    End Function

    ''' <summary>The vertices of the named surface that lie inside the extents.</summary>
    Public Function GetPoints(SurNam As String, BndExt As Extents3d) As List(Of Point3d)
        Dim PntLst As New List(Of Point3d)
        Dim SurOid As ObjectId = GetObjectId(SurNam)
        If SurOid.IsNull Then Return PntLst
        Dim CivSur As TinSurface = SurOid.GetObject(OpenMode.ForRead)
        For Each TinVtx As TinSurfaceVertex In CivSur.Vertices
            Dim Pnt As Point3d = TinVtx.Location
            If Pnt.X >= BndExt.MinPoint.X AndAlso Pnt.X <= BndExt.MaxPoint.X AndAlso Pnt.Y >= BndExt.MinPoint.Y AndAlso Pnt.Y <= BndExt.MaxPoint.Y Then PntLst.Add(Pnt)
        Next
        Return PntLst
    End Function

    ''' <summary>The triangles of a TIN surface.</summary>
    Public Function GetTrianglesBasic(TinSur As TinSurface) As List(Of Triangle)
        Dim TriLst As New List(Of Triangle)
        For Each TinTri As TinSurfaceTriangle In TinSur.Triangles
            TriLst.Add(New Triangle(TinTri.Vertex1.Location, TinTri.Vertex2.Location, TinTri.Vertex3.Location))
        Next
        Return TriLst
    End Function

    ''' <summary>Surface style names to ids.</summary>
    Public Function SurfaceStyleDictionary(CivDoc As CivilDocument) As Dictionary(Of String, ObjectId)
        Dim StyDic As New Dictionary(Of String, ObjectId)
        For Each StyOid As ObjectId In CivDoc.Styles.SurfaceStyles
            Dim SurSty As Styles.SurfaceStyle = StyOid.GetObject(OpenMode.ForRead)
            StyDic(SurSty.Name) = StyOid
        Next
        Return StyDic
    End Function

    ''' <summary>The plain style for working surfaces: "Border Only" when the drawing has it, else its first style.</summary>
    Public Function SurfaceStyleBasic(CivDoc As CivilDocument) As String
        If CivDoc.Styles.SurfaceStyles.Contains("Border Only") Then Return "Border Only"
        Return SurfaceStyleDictionary(CivDoc).Keys.FirstOrDefault
    End Function

End Module
