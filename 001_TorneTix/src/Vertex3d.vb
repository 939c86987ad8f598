Imports Autodesk.AutoCAD.Geometry

''' <summary>
''' A vertex of a figure or polyline: its point and the bulge of the segment that starts at it.
''' </summary>
Public Class Vertex3d
    Public Property Point As Point3d
    Public Property Bulge As Double

    Public Sub New()
    End Sub
End Class
