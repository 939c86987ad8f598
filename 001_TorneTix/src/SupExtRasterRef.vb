Imports System.Runtime.CompilerServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

''' <summary>
''' Raster image references: where an image lies in the drawing and which pixel is under a point.
''' </summary>
Public Module SupExtRasterRef

    ''' <summary>The image corners: lower left, lower right, upper right, upper left.</summary>
    <Extension()>
    Public Function Corners(ByVal RasImg As RasterImage) As List(Of Point3d)
        Dim CrdSys As CoordinateSystem3d = RasImg.Orientation
        Return New List(Of Point3d) From {CrdSys.Origin, CrdSys.Origin + CrdSys.Xaxis,
                                          CrdSys.Origin + CrdSys.Xaxis + CrdSys.Yaxis, CrdSys.Origin + CrdSys.Yaxis}
    End Function

    ''' <summary>The pixel (column, row counted from the top) under a drawing point, kept inside the bitmap.</summary>
    <Extension()>
    Public Function PixelCoord(ByVal RasImg As RasterImage, ByVal PntPos As Point3d) As System.Drawing.Point
        Dim CrdSys As CoordinateSystem3d = RasImg.Orientation
        Dim ImgDef As RasterImageDef = RasImg.ImageDefId.GetObject(OpenMode.ForRead)
        Dim VecU As Vector3d = CrdSys.Xaxis, VecV As Vector3d = CrdSys.Yaxis, VecP As Vector3d = PntPos - CrdSys.Origin
        ' Solves P = u * U + v * V in plan, u and v being fractions of the image width and height.
        Dim DetVal As Double = VecU.X * VecV.Y - VecU.Y * VecV.X
        Dim FrcU As Double = (VecP.X * VecV.Y - VecP.Y * VecV.X) / DetVal
        Dim FrcV As Double = (VecU.X * VecP.Y - VecU.Y * VecP.X) / DetVal
        Dim PixWid As Integer = CInt(ImgDef.Size.X), PixHgt As Integer = CInt(ImgDef.Size.Y)
        Dim ColInd As Integer = Math.Max(0, Math.Min(PixWid - 1, CInt(Math.Floor(FrcU * PixWid))))
        Dim RowInd As Integer = Math.Max(0, Math.Min(PixHgt - 1, CInt(Math.Floor((1.0 - FrcV) * PixHgt))))
        Return New System.Drawing.Point(ColInd, RowInd)
    End Function

End Module
