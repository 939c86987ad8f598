Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Partial Public Module SupExtBlockRec
    ''' <summary>Places the image of the definition in the block, lower left corner at the point, width by height.</summary>
    Public Function AddImage(ByVal BlkRec As BlockTableRecord, ByVal ImgDef As RasterImageDef, ByVal InsPnt As Point3d, ByVal ImgWid As Double, ByVal ImgHgt As Double) As RasterImage
        Dim RasImg As New RasterImage With {.ImageDefId = ImgDef.ObjectId}
        RasImg.Orientation = New CoordinateSystem3d(InsPnt, New Vector3d(ImgWid, 0, 0), New Vector3d(0, ImgHgt, 0))
        Append(BlkRec, RasImg)
        Return RasImg
    End Function
End Module
