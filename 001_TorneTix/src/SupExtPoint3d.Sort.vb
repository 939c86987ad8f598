Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

''' <summary>Point list ordering and extremes (piece of SupExtPoint3d).</summary>
Partial Public Module SupExtPoint3d

    ''' <summary>Orders by X, then Y.</summary>
    Public Function Point3dByXY(A As Point3d, B As Point3d) As Integer
        Dim Res As Integer = A.X.CompareTo(B.X)
        Return If(Res <> 0, Res, A.Y.CompareTo(B.Y))
    End Function

    ''' <summary>Orders by Z.</summary>
    Public Function Point3dByZ(A As Point3d, B As Point3d) As Integer
        Return A.Z.CompareTo(B.Z)
    End Function

    ''' <summary>The highest and the lowest point.</summary>
    Public Function HighLow(PntLst As List(Of Point3d)) As List(Of Point3d)
        Return New List(Of Point3d) From {PntLst.OrderByDescending(Function(P) P.Z).First, PntLst.OrderBy(Function(P) P.Z).First}
    End Function

End Module

''' <summary>Extents corners (piece of SupExtExtents3d).</summary>
Partial Public Module SupExtExtents3d

    ''' <summary>The 8 corners of the box: the bottom rectangle, then the top one.</summary>
    Public Function Points3D(BndExt As Extents3d) As List(Of Point3d)
        Dim PntLst As New List(Of Point3d)
        For Each Zed As Double In {BndExt.MinPoint.Z, BndExt.MaxPoint.Z}
            PntLst.Add(New Point3d(BndExt.MinPoint.X, BndExt.MinPoint.Y, Zed))
            PntLst.Add(New Point3d(BndExt.MaxPoint.X, BndExt.MinPoint.Y, Zed))
            PntLst.Add(New Point3d(BndExt.MaxPoint.X, BndExt.MaxPoint.Y, Zed))
            PntLst.Add(New Point3d(BndExt.MinPoint.X, BndExt.MaxPoint.Y, Zed))
        Next
        Return PntLst
    End Function

End Module

''' <summary>Orders points like Point3dByXY (for BinarySearch after a Sort with it).</summary>
Public Class Compare3dByXY
    Implements IComparer(Of Point3d)
    Public Function Compare(A As Point3d, B As Point3d) As Integer Implements IComparer(Of Point3d).Compare
        Return Point3dByXY(A, B)
    End Function
End Class
