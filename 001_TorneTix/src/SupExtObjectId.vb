Imports System.Runtime.CompilerServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Public Module SupExtObjectId
    ''' <summary>The id as a field code names it (%&lt;\_ObjId N&gt;%).</summary>
    <Extension()>
    Public Function AsString(ByVal ObjOid As ObjectId) As String
        Return ObjOid.OldIdPtr.ToString
    End Function

    <Extension()>
    Public Function ToCollection(ByVal OidLst As List(Of ObjectId)) As ObjectIdCollection
        Return New ObjectIdCollection(OidLst.ToArray)
    End Function

    ''' <summary>The id from a grid cell: an ObjectId as it is, or a hexadecimal handle of the active drawing.</summary>
    Public Function ObjMix2Oid(ByVal CelVal As Object) As ObjectId
        If TypeOf CelVal Is ObjectId Then Return CelVal
        Dim HndVal As Long
        If Not Long.TryParse(CStr(CelVal & ""), Globalization.NumberStyles.HexNumber, Nothing, HndVal) Then Return ObjectId.Null
        Return SupExtDatabase.ActDbs.GetObjectId(False, New Handle(HndVal), 0)
    End Function

    ''' <summary>The points that place the entity (its vertices, or its position or centre).</summary>
    Public Function GetPoints(ByVal ObjOid As ObjectId) As List(Of Point3d)
        Dim EntObj As Entity = ObjOid.GetObject(OpenMode.ForRead)
        If TypeOf EntObj Is Circle Then Return New List(Of Point3d) From {CType(EntObj, Circle).Center}
        If TypeOf EntObj Is Arc Then Return New List(Of Point3d) From {CType(EntObj, Arc).Center}
        If TypeOf EntObj Is Line Then Return New List(Of Point3d) From {CType(EntObj, Line).StartPoint, CType(EntObj, Line).EndPoint}
        If TypeOf EntObj Is Polyline Then Return SupExtCurve.Points(EntObj)
        If TypeOf EntObj Is DBPoint OrElse TypeOf EntObj Is BlockReference OrElse TypeOf EntObj Is DBText OrElse TypeOf EntObj Is MText Then Return SupExtEntity.Points(EntObj, 0)
        Return New List(Of Point3d)
    End Function

    ''' <summary>
    ''' Moves the entity to the points GetPoints gave (in the same order); sizes (radius, text height, block scale) are
    ''' multiplied by the scale. False when the entity or the number of points does not fit.
    ''' </summary>
    Public Function SetPoints(ByVal ObjOid As ObjectId, ByVal PntLst As List(Of Point3d), ByVal SclVal As Double) As Boolean
        If PntLst.Count = 0 OrElse PntLst.Count <> GetPoints(ObjOid).Count Then Return False
        Dim EntObj As Entity = ObjOid.GetObject(OpenMode.ForWrite)
        Select Case True
            Case TypeOf EntObj Is Circle
                CType(EntObj, Circle).Center = PntLst(0) : CType(EntObj, Circle).Radius *= SclVal
            Case TypeOf EntObj Is Arc
                CType(EntObj, Arc).Center = PntLst(0) : CType(EntObj, Arc).Radius *= SclVal
            Case TypeOf EntObj Is Line
                CType(EntObj, Line).StartPoint = PntLst(0) : CType(EntObj, Line).EndPoint = PntLst(1)
            Case TypeOf EntObj Is Polyline
                For PntIdx As Integer = 0 To PntLst.Count - 1
                    CType(EntObj, Polyline).SetPointAt(PntIdx, New Point2d(PntLst(PntIdx).X, PntLst(PntIdx).Y))
                Next
                CType(EntObj, Polyline).Elevation = PntLst(0).Z
            Case TypeOf EntObj Is DBPoint
                CType(EntObj, DBPoint).Position = PntLst(0)
            Case TypeOf EntObj Is BlockReference
                Dim BlkRef As BlockReference = EntObj
                BlkRef.Position = PntLst(0)
                BlkRef.ScaleFactors = New Scale3d(BlkRef.ScaleFactors.X * SclVal, BlkRef.ScaleFactors.Y * SclVal, BlkRef.ScaleFactors.Z * SclVal)
            Case TypeOf EntObj Is DBText
                CType(EntObj, DBText).Position = PntLst(0) : CType(EntObj, DBText).Height *= SclVal
            Case TypeOf EntObj Is MText
                CType(EntObj, MText).Location = PntLst(0) : CType(EntObj, MText).TextHeight *= SclVal
        End Select
        Return True
    End Function
End Module
