Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.Settings

''' <summary>Civil surfaces made from files (TIN from LandXML, grid from a DEM file) and their statistics.</summary>
Partial Public Module Surfaces

    ''' <summary>Creates a TIN surface named SurNam (description SurDes) from a LandXML file, in the top transaction.</summary>
    Public Function ImportTin(ByVal FilNam As String, ByVal SurNam As String, ByVal SurDes As String) As ObjectId
        Dim SrcTin As New TinFile
        SrcTin.Import(FilNam)
        Dim SurOid As ObjectId = TinSurface.Create(SurNam, BasicStyleId())
        Dim TinSur As TinSurface = ActDbs.TransactionManager.TopTransaction.GetObject(SurOid, OpenMode.ForWrite)
        TinSur.AddVertices(New Point3dCollection(SrcTin.Points.ToArray))
        TinSur.Description = SurDes
        Return SurOid
    End Function

    ''' <summary>Creates a grid surface named SurNam (description SurDes) from a DEM file (e.g. ESRI ASCII grid), in the top transaction.</summary>
    Public Function ImportGrid(ByVal FilNam As String, ByVal SurNam As String, ByVal SurDes As String) As ObjectId
        Dim SurOid As ObjectId = GridSurface.CreateFromDEM(FilNam, BasicStyleId())
        Dim GrdSur As GridSurface = ActDbs.TransactionManager.TopTransaction.GetObject(SurOid, OpenMode.ForWrite)
        GrdSur.Name = SurNam
        GrdSur.Description = SurDes
        Return SurOid
    End Function

    ''' <summary>Statistics of a surface by name (grid: CellWidth, CellHeight); AllSta is unused here.</summary>
    Public Function GetStatDict(ByVal SurOid As ObjectId, ByVal AllSta As Boolean) As Dictionary(Of String, String)
        Dim StaDic As New Dictionary(Of String, String)
        Using LocTrx As Transaction = ActDbs.TransactionManager.StartTransaction
            Dim CivSur As Surface = LocTrx.GetObject(SurOid, OpenMode.ForRead)
            If TypeOf CivSur Is GridSurface Then
                StaDic("CellWidth") = CType(CivSur, GridSurface).SpacingX.ToString(Globalization.CultureInfo.InvariantCulture)
                StaDic("CellHeight") = CType(CivSur, GridSurface).SpacingY.ToString(Globalization.CultureInfo.InvariantCulture)
            End If
            LocTrx.Commit()
        End Using
        Return StaDic
    End Function

    ''' <summary>The drawing's add-breaklines settings: MidOrd, MaxDis (supplementing distance), WedDis, WedAng.</summary>
    Public Function BreaklineParms() As Dictionary(Of String, Double)
        Dim BrkSet As SettingsCmdAddSurfaceBreaklines = CivilApplication.ActiveDocument.Settings.GetSettings(Of SettingsCmdAddSurfaceBreaklines)()
        Return New Dictionary(Of String, Double) From {{"MidOrd", BrkSet.DataOptions.MidOrdinateDistance.Value}, {"MaxDis", BrkSet.DataOptions.SupplementingDistance.Value},
                                                      {"WedDis", BrkSet.DataOptions.WeedingDistance.Value}, {"WedAng", BrkSet.DataOptions.WeedingAngle.Value}}
    End Function

    ''' <summary>The id of the plain surface style (Null when the drawing has none).</summary>
    Private Function BasicStyleId() As ObjectId
        Dim CivDoc As CivilDocument = CivilApplication.ActiveDocument
        Dim StyNam As String = SurfaceStyleBasic(CivDoc)
        Return If(StyNam Is Nothing, ObjectId.Null, SurfaceStyleDictionary(CivDoc)(StyNam))
    End Function

End Module
