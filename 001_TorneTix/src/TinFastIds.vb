Namespace TinFastIds

    ''' <summary>
    ''' A mesh vertex, as the TinFastIds interfaces name it (nothing builds meshes through them yet).
    ''' </summary>
    Public Class Vertex
    End Class

    ''' <summary>
    ''' A mesh triangle, as IMesh.Triangles names it.
    ''' </summary>
    Public Class TriangleFast
    End Class

End Namespace
