Imports Autodesk.AutoCAD.DatabaseServices
Imports System.IO
Imports Autodesk.AutoCAD.Geometry
Imports NetTopologySuite.Geometries
Imports NetTopologySuite.Triangulate

' The own surfaces of the mass-points form and the database query. They live in TorneTix.Mass so that they do
' not capture Civil's TinSurface/GridSurface; the files that use them import them by alias.
Namespace Mass

    ''' <summary>A regular grid of elevations (NaN = no data) filled from triangles and written to grid files.</summary>
    Public Class GridSurface

        Public Property Name As String
        Public Property PrjCod As String = ""
        Public Property IsValid As Boolean
        Public ReadOnly Property CelSiz As Double
        Public ReadOnly Property Origin As Point3d
        Public ReadOnly Property Columns As Integer
        Public ReadOnly Property Rows As Integer
        ''' <summary>
        ''' Indexed (row, column): node (r, c) sits at Origin.X + c·CelSiz, Origin.Y + r·CelSiz, so
        ''' row 0 is the lowest Y; NaN marks a node with no elevation.
        ''' </summary>
        Public ReadOnly Property Elevations As Double(,)
        Public Property Extents As Extents3d

        ''' <summary>
        ''' Node counts are floor(span / cell) + 1. For example, a width of 10 with cell 3 gives 4
        ''' columns at 0, 3, 6 and 9, so the last node can fall short of MaxPoint; every node starts
        ''' as NaN.
        ''' </summary>
        Public Sub New(ByVal SurNam As String, ByVal GrdExt As Extents3d, ByVal CelVal As Double)
            Name = SurNam : CelSiz = CelVal : Origin = GrdExt.MinPoint
            Columns = CInt(Math.Floor((GrdExt.MaxPoint.X - GrdExt.MinPoint.X) / CelVal)) + 1
            Rows = CInt(Math.Floor((GrdExt.MaxPoint.Y - GrdExt.MinPoint.Y) / CelVal)) + 1
            ReDim _Elevations(Rows - 1, Columns - 1)
            For RowInd As Integer = 0 To Rows - 1
                For ColInd As Integer = 0 To Columns - 1
                    _Elevations(RowInd, ColInd) = Double.NaN
                Next
            Next
        End Sub

        ''' <summary>Sets the elevation of every node inside the triangle (planar interpolation).</summary>
        Public Sub ApplyTriangle(ByVal PntOne As Point3d, ByVal PntTwo As Point3d, ByVal PntThr As Point3d)
            ' Twice the signed area (a 2D cross product). Its sign follows the winding, and the
            ' weights below divide by it, so both windings give positive weights inside.
            Dim AreDbl As Double = (PntTwo.X - PntOne.X) * (PntThr.Y - PntOne.Y) - (PntThr.X - PntOne.X) * (PntTwo.Y - PntOne.Y)
            ' Degenerate (collinear) triangles are skipped, which also avoids a division by zero.
            If Math.Abs(AreDbl) < 0.000000000001 Then Return
            ' Ceiling on the minimum and floor on the maximum keep only nodes inside the
            ' triangle's box, clamped to the grid. For example, with a min X 4.2 past the origin
            ' and cell 2, ceil(2.1) = 3 gives the first node at 6.
            Dim ColMin = Math.Max(0, CInt(Math.Ceiling((Math.Min(PntOne.X, Math.Min(PntTwo.X, PntThr.X)) - Origin.X) / CelSiz)))
            Dim ColMax = Math.Min(Columns - 1, CInt(Math.Floor((Math.Max(PntOne.X, Math.Max(PntTwo.X, PntThr.X)) - Origin.X) / CelSiz)))
            Dim RowMin = Math.Max(0, CInt(Math.Ceiling((Math.Min(PntOne.Y, Math.Min(PntTwo.Y, PntThr.Y)) - Origin.Y) / CelSiz)))
            Dim RowMax = Math.Min(Rows - 1, CInt(Math.Floor((Math.Max(PntOne.Y, Math.Max(PntTwo.Y, PntThr.Y)) - Origin.Y) / CelSiz)))
            For RowInd As Integer = RowMin To RowMax
                For ColInd As Integer = ColMin To ColMax
                    Dim NodX As Double = Origin.X + ColInd * CelSiz, NodY As Double = Origin.Y + RowInd * CelSiz
                    ' Barycentric weights of the node relative to PntTwo and PntThr; WgtOne
                    ' follows from their sum being 1.
                    Dim WgtTwo As Double = ((NodX - PntOne.X) * (PntThr.Y - PntOne.Y) - (PntThr.X - PntOne.X) * (NodY - PntOne.Y)) / AreDbl
                    Dim WgtThr As Double = ((PntTwo.X - PntOne.X) * (NodY - PntOne.Y) - (NodX - PntOne.X) * (PntTwo.Y - PntOne.Y)) / AreDbl
                    Dim WgtOne As Double = 1 - WgtTwo - WgtThr
                    ' The small negative tolerance lets nodes lying on shared edges be filled.
                    ' Such a node is written by each triangle that touches it, and the last one
                    ' applied wins.
                    If WgtOne >= -0.000000001 AndAlso WgtTwo >= -0.000000001 AndAlso WgtThr >= -0.000000001 Then
                        _Elevations(RowInd, ColInd) = WgtOne * PntOne.Z + WgtTwo * PntTwo.Z + WgtThr * PntThr.Z
                    End If
                Next
            Next
        End Sub

        ''' <summary>Applies every triangle of the TIN and updates the bounds.</summary>
        Public Sub ApplyTriangulation(ByVal TinSur As TinSurface)
            ' Each triangle is a three-point array from the Delaunay build; any boundary clipping
            ' already applied to TinSur shows here as gaps left NaN.
            For Each TriPnt As Point3d() In TinSur.Triangles
                ApplyTriangle(TriPnt(0), TriPnt(1), TriPnt(2))
            Next
            ' IsValid turns true even when no node received an elevation.
            UpdateBounds() : IsValid = True
        End Sub

        ''' <summary>Extents of the nodes that hold an elevation.</summary>
        Public Sub UpdateBounds()
            ' Extents include Z, so the min and max elevation feed the Surfer header in SaveFile.
            Dim NewExt As New Extents3d
            For RowInd As Integer = 0 To Rows - 1
                For ColInd As Integer = 0 To Columns - 1
                    If Not Double.IsNaN(_Elevations(RowInd, ColInd)) Then NewExt.AddPoint(New Point3d(Origin.X + ColInd * CelSiz, Origin.Y + RowInd * CelSiz, _Elevations(RowInd, ColInd)))
                Next
            Next
            Extents = NewExt
        End Sub

        ''' <summary>
        ''' Writes the grid: OutOpt 2 Surfer ASCII grid, otherwise by extension *.asc (ESRI ASCII grid) or *.csv
        ''' (x,y,z of the nodes with data). False for other formats or when the grid holds nothing.
        ''' </summary>
        Public Function SaveFile(ByVal FilNam As String, ByVal OutOpt As Integer) As Boolean
            ' The grid is written only after ApplyTriangulation has run.
            If Not IsValid Then Return False
            Dim InvCul = Globalization.CultureInfo.InvariantCulture
            Dim FilExt As String = Path.GetExtension(FilNam).ToLower
            Dim OutTxt As New Text.StringBuilder
            ' OutOpt 2 takes precedence over the file extension.
            If OutOpt = 2 Then
                ' The header holds the column and row counts, then the X, Y and Z ranges; rows
                ' follow from lowest Y upward, and no-data nodes get the fixed blank token.
                OutTxt.AppendLine("DSAA").AppendLine(Columns & " " & Rows)
                OutTxt.AppendLine(String.Format(InvCul, "{0} {1}", Origin.X, Origin.X + (Columns - 1) * CelSiz))
                OutTxt.AppendLine(String.Format(InvCul, "{0} {1}", Origin.Y, Origin.Y + (Rows - 1) * CelSiz))
                OutTxt.AppendLine(String.Format(InvCul, "{0} {1}", Extents.MinPoint.Z, Extents.MaxPoint.Z))
                For RowInd As Integer = 0 To Rows - 1
                    OutTxt.AppendLine(String.Join(" ", Enumerable.Range(0, Columns).Select(Function(ColInd) If(Double.IsNaN(_Elevations(RowInd, ColInd)), "1.70141e+038", _Elevations(RowInd, ColInd).ToString("R", InvCul)))))
                Next
            ElseIf FilExt = ".asc" Then
                OutTxt.AppendLine("ncols " & Columns).AppendLine("nrows " & Rows)
                ' ESRI corners are cell edges, so shifting by half a cell makes each node a cell
                ' centre. Rows are written from highest Y down, as that format expects.
                OutTxt.AppendLine("xllcorner " & (Origin.X - CelSiz / 2).ToString("R", InvCul)).AppendLine("yllcorner " & (Origin.Y - CelSiz / 2).ToString("R", InvCul))
                OutTxt.AppendLine("cellsize " & CelSiz.ToString("R", InvCul)).AppendLine("NODATA_value -9999")
                For RowInd As Integer = Rows - 1 To 0 Step -1
                    OutTxt.AppendLine(String.Join(" ", Enumerable.Range(0, Columns).Select(Function(ColInd) If(Double.IsNaN(_Elevations(RowInd, ColInd)), "-9999", _Elevations(RowInd, ColInd).ToString("R", InvCul)))))
                Next
            ElseIf FilExt = ".csv" Then
                ' Only nodes with data are written, one x,y,z line each, with the invariant
                ' culture so the decimal point is never a comma.
                For RowInd As Integer = 0 To Rows - 1
                    For ColInd As Integer = 0 To Columns - 1
                        If Not Double.IsNaN(_Elevations(RowInd, ColInd)) Then OutTxt.AppendLine(String.Format(InvCul, "{0},{1},{2}", Origin.X + ColInd * CelSiz, Origin.Y + RowInd * CelSiz, _Elevations(RowInd, ColInd)))
                    Next
                Next
            Else
                ' No file is written for an unknown format.
                Return False
            End If
            File.WriteAllText(FilNam, OutTxt.ToString)
            Return True
        End Function

    End Class

    ''' <summary>A Delaunay triangulation of points, clipped by boundaries, written to TIN files.</summary>
    Public Class TinSurface

        ''' <summary>
        ''' SetPoints replaces this list with the caller's list rather than a copy.
        ''' </summary>
        Private PntLst As New List(Of Point3d)
        Public Property Triangles As New List(Of Point3d())
        Public Property Extents As Extents3d

        Public Sub SetPoints(ByVal NewPnt As List(Of Point3d))
            PntLst = NewPnt
        End Sub

        ''' <summary>Triangulates the points (one point per x,y); PrgBar echoes the time taken.</summary>
        Public Sub Build(ByVal PrgBar As Boolean)
            Dim BegDat As Date = Now
            ' Points are keyed by their x,y coordinate, so points sharing a position collapse and
            ' the last one's Z is kept. The map also restores the 3D point for each triangle
            ' vertex.
            Dim PntDic As New Dictionary(Of Coordinate, Point3d)
            Dim NewExt As New Extents3d
            For Each CurPnt As Point3d In PntLst
                PntDic(New Coordinate(CurPnt.X, CurPnt.Y)) = CurPnt
                NewExt.AddPoint(CurPnt)
            Next
            Extents = NewExt
            Triangles = New List(Of Point3d())
            ' With fewer than three distinct positions, Triangles is left empty but Extents still
            ' covers the input.
            If PntDic.Count < 3 Then Return
            Dim TriBld As New DelaunayTriangulationBuilder
            TriBld.SetSites(PntDic.Keys.ToList)
            ' Each result is a triangle polygon whose coordinates run around its ring, so the
            ' first three are its vertices; the lookup expects them to equal the input sites.
            For Each TriGeo As NetTopologySuite.Geometries.Geometry In TriBld.GetTriangles(New GeometryFactory).Geometries
                Dim TriCrd = TriGeo.Coordinates
                Triangles.Add({PntDic(TriCrd(0)), PntDic(TriCrd(1)), PntDic(TriCrd(2))})
            Next
            If PrgBar Then SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Triangulated (" & Triangles.Count & ") Triangles ... " & Now.Subtract(BegDat).TotalSeconds.ToString("0.0000 Seconds"), True)
        End Sub

        ''' <summary>Keeps the triangles whose centre lies inside every outer boundary (key 1) and outside every hide boundary (other keys).</summary>
        Public Sub ApplyBoundaries(ByVal BndLst As List(Of KeyValuePair(Of Integer, List(Of Point3d))))
            ' The triangle's centroid is the test point, so a triangle straddling a boundary is
            ' kept or dropped whole.
            Triangles = Triangles.Where(Function(TriPnt)
                                            Dim CenPnt As New Point3d((TriPnt(0).X + TriPnt(1).X + TriPnt(2).X) / 3, (TriPnt(0).Y + TriPnt(1).Y + TriPnt(2).Y) / 3, 0)
                                            ' The test requires the inside flag to equal (key =
                                            ' 1): inside for outer boundaries, outside for hide
                                            ' ones. With an empty list, All is true and every
                                            ' triangle is kept.
                                            Return BndLst.All(Function(BndKvp) SupGenMath.PntInPoly(CenPnt, SupExtPoint3d.Extents(BndKvp.Value), BndKvp.Value, False) = (BndKvp.Key = 1))
                                        End Function).ToList
        End Sub

        ''' <summary>Writes the triangulation through TinFile (the format follows the extension).</summary>
        Public Function SaveFile(ByVal FilNam As String, ByVal OutOpt As Integer) As Boolean
            Dim NewTin As New TinFile With {.Extents = Extents}
            ' Shared vertices are stored once, each getting an index in order of first appearance,
            ' with equality by exact Point3d value. Triangles then refer to points by those
            ' indices.
            Dim IdxDic As New Dictionary(Of Point3d, UInteger)
            For Each TriPnt As Point3d() In Triangles
                Dim TriIds(2) As UInteger
                For PntInd As Integer = 0 To 2
                    If Not IdxDic.ContainsKey(TriPnt(PntInd)) Then IdxDic.Add(TriPnt(PntInd), CUInt(NewTin.Points.Count)) : NewTin.Points.Add(TriPnt(PntInd))
                    TriIds(PntInd) = IdxDic(TriPnt(PntInd))
                Next
                NewTin.Triangles.Add(New TinSupport.TinTriangle With {.Id1 = TriIds(0), .Id2 = TriIds(1), .Id3 = TriIds(2)})
            Next
            ' OutOpt and the extension are passed on to TinFile, which decides the written format
            ' and the result.
            Return NewTin.Export(FilNam, OutOpt)
        End Function

    End Class

End Namespace
