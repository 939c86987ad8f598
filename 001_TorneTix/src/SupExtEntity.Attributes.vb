Imports Autodesk.AutoCAD.DatabaseServices

''' <summary>
''' Entity helpers of the object-data screens: the name an object is reported under and the attributes of an insert.
''' </summary>
Partial Public Module SupExtEntity

    ''' <summary>Name of a named object (block insert, Civil object), else its handle.</summary>
    Public Function GetName(ByVal Oid As ObjectId) As String
        Dim Obj As Object = Oid.GetObject(OpenMode.ForRead)
        If TypeOf Obj Is BlockReference Then Return CType(Obj, BlockReference).Name
        Try
            Dim Nam As String = Obj.Name
            If Not String.IsNullOrEmpty(Nam) Then Return Nam
        Catch
        End Try
        Return Oid.Handle.ToString
    End Function

    ''' <summary>Attribute tags and texts of a block insert (empty for other objects).</summary>
    Public Function GetAttributes(ByVal Obj As DBObject) As Dictionary(Of String, String)
        Dim AttDic As New Dictionary(Of String, String)
        Dim Blk As BlockReference = TryCast(Obj, BlockReference)
        If Blk Is Nothing Then Return AttDic
        For Each AttId As ObjectId In Blk.AttributeCollection
            Dim Att As AttributeReference = AttId.GetObject(OpenMode.ForRead)
            AttDic(Att.Tag) = Att.TextString
        Next
        Return AttDic
    End Function

End Module
