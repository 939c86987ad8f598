' Declares the contracts of a triangulation component: predicates give orientation and in-circle
' tests on vertices, a triangulator turns a vertex list into a mesh of vertices and triangles, and
' triangles and edges refer to their corner vertices by integer index.
Imports System.Collections.Generic


Namespace TinFastIds
Public Interface IPredicates
    Function CounterClockwise(a As Vertex, b As Vertex, c As Vertex) As Double
    Function InCircle(a As Vertex, b As Vertex, c As Vertex, p As Vertex) As Double
End Interface

Public Interface IMesh
    ReadOnly Property Vertices As ICollection(Of Vertex)
    ReadOnly Property Triangles As ICollection(Of TriangleFast)
End Interface

Public Interface ITriangulator
    Function Triangulate(Vertexs As IList(Of Vertex)) As IMesh
End Interface

Public Interface ITriangle
    Property ID As Integer
    ReadOnly Property P0 As Integer
    ReadOnly Property P1 As Integer
    ReadOnly Property P2 As Integer
End Interface

Public Interface IEdge
    ReadOnly Property P0 As Integer
    ReadOnly Property P1 As Integer
    ReadOnly Property Boundary As Integer
End Interface

Public Interface ISegment
    Inherits IEdge
    ''' <summary>
    ''' Segments add lookups of a vertex or triangle by index on top of the edge's two endpoint
    ''' indices.
    ''' </summary>
    Function GetVertex(index As Integer) As Vertex
    Function GetTriangle(index As Integer) As ITriangle
End Interface

Public Enum VertexType
    ' <summary>
    ' Input vertex.
    ' </summary>
    InputVertex
    SegmentVertex
    FreeVertex
    DeadVertex
    UndeadVertex
End Enum
End Namespace
