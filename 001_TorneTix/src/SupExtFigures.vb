Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Public Module SupExtFigures
    ''' <summary>
    ''' The vertices of a figure (any curve, a feature line or survey figure too), each with the bulge of the segment
    ''' that starts at it. A closed figure does not repeat its first vertex; the last vertex of an open one has bulge 0.
    ''' </summary>
    Public Function GetData(ByVal EntObj As Entity) As List(Of Vertex3d)
        Dim RetLst As New List(Of Vertex3d)
        Dim PrtCol As New DBObjectCollection
        EntObj.Explode(PrtCol)
        Dim CurPnt As Point3d = If(TypeOf EntObj Is Curve, CType(EntObj, Curve).StartPoint, Point3d.Origin)
        Dim EndPnt As Point3d
        For Each PrtObj As DBObject In PrtCol
            Dim BegPnt As Point3d, BlgVal As Double = 0
            If TypeOf PrtObj Is Arc Then
                Dim ArcObj As Arc = PrtObj
                BlgVal = Math.Tan(ArcObj.TotalAngle / 4)
                BegPnt = ArcObj.StartPoint : EndPnt = ArcObj.EndPoint
                ' An exploded arc always runs counter-clockwise: one that starts at the far end runs the other way.
                If ArcObj.EndPoint.DistanceTo(CurPnt) < ArcObj.StartPoint.DistanceTo(CurPnt) Then
                    BlgVal = -BlgVal : BegPnt = ArcObj.EndPoint : EndPnt = ArcObj.StartPoint
                End If
            ElseIf TypeOf PrtObj Is Curve Then
                BegPnt = CType(PrtObj, Curve).StartPoint : EndPnt = CType(PrtObj, Curve).EndPoint
            Else
                Continue For
            End If
            RetLst.Add(New Vertex3d With {.Point = BegPnt, .Bulge = BlgVal})
            CurPnt = EndPnt
            PrtObj.Dispose()
        Next
        If RetLst.Count > 0 AndAlso Not (TypeOf EntObj Is Curve AndAlso CType(EntObj, Curve).Closed) Then
            RetLst.Add(New Vertex3d With {.Point = CurPnt, .Bulge = 0})
        End If
        Return RetLst
    End Function

    ''' <summary>Writes the vertices back to the figure (opened for write here when it is open for read).</summary>
    Public Sub SetData(ByVal EntObj As Entity, ByVal VtxLst As List(Of Vertex3d))
        If Not EntObj.IsWriteEnabled Then EntObj.UpgradeOpen()
        If TypeOf EntObj Is Polyline Then
            Dim PlyObj As Polyline = EntObj
            For VtxIdx As Integer = PlyObj.NumberOfVertices - 1 To 0 Step -1
                PlyObj.RemoveVertexAt(VtxIdx)
            Next
            For VtxIdx As Integer = 0 To VtxLst.Count - 1
                PlyObj.AddVertexAt(VtxIdx, New Point2d(VtxLst(VtxIdx).Point.X, VtxLst(VtxIdx).Point.Y), VtxLst(VtxIdx).Bulge, 0, 0)
            Next
        ElseIf TypeOf EntObj Is Autodesk.Civil.DatabaseServices.FeatureLine Then
            ' A feature line keeps its points: those no longer listed are deleted (elevation points or PIs).
            Dim FeaObj As Autodesk.Civil.DatabaseServices.FeatureLine = EntObj
            Dim ElvCol As Point3dCollection = FeaObj.GetPoints(Autodesk.Civil.FeatureLinePointType.ElevationPoint)
            For Each PntObj As Point3d In FeaObj.GetPoints(Autodesk.Civil.FeatureLinePointType.AllPoints)
                If VtxLst.Exists(Function(v) v.Point.IsEqualTo(PntObj)) Then Continue For
                If ElvCol.Contains(PntObj) Then FeaObj.DeleteElevationPoint(PntObj) Else FeaObj.DeletePI(PntObj)
            Next
        ElseIf TypeOf EntObj Is Line AndAlso VtxLst.Count > 1 Then
            CType(EntObj, Line).StartPoint = VtxLst(0).Point
            CType(EntObj, Line).EndPoint = VtxLst(VtxLst.Count - 1).Point
        End If
    End Sub
End Module
