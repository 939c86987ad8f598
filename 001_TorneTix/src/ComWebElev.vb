Imports Autodesk.AutoCAD.Geometry

''' <summary>
''' Reference elevations from a web elevation service, on a grid of points over a latitude/longitude box.
''' Only the provider None exists: it names no service, so no elevations are obtained and the list is empty.
''' </summary>
Public Class ComWebElev

    Public Enum WebProvider
        None = 0
    End Enum

    Private ReadOnly _WebPrv As WebProvider

    Public Sub New(ByVal WebPrv As WebProvider)
        _WebPrv = WebPrv
    End Sub

    ''' <summary>Points (longitude, latitude, elevation) on a grid of PerSid x PerSid nodes over the box.</summary>
    Public Function TilePoints(ByVal BoxExt As Autodesk.AutoCAD.DatabaseServices.Extents3d, ByVal PerSid As Integer) As List(Of Point3d)
        ' The provider None queries no service.
        Return New List(Of Point3d)
    End Function

End Class
