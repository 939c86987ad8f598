Imports System.Runtime.CompilerServices
Imports Autodesk.AutoCAD.Geometry

''' <summary>
''' Converts point lists to and from Point3dCollection in both directions, keeping point order.
''' </summary>
Public Module SupExtPntCollection
    <Extension()>
    Public Function ToCollection(ByVal PntLst As List(Of Point3d)) As Point3dCollection
        Return New Point3dCollection(PntLst.ToArray)
    End Function

    <Extension()>
    Public Function ToList3D(ByVal PntCol As Point3dCollection) As List(Of Point3d)
        ' Cast enumerates the untyped collection as Point3d before copying.
        Return New List(Of Point3d)(PntCol.Cast(Of Point3d))
    End Function
End Module
