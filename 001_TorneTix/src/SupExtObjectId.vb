Imports System.Runtime.CompilerServices
Imports Autodesk.AutoCAD.DatabaseServices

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
End Module
