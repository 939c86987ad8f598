' Gathers closed shapes from the drawing (Civil 3D catchments, feature lines and lightweight
' polylines) and writes them to an EPA SWMM input file as subcatchments. MakeInput works in two
' steps. First, one transaction reads each selected object's area, vertex list and first attached
' data table into three case-insensitive maps that share a name key. Then, once the user picks a
' file, it writes the SWMM sections in a fixed order. Every per-item block loops over the same
' sorted key list, so each subcatchment appears in the same order in every section.
#Region "   Imports "

Imports System.IO '-| Read & Write files
Imports System.Text '-| Convert files
Imports System.Math '-| System Math
Imports System.Globalization

#End Region
#Region "   Imports AutoCAD "
Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
'-|Civil 3D
Imports Autodesk.Civil
Imports Autodesk.Civil.DatabaseServices
'-|Microstoft
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports System.Security
Imports System.Windows.Forms

#End Region

Module EpaSwmmCmdUtils
    Private Function FormatPoint(OrgStr As String, NumDec As Integer) As String
        Dim FrmStr As String = SupGenFormat.FormatStr(NumDec, False)
        OrgStr = OrgStr.Replace("(", "").Replace(")", "")
        OrgStr = OrgStr.Replace("'", "")
        Dim PntLst As New List(Of String)(OrgStr.Split(New Char() {CChar(",")}))
        Dim Ret As String = ""
        For Each Item As String In PntLst
            ' A CRLF is put in front of a number only once Ret already holds text (as judged by
            ' IsValid), so the numbers are separated by line breaks and the result does not end
            ' with one.
            Ret &= IIf(SupExtStrings.IsValid(Ret), ControlChars.CrLf, "")
            Ret &= SupExtStrings.ToDouble(Item).ToString(FrmStr)
        Next
        Return Ret
    End Function
    ''' <summary>
    ''' Command body: prompts for shapes, collects one area and outline per unique name, asks for an
    ''' output path and writes a complete input file with fixed defaults for everything not read
    ''' from the drawing.
    ''' </summary>
    Sub MakeInput()
        '  Set Command Help
        SetCommandHelp(ActEdt, "")

        Dim CmdOpt As String = "EpaSwmMak"

        '-----------------------------------------------------------
        '   Step 1 - Filter Valid Polygons
        '-----------------------------------------------------------
        '   Define Filter
        EchoString(ActEdt, "DS> Select Polygon Objects ...", True)
        ' The selection filter is built from a list of typed values so further DXF conditions
        ' could be appended before it is turned into an array.
        Dim DxfLst As New List(Of TypedValue)

        ' DxfCode.Start matches the DXF entity type name, and the comma-separated value lets any
        ' one of the three types pass the filter.
        Dim Obj01 As New TypedValue(DxfCode.Start, "AECC_CATCHMENT,AECC_FEATURE_LINE,LWPOLYLINE")
        DxfLst.Add(Obj01)

        Dim FltDxf As New SelectionFilter(DxfLst.ToArray)
        '   Select Objects
        Dim PmtSel As PromptSelectionResult = ActEdt.GetSelection(FltDxf)

        '   Validate Selection
        If Not PmtSel.Value Is Nothing Then
            '   Get List Of Object IDs
            Dim ObjIds As New List(Of ObjectId)(PmtSel.Value.GetObjectIds)
            '   Get Area List
            Dim IdList As New List(Of String)
            ' These maps compare keys ignoring case, so names that differ only in case are one item.
            Dim AreLst As New Dictionary(Of String, Double)(StringComparer.CurrentCultureIgnoreCase)
            ' Vertex lists keyed exactly like AreLst; the two are always filled together, so a key
            ' in one is a key in the other.
            Dim PntLst As New Dictionary(Of String, List(Of Point3d))(StringComparer.CurrentCultureIgnoreCase)

            ' Attribute values from the first entity data table of each object, keyed by the same
            ' name; later steps read the %Imperv, Outlet, %Slope and Width entries from it.
            Dim Params As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.CurrentCultureIgnoreCase)
            EchoString(ActEdt, "DS> Evaluating (" & ObjIds.Count & ") Objects ... ", False)
            DoEvents()
            '   Start Transaction
            Using Ts As Transaction = ActDbs().TransactionManager.StartTransaction
                '   Open Model Space
                Dim MSp As BlockTableRecord = SupExtDatabase.ModelSpace(ActDbs, OpenMode.ForWrite)
                '   Loop Items
                For Each OId As ObjectId In ObjIds
                    ' The default key is the object handle in uppercase hexadecimal (a handle of
                    ' 675 gives "2A3"). It is replaced below when the object carries a usable
                    ' name.
                    Dim Handle As String = OId.Handle.Value.ToString("X").ToUpper
                    '   Validate Item
                    Select Case OId.ObjectClass.Name
                        Case "AcDbPolyline"
                            Dim Obj As Polyline = CType(OId.GetObject(OpenMode.ForRead), Polyline)
                            ' Polylines take their name from extended data stored under the
                            ' DSMW_XDATA application. The value is uppercased, while feature line
                            ' and catchment names keep their own case; because the maps ignore
                            ' case, this only changes the text written to the file.
                            Dim Paras As Dictionary(Of String, String) = GetExtended(Obj, "DSMW_XDATA")

                            If Paras.ContainsKey("Name") Then Handle = Paras.Item("Name").ToUpper
                            ' A repeat of a key, in any case, is skipped, so the first object
                            ' with that name supplies the area and vertices.
                            If Not AreLst.ContainsKey(Handle) Then
                                IdList.Add(Handle)
                                AreLst.Add(Handle, Obj.Area)
                                PntLst.Add(Handle, SupExtEntity.Points(Obj, 0))
                            End If
                        Case "AeccDbFeatureLine"
                            Dim Obj As FeatureLine = CType(OId.GetObject(OpenMode.ForRead), FeatureLine)
                            ' A feature line with no valid name keeps its handle as the key, so
                            ' unnamed objects still get a distinct entry.
                            If SupExtStrings.IsValid(Obj.Name) Then Handle = Obj.Name
                            If Not AreLst.ContainsKey(Handle) Then
                                IdList.Add(Handle)
                                AreLst.Add(Handle, Obj.Area)
                                PntLst.Add(Handle, SupExtEntity.Points(Obj, 0))
                            End If
                        Case "AeccDbCatchmentArea"
                            Dim Obj As Catchment = CType(OId.GetObject(OpenMode.ForRead), Catchment)
                            ' Catchments are named the same way as feature lines, but their area
                            ' comes from SupExtCurve.Area2D rather than an Area property.
                            If SupExtStrings.IsValid(Obj.Name) Then Handle = Obj.Name
                            If Not AreLst.ContainsKey(Handle) Then
                                IdList.Add(Handle)
                                AreLst.Add(Handle, SupExtCurve.Area2D(Obj))
                                PntLst.Add(Handle, SupExtEntity.Points(Obj, 0))
                            End If
                    End Select

                    ' This runs for every object, even one skipped above as a duplicate. Params
                    ' keeps only the first object's table for a key, and only the first table of
                    ' that object is read.
                    Dim Tables As List(Of String) = EntityData.GetTables(OId)
                    ' Params can gain keys that never reach IdList. This is harmless because every
                    ' writing loop below walks IdList only.
                    If Tables.Count > 0 AndAlso Not Params.ContainsKey(Handle) Then Params.Add(Handle, EntityData.GetData(OId, Tables.Item(0)))

                Next
                '   Close The Transaction
                Ts.Commit()
            End Using
            ' Reports completion with the same count as the opening message, which is the number
            ' selected and not the number of unique items kept.
            EchoString(ActEdt, "DS> Evaluating (" & ObjIds.Count & ") Objects ... Done.", True)
            DoEvents()

            '-----------------------------------------------------------
            '   Step 2 - Get Flow Details
            '-----------------------------------------------------------
            If IdList.Count > 0 Then
                ' Sorting fixes the row order for every section. Because all sections loop over
                ' this one list, a subcatchment's rows line up by name across SUBCATCHMENTS,
                ' SUBAREAS, INFILTRATION and Polygons.
                IdList.Sort()
                '   Open File
                Using OFl As SaveFileDialog = New SaveFileDialog
                    ' The filter limits the dialog to the .inp extension; the chosen path is used
                    ' as returned.
                    OFl.Filter = "SWMM Input Files (*.inp)|*.inp"
                    OFl.Title = "Specify Output File"
                    '   Test Open File
                    If OFl.ShowDialog = System.Windows.Forms.DialogResult.OK Then
                        '   Get Date
                        Dim RunDate As Date = Now
                        '   Get File
                        Dim FilNam As String = OFl.FileName
                        ' Passing False for append overwrites any existing file, so each run
                        ' produces a complete file from scratch.
                        Using sw As New StreamWriter(FilNam, False, Encoding.Default)
                            '-|TITLE
                            sw.WriteLine("[TITLE]")
                            sw.WriteLine(";;Project Title/Notes")
                            sw.WriteLine("")

                            '-|OPTIONS
                            sw.WriteLine("[OPTIONS]")
                            ' Each option row is a label passed through LeftSet with width 20,
                            ' then a tab, then the value; SWMM splits tokens on whitespace, so the
                            ' padding only aligns the columns for a reader.
                            sw.WriteLine(LeftSet(";;Option", 20, " ") & vbTab & "Value")
                            sw.WriteLine(LeftSet("FLOW_UNITS", 20, " ") & vbTab & "CFS")
                            sw.WriteLine(LeftSet("INFILTRATION", 20, " ") & vbTab & "HORTON")
                            sw.WriteLine(LeftSet("FLOW_ROUTING", 20, " ") & vbTab & "DYNWAVE")
                            sw.WriteLine(LeftSet("LINK_OFFSETS", 20, " ") & vbTab & "DEPTH")
                            sw.WriteLine(LeftSet("MIN_SLOPE", 20, " ") & vbTab & "0")
                            sw.WriteLine(LeftSet("ALLOW_PONDING", 20, " ") & vbTab & "NO")
                            sw.WriteLine(LeftSet("SKIP_STEADY_STATE", 20, " ") & vbTab & "NO")
                            sw.WriteLine("")
                            ' Start, report start and end all take the same RunDate captured once
                            ' above. Invariant culture keeps the month/day/year slashes and
                            ' 24-hour colons fixed whatever the machine's regional settings are.
                            sw.WriteLine(LeftSet("START_DATE", 20, " ") & vbTab & RunDate.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture))
                            sw.WriteLine(LeftSet("START_TIME", 20, " ") & vbTab & RunDate.ToString("HH:mm:ss", CultureInfo.InvariantCulture))
                            sw.WriteLine(LeftSet("REPORT_START_DATE", 20, " ") & vbTab & RunDate.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture))
                            sw.WriteLine(LeftSet("REPORT_START_TIME", 20, " ") & vbTab & RunDate.ToString("HH:mm:ss", CultureInfo.InvariantCulture))
                            sw.WriteLine(LeftSet("END_DATE", 20, " ") & vbTab & RunDate.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture))
                            sw.WriteLine(LeftSet("END_TIME", 20, " ") & vbTab & RunDate.ToString("HH:mm:ss", CultureInfo.InvariantCulture))
                            sw.WriteLine(LeftSet("SWEEP_START", 20, " ") & vbTab & "1/1")
                            sw.WriteLine(LeftSet("SWEEP_END", 20, " ") & vbTab & "12/31")
                            sw.WriteLine(LeftSet("DRY_DAYS", 20, " ") & vbTab & "0")
                            sw.WriteLine(LeftSet("REPORT_STEP", 20, " ") & vbTab & "00:15:00")
                            sw.WriteLine(LeftSet("WET_STEP", 20, " ") & vbTab & "00:05:00")
                            sw.WriteLine(LeftSet("DRY_STEP", 20, " ") & vbTab & "01:00:00")
                            sw.WriteLine(LeftSet("ROUTING_STEP", 20, " ") & vbTab & "0:00:30")
                            sw.WriteLine(LeftSet("RULE_STEP", 20, " ") & vbTab & "00:00:00")
                            sw.WriteLine("")
                            sw.WriteLine(LeftSet("INERTIAL_DAMPING", 20, " ") & vbTab & "PARTIAL")
                            sw.WriteLine(LeftSet("NORMAL_FLOW_LIMITED", 20, " ") & vbTab & "BOTH")
                            sw.WriteLine(LeftSet("FORCE_MAIN_EQUATION", 20, " ") & vbTab & "H-W")
                            sw.WriteLine(LeftSet("VARIABLE_STEP", 20, " ") & vbTab & "0.75")
                            sw.WriteLine(LeftSet("LENGTHENING_STEP", 20, " ") & vbTab & "0")
                            sw.WriteLine(LeftSet("MIN_SURFAREA", 20, " ") & vbTab & "0")
                            sw.WriteLine(LeftSet("MAX_TRIALS", 20, " ") & vbTab & "0")
                            sw.WriteLine(LeftSet("HEAD_TOLERANCE", 20, " ") & vbTab & "0")
                            sw.WriteLine(LeftSet("SYS_FLOW_TOL", 20, " ") & vbTab & "5")
                            sw.WriteLine(LeftSet("LAT_FLOW_TOL", 20, " ") & vbTab & "5")
                            sw.WriteLine(LeftSet("MINIMUM_STEP", 20, " ") & vbTab & "0.5")
                            sw.WriteLine(LeftSet("THREADS", 20, " ") & vbTab & "1")
                            sw.WriteLine("")
                            '-|EVAPORATION
                            sw.WriteLine("[EVAPORATION]")
                            ' Evaporation is written as a single constant rate with no dry-only
                            ' restriction, so no climate data is needed by the file.
                            sw.WriteLine(LeftSet(";;Data Source", 16, " ") & vbTab & "Parameters")
                            sw.WriteLine(";;--------------" & vbTab & "----------------")
                            sw.WriteLine(LeftSet("CONSTANT", 16, " ") & vbTab & "0.0")
                            sw.WriteLine(LeftSet("DRY_ONLY", 16, " ") & vbTab & "NO")
                            sw.WriteLine("")
                            '-|SUBCATCHMENT
                            sw.WriteLine("[SUBCATCHMENTS]")
                            ' Comment header for the subcatchment table; the lines starting with
                            ' ";;" are comments to SWMM and only label the columns.
                            sw.WriteLine(LeftSet(";;Name", 16, " ") & vbTab &
                                     LeftSet("Rain Gage", 16, " ") & vbTab &
                                     LeftSet("Outlet", 16, " ") & vbTab &
                                     LeftSet("Area", 8, " ") & vbTab &
                                     LeftSet("%Imperv", 8, " ") & vbTab &
                                     LeftSet("Width", 8, " ") & vbTab &
                                     LeftSet("%Slope", 8, " ") & vbTab &
                                     LeftSet("CurbLen", 8, " ") & vbTab &
                                     LeftSet("SnowPack", 16, " "))
                            sw.WriteLine(";;--------------" & vbTab &
                                     "----------------" & vbTab &
                                     "----------------" & vbTab &
                                     "--------" & vbTab &
                                     "--------" & vbTab &
                                     "--------" & vbTab &
                                     "--------" & vbTab &
                                     "--------" & vbTab &
                                     "----------------")
                            ' Dividing by the factor turns square drawing units into acres. That
                            ' is 43560 square feet per acre, or 4046.8564224 square meters per acre
                            ' when UniVal is 6. For example, 87120 sq ft / 43560 gives "2.000".
                            Dim Facts As Double = 1.0
                            ' SystemDetails supplies the project settings. UniVal selects the area
                            ' divisor: 6 means metric, and every other value is treated as feet.
                            Dim Sys As PrjDatRec = SystemDetails("")
                            If Sys.UniVal = 6 Then
                                Facts = 4046.8564224
                            Else
                                Facts = 43560.0
                            End If
                            For Each Item As String In IdList
                                ' The area is converted to acres and fixed to three decimals in
                                ' invariant culture, so the decimal mark is always a point. In
                                ' metric, 8093.7128448 square meters gives "2.000".
                                Dim Area As String = SupGenDouble.DivideBy(AreLst.Item(Item), Facts).ToString("0.000", CultureInfo.InvariantCulture)
                                ' Defaults used when an item has no data table or lacks a column:
                                ' no impervious share, zero width and slope, and "*" for the
                                ' outlet. The tag strings must match the data table's column names
                                ' as the table's dictionary compares them.
                                Dim IPerc As String = "0"
                                Dim ITag As String = "%Imperv"
                                Dim ConID As String = "*"
                                Dim ConTag As String = "Outlet"
                                Dim Slope As String = "0"
                                Dim SlopeTag As String = "%Slope"
                                Dim Width As String = "0"
                                Dim WidTag As String = "Width"

                                ' Only the four named columns are read; any other attributes in
                                ' the table are ignored.
                                If Params.ContainsKey(Item) Then
                                    Dim AreDat As Dictionary(Of String, String) = Params.Item(Item)
                                    If AreDat.ContainsKey(ITag) Then IPerc = AreDat.Item(ITag)
                                    If AreDat.ContainsKey(ConTag) Then ConID = AreDat.Item(ConTag)
                                    If AreDat.ContainsKey(SlopeTag) Then Slope = AreDat.Item(SlopeTag)
                                    If AreDat.ContainsKey(WidTag) Then Width = AreDat.Item(WidTag)
                                End If
                                ' Name padded to 18 and a "*" rain gage. The widths differ from
                                ' the header's 16, but tabs separate the tokens, so SWMM still
                                ' reads the columns in order.
                                sw.Write(LeftSet(Item, 18, " ") & vbTab)
                                sw.Write(LeftSet("*", 18, " ") & vbTab)
                                sw.Write(LeftSet(ConID, 16, " ") & vbTab)
                                sw.Write(LeftSet(Area, 8, " ") & vbTab)
                                sw.Write(LeftSet(IPerc, 8, " ") & vbTab)
                                sw.Write(LeftSet(Width, 8, " ") & vbTab)
                                sw.Write(LeftSet(Slope, 8, " ") & vbTab)
                                ' Curb length is always 0, and the snow pack column is left as
                                ' blanks, so each row has eight values.
                                sw.Write(LeftSet("0", 12, " ") & vbTab)
                                sw.Write(StrDup(16, " "))
                                sw.WriteLine()
                            Next

                            sw.WriteLine("")
                            '-|SUBAREAS
                            sw.WriteLine("[SUBAREAS]")
                            sw.WriteLine(LeftSet(";;Subcatchment", 16, " ") & vbTab &
                                LeftSet("N-Imperv", 10, " ") & vbTab &
                                LeftSet("N-Perv", 10, " ") & vbTab &
                                LeftSet("S-Imperv", 10, " ") & vbTab &
                                LeftSet("S-Perv", 10, " ") & vbTab &
                                LeftSet("PctZero", 10, " ") & vbTab &
                                LeftSet("RouteTo", 10, " ") & vbTab & "PctRouted",
                                       10)
                            sw.WriteLine(";;--------------" & vbTab &
                                "----------" & vbTab &
                                "----------" & vbTab &
                                "----------" & vbTab &
                                "----------" & vbTab &
                                "----------" & vbTab &
                                "----------" & vbTab &
                                "----------")
                            ' Every subarea row gets the same values, in header order: impervious
                            ' and pervious roughness 0.016 and 0.025, depression storage 0.1 and
                            ' 0.3, PctZero 1, and routing to OUTLET. PctRouted is left blank.
                            For Each Item As String In IdList
                                sw.Write(LeftSet(Item, 16, " ") & vbTab)
                                sw.Write(LeftSet("0.016", 10, " ") & vbTab)
                                sw.Write(LeftSet("0.025", 10, " ") & vbTab)
                                sw.Write(LeftSet("0.1", 10, " ") & vbTab)
                                sw.Write(LeftSet("0.3", 10, " ") & vbTab)
                                sw.Write(LeftSet("1", 10, " ") & vbTab)
                                sw.Write(LeftSet("OUTLET", 10, " ") & vbTab)
                                sw.Write(StrDup(10, " "))
                                sw.WriteLine()
                            Next

                            sw.WriteLine("")
                            '-|INFILTRATION
                            sw.WriteLine("[INFILTRATION]")
                            sw.WriteLine(LeftSet(";;Subcatchment", 16, " ") & vbTab &
                                LeftSet("Param1", 10, " ") & vbTab &
                                LeftSet("Param2", 10, " ") & vbTab &
                                LeftSet("Param3", 10, " ") & vbTab &
                                LeftSet("Param4", 10, " ") & vbTab &
                                LeftSet("Param5", 10, " "))
                            sw.WriteLine(";;--------------" & vbTab &
                                "----------" & vbTab &
                                "----------" & vbTab &
                                "----------" & vbTab &
                                "----------" & vbTab &
                                "----------")

                            ' OPTIONS selects HORTON infiltration, so these five columns are read
                            ' as Horton parameters. They are identical for every subcatchment and
                            ' are not taken from the drawing.
                            For Each Item As String In IdList
                                sw.Write(LeftSet(Item, 16, " ") & vbTab) '-|SUBCATCHMENT
                                sw.Write(LeftSet("0.51", 10, " ") & vbTab) '-|PARAM01
                                sw.Write(LeftSet("0.50", 10, " ") & vbTab) '-|PARAM02
                                sw.Write(LeftSet("0.0018", 10, " ") & vbTab) '-|PARAM03
                                sw.Write(LeftSet("7", 10, " ") & vbTab) '-|PARAM04
                                sw.Write(LeftSet("0", 10, " ")) '-|PARAM05
                                sw.WriteLine()
                            Next

                            sw.WriteLine("")
                            '<-|REPORT
                            sw.WriteLine("[REPORT]")
                            sw.WriteLine(";;Reporting Options")
                            sw.WriteLine("SUBCATCHMENTS" & vbTab & "ALL")
                            sw.WriteLine("NODES" & vbTab & "ALL")
                            sw.WriteLine("LINKS" & vbTab & "ALL")
                            sw.WriteLine("")

                            '<-|TAGS
                            sw.WriteLine("[TAGS]")
                            sw.WriteLine("")

                            '<-|MAP
                            sw.WriteLine("[MAP]")
                            ' The map extent is a fixed 0 to 10000 square in both directions. It
                            ' is not fitted to the polygon coordinates written below, which stay
                            ' in raw drawing units.
                            sw.WriteLine("DIMENSIONS" & vbTab &
                                    "0.000" & vbTab &
                                    "0.000" & vbTab &
                                    "10000.000" & vbTab &
                                    "10000.000")
                            sw.WriteLine("Units" & vbTab & "None")

                            sw.WriteLine("")
                            '<-|COORDINATES
                            sw.WriteLine("[COORDINATES]")
                            sw.WriteLine(LeftSet(";;Node", 16, " ") & vbTab &
                                         LeftSet("X-Coord", 18, " ") & vbTab &
                                         LeftSet("Y-Coord", 18, " "))
                            sw.WriteLine(";;--------------" & vbTab &
                                         "------------------" & vbTab &
                                         "------------------")
                            sw.WriteLine("")
                            '<-|VERTICES
                            sw.WriteLine("[VERTICES]")
                            sw.WriteLine(LeftSet(";;Link", 16, " ") & vbTab &
                                         LeftSet("X-Coord", 18, " ") & vbTab &
                                         LeftSet("Y-Coord", 18, " "))
                            sw.WriteLine(";;--------------" & vbTab &
                                         "------------------" & vbTab &
                                         "------------------")
                            sw.WriteLine("")
                            '<-|Polygons
                            sw.WriteLine("[Polygons]")
                            sw.WriteLine(LeftSet(";;Subcatchment", 16, " ") & vbTab &
                                         LeftSet("X-Coord", 18, " ") & vbTab &
                                         LeftSet("Y-Coord", 18, " "))
                            sw.WriteLine(";;--------------" & vbTab &
                                         "------------------" & vbTab &
                                         "------------------")
                            For Each Item As String In IdList
                                ' This lookup cannot miss, because every key in IdList was added
                                ' to PntLst at the same time.
                                Dim Pnts As List(Of Point3d) = PntLst.Item(Item)
                                '-|Points
                                For Each Pnt As Point3d In Pnts
                                    ' Coordinates are written as raw drawing X and Y to three
                                    ' decimals in invariant culture. Z is dropped, since the
                                    ' outline is only needed in plan.
                                    Dim XPos As String = Pnt.X.ToString("0.000", CultureInfo.InvariantCulture)
                                    Dim YPos As String = Pnt.Y.ToString("0.000", CultureInfo.InvariantCulture)

                                    sw.Write(LeftSet(Item, 16, " ") & vbTab)
                                    sw.Write(LeftSet(XPos, 18, " ") & vbTab)
                                    sw.Write(LeftSet(YPos, 18, " "))
                                    sw.WriteLine()
                                Next

                            Next

                            '-----------------------------------------------------------
                            '   Close File Sub
                            '-----------------------------------------------------------
                            sw.Close()
                            '-----------------------------------------------------------
                        End Using
                    End If
                End Using
            Else
                ' This message appears when a selection was made but none of its objects matched
                ' the three handled classes. A cancelled selection leaves Value as Nothing and
                ' prints nothing.
                EchoString(ActEdt, "DS> No Qualifying Items Found !!!", True)
            End If
        End If


    End Sub


End Module
