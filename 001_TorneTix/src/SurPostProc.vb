' Builds surfaces and export files from a zipped mass-point database (.mpz). QueryData is the
' command: it asks for an option. OpenExtract unpacks the chosen archive into a cached temp folder
' and loads its header into the module fields. ObtainRect gets a rectangle from two picked
' corners. ObtainData reads the triangles inside that rectangle from the binary cache files into
' PntLst and TriLst. Because the module fields carry state between these calls, OpenExtract must
' succeed before ObtainData runs. The callers turn the result into a boundary label, an export
' file, an imported grid or TIN surface, or a replacement for a selected surface, and temp files
' gathered in DelLst are deleted when QueryData ends.
Imports System.Text
Imports System.Windows.Forms
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

Public Module SurPostProc
    ''' <summary>
    ''' Last database path used; the open dialog offers it as its starting file name, and it
    ''' persists between runs of the command because it is a module field.
    ''' </summary>
    Dim LstFil As String = ""
    ''' <summary>
    ''' Current database path. When it is empty, OpenExtract shows the file dialog. QueryData
    ''' empties it at the start, and only the Update option sets it before calling OpenExtract.
    ''' </summary>
    Dim MpzFil As String = ""
    ''' <summary>
    ''' Cache folder for the unpacked archive, and the surface name taken from the archive's file
    ''' name; OpenExtract sets both.
    ''' </summary>
    Dim SrcFol As String = ""
    Dim SurNam As String = ""

    ''' <summary>
    ''' Header (.mpi), point (.mpc) and triangle (.mpt) files inside SrcFol, each named after the
    ''' archive.
    ''' </summary>
    Dim HdrFil As String = ""
    Dim PntFil As String = ""
    Dim TriFil As String = ""

    ''' <summary>
    ''' Data extents read from the header. ObtainData splits the east and north ranges into 256
    ''' cells each to match the cell bytes stored with every triangle.
    ''' </summary>
    Dim EasMin As Double = 0
    Dim NorMin As Double = 0
    Dim ElvMin As Double = 0
    Dim EasMax As Double = 0
    Dim NorMax As Double = 0
    Dim ElvMax As Double = 0
    ''' <summary>
    ''' Point and triangle counts from the header; only the Bounds label shows them.
    ''' </summary>
    Dim NumPts As Integer = 0
    Dim NumTri As Integer = 0

    ''' <summary>
    ''' Coordinate system code from the header's PRJALI line, which must match the drawing's code,
    ''' and the units value from DWGUNI, which is passed to every TinFile built here.
    ''' </summary>
    Dim FilSys As String = ""
    Dim FilUni As Integer = 0
    Dim BndAct As Boolean = False
    Dim BndCnt As Integer = 0
    Dim BndLst As New List(Of Point2d)

    ''' <summary>
    ''' Header extents as a box; used for the Bounds tile and for the overlap test in ObtainData.
    ''' </summary>
    Dim ZipExt As Extents3d
    ''' <summary>
    ''' Temp files to delete when QueryData finishes.
    ''' </summary>
    Dim DelLst As New List(Of String)
    ''' <summary>
    ''' Filled by ObtainData; each triangle's Id1..Id3 are positions in PntLst, not indices in the
    ''' point file.
    ''' </summary>
    Dim PntLst As List(Of Point3d)
    Dim TriLst As List(Of TinSupport.TinTriangle)

    ''' <summary>
    ''' Command entry: checks drawing units, asks for an option, runs that branch, remembers the
    ''' database used, then deletes the listed temp files.
    ''' </summary>
    Public Sub QueryData()
        ' Emptying this makes OpenExtract show the file dialog for Bounds, Export, Grid and Tin;
        ' Update sets it from the selected surface instead.
        MpzFil = ""
        SupExtEditor.DrawClear(SupExtEditor.ActEdt)
        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")

        Dim RegSub = "SurQueDbs"
        ' Only feet, meters and US survey feet drawings go further; any other units print a
        ' message, and only the temp-file cleanup below still runs.
        Select Case SupExtDatabase.ActDbs.Lunits
            Case UnitsValue.Feet, UnitsValue.Meters, UnitsValue.USSurveyFeet
                Dim OptOpt As New Autodesk.AutoCAD.EditorInput.PromptKeywordOptions(vbLf & "DS> Option: ")
                OptOpt.Keywords.Add("Bounds")
                OptOpt.Keywords.Add("Export")
                OptOpt.Keywords.Add("Grid")
                OptOpt.Keywords.Add("Tin")
                OptOpt.Keywords.Add("Update")
                OptOpt.AllowNone = True
                OptOpt.Keywords.Default = SupExtRegistry.RegGetValue("C3DTools", RegSub, "PriOpt", "Bounds")
                Dim resOpt As PromptResult = SupExtEditor.ActEdt.GetKeywords(OptOpt)
                If resOpt.Status = PromptStatus.OK Or resOpt.Status = PromptStatus.Keyword Then
                    ' The choice is saved under PriOpt so the next run offers it as the default
                    ' keyword.
                    SupExtRegistry.RegPutValue("C3DTools", RegSub, "PriOpt", resOpt.StringResult)
                    Select Case resOpt.StringResult
                        Case "Bounds"
                            If OpenExtract() = True Then
                                Using T As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction

                                    ' Label lines: file name, file timestamp, the coordinate
                                    ' system when one is set, then size, elevation range and
                                    ' counts.
                                    Dim FilTag As String = System.IO.Path.GetFileName(MpzFil)
                                    FilTag += vbCrLf & FileDateTime(MpzFil)
                                    If SupExtStrings.IsValid(FilSys) = True Then FilTag += vbCrLf & "CRDSYS: " & FilSys

                                    Dim Sw1 As String = Format(SupExtExtents3d.Width(ZipExt), "0.00")
                                    Dim Sh1 As String = Format(SupExtExtents3d.Height(ZipExt), "0.00")
                                    Dim Sd1 As String = Format(SupExtExtents3d.Depth(ZipExt), "0.00")
                                    FilTag += vbCrLf & "(" & Sw1 & "w " & Sh1 & "h " & Sd1 & "d)"
                                    ' The elevation line appears only when the data has height;
                                    ' e.g. MinPoint.Z 50 and MaxPoint.Z 80 give "50.00 to 80.00",
                                    ' while a flat database gets no such line.
                                    If ZipExt.MaxPoint.Z - ZipExt.MinPoint.Z > 0 Then
                                        FilTag += vbCrLf & Format(ZipExt.MinPoint.Z, "0.00") & " to " & Format(ZipExt.MaxPoint.Z, "0.00")
                                    End If
                                    ' "N0" adds group separators and no decimals, e.g. 1234567
                                    ' becomes "1,234,567" under an English culture.
                                    FilTag += vbCrLf & "NumPts: " & NumPts.ToString("N0")
                                    FilTag += vbCrLf & "NumTri: " & NumTri.ToString("N0")

                                    ' The tile is drawn over the database extents, not over a
                                    ' picked area, so Bounds needs no rectangle or data read.
                                    ComSupport.DrawMapTile(ZipExt, "", FilTag, 0)
                                    T.Commit()
                                End Using
                            End If
                        Case "Export"
                            If OpenExtract() = True Then
                                ' Cloud, grid and TIN export filters are merged and sorted into
                                ' one dialog filter.
                                Dim ExpFls As New List(Of String)
                                ExpFls.AddRange(CloudSupport.CldExportFilters.ToArray)
                                ExpFls.AddRange(GridSupport.GrdExportFilters.ToArray)
                                ExpFls.AddRange(TinSupport.TinExportFilters.ToArray)
                                ExpFls.Sort()

                                Using FilDlg As New SaveFileDialog
                                    FilDlg.Filter = SupGenSystem.ExtFilters(ExpFls)
                                    FilDlg.Title = "Designate Export File"
                                    If FilDlg.ShowDialog() = DialogResult.OK Then
                                        ' ExportType decides the branch from the chosen file name.
                                        ' Only "CLD", "GRD" and "TIN" write anything, and any
                                        ' other result ends the option after the rectangle is
                                        ' picked.
                                        Dim ExpTyp As String = ComSupport.ExportType(FilDlg.FileName)
                                        Dim OptTyp As Integer = GridSupport.GrdOutputOption(FilDlg.FileName)
                                        Dim MapExt As Extents3d = ObtainRect()
                                        If SupExtExtents3d.IsValid(MapExt) = True Then
                                            Dim ExpFlg As Boolean = True
                                            ' Stays -1 for non-grid exports. Cancelling the
                                            ' cell-size prompt clears ExpFlg, so no data is read
                                            ' and no file is written.
                                            Dim CelSiz As Double = -1
                                            If ExpTyp = "GRD" Then
                                                ' Default cell size comes from the CelSiz registry
                                                ' value, or 10.0 when none is stored.
                                                Dim DefSiz As Double = SupExtRegistry.RegGetValue("C3DTools", RegSub, "CelSiz", 10.0)
                                                Dim DblOpt As New PromptDoubleOptions(vbCrLf & "DS> Grid Cell Size:")
                                                DblOpt.DefaultValue = DefSiz
                                                DblOpt.UseDefaultValue = True
                                                Dim DblRes As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(DblOpt)
                                                If DblRes.Status = PromptStatus.OK Then
                                                    CelSiz = DblRes.Value
                                                Else
                                                    ExpFlg = False
                                                End If
                                            End If
                                            If ExpFlg = True Then
                                                ' False when the rectangle misses the data or holds
                                                ' no whole triangle; nothing is exported then.
                                                If ObtainData(MapExt) = True Then
                                                    If ExpTyp = "CLD" Then
                                                        Using CloudFil As New CloudFile()
                                                            For Each PntPos As Point3d In PntLst
                                                                ' Every extracted point becomes one cloud point
                                                                ' carrying its own coordinates.
                                                                Dim CldPnt As New CloudSupport.CloudPoint With {.S = 1, .C = 2, .X = PntPos.X, .Y = PntPos.Y, .Z = PntPos.Z}
                                                                CloudFil.Add(CldPnt)
                                                            Next
                                                            CloudFil.Export(FilDlg.FileName)
                                                        End Using
                                                    ElseIf ExpTyp = "GRD" Then
                                                        ' The value GrdOutputOption returns for the chosen
                                                        ' file name is passed to SaveFile as the save
                                                        ' format.
                                                        Dim GrdTyp As Integer = GridSupport.GrdOutputOption(FilDlg.FileName)
                                                        ' The grid spans the picked rectangle, not the data
                                                        ' extents. Each triangle is applied by looking up
                                                        ' its three vertices in PntLst through its ids.
                                                        Dim GrdSrf As New GridSurface(SupExtDateTime.DateTimeKey(Nothing), MapExt, CelSiz)
                                                        GrdSrf.PrjCod = Project.DwgCodeGet
                                                        For Each TriPos As TinSupport.TinTriangle In TriLst
                                                            Dim P1 As Point3d = PntLst(TriPos.Id1)
                                                            Dim P2 As Point3d = PntLst(TriPos.Id2)
                                                            Dim P3 As Point3d = PntLst(TriPos.Id3)
                                                            GrdSrf.ApplyTriangle(P1, P2, P3)
                                                        Next
                                                        GrdSrf.UpdateBounds()
                                                        GrdSrf.IsValid = True
                                                        If GrdSrf.SaveFile(FilDlg.FileName, GrdTyp) = False Then MsgBox("Error Creating Export File", MsgBoxStyle.Exclamation, "C3DTools")
                                                        GrdSrf = Nothing
                                                    ElseIf ExpTyp = "TIN" Then
                                                        ' TIN extents are taken from the extracted points
                                                        ' rather than from the rectangle, and the
                                                        ' description stores the database path.
                                                        Dim TinFil As New TinFile With {.Extents = SupExtPoint3d.Extents(PntLst), .Description = MpzFil, .Points = PntLst, .Triangles = TriLst, .Units = FilUni}
                                                        If TinFil.Export(FilDlg.FileName, 0) = False Then MsgBox("Error Creating Export File", MsgBoxStyle.Exclamation, "C3DTools")
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End Using
                            End If
                        Case "Grid"
                            If OpenExtract() = True Then                        ' Open Work Files
                                ' A fixed name in the temp folder. It is listed for deletion
                                ' before use, so it is removed at the end even if saving or
                                ' importing fails after the file was written.
                                Dim GrdFil As String = IO.Path.GetTempPath & "tempfile.asc"
                                DelLst.Add(GrdFil)
                                Dim MapExt As Extents3d = ObtainRect()
                                If SupExtExtents3d.IsValid(MapExt) = True Then ' Area Selected
                                    Dim DefSiz As Double = SupExtRegistry.RegGetValue("C3DTools", RegSub, "CelSiz", 10.0)
                                    Dim DblOpt As New PromptDoubleOptions(vbCrLf & "DS> Grid Cell Size:")
                                    DblOpt.DefaultValue = DefSiz
                                    DblOpt.UseDefaultValue = True
                                    Dim DblRes As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(DblOpt)
                                    ' Cancelling the cell size ends the option without reading any
                                    ' data.
                                    If DblRes.Status = PromptStatus.OK Then
                                        If ObtainData(MapExt) = True Then
                                            Dim GrdTyp As Integer = GridSupport.GrdOutputOption(GrdFil)
                                            Dim GrdSrf As New GridSurface(SupExtDateTime.DateTimeKey(Nothing), MapExt, DblRes.Value)
                                            GrdSrf.PrjCod = Project.DwgCodeGet
                                            For Each TriPos As TinSupport.TinTriangle In TriLst
                                                Dim P1 As Point3d = PntLst(TriPos.Id1)
                                                Dim P2 As Point3d = PntLst(TriPos.Id2)
                                                Dim P3 As Point3d = PntLst(TriPos.Id3)
                                                GrdSrf.ApplyTriangle(P1, P2, P3)
                                            Next
                                            GrdSrf.UpdateBounds()
                                            GrdSrf.IsValid = True
                                            ' The grid is imported into the drawing only when the
                                            ' temp file was saved, under the archive's name and
                                            ' with the database path.
                                            If GrdSrf.SaveFile(GrdFil, GrdTyp) = True Then
                                                Using T As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                                                    Surfaces.ImportGrid(GrdFil, SurNam, MpzFil)
                                                    T.Commit()
                                                End Using
                                            Else
                                                MsgBox("Error Creating Temporary File", MsgBoxStyle.Exclamation, "C3DTools")
                                            End If
                                            GrdSrf = Nothing
                                        End If
                                        ' Clears editor graphics once a cell size was accepted,
                                        ' whether or not data was found.
                                        SupExtEditor.DrawClear(SupExtEditor.ActEdt)
                                    End If
                                End If
                            End If
                        Case "Tin"
                            If OpenExtract() = True Then                        ' Open Work Files
                                ' The extracted triangles are written as a temp XML TIN and then
                                ' imported.
                                Dim TinFil As String = IO.Path.GetTempPath & "tempfile.xml"
                                DelLst.Add(TinFil)
                                Dim MapExt As Extents3d = ObtainRect()
                                If SupExtExtents3d.IsValid(MapExt) = True Then ' Area Selected
                                    If ObtainData(MapExt) = True Then
                                        ' Extents come from the extracted points, as in the TIN
                                        ' export.
                                        Dim SurOut As New TinFile With {.Extents = SupExtPoint3d.Extents(PntLst), .Description = MpzFil, .Points = PntLst, .Triangles = TriLst, .Units = FilUni}
                                        If SurOut.Export(TinFil, 0) = False Then
                                            MsgBox("Error Creating Export File", MsgBoxStyle.Exclamation, "C3DTools")
                                        Else
                                            Using T As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                                                Surfaces.ImportTin(TinFil, SurNam, MpzFil)
                                                T.Commit()
                                            End Using
                                        End If
                                    End If
                                End If
                            End If
                        ' All Update work runs in one transaction, which is committed even when a
                        ' step is cancelled or fails.
                        Case "Update"
                            Using Tc As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                                ' Proceeds only when a surface was picked and its description
                                ' names an existing file. That path becomes MpzFil, so OpenExtract
                                ' skips the dialog and reopens the database the surface came from.
                                Dim SurInf As Surfaces.SurfaceInfo = Surfaces.EditorSelect
                                If SurInf.ValRes = True Then
                                    If SupExtStrings.IsValid(SurInf.SurDes) = True Then
                                        If IO.File.Exists(SurInf.SurDes) = True Then
                                            MpzFil = SurInf.SurDes
                                            If OpenExtract() = True Then
                                                ' Statistics of the picked surface; for a grid, its
                                                ' cell height and width supply the default cell
                                                ' size.
                                                Dim StaDic As Dictionary(Of String, String) = Surfaces.GetStatDict(SurInf.ObjOid, False)
                                                SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Select NEW Surface Extents ...", True)
                                                Dim BndExt As Extents3d = ObtainRect()
                                                If SupExtExtents3d.IsValid(BndExt) = True Then
                                                    If SurInf.SurTyp = "GRD" Then
                                                        ' Mean of the current cell sides, e.g. CellHeight 4
                                                        ' and CellWidth 6 give a default of 5.
                                                        Dim GrdSiz As Double = (SupExtStrings.ToDouble(StaDic!CellHeight) + SupExtStrings.ToDouble(StaDic!CellWidth)) / 2
                                                        Dim DblOpt As New PromptDoubleOptions(vbCrLf & "DS> Grid Cell Size:")
                                                        DblOpt.DefaultValue = GrdSiz
                                                        DblOpt.UseDefaultValue = True
                                                        Dim DblRes As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(DblOpt)
                                                        If DblRes.Status = PromptStatus.OK Then
                                                            If ObtainData(BndExt) = True Then
                                                                Dim GrdFil As String = IO.Path.GetTempPath & "tempfile.asc"
                                                                Dim GrdDat As New GridSurface(SupExtDateTime.DateTimeKey(Nothing), BndExt, DblRes.Value)
                                                                For Each TriPos As TinSupport.TinTriangle In TriLst
                                                                    Dim P1 As Point3d = PntLst(TriPos.Id1)
                                                                    Dim P2 As Point3d = PntLst(TriPos.Id2)
                                                                    Dim P3 As Point3d = PntLst(TriPos.Id3)
                                                                    GrdDat.ApplyTriangle(P1, P2, P3)
                                                                Next
                                                                GrdDat.UpdateBounds()
                                                                GrdDat.IsValid = True
                                                                ' The old surface is erased only after the new grid
                                                                ' file is saved, then the replacement is imported
                                                                ' under SurNam; format 0 is passed here, not a value
                                                                ' from GrdOutputOption.
                                                                If GrdDat.SaveFile(GrdFil, 0) = True Then
                                                                    SupExtDatabase.ObjectErase(SupExtDatabase.ActDbs, SurInf.ObjOid)
                                                                    Surfaces.ImportGrid(GrdFil, SurNam, MpzFil)
                                                                End If
                                                                GrdDat = Nothing
                                                                ' Listed for deletion after the save attempt, so the
                                                                ' cleanup at the end of QueryData removes it.
                                                                DelLst.Add(GrdFil)
                                                            End If
                                                        End If
                                                    ElseIf SurInf.SurTyp = "TIN" Then
                                                        Dim TinFil As String = IO.Path.GetTempPath & "tempfile.xml"
                                                        If ObtainData(BndExt) = True Then
                                                            Dim TinDat As New TinFile With {.Extents = SupExtPoint3d.Extents(PntLst), .Description = MpzFil, .Points = PntLst, .Triangles = TriLst, .Units = FilUni}
                                                            ' As with grids, the old TIN is erased only once the
                                                            ' new file exists.
                                                            If TinDat.Export(TinFil, 0) = True Then
                                                                SupExtDatabase.ObjectErase(SupExtDatabase.ActDbs, SurInf.ObjOid)
                                                                Surfaces.ImportTin(TinFil, SurNam, MpzFil)
                                                            End If
                                                            DelLst.Add(TinFil)
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                                Tc.Commit()
                            End Using
                    End Select
                End If
                ' Remembered for the next file dialog; it is empty when the dialog was cancelled.
                LstFil = MpzFil
            Case Else
                SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Current Drawing Units Must Be Feet/Meter", True)
        End Select
        ' Deletes each listed temp file that still exists.
        If DelLst.Count > 0 Then
            For Each FilPth As String In DelLst
                If IO.File.Exists(FilPth) = True Then
                    IO.File.Delete(FilPth)
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Returns True only when a database path is set, its three cache files exist after extraction,
    ''' and the header's coordinate system matches the drawing's.
    ''' </summary>
    Private Function OpenExtract() As Boolean
        Dim RtnVal As Boolean = False
        ' Asks for a file only when MpzFil is empty. The dialog starts at LstFil, and cancelling
        ' leaves MpzFil empty, so the function returns False.
        If SupExtStrings.IsInvalid(MpzFil) = True Then
            Using FilDlg As New OpenFileDialog
                FilDlg.Filter = "MassPoints Zip Database (*.mpz)|*.mpz"
                FilDlg.Title = "Select Zip Database"
                FilDlg.FileName = LstFil
                If FilDlg.ShowDialog() = DialogResult.OK Then
                    MpzFil = FilDlg.FileName
                End If
            End Using
        End If
        If SupExtStrings.IsValid(MpzFil) = True Then
            SurNam = System.IO.Path.GetFileNameWithoutExtension(MpzFil)
            ' The archive is unpacked into a temp folder named after the file and its full path, so
            ' later calls on the same database reuse it.
            SrcFol = IO.Path.GetTempPath() & "MPZ-" & SurNam & "-" & BitConverter.ToString(System.Security.Cryptography.SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(IO.Path.GetFullPath(MpzFil).ToUpperInvariant()))).Replace("-", "").Substring(0, 16)
            ' The three cache files the archive is expected to contain.
            HdrFil = SrcFol & "\" & SurNam & ".mpi"
            PntFil = SrcFol & "\" & SurNam & ".mpc"
            TriFil = SrcFol & "\" & SurNam & ".mpt"
            ' First use of this archive: create the folder and unpack into it.
            If Not System.IO.Directory.Exists(SrcFol) Then
                System.IO.Directory.CreateDirectory(SrcFol)
                GenCompression.DecompressZip(MpzFil, SrcFol)
            Else
                Dim MpzInf As New System.IO.FileInfo(MpzFil)
                Dim OutInf As New System.IO.DirectoryInfo(SrcFol)
                ' Re-extracts when the archive was written more than a second after the folder.
                ' E.g. an archive written 5 s after the folder gives TimSpn of -5 s, so the old
                ' cache is deleted and unpacked again.
                Dim TimSpn As TimeSpan = OutInf.LastWriteTime.Subtract(MpzInf.LastWriteTime)
                If TimSpn.TotalSeconds < -1 Then
                    System.IO.Directory.Delete(SrcFol, True)
                    Dim SysDat As DateTime = DateAndTime.Now

                    ' The message is printed without a newline, and DoEvents lets it appear before
                    ' the unpack. It is then printed again with the elapsed seconds.
                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Extracting Database ... ", False)
                    SupGenSystem.DoEvents()

                    GenCompression.DecompressZip(MpzFil, SrcFol)

                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Extracting Database ... " & DateAndTime.Now.Subtract(SysDat).TotalSeconds.ToString("0.0000 Seconds"), True)
                    SupGenSystem.DoEvents()

                End If
            End If
            ' All three cache files must exist; otherwise a message is shown and False is
            ' returned.
            If IO.File.Exists(PntFil) = True AndAlso IO.File.Exists(HdrFil) = True AndAlso IO.File.Exists(TriFil) = True Then
                Using SR As New System.IO.StreamReader(HdrFil, Encoding.Default)
                    ' The header is parsed only when its first line matches exactly. Each later
                    ' line is read as KEY=value, matched by prefix, and everything after the first
                    ' "=" is converted implicitly to the field's type, e.g. "NUMPTS=1500" sets
                    ' NumPts to 1500.
                    If SR.ReadLine.Equals("MassPoints Information Header") Then
                        While SR.Peek >= 0
                            Dim XCurLin As String = SR.ReadLine
                            If XCurLin.StartsWith("EASMIN") Then
                                EasMin = XCurLin.Substring(XCurLin.IndexOf("=") + 1)
                            ElseIf XCurLin.StartsWith("NORMIN") Then
                                NorMin = XCurLin.Substring(XCurLin.IndexOf("=") + 1)
                            ElseIf XCurLin.StartsWith("ELVMIN") Then
                                ElvMin = XCurLin.Substring(XCurLin.IndexOf("=") + 1)
                            ElseIf XCurLin.StartsWith("EASMAX") Then
                                EasMax = XCurLin.Substring(XCurLin.IndexOf("=") + 1)
                            ElseIf XCurLin.StartsWith("NORMAX") Then
                                NorMax = XCurLin.Substring(XCurLin.IndexOf("=") + 1)
                            ElseIf XCurLin.StartsWith("ELVMAX") Then
                                ElvMax = XCurLin.Substring(XCurLin.IndexOf("=") + 1)
                            ElseIf XCurLin.StartsWith("PRJALI") Then
                                FilSys = XCurLin.Substring(XCurLin.IndexOf("=") + 1)
                            ElseIf XCurLin.StartsWith("DWGUNI") Then
                                FilUni = XCurLin.Substring(XCurLin.IndexOf("=") + 1)
                            ElseIf XCurLin.StartsWith("NUMPTS") Then
                                NumPts = XCurLin.Substring(XCurLin.IndexOf("=") + 1)
                            ElseIf XCurLin.StartsWith("NUMTRI") Then
                                NumTri = XCurLin.Substring(XCurLin.IndexOf("=") + 1)
                            ElseIf XCurLin.StartsWith("BNDACT") Then
                                BndAct = XCurLin.Substring(XCurLin.IndexOf("=") + 1)
                            ElseIf XCurLin.StartsWith("BNDCNT") Then
                                BndCnt = XCurLin.Substring(XCurLin.IndexOf("=") + 1)
                            End If
                        End While
                    End If
                    SR.Close()
                End Using
                ' ZipExt is rebuilt from the header's min and max corners.
                Dim MinPnt As New Point3d(EasMin, NorMin, ElvMin)
                Dim MaxPnt As New Point3d(EasMax, NorMax, ElvMax)
                ZipExt = New Extents3d(MinPnt, MaxPnt)
                Dim CurCod As String = Project.DwgCodeGet
                ' Codes are compared ignoring case. On a mismatch a message is shown and False is
                ' returned, even though the cache was already extracted.
                If FilSys.ToUpper.Equals(CurCod.ToUpper) Then
                    RtnVal = True
                Else
                    MsgBox("Current Drawing & File Coordinate System Must Match", MsgBoxStyle.Exclamation, "C3DTools")
                End If
            Else
                MsgBox("Error Accessing TIN Database Cache Files")
            End If
        End If
        Return RtnVal
    End Function
    ''' <summary>
    ''' Returns True when at least one triangle lies wholly inside the box's cell range, with PntLst
    ''' holding only the vertices those triangles use. Depends on the fields set by OpenExtract.
    ''' </summary>
    Private Function ObtainData(ByVal BoxExt As Extents3d) As Boolean
        Dim RtnVal As Boolean = False
        ' New lists on every call, so results from an earlier call are gone even when this returns
        ' False.
        PntLst = New List(Of Point3d)       ' Point Data Container
        TriLst = New List(Of TinSupport.TinTriangle) ' Triangle Data Container
        If SupExtExtents3d.Overlaps(BoxExt, ZipExt, True) = True Then
            ' Size of one cell on each axis. E.g. NorMin 1000 and NorMax 3560 give YDis = 2560 /
            ' 256 = 10.
            Dim YDis As Double = (NorMax - NorMin) / 256
            Dim XDis As Double = (EasMax - EasMin) / 256
            ' Integer conversion rounds to the nearest value. With YDis 10 and a box from Y 1104
            ' to 1503, YMin = CInt(10.4) = 10 and YMax = CInt(50.3 - 1) = 49. A triangle stored
            ' with Y cells 12..49 is kept, and one reaching cell 50 is dropped.
            Dim YMin As Integer = (BoxExt.MinPoint.Y - NorMin) / YDis + 0
            Dim XMin As Integer = (BoxExt.MinPoint.X - EasMin) / XDis + 0
            Dim YMax As Integer = (BoxExt.MaxPoint.Y - NorMin) / YDis - 1
            Dim XMax As Integer = (BoxExt.MaxPoint.X - EasMin) / XDis - 1

            Dim TriAct As UInteger = 0
            Dim SavDat As DateTime = DateAndTime.Now
            Dim TriKeys As New List(Of List(Of UInteger))
            Dim PntBuf = New Dictionary(Of UInteger, Point3d)
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Obtaining Triangles ... ", False)
            SupGenSystem.DoEvents()
            ' Each triangle record is 16 bytes: four cell bytes (Y min, X min, Y max, X max), then
            ' three UInt32 point indices. The loop count is the file length divided by 16.
            Using BR1 As New IO.BinaryReader(IO.File.Open(TriFil, IO.FileMode.Open, IO.FileAccess.Read))
                Using PntStr As New IO.BinaryReader(IO.File.Open(PntFil, IO.FileMode.Open, IO.FileAccess.Read))
                    For TriCur As UInteger = 0 To (BR1.BaseStream.Length / 16) - 1
                        Dim YMinPos As Byte = BR1.ReadByte : Dim XMinPos As Byte = BR1.ReadByte : Dim YMaxPos As Byte = BR1.ReadByte : Dim XMaxPos As Byte = BR1.ReadByte
                        Dim Key1Pos As UInteger = BR1.ReadUInt32() : Dim Key2Pos As UInteger = BR1.ReadUInt32() : Dim Key3Pos As UInteger = BR1.ReadUInt32()
                        ' A triangle is kept only when its whole cell range lies within the
                        ' selected cell range.
                        If YMinPos >= YMin AndAlso YMaxPos <= YMax AndAlso XMinPos >= XMin AndAlso XMaxPos <= XMax Then
                            ' Each point is 24 bytes (X, Y, Z doubles), so index 3 starts at byte
                            ' 72. The 24L makes the product a Long, so large indices don't
                            ' overflow UInteger.
                            PntStr.BaseStream.Seek(Key1Pos * 24L, IO.SeekOrigin.Begin) : Dim X1Pos As Double = PntStr.ReadDouble : Dim Y1Pos As Double = PntStr.ReadDouble : Dim Z1Pos As Double = PntStr.ReadDouble : Dim P1Pos As New Point3d(X1Pos, Y1Pos, Z1Pos)
                            PntStr.BaseStream.Seek(Key2Pos * 24L, IO.SeekOrigin.Begin) : Dim X2Pos As Double = PntStr.ReadDouble : Dim Y2Pos As Double = PntStr.ReadDouble : Dim Z2Pos As Double = PntStr.ReadDouble : Dim P2Pos As New Point3d(X2Pos, Y2Pos, Z2Pos)
                            PntStr.BaseStream.Seek(Key3Pos * 24L, IO.SeekOrigin.Begin) : Dim X3Pos As Double = PntStr.ReadDouble : Dim Y3Pos As Double = PntStr.ReadDouble : Dim Z3Pos As Double = PntStr.ReadDouble : Dim P3Pos As New Point3d(X3Pos, Y3Pos, Z3Pos)
                            ' Each file index is buffered once, so a vertex shared by several
                            ' triangles appears only once in PntLst.
                            If PntBuf.ContainsKey(Key1Pos) = False Then PntBuf.Add(Key1Pos, P1Pos)
                            If PntBuf.ContainsKey(Key2Pos) = False Then PntBuf.Add(Key2Pos, P2Pos)
                            If PntBuf.ContainsKey(Key3Pos) = False Then PntBuf.Add(Key3Pos, P3Pos)
                            ' File indices are kept for now and remapped once all points are
                            ' known.
                            TriKeys.Add(New List(Of UInteger)({Key1Pos, Key2Pos, Key3Pos}))
                            TriAct += 1
                        End If
                    Next
                    PntStr.Close()
                End Using
                BR1.Close()
            End Using
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Obtained (" & TriAct & ") Triangles & (" & PntBuf.Count & ") Points ... " & DateAndTime.Now.Subtract(SavDat).TotalSeconds.ToString("0.0000 Seconds"), True)
            SupGenSystem.DoEvents()
            If TriAct > 0 Then
                ' Maps each file index to its position in PntLst. E.g. if indices 907, 12 and 455
                ' are added in that order, they become 0, 1 and 2, and triangle (12, 455, 907)
                ' becomes (1, 2, 0). The mapping doesn't depend on the order the dictionary
                ' yields.
                Dim TriIdx As New Dictionary(Of UInteger, UInteger)
                Dim MapExt As New Extents3d
                For Each SetPos As KeyValuePair(Of UInteger, Point3d) In PntBuf
                    TriIdx.Add(SetPos.Key, PntLst.Count)
                    MapExt.AddPoint(SetPos.Value)
                    PntLst.Add(SetPos.Value)
                Next
                For Each TriSet As List(Of UInteger) In TriKeys
                    Dim TriPos As New TinSupport.TinTriangle With {.Id1 = TriIdx.Item(TriSet.Item(0)), .Id2 = TriIdx.Item(TriSet.Item(1)), .Id3 = TriIdx.Item(TriSet.Item(2))}
                    TriLst.Add(TriPos)
                Next
                TriIdx.Clear()
                PntBuf.Clear()
                TriKeys.Clear()
                RtnVal = True
            Else
                ' No whole triangle inside the box: returns False with both lists empty.
                SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> No Qualifying Triangles Found !!!", True)
            End If
        Else
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Tin DataBase Does Not Overlap Selected Area !!!", True)
        End If
        Return RtnVal
    End Function
    ''' <summary>
    ''' Returns an empty Extents3d when either prompt is cancelled, which callers detect with
    ''' IsValid. On success it includes both corners and draws the outline.
    ''' </summary>
    Private Function ObtainRect() As Extents3d
        Dim RetExt As New Extents3d
        Dim FstOpt As New PromptPointOptions(vbCrLf & "DS> First Corner: ")
        Dim FstRes As PromptPointResult = SupExtEditor.ActEdt.GetPoint(FstOpt)
        If FstRes.Status = PromptStatus.OK Then
            ' The corner prompt drags a rectangle from the first point.
            Dim SecOpt As New PromptCornerOptions(vbCrLf & "DS> Other Corner: ", FstRes.Value)
            Dim SecRes As PromptPointResult = SupExtEditor.ActEdt.GetCorner(SecOpt)
            If SecRes.Status = PromptStatus.OK Then
                RetExt.AddPoint(FstRes.Value)
                RetExt.AddPoint(SecRes.Value)
                Dim LinLst As List(Of Point3d) = SupExtExtents3d.Points2D(RetExt)
                ' Repeating the first point closes the outline.
                LinLst.Add(LinLst(0))
                SupExtEditor.DrawLines(SupExtEditor.ActEdt, LinLst, 1)
            End If
        End If
        Return RetExt
    End Function
End Module
