Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.Civil.DatabaseServices

''' <summary>
''' Vertex data (point and bulge) of figures: lines, arcs, polylines, 3D polylines, feature lines and other curves.
''' </summary>
Public Module SupExtFigures

    ''' <summary>Vertices of the figure in order; the bulge is that of the segment starting at the vertex.</summary>
    Public Function GetData(ByVal EntObj As Autodesk.AutoCAD.DatabaseServices.Entity) As List(Of Vertex3d)
        Dim VtxLst As New List(Of Vertex3d)
        If TypeOf EntObj Is Polyline Then
            Dim PlnObj As Polyline = CType(EntObj, Polyline)
            For i As Integer = 0 To PlnObj.NumberOfVertices - 1
                VtxLst.Add(New Vertex3d With {.Point = PlnObj.GetPoint3dAt(i), .Bulge = PlnObj.GetBulgeAt(i)})
            Next
        ElseIf TypeOf EntObj Is FeatureLine Then
            For Each PntObj As Point3d In CType(EntObj, FeatureLine).GetPoints(Autodesk.Civil.FeatureLinePointType.AllPoints)
                VtxLst.Add(New Vertex3d With {.Point = PntObj})
            Next
        ElseIf TypeOf EntObj Is Arc Then
            Dim ArcObj As Arc = CType(EntObj, Arc)
            VtxLst.Add(New Vertex3d With {.Point = ArcObj.StartPoint, .Bulge = Math.Tan(ArcObj.TotalAngle / 4.0)})
            VtxLst.Add(New Vertex3d With {.Point = ArcObj.EndPoint})
        ElseIf TypeOf EntObj Is Curve Then
            Dim CrvObj As Curve = CType(EntObj, Curve)
            If TypeOf EntObj Is Line Then
                VtxLst.Add(New Vertex3d With {.Point = CrvObj.StartPoint})
                VtxLst.Add(New Vertex3d With {.Point = CrvObj.EndPoint})
            Else
                For i As Integer = CInt(CrvObj.StartParam) To CInt(Math.Floor(CrvObj.EndParam))
                    VtxLst.Add(New Vertex3d With {.Point = CrvObj.GetPointAtParameter(i)})
                Next
            End If
        End If
        Return VtxLst
    End Function

    ''' <summary>Writes the vertices back to a polyline or feature line (opened for write if needed).</summary>
    Public Sub SetData(ByVal EntObj As Autodesk.AutoCAD.DatabaseServices.Entity, ByVal VtxLst As List(Of Vertex3d))
        If Not EntObj.IsWriteEnabled Then EntObj.UpgradeOpen()
        If TypeOf EntObj Is Polyline Then
            Dim PlnObj As Polyline = CType(EntObj, Polyline)
            For i As Integer = PlnObj.NumberOfVertices - 1 To 0 Step -1
                PlnObj.RemoveVertexAt(i)
            Next
            For i As Integer = 0 To VtxLst.Count - 1
                PlnObj.AddVertexAt(i, New Point2d(VtxLst(i).Point.X, VtxLst(i).Point.Y), VtxLst(i).Bulge, 0, 0)
            Next
        ElseIf TypeOf EntObj Is FeatureLine Then
            CType(EntObj, FeatureLine).SetPoints(New Point3dCollection(VtxLst.Select(Function(v) v.Point).ToArray))
        End If
    End Sub

End Module
