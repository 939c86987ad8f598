Imports System.IO
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

''' <summary>Helpers shared by the mass-points form and the database query: export type of a file, map tiles.</summary>
Public Module ComSupport

    ''' <summary>"CLD", "GRD" or "TIN" by the export filter whose pattern matches the file's extension ("" when none).</summary>
    Public Function ExportType(ByVal FilNam As String) As String
        Dim FilExt As String = "*" & Path.GetExtension(FilNam).ToLower
        If CloudSupport.CldExportFilters.Any(Function(Flt) Flt.ToLower.Contains(FilExt)) Then Return "CLD"
        If GridSupport.GrdExportFilters.Any(Function(Flt) Flt.ToLower.Contains(FilExt)) Then Return "GRD"
        If TinSupport.TinExportFilters.Any(Function(Flt) Flt.ToLower.Contains(FilExt)) Then Return "TIN"
        Return ""
    End Function

    ''' <summary>Draws the extents as a closed polyline on the layer ("" = current) with the text in its middle, in the top transaction.</summary>
    Public Sub DrawMapTile(ByVal TilExt As Extents3d, ByVal LayNam As String, ByVal TilTxt As String, ByVal ClrIdx As Integer)
        Dim ActTrx As Transaction = ActDbs.TransactionManager.TopTransaction
        Dim ModSpc As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)
        Dim TilPln As New Polyline
        For Each CrnPnt As Point3d In SupExtExtents3d.Points2D(TilExt)
            TilPln.AddVertexAt(TilPln.NumberOfVertices, New Point2d(CrnPnt.X, CrnPnt.Y), 0, 0, 0)
        Next
        TilPln.Closed = True
        Dim TilMtx As New MText With {.Contents = TilTxt.Replace(vbCrLf, "\P"), .Location = New Point3d((TilExt.MinPoint.X + TilExt.MaxPoint.X) / 2, (TilExt.MinPoint.Y + TilExt.MaxPoint.Y) / 2, 0), .Attachment = AttachmentPoint.MiddleCenter}
        For Each TilEnt As Entity In New Entity() {TilPln, TilMtx}
            If LayNam <> "" Then TilEnt.Layer = LayNam
            If ClrIdx > 0 Then TilEnt.ColorIndex = ClrIdx
            ModSpc.AppendEntity(TilEnt)
            ActTrx.AddNewlyCreatedDBObject(TilEnt, True)
        Next
    End Sub

End Module
