' Reprojects points, extents and drawing entities from one geographic coordinate system to another
' with an AutoCAD coordinate transformer, and adds Civil 3D helpers for sample lines, sample line
' groups and section views. ProjectX builds its transformer and a unit scale factor in the
' constructor, and each transform method calls that one transformer, so the object must stay
' undisposed until its last use. The ComSections module opens objects through ObjectId.GetObject,
' so its callers must already have a transaction running. GetSeriesNames feeds ChooseSeriesName,
' whose result is the group name that GetSampleIds expects.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
''' <summary>
''' Owns one transformer for a fixed source and target system pair, plus the unit ratio between
''' those two systems.
''' </summary>
Public Class ProjectX : Implements IDisposable
    '
    Public Property TruPrj() As Boolean = True
    Public Property Disposed() As Boolean = False
    Private TrnObj As GeoCoordinateTransformer = Nothing
    ''' <summary>
    ''' Stays 1.0 only until the constructor replaces it with the ratio between the source and
    ''' target units.
    ''' </summary>
    Private AvgScl As Double = 1.0
    '
    Protected Overridable Sub Dispose(ByVal Disposing As Boolean)
        ' A second Dispose call is skipped, so the transformer is released at most once, and only
        ' on the explicit Dispose path.
        If Me.Disposed = False Then
            If Disposing = True Then
                If Me.TrnObj IsNot Nothing Then
                    Call Me.TrnObj.Dispose()
                End If
            End If
        End If
        Me.Disposed = True
    End Sub
    '
    Sub New(ByVal SrcNam As String, ByVal TarNam As String)
        ' A bad system name makes Create fail, so the constructor throws and no half-built object
        ' is returned.
        Me.TrnObj = GeoCoordinateTransformer.Create(SrcNam, TarNam)
        ' The two systems are created from the transformer's own IDs only to read their units, and
        ' are disposed right after.
        Dim SrcCsy = GeoCoordinateSystem.Create(Me.TrnObj.SourceCSid)
        Dim TarCsy = GeoCoordinateSystem.Create(Me.TrnObj.TargetCSid)
        ' The unit ratio is computed once here; TransformObjects passes it to SetPoints and
        ' UnitScale returns it.
        Me.AvgScl = SupGenUnits.UnitScale(SrcCsy.Unit, TarCsy.Unit)
        SrcCsy.Dispose() : TarCsy.Dispose()
        Exit Sub
    End Sub
    '
    'Given a working point, calculate GPS coordinates
    '
    Public Function ToLatLon(ByVal WldPnt As Point3d) As Point3d
        Dim PrjPnt = WldPnt
        PrjPnt = Me.TrnObj.TransformPoint(WldPnt)
        Return PrjPnt
    End Function
    '
    'Given a list of working point, calculate GPS coordinates
    '
    Public Function ToLatLon(ByVal WldPts As List(Of Point3d)) As List(Of Point3d)
        Dim PrjPts As New List(Of Point3d)
        ' The list goes through a point collection and back so that the transformer handles all
        ' points in a single call.
        PrjPts = SupExtPntCollection.ToList3D(TrnObj.TransformPoints(SupExtPntCollection.ToCollection(WldPts)))
        Return PrjPts
    End Function
    '
    '   GPS coordinate transformation
    '
    Public Sub TransformList(ByRef PntLst As List(Of Point3d))
        ' Results are written into the caller's list by index, which needs the transformer to
        ' return one point per input, in input order.
        Dim PrjPts = TrnObj.TransformPoints(SupExtPntCollection.ToCollection(PntLst))
        For Idx As Integer = 0 To PntLst.Count - 1
            PntLst(Idx) = PrjPts(Idx)
        Next
        Exit Sub
    End Sub
    '
    '   GPS extents transformation
    '
    Public Sub TransformExtents(ByRef PrjExt As Extents3d)
        ' Extents that fail the validity check are returned unchanged.
        If SupExtExtents3d.IsValid(PrjExt) Then
            Dim PrjPts As New List(Of Point3d)
            PrjPts.Add(PrjExt.MinPoint)
            PrjPts.Add(PrjExt.MaxPoint)
            Me.TransformList(PrjPts)
            ' The box is rebuilt from both transformed corners, because a corner that was the
            ' minimum may no longer be the minimum on every axis. The result spans only those two
            ' points.
            PrjExt = New Extents3d
            PrjExt.AddPoint(PrjPts(0))
            PrjExt.AddPoint(PrjPts(1))
        End If
        Exit Sub
    End Sub

    ''' <summary>
    ''' Returns only the IDs whose geometry was rewritten. Entities with no points, or whose
    ''' SetPoints call returns False, are left out of the result.
    ''' </summary>
    Public Function TransformObjects(ByVal OidLst As List(Of ObjectId)) As List(Of ObjectId)
        Dim ObjPrj As New List(Of ObjectId)
        For Each ObjOid As ObjectId In OidLst
            ' Erased objects are not opened, but entities on locked layers are opened anyway.
            ' Using closes each entity before the next one is opened.
            Using CntObj As Entity = CType(ObjOid.GetObject(OpenMode.ForWrite, False, True), Entity)
                Dim PrjPts = SupExtObjectId.GetPoints(CntObj.ObjectId)
                If PrjPts.Count > 0 Then
                    Me.TransformList(PrjPts)
                    If SupExtObjectId.SetPoints(CntObj.ObjectId, PrjPts, Me.AvgScl) Then
                        ObjPrj.Add(ObjOid)
                    End If
                End If
            End Using
        Next
        Return ObjPrj
    End Function
    '
    '   GPS point transformation
    '
    Public Sub TransformPoint(ByRef TrnPnt As Point3d)
        ' Wraps the point in a one-item list to reuse TransformList. ToLatLon instead calls the
        ' transformer directly.
        Dim PrjPnt As New List(Of Point3d)
        PrjPnt.Add(TrnPnt)
        Me.TransformList(PrjPnt)
        TrnPnt = PrjPnt(0)
        Exit Sub
    End Sub
    '
    '   Transformation by axial value
    '
    Public Sub TransformXYZ(ByRef HorVal As Double, ByRef VerVal As Double, ByRef ElvVal As Double)
        ' The three ByRef values are packed into one point, transformed, and unpacked back into
        ' the same variables.
        Dim OldPnt As New Point3d(HorVal, VerVal, ElvVal)
        Dim NewPnt = Me.TrnObj.TransformPoint(OldPnt)
        HorVal = NewPnt.X
        VerVal = NewPnt.Y
        ElvVal = NewPnt.Z
    End Sub
    '
    '   Unit scaling
    '
    Public Function UnitScale() As Double
        Return Me.AvgScl
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Passing True makes the protected overload release the transformer.
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
        Exit Sub
    End Sub
