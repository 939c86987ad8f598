Imports NetTopologySuite.Geometries
Imports NetTopologySuite.Triangulate

''' <summary>
''' Point mesh of the DNC method: takes points by id and builds their 2-D Delaunay triangulation
''' (done by NetTopologySuite). Triangle ids are the AddPoint ids; a point repeating the position of
''' an earlier one is left out of the triangles. Triangles and Vertices return copies, so they stay
''' readable after Dispose.
''' </summary>
Public Class FastMesh
    Implements IDisposable

    Private PtsIds As Dictionary(Of Coordinate, Integer)
    Private PtsAll As Dictionary(Of Integer, Point2d)
    Private TriAll As New List(Of TinTriangle)

    Public Sub New(ByVal Capacity As Integer)
        PtsIds = New Dictionary(Of Coordinate, Integer)(Capacity)
        PtsAll = New Dictionary(Of Integer, Point2d)(Capacity)
    End Sub

    Public Sub AddPoint(ByVal Id As Integer, ByVal X As Single, ByVal Y As Single)
        PtsAll(Id) = New Point2d(X, Y)
        Dim PtsCrd As New Coordinate(X, Y)
        If Not PtsIds.ContainsKey(PtsCrd) Then PtsIds.Add(PtsCrd, Id)
    End Sub

    Public Sub Triangulate()
        TriAll.Clear()
        Dim MshBld As New DelaunayTriangulationBuilder
        MshBld.SetSites(PtsIds.Keys.ToList)
        For Each TriPol As Geometry In MshBld.GetTriangles(New GeometryFactory)
            Dim TriCrd As Coordinate() = TriPol.Coordinates
            TriAll.Add(New TinTriangle With {.Id1 = CUInt(PtsIds(TriCrd(0))), .Id2 = CUInt(PtsIds(TriCrd(1))), .Id3 = CUInt(PtsIds(TriCrd(2)))})
        Next
    End Sub

    Public Function Triangles() As List(Of TinTriangle)
        Return New List(Of TinTriangle)(TriAll)
    End Function

    Public Function Vertices() As Dictionary(Of Integer, Point2d)
        Return New Dictionary(Of Integer, Point2d)(PtsAll)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        PtsIds.Clear()
        PtsAll.Clear()
        TriAll.Clear()
    End Sub

End Class
