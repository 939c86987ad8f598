Imports System.Runtime.CompilerServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Public Module SupExtEntity
    ''' <summary>
    ''' The points of the entity: a point, block, text or mtext gives its position. Of a curve, SegLen 0 gives the
    ''' vertices, -1 the vertices with arcs as chords (a boundary), a positive length the vertices with every segment
    ''' divided into pieces no longer than it.
    ''' </summary>
    <Extension()>
    Public Function Points(ByVal EntObj As Entity, ByVal SegLen As Double) As List(Of Point3d)
        If TypeOf EntObj Is DBPoint Then Return New List(Of Point3d) From {CType(EntObj, DBPoint).Position}
        If TypeOf EntObj Is BlockReference Then Return New List(Of Point3d) From {CType(EntObj, BlockReference).Position}
        If TypeOf EntObj Is DBText Then Return New List(Of Point3d) From {CType(EntObj, DBText).Position}
        If TypeOf EntObj Is MText Then Return New List(Of Point3d) From {CType(EntObj, MText).Location}
        If SegLen < 0 Then Return SupExtCurve.DeCurved(EntObj)
        Dim VtxPnt As List(Of Point3d) = SupExtFigures.GetData(EntObj).Select(Function(V) V.Point).ToList
        If SegLen = 0 OrElse Not TypeOf EntObj Is Curve Then Return VtxPnt
        Dim CrvObj As Curve = EntObj
        Dim DisLst As List(Of Double) = VtxPnt.Select(Function(P) CrvObj.GetDistAtPoint(P)).ToList
        If CrvObj.Closed Then DisLst.Add(CrvObj.GetDistanceAtParameter(CrvObj.EndParam))
        Dim RetLst As New List(Of Point3d)
        For SegIdx As Integer = 0 To DisLst.Count - 2
            Dim PcsCnt As Integer = Math.Max(1, CInt(Math.Ceiling((DisLst(SegIdx + 1) - DisLst(SegIdx)) / SegLen)))
            For PcsIdx As Integer = 0 To PcsCnt - 1
                RetLst.Add(CrvObj.GetPointAtDist(DisLst(SegIdx) + (DisLst(SegIdx + 1) - DisLst(SegIdx)) * PcsIdx / PcsCnt))
            Next
        Next
        If Not CrvObj.Closed Then RetLst.Add(CrvObj.EndPoint)
        Return RetLst
    End Function

    ''' <summary>The "key¦value" texts of the application's XData as a dictionary (empty when it has none).</summary>
    Public Function GetExtended(ByVal EntObj As Entity, ByVal AppNam As String) As Dictionary(Of String, String)
        Dim RetDic As New Dictionary(Of String, String)
        Dim XdtBuf As ResultBuffer = EntObj.GetXDataForApplication(AppNam)
        If XdtBuf Is Nothing Then Return RetDic
        For Each XdtVal As TypedValue In XdtBuf
            If XdtVal.TypeCode <> DxfCode.ExtendedDataAsciiString Then Continue For
            Dim PrtArr() As String = CStr(XdtVal.Value).Split(New Char() {"¦"c}, 2)
            RetDic(PrtArr(0)) = If(PrtArr.Length > 1, PrtArr(1), "")
        Next
        Return RetDic
    End Function

    ''' <summary>Sets the entity's XData from the codes and values (the first pair names the application: 1001).</summary>
    Public Sub XdataSet(ByVal EntObj As Entity, ByVal CodArr() As Integer, ByVal ValArr() As Object)
        If CodArr.Length > 0 AndAlso CodArr(0) = DxfCode.ExtendedDataRegAppName Then SupExtDatabase.RegAppAdd(EntObj.Database, CStr(ValArr(0)))
        If Not EntObj.IsWriteEnabled Then EntObj.UpgradeOpen()
        EntObj.XData = New ResultBuffer(CodArr.Select(Function(C, I) New TypedValue(C, ValArr(I))).ToArray)
    End Sub
End Module