End Class
''' <summary>
''' Thin wrappers over Civil 3D sample line groups, sample lines and section views, addressed by
''' ObjectId.
''' </summary>
Module ComSections
    '
    Public Structure SampleInfo
        Public AliOid As ObjectID
        Public NamStr As String
        Public DesStr As String
        Public SerNam As String
        Public StaVal As Double
        Public BegOfs As Double
        Public EndOfs As Double
        Public BegPnt As Point3d
        Public CenPnt As Point3d
        Public EndPnt As Point3d
    End Structure
    '
    Public Function GetSampleName(ByVal SmpOid As ObjectId) As String
        ' Needs the ID to be a sample line, or the cast fails.
        Dim SmpObj = CType(SmpOid.GetObject(OpenMode.ForRead), Autodesk.Civil.DatabaseServices.SampleLine)
        Return SmpObj.Name
    End Function

    ''' <summary>
    ''' Maps each station to a sample line ID. The SortedDictionary orders stations ascending, and
    ''' its entries are then copied into the returned dictionary in ascending order, or descending
    ''' when SrtRev is True.
    ''' </summary>
    Public Function GetSampleIds(ByVal AliOid As ObjectId, ByVal SerNam As String, Optional ByVal SrtRev As Boolean = False) As Dictionary(Of Double, ObjectId)
        '
        Dim SerDic = New SortedDictionary(Of Double, ObjectId)
        '
        Dim AliObj = CType(AliOid.GetObject(OpenMode.ForRead), Autodesk.Civil.DatabaseServices.Alignment)
        For Each LinId In AliObj.GetSampleLineGroupIds
            Dim LinObj = CType(CType(LinId, ObjectId).GetObject(OpenMode.ForRead), Autodesk.Civil.DatabaseServices.SampleLineGroup)
            If LinObj.Name.ToUpper = SerNam.ToUpper Then
                For Each SmpId In LinObj.GetSampleLineIds
                    Dim SmpObj = CType(CType(SmpId, ObjectId).GetObject(OpenMode.ForRead), Autodesk.Civil.DatabaseServices.SampleLine)
                    ' Keys are stations, so only the first sample line at a given station is
                    ' kept. Groups whose names match without regard to case are
                    ' merged into one result.
                    If Not SerDic.ContainsKey(SmpObj.Station) Then SerDic.Add(SmpObj.Station, CType(SmpId, ObjectId))
                Next
            End If
        Next
        '
        Dim SrtDic As New Dictionary(Of Double, ObjectId)
        If SrtRev = False Then
            For Each kvp In SerDic
                SrtDic.Add(kvp.Key, kvp.Value)
            Next
        Else
            ' Stations and IDs are reversed as two parallel lists, which keeps each pair aligned.
            ' For stations 0, 20 and 40, the entries are added as 40, 20, 0.
            Dim SrtStaLst As New List(Of Double)
            Dim SrtOidLst As New List(Of ObjectId)
            For Each kvp In SerDic
                SrtStaLst.Add(kvp.Key) : SrtOidLst.Add(kvp.Value)
            Next
            SrtStaLst.Reverse() : SrtOidLst.Reverse()
            For Idx = 0 To SrtStaLst.Count - 1
                SrtDic.Add(SrtStaLst(Idx), SrtOidLst(Idx))
            Next
        End If
        '
        Return SrtDic
    End Function

    Public Function GetSamplePoints(ByVal SmpOid As ObjectId, Optional ByVal FltPts As Boolean = False) As List(Of Point3d)
        Dim SmpLst As New List(Of Point3d)
        Dim SmpObj = CType(SmpOid.GetObject(OpenMode.ForRead), Autodesk.Civil.DatabaseServices.SampleLine)
        Dim SmpPts = SmpObj.Vertices
        For Each SmpPt In SmpPts
            If FltPts = False Then
                SmpLst.Add(SmpPt.Location)
            Else
                ' Each location passes through a 2D point and back, so none of the vertex
                ' elevation survives in the result.
                SmpLst.Add(SupExtPoint2d.To3D(SupExtPoint3d.To2D(SmpPt.Location)))
            End If
        Next
        Return SmpLst
    End Function

    Public Sub SetSampleInfo(ByVal PrcEnt As Entity, ByVal SmpInf As ComSections.SampleInfo)
    End Sub

    ''' <summary>
    ''' Opens the sample line for write and replaces its name.
    ''' </summary>
    Public Sub SetSampleName(ByVal SmpOid As ObjectID, ByVal NewNam As String)
        Dim SmpObj = CType(SmpOid.GetObject(OpenMode.ForWrite), Autodesk.Civil.DatabaseServices.SampleLine)
        SmpObj.Name = NewNam
        Return
    End Sub
    
    ''' <summary>
    ''' Replaces the geometry of a sample line while keeping its ObjectId and name. Any Z values in
    ''' the input are dropped, because vertices are stored as 2D points.
    ''' </summary>
    Public Sub SetSamplePoints(ByVal SmpOid As ObjectId, ByVal PntLst As List(Of Point3d))
        Dim SmpObj = CType(SmpOid.GetObject(OpenMode.ForWrite), Autodesk.Civil.DatabaseServices.SampleLine)
        Dim VtxCol As New Point2dCollection
        For Each Pnt3D In PntLst
            VtxCol.Add(New Point2d(Pnt3D.X, Pnt3D.Y))
        Next
        ' The new line gets a temporary name, and takes the old name only after the old line is
        ' erased, so the two never carry the same name at the same moment.
        Dim NewNam As String = SupExtDateTime.DateTimeKey(Nothing)
        Dim NewOid = Autodesk.Civil.DatabaseServices.SampleLine.Create(NewNam, SmpObj.GroupId, VtxCol)
        Dim NewObj = CType(NewOid.GetObject(OpenMode.ForWrite), Autodesk.Civil.DatabaseServices.SampleLine)
        ' After the swap, SmpOid refers to the new line, so existing references to that ID see the
        ' new geometry. SmpObj still holds the old line, which is why its name can be read next.
        NewObj.SwapIdWith(SmpOid, True, True)
        Dim OldNam = SmpObj.Name
        SmpObj.Erase()
        NewObj.Name = OldNam
        Return
    End Sub

    ''' <summary>
    ''' Collects the names of every group on the alignment, sorted, so that ChooseSeriesName numbers
    ''' them in a stable order.
    ''' </summary>
    Public Function GetSeriesNames(ByVal AliOid As ObjectId) As List(Of String)
        Dim SerLst As New List(Of String)
        Dim AliObj = CType(AliOid.GetObject(OpenMode.ForRead), Autodesk.Civil.DatabaseServices.Alignment)
        For Each LinId In AliObj.GetSampleLineGroupIds
            Dim LinObj = CType(CType(LinId, ObjectId).GetObject(OpenMode.ForRead), Autodesk.Civil.DatabaseServices.SampleLineGroup)
            SerLst.Add(LinObj.Name)
        Next
        SerLst.Sort()
        Return SerLst
    End Function

    Public Function GetSeriesStations(ByVal CenNam As String, ByVal SerNam As String) As List(Of Double)
        Dim StaLst As New List(Of Double)
        StaLst.Sort()
        Return StaLst
    End Function
    '
    Public Structure SectionInfo
        ''' <summary>
        ''' Holds the same fields as SampleInfo, plus an elevation range.
        ''' </summary>
        Public AliOid As ObjectID
        Public NamStr As String
        Public DesStr As String
        Public SerNam As String
        Public StaVal As Double
        Public BegOfs As Double
        Public EndOfs As Double
        Public BegPnt As Point3d
        Public CenPnt As Point3d
        Public EndPnt As Point3d
        Public MinElv As Double
        Public MaxElv As Double
    End Structure
    '
    Public Structure SectViewData
        ''' <summary>
        ''' Holds one section view's settings. ViewSetParameters writes back every field except
        ''' GeoMin, GeoMax and ValRes.
        ''' </summary>
        Public NamStr As String
        Public DesStr As String
        Public OidVal As Objectid
        Public ElvMin As Double
        Public ElvMax As Double
        Public GeoMin As Point3d
        Public GeoMax As Point3d
        Public OfsLft As Double
        Public OfsRgt As Double
        Public ValRes As Boolean
    End Structure
    '
    Public Sub ViewSetAutoStatus(ByVal VueOid As Objectid, ByVal NewSta As Boolean)
        Dim VueObj = CType(VueOid.GetObject(OpenMode.ForWrite), Autodesk.Civil.DatabaseServices.SectionView)
        VueObj.IsElevationRangeAutomatic = NewSta
        VueObj.IsOffsetRangeAutomatic = NewSta
        Exit Sub
    End Sub

    Public Function ViewGetParameters(ByVal VueOid As ObjectID) As SectViewData
        Dim DatRec As New SectViewData
        Dim VueObj = CType(VueOid.GetObject(OpenMode.ForRead), Autodesk.Civil.DatabaseServices.SectionView)
        DatRec.NamStr = VueObj.Name
        DatRec.DesStr = VueObj.Description
        DatRec.OidVal = VueObj.ObjectId
        DatRec.ElvMin = VueObj.ElevationMin
        DatRec.ElvMax = VueObj.ElevationMax
        DatRec.GeoMin = VueObj.GeometricExtents.MinPoint
        DatRec.GeoMax = VueObj.GeometricExtents.MaxPoint
        DatRec.OfsLft = VueObj.OffsetLeft
        DatRec.OfsRgt = VueObj.OffsetRight
        ' This is always True here, because any failure while reading throws instead of returning
        ' a record.
        DatRec.ValRes = True
        Return DatRec
    End Function

    ''' <summary>
    ''' Returns one point list per section on the view's sample line, keeping only X and Y of each
    ''' section point.
    ''' </summary>
    Public Function ViewGetPoints(ByVal VueOid As ObjectID) As List(Of List(Of Point2d))
        Dim ValLst As New List(Of List(Of Point2d))
        Dim VueObj = CType(VueOid.GetObject(OpenMode.ForWrite), Autodesk.Civil.DatabaseServices.SectionView)
        Dim SmpObj = CType(VueObj.SampleLineID.GetObject(OpenMode.ForRead), Autodesk.Civil.DatabaseServices.SampleLine)
        Dim SmpCol = SmpObj.GetSectionIds
        For Each SmpOid In SmpCol
            Dim SmpSec = CType(CType(SmpOid, ObjectID).GetObject(OpenMode.ForRead), Autodesk.Civil.DataBaseServices.Section)
            Dim PntLst As New List(Of Point2d)
            For Each SmpPnt In SmpSec.SectionPoints
                PntLst.Add(New Point2d(SmpPnt.Location.X, SmpPnt.Location.Y))
            Next
            ValLst.Add(PntLst)
        Next
        Return ValLst
    End Function
    '
    Public Function ViewGetSelection(Optional ByVal GetAll As Boolean = False) As List(Of SectViewData)
        'Pick vues
        Dim VuePik As New List(Of SectViewData)
        ' The DXF start name limits the selection to section view objects.
        Dim DxfLst As New List(Of TypedValue)
        DxfLst.Add(New TypedValue(DxfCode.Start, "AECC_GRAPH_SECTION_VIEW"))
        Dim SelFtr As New SelectionFilter(DxfLst.ToArray)
        Dim SelRes As PromptSelectionResult = Nothing
        If GetAll = True Then
            ' With GetAll set, the whole drawing is selected without a prompt. Otherwise the user
            ' picks objects.
            SelRes = SupExtEditor.ActEdt.SelectAll(SelFtr)
        Else
            SelRes = SupExtEditor.ActEdt.GetSelection(SelFtr)
        End If
        ' If the prompt is cancelled or finds nothing, an empty list is returned.
        If SelRes.Status = PromptStatus.OK Then
            For Each VueOid In SelRes.Value.GetObjectIds
                Dim SectDat = ViewGetParameters(VueOid)
                If SectDat.ValRes = True Then VuePik.Add(SectDat)
            Next
        End If
        Return VuePik
    End Function
    '
    Public Sub ViewSetParameters(ByVal DatRec As SectViewData)
        ' Writes name, description, elevation range and offset range back to the view named by
        ' OidVal.
        Dim VueObj = CType(DatRec.OidVal.GetObject(OpenMode.ForWrite), Autodesk.Civil.DatabaseServices.SectionView)
        VueObj.Name = DatRec.NamStr
        VueObj.Description = DatRec.DesStr
        VueObj.ElevationMin = DatRec.ElvMin
        VueObj.ElevationMax = DatRec.ElvMax
        VueObj.OffsetLeft = DatRec.OfsLft
        VueObj.OffsetRight = DatRec.OfsRgt
        Return
    End Sub
    '
    Public Function ChooseSeriesName(ByVal AliOid As ObjectID) As String
        '
        Dim SerNam As String = ""
        ' Returns an empty string when there are no groups or the prompt is cancelled. A single
        ' group is chosen without asking. With groups A, B and C, the prompt lists "1. A" to "3.
        ' C", and entering 2 returns B.
        Dim SerNdx As Integer = 0
        Dim SerLst = GetSeriesNames(AliOid)
        '
        If SerLst.Count > 1 Then
            For Each SerItm In SerLst
                SupExtEditor.EchoString(SupExtEditor.ActEdt, Format(SerNdx + 1, "") + ". " + SerItm, True)
                SerNdx += 1 : Next
            Dim PrmPti As New Autodesk.AutoCAD.EditorInput.PromptIntegerOptions(vbCrLf + "DS> Process Group:") : With PrmPti
                ' Zero and negative values are refused, and the limit equals the count, so only
                ' listed numbers are accepted. Pressing Enter picks entry 1.
                .AllowZero = False : .AllowNegative = False : .UpperLimit = SerLst.Count
                .DefaultValue = 1 : .UseDefaultValue = True : End With
            Dim ResPti = SupExtEditor.ActEdt.GetInteger(PrmPti)
            If ResPti.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK Then
                ' Entries are numbered from 1, so the index is shifted down by one. The prompt
                ' caps the value at the list count, so the index stays in range.
                SerNam = SerLst(ResPti.Value - 1)
            End If
        ElseIf SerLst.Count = 1 Then
            SerNam = SerLst(0)
        End If
        '
        Return SerNam
        '
    End Function
End Module    
