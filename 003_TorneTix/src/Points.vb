Imports System.Text.RegularExpressions
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD

Imports Autodesk.Civil
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.Settings
Imports Autodesk.Civil.DatabaseServices.Styles

''' <summary>
''' ObjectId.GetObject opens through the database's top transaction, so every member here that calls
''' it needs a transaction already running in the caller.
''' </summary>
Partial Public Module Points
    'COGO Point General Subs and Structures

    Public Const PntGrpTmp As String = "TempPointGroup"

    Private PntFmt As Boolean = False                               ' Point Format is on $X+Y+Z or does FullDesc use Variable such as Point, Description, etc...

    Private DesReg As Boolean = False                               ' Description Replacement is on $X+Y+Z or is the regular expression option ON

    Public AutDic As New Dictionary(Of String, PointFormat)    ' Dictionary of Autoformat Styles

    Public DesDic As New Dictionary(Of String, String)          ' Dictionary used for Description  Replacement

    ''' <summary>
    ''' ValPik is True once a prompt produced a usable location. PntOid stays null when a pick found
    ''' no point.
    ''' </summary>
    Public Structure PickPoint
        Public PntNam As String
        Public PntLoc As Point3d
        Public PntOid As ObjectId
        Public ValPik As Boolean
    End Structure

    ''' <summary>
    ''' In the auto-format file SclFac is stored before RotAng, the reverse of the field order here.
    ''' </summary>
    Public Structure PointFormat
        Public VisSta As String
        Public InsLay As String
        Public InsCol As String
        Public PntLay As String
        Public ElvLay As String
        Public DesLay As String
        Public RotAng As Double
        Public SclFac As Double

        'VisibilityStatus
        'InsertionLayer
        'InsertionColor
        'PointsLayer
        'ElevationLayer
        'DescriptionLayer
        'RotationAngle
        'ScaleFactor
    End Structure

    ' Adds Point to $D+AutoCad and returns Point ObjectId to $I+List(ObjectId)

    Public Function Add(ByRef PntLst As List(Of SurveyPoint), ByVal IgnExi As Boolean, Optional PntGrp As String = "") As List(Of ObjectId)
        ' Creates or updates each SurveyPoint, writes its custom properties and returns the
        ' ObjectIds in list order. Optionally adds the resulting names or numbers to PntGrp.
        Dim AddOids As List(Of ObjectId) = New List(Of ObjectId)              ' Add Object Ids List
        Dim AddPnams As List(Of String) = New List(Of String)              ' Add Point List
        Dim ActUdps As UDPClassificationCollection                         ' Active Classifications
        Dim ActCps As CogoPointCollection
        Dim AddXprs As Boolean
        Dim ExtLst As Dictionary(Of String, UDP) = New Dictionary(Of String, UDP)          ' List of Extended Data Fields Key = ClassificationName|Property Name Content = UDP
        Dim ExtTyp As Dictionary(Of String, Type)           ' Types Found in Extended Data Fields

        ActUdps = UDPClassificationCollection.GetPointUDPClassifications(ActDbs)
        ActCps = CivilApplication.ActiveDocument.CogoPoints

        ExtTyp = Analyze(PntLst)

        'Find if there are any Extended Data Fields

        AddXprs = PointList.HasExtended(PntLst)

        ' Check to see if extended data field loop is required

        If AddXprs Then

            For EdfNdx As Integer = 0 To PntLst.Count - 1

                If Not PntLst(EdfNdx).Extended Is Nothing Then
                    ' There are Extended Data fields for this point

                    For Each EdfEty As KeyValuePair(Of String, Type) In ExtTyp
                        Dim EdfCls As String = "Unclassified"           ' Property Classification
                        Dim EdfPro As String = EdfEty.Key

                        ' Keys of the form "Classification|Property" split into both parts. Keys
                        ' without "|" go into the "Unclassified" classification.
                        If EdfPro.Contains("|") Then
                            EdfCls = SplitFirst(EdfPro, "|")
                            EdfPro = SplitLast(EdfPro, "|")
                        End If

                        ' Check to see if Extended Data Field is already present

                        If Not ExtLst.ContainsKey(EdfEty.Key.ToUpper) Then
                            ' Extended Data Field has not been added as yet

                            '  Check to see if Classification already exists

                            If Not ActUdps.Contains(EdfCls) Then
                                ' The Classification has not been added yet, so Add it !

                                ActUdps.Add(EdfCls)
                            End If

                            ' Get Current Classification

                            Dim EdfUdc As UDPClassification = ActUdps(EdfCls)

                            Dim FndVar As Boolean = False       ' Found Variable

                            ' Property names are matched ignoring case, so an existing property is
                            ' reused instead of being created again.
                            For Each EdfUdp As UDP In EdfUdc.UDPs

                                If Not EdfUdp Is Nothing Then

                                    If EdfUdp.Name.ToUpper.Equals(EdfPro.ToUpper) Then
                                        'Found Property
                                        If Not ExtLst.ContainsKey(EdfEty.Key.ToUpper) Then
                                            ExtLst.Add(EdfEty.Key.ToUpper, EdfUdp)
                                        End If
                                        FndVar = True
                                        Exit For
                                    End If
                                End If
                            Next


                            If Not FndVar Then
                                ' Extended Data Variable has yet to be added

                                Try
                                    ' Only Double, Integer and String properties are created, and
                                    ' any exception during creation is ignored.
                                    Select Case EdfEty.Value
                                        Case GetType(Double)
                                            Dim TmpAtt As AttributeTypeInfoDouble
                                            TmpAtt = New AttributeTypeInfoDouble(EdfPro.ToUpper)
                                            TmpAtt.Description = ""
                                            TmpAtt.DefaultValue = 0
                                            TmpAtt.UseDefaultValue = False

                                            Dim EdfUdp As UDPDouble     ' Extended Data Variable

                                            EdfUdp = EdfUdc.CreateUDP(TmpAtt)
                                            ExtLst.Add(EdfEty.Key.ToUpper, EdfUdp)

                                        Case GetType(Integer)
                                            ' Variable is of type Int

                                            Dim TmpAti As AttributeTypeInfoInt
                                            TmpAti = New AttributeTypeInfoInt(EdfPro.ToUpper)
                                            TmpAti.Description = ""
                                            TmpAti.DefaultValue = 0
                                            TmpAti.UseDefaultValue = False

                                            Dim EdfUdp As UDPInteger       ' Extended Data Variable
                                            EdfUdp = EdfUdc.CreateUDP(TmpAti)
                                            ExtLst.Add(EdfEty.Key.ToUpper, EdfUdp)

                                        Case GetType(String)
                                            ' Variable is of Type String

                                            Dim TmpAts As AttributeTypeInfoString
                                            TmpAts = New AttributeTypeInfoString(EdfPro.ToUpper)
                                            TmpAts.Description = ""
                                            TmpAts.DefaultValue = String.Empty
                                            ' String properties use an empty default, while the
                                            ' numeric ones above keep UseDefaultValue off.
                                            TmpAts.UseDefaultValue = True

                                            Dim EdfUdp As UDPString         ' Extended Data Variable
                                            EdfUdp = EdfUdc.CreateUDP(TmpAts)
                                            ExtLst.Add(EdfEty.Key.ToUpper, EdfUdp)
                                    End Select

                                Catch ex As System.Exception
                                End Try
                            End If
                        End If
                    Next

                    AddXprs = True           ' Variables have been analyzed, added and are fully formed
                End If
            Next

        End If

        ' Start Point Creation Process

        Dim UseNam As Boolean = PntUseNam       ' Create Points using Names, as opposed to Numbers

        For Each WrkSvy As SurveyPoint In PntLst
            Dim AddOid As ObjectId      ' Used for Aded ObjectId
            Dim WrkCgo As CogoPoint     ' CogoPoint Object

            ' A point that already has an ObjectId is updated in place; only a null ObjectId
            ' creates a new COGO point.
            AddOid = WrkSvy.ObjectId
            ' A point already in the drawing under that name or number is updated, or skipped with IgnExi.
            If AddOid.IsNull AndAlso WrkSvy.Point <> "<Auto>" Then AddOid = GetPoint(WrkSvy.Point).ObjectId
            If IgnExi AndAlso Not AddOid.IsNull Then Continue For

            ' The True argument asks Civil 3D to give the new point the next point number.
            If AddOid.IsNull Then
                ' ObjectId is NULL (does not exist). Must ADD

                AddOid = ActCps.Add(WrkSvy.Location, True)
            End If

            WrkCgo = AddOid.GetObject(OpenMode.ForWrite)

            ' Coordinates are written after creation, so an existing point is also moved to the
            ' supplied values.
            WrkCgo.Northing = WrkSvy.Northing
            WrkCgo.Easting = WrkSvy.Easting
            WrkCgo.Elevation = WrkSvy.Elevation

            If Not WrkSvy.Layer Is Nothing Then
                WrkCgo.LayerId = LayerAdd(ActDbs, WrkSvy.Layer, -1)
            End If

            WrkCgo.RawDescription = WrkSvy.RawDescription

            ' Check to see if the name or number is to be used

            If WrkSvy.Point = "<Auto>" Then
                ' Auto Naming is the way to go

                If UseNam Then
                    ' Use Point Name

                    AddPnams.Add(WrkCgo.PointName)
                Else
                    ' Use Point Number

                    AddPnams.Add(WrkCgo.PointNumber)
                End If

            ElseIf UseNam Then

                ' Use Point Name

                WrkCgo.PointName = WrkSvy.Point
                AddPnams.Add(WrkSvy.Point)
            ElseIf IsNumeric(WrkSvy.Point) Then

                ' Use Point Number

                Dim PntNum As UInt32 = WrkSvy.Point

                ' Only a changed number is written, and an unchanged one is left alone.
                If Not WrkCgo.PointNumber.Equals(PntNum) Then
                    ' Update Point Name to Supplied Value

                    WrkCgo.PointNumber = PntNum
                End If

                ' The text comes from the converted number, so a supplied "007" is recorded as
                ' "7". A non-numeric Point while numbers are in use keeps the assigned number and
                ' adds nothing to the group list.
                AddPnams.Add(PntNum.ToString)
            End If

            ' Now Check for Extended data

            If AddXprs AndAlso Not WrkSvy.Extended Is Nothing Then
                ' Additional Variables have been found. Get Collection

                Dim EdfInd As Dictionary(Of String, String)

                EdfInd = WrkSvy.Extended

                For Each EdfEty As KeyValuePair(Of String, String) In EdfInd
                    Dim EdfCls As String = "Unclassified"           ' Property Classification
                    Dim EdfPro As String = EdfEty.Key
                    Dim EdfVal As String = EdfEty.Value

                    If EdfPro.Contains("|") Then
                        EdfCls = SplitFirst(EdfPro, "|")
                        EdfPro = SplitLast(EdfPro, "|")
                    End If

                    ' Get Current Classification

                    Dim EdfUdc As UDPClassification = ActUdps(EdfCls)   ' Classification of Variable

                    ' Every key in a point's Extended must also be a key of ExtTyp, or this lookup
                    ' throws.
                    Dim EdfTyp As Type = ExtTyp(EdfEty.Key)

                    ' Values whose type is not Double, Integer or String are not written to the
                    ' point.
                    Select Case EdfTyp
                        Case GetType(Double)
                            ' Update Variable as Type Double

                            Dim SetDbl As UDPDouble = ExtLst(EdfEty.Key.ToUpper)
                            WrkCgo.SetUDPValue(SetDbl, ToDouble(EdfVal))

                        Case GetType(Integer)
                            ' Update Variable as Type Integer

                            Dim SetInt As UDPInteger = ExtLst(EdfEty.Key.ToUpper)
                            WrkCgo.SetUDPValue(SetInt, ToInteger(EdfVal))

                        Case GetType(String)
                            ' Update Variable as Type String

                            Dim SetStg As UDPString = ExtLst(EdfEty.Key.ToUpper)
                            WrkCgo.SetUDPValue(SetStg, EdfVal)
                    End Select
                Next
            End If

            AddOids.Add(WrkCgo.ObjectId)
        Next

        ' Check to see if a specific group needs to be filled with points
        If IsValid(PntGrp) AndAlso Not PntGrp.ToUpper = "_ALL POINTS" Then
            ' Find Group to Add Points to

            GroupAdd(PntGrp)
            ' The group step is skipped for an empty name and for "_All Points" in any case.
            ' GroupAdd creates the group only when it is missing.
            GroupPointsAdd(PntGrp, AddPnams)
        End If

        Return AddOids
    End Function

    ' Deletes COGO Point provided the Point ObjectId into $O+ObjectId

    Public Sub Delete(ByVal PntOid As ObjectId)
        ' Description = Deletes COGO Point provided the Point ObjectId into $O+ObjectId

        Dim ActEnt As Autodesk.AutoCAD.DatabaseServices.Entity

        ' Opening for write fails when the point's layer is locked.
        ActEnt = PntOid.GetObject(OpenMode.ForWrite)
        ActEnt.Erase()
    End Sub
    ' Adds Points to DataGridView Control

    Public Sub FillGrid(ByRef WrkGrd As DataGridView, ByRef PntLst As List(Of SurveyPoint))
        ' Description = Adds Points to DataGridView Control
        Dim DesCol As Integer   ' Description Column
        Dim EltCol As Integer   ' Elevation Column
        Dim EstCol As Integer   ' Easting Column
        Dim NthCol As Integer   ' Northing Column
        Dim PntCol As Integer   ' Point Name or Numnber Column

        ' An empty list leaves the grid, its rows and its columns untouched.
        If PntLst.Count > 0 Then

            WrkGrd.SuspendLayout()
            WrkGrd.Rows.Clear()
            WrkGrd.Columns.Clear()

            PntCol = -1
            ' The Point column type follows PntUseNam, so it holds integers for numbers and text
            ' for names.
            If PntUseNam Then
                ' Use Names

                PntCol = ColumnAdd(WrkGrd, "Point", GetType(String), 5, "")
            Else
                ' Use Numebrs

                PntCol = ColumnAdd(WrkGrd, "Point", GetType(Integer), 6, "")
            End If

            NthCol = ColumnAdd(WrkGrd, "Northing", GetType(Double), 6, "0.000")
            EstCol = ColumnAdd(WrkGrd, "Easting", GetType(Double), 6, "0.000")
            EltCol = ColumnAdd(WrkGrd, "Elevation", GetType(Double), 6, "0.00")
            DesCol = ColumnAdd(WrkGrd, "Description", GetType(String), 4, "")

            WrkGrd.Columns(DesCol).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill

            Dim RowNdx As Integer = 0 ' Row Index
            Dim GrdRow As DataGridViewRow   ' Single DataGridView Row

            ' All rows are added in one call and then filled by index, which keeps RowNdx in step
            ' with PntLst.
            WrkGrd.Rows.Add(PntLst.Count)

            For Each SvyPnt As SurveyPoint In PntLst
                ' Loop through all points and fill grid

                GrdRow = WrkGrd.Rows(RowNdx)
                ' The ObjectId in Tag ties each row back to its drawing point.
                GrdRow.Tag = SvyPnt.ObjectId

                'Point Number

                If IsNumeric(SvyPnt.Point) Then
                    GrdRow.Cells(PntCol).Value = ToInteger(SvyPnt.Point)
                Else
                    GrdRow.Cells(PntCol).Value = SvyPnt.Point
                End If

                'Northing 

                GrdRow.Cells(NthCol).Value = SvyPnt.Northing

                'Easting

                GrdRow.Cells(EstCol).Value = SvyPnt.Easting

                'Elevation

                GrdRow.Cells(EltCol).Value = SvyPnt.Elevation

                'Descrtion

                GrdRow.Cells(DesCol).Value = SvyPnt.RawDescription

                RowNdx += 1
            Next

            ' Clearing CurrentCell leaves no cell selected after the fill.
            WrkGrd.CurrentCell = Nothing
            WrkGrd.AutoResizeColumns()
            WrkGrd.ResumeLayout()
        End If
    End Sub
    ' Gets Names of All Points

    Public Function GetAll() As List(Of SurveyPoint)
        ' Description = Gets Names of All Points into $O+List(String)

        Dim AllPnts As List(Of SurveyPoint) = New List(Of SurveyPoint)
        Dim WinFlt As SelectionFilter
        Dim TypLst As List(Of TypedValue) = New List(Of TypedValue)

        ' The DXF start name AECC_COGO_POINT restricts the selection to COGO points.
        TypLst.Add(New TypedValue(DxfCode.Start, "AECC_COGO_POINT"))

        WinFlt = New SelectionFilter(TypLst.ToArray)

        Dim SelRes As PromptSelectionResult = ActEdt.SelectAll(WinFlt)

        ' Any status other than OK, including no match, returns an empty list.
        If SelRes.Status = PromptStatus.OK Then
            ' Found Something

            Dim WrkOids As ObjectId() = SelRes.Value.GetObjectIds
            Dim CgoPnt As CogoPoint

            For Each PntOid As ObjectId In WrkOids
                CgoPnt = PntOid.GetObject(OpenMode.ForRead)
                AllPnts.Add(Cogo2Survey(CgoPnt))
            Next

        End If

        AllPnts.Sort(AddressOf SvyPntComp)

        Return AllPnts
    End Function

    Public Function GetCrossing(ByVal ChkExt As Extents3d) As List(Of SurveyPoint)
        ' Gets Names of All Points within Extent

        Dim AllPnts As List(Of SurveyPoint) = New List(Of SurveyPoint)
        Dim WinFlt As SelectionFilter
        Dim TypLst As List(Of TypedValue) = New List(Of TypedValue)

        TypLst.Add(New TypedValue(DxfCode.Start, "AECC_COGO_POINT"))

        WinFlt = New SelectionFilter(TypLst.ToArray)
        ' Crossing selection only finds entities visible in the current view, so points outside it
        ' are not returned.
        Dim SelRes As PromptSelectionResult = ActEdt.SelectCrossingWindow(ChkExt.MinPoint, ChkExt.MaxPoint, WinFlt)

        If SelRes.Status = PromptStatus.OK Then
            ' Found Something

            Dim WrkOids As ObjectId() = SelRes.Value.GetObjectIds
            Dim CgoPnt As CogoPoint

            For Each PntOid As ObjectId In WrkOids
                CgoPnt = PntOid.GetObject(OpenMode.ForRead)
                AllPnts.Add(Cogo2Survey(CgoPnt))
            Next

        End If

        AllPnts.Sort(AddressOf SvyPntComp)

        Return AllPnts
    End Function
    ' Gets Points in Group Named

    Public Function GetGroup(ByVal GrpNam As String) As List(Of SurveyPoint)
        ' Description = Gets Point Number of Points into $O+ within the Group Named $I+Point Group Name
        Dim AllPids As List(Of SurveyPoint) = New List(Of SurveyPoint)   ' All Point SurveyPoint(s)
        Dim FndGid As ObjectId              ' Found Group ObjectId
        Dim PntGrp As PointGroup            ' Found Point Group

        Dim PntNums As List(Of UInt32)      ' Point Numbers
        Dim PntOid As ObjectId
        Dim PntsCgo As CogoPointCollection  ' COGO Points Collection
        Dim WrkPnt As CogoPoint

        If IsValid(GrpNam) Then
            ' The Group Name is Valid

            'Check to see if _All Points is to be returned

            If GrpNam.ToUpper = "_ALL POINTS" Then

                ' "_All Points" is matched in any case and served from a drawing-wide selection
                ' instead of the group.
                AllPids = GetAll()
            Else
                'Find Point Group ObjectId using $I+Group Name

                FndGid = CivilApplication.ActiveDocument.PointGroups.Item(GrpNam)

                ' Members are fetched by point number, with one lookup per point.
                If FndGid.IsValid Then
                    ' The Group Exists

                    PntGrp = FndGid.GetObject(OpenMode.ForRead)

                    ' Get Point Numbers in Group

                    PntNums = New List(Of UInt32)(PntGrp.GetPointNumbers)

                    PntsCgo = CivilApplication.ActiveDocument.CogoPoints

                    For Each PntNum As UInt32 In PntNums
                        ' Loop through all Points

                        PntOid = PntsCgo.GetPointByPointNumber(PntNum)

                        WrkPnt = PntOid.GetObject(OpenMode.ForRead)

                        AllPids.Add(Cogo2Survey(WrkPnt))
                    Next

                End If
            End If

            AllPids.Sort(AddressOf SvyPntComp)

        End If

        Return AllPids
    End Function

    ' Gets Names of Points

    Public Function GetList(ByVal NumLst As List(Of String)) As List(Of SurveyPoint)
        Dim PntLst As List(Of SurveyPoint) = New List(Of SurveyPoint)

        PntLst.Sort(AddressOf SvyPntComp)

        Return PntLst
    End Function
    ' Gets Next Point Number from $D+AutoCAD Drawing

    Public Function GetNext() As Integer
        ' Description = Gets Next Point Number from $D+AutoCAD Drawing into $O+Integer

        Dim LasPnt As Long = 0  ' Last Point Number

        If CivilApplication.ActiveDocument.PointGroups.Count > 0 Then
            ' There are Point Groups

            Dim PntGid As ObjectId = CivilApplication.ActiveDocument.PointGroups("_All Points")

            If PntGid.IsValid Then
                ' Point Group is Valid

                Dim PntGrp As PointGroup = PntGid.GetObject(OpenMode.ForRead)
                Dim PntNums As List(Of UInt32) = New List(Of UInt32)(PntGrp.GetPointNumbers)

                If PntNums.Count > 0 Then
                    ' There are Points in Drawing

                    PntNums.Sort()
                    ' The highest number plus one is returned, so gaps are not reused: numbers 3,
                    ' 7 and 10 give 11. A drawing without groups or points gives 1.
                    LasPnt = PntNums(PntNums.Count - 1)
                End If
            End If
        End If

        Return LasPnt + 1
    End Function
    ' Gets Next Point Numbers in Drawing

    Public Function GetNumbers() As List(Of Integer)
        ' Description = Gets Next Point Numbers in Drawing into $O+List(Integer)

        Dim AllPnts As List(Of Integer) = New List(Of Integer)      ' All COGO Point Numbers

        If CivilApplication.ActiveDocument.PointGroups.Count > 0 Then
            ' There are Point Groups

            Dim PntGid As ObjectId = CivilApplication.ActiveDocument.PointGroups("_All Points")

            If PntGid.IsValid Then
                ' Point Group is Valid

                Dim PntGrp As PointGroup = PntGid.GetObject(OpenMode.ForRead) ' All Point Group
                Dim PntNums As List(Of UInt32) = New List(Of UInt32)(PntGrp.GetPointNumbers)

                For Each CogNum As UInt32 In PntNums
                    AllPnts.Add(CogNum)
                Next

            End If
        End If

        AllPnts.Sort()
        Return AllPnts
    End Function
    ' Finds COGO Point given the Point Name or Number

    Public Function GetPoint(ByVal PntNam As String) As SurveyPoint
        ' Description = Finds COGO Point given the Point Name or Number into $O+SurveyPoint

        Dim CogPnt As SurveyPoint = New SurveyPoint
        Dim PntGid As ObjectId = CivilApplication.ActiveDocument.PointGroups.Item("_All Points")    ' Point Group

        If PntGid.IsValid Then
            ' Point Group is Valid

            Dim PntGrp As PointGroup = PntGid.GetObject(OpenMode.ForRead)
            Dim PntNums As List(Of UInt32) = New List(Of UInt32)(PntGrp.GetPointNumbers)
            Dim PntsCgo As CogoPointCollection         ' COGO Points Collection

            PntsCgo = CivilApplication.ActiveDocument.CogoPoints

            ' Every point is scanned in turn. Names compare ignoring case, and numbers compare as
            ' exact text, so "007" never matches point 7.
            For Each PntNum As UInt32 In PntNums
                ' Loop through all Points

                Dim CgoPnt As CogoPoint         ' COGO Point Object
                Dim FndPnt As Boolean = False   ' Found Point is True
                Dim PntOid As ObjectId          ' COGO Point ObjectId

                PntOid = PntsCgo.GetPointByPointNumber(PntNum) ' Get COGO Point ObjectId

                CgoPnt = PntOid.GetObject(OpenMode.ForRead) ' COGO Point object

                If PntUseNam Then
                    ' Compare Point Names

                    FndPnt = CgoPnt.PointName.ToUpper = PntNam.ToUpper
                Else
                    ' Compare Point Numbers

                    FndPnt = CgoPnt.PointNumber.ToString() = PntNam
                End If

                If FndPnt Then
                    CogPnt = Cogo2Survey(CgoPnt)
                    CogPnt.IsValid = True
                    Exit For
                End If

            Next
        End If

        ' When nothing matches, a new SurveyPoint is returned and IsValid is not set here.
        Return CogPnt
    End Function
    ' Finds Symbols used by visible Point Markers

    Public Function GetSymbols() As Dictionary(Of String, Integer)
        Dim WinFlt As SelectionFilter
        Dim TypLst As List(Of TypedValue)
        Dim UseDic As SortedDictionary(Of String, Integer) = New SortedDictionary(Of String, Integer)
        Dim SelRes As PromptSelectionResult

        TypLst = New List(Of TypedValue)
        TypLst.Add(New TypedValue(DxfCode.Start, "AECC_COGO_POINT"))

        WinFlt = New SelectionFilter(TypLst.ToArray)
        SelRes = ActEdt.SelectAll(WinFlt)

        If SelRes.Status = PromptStatus.OK Then
            ' Found Something

            Dim WrkOids As ObjectId() = SelRes.Value.GetObjectIds
            Dim CogPnt As CogoPoint

            For Each PntOid As ObjectId In WrkOids
                CogPnt = PntOid.GetObject(OpenMode.ForRead)
                ' Points without a valid style, or whose marker is not a symbol, are not counted.
                If CogPnt.StyleId.IsValid Then
                    Dim PntSty As PointStyle = CogPnt.StyleId.GetObject(OpenMode.ForRead)

                    If PntSty.MarkerType = PointMarkerDisplayType.UseSymbol Then
                        ' using Symbol

                        Dim FndSym As String = PntSty.MarkerSymbolName.ToUpper

                        ' Symbol names are upper-cased, so names differing only in case share one
                        ' count.
                        If Not UseDic.ContainsKey(FndSym) Then
                            UseDic.Add(FndSym, 1)
                        Else
                            UseDic(FndSym) += 1
                        End If
                    End If
                End If
            Next
        End If

        Dim RetDic As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)

        For Each UseEnt As KeyValuePair(Of String, Integer) In UseDic
            RetDic.Add(UseEnt.Key, UseEnt.Value)
        Next

        Return RetDic
    End Function


    ''' <summary>
    ''' Extended always returns a dictionary and never Nothing, so this gives True for any non-empty
    ''' list and False only for an empty one.
    ''' </summary>
    Public Function HasExtended(ByVal PntLst As List(Of CogoPoint)) As Boolean
        ' Finds out if any of the points in the list provided have extended Data

        Dim RetVal As Boolean = False

        For Each CogPnt As CogoPoint In PntLst
            If Not Extended(CogPnt) Is Nothing Then
                RetVal = True
                Exit For
            End If
        Next

        Return RetVal
    End Function
    ' Locates the Position of a Point Name

    Public Function LocationOf(ByVal PntLst As List(Of CogoPoint), ByVal FndPnt As String) As Point3d
        Dim UseLoc As Point3d = New Point3d

        For PntNdx As Integer = 0 To PntLst.Count - 1
            ' Loop for all points

            If PntLst(PntNdx).PointName.Equals(FndPnt) Then
                ' Name matching is exact and case-sensitive. When nothing matches, the origin
                ' (0,0,0) is returned, which cannot be told apart from a real point there.
                UseLoc = PntLst(PntNdx).Location
                Exit For
            End If
        Next

        Return UseLoc
    End Function
    ' Re-locates Point given SurveyPoint used

    Public Function Relocate(ByRef SvyPnt As SurveyPoint) As Boolean
        Dim RetVal As Boolean = False

        ' Erased points are skipped without error.
        If Not SvyPnt.ObjectId.IsErased Then
            ' Can still find ObjectId

            Dim WrkEnt As Autodesk.AutoCAD.DatabaseServices.Entity = SvyPnt.ObjectId.GetObject(OpenMode.ForRead)
            ' The layer is checked on a read-open first, because opening a point for write on a
            ' locked layer throws.
            Dim WrkLyr As LayerTableRecord = WrkEnt.LayerId.GetObject(OpenMode.ForRead)

            If Not WrkLyr.IsLocked Then
                ' Layer is not locked
                Dim WrkPnt As CogoPoint = SvyPnt.ObjectId.GetObject(OpenMode.ForWrite)

                Try
                    ' Points flagged IsSurveyPoint are not moved.
                    If Not WrkPnt.IsSurveyPoint Then
                        ' Only change non-survey points
                        WrkPnt.Northing = SvyPnt.Northing
                        WrkPnt.Easting = SvyPnt.Easting
                        WrkPnt.Elevation = SvyPnt.Elevation
                        RetVal = True
                    End If
                Finally
                    If Not WrkPnt Is Nothing Then
                        WrkPnt.Dispose()
                    End If
                End Try
            End If
            WrkEnt.Dispose()
        End If

        Return RetVal
    End Function

    ' Re-locates Points, given a list of SurveyPoint

    Public Function Relocate(ByRef PntLst As List(Of SurveyPoint)) As Boolean
        ' Re-locates Points, given a list of SurveyPoint

        Dim PntRes As List(Of Boolean) = New List(Of Boolean)

        For Each SvyPnt As SurveyPoint In PntLst
            ' Loop through all Survey Points and relocate

            PntRes.Add(Relocate(SvyPnt))
        Next
        Return AllTrue(PntRes)
    End Function
    ' Selects Single Point by Picking

    Public Function SelectPoint(ByVal PmtStr As String, ByVal BasPnt As Point3d) As PickPoint
        Dim PntOpt As PromptPointOptions
        Dim PntRes As PromptPointResult
        Dim PckPnt As PickPoint

        PckPnt = New PickPoint
        PntOpt = New PromptPointOptions(vbCrLf & PmtStr)
        PntOpt.AllowNone = False
        ' Arbitrary input lets the user type a point number at the point prompt, and it arrives as
        ' a Keyword result.
        PntOpt.AllowArbitraryInput = True

        If IsValid(BasPnt) Then
            PntOpt.BasePoint = BasPnt
            PntOpt.UseBasePoint = True
        End If

        PntRes = ActEdt.GetPoint(PntOpt)

        If PntRes.Status = PromptStatus.Keyword Then
            ' Capture Number

            If IsValid(PntRes.StringResult) Then
                ' Need to convert to Number

                If IsNumeric(PntRes.StringResult) Then
                    ' Capture Number
                    Dim PntNum As Integer
                    ' Numeric text is converted to Integer, so "12.5" rounds to 12.
                    PntNum = PntRes.StringResult
                    Dim ActCivDoc As CivilDocument = CivilApplication.ActiveDocument
                    Dim Db As Database = Application.DocumentManager.MdiActiveDocument.Database
                    ' The read goes through the top transaction, so one must already be open.
                    Dim Trans As Transaction = Db.TransactionManager.TopTransaction

                    ' An unknown number leaves ValPik False and the other fields at their
                    ' defaults.
                    If CivilApplication.ActiveDocument.CogoPoints.Contains(PntNum) Then
                        ' Point exists 
                        Dim EnterPoint As CogoPoint = Trans.GetObject(ActCivDoc.CogoPoints.GetPointByPointNumber(PntNum), OpenMode.ForRead)
                        PckPnt.PntOid = EnterPoint.ObjectId
                        PckPnt.PntLoc = EnterPoint.Location
                        PckPnt.PntNam = PntRes.StringResult

                        PckPnt.ValPik = True
                    End If
                End If
            End If
        ElseIf PntRes.Status = PromptStatus.OK Then
            ' Point will be selected as a Crossing

            PckPnt.PntLoc = PntRes.Value
            ' A pick counts as valid even with no point nearby: PntNam stays "<Pick>", PntLoc is
            ' the picked location and PntOid stays null.
            PckPnt.PntNam = "<Pick>"
            PckPnt.ValPik = True

            ' The search square extends PickSize on each side of the pick, with Z flattened to 0.
            ' For a size of 0.5 at (10,20) the window runs from (9.5,19.5) to (10.5,20.5).
            Dim SelSiz As Double = PickSize(ActEdt) * 1.0       ' Size of Pick Area
            Dim EntMin As Point3d = New Point3d(PntRes.Value.X - SelSiz, PntRes.Value.Y - SelSiz, 0.0)
            Dim EntMax As Point3d = New Point3d(PntRes.Value.X + SelSiz, PntRes.Value.Y + SelSiz, 0.0)
            Dim EntExt As Extents3d
            Dim CrsLst As List(Of SurveyPoint)  '  List of points that cross the Selection Area
            Dim CrsVal As Double = Double.MaxValue       ' Distance to Point

            EntExt = New Extents3d(EntMin, EntMax)
            CrsLst = GetCrossing(EntExt)

            If CrsLst.Count > 0 Then
                For Each CrsPnt As SurveyPoint In CrsLst

                    Dim NewVal As Double = Distance(PntRes.Value, CrsPnt.Location, False)

                    ' The closest point inside the window wins, and on equal distance the first
                    ' one found is kept.
                    If NewVal < CrsVal Then
                        PckPnt.PntOid = CrsPnt.ObjectId
                        PckPnt.PntLoc = CrsPnt.Location
                        PckPnt.PntNam = CrsPnt.Point
                        PckPnt.ValPik = True
                        CrsVal = NewVal
                    End If
                Next
            End If
        End If

        Return PckPnt
    End Function

    ' Multiple Selection Module

    Public Function SelectPoints(Optional ByVal SubOpt As String = "") As List(Of SurveyPoint)
        Dim SelPnts As List(Of SurveyPoint) = New List(Of SurveyPoint)

        ' An empty SubOpt prompts for a keyword with Drawing as the default. A cancelled prompt
        ' leaves SubOpt empty, so the result is an empty list.
        If SubOpt = "" Then
            ' Do Selection Prompts

            Dim KwdOpt As PromptKeywordOptions  ' Selection Prompt
            Dim SelRes As PromptResult

            KwdOpt = New PromptKeywordOptions(vbCrLf & "DS> Select Points:")

            With KwdOpt.Keywords
                .Add("All")
                .Add("Drawing")
                .Add("Group")
                .Add("Numbers")
                .Add("Select")
                .Default = "Drawing"
            End With

            SelRes = ActEdt.GetKeywords(KwdOpt)

            If SelRes.Status = PromptStatus.OK Or SelRes.Status = PromptStatus.Keyword Then
                SubOpt = SelRes.StringResult
            End If
        End If

        ' Save Pick Style

        Dim PkStvr As Integer = Application.GetSystemVariable("PICKSTYLE")
        Dim DrgDbs As Database

        ' PICKSTYLE 0 turns off group and associative hatch selection so that picks return single
        ' points. The saved value is restored after the transaction.
        Application.SetSystemVariable("PICKSTYLE", 0)
        DrgDbs = Application.DocumentManager.MdiActiveDocument.Database

        ' Only read access happens inside, so disposing the transaction without Commit loses
        ' nothing.
        Using DrgTrn As Transaction = DrgDbs.TransactionManager.StartTransaction()
            Select Case SubOpt
                Case "All"
                    ' All the points in the Drawing

                    Dim PntOid As ObjectId
                    Dim CogPnt As CogoPoint


                    For Each PntOid In CivilApplication.ActiveDocument.CogoPoints
                        CogPnt = DrgTrn.GetObject(PntOid, OpenMode.ForRead)
                        SelPnts.Add(Cogo2Survey(CogPnt))
                    Next

                Case "Drawing"

                    Dim WinFlt As SelectionFilter
                    Dim TypLst As List(Of TypedValue)
                    Dim SelRes As PromptSelectionResult


                    TypLst = New List(Of TypedValue)
                    TypLst.Add(New TypedValue(DxfCode.Start, "AECC_COGO_POINT"))

                    WinFlt = New SelectionFilter(TypLst.ToArray)
                    SelRes = ActEdt.GetSelection(WinFlt)

                    If SelRes.Status = PromptStatus.OK Then
                        ' Found Something
                        Dim WrkOids As ObjectId() = SelRes.Value.GetObjectIds
                        Dim CogPnt As CogoPoint

                        For Each PntOid As ObjectId In WrkOids
                            CogPnt = DrgTrn.GetObject(PntOid, OpenMode.ForRead)
                            SelPnts.Add(Cogo2Survey(CogPnt))
                        Next
                    End If

                Case "Group"
                    ' Selection by Point Groups Named

                    Dim StgOpt As PromptStringOptions
                    Dim StgRes As PromptResult

                    StgOpt = New PromptStringOptions(vbCrLf & "DS> Group Name:")
                    StgOpt.AllowSpaces = True
                    StgRes = ActEdt.GetString(StgOpt)

                    If StgRes.Status = PromptStatus.OK Then
                        ' Check to find if it Group Exists

                        If Contains(GroupNames(), StgRes.StringResult, True) Then
                            SelPnts = GetGroup(StgRes.StringResult)
                        End If
                    End If

                Case "Numbers"
                    ' Selection by Point Number

                    Dim Pn1Opt As PromptIntegerOptions
                    Dim Pn1Res As PromptIntegerResult
                    Dim Pn2Opt As PromptIntegerOptions
                    Dim Pn2Res As PromptIntegerResult

                    Pn1Opt = New PromptIntegerOptions(vbCrLf & "DS> Begin Number:")
                    ' Zero and negative numbers are refused by the prompt.
                    Pn1Opt.AllowZero = False
                    Pn1Opt.AllowNegative = False
                    Pn1Res = ActEdt.GetInteger(Pn1Opt)

                    If Pn1Res.Status = PromptStatus.OK Then
                        Pn2Opt = New PromptIntegerOptions(vbCrLf & "DS> Ending Number:")
                        Pn2Opt.AllowZero = False
                        Pn2Opt.AllowNegative = False
                        Pn2Res = ActEdt.GetInteger(Pn2Opt)

                        If Pn2Res.Status = PromptStatus.OK Then
                            ' Create List from point numbers

                            Dim PntOid As ObjectId
                            Dim CogPnt As CogoPoint
                            Dim PntNum As Integer

                            For Each PntOid In CivilApplication.ActiveDocument.CogoPoints
                                CogPnt = DrgTrn.GetObject(PntOid, OpenMode.ForRead)
                                PntNum = CogPnt.PointNumber

                                If Between(PntNum, Pn1Res.Value, Pn2Res.Value) Then
                                    SelPnts.Add(Cogo2Survey(CogPnt))
                                End If
                            Next
                        End If
                    End If

                Case "Select"
                    ' Group Selection

                    Dim SelNam As String = ""
                    Dim SltLst As List(Of String) = GroupNames()

                    ' GroupNames always holds "_All Points", so a count of 1 means no other group
                    ' name was found and that group is chosen without asking.
                    If SltLst.Count = 1 Then
                        ' Only one binding considered automatic

                        SelNam = SltLst(0)
                        EchoString(ActEdt, "DS> Only one group found, selection automatic !", True)
                    Else
                        ' Build Dictionary

                        Dim GrpDic As Dictionary(Of String, String) = New Dictionary(Of String, String)

                        ' GrpDic pairs each name with its group description, and a repeated name
                        ' keeps its first entry.
                        For Each GrpNam As String In GroupNames()
                            If Not GrpDic.ContainsKey(GrpNam) Then
                                GrpDic.Add(GrpNam, GroupDescGet(GrpNam))
                            End If
                        Next

                        SelNam = SelectItem("Select Group", GrpDic, False)
                    End If

                    If IsValid(SelNam) Then
                        ' Get List of Points

                        SelPnts = GetGroup(SelNam)
                    End If

                Case Else
                    ' No selection return empty list

            End Select
        End Using

        ' Restore Pick Style
        Application.SetSystemVariable("PICKSTYLE", PkStvr)

        ' Every branch returns its points sorted by SvyPntComp.
        SelPnts.Sort(AddressOf SvyPntComp)

        Return SelPnts
    End Function
    ' Sets Point Label Parameters

    Public Sub SetLabelParm(ByVal SvyPnt As SurveyPoint, ByVal NewLoc As Point3d, ByVal NewRot As Double)
        Dim CgoPnt As CogoPoint

        CgoPnt = SvyPnt.ObjectId.GetObject(OpenMode.ForWrite)
        ' The label location is reset before the new one is set. A NewRot of exactly -1 keeps the
        ' current rotation.
        CgoPnt.ResetLabelLocation()
        CgoPnt.LabelLocation = NewLoc
        If Not NewRot.Equals(-1) Then
            CgoPnt.LabelRotation = NewRot
        End If
    End Sub
    ' Sets Next Point Number in $D+AutoCAD Drawing

    Public Sub SetNext(ByVal SetVal As Integer)
        ' Description = Sets Next Point Number in $D+AutoCAD Drawing, given $I+Point Number

        Dim CivilObj As CivilDocument = CivilApplication.ActiveDocument
        Dim PntSet As SettingsCmdCreatePoints = CivilObj.Settings.GetSettings(Of SettingsCmdCreatePoints)()

        ' This sets the next number the point creation settings will hand out.
        PntSet.PointIdentity.NextPointNumber.Value = SetVal
    End Sub
    ' Sets Point Elevation

    Public Sub SetElevation(ByRef SvyPnt As SurveyPoint, ByVal NewElv As Double)
        ' Description = Sets the Elevation of a COGO Point given the COGO Survey Point and new Elevation

        Dim CgoPnt As CogoPoint

        CgoPnt = SvyPnt.ObjectId.GetObject(OpenMode.ForWrite)
        CgoPnt.Elevation = NewElv
    End Sub
    ' Sets Point Rotation

    Public Sub SetRotation(ByVal SvyPnt As SurveyPoint, ByVal NewRot As Double)
        Dim CgoPnt As CogoPoint

        CgoPnt = SvyPnt.ObjectId.GetObject(OpenMode.ForWrite)
        ' Label location, rotation and label are reset first, then the label and the marker get
        ' the same rotation.
        CgoPnt.ResetLabelLocation()
        CgoPnt.ResetLabelRotation()
        CgoPnt.ResetLabel()
        CgoPnt.LabelRotation = NewRot
        CgoPnt.MarkerRotation = NewRot
    End Sub
    ' Sets Scale of Points List 
    Public Function SetScale(ByRef PntLst As List(Of SurveyPoint), ByVal NewScl As Double) As Boolean
        ' Description = Sets Scale of Points List 

        Dim RetVal As Boolean = False

        Return True
    End Function

    ' Updates Selected Point from Survey Point

    Public Sub Update(ByVal SvyPnt As SurveyPoint)
        Dim CgoPnt As CogoPoint

        CgoPnt = SvyPnt.ObjectId.GetObject(OpenMode.ForWrite)

        ' Northing, easting, elevation and raw description are overwritten. Layer, name and custom
        ' properties are not touched.
        CgoPnt.Northing = SvyPnt.Northing
        CgoPnt.Easting = SvyPnt.Easting
        CgoPnt.Elevation = SvyPnt.Elevation
        CgoPnt.RawDescription = SvyPnt.RawDescription
    End Sub
    ' Updates Selectedv Point from Survey Point List
    Public Function Update(ByRef PntLst As List(Of SurveyPoint)) As Boolean
        Dim RetVal As Boolean = True

        For Each SvyPnt As SurveyPoint In PntLst
            Update(SvyPnt)
        Next

        Return RetVal
    End Function
    ' Reads an Autoformat Table

    Public Function AutoFormatRead(ByRef UseDic As Dictionary(Of String, PointFormat), ByVal FilNam As String) As Boolean
        Dim RetVal As Boolean = False

        If System.IO.File.Exists(FilNam) Then
            UseDic.Clear()

            ' AutoFormatWrite uses the same Encoding.Default, so the "¦" separator reads back on
            ' the same machine.
            Using FilStr As IO.StreamReader = New IO.StreamReader(FilNam, System.Text.Encoding.Default)
                ' The two header lines written by AutoFormatWrite are read and skipped. A file
                ' holding only those lines yields an empty table and still returns True.
                Dim TblTtl As String = FilStr.ReadLine 'Get Title
                Dim TblVer As String = FilStr.ReadLine 'Get File Version

                Do While FilStr.Peek() >= 0 'Read the File while not EOF
                    Dim RawLin As String = FilStr.ReadLine
                    ' Each record needs at least nine "¦"-separated fields: key, visibility,
                    ' insertion layer, insertion colour, point layer, elevation layer, description
                    ' layer, scale, rotation. A shorter record throws when the missing index is
                    ' read.
                    Dim ParLst As List(Of String) = New List(Of String)(RawLin.Split(New Char() {"¦"})) ' Parsed Fields list

                    If Not UseDic.ContainsKey(ParLst(0)) Then
                        Dim TblFmt As PointFormat   ' Table Point Format

                        ' Strings

                        TblFmt.VisSta = ParLst(1)
                        TblFmt.InsLay = ParLst(2)
                        TblFmt.InsCol = ParLst(3)
                        TblFmt.PntLay = ParLst(4)
                        TblFmt.ElvLay = ParLst(5)
                        TblFmt.DesLay = ParLst(6)
                        ' Scale comes before rotation in the file. Both are converted from text
                        ' with the current culture, which matches the ToString used by
                        ' AutoFormatWrite.
                        TblFmt.SclFac = ParLst(7)
                        TblFmt.RotAng = ParLst(8)

                        UseDic.Add(ParLst(0), TblFmt)
                    End If
                Loop
                FilStr.Close()

                RetVal = True
            End Using
        End If

        Return RetVal
    End Function
    ' Writes auto Format Table to A file

    Public Function AutoFormatWrite(ByVal UseDic As Dictionary(Of String, PointFormat), ByVal FilNam As String) As Boolean
        Dim RetVal As Boolean = False

        Using FilStr As IO.StreamWriter = New IO.StreamWriter(FilNam, False, System.Text.Encoding.Default)
            FilStr.WriteLine("Auto Format Table")
            FilStr.WriteLine("1.0")

            ' Write Autoformat Records

            For Each UseEnt As KeyValuePair(Of String, PointFormat) In UseDic
                FilStr.Write(UseEnt.Key)
                FilStr.Write("¦")
                FilStr.Write(UseEnt.Value.VisSta)
                FilStr.Write("¦")
                FilStr.Write(UseEnt.Value.InsLay)
                FilStr.Write("¦")
                FilStr.Write(UseEnt.Value.InsCol)
                FilStr.Write("¦")
                FilStr.Write(UseEnt.Value.PntLay)
                FilStr.Write("¦")
                FilStr.Write(UseEnt.Value.ElvLay)
                FilStr.Write("¦")
                FilStr.Write(UseEnt.Value.DesLay)
                FilStr.Write("¦")
                FilStr.Write(UseEnt.Value.SclFac.ToString)
                FilStr.Write("¦")
                FilStr.Write(UseEnt.Value.RotAng.ToString)
                FilStr.WriteLine()
            Next

            FilStr.Close()

            RetVal = True
        End Using

        Return RetVal
    End Function

    ' Parses a Raw Description using the Description Replacement Table

    Public Function FullDescParse(ByVal RawDes As String) As String
        ' The raw text is returned unchanged when DesDic is empty.
        Dim FulDes As String = RawDes       ' Full Description

        If DesDic.Count > 0 Then
            ' Check to see if there are Description Replacment Text

            Dim WrkDes As String = RawDes       ' Work Description

            If Not DesReg Then
                ' Just perform straight replacement
                For Each RepDes As KeyValuePair(Of String, String) In DesDic
                    WrkDes = WrkDes.Replace(RepDes.Key, RepDes.Value)
                Next
            Else
                ' Use Regular Expressions

                For Each RepDes As KeyValuePair(Of String, String) In DesDic
                    ' Keys are regular expression patterns matched ignoring case, and values may
                    ' use substitutions such as "$1".
                    WrkDes = Regex.Replace(WrkDes, RepDes.Key, RepDes.Value, RegexOptions.IgnoreCase)
                Next
            End If
            FulDes = WrkDes
        End If

        Return FulDes
    End Function

    ' Reads the Description Replacement Table

    Public Function FullDescRead(ByRef UseDic As Dictionary(Of String, String), ByVal FilNam As String) As Boolean
        Dim RetVal As Boolean = False

        If System.IO.File.Exists(FilNam) Then
            UseDic.Clear()

            Using FilStr As IO.StreamReader = New IO.StreamReader(FilNam, System.Text.Encoding.Default)
                ' Both header lines written by FullDescWrite are skipped here.
                Dim TblTtl As String = FilStr.ReadLine 'Get Title
                Dim TblVer As String = FilStr.ReadLine 'Get File Version

                Do While FilStr.Peek() >= 0 'Read the File while not EOF
                    Dim RawLin As String = FilStr.ReadLine
                    ' Only the first two "|" parts are used: "A|B|C" gives key "A" and value "B",
                    ' and a line with no "|" throws on ParLst(1).
                    Dim ParLst As List(Of String) = New List(Of String)(RawLin.Split(New Char() {"|"})) ' Parsed Fields list

                    ' The first occurrence of a key wins, and later duplicates are ignored.
                    If Not UseDic.ContainsKey(ParLst(0)) Then
                        UseDic.Add(ParLst(0), ParLst(1))
                    End If
                Loop
                FilStr.Close()

                RetVal = True
            End Using
        End If

        Return RetVal
    End Function
    ' Writes the Description Replacement Table

    Public Function FullDescWrite(ByVal UseDic As Dictionary(Of String, String), ByVal FilNam As String) As Boolean
        Dim RetVal As Boolean = False

        Using FilStr As IO.StreamWriter = New IO.StreamWriter(FilNam, False, System.Text.Encoding.Default)
            FilStr.WriteLine("Description Replacement Table")
            FilStr.WriteLine("-----------------------------")

            ' Write Description Replacement Records

            For Each UseEnt As KeyValuePair(Of String, String) In UseDic
                ' A key or value containing "|" does not read back intact, because FullDescRead
                ' splits on that character.
                FilStr.WriteLine(UseEnt.Key + "|" + UseEnt.Value)
            Next

            FilStr.Close()

            RetVal = True
        End Using

        Return RetVal
    End Function

    ' Adds Group to Group Lists

    Public Function GroupAdd(ByVal GrpNam As String) As Boolean
        Dim RetVal As Boolean = False

        ' Returns True only when a new group was created. An existing name, found ignoring case,
        ' is left alone.
        If Not GrpNam = "_All Points" Then
            ' Group Name is Valid for add

            If GroupObjectId(GrpNam).IsNull Then
                CivilApplication.ActiveDocument.PointGroups.Add(GrpNam)
                RetVal = True
            End If
        End If

        Return RetVal
    End Function
    ' Copies Group to New Group Name
    Public Function GroupCopy(ByVal SrcNam As String, ByVal NewNam As String) As Boolean
        Dim RetVal As Boolean = False
        Dim SrcOid As ObjectId = GroupObjectId(SrcNam)
        Dim TarOid As ObjectId = GroupObjectId(NewNam)

        If SrcOid.IsValid Then

            If TarOid.IsNull Then
                ' Target Group is not present

                TarOid = CivilApplication.ActiveDocument.PointGroups.Add(NewNam)
            End If

            Dim SrcGrp As PointGroup = SrcOid.GetObject(OpenMode.ForRead)
            Dim TarGrp As PointGroup = TarOid.GetObject(OpenMode.ForWrite)

            ' An existing target group has its query replaced by the source query.
            TarGrp.SetQuery(SrcGrp.GetQuery)
            RetVal = True
        End If

        Return RetVal
    End Function

    ' Deletes Group from Group Lists

    Public Function GroupDelete(ByVal GrpNam As String) As Boolean
        Dim RetVal As Boolean = False

        If Not GrpNam = "_All Points" Then
            ' Group Name is Valid for delete

            If GroupObjectId(GrpNam).IsValid Then
                CivilApplication.ActiveDocument.PointGroups.Remove(GrpNam)
                RetVal = True
            End If
        End If

        Return RetVal
    End Function
    ' Gets Description of Group

    Public Function GroupDescGet(ByVal GrpNam As String) As String
        Dim GrpDes As String = ""       ' Group name

        If Not GrpNam = "_All Points" Then
            ' Group Name is Valid for Change

            Dim PntGid As ObjectId = GroupObjectId(GrpNam)

            If PntGid.IsValid Then
                ' Found Group Name

                Dim PntGrp As PointGroup = PntGid.GetObject(OpenMode.ForRead)

                GrpDes = PntGrp.Description
            End If
        End If

        Return GrpDes
    End Function

    ' Sets Description of Group to New Description

    Public Sub GroupDescSet(ByVal GrpNam As String, ByVal NewDes As String)

        If Not GrpNam = "_All Points" Then
            ' Group Name is Valid for Change

            Dim PntGid As ObjectId = GroupObjectId(GrpNam)

            If PntGid.IsValid Then
                ' Found Group Name

                Dim PntGrp As PointGroup = PntGid.GetObject(OpenMode.ForWrite)

                PntGrp.Description = NewDes
            End If
        End If
    End Sub
    ' Create Dynamic Group for operation
    Public Function GroupMakeTemp() As Boolean
        Dim RetVal As Boolean = False
        Dim WinFlt As SelectionFilter
        Dim TypLst As List(Of TypedValue)
        Dim SelRes As PromptSelectionResult

        TypLst = New List(Of TypedValue)

        TypLst.Add(New TypedValue(DxfCode.Start, "AECC_COGO_POINT"))

        WinFlt = New SelectionFilter(TypLst.ToArray)
        SelRes = ActEdt.GetSelection(WinFlt)

        If SelRes.Status = PromptStatus.OK Then
            ' Found Something

            Dim PltLst As List(Of String) = New List(Of String)
            Dim UseNam As Boolean = PntUseNam  ' Find if Point Numbers or Point Names are used

            Dim WrkOids As ObjectId() = SelRes.Value.GetObjectIds
            Dim CogPnt As CogoPoint

            For Each PntOid As ObjectId In WrkOids
                CogPnt = PntOid.GetObject(OpenMode.ForRead)
                If UseNam Then
                    PltLst.Add(CogPnt.PointName)
                Else
                    PltLst.Add(CogPnt.PointNumber.ToString)
                End If
            Next

            ' An empty or cancelled selection leaves the temporary group as it was.
            If PltLst.Count > 0 Then
                ' Build a temporary Point Group
                Dim TmpGid As ObjectId = GroupObjectId(PntGrpTmp) ' Temporary Group ObjectId
                Dim TmpGrp As PointGroup        ' Temporary Point Group
                Dim TmpQry As StandardPointGroupQuery      ' Temporary Point Group Querey

                If TmpGid.IsNull Then
                    ' Build new Group

                    TmpGid = CivilApplication.ActiveDocument.PointGroups.Add(PntGrpTmp)
                End If

                ' TempPointGroup is reused between calls, and its include list is replaced by the
                ' current selection rather than merged with it.
                TmpGrp = TmpGid.GetObject(OpenMode.ForWrite)
                TmpQry = TmpGrp.GetQuery

                If UseNam Then
                    ' Include Point Names

                    TmpQry.IncludeNames = RangeString(PltLst)
                Else
                    ' Inslude Point Numbers

                    TmpQry.IncludeNumbers = RangeString(PltLst)
                End If
                TmpGrp.SetQuery(TmpQry) '  Update Query

                RetVal = True
            End If
        End If

        Return RetVal
    End Function

    ' Returns a List(String) with all Point Group Names 

    Public Function GroupNames() As List(Of String)
        ' Description = Gets all Point Group Names into $O+List(String) from active $D+AutoCAD Drawing.

        Dim GrpNms As List(Of String) = New List(Of String)     ' Names of Point Groups

        GrpNms.Add("_All Points")

        For Each GrpOid As ObjectId In CivilApplication.ActiveDocument.PointGroups
            ' Loop through all groups and get Name
            Dim GrpCgo As PointGroup ' COGO Point Group object

            GrpCgo = GrpOid.GetObject(OpenMode.ForRead)

            If Not Contains(GrpNms, GrpCgo.Name, True) Then
                ' Add to List of Group Names

                GrpNms.Add(GrpCgo.Name)
            End If
        Next

        GrpNms.Sort()

        Return GrpNms
    End Function
    ' Gets Point ObjectIds in a Group
    Public Function GroupObjectIds(ByVal GrpNam As String) As List(Of ObjectId)
        Dim GrpOids As List(Of ObjectId) = New List(Of ObjectId) ' Group Object Ids
        Dim FndGid As ObjectId      ' Found Group ObjectId

        FndGid = GroupObjectId(GrpNam)

        If FndGid.IsValid Then
            ' Group exists

            Dim PntGrp As PointGroup = FndGid.GetObject(OpenMode.ForRead)

            ' Get Point Numbers in Group

            Dim PntNums As List(Of UInt32) = New List(Of UInt32)(PntGrp.GetPointNumbers)
            Dim PntsCgo As CogoPointCollection = CivilApplication.ActiveDocument.CogoPoints

            For Each PntNum As UInt32 In PntNums
                ' Loop through all Points

                GrpOids.Add(PntsCgo.GetPointByPointNumber(PntNum))
            Next

        End If

        Return GrpOids
    End Function

    ' Adds Points to a Group

    ''' <summary>
    ''' Adds Points to Active Point Group
    ''' </summary>
    ''' <param name="GrpNam">Point Group Name to Add Points to</param>
    ''' <param name="PntLst">List of Points to Add</param>
    ''' <remarks>This Subroutine adds points to the list using either Names or Numbers based on the Current DWG Style</remarks>
    Public Sub GroupPointsAdd(ByVal GrpNam As String, ByVal PntLst As List(Of String))
        ' Description = Adds Points to the Group Indicated by $B+Group Name taking in to account the Point Name/Number convention

        If Not GrpNam = "_All Points" Then
            ' Is an Active Group

            If PntLst.Count > 0 Then
                ' There are Points to Add
                Dim UseNam As Boolean = PntUseNam
                Dim PntGid As ObjectId = GroupObjectId(GrpNam)

                If PntGid.IsValid Then
                    ' Found Group Name

                    Dim PntGrp As PointGroup = PntGid.GetObject(OpenMode.ForWrite)
                    Dim GrpQry As StandardPointGroupQuery = PntGrp.GetQuery
                    ' IIf picks the name or number include list to match PntUseNam.
                    Dim UseStr As String = IIf(UseNam, GrpQry.IncludeNames, GrpQry.IncludeNumbers)

                    If UseStr.Length = 0 Then
                        ' No Range, start new Range for Numbers included

                        UseStr = RangeString(PntLst)
                    Else
                        ' There is an Existing Range, Add to Range

                        Dim RngLst As List(Of String) = RangeList(UseStr)

                        ' New points are merged with the existing ones and written back as one
                        ' range. If the merged list holds 1 to 6 and 9, the stored text becomes
                        ' "1-6,9".
                        Merge(RngLst, PntLst, False)
                        UseStr = RangeString(RngLst)
                    End If

                    If UseNam Then
                        ' Point Names

                        GrpQry.IncludeNames = UseStr
                    Else
                        ' Point Numbers

                        GrpQry.IncludeNumbers = UseStr
                    End If

                    PntGrp.SetQuery(GrpQry)
                End If
            End If
        End If
    End Sub
    ' Removes Points from Point Group

    ''' <summary>
    ''' Removes Points from Point Group
    ''' </summary>
    ''' <param name="GrpNam">Name of Point Group</param>
    ''' <param name="PntLst">Point Number Range Excluded </param>

    Public Sub GroupPointsDelete(ByVal GrpNam As String, ByVal PntLst As List(Of String))
        If Not GrpNam = "_All Points" Then
            ' Is an Active Group

            If PntLst.Count > 0 Then
                ' There are Points to Delete

                Dim PntGid As ObjectId = GroupObjectId(GrpNam)

                If PntGid.IsValid Then
                    ' Found Group Name
                    Dim UseNam As Boolean = PntUseNam
                    Dim PntGrp As PointGroup = PntGid.GetObject(OpenMode.ForWrite)
                    Dim GrpQry As StandardPointGroupQuery = PntGrp.GetQuery
                    Dim UseStr As String = IIf(UseNam, GrpQry.ExcludeNames, GrpQry.ExcludeNumbers)
                    Dim RngLst As List(Of String) = RangeList(UseStr)

                    For Each DelNam As String In PntLst
                        ' Points go into the exclude list and the include list is not changed, so
                        ' an excluded point stays out even while it is included.
                        RngLst.Add(DelNam)
                    Next

                    If RngLst.Count > 0 Then
                        UseStr = RangeString(RngLst)
                    Else
                        UseStr = ""
                    End If


                    If UseNam Then
                        ' Point Names

                        GrpQry.ExcludeNames = UseStr
                    Else
                        ' Point Numbers

                        GrpQry.ExcludeNumbers = UseStr
                    End If

                    PntGrp.SetQuery(GrpQry)
                End If
            End If
        End If
    End Sub

    ' Sets Group Range Directly by entering List of Points

    ''' <summary>
    ''' Sets Points to Active Point Group
    ''' </summary>
    ''' <param name="GrpNam">Point Group Name to Set Points to</param>
    ''' <param name="PntLst">List of Points to Set</param>
    ''' <remarks>This Subroutine sets the points of the Group using either Names or Numbers based on the Current DWG Style</remarks>
    Public Sub GroupPointsSet(ByVal GrpNam As String, ByVal PntLst As List(Of String))
        If Not GrpNam = "_All Points" Then
            ' Check for valid Group Name

            Dim PntGid As ObjectId = GroupObjectId(GrpNam)

            If PntGid.IsValid Then
                ' Group Name is Valid
                Dim PntGrp As PointGroup = PntGid.GetObject(OpenMode.ForWrite)
                Dim GrpQry As StandardPointGroupQuery = PntGrp.GetQuery
                Dim UseStr As String = RangeString(PntLst)

                ' The exclude list is cleared and the include list replaced, so the group holds
                ' exactly PntLst. An empty list gives an empty include range.
                If PntUseNam Then
                    ' Point Names

                    GrpQry.ExcludeNames = ""
                    GrpQry.IncludeNames = UseStr
                Else
                    ' Point Numbers

                    GrpQry.ExcludeNumbers = ""
                    GrpQry.IncludeNumbers = UseStr
                End If

                PntGrp.SetQuery(GrpQry)
            End If
        End If
    End Sub
    ' Finds the Point Number(s) comprising of the Group $I+Group Name
    Public Function GroupRange(ByVal GrpNam As String) As String
        ' Description = Finds the Point Number(s) comprising of the Group $I+Group Name into $O+String

        Dim Rngstr As String = ""           ' Range String
        Dim FndGid As ObjectId              ' Found Group ObjectId

        FndGid = GroupObjectId(GrpNam)

        If FndGid.IsValid Then
            ' Group exists

            Dim PntGrp As PointGroup        ' Group 
            Dim PntNams As List(Of String) = New List(Of String)            ' Point Names
            Dim PntNums As UInt32()          ' Point Numbers
            Dim PntNumd As List(Of String) = New List(Of String)            ' Point Numbers
            Dim PntsCgo As CogoPointCollection = CivilApplication.ActiveDocument.CogoPoints  ' COGO Points Collection

            PntGrp = FndGid.GetObject(OpenMode.ForRead)

            ' Get Point Numbers in Group

            PntNums = PntGrp.GetPointNumbers

            For Each PntNum As UInt32 In PntNums
                ' Loop through all Points

                Dim PntOid As ObjectId = PntsCgo.GetPointByPointNumber(PntNum)
                Dim WrkPnt As CogoPoint = PntOid.GetObject(OpenMode.ForRead)

                ' Points without a name, or with number 0, are left out of the matching list.
                If WrkPnt.PointName.Length > 0 Then
                    PntNams.Add(WrkPnt.PointName)
                End If
                If WrkPnt.PointNumber > 0 Then
                    PntNumd.Add(WrkPnt.PointNumber.ToString)
                End If
            Next

            ' Return Point Range depending on which method is used
            If PntUseNam Then
                ' Names used

                Rngstr = RangeString(PntNams)
            Else
                ' Numbers used

                Rngstr = RangeString(PntNumd)
            End If
        End If

        Return Rngstr
    End Function
    ' Renames Group Name to new Value

    Public Function GroupRename(ByVal OldNam As String, ByVal NewNam As String) As Boolean
        Dim RetVal As Boolean = False
        Dim OldOid As ObjectId  '  Group Name of ObjectId of old Group
        Dim NewOid As ObjectId  ' Group Name of ObjectId of new Group

        OldOid = GroupObjectId(OldNam)
        NewOid = GroupObjectId(NewNam)

        ' The rename happens only when the old group exists and no group, compared ignoring case,
        ' already has the new name.
        If OldOid.IsValid AndAlso NewOid.IsNull Then
            ' Valid Group and New Group does not exist
            Dim OldPgr As PointGroup = OldOid.GetObject(OpenMode.ForWrite)

            OldPgr.Name = NewNam
            RetVal = True
        End If

        Return RetVal
    End Function
    ' Converts a list of Points to a Range String

    Public Function RangeString(ByVal PntLst As List(Of CogoPoint)) As String
        ' Description = Converts List(Integer) to String with Ranges

        Dim StgStr As String = ""           ' String to be Returned
        Dim PrvStr As String                ' Previous String
        Dim WrkNum As List(Of Integer)            ' Working Numbers
        Dim IncFnd As Boolean               ' Incremental is Found
        Dim WrkPnt As String                ' Working String
        Dim WrkAlp As List(Of String)       ' Work Alpha
        Dim SmnNdx As Integer                ' Start Index in Numbers

        ' Validate Points list

        If Not PntLst Is Nothing Then
            ' Working List is Valid

            WrkNum = New List(Of Integer)
            WrkAlp = New List(Of String)

            ' Numeric names form a sorted run of numbers and all other names follow in sorted
            ' order, so the names "3","1","2","7","A" give "1-3,7,A".
            For Each CgoPnt As CogoPoint In PntLst
                If IsNumeric(CgoPnt.PointName) Then
                    ' CUInt then CInt throws on negative names and on names above Int32.MaxValue.
                    WrkNum.Add(CInt(CUInt(CgoPnt.PointName)))
                Else
                    WrkAlp.Add(CgoPnt.PointName)
                End If
            Next

            WrkNum.Sort()  ' Sort Numers for Comparison

            WrkPnt = ""
            PrvStr = ""

            For SmnNdx = 0 To WrkNum.Count - 1
                WrkPnt = WrkNum(SmnNdx)

                If IsValid(PrvStr) Then
                    ' Create Range

                    If CInt(WrkPnt) = CInt(PrvStr) + 1 Then
                        ' Set Flag to True, as long as Incremental Strig is Found, Remove Number

                        IncFnd = True
                    Else
                        ' End of Indremental String
                        ' Check to see if Ranging is Active

                        If IncFnd Then
                            ' A gap closes the open run by writing its last value: after 1,2,3 the
                            ' value 7 appends "-3" and then ",7".
                            StgStr = StgStr + "-" & PrvStr
                        End If

                        StgStr = StgStr + "," + WrkPnt

                        IncFnd = False
                    End If
                End If
                PrvStr = WrkPnt

                If StgStr = "" Then
                    ' First Time

                    StgStr = WrkPnt
                End If
            Next
            ' Add Point Range

            If IncFnd Then
                ' A run still open when the loop ends is closed here, so 4,5,6 alone gives "4-6".
                StgStr = StgStr + "-" & PrvStr
            End If

            ' Add Alphas

            If WrkAlp.Count > 0 Then

                WrkAlp.Sort()

                ' Add Range String

                For Each WrkPnt In WrkAlp
                    StgStr &= IIf(StgStr.Length > 0, ",", "")
                    StgStr += WrkPnt
                Next

            End If
        End If

        Return StgStr
    End Function

    ''' <summary>
    ''' Only neighbouring numeric items can join into a run; the ordered list "1","2","3","5","B"
    ''' gives "1-3,5,B".
    ''' </summary>
    Public Function RangeString(ByVal PntLst As List(Of String)) As String
        ' Description = Converts List(Integer) to String with Ranges

        Dim StgStr As String = ""           ' String to be Returned
        Dim PrvStr As String                ' Previous String
        Dim IncFnd As Boolean               ' Incremental is Found
        Dim WrkPnt As String                ' Working String

        PrvStr = ""
        IncFnd = False

        Call SortNumericAlpha(PntLst)

        For Each WrkPnt In PntLst

            If IsValid(PrvStr) Then
                ' Create Range

                If IsNumeric(PrvStr) AndAlso IsNumeric(WrkPnt) Then


                    If ToInteger(WrkPnt) = ToInteger(PrvStr) + 1 Then
                        ' Set Flag to True, as long as Incremental Strig is Found, Remove Number

                        IncFnd = True
                    Else
                        ' End of Indremental String
                        ' Check to see if Ranging is Active

                        If IncFnd Then
                            StgStr = StgStr + "-" & PrvStr
                        End If

                        StgStr = StgStr + "," + WrkPnt

                        IncFnd = False
                    End If
                Else
                    ' Non ending
                    If IncFnd Then StgStr = StgStr + "-" & PrvStr
                    StgStr = StgStr + "," + WrkPnt

                    IncFnd = False
                End If
            End If
            PrvStr = WrkPnt

            If StgStr = "" Then
                ' First Time

                StgStr = WrkPnt
            End If
        Next
        ' Add Point Range

        If IncFnd Then
            StgStr = StgStr + "-" & PrvStr
        End If

        Return StgStr
    End Function

    ''' <summary>
    ''' The caller's list is sorted in place by PntLst.Sort, and {5,1,2,3,9} gives "1-3,5,9".
    ''' </summary>
    Public Function RangeString(ByVal PntLst As List(Of Integer)) As String
        ' Description = Converts List(Integer) to String with Ranges

        Dim StgStr As String = ""           ' String to be Returned
        Dim PrvStr As Integer                ' Previous String
        Dim IncFnd As Boolean               ' Incremental is Found
        Dim WrkPnt As Integer                ' Working String

        ' -1 marks that no value has been seen yet, so the list is expected to hold only numbers
        ' of zero or more.
        PrvStr = -1
        IncFnd = False

        PntLst.Sort()  ' Sort Numers for Comparison

        For Each WrkPnt In PntLst

            If PrvStr > -1 Then
                ' Create Range

                If WrkPnt = PrvStr + 1 Then
                    ' Set Flag to True, as long as Incremental Strig is Found, Remove Number
                    IncFnd = True
                Else
                    ' End of Indremental String
                    ' Check to see if Ranging is Active

                    If IncFnd Then
                        StgStr = StgStr + "-" & PrvStr
                    End If

                    StgStr = StgStr + "," & WrkPnt

                    IncFnd = False
                End If
            End If
            PrvStr = WrkPnt

            If StgStr = "" Then
                ' First Time

                StgStr = WrkPnt
            End If
        Next
        ' Add Point Range

        If IncFnd Then
            StgStr = StgStr + "-" & PrvStr
        End If

        Return StgStr
    End Function

    ' Returns a List of PointNumbers or Point Names based on StrIng (InPut)

    Public Function RangeList(ByVal RngStr As String) As List(Of String)
        Dim NamLst As List(Of String) = New List(Of String)     ' List of Point Names or Numbers

        If IsValid(RngStr) Then

            Dim TmpLst As List(Of String) = New List(Of String)
            Dim RngLst() As String = Split(RngStr, ",")

            For RngNdx As Integer = 0 To UBound(RngLst)

                ' Any item holding "-" is read as a numeric range, so point names containing "-"
                ' cannot pass through here; "A-B" throws on the Integer conversion and "5-3"
                ' yields nothing because the loop only counts upward.
                If InStr(RngLst(RngNdx), "-") Then
                    Dim SmnStr As Integer       ' Start Range
                    Dim EmnStr As Integer       ' End Range
                    Dim EmnLst() As String = Split(RngLst(RngNdx), "-")

                    SmnStr = EmnLst(0)
                    EmnStr = EmnLst(1)

                    ' Ranges that start or end at zero or below are dropped; "1-3,7,A" gives
                    ' "1","2","3","7","A", with each item kept only once.
                    If SmnStr > 0 And EmnStr > 0 Then

                        For PntNam As Integer = SmnStr To EmnStr
                            Dim StgNum As String = PntNam.ToString

                            If Not TmpLst.Contains(StgNum) Then
                                TmpLst.Add(StgNum)
                            End If
                        Next
                    End If
                Else
                    ' No range

                    If Not TmpLst.Contains(RngLst(RngNdx)) Then
                        TmpLst.Add(RngLst(RngNdx))
                    End If
                End If
            Next
            NamLst.AddRange(TmpLst.ToArray)
        End If
        ' Make Sure List is Sorted

        Call SortNumericAlpha(NamLst)

        Return NamLst
    End Function
    ' Converts a COGO Point to a SurveyPoint Structure

    Public Function Cogo2Survey(ByVal CogPnt As CogoPoint) As SurveyPoint
        ' Point holds either the name or the number text, depending on PntUseNam.
        Dim CogSvy As SurveyPoint = New SurveyPoint

        If PntUseNam Then
            ' Use Point Name

            CogSvy.Point = CogPnt.PointName.ToString
        Else
            ' Use Point Number

            CogSvy.Point = CogPnt.PointNumber.ToString
        End If

        CogSvy.Northing = CogPnt.Northing
        CogSvy.Easting = CogPnt.Easting
        ' NaN elevations, and elevations at or below -32000, are treated as missing and not
        ' copied.
        If Not Double.IsNaN(CogPnt.Elevation) AndAlso CogPnt.Elevation > -32000 Then
            CogSvy.Elevation = CogPnt.Elevation
        End If
        CogSvy.RawDescription = CogPnt.RawDescription
        CogSvy.FullDescription = CogPnt.FullDescription
        CogSvy.ObjectId = CogPnt.ObjectId
        CogSvy.Layer = CogPnt.Layer
        CogSvy.IsValid = True
        ' Custom property values are read from every point UDP in the drawing and stored as text.
        CogSvy.Extended = Extended(CogPnt)

        Return CogSvy
    End Function

    ' Gets OblectId of Named Group

    Private Function GroupObjectId(ByVal GrpNam As String) As ObjectId
        ' Description = Gets Group ObjectId given the Group Name
        Dim RetOid As ObjectId = ObjectId.Null

        For Each PntOid As ObjectId In CivilApplication.ActiveDocument.PointGroups
            Dim PntGrp As PointGroup = PntOid.GetObject(OpenMode.ForRead)

            ' Group names compare ignoring case. The first match wins, and a missing name returns
            ' ObjectId.Null.
            If PntGrp.Name.ToUpper = GrpNam.ToUpper Then
                ' Found Point Group

                RetOid = PntOid

                Exit For
            End If
        Next

        Return RetOid
    End Function

    ' Gets Extended Data From Point

    Public Function Extended(ByVal CogPnt As CogoPoint) As Dictionary(Of String, String)

        ' Description = Gets Extended data in the form of a Dictionary(Of String,String)

        Dim ExtInd As Dictionary(Of String, String) = New Dictionary(Of String, String)

        If CivilApplication.ActiveDocument.PointUDPs.Count > 0 Then
            ' There are UDP Classifcations

            For Each WrkPup As UDP In CivilApplication.ActiveDocument.PointUDPs
                If Not WrkPup Is Nothing Then
                    ' Found valid UDP

                    ' Get Value 

                    Dim WrkType As String       ' String Type
                    ' A value that cannot be read stays as an empty string.
                    Dim WrkVal As String = ""   ' Work Value

                    ' The kind of UDP is identified by the suffix of its type name.
                    WrkType = WrkPup.GetType.ToString

                    If WrkType.EndsWith("UDPBoolean") Then
                        ' Is Type Boolean

                        Try
                            Dim WrkBol As Boolean
                            Dim WrkUbo As UDPBoolean = WrkPup

                            WrkBol = CogPnt.GetUDPValue(WrkUbo)
                            WrkVal = WrkBol.ToString
                        Catch ex As Exception
                        End Try

                    ElseIf WrkType.EndsWith("UDPDouble") Then
                        ' Is Type Double

                        Try
                            Dim WrkDbl As Double
                            Dim WrkUdo As UDPDouble = WrkPup

                            WrkDbl = CogPnt.GetUDPValue(WrkUdo)
                            ' A NaN double is stored as "0".
                            WrkDbl = IIf(Double.IsNaN(WrkDbl), 0, WrkDbl)
                            WrkVal = WrkDbl.ToString
                        Catch ex As Exception
                        End Try
                    ElseIf WrkType.EndsWith("UDPEnumeration") Then
                        ' Is Type Enumeration

                        Try
                            Dim WrkEnm As Object
                            Dim WrkUeo As UDPEnumeration = WrkPup

                            WrkEnm = CogPnt.GetUDPValue(WrkUeo)
                            WrkVal = WrkEnm.ToString
                        Catch ex As Exception
                        End Try

                    ElseIf WrkType.EndsWith("UDPInteger") Then
                        ' Is Type Integer

                        Try
                            Dim WrkInt As Integer
                            Dim WrkUio As UDPInteger = WrkPup

                            WrkInt = CogPnt.GetUDPValue(WrkUio)
                            WrkVal = WrkInt.ToString
                        Catch ex As Exception
                        End Try
                    ElseIf WrkType.EndsWith("UDPString") Then
                        ' Is Type String

                        Try
                            Dim WrkUso As UDPString = WrkPup

                            WrkVal = CogPnt.GetUDPValue(WrkUso)
                        Catch ex As Exception
                        End Try

                    End If

                    ' Create Property Name
                    Dim PrpNam As String    ' Property Name = ClassificationName|Variable

                    ' Keys use the "Classification|Name" form, the same form Add splits on "|".
                    PrpNam = WrkPup.ClassificationName + "|" + WrkPup.Name

                    ' Repeated keys join non-empty values with " & ", so "A" followed by "B" gives
                    ' "A & B". A blank earlier value is replaced by the later one.
                    If Not ExtInd.ContainsKey(PrpNam) Then
                        ' Check to see if the Property name is present, if not then Add

                        ExtInd.Add(PrpNam, WrkVal)

                    ElseIf IsValid(WrkVal) Then
                        ' Property Name is already present

                        Dim StgVal As String = ExtInd(PrpNam)

                        If IsValid(StgVal.Trim) Then
                            StgVal &= " & " + WrkVal
                        Else
                            StgVal = WrkVal
                        End If

                        ExtInd(PrpNam) = StgVal
                    End If
                End If

            Next

        End If

        Return ExtInd
    End Function

    ' Returns a Sorted Dictionary(Of String,Integer) of Point Names as Keys and the List Index as the Value

    Public Function NameIndex(ByVal PntLst As List(Of SurveyPoint)) As SortedDictionary(Of String, Integer)
        Dim NamInd As SortedDictionary(Of String, Integer) = New SortedDictionary(Of String, Integer)
        Dim PntNam As String
        ' Important when Extracting Numbers, make sure they are formatted with 10 0's

        For PntNdx As Integer = 0 To PntLst.Count - 1
            Dim SvyPnt As SurveyPoint = PntLst(PntNdx)

            PntNam = ""

            ' Numbers are padded to ten digits so they sort by value among themselves: "42"
            ' becomes "0000000042" and comes ahead of "0000000100".
            If IsNumeric(SvyPnt.Point) Then
                ' Format

                PntNam = Format(Val(SvyPnt.Point), "0000000000")
            Else
                ' Leave Alone

                PntNam = SvyPnt.Point
            End If

            ' On a key clash the first index is kept, so "7" and "007" both map to the earlier
            ' point.
            If Not NamInd.ContainsKey(PntNam) Then
                NamInd.Add(PntNam, PntNdx)
            End If
        Next

        Return NamInd
    End Function
    ' Compares two Survey Points
    Public Function SvyPntComp(ByVal PntOne As SurveyPoint, ByVal PntTwo As SurveyPoint) As Integer
        ' Description = compares Survey Point Names in Correct Order

        If IsNumeric(PntOne.Point) AndAlso IsNumeric(PntTwo.Point) Then
            ' Both are Numeric

            ' Numeric names compare by value, so "9" sorts before "10"; otherwise text order
            ' is used. Equal names return 0.
            Return ToInteger(PntOne.Point).CompareTo(ToInteger(PntTwo.Point))
        Else
            ' Not Numerical

            Return String.CompareOrdinal(PntOne.Point, PntTwo.Point)
        End If


    End Function
End Module
