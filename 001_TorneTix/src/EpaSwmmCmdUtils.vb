' Exports selected closed shapes from the drawing as subcatchments of a SWMM input file, with the
' same AutoCAD and Civil 3D aliases imported under either build symbol. MakeInput collects
' polylines, feature lines and catchments inside one transaction, keyed by a name, into parallel
' dictionaries for area, vertices and attached table data. It then asks for an output path and
' writes fixed option sections, followed by one row per name in the subcatchment, subarea,
' infiltration and polygon sections. The name list is sorted once, so every section lists the
' subcatchments in the same order. FormatPoint is a separate helper that turns a parenthesised,
' comma-separated coordinate string into formatted numbers on separate lines.
#If BDCOMPILE2020 Then 
Imports C3D = Autodesk.Civil.DatabaseServices
Imports AC = Autodesk.AutoCAD.ApplicationServices
Imports AM = Autodesk.AutoCAD.DatabaseServices
Imports AG = Autodesk.AutoCAD.Geometry
Imports AI = Autodesk.AutoCAD.Interop
Imports AP = Autodesk.AutoCAD.ApplicationServices
Imports AR = Autodesk.AutoCAD.EditorInput
Imports AW = Autodesk.AutoCAD.Windows
#ElseIf BDCOMPILE2019
Imports C3D = Autodesk.Civil.DatabaseServices
Imports AC = Autodesk.AutoCAD.ApplicationServices
Imports AM = Autodesk.AutoCAD.DatabaseServices
Imports AG = Autodesk.AutoCAD.Geometry
Imports AI = Autodesk.AutoCAD.Interop
Imports AP = Autodesk.AutoCAD.ApplicationServices
Imports AR = Autodesk.AutoCAD.EditorInput
Imports AW = Autodesk.AutoCAD.Windows
#End If
Imports System.Windows.Forms

