Imports System.Runtime.CompilerServices
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices

Public Module SupExtDatabase
    ''' <summary>The active drawing's database.</summary>
    Public Function ActDbs() As Database
        Return Application.DocumentManager.MdiActiveDocument.Database
    End Function

    ''' <summary>The model space of the database, opened in the mode given (works with or without a transaction).</summary>
    <Extension()>
    Public Function ModelSpace(ByVal DwgDbs As Database, ByVal OpnMod As OpenMode) As BlockTableRecord
        Return SymbolUtilityServices.GetBlockModelSpaceId(DwgDbs).GetObject(OpnMod)
    End Function

    ''' <summary>Registers the application name for XData (nothing when it is there).</summary>
    <Extension()>
    Public Sub RegAppAdd(ByVal DwgDbs As Database, ByVal AppNam As String)
        Using ActTrn As Transaction = DwgDbs.TransactionManager.StartTransaction()
            Dim AppTbl As RegAppTable = ActTrn.GetObject(DwgDbs.RegAppTableId, OpenMode.ForRead)
            If Not AppTbl.Has(AppNam) Then
                AppTbl.UpgradeOpen()
                Dim AppRec As New RegAppTableRecord With {.Name = AppNam}
                AppTbl.Add(AppRec)
                ActTrn.AddNewlyCreatedDBObject(AppRec, True)
            End If
            ActTrn.Commit()
        End Using
    End Sub

    ''' <summary>The layer of the name, made with the colour index given (-1 or none: white) when it is not there.</summary>
    <Extension()>
    Public Function LayerAdd(ByVal DwgDbs As Database, ByVal LayNam As String, ByVal ClrIdx As Integer) As ObjectId
        Using ActTrn As Transaction = DwgDbs.TransactionManager.StartTransaction()
            Dim LayTbl As LayerTable = ActTrn.GetObject(DwgDbs.LayerTableId, OpenMode.ForRead)
            If LayTbl.Has(LayNam) Then Return LayTbl(LayNam)
            LayTbl.UpgradeOpen()
            Dim LayRec As New LayerTableRecord With {.Name = LayNam}
            If ClrIdx > 0 And ClrIdx < 256 Then LayRec.Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByAci, ClrIdx)
            LayerAdd = LayTbl.Add(LayRec)
            ActTrn.AddNewlyCreatedDBObject(LayRec, True)
            ActTrn.Commit()
        End Using
    End Function

    ''' <summary>Erases the objects.</summary>
    <Extension()>
    Public Sub ObjectErase(ByVal DwgDbs As Database, ByVal OidLst As IEnumerable(Of ObjectId))
        Using ActTrn As Transaction = DwgDbs.TransactionManager.StartTransaction()
            For Each ObjOid As ObjectId In OidLst
                If ObjOid.IsValid AndAlso Not ObjOid.IsErased Then ActTrn.GetObject(ObjOid, OpenMode.ForWrite).Erase()
            Next
            ActTrn.Commit()
        End Using
    End Sub

    ''' <summary>Erases the object.</summary>
    <Extension()>
    Public Sub ObjectErase(ByVal DwgDbs As Database, ByVal ObjOid As ObjectId)
        ObjectErase(DwgDbs, {ObjOid})
    End Sub
End Module
