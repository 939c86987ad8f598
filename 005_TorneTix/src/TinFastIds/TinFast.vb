Imports System.Collections.Generic

Namespace TinFastIds

    ''' <summary>
    ''' Each member has an explicit number, so stored or compared integers keep their meaning if
    ''' members are reordered.
    ''' </summary>
    Public Enum VertexType As Integer
        ''' <summary>
        ''' An input vertex.
        ''' </summary>
        InputVertex = 0
        ''' <summary>
        ''' A segment vertex.
        ''' </summary>
        SegmentVertex = 1
        ''' <summary>
        ''' A free vertex, which is a vertex of a triangle but does not lie on a segment.
        ''' </summary>
        FreeVertex = 2
        ''' <summary>
        ''' Dead vertex. The point is outside the imposed boundary or duplicated. Should ignore it.
        ''' </summary>
        DeadVertex = 3
        ''' <summary>
        ''' Undead vertex = Dead vertex, then nulled.
        ''' </summary>
        UndeadVertex = 4
    End Enum

    Public Interface IPredicates
        Function CounterClockwise(a As Vertex, b As Vertex, c As Vertex) As Double
        Function InCircle(a As Vertex, b As Vertex, c As Vertex, p As Vertex) As Double
    End Interface

    Public Interface IMesh
        ReadOnly Property Vertices() As ICollection(Of Vertex)
        ReadOnly Property Triangles() As ICollection(Of TriangleFast)
    End Interface

    Public Interface ISegment
        Inherits IEdge

        ''' <summary>
        ''' A segment can also return its Vertex and ITriangle objects by index.
        ''' </summary>
        Function GetVertex(index As Integer) As Vertex
        Function GetTriangle(index As Integer) As ITriangle

    End Interface

    ''' <summary>
    ''' The edge ends are given as integers, not as vertices.
    ''' </summary>
    Public Interface IEdge
        ReadOnly Property P0() As Integer
        ReadOnly Property P1() As Integer
        ReadOnly Property Boundary() As Integer
    End Interface

    Public Interface ITriangle
        ''' <summary>
        ''' ID can be set after creation, but the three corners are read-only.
        ''' </summary>
        Property ID() As Integer
        ReadOnly Property P0() As Integer
        ReadOnly Property P1() As Integer
        ReadOnly Property P2() As Integer
    End Interface

    Public Interface ITriangulator
        Function Triangulate(ByVal Vertexs As IList(Of Vertex)) As IMesh
    End Interface
End Namespace
