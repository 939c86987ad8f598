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

    ''' <summary>Whether the symbol's name is xref-dependent ("xref|name").</summary>
    Private Function IsXrefName(ByVal SymNam As String) As Boolean
        Return SymNam.Contains("|")
    End Function

    ''' <summary>The records of the symbol table, opened for read (xref-dependent ones only when IncXrf).</summary>
    Private Function Records(Of T As SymbolTableRecord)(ByVal TblOid As ObjectId, ByVal IncXrf As Boolean) As List(Of T)
        Dim SymTbl As SymbolTable = TblOid.GetObject(OpenMode.ForRead)
        Return SymTbl.Cast(Of ObjectId).Select(Function(I) CType(I.GetObject(OpenMode.ForRead), T)).Where(Function(R) IncXrf OrElse Not IsXrefName(R.Name)).ToList
    End Function

    ''' <summary>The layer names, sorted (frozen and xref-dependent layers only when IncAll).</summary>
    Public Function LayerList(ByVal DwgDbs As Database, ByVal IncAll As Boolean) As List(Of String)
        Return Records(Of LayerTableRecord)(DwgDbs.LayerTableId, IncAll).Where(Function(R) IncAll OrElse Not R.IsFrozen).Select(Function(R) R.Name).OrderBy(Function(N) N).ToList
    End Function

    ''' <summary>The line type names, sorted (xref-dependent ones only when IncXrf).</summary>
    Public Function LtypeList(ByVal DwgDbs As Database, ByVal IncXrf As Boolean) As List(Of String)
        Return Records(Of LinetypeTableRecord)(DwgDbs.LinetypeTableId, IncXrf).Select(Function(R) R.Name).OrderBy(Function(N) N).ToList
    End Function

    ''' <summary>The block names, sorted: layouts and anonymous blocks only when IncAno, xref-dependent ones only when IncXrf.</summary>
    Public Function BlockList(ByVal DwgDbs As Database, ByVal IncAno As Boolean, ByVal IncXrf As Boolean) As List(Of String)
        Return Records(Of BlockTableRecord)(DwgDbs.BlockTableId, IncXrf).Where(Function(R) IncAno OrElse Not R.Name.StartsWith("*")).Select(Function(R) R.Name).OrderBy(Function(N) N).ToList
    End Function

    ''' <summary>Each layer name (sorted) with whether it shows (neither off nor frozen).</summary>
    Public Function LayerVisDictionary(ByVal DwgDbs As Database, ByVal IncXrf As Boolean) As Dictionary(Of String, Boolean)
        Return Records(Of LayerTableRecord)(DwgDbs.LayerTableId, IncXrf).OrderBy(Function(R) R.Name).ToDictionary(Function(R) R.Name, Function(R) Not R.IsOff AndAlso Not R.IsFrozen)
    End Function

    ''' <summary>Layer name by layer id.</summary>
    Public Function LayerNameDictionary(ByVal DwgDbs As Database) As Dictionary(Of ObjectId, String)
        Return Records(Of LayerTableRecord)(DwgDbs.LayerTableId, True).ToDictionary(Function(R) R.ObjectId, Function(R) R.Name)
    End Function

    ''' <summary>Layer id by layer name (names compare without case, as the host's do).</summary>
    Public Function LayerNameReference(ByVal DwgDbs As Database) As Dictionary(Of String, ObjectId)
        Dim RetDic As New Dictionary(Of String, ObjectId)(StringComparer.OrdinalIgnoreCase)
        For Each LayRec As LayerTableRecord In Records(Of LayerTableRecord)(DwgDbs.LayerTableId, True)
            RetDic(LayRec.Name) = LayRec.ObjectId
        Next
        Return RetDic
    End Function

    ''' <summary>The block definition of the name, opened in the mode given (Nothing when there is none).</summary>
    Public Function BlockRecByName(ByVal DwgDbs As Database, ByVal BlkNam As String, ByVal OpnMod As OpenMode) As BlockTableRecord
        Dim BlkTbl As BlockTable = DwgDbs.BlockTableId.GetObject(OpenMode.ForRead)
        If Not BlkTbl.Has(BlkNam) Then Return Nothing
        Return BlkTbl(BlkNam).GetObject(OpnMod)
    End Function

    ''' <summary>A new anonymous block definition ("*Un"), added in the top transaction.</summary>
    <Extension()>
    Public Function BlockAddAnon(ByVal DwgDbs As Database) As BlockTableRecord
        Dim BlkTbl As BlockTable = DwgDbs.BlockTableId.GetObject(OpenMode.ForWrite)
        Dim BlkRec As New BlockTableRecord With {.Name = "*U" & BlkTbl.Cast(Of ObjectId).Count}
        BlkTbl.Add(BlkRec)
        DwgDbs.TransactionManager.TopTransaction.AddNewlyCreatedDBObject(BlkRec, True)
        Return BlkRec
    End Function
End Module
