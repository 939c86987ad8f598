Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.Civil.DatabaseServices

''' <summary>The part adders and list helpers that NetworkCreate calls.</summary>
Partial Module ComPipes

    ''' <summary>Adds a structure of family StrSty at its rim location (at its rim elevation) to the network.</summary>
    Public Function StructureAdd2D(ByVal NetOid As ObjectId, ByVal StrObj As NetStructure, ByVal StrSty As ObjectId) As ObjectId
        Dim NetObj As Network = NetOid.GetObject(OpenMode.ForWrite)
        Dim StrOid As ObjectId = ObjectId.Null
        NetObj.AddStructure(StrSty, ObjectId.Null, New Point3d(StrObj.RimLoc.X, StrObj.RimLoc.Y, StrObj.RimElv), StrObj.StrAng, StrOid, False)
        Dim StrEnt As [Structure] = StrOid.GetObject(OpenMode.ForWrite)
        StrEnt.Name = StrObj.StrNam
        StrEnt.Description = StrObj.StrDes
        StrEnt.RimElevation = StrObj.RimElv
        Return StrOid
    End Function

    ''' <summary>Adds a straight pipe of family PipSty from its start to its end point (at their elevations).</summary>
    Public Function PipeAdd2D(ByVal NetOid As ObjectId, ByVal PipObj As NetPipe, ByVal PipSty As ObjectId) As ObjectId
        Dim NetObj As Network = NetOid.GetObject(OpenMode.ForWrite)
        Dim PipOid As ObjectId = ObjectId.Null
        Dim PipLin As New LineSegment3d(New Point3d(PipObj.BegPnt.X, PipObj.BegPnt.Y, PipObj.BegElv),
                                        New Point3d(PipObj.EndPnt.X, PipObj.EndPnt.Y, PipObj.EndElv))
        NetObj.AddLinePipe(PipSty, ObjectId.Null, PipLin, PipOid, False)
        Dim PipEnt As Pipe = PipOid.GetObject(OpenMode.ForWrite)
        PipEnt.Name = PipObj.PipNam
        PipEnt.Description = PipObj.PipDes
        Return PipOid
    End Function

    Private Function IsValid(ByVal ChkStr As String) As Boolean
        Return SupExtStrings.IsValid(ChkStr)
    End Function

    ''' <summary>Adds the id unless the list holds it.</summary>
    Private Sub CheckAdd(ByVal OidLst As List(Of ObjectId), ByVal AddOid As ObjectId)
        If Not OidLst.Contains(AddOid) Then OidLst.Add(AddOid)
    End Sub

    ''' <summary>Draws the named objects on top of the others in the space.</summary>
    Private Sub MoveToTop(ByVal SpcRec As BlockTableRecord, ByVal OidLst As List(Of KeyValuePair(Of String, ObjectId)))
        Dim DrwOrd As DrawOrderTable = SpcRec.DrawOrderTableId.GetObject(OpenMode.ForWrite)
        DrwOrd.MoveToTop(New ObjectIdCollection(OidLst.Select(Function(K) K.Value).ToArray))
    End Sub

End Module
