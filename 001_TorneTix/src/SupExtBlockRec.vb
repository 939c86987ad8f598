Imports System.Runtime.CompilerServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Public Module SupExtBlockRec
    ''' <summary>Adds the entity to the block in the top transaction and gives its id.</summary>
    Private Function Append(ByVal BlkRec As BlockTableRecord, ByVal EntObj As Entity) As ObjectId
        Dim RetOid As ObjectId = BlkRec.AppendEntity(EntObj)
        BlkRec.Database.TransactionManager.TopTransaction.AddNewlyCreatedDBObject(EntObj, True)
        Return RetOid
    End Function

    ''' <summary>
    ''' Inserts the block into the space at the point, scaled and rotated (radians), with its attributes; an attribute
    ''' whose tag (upper case) is a key of the dictionary takes its value.
    ''' </summary>
    Public Function AddInsert(ByVal SpcRec As BlockTableRecord, ByVal BlkRec As BlockTableRecord, ByVal InsPnt As Point3d, ByVal SclVal As Double, ByVal RotAng As Double, ByVal AttDic As Dictionary(Of String, String)) As BlockReference
        Dim BlkRef As New BlockReference(InsPnt, BlkRec.ObjectId) With {.ScaleFactors = New Scale3d(SclVal), .Rotation = RotAng}
        Append(SpcRec, BlkRef)
        For Each EntOid As ObjectId In BlkRec
            Dim AttDef As AttributeDefinition = TryCast(EntOid.GetObject(OpenMode.ForRead), AttributeDefinition)
            If AttDef Is Nothing OrElse AttDef.Constant Then Continue For
            Dim AttRef As New AttributeReference
            AttRef.SetAttributeFromBlock(AttDef, BlkRef.BlockTransform)
            If AttDic IsNot Nothing AndAlso AttDic.ContainsKey(AttDef.Tag.ToUpper) Then AttRef.TextString = AttDic(AttDef.Tag.ToUpper)
            BlkRef.AttributeCollection.AppendAttribute(AttRef)
            BlkRec.Database.TransactionManager.TopTransaction.AddNewlyCreatedDBObject(AttRef, True)
        Next
        Return BlkRef
    End Function

    ''' <summary>A line in the block.</summary>
    Public Function AddLine(ByVal BlkRec As BlockTableRecord, ByVal BegPnt As Point3d, ByVal EndPnt As Point3d) As ObjectId
        Return Append(BlkRec, New Line(BegPnt, EndPnt))
    End Function

    ''' <summary>An mtext in the block at the point, rotated (radians) and attached as given.</summary>
    Public Function AddMtext(ByVal BlkRec As BlockTableRecord, ByVal InsPnt As Point3d, ByVal RotAng As Double, ByVal AttPnt As AttachmentPoint, ByVal TxtStr As String) As ObjectId
        Dim TxtObj As New MText With {.Location = InsPnt, .Rotation = RotAng, .Attachment = AttPnt, .Contents = TxtStr}
        TxtObj.SetDatabaseDefaults(BlkRec.Database)
        Return Append(BlkRec, TxtObj)
    End Function

    ''' <summary>An mtext in the block at the point (top left).</summary>
    Public Function AddMtext(ByVal BlkRec As BlockTableRecord, ByVal InsPnt As Point3d, ByVal TxtStr As String) As ObjectId
        Return AddMtext(BlkRec, InsPnt, 0, AttachmentPoint.TopLeft, TxtStr)
    End Function

    ''' <summary>A light-weight polyline through the points (the third argument, a width list, is passed Nothing).</summary>
    Public Function AddLwPolyline(ByVal BlkRec As BlockTableRecord, ByVal PntLst As List(Of Point3d), ByVal WidLst As List(Of Double)) As Polyline
        Dim PlyObj As New Polyline
        For PntIdx As Integer = 0 To PntLst.Count - 1
            Dim WidVal As Double = If(WidLst IsNot Nothing AndAlso PntIdx < WidLst.Count, WidLst(PntIdx), 0)
            PlyObj.AddVertexAt(PntIdx, New Point2d(PntLst(PntIdx).X, PntLst(PntIdx).Y), 0, WidVal, WidVal)
        Next
        If PntLst.Count > 0 Then PlyObj.Elevation = PntLst(0).Z
        PlyObj.SetDatabaseDefaults(BlkRec.Database)
        Append(BlkRec, PlyObj)
        Return PlyObj
    End Function

    ''' <summary>Erases every entity of the block (the argument is passed Nothing by the caller).</summary>
    <Extension()>
    Public Sub EmptyContents(ByVal BlkRec As BlockTableRecord, ByVal ArgObj As Object)
        For Each EntOid As ObjectId In BlkRec
            EntOid.GetObject(OpenMode.ForWrite).Erase()
        Next
    End Sub

    ''' <summary>Draws the entity under the others of the block.</summary>
    Public Sub MoveToBottom(ByVal BlkRec As BlockTableRecord, ByVal EntOid As ObjectId)
        Dim DwoTbl As DrawOrderTable = BlkRec.DrawOrderTableId.GetObject(OpenMode.ForWrite)
        DwoTbl.MoveToBottom(New ObjectIdCollection({EntOid}))
    End Sub

    ''' <summary>Draws the entities (the values) over the others of the block.</summary>
    Public Sub MoveToTop(ByVal BlkRec As BlockTableRecord, ByVal OidLst As List(Of KeyValuePair(Of String, ObjectId)))
        Dim DwoTbl As DrawOrderTable = BlkRec.DrawOrderTableId.GetObject(OpenMode.ForWrite)
        DwoTbl.MoveToTop(New ObjectIdCollection(OidLst.Select(Function(P) P.Value).ToArray))
    End Sub
End Module
