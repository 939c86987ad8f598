Imports System.IO
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

''' <summary>
''' Borehole support: the borehole block, the layer table of a hole and the files it is read from. The code
''' names no CorePro layout, so a .hol file is read as text: "KEY=VALUE" header lines (NAME, NORTH, EAST,
''' COLLAR ...) and one layer a line "Code,Description,Thick[,Comment]", top down; blank lines and lines
''' starting with # are skipped. A strata table (.cst) holds "Code,Strata" lines.
''' </summary>
Public Module GeoBoreSupport

    ''' <summary>The XData application and extension record name of borehole data.</summary>
    Public Const GeoDatNam As String = "C3DTOOLS_BOREHOLE"

    ''' <summary>An empty layer table of a hole.</summary>
    Public Function NewBoreEmpty() As DataTable
        Dim BorTbl As New DataTable("Borehole")
        For Each ColNam As String In {"Code", "Description", "Thick", "Depth", "Elevation", "Strata", "Split", "Comment"}
            BorTbl.Columns.Add(ColNam, If(ColNam = "Thick" OrElse ColNam = "Depth" OrElse ColNam = "Elevation", GetType(Double), GetType(String)))
        Next
        Return BorTbl
    End Function

    ''' <summary>Defines the borehole block (a circle with NAME and COLLAR attributes) when the drawing lacks it; True when it was added.</summary>
    Public Function CoreBlockCheck() As Boolean
        Using DbTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
            Dim BlkTbl As BlockTable = SupExtDatabase.ActDbs.BlockTableId.GetObject(OpenMode.ForRead)
            If BlkTbl.Has(MapDefault.GeoBorBlk) Then Return False
            Dim BlkRec As New BlockTableRecord With {.Name = MapDefault.GeoBorBlk}
            BlkTbl.UpgradeOpen()
            BlkTbl.Add(BlkRec)
            DbTrn.AddNewlyCreatedDBObject(BlkRec, True)
            BlkRec.AppendEntity(New Circle(Point3d.Origin, Vector3d.ZAxis, 0.5))
            For Each AttTag As String In {"NAME", "COLLAR"}
                Dim AttDef As New AttributeDefinition With {.Position = New Point3d(0.75, If(AttTag = "NAME", 0.1, -0.6), 0), .Tag = AttTag, .Height = 0.5}
                BlkRec.AppendEntity(AttDef)
            Next
            DbTrn.Commit()
        End Using
        Return True
    End Function

    ''' <summary>Reads a CorePro hole: header values into ColDic, layers into LayTbl (depths and elevations down from COLLAR).</summary>
    Public Function CoreProRead(ByVal FilNam As String, ByRef ColDic As Dictionary(Of String, String), ByRef LayTbl As DataTable) As Boolean
        If Not File.Exists(FilNam) Then Return False
        LayTbl = NewBoreEmpty()
        Dim LayRow As New List(Of String())
        For Each RawLin As String In File.ReadAllLines(FilNam).Select(Function(l) l.Trim).Where(Function(l) l <> "" AndAlso Not l.StartsWith("#"))
            If RawLin.Contains("=") Then
                ColDic(SupExtStrings.SplitFirst(RawLin, "=").Trim.ToUpper) = RawLin.Substring(RawLin.IndexOf("=") + 1).Trim
            Else
                LayRow.Add(RawLin.Split(","c).Select(Function(f) f.Trim).ToArray)
            End If
        Next
        If Not ColDic.ContainsKey("NORTH") OrElse Not ColDic.ContainsKey("EAST") Then Return False
        Dim TotDep As Double = 0, ColElv As Double = If(ColDic.ContainsKey("COLLAR"), SupExtStrings.ToDouble(ColDic("COLLAR")), 0)
        For Each LayFld As String() In LayRow.Where(Function(f) f.Length >= 3)
            TotDep += SupExtStrings.ToDouble(LayFld(2))
            LayTbl.Rows.Add(LayFld(0), LayFld(1), SupExtStrings.ToDouble(LayFld(2)), TotDep, ColElv - TotDep, "", "", If(LayFld.Length > 3, LayFld(3), ""))
        Next
        Return True
    End Function

    ''' <summary>Reads a strata table: "Code,Strata" lines into columns Code and Strata.</summary>
    Public Function StrataTableGet(ByVal FilNam As String) As DataTable
        Dim StrTbl As New DataTable("Strata")
        StrTbl.Columns.Add("Code") : StrTbl.Columns.Add("Strata")
        For Each RawLin As String In File.ReadAllLines(FilNam).Where(Function(l) l.Contains(","))
            StrTbl.Rows.Add(SupExtStrings.SplitFirst(RawLin, ",").Trim, RawLin.Substring(RawLin.IndexOf(",") + 1).Trim)
        Next
        Return StrTbl
    End Function

    ''' <summary>Keeps the layer table with the borehole: an extension record GeoDatNam, the column names then one "¦"-joined text a row.</summary>
    Public Sub SetBoreData(ByVal BorOid As ObjectId, ByVal LayTbl As DataTable)
        Dim BorObj As DBObject = BorOid.GetObject(OpenMode.ForWrite)
        BorObj.CreateExtensionDictionary()
        Dim ExtDic As DBDictionary = BorObj.ExtensionDictionary.GetObject(OpenMode.ForWrite)
        Dim DatLst As New List(Of TypedValue) From {New TypedValue(DxfCode.ExtendedDataAsciiString, String.Join("¦", LayTbl.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)))}
        For Each LayRow As DataRow In LayTbl.Rows
            DatLst.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, String.Join("¦", LayRow.ItemArray.Select(Function(v) Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)))))
        Next
        Dim BorRec As New Xrecord With {.Data = New ResultBuffer(DatLst.ToArray)}
        ExtDic.SetAt(GeoDatNam, BorRec)
        BorOid.Database.TransactionManager.TopTransaction.AddNewlyCreatedDBObject(BorRec, True)
    End Sub

End Module