Module EpaSwmmCmdUtils
    ''' <summary>
    ''' Runs as an interactive command. It returns without writing anything if the selection is
    ''' cancelled, if no object yields a name, or if the save dialog is not confirmed, so the output
    ''' file is created only after all three succeed.
    ''' </summary>
    Public Sub MakeInput()
        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")
        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Select Polygon Objects ...", True)
        Dim RbList As New Generic.List(Of AM.TypedValue)
        ' DxfCode.Start with a comma-separated list matches any one of the three entity types, so
        ' a single selection prompt covers catchments, feature lines and lightweight polylines.
        RbList.Add(New AM.TypedValue(AM.DxfCode.Start, "AECC_CATCHMENT,AECC_FEATURE_LINE,LWPOLYLINE"))
        Dim Filter As New AR.SelectionFilter(RbList.ToArray)
        Dim PSRC As AR.PromptSelectionResult = SupExtEditor.ActEdt.GetSelection(Filter)
        ' Value is Nothing when the prompt is cancelled or nothing is picked, which ends the
        ' command before any transaction is started.
        If PSRC.Value Is Nothing Then Exit Sub
        Dim OIDS As New Generic.List(Of AM.ObjectId)(PSRC.Value.GetObjectIds)
        ' NamesUsed, AreaDict and VrtDict are always filled together for each accepted name, so
        ' the later writing loops can look up every listed name with Item without a missing-key
        ' failure.
        Dim NamesUsed As New Generic.List(Of String)
        ' Keys compare ignoring case, so names that differ only in case are one item.
        Dim AreaDict As New Generic.Dictionary(Of String, Double)(StringComparer.CurrentCultureIgnoreCase)
        Dim VrtDict As New Generic.Dictionary(Of String, Generic.List(Of AG.Point3d))(StringComparer.CurrentCultureIgnoreCase)
        ' Holds the first attached data table per name. Unlike the other two dictionaries it is
        ' optional, and the subcatchment writer falls back to default values when a name has no
        ' entry.
        Dim XdtDict As New Generic.Dictionary(Of String, Generic.Dictionary(Of String, String))(StringComparer.CurrentCultureIgnoreCase)
        'MAKE LIST OF PROPERTY DICTIONARIES
        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Evaluating (" & OIDS.Count & ") Objects ... ", False)
        ' Lets pending window messages run, so the progress text is shown before the possibly long
        ' loop starts.
        SupGenSystem.DoEvents()
        ' Each object is opened with ObjectId.GetObject, which works through the active top
        ' transaction, so the whole collection loop has to stay inside this Using block.
        Using Trans As AM.Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
            SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, AM.OpenMode.ForWrite)
            'SEARCH ON EACH ENTITY
            For Each OID As AM.ObjectId In OIDS
                Dim CTA As Generic.List(Of String)
                ' The default name is the handle value in upper-case hexadecimal; for example,
                ' handle value 255 gives "FF". It is kept when the entity supplies no usable name.
                Dim SID As String = OID.Handle.Value.ToString("X").ToUpper
                ' Branches on the runtime class name rather than the DXF name used in the filter.
                ' An object of any other class gets no area or vertex entry, but it can still add
                ' table data under its handle below.
                Select Case OID.ObjectClass.Name
                    Case "AcDbPolyline"
                        Dim PLY As AM.Polyline = OID.GetObject(AM.OpenMode.ForRead)
                        Dim XDT As Generic.Dictionary(Of String, String) = SupExtEntity.GetExtended(PLY, "DSMW_XDATA")
                        ' Polylines take their name from the Name key of the DSMW_XDATA extended
                        ' data and upper-case it. Feature line and catchment names are kept as
                        ' typed, but the case-insensitive dictionaries still treat case variants
                        ' as the same key.
                        If XDT.ContainsKey("Name") Then SID = XDT("Name").ToUpper
                        ' The first object with a given name wins; a later duplicate leaves this
                        ' branch early, so its area and vertices are dropped.
                        If AreaDict.ContainsKey(SID) Then Exit Select
                        NamesUsed.Add(SID)
                        AreaDict.Add(SID, PLY.Area)
                        VrtDict.Add(SID, SupExtEntity.Points(PLY, 0))
                    Case "AeccDbFeatureLine"
                        Dim FLN As C3D.FeatureLine = OID.GetObject(AM.OpenMode.ForRead)
                        If SupExtStrings.IsValid(FLN.Name) Then SID = FLN.Name
                        If AreaDict.ContainsKey(SID) Then Exit Select
                        NamesUsed.Add(SID)
                        AreaDict.Add(SID, FLN.Area)
                        VrtDict.Add(SID, SupExtEntity.Points(FLN, 0))
                    Case "AeccDbCatchmentArea"
                        Dim CCA As C3D.Catchment = OID.GetObject(AM.OpenMode.ForRead)
                        If SupExtStrings.IsValid(CCA.Name) Then SID = CCA.Name
                        ' Applies the same first-one-wins rule as the other branches, written as
                        ' an If block instead of Exit Select.
                        If Not AreaDict.ContainsKey(SID) Then
                            NamesUsed.Add(SID)
                            ' Catchments report their planar area through Area2d, while the
                            ' polyline and feature line branches read Area.
                            AreaDict.Add(SID, CCA.Area2d)
                            VrtDict.Add(SID, SupExtEntity.Points(CCA, 0))
                        End If
                End Select
                '-- TAKE NEW DATA
                CTA = EntityData.GetTables(OID)
                ' Only the first attached table is read, and only for the first object that
                ' reaches this line with a given name. Because this runs even for duplicates
                ' skipped above, a duplicate can supply the table data when the first object with
                ' that name had no table.
                If CTA.Count > 0 AndAlso Not XdtDict.ContainsKey(SID) Then XdtDict.Add(SID, EntityData.GetData(OID, CTA.Item(0)))
            Next
            Trans.Commit()
        End Using
        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Evaluating (" & OIDS.Count & ") Objects ... Done.", True)
        SupGenSystem.DoEvents()
        '==== OPEN DIALOG AND LEAVE DIALOG IF CANCEL 
        If NamesUsed.Count <= 0 Then
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> No Qualifying Items Found !!!", True)
            Exit Sub
        End If
        ' Sorted once with the default string comparer. Every section below iterates this same
        ' list, so a name's rows sit at the same position in each section.
        NamesUsed.Sort()
        Using Dlog As New SaveFileDialog
            Dlog.Filter = "SWMM Input Files (*.inp)|*.inp"
            Dlog.Title = "Specify Output File"
            If Dlog.ShowDialog <> Windows.Forms.DialogResult.OK Then Exit Sub
            ' Captured once so every start, report and end field below carries the same moment.
            ' The invariant culture keeps slash and colon separators whatever the user's locale.
            Dim CDT As Date = Now
            Dim FNM As String = Dlog.FileName
            ' The False argument overwrites an existing file instead of appending, and
            ' Encoding.Default writes text in the system's default code page.
            Using SRW As New IO.StreamWriter(FNM, False, System.Text.Encoding.Default)
                SRW.WriteLine("[TITLE]")
                SRW.WriteLine(";;Project Title/Notes")
                SRW.WriteLine("")
                SRW.WriteLine("[OPTIONS]")
                ' LeftSet is given a width and a space fill character; the width stays at 20
                ' throughout this section so the tab-separated value column lines up.
                SRW.WriteLine(SupExtStrings.LeftSet(";;Option", 20, " ") & vbTab & "Value")
                SRW.WriteLine(SupExtStrings.LeftSet("FLOW_UNITS", 20, " ") & vbTab & "CFS")
                SRW.WriteLine(SupExtStrings.LeftSet("INFILTRATION", 20, " ") & vbTab & "HORTON")
                SRW.WriteLine(SupExtStrings.LeftSet("FLOW_ROUTING", 20, " ") & vbTab & "DYNWAVE")
                SRW.WriteLine(SupExtStrings.LeftSet("LINK_OFFSETS", 20, " ") & vbTab & "DEPTH")
                SRW.WriteLine(SupExtStrings.LeftSet("MIN_SLOPE", 20, " ") & vbTab & "0")
                SRW.WriteLine(SupExtStrings.LeftSet("ALLOW_PONDING", 20, " ") & vbTab & "NO")
                SRW.WriteLine(SupExtStrings.LeftSet("SKIP_STEADY_STATE", 20, " ") & vbTab & "NO")
                SRW.WriteLine("")
                SRW.WriteLine(SupExtStrings.LeftSet("START_DATE", 20, " ") & vbTab & CDT.ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture))
                SRW.WriteLine(SupExtStrings.LeftSet("START_TIME", 20, " ") & vbTab & CDT.ToString("HH:mm:ss", Globalization.CultureInfo.InvariantCulture))
                SRW.WriteLine(SupExtStrings.LeftSet("REPORT_START_DATE", 20, " ") & vbTab & CDT.ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture))
                SRW.WriteLine(SupExtStrings.LeftSet("REPORT_START_TIME", 20, " ") & vbTab & CDT.ToString("HH:mm:ss", Globalization.CultureInfo.InvariantCulture))
                SRW.WriteLine(SupExtStrings.LeftSet("END_DATE", 20, " ") & vbTab & CDT.ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture))
                SRW.WriteLine(SupExtStrings.LeftSet("END_TIME", 20, " ") & vbTab & CDT.ToString("HH:mm:ss", Globalization.CultureInfo.InvariantCulture))
                SRW.WriteLine(SupExtStrings.LeftSet("SWEEP_START", 20, " ") & vbTab & "1/1")
                SRW.WriteLine(SupExtStrings.LeftSet("SWEEP_END", 20, " ") & vbTab & "12/31")
                SRW.WriteLine(SupExtStrings.LeftSet("DRY_DAYS", 20, " ") & vbTab & "0")
                SRW.WriteLine(SupExtStrings.LeftSet("REPORT_STEP", 20, " ") & vbTab & "00:15:00")
                SRW.WriteLine(SupExtStrings.LeftSet("WET_STEP", 20, " ") & vbTab & "00:05:00")
                SRW.WriteLine(SupExtStrings.LeftSet("DRY_STEP", 20, " ") & vbTab & "01:00:00")
                SRW.WriteLine(SupExtStrings.LeftSet("ROUTING_STEP", 20, " ") & vbTab & "0:00:30")
                SRW.WriteLine(SupExtStrings.LeftSet("RULE_STEP", 20, " ") & vbTab & "00:00:00")
                SRW.WriteLine("")
                SRW.WriteLine(SupExtStrings.LeftSet("INERTIAL_DAMPING", 20, " ") & vbTab & "PARTIAL")
                SRW.WriteLine(SupExtStrings.LeftSet("NORMAL_FLOW_LIMITED", 20, " ") & vbTab & "BOTH")
                SRW.WriteLine(SupExtStrings.LeftSet("FORCE_MAIN_EQUATION", 20, " ") & vbTab & "H-W")
                SRW.WriteLine(SupExtStrings.LeftSet("VARIABLE_STEP", 20, " ") & vbTab & "0.75")
                SRW.WriteLine(SupExtStrings.LeftSet("LENGTHENING_STEP", 20, " ") & vbTab & "0")
                SRW.WriteLine(SupExtStrings.LeftSet("MIN_SURFAREA", 20, " ") & vbTab & "0")
                SRW.WriteLine(SupExtStrings.LeftSet("MAX_TRIALS", 20, " ") & vbTab & "0")
                SRW.WriteLine(SupExtStrings.LeftSet("HEAD_TOLERANCE", 20, " ") & vbTab & "0")
                SRW.WriteLine(SupExtStrings.LeftSet("SYS_FLOW_TOL", 20, " ") & vbTab & "5")
                SRW.WriteLine(SupExtStrings.LeftSet("LAT_FLOW_TOL", 20, " ") & vbTab & "5")
                SRW.WriteLine(SupExtStrings.LeftSet("MINIMUM_STEP", 20, " ") & vbTab & "0.5")
                SRW.WriteLine(SupExtStrings.LeftSet("THREADS", 20, " ") & vbTab & "1")
                SRW.WriteLine("")
                SRW.WriteLine("[EVAPORATION]")
                SRW.WriteLine(SupExtStrings.LeftSet(";;Data Source", 16, " ") & vbTab & "Parameters")
                SRW.WriteLine(";;--------------" & vbTab & "----------------")
                ' Evaporation is written as a constant zero, so the simulation gets no evaporation
                ' input from the drawing.
                SRW.WriteLine(SupExtStrings.LeftSet("CONSTANT", 16, " ") & vbTab & "0.0")
                SRW.WriteLine(SupExtStrings.LeftSet("DRY_ONLY", 16, " ") & vbTab & "NO")
                SRW.WriteLine("")
                SRW.WriteLine("[SUBCATCHMENTS]")
                SRW.WriteLine(SupExtStrings.LeftSet(";;Name", 16, " ") & vbTab &
                              SupExtStrings.LeftSet("Rain Gage", 16, " ") & vbTab &
                              SupExtStrings.LeftSet("Outlet", 16, " ") & vbTab &
                              SupExtStrings.LeftSet("Area", 8, " ") & vbTab &
                              SupExtStrings.LeftSet("%Imperv", 8, " ") & vbTab &
                              SupExtStrings.LeftSet("Width", 8, " ") & vbTab &
                              SupExtStrings.LeftSet("%Slope", 8, " ") & vbTab &
                              SupExtStrings.LeftSet("CurbLen", 8, " ") & vbTab &
                              SupExtStrings.LeftSet("SnowPack", 16, " "))
                SRW.WriteLine(";;--------------" & vbTab & "----------------" & vbTab & "----------------" & vbTab & "--------" & vbTab & "--------" & vbTab & "--------" & vbTab & "--------" & vbTab & "--------" & vbTab & "----------------")
                ' Divisor turning drawing area into acres. For example, 87120 square feet / 43560
                ' = 2.000 acres, and with UniVal 6, 10000 / 4046.8564224 = 2.471 acres.
                Dim AB2 As Double = 1
                ' The unit code comes from the project settings; 6 selects the metric divisor and
                ' every other code is treated as square feet.
                Select Case Project.SystemDetails("").UniVal
                    Case 6 : AB2 = 4046.8564224
                    Case Else : AB2 = 43560
                End Select
                For Each CNM As String In NamesUsed
                    ' DivideBy turns the stored drawing area into acres. The result is formatted
                    ' to three decimals with a period separator regardless of locale.
                    Dim CVL As String = SupGenDouble.DivideBy(AreaDict.Item(CNM), AB2).ToString("0.000", Globalization.CultureInfo.InvariantCulture)
                    Dim ICVL As String = "0"
                    ' Defaults apply when a name has no table data or a key is missing:
                    ' imperviousness "0", outlet "*", slope "0" and width "0".
                    Dim IQRY As String = "%Imperv" : Dim SIMP As String = "*" : Dim OUTL As String = "Outlet" : Dim SLOP As String = "0" : Dim SLQR As String = "%Slope" : Dim SFVL As String = "0" : Dim WDQR As String = "Width"
                    ' Keys are looked up exactly as spelled, percent signs included, in the
                    ' dictionary that EntityData.GetData returned for this name.
                    If XdtDict.ContainsKey(CNM) Then
                        Dim HLS As Generic.Dictionary(Of String, String) = XdtDict(CNM)
                        If HLS.ContainsKey(IQRY) Then ICVL = HLS(IQRY)
                        If HLS.ContainsKey(OUTL) Then SIMP = HLS(OUTL)
                        If HLS.ContainsKey(SLQR) Then SLOP = HLS(SLQR)
                        If HLS.ContainsKey(WDQR) Then SFVL = HLS(WDQR)
                    End If
                    SRW.Write(SupExtStrings.LeftSet(CNM, 18, " ") & vbTab)      '"Name
                    ' The rain gage column is always an asterisk, and CurbLen below is always "0",
                    ' whatever data is attached.
                    SRW.Write(SupExtStrings.LeftSet("*", 18, " ") & vbTab)      '"Rain Gage
                    SRW.Write(SupExtStrings.LeftSet(SIMP, 16, " ") & vbTab)     '"Outlet
                    SRW.Write(SupExtStrings.LeftSet(CVL, 8, " ") & vbTab)       '"Area
                    SRW.Write(SupExtStrings.LeftSet(ICVL, 8, " ") & vbTab)      '"%Imperv
                    SRW.Write(SupExtStrings.LeftSet(SFVL, 8, " ") & vbTab)      '"Width
                    SRW.Write(SupExtStrings.LeftSet(SLOP, 8, " ") & vbTab)      '"%Slope
                    SRW.Write(SupExtStrings.LeftSet("0", 12, " ") & vbTab)      '"CurbLen
                    SRW.Write(StrDup(16, " "))                                  '"SnowPack
                    SRW.WriteLine()
                Next
                SRW.WriteLine("")
                SRW.WriteLine("[SUBAREAS]")
                SRW.WriteLine(SupExtStrings.LeftSet(";;Subcatchment", 16, " ") & vbTab &
                              SupExtStrings.LeftSet("N-Imperv", 10, " ") & vbTab &
                              SupExtStrings.LeftSet("N-Perv", 10, " ") & vbTab &
                              SupExtStrings.LeftSet("S-Imperv", 10, " ") & vbTab &
                              SupExtStrings.LeftSet("S-Perv", 10, " ") & vbTab &
                              SupExtStrings.LeftSet("PctZero", 10, " ") & vbTab &
                              SupExtStrings.LeftSet("RouteTo", 10, " ") & vbTab & "PctRouted", 10)
                SRW.WriteLine(";;--------------" & vbTab & "----------" & vbTab & "----------" & vbTab & "----------" & vbTab & "----------" & vbTab & "----------" & vbTab & "----------" & vbTab & "----------")
                ' Every subcatchment gets the same fixed roughness, depression storage, PctZero
                ' and RouteTo values. Only the name comes from the drawing here.
                For Each CNM As String In NamesUsed
                    SRW.Write(SupExtStrings.LeftSet(CNM, 16, " ") & vbTab)      '"Subcatchment
                    SRW.Write(SupExtStrings.LeftSet("0.016", 10, " ") & vbTab)  '"N-Iimperv
                    SRW.Write(SupExtStrings.LeftSet("0.025", 10, " ") & vbTab)  '"N-Perv
                    SRW.Write(SupExtStrings.LeftSet("0.1", 10, " ") & vbTab)    '"S-Imperv
                    SRW.Write(SupExtStrings.LeftSet("0.3", 10, " ") & vbTab)    '"S-Perv
                    SRW.Write(SupExtStrings.LeftSet("1", 10, " ") & vbTab)      '"PctZero
                    SRW.Write(SupExtStrings.LeftSet("OUTLET", 10, " ") & vbTab) '"RouteTo
                    SRW.Write(StrDup(10, " "))                                  '"PctRouted
                    SRW.WriteLine()
                Next
                SRW.WriteLine("")
                SRW.WriteLine("[INFILTRATION]")
                SRW.WriteLine(SupExtStrings.LeftSet(";;Subcatchment", 16, " ") & vbTab &
                              SupExtStrings.LeftSet("Param1", 10, " ") & vbTab &
                              SupExtStrings.LeftSet("Param2", 10, " ") & vbTab &
                              SupExtStrings.LeftSet("Param3", 10, " ") & vbTab &
                              SupExtStrings.LeftSet("Param4", 10, " ") & vbTab &
                              SupExtStrings.LeftSet("Param5", 10, " "))
                SRW.WriteLine(";;--------------" & vbTab & "----------" & vbTab & "----------" & vbTab & "----------" & vbTab & "----------" & vbTab & "----------")
                ' Writes identical fixed infiltration values for each name; none of them are read
                ' from the attached table data.
                For Each CNM As String In NamesUsed
                    SRW.Write(SupExtStrings.LeftSet(CNM, 16, " ") & vbTab)      '"Subcatchment
                    SRW.Write(SupExtStrings.LeftSet("0.51", 10, " ") & vbTab)   '"Param1
                    SRW.Write(SupExtStrings.LeftSet("0.50", 10, " ") & vbTab)   '"Param2
                    SRW.Write(SupExtStrings.LeftSet("0.0018", 10, " ") & vbTab) '"Param3
                    SRW.Write(SupExtStrings.LeftSet("7", 10, " ") & vbTab)      '"Param4
                    SRW.Write(SupExtStrings.LeftSet("0", 10, " "))              '"Param5
                    SRW.WriteLine()
                Next
                SRW.WriteLine("")
                SRW.WriteLine("[REPORT]")
                SRW.WriteLine(";;Reporting Options")
                SRW.WriteLine("SUBCATCHMENTS" & vbTab & "ALL")
                SRW.WriteLine("NODES" & vbTab & "ALL")
                SRW.WriteLine("LINKS" & vbTab & "ALL")
                SRW.WriteLine("")
                SRW.WriteLine("[TAGS]")
                SRW.WriteLine("")
                SRW.WriteLine("[MAP]")
                ' The map extent is fixed at 0 to 10000 in both directions rather than taken from
                ' the collected vertices.
                SRW.WriteLine("DIMENSIONS" & vbTab & "0.000" & vbTab & "0.000" & vbTab & "10000.000" & vbTab & "10000.000")
                SRW.WriteLine("Units" & vbTab & "None")
                SRW.WriteLine("")
                ' The coordinates and vertices sections get headers only, because this command
                ' produces no nodes or links.
                SRW.WriteLine("[COORDINATES]")
                SRW.WriteLine(SupExtStrings.LeftSet(";;Node", 16, " ") & vbTab &
                              SupExtStrings.LeftSet("X-Coord", 18, " ") & vbTab &
                              SupExtStrings.LeftSet("Y-Coord", 18, " "))
                SRW.WriteLine(";;--------------" & vbTab & "------------------" & vbTab & "------------------")
                SRW.WriteLine("")
                SRW.WriteLine("[VERTICES]")
                SRW.WriteLine(SupExtStrings.LeftSet(";;Link", 16, " ") & vbTab &
                               SupExtStrings.LeftSet("X-Coord", 18, " ") & vbTab &
                               SupExtStrings.LeftSet("Y-Coord", 18, " "))
                SRW.WriteLine(";;--------------" & vbTab & "------------------" & vbTab & "------------------")
                SRW.WriteLine("")
                SRW.WriteLine("[Polygons]")
                SRW.WriteLine(SupExtStrings.LeftSet(";;Subcatchment", 16, " ") & vbTab &
                               SupExtStrings.LeftSet("X-Coord", 18, " ") & vbTab &
                               SupExtStrings.LeftSet("Y-Coord", 18, " "))
                SRW.WriteLine(";;--------------" & vbTab & "------------------" & vbTab & "------------------")
                ' Each vertex becomes its own row prefixed with the subcatchment name, so a shape
                ' with four collected points yields four rows. Coordinates are written to three
                ' decimals with a period separator, and Z is not written.
                For Each CNM As String In NamesUsed
                    Dim PLY As Generic.List(Of AG.Point3d) = VrtDict.Item(CNM)
                    For Each Pt As AG.Point3d In PLY
                        Dim XCV As String = Pt.X.ToString("0.000", Globalization.CultureInfo.InvariantCulture)
                        Dim YCV As String = Pt.Y.ToString("0.000", Globalization.CultureInfo.InvariantCulture)
                        SRW.Write(SupExtStrings.LeftSet(CNM, 16, " ") & vbTab)   '"Subcatchment
                        SRW.Write(SupExtStrings.LeftSet(XCV, 18, " ") & vbTab)  '"X-Coord
                        SRW.Write(SupExtStrings.LeftSet(YCV, 18, " "))           '"Y-Coord
                        SRW.WriteLine()
                    Next
                Next
                SRW.Close()
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Converts a coordinate string such as "(1.5,2,0)" into its numbers, one per line, each
    ''' formatted with the pattern that SupGenFormat.FormatStr builds for NumDec decimals.
    ''' </summary>
    Private Function FormatPoint(OrgStr As String, NumDec As Integer) As String
        Dim StrF As String = SupGenFormat.FormatStr(NumDec, False)
        ' Parentheses and apostrophes are stripped so that only the comma-separated numbers remain
        ' for the split below.
        OrgStr = OrgStr.Replace("(", "").Replace(")", "")
        OrgStr = OrgStr.Replace("'", "")
        Dim OLD As New Generic.List(Of String)(OrgStr.Split(","))
        Dim NewStr As String = ""
        For Each OPT As String In OLD
            ' A line break is placed before each value except the first, so the three parts above
            ' come out as three lines with no trailing break.
            NewStr &= IIf(SupExtStrings.IsValid(NewStr), vbCrLf, "") & SupExtStrings.ToDouble(OPT).ToString(StrF)
        Next
        Return NewStr
    End Function
End Module
