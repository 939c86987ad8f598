Imports System.Runtime.CompilerServices
Imports Autodesk.AutoCAD.Geometry

''' <summary>
''' Adds a To3D extension that lifts a Point2d to a Point3d with Z set to zero.
''' </summary>
Public Module SupExtPoint2d
    ''' <summary>The point at elevation 0.</summary>
    <Extension()>
    Public Function To3D(ByVal PntVal As Point2d) As Point3d
        Return New Point3d(PntVal.X, PntVal.Y, 0)
    End Function
End Module
