Imports Autodesk.AutoCAD.Geometry

''' <summary>
''' A straight piece between two points (as a hatch explodes into).
''' </summary>
Public Class Segment
    Public Property StartPoint As Point3d
    Public Property EndPoint As Point3d

    Public Sub New(ByVal BegPnt As Point3d, ByVal EndPnt As Point3d)
        StartPoint = BegPnt
        EndPoint = EndPnt
    End Sub
End Class
