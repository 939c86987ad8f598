Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

''' <summary>
''' Coordinate systems: the drawing's system (its GeoLocationData), the host's catalogue of systems and
''' transforms between two system codes. An empty code means the current drawing's system.
''' </summary>
Public Module Project

    ''' <summary>Details of one system. UniVal is the INSUNITS code of a projected system (0 when geographic).</summary>
    Public Structure PrjDatRec
        Public ValRes As Boolean
        Public AutCod As String
        Public EpsCod As Integer
        Public DesStr As String
        Public SysRef As String
        ''' <summary>"P" projected, "G" geographic.</summary>
        Public SysTyp As String
        Public UniVal As Integer
        Public CrdMin As Point3d
        Public CrdMax As Point3d
    End Structure

    ''' <summary>The current drawing's system code, "" when it has none.</summary>
    Public Function DwgCodeGet() As String
        Dim GeoOid As ObjectId = HostApplicationServices.WorkingDatabase.GeoDataObject
        If GeoOid.IsNull Then Return ""
        Using Trans As Transaction = GeoOid.Database.TransactionManager.StartOpenCloseTransaction
            Dim GeoDat As GeoLocationData = Trans.GetObject(GeoOid, OpenMode.ForRead)
            DwgCodeGet = GeoCoordinateSystem.Create(GeoDat.CoordinateSystem).ID
            Trans.Commit()
        End Using
    End Function

    ''' <summary>Sets the current drawing's system (adds its GeoLocationData when missing); False for an unknown code.</summary>
    Public Function DwgCodeSet(ByVal SysCod As String) As Boolean
        Dim SysDat As PrjDatRec = SystemDetails(SysCod)
        If Not SysDat.ValRes Then Return False
        Dim Dbs As Database = HostApplicationServices.WorkingDatabase
        Using Trans As Transaction = Dbs.TransactionManager.StartTransaction
            Dim GeoDat As GeoLocationData
            If Dbs.GeoDataObject.IsNull Then
                GeoDat = New GeoLocationData With {.BlockTableRecordId = SymbolUtilityServices.GetBlockModelSpaceId(Dbs)}
                GeoDat.PostToDb()
            Else
                GeoDat = Trans.GetObject(Dbs.GeoDataObject, OpenMode.ForWrite)
            End If
            GeoDat.CoordinateSystem = SysDat.AutCod
            Trans.Commit()
        End Using
        Return True
    End Function

    ''' <summary>Details of a system by code ("" = the drawing's); ValRes False when unknown.</summary>
    Public Function SystemDetails(ByVal SysCod As String) As PrjDatRec
        Dim SysDat As New PrjDatRec With {.AutCod = "", .DesStr = "", .SysRef = "", .SysTyp = ""}
        If SysCod = "" Then SysCod = DwgCodeGet()
        Try
            Using GeoSys As GeoCoordinateSystem = GeoCoordinateSystem.Create(SysCod)
                SysDat.AutCod = GeoSys.ID
                SysDat.EpsCod = GeoSys.EpsgCode
                SysDat.DesStr = GeoSys.Description
                SysDat.SysRef = GeoSys.Datum
                SysDat.SysTyp = IIf(GeoSys.Type = GeoCSType.Projected, "P", "G")
                SysDat.UniVal = IIf(GeoSys.Type = GeoCSType.Projected, CInt(GeoSys.Unit), 0)
                Dim SysExt As Extents3d = GeoSys.Extents
                SysDat.CrdMin = SysExt.MinPoint
                SysDat.CrdMax = SysExt.MaxPoint
                SysDat.ValRes = True
            End Using
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
        End Try
        Return SysDat
    End Function

    ''' <summary>One line naming a system: code, EPSG number and description.</summary>
    Public Function DisplayDescription(ByVal SysDat As PrjDatRec) As String
        Return SysDat.AutCod & " (EPSG " & SysDat.EpsCod & ") " & SysDat.DesStr
    End Function

    ''' <summary>Name of a unit code (INSUNITS value of PrjDatRec.UniVal).</summary>
    Public Function UnitName(ByVal UniVal As Integer) As String
        Return CType(UniVal, GeoCSUnit).ToString
    End Function

    ''' <summary>The code of the system with this EPSG number, "" when none.</summary>
    Public Function FindAliasFromEpsg(ByVal EpsCod As Integer) As String
        Return If(GeoCoordinateSystem.CreateAll.Where(Function(Sys) Sys.EpsgCode = EpsCod).Select(Function(Sys) Sys.ID).FirstOrDefault, "")
    End Function

    ''' <summary>The EPSG number of a system code, 0 when unknown.</summary>
    Public Function FindEpsgFromAlias(ByVal SysCod As String) As Integer
        Return SystemDetails(SysCod).EpsCod
    End Function

    ''' <summary>The system code a projection text names (code, XML or WKT), "" when none fits.</summary>
    Public Function EvaluatePrjString(ByVal PrjTxt As String) As String
        Try
            Return GeoCoordinateSystem.Create(PrjTxt).ID
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            Return ""
        End Try
    End Function

    ''' <summary>The system of a data file, from the .prj file beside it; "" when there is none.</summary>
    Public Function FindProjection(ByVal FilNam As String) As String
        Dim PrjFil As String = IO.Path.ChangeExtension(FilNam, ".prj")
        Return If(IO.File.Exists(PrjFil), EvaluatePrjString(IO.File.ReadAllText(PrjFil)), "")
    End Function

    ''' <summary>The system's description as XML ("" when unknown).</summary>
    Public Function XmlInfo(ByVal SysCod As String) As String
        Dim SysDat As PrjDatRec = SystemDetails(SysCod)
        Return If(SysDat.ValRes, GeoCoordinateSystem.Create(SysDat.AutCod).XmlRepresentation, "")
    End Function

    ''' <summary>Lets the user pick a system of the catalogue (the list starts at CurCod); "" when cancelled.</summary>
    Public Function SelectSystem(ByVal CurCod As String) As String
        Dim SysDic As New Dictionary(Of String, String)
        For Each GeoSys In GeoCoordinateSystem.CreateAll.OrderBy(Function(Sys) Sys.ID.ToUpper <> CurCod.ToUpper)
            SysDic.Add(GeoSys.ID, GeoSys.Description)
        Next
        Return GenSelectMod.SelectItem("Select Coordinate System", SysDic, False)
    End Function

    Public Function TransformPoint(ByVal SrcCod As String, ByVal TgtCod As String, ByVal TrnPnt As Point3d) As Point3d
        Return TransformPoints(SrcCod, TgtCod, New List(Of Point3d) From {TrnPnt})(0)
    End Function

    Public Function TransformPoints(ByVal SrcCod As String, ByVal TgtCod As String, ByVal PntLst As List(Of Point3d)) As List(Of Point3d)
        Using GeoTrn As GeoCoordinateTransformer = GeoCoordinateTransformer.Create(SrcCod, TgtCod)
            Return PntLst.Select(Function(Pnt) GeoTrn.TransformPoint(Pnt)).ToList
        End Using
    End Function

    ''' <summary>The box around the four transformed corners.</summary>
    Public Function TransformExtents(ByVal SrcCod As String, ByVal TgtCod As String, ByVal SrcExt As Extents3d) As Extents3d
        Dim MinPnt As Point3d = SrcExt.MinPoint, MaxPnt As Point3d = SrcExt.MaxPoint
        Dim TgtExt As New Extents3d
        For Each Pnt In TransformPoints(SrcCod, TgtCod, New List(Of Point3d) From {MinPnt, MaxPnt,
                New Point3d(MinPnt.X, MaxPnt.Y, MinPnt.Z), New Point3d(MaxPnt.X, MinPnt.Y, MaxPnt.Z)})
            TgtExt.AddPoint(Pnt)
        Next
        Return TgtExt
    End Function

    ''' <summary>Longitude/latitude (X/Y, LL84) to the drawing's system, rounded to DecCnt places (-1: not rounded).</summary>
    Public Function FromLatLon(ByVal LonLat As Point3d, ByVal DecCnt As Integer) As Point3d
        Return FromLatLon(New List(Of Point3d) From {LonLat}, DecCnt)(0)
    End Function

    Public Function FromLatLon(ByVal LonLat As List(Of Point3d), ByVal DecCnt As Integer) As List(Of Point3d)
        Dim PrjPts As List(Of Point3d) = TransformPoints("LL84", DwgCodeGet(), LonLat)
        If DecCnt < 0 Then Return PrjPts
        Return PrjPts.Select(Function(Pnt) New Point3d(Math.Round(Pnt.X, DecCnt), Math.Round(Pnt.Y, DecCnt), Math.Round(Pnt.Z, DecCnt))).ToList
    End Function

End Module
