Imports System.Runtime.CompilerServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Public Module SupExtCurve
    ''' <summary>The middle point of each segment (on the arc for an arc segment), in vertex order.</summary>
    Public Function MidPoints(ByVal CrvObj As Curve) As List(Of Point3d)
        Dim RetLst As New List(Of Point3d)
        Dim VtxLst As List(Of Vertex3d) = SupExtFigures.GetData(CrvObj)
        Dim DisLst As List(Of Double) = VtxLst.Select(Function(V) CrvObj.GetDistAtPoint(V.Point)).ToList
        DisLst.Add(CrvObj.GetDistanceAtParameter(CrvObj.EndParam))
        For SegIdx As Integer = 0 To If(CrvObj.Closed, VtxLst.Count, VtxLst.Count - 1) - 1
            RetLst.Add(CrvObj.GetPointAtDist((DisLst(SegIdx) + DisLst(SegIdx + 1)) / 2))
        Next
        Return RetLst
    End Function

    ''' <summary>The length in plan.</summary>
    Public Function Length2D(ByVal CrvObj As Curve) As Double
        Using FlaCrv As Curve = Flattened(CrvObj)
            Return FlaCrv.GetDistanceAtParameter(FlaCrv.EndParam)
        End Using
    End Function

    ''' <summary>The area in plan.</summary>
    Public Function Area2D(ByVal EntObj As Entity) As Double
        Using FlaCrv As Curve = Flattened(EntObj)
            Return FlaCrv.Area
        End Using
    End Function

    ''' <summary>A new polyline at elevation 0 with the curve's vertices and arcs (the caller disposes it).</summary>
    Public Function Flattened(ByVal EntObj As Entity) As Curve
        Dim RetPly As New Polyline
        Dim VtxLst As List(Of Vertex3d) = SupExtFigures.GetData(EntObj)
        For VtxIdx As Integer = 0 To VtxLst.Count - 1
            RetPly.AddVertexAt(VtxIdx, New Point2d(VtxLst(VtxIdx).Point.X, VtxLst(VtxIdx).Point.Y), VtxLst(VtxIdx).Bulge, 0, 0)
        Next
        RetPly.Closed = IsClosed(EntObj)
        Return RetPly
    End Function

    ''' <summary>Flattened copy of the curve with this id (a feature line's BaseCurve).</summary>
    Public Function Flattened(ByVal CrvOid As ObjectId) As Curve
        Return Flattened(CType(CrvOid.GetObject(OpenMode.ForRead), Entity))
    End Function

    ''' <summary>True when the curve is closed (or ends where it starts).</summary>
    Public Function IsClosed(ByVal EntObj As Entity) As Boolean
        If Not TypeOf EntObj Is Curve Then Return False
        Dim CrvObj As Curve = EntObj
        Return CrvObj.Closed OrElse CrvObj.StartPoint.IsEqualTo(CrvObj.EndPoint) AndAlso CrvObj.GetDistanceAtParameter(CrvObj.EndParam) > 0
    End Function

    ''' <summary>The vertices of the polyline (at its elevation).</summary>
    Public Function Points(ByVal PlyObj As Polyline) As List(Of Point3d)
        Return Enumerable.Range(0, PlyObj.NumberOfVertices).Select(Function(I) PlyObj.GetPoint3dAt(I)).ToList
    End Function

    ''' <summary>The vertices, each arc replaced by chords of at most 5 degrees.</summary>
    Public Function DeCurved(ByVal EntObj As Entity) As List(Of Point3d)
        Dim RetLst As New List(Of Point3d)
        Dim VtxLst As List(Of Vertex3d) = SupExtFigures.GetData(EntObj)
        Dim SegCnt As Integer = If(IsClosed(EntObj), VtxLst.Count, VtxLst.Count - 1)
        For VtxIdx As Integer = 0 To VtxLst.Count - 1
            RetLst.Add(VtxLst(VtxIdx).Point)
            If VtxIdx >= SegCnt OrElse VtxLst(VtxIdx).Bulge = 0 Then Continue For
            Dim NxtPnt As Point3d = VtxLst((VtxIdx + 1) Mod VtxLst.Count).Point
            Dim SwpAng As Double = 4 * Math.Atan(Math.Abs(VtxLst(VtxIdx).Bulge))
            Dim StpCnt As Integer = Math.Max(2, CInt(Math.Ceiling(SwpAng / (Math.PI / 36))))
            Using ArcSeg As New Polyline
                ArcSeg.AddVertexAt(0, New Point2d(VtxLst(VtxIdx).Point.X, VtxLst(VtxIdx).Point.Y), VtxLst(VtxIdx).Bulge, 0, 0)
                ArcSeg.AddVertexAt(1, New Point2d(NxtPnt.X, NxtPnt.Y), 0, 0, 0)
                For StpIdx As Integer = 1 To StpCnt - 1
                    Dim StpPnt As Point3d = ArcSeg.GetPointAtParameter(StpIdx / StpCnt)
                    RetLst.Add(New Point3d(StpPnt.X, StpPnt.Y, VtxLst(VtxIdx).Point.Z + (NxtPnt.Z - VtxLst(VtxIdx).Point.Z) * StpIdx / StpCnt))
                Next
            End Using
        Next
        Return RetLst
    End Function

    ''' <summary>The azimuth (degrees, clockwise from north) of the curve at the point, taken over the distance given.</summary>
    <Extension()>
    Public Function DirectionAtPoint(ByVal CrvObj As Curve, ByVal PntVal As Point3d, ByVal DisVal As Double) As Double
        Dim CurDis As Double = CrvObj.GetDistAtPoint(PntVal)
        Dim EndDis As Double = CrvObj.GetDistanceAtParameter(CrvObj.EndParam)
        Dim BegPnt As Point3d = CrvObj.GetPointAtDist(Math.Max(0, CurDis - DisVal))
        Dim EndPnt As Point3d = CrvObj.GetPointAtDist(Math.Min(EndDis, CurDis + DisVal))
        Dim AziVal As Double = Math.Atan2(EndPnt.X - BegPnt.X, EndPnt.Y - BegPnt.Y) * 180 / Math.PI
        Return If(AziVal < 0, AziVal + 360, AziVal)
    End Function
End Module
