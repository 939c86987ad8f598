' Builds an EPA SWMM input file from polygons picked in the drawing: lightweight polylines, Civil
' 3D feature lines and catchments. MakeInput first reads each selected object inside one
' transaction, gathering a name, plan area, vertex list and first object-data table into three
' maps keyed by that name. A separate list fixes which names exist and the order they are written
' in. After the transaction it asks for a target file and writes the sections in a fixed order,
' filling subcatchment rows from the maps, using fixed defaults for subarea and infiltration
' parameters and leaving the node and link sections empty. FormatPoint is a separate helper that
' turns a bracketed, comma-separated number list into one formatted number per line.
Imports System.Windows.Forms
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

Imports Autodesk.Civil.DatabaseServices
Imports TorneTix.SupExtEditor
Imports TorneTix.SupExtEntity
Imports TorneTix.SupExtStrings

Module EpaSwmmCmdUtils

    ''' <summary>
    ''' Runs the whole export as one command: selection, collection, file dialog and writing. It
    ''' returns early on an empty or cancelled selection, prints a message when nothing qualifies,
    ''' and writes nothing if the save dialog is dismissed.
    ''' </summary>
    Public Sub MakeInput()

        SetCommandHelp(ActEdt, "")
        Dim sFuncName As String = "EpaSwmMak"

        EchoString(ActEdt, "DS> Select Polygon Objects ...", True)

        Dim filterlist As New List(Of TypedValue)

        ' The DXF start-type filter admits only these three entity types, which the Select Case
        ' below tells apart by runtime class name.
        filterlist.Add(New TypedValue(DxfCode.Start, "AECC_CATCHMENT,AECC_FEATURE_LINE,LWPOLYLINE"))
        Dim newFilter As New SelectionFilter(filterlist.ToArray())

        Dim res As PromptSelectionResult = ActEdt.GetSelection(newFilter)

        ' A cancelled or empty pick leaves Value as Nothing, so the command ends before any state
        ' is built.
        If res.Value Is Nothing Then Exit Sub

        'Get Canidate Items

        Dim AllItems As New List(Of ObjectId)(res.Value.GetObjectIds())
        ' TheItems records each distinct name once, in the order first seen. It is the list every
        ' output section walks, so a name absent from it never gets rows.
        Dim TheItems As New List(Of String)

        ' These maps compare keys without case under the current culture, so names that differ only
        ' in case are one item.
        Dim Areas As New Dictionary(Of String, Double)(StringComparer.CurrentCultureIgnoreCase)
        Dim Verts As New Dictionary(Of String, List(Of Point3d))(StringComparer.CurrentCultureIgnoreCase)
        ' Areas, Verts and TheItems are always added to together, so later lookups by a listed
        ' name cannot miss. Attri is filled separately and may lack a name.
        Dim Attri As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.CurrentCultureIgnoreCase)

        EchoString(ActEdt, "DS> Evaluating (" & CStr(AllItems.Count) & ") Objects ... ", False)
        DoEvents()

        ' Every object read below is opened through ObjectId.GetObject, which relies on this being
        ' the top transaction.
        Using Trans = ActDbs.TransactionManager.StartTransaction()

            Dim Mspace As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)

            For Each item As ObjectId In AllItems

                'Get Polygons

                Dim sHand As String = item.Handle.Value.ToString("X").ToUpper

                ' Class names are compared exactly. An object of any other class keeps its handle
                ' key and is only checked for object data.
                Select Case item.ObjectClass.Name

                    Case "AcDbPolyline"

                        Dim CurVect As Polyline = item.GetObject(OpenMode.ForRead)
                        Dim CurAttr As Dictionary(Of String, String) = GetExtended(CurVect, "DSMW_XDATA")
                        ' A Name entry in the DSMW_XDATA extended data overrides the handle and is
                        ' upper-cased; without it the polyline is listed under its handle.
                        If CurAttr.ContainsKey("Name") Then sHand = CurAttr.Item("Name").ToUpper

                        ' The first object with a given name wins. A later object with the same
                        ' name, ignoring case, adds no area or vertices, so its shape never
                        ' reaches the file.
                        If Not Areas.ContainsKey(sHand) Then
                            TheItems.Add(sHand)
                            Areas.Add(sHand, CurVect.Area)
                            Verts.Add(sHand, Points(CurVect, 0))
                        End If

                    Case "AeccDbFeatureLine"

                        Dim CurVect As FeatureLine = item.GetObject(OpenMode.ForRead)
                        ' Feature lines and catchments use their own Name when IsValid accepts it,
                        ' kept in its original case; otherwise the handle stays as the key.
                        If IsValid(CurVect.Name) Then sHand = CurVect.Name

                        If Not Areas.ContainsKey(sHand) Then
                            TheItems.Add(sHand)
                            Areas.Add(sHand, CurVect.Area)
                            Verts.Add(sHand, Points(CurVect, 0))
                        End If

                    Case "AeccDbCatchmentArea"

                        Dim CurVect As Catchment = item.GetObject(OpenMode.ForRead)
                        If IsValid(CurVect.Name) Then sHand = CurVect.Name

                        If Not Areas.ContainsKey(sHand) Then
                            TheItems.Add(sHand)
                            ' Catchments supply their area through Area2d, not Area as the other
                            ' two types do.
                            Areas.Add(sHand, CurVect.Area2d)
                            Verts.Add(sHand, Points(CurVect, 0))
                        End If

                End Select

                ' Object data is taken from the first attached table only. This runs for every
                ' object, and the first object under a name that has any table supplies the
                ' attributes. That need not be the object whose geometry was kept.
                Dim Tabs As List(Of String) = EntityData.GetTables(item)
                If Tabs.Count > 0 AndAlso Not Attri.ContainsKey(sHand) Then
                    Attri.Add(sHand, EntityData.GetData(item, Tabs.Item(0)))
                End If

            Next

            Trans.Commit()
        End Using

        EchoString(ActEdt, "DS> Evaluating (" & CStr(AllItems.Count) & ") Objects ... " & "Done.", True)
        DoEvents()

        If TheItems.Count > 0 Then

            ' Sorting fixes the one row order shared by SUBCATCHMENTS, SUBAREAS, INFILTRATION and
            ' Polygons.
            TheItems.Sort()

            Using SavDlg As New SaveFileDialog
                SavDlg.Filter = "SWMM Input Files (*.inp)|*.inp"
                SavDlg.Title = "Specify Output File"
                If SavDlg.ShowDialog = DialogResult.OK Then

                    ' The clock is read once so the start, report-start and end stamps are
                    ' identical. The invariant culture keeps slashes and colons in these stamps
                    ' regardless of the user's regional settings.
                    Dim sNow As Date = Now

                    Dim sFile As String = SavDlg.FileName

                    ' Append is False, so an existing file is overwritten; text goes out in the
                    ' system default encoding.
                    Using swStrm As IO.StreamWriter = New IO.StreamWriter(sFile, False, System.Text.Encoding.Default)
                        swStrm.WriteLine("[TITLE]")
                        swStrm.WriteLine(";;Project Title/Notes")
                        swStrm.WriteLine("")

                        swStrm.WriteLine("[OPTIONS]")
                        swStrm.WriteLine(LeftSet(";;Option", 20, " ") & vbTab & "Value")
                        swStrm.WriteLine(LeftSet("FLOW_UNITS", 20, " ") & vbTab & "CFS")

                        ' HORTON here decides how the five INFILTRATION columns written later are
                        ' read.
                        swStrm.WriteLine(LeftSet("INFILTRATION", 20, " ") & vbTab & "HORTON")
                        swStrm.WriteLine(LeftSet("FLOW_ROUTING", 20, " ") & vbTab & "DYNWAVE")

                        swStrm.WriteLine(LeftSet("LINK_OFFSETS", 20, " ") & vbTab & "DEPTH")
                        swStrm.WriteLine(LeftSet("MIN_SLOPE", 20, " ") & vbTab & "0")

                        swStrm.WriteLine(LeftSet("ALLOW_PONDING", 20, " ") & vbTab & "NO")
                        swStrm.WriteLine(LeftSet("SKIP_STEADY_STATE", 20, " ") & vbTab & "NO")

                        swStrm.WriteLine("")
                        swStrm.WriteLine(LeftSet("START_DATE", 20, " ") & vbTab & sNow.ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture))
                        swStrm.WriteLine(LeftSet("START_TIME", 20, " ") & vbTab & sNow.ToString("HH:mm:ss", Globalization.CultureInfo.InvariantCulture))
                        swStrm.WriteLine(LeftSet("REPORT_START_DATE", 20, " ") & vbTab & sNow.ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture))
                        swStrm.WriteLine(LeftSet("REPORT_START_TIME", 20, " ") & vbTab & sNow.ToString("HH:mm:ss", Globalization.CultureInfo.InvariantCulture))
                        swStrm.WriteLine(LeftSet("END_DATE", 20, " ") & vbTab & sNow.ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture))
                        swStrm.WriteLine(LeftSet("END_TIME", 20, " ") & vbTab & sNow.ToString("HH:mm:ss", Globalization.CultureInfo.InvariantCulture))

                        swStrm.WriteLine(LeftSet("SWEEP_START", 20, " ") & vbTab & "1/1")
                        swStrm.WriteLine(LeftSet("SWEEP_END", 20, " ") & vbTab & "12/31")
                        swStrm.WriteLine(LeftSet("DRY_DAYS", 20, " ") & vbTab & "0")

                        swStrm.WriteLine(LeftSet("REPORT_STEP", 20, " ") & vbTab & "00:15:00")
                        swStrm.WriteLine(LeftSet("WET_STEP", 20, " ") & vbTab & "00:05:00")
                        swStrm.WriteLine(LeftSet("DRY_STEP", 20, " ") & vbTab & "01:00:00")
                        swStrm.WriteLine(LeftSet("ROUTING_STEP", 20, " ") & vbTab & "0:00:30")
                        swStrm.WriteLine(LeftSet("RULE_STEP", 20, " ") & vbTab & "00:00:00")

                        swStrm.WriteLine("")
                        swStrm.WriteLine(LeftSet("INERTIAL_DAMPING", 20, " ") & vbTab & "PARTIAL")
                        swStrm.WriteLine(LeftSet("NORMAL_FLOW_LIMITED", 20, " ") & vbTab & "BOTH")
                        swStrm.WriteLine(LeftSet("FORCE_MAIN_EQUATION", 20, " ") & vbTab & "H-W")
                        swStrm.WriteLine(LeftSet("VARIABLE_STEP", 20, " ") & vbTab & "0.75")
                        swStrm.WriteLine(LeftSet("LENGTHENING_STEP", 20, " ") & vbTab & "0")
                        swStrm.WriteLine(LeftSet("MIN_SURFAREA", 20, " ") & vbTab & "0")
                        swStrm.WriteLine(LeftSet("MAX_TRIALS", 20, " ") & vbTab & "0")
                        swStrm.WriteLine(LeftSet("HEAD_TOLERANCE", 20, " ") & vbTab & "0")
                        swStrm.WriteLine(LeftSet("SYS_FLOW_TOL", 20, " ") & vbTab & "5")
                        swStrm.WriteLine(LeftSet("LAT_FLOW_TOL", 20, " ") & vbTab & "5")
                        swStrm.WriteLine(LeftSet("MINIMUM_STEP", 20, " ") & vbTab & "0.5")
                        swStrm.WriteLine(LeftSet("THREADS", 20, " ") & vbTab & "1")

                        swStrm.WriteLine("")
                        swStrm.WriteLine("[EVAPORATION]")
                        swStrm.WriteLine(LeftSet(";;Data Source", 16, " ") & vbTab & "Parameters")
                        swStrm.WriteLine(";;--------------" & vbTab & "----------------")
                        swStrm.WriteLine(LeftSet("CONSTANT", 16, " ") & vbTab & "0.0")
                        swStrm.WriteLine(LeftSet("DRY_ONLY", 16, " ") & vbTab & "NO")

                        swStrm.WriteLine("")
                        swStrm.WriteLine("[SUBCATCHMENTS]")
                        swStrm.WriteLine(LeftSet(";;Name", 16, " ") & vbTab &
                                         LeftSet("Rain Gage", 16, " ") & vbTab &
                                         LeftSet("Outlet", 16, " ") & vbTab &
                                         LeftSet("Area", 8, " ") & vbTab &
                                         LeftSet("%Imperv", 8, " ") & vbTab &
                                         LeftSet("Width", 8, " ") & vbTab &
                                         LeftSet("%Slope", 8, " ") & vbTab &
                                         LeftSet("CurbLen", 8, " ") & vbTab &
                                         LeftSet("SnowPack", 16, " "))

                        swStrm.WriteLine(";;--------------" & vbTab &
                                         "----------------" & vbTab &
                                         "----------------" & vbTab &
                                         "--------" & vbTab &
                                         "--------" & vbTab &
                                         "--------" & vbTab &
                                         "--------" & vbTab &
                                         "--------" & vbTab &
                                         "----------------")

                        ' Areas come out in acres, matching CFS flow units. Drawing units are
                        ' taken as square meters (4046.8564224 per acre) or otherwise square feet
                        ' (43560 per acre). For example, 87120 square feet gives 2.000.
                        Dim dDiv As Double = 1
                        If Project.SystemDetails("").UniVal = vvAutoCADUnitNames.eMeters Then
                            dDiv = 4046.8564224
                        Else
                            dDiv = 43560
                        End If

                        For Each item As String In TheItems

                            ' The area text always has three decimals with a period, whatever the
                            ' locale.
                            Dim sArea As String = DivideBy(Areas.Item(item), dDiv).ToString("0.000", Globalization.CultureInfo.InvariantCulture)

                            ' These defaults apply when the name has no attribute record or a
                            ' field is missing: outlet * and zero imperviousness, width and slope.
                            ' Attribute values found are copied as text, unconverted.
                            Dim sImpv As String = "0"
                            Dim sFldI As String = "%Imperv"
                            Dim sOutl As String = "*"
                            Dim sFldO As String = "Outlet"
                            Dim sSlop As String = "0"
                            Dim sFldP As String = "%Slope"
                            Dim sWidt As String = "0"
                            Dim sFldW As String = "Width"

                            If Attri.ContainsKey(item) Then

                                Dim Attr As Dictionary(Of String, String) = Attri.Item(item)

                                If Attr.ContainsKey(sFldI) Then sImpv = Attr.Item(sFldI)
                                If Attr.ContainsKey(sFldO) Then sOutl = Attr.Item(sFldO)
                                If Attr.ContainsKey(sFldP) Then sSlop = Attr.Item(sFldP)
                                If Attr.ContainsKey(sFldW) Then sWidt = Attr.Item(sFldW)

                            End If

                            swStrm.Write(LeftSet(item, 18, " ") & vbTab)
                            ' Rain gage is always written as *, curb length as 0, and the
                            ' snow-pack column is left blank.
                            swStrm.Write(LeftSet("*", 18, " ") & vbTab)
                            swStrm.Write(LeftSet(sOutl, 16, " ") & vbTab)
                            swStrm.Write(LeftSet(sArea, 8, " ") & vbTab)
                            swStrm.Write(LeftSet(sImpv, 8, " ") & vbTab)
                            swStrm.Write(LeftSet(sWidt, 8, " ") & vbTab)
                            swStrm.Write(LeftSet(sSlop, 8, " ") & vbTab)
                            swStrm.Write(LeftSet("0", 12, " ") & vbTab)
                            swStrm.Write(StrDup(16, " "))
                            swStrm.WriteLine()
                        Next

                        swStrm.WriteLine("")
                        swStrm.WriteLine("[SUBAREAS]")
                        swStrm.WriteLine(LeftSet(";;Subcatchment", 16, " ") & vbTab &
                                         LeftSet("N-Imperv", 10, " ") & vbTab &
                                         LeftSet("N-Perv", 10, " ") & vbTab &
                                         LeftSet("S-Imperv", 10, " ") & vbTab &
                                         LeftSet("S-Perv", 10, " ") & vbTab &
                                         LeftSet("PctZero", 10, " ") & vbTab &
                                         LeftSet("RouteTo", 10, " ") & vbTab &
                                         "PctRouted", 10)

                        swStrm.WriteLine(";;--------------" & vbTab &
                                        "----------" & vbTab &
                                        "----------" & vbTab &
                                        "----------" & vbTab &
                                        "----------" & vbTab &
                                        "----------" & vbTab &
                                        "----------" & vbTab &
                                        "----------")

                        ' Every subcatchment gets the same subarea values: Manning's n of 0.016
                        ' impervious and 0.025 pervious, depression storage 0.1 and 0.3, 1 percent
                        ' impervious area with no storage, and runoff routed to the outlet.
                        For Each item As String In TheItems
                            swStrm.Write(LeftSet(item, 16, " ") & vbTab)
                            swStrm.Write(LeftSet("0.016", 10, " ") & vbTab)
                            swStrm.Write(LeftSet("0.025", 10, " ") & vbTab)
                            swStrm.Write(LeftSet("0.1", 10, " ") & vbTab)
                            swStrm.Write(LeftSet("0.3", 10, " ") & vbTab)
                            swStrm.Write(LeftSet("1", 10, " ") & vbTab)
                            swStrm.Write(LeftSet("OUTLET", 10, " ") & vbTab)
                            swStrm.Write(StrDup(10, " "))
                            swStrm.WriteLine()
                        Next

                        swStrm.WriteLine("")
                        swStrm.WriteLine("[INFILTRATION]")
                        swStrm.WriteLine(LeftSet(";;Subcatchment", 16, " ") & vbTab &
                                         LeftSet("Param1", 10, " ") & vbTab &
                                         LeftSet("Param2", 10, " ") & vbTab &
                                         LeftSet("Param3", 10, " ") & vbTab &
                                         LeftSet("Param4", 10, " ") & vbTab &
                                         LeftSet("Param5", 10, " "))

                        swStrm.WriteLine(";;--------------" & vbTab &
                                         "----------" & vbTab &
                                         "----------" & vbTab &
                                         "----------" & vbTab &
                                         "----------" & vbTab &
                                         "----------")

                        ' Every subcatchment gets the same Horton parameters, in header order:
                        ' maximum rate 0.51, minimum rate 0.50, decay 0.0018, drying time 7 and
                        ' maximum volume 0.
                        For Each item As String In TheItems
                            swStrm.Write(LeftSet(item, 16, " ") & vbTab)
                            swStrm.Write(LeftSet("0.51", 10, " ") & vbTab)
                            swStrm.Write(LeftSet("0.50", 10, " ") & vbTab)
                            swStrm.Write(LeftSet("0.0018", 10, " ") & vbTab)
                            swStrm.Write(LeftSet("7", 10, " ") & vbTab)
                            swStrm.Write(LeftSet("0", 10, " "))
                            swStrm.WriteLine()
                        Next

                        swStrm.WriteLine("")
                        swStrm.WriteLine("[REPORT]")
                        swStrm.WriteLine(";;Reporting Options")

                        swStrm.WriteLine("SUBCATCHMENTS" & vbTab & "ALL")
                        swStrm.WriteLine("NODES" & vbTab & "ALL")
                        swStrm.WriteLine("LINKS" & vbTab & "ALL")

                        swStrm.WriteLine("")

                        swStrm.WriteLine("[TAGS]")

                        swStrm.WriteLine("")
                        swStrm.WriteLine("[MAP]")
                        ' The map extent is fixed at 0 to 10000 on both axes and is not derived
                        ' from the polygon coordinates written below.
                        swStrm.WriteLine("DIMENSIONS" & vbTab & "0.000" & vbTab & "0.000" & vbTab & "10000.000" & vbTab & "10000.000")
                        swStrm.WriteLine("Units" & vbTab & "None")

                        swStrm.WriteLine("")
                        ' COORDINATES and VERTICES get headers only, since the command produces no
                        ' nodes or links.
                        swStrm.WriteLine("[COORDINATES]")
                        swStrm.WriteLine(LeftSet(";;Node", 16, " ") & vbTab &
                                         LeftSet("X-Coord", 18, " ") & vbTab &
                                         LeftSet("Y-Coord", 18, " "))

                        swStrm.WriteLine(";;--------------" & vbTab &
                                         "------------------" & vbTab &
                                         "------------------")

                        swStrm.WriteLine("")
                        swStrm.WriteLine("[VERTICES]")
                        swStrm.WriteLine(LeftSet(";;Link", 16, " ") & vbTab &
                                         LeftSet("X-Coord", 18, " ") & vbTab &
                                         LeftSet("Y-Coord", 18, " "))

                        swStrm.WriteLine(";;--------------" & vbTab &
                                         "------------------" & vbTab &
                                         "------------------")

                        swStrm.WriteLine("")
                        swStrm.WriteLine("[Polygons]")
                        swStrm.WriteLine(LeftSet(";;Subcatchment", 16, " ") & vbTab &
                                         LeftSet("X-Coord", 18, " ") & vbTab &
                                         LeftSet("Y-Coord", 18, " "))

                        swStrm.WriteLine(";;--------------" & vbTab &
                                         "------------------" & vbTab &
                                         "------------------")

                        ' Writes one row per vertex, repeating the subcatchment name. Only X and Y
                        ' are written, at three decimals in invariant culture, in the order Points
                        ' returned the vertices.
                        For Each item As String In TheItems
                            Dim ipts As List(Of Point3d) = Verts.Item(item)
                            For Each ptx As Point3d In ipts
                                Dim sPtx As String = ptx.X.ToString("0.000", Globalization.CultureInfo.InvariantCulture)
                                Dim sPty As String = ptx.Y.ToString("0.000", Globalization.CultureInfo.InvariantCulture)

                                swStrm.Write(LeftSet(item, 16, " ") & vbTab)
                                swStrm.Write(LeftSet(sPtx, 18, " ") & vbTab)
                                swStrm.Write(LeftSet(sPty, 18, " "))
                                swStrm.WriteLine()
                            Next
                        Next

                        swStrm.Close()
                    End Using

                End If
            End Using

        Else

            EchoString(ActEdt, "DS> No Qualifying Items Found !!!", True)

        End If

    End Sub

    Private Function FormatPoint(ByVal OrgStr As String, ByVal NumDec As Integer) As String

        Dim sDesFmt As String = FormatStr(NumDec, False)

        'Get Rid Of Any Invalid Things

        OrgStr = OrgStr.Replace("(", "").Replace(")", "")
        OrgStr = OrgStr.Replace("'", "")

        Dim items As New List(Of String)(OrgStr.Split(","c))

        Dim NewStr As String = ""

        For Each item As String In items
            ' A line break is added only once IsValid accepts the text gathered so far, so the
            ' numbers end up joined by line breaks rather than commas.
            NewStr &= IIf(IsValid(NewStr), vbNewLine, "")
            ' The format is applied under the current culture, so the decimal separator follows
            ' the user's settings.
            NewStr &= ToDouble(item).ToString(sDesFmt)
        Next

        Return NewStr

    End Function

End Module
