' Lets the user pick a rectangle over a pre-binned triangle database and turn the triangles that
' lie fully inside it into a map-tile label, an export file, or a grid or TIN surface in the
' drawing. QueryData asks for an option and calls OpenExtract before anything else. It then gets a
' rectangle from ObtainRect and calls ObtainData, which reads the triangle and point files into
' the module-level PntLst and TriLst with compact indices. The chosen branch consumes those lists.
' Temporary files written along the way are queued in DelLst and deleted when QueryData ends.
#Region "Imports"

Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

Imports System.IO
Imports GridSurface = TorneTix.Mass.GridSurface
Imports System.Windows.Forms

#End Region

Public Partial Module SurPostProc

#Region "Private Objects"

    ''' <summary>
    ''' Takes the value of MpzFil at the end of each QueryData run, including runs where every
    ''' prompt was cancelled.
    ''' </summary>
    Private LstFil As String = ""

    ''' <summary>
    ''' Path of the current source file. QueryData blanks it on entry. The Update option sets it
    ''' from the selected surface's description. It becomes the TIN description and the source
    ''' argument passed to the surface imports.
    ''' </summary>
    Private MpzFil As String = ""
    Private SrcFol As String = ""

    ''' <summary>
    ''' Passed as the surface name to Surfaces.ImportGrid and Surfaces.ImportTin. This module never
    ''' assigns it.
    ''' </summary>
    Private SurNam As String = ""

    Private HdrFil As String = ""
    ''' <summary>
    ''' Point file read by ObtainData as fixed 24-byte records of three doubles (X, Y, Z). A point's
    ''' index times 24 is its byte offset.
    ''' </summary>
    Private PntFil As String = ""
    ''' <summary>
    ''' Triangle file read by ObtainData as fixed 16-byte records: four bin bytes followed by three
    ''' UInt32 point indices into PntFil.
    ''' </summary>
    Private TriFil As String = ""

    ''' <summary>
    ''' ObtainData splits NorMin..NorMax and EasMin..EasMax into 256 equal bins, matching the
    ''' byte-sized bin numbers stored in each triangle record.
    ''' </summary>
    Private EasMin As Double = 0
    Private NorMin As Double = 0
    Private ElvMin As Double = 0

    Private EasMax As Double = 0
    Private NorMax As Double = 0
    Private ElvMax As Double = 0

    ''' <summary>
    ''' Used here only in the Bounds label, formatted with thousands separators.
    ''' </summary>
    Private NumPts As Integer = 0
    Private NumTri As Integer = 0

    ''' <summary>
    ''' FilSys becomes the CRDSYS line of the Bounds label when valid. FilUni is copied into the
    ''' Units of every TinFile written.
    ''' </summary>
    Private FilSys As String = ""
    Private FilUni As Integer = 0

    Private BndAct As Boolean = False

    Private BndCnt As Integer = 0
    Private BndLst As New List(Of Point2d)

    ''' <summary>
    ''' Extents of the whole source data set. Used for the overlap test in ObtainData and as the
    ''' map-tile box in Bounds.
    ''' </summary>
    Private ZipExt As Extents3d

    ''' <summary>
    ''' Output of ObtainData. Points are renumbered from zero, and every TinTriangle index points
    ''' into PntLst.
    ''' </summary>
    Private PntLst As List(Of Point3d)
    Private TriLst As List(Of TinSupport.TinTriangle)

    ''' <summary>
    ''' Temporary files queued for deletion at the end of QueryData. Paths are added before or after
    ''' the files are written, and only paths that exist are deleted.
    ''' </summary>
    Private DelLst As New List(Of String)

#End Region

#Region "Data Query"

    ''' <summary>
    ''' Option-driven command. Every branch except Update calls OpenExtract first and stops if it
    ''' returns False. The geometry branches then need a valid rectangle, and then a True result
    ''' from ObtainData, before they touch PntLst or TriLst.
    ''' </summary>
    Public Sub QueryData()

#Region "Initialize"

        ' Clears the previous source path and any temporary vectors left on screen, so a cancelled
        ' run leaves no stale outline and LstFil ends up blank unless a source gets opened.
        MpzFil = "" : SupExtEditor.DrawClear(SupExtEditor.ActEdt)
        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt, "")

        Dim RegSct As String = "SurQueDbs"
        Dim FilUnt As Integer = SupExtDatabase.ActDbs.Insunits

#End Region

        ' INSUNITS 2, 6 and 21 are feet, meters and US survey feet. Any other drawing unit skips
        ' straight to the error message and the cleanup.
        If (FilUnt = 2 Or FilUnt = 6 Or FilUnt = 21) Then
            Dim DbsKeyOpts As New PromptKeywordOptions(vbLf & "DS> Option: ")
            DbsKeyOpts.Keywords.Add("Bounds")
            DbsKeyOpts.Keywords.Add("Export")
            DbsKeyOpts.Keywords.Add("Grid")
            DbsKeyOpts.Keywords.Add("Tin")
            DbsKeyOpts.Keywords.Add("Update")

            ' With AllowNone set, pressing Enter accepts the default keyword. That default is the
            ' option remembered in the registry, or Bounds the first time.
            DbsKeyOpts.AllowNone = True
            DbsKeyOpts.Keywords.Default = CStr(SupExtRegistry.RegGetValue("C3DTools", RegSct, "PriOpt", "Bounds"))

            Dim DbsKeyResult As PromptResult = SupExtEditor.ActEdt.GetKeywords(DbsKeyOpts)

            ' A typed keyword and an accepted default both arrive here. The choice is saved so the
            ' next run offers it as the default.
            If (DbsKeyResult.Status = PromptStatus.OK Or DbsKeyResult.Status = PromptStatus.Keyword) Then
                SupExtRegistry.RegPutValue("C3DTools", RegSct, "PriOpt", DbsKeyResult.StringResult)

                Select Case DbsKeyResult.StringResult
                    Case "Bounds"
                        ' The label text below reads ZipExt, FilSys, NumPts and NumTri, so it runs
                        ' only after OpenExtract has returned True.
                        If (OpenExtract()) Then
                            Using DbsTrx As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction

                                Dim EntDes As String = System.IO.Path.GetFileName(MpzFil)
                                EntDes &= vbCrLf & FileDateTime(MpzFil)

                                If SupExtStrings.IsValid(FilSys) Then EntDes &= vbCrLf & "CRDSYS: " & FilSys

                                Dim EasDim As String = Format(SupExtExtents3d.Width(ZipExt), "0.00")
                                Dim NorDim As String = Format(SupExtExtents3d.Height(ZipExt), "0.00")
                                Dim ElvDim As String = Format(SupExtExtents3d.Depth(ZipExt), "0.00")

                                EntDes &= vbCrLf & "(" & EasDim & "w " & NorDim & "h " & ElvDim & "d)"

                                ' The elevation range line is added only when the data has
                                ' vertical extent. A flat data set gets just the w/h/d line.
                                If (ZipExt.MaxPoint.Z - ZipExt.MinPoint.Z > 0) Then
                                    EntDes &= vbCrLf & Format(ZipExt.MinPoint.Z, "0.00") & " to " & Format(ZipExt.MaxPoint.Z, "0.00")
                                End If

                                EntDes &= vbCrLf & "NumPts: " & NumPts.ToString("N0")
                                EntDes &= vbCrLf & "NumTri: " & NumTri.ToString("N0")

                                ComSupport.DrawMapTile(ZipExt, "", EntDes, 0)

                                DbsTrx.Commit()
                            End Using
                        End If
                    Case "Export"
                        If (OpenExtract()) Then
                            Dim FilFilLst As New List(Of String)
                            ' Cloud, grid and TIN filters are merged and sorted alphabetically
                            ' before being turned into one dialog filter string. That sorted order
                            ' is what FilterIndex later indexes.
                            FilFilLst.AddRange(CloudSupport.CldExportFilters.ToArray)
                            FilFilLst.AddRange(GridSupport.GrdExportFilters.ToArray)
                            FilFilLst.AddRange(TinSupport.TinExportFilters.ToArray)
                            FilFilLst.Sort()

                            Using SavFilDlg As New Windows.Forms.SaveFileDialog()
                                SavFilDlg.Filter = SupGenSystem.ExtFilters(FilFilLst)
                                SavFilDlg.Title = "Designate Export File"

                                If (SavFilDlg.ShowDialog() = Windows.Forms.DialogResult.OK) Then

                                    ' ExportType decides the branch from the chosen file name. Any
                                    ' type other than CLD, GRD or TIN still reads the data but
                                    ' writes nothing.
                                    Dim NewTyp As String = ComSupport.ExportType(SavFilDlg.FileName)
                                    Dim GrdOpt As Integer = GridSupport.GrdOutputOption(SavFilDlg.FileName)

                                    Dim BoxExt As Extents3d = ObtainRect()

                                    If SupExtExtents3d.IsValid(BoxExt) Then
                                        Dim SetIts As Boolean = True
                                        ' CelSiz stays -1 for non-grid exports, where it is never
                                        ' used. Cancelling the cell-size prompt sets SetIts to
                                        ' False, which skips reading and writing altogether.
                                        Dim CelSiz As Double = -1

                                        If (NewTyp = "GRD") Then
                                            Dim DblOpts As New Autodesk.AutoCAD.EditorInput.PromptDoubleOptions(vbCrLf & "DS> Grid Cell Size:")
                                            DblOpts.DefaultValue = CDbl(SupExtRegistry.RegGetValue("C3DTools", RegSct, "CelSiz", 10.0))
                                            DblOpts.UseDefaultValue = True

                                            Dim DblResult As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(DblOpts)

                                            If (DblResult.Status = PromptStatus.OK) Then
                                                CelSiz = DblResult.Value
                                            Else : SetIts = False
                                            End If
                                        End If

                                        If (SetIts) Then
                                            If (ObtainData(BoxExt)) Then
                                                If (NewTyp = "CLD") Then
                                                    Using NewCld As New CloudFile

                                                        For Each Loc As Point3d In PntLst
                                                            Dim Pnt As New CloudSupport.CloudPoint
                                                            Pnt.S = 1 : Pnt.C = 2
                                                            Pnt.X = Loc.X : Pnt.Y = Loc.Y : Pnt.Z = Loc.Z
                                                            NewCld.Add(Pnt)
                                                        Next

                                                        NewCld.Export(SavFilDlg.FileName)
                                                    End Using

                                                ElseIf (NewTyp = "GRD") Then

                                                    ' FilterIndex is one-based. Index 1 falls back to
                                                    ' the chosen file name. A higher index reads the
                                                    ' sorted filter list two places lower, so index 3
                                                    ' uses FilFilLst(1) to decide the grid output
                                                    ' option.
                                                    Dim GrdOut As Integer = GridSupport.GrdOutputOption(If(SavFilDlg.FilterIndex > 1, FilFilLst(SavFilDlg.FilterIndex - 2), SavFilDlg.FileName))

                                                    ' The grid covers the picked rectangle, not the
                                                    ' extents of the triangles found. Cells are filled
                                                    ' by rasterizing each selected triangle in turn.
                                                    Dim VirSur As New GridSurface(SupExtDateTime.DateTimeKey(Nothing), BoxExt, CelSiz)

                                                    VirSur.PrjCod = Project.DwgCodeGet()

                                                    ' The direct PntLst lookups work because ObtainData
                                                    ' renumbered every triangle index into PntLst.
                                                    For Each Tri As TinSupport.TinTriangle In TriLst
                                                        Dim TriPt1 As Point3d = PntLst(CInt(Tri.Id1))
                                                        Dim TriPt2 As Point3d = PntLst(CInt(Tri.Id2))
                                                        Dim TriPt3 As Point3d = PntLst(CInt(Tri.Id3))
                                                        VirSur.ApplyTriangle(TriPt1, TriPt2, TriPt3)
                                                    Next

                                                    ' Bounds are recomputed after all triangles are
                                                    ' applied and before the surface is marked valid and
                                                    ' saved.
                                                    VirSur.UpdateBounds() : VirSur.IsValid = True

                                                    If (Not VirSur.SaveFile(SavFilDlg.FileName, GrdOut)) Then
                                                        MsgBox("Error Creating Export File", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "C3DTools")
                                                    End If

                                                    VirSur = Nothing

                                                ElseIf (NewTyp = "TIN") Then
                                                    ' The TIN extents come from the extracted points, so
                                                    ' they can be smaller than the picked rectangle.
                                                    Dim NewTin As New TinFile()
                                                    NewTin.Extents = SupExtPoint3d.Extents(PntLst)
                                                    NewTin.Description = MpzFil

                                                    NewTin.Points = PntLst
                                                    NewTin.Triangles = TriLst

                                                    NewTin.Units = FilUni

                                                    If (Not NewTin.Export(SavFilDlg.FileName, 0)) Then
                                                        MsgBox("Error Creating Export File", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "C3DTools")
                                                    End If

                                                    NewTin = Nothing
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End Using
                        End If

                    Case "Grid"
                        If (OpenExtract()) Then
                            ' The temporary grid file is queued for deletion before it exists, so
                            ' it is cleaned up even if a later prompt is cancelled.
                            Dim TmpFil As String = System.IO.Path.GetTempPath & "tempfile.asc"
                            DelLst.Add(TmpFil)

                            Dim BoxExt As Extents3d = ObtainRect()
                            If SupExtExtents3d.IsValid(BoxExt) Then

                                Dim CelOpts As New Autodesk.AutoCAD.EditorInput.PromptDoubleOptions(vbCrLf & "DS> Grid Cell Size:")

                                CelOpts.DefaultValue = CDbl(SupExtRegistry.RegGetValue("C3DTools", RegSct, "CelSiz", 10.0))
                                CelOpts.UseDefaultValue = True
                                Dim CelRes As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(CelOpts)

                                If (CelRes.Status = PromptStatus.OK) Then
                                    If (ObtainData(BoxExt)) Then
                                        ' The grid output option is derived from the temporary
                                        ' file's .asc name, not from any user choice.
                                        Dim GrdOut As Integer = GridSupport.GrdOutputOption(TmpFil)

                                        Dim VirSur As New GridSurface(SupExtDateTime.DateTimeKey(Nothing), BoxExt, CelRes.Value)
                                        VirSur.PrjCod = Project.DwgCodeGet()

                                        For Each Tri As TinSupport.TinTriangle In TriLst
                                            Dim TriPt1 As Point3d = PntLst(CInt(Tri.Id1))
                                            Dim TriPt2 As Point3d = PntLst(CInt(Tri.Id2))
                                            Dim TriPt3 As Point3d = PntLst(CInt(Tri.Id3))
                                            VirSur.ApplyTriangle(TriPt1, TriPt2, TriPt3)
                                        Next

                                        VirSur.UpdateBounds() : VirSur.IsValid = True

                                        If (Not VirSur.SaveFile(TmpFil, GrdOut)) Then
                                            MsgBox("Error Creating Temporary File", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "C3DTools")
                                        Else
                                            Using ActTrx As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                                                ' The import runs inside its own transaction, which
                                                ' is committed only after the temporary file has
                                                ' been written successfully.
                                                Surfaces.ImportGrid(TmpFil, SurNam, MpzFil)
                                                ActTrx.Commit()
                                            End Using
                                        End If

                                        VirSur = Nothing
                                    End If

                                    ' Removes the rectangle outline drawn by ObtainRect. This runs
                                    ' only when the cell-size prompt was accepted.
                                    SupExtEditor.DrawClear(SupExtEditor.ActEdt)
                                End If
                            End If
                        End If
                    Case "Tin"
                        If (OpenExtract()) Then
                            ' Same flow as the Grid option, but the data is written as a TIN to a
                            ' temporary .xml file and imported with ImportTin.
                            Dim TmpFil As String = System.IO.Path.GetTempPath & "tempfile.xml"
                            DelLst.Add(TmpFil)

                            Dim BoxExt As Extents3d = ObtainRect()

                            If (SupExtExtents3d.IsValid(BoxExt)) Then
                                If (ObtainData(BoxExt)) Then
                                    Dim NewTin As New TinFile()
                                    NewTin.Extents = SupExtPoint3d.Extents(PntLst)
                                    NewTin.Description = MpzFil
                                    NewTin.Points = PntLst
                                    NewTin.Triangles = TriLst
                                    NewTin.Units = FilUni

                                    If (Not NewTin.Export(TmpFil, 0)) Then
                                        MsgBox("Error Creating Export File", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "C3DTools")
                                    Else
                                        Using ActTrx As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                                            Surfaces.ImportTin(TmpFil, SurNam, MpzFil)
                                            ActTrx.Commit()
                                        End Using
                                    End If

                                    NewTin = Nothing
                                End If
                            End If
                        End If
                    Case "Update"
                        ' One transaction wraps selection, erase and re-import. It is committed
                        ' even when a check fails and nothing changes.
                        Using SurTrx As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction()
                            Dim SurInf As Surfaces.SurfaceInfo = Surfaces.EditorSelect()

                            If (SurInf.ValRes) Then
                                If (SupExtStrings.IsValid(SurInf.SurDes)) Then
                                    ' The Update option needs the surface description to be the
                                    ' path of a source file that still exists. Otherwise nothing
                                    ' happens.
                                    If (System.IO.File.Exists(SurInf.SurDes)) Then

                                        ' MpzFil is assigned before OpenExtract is called, so the
                                        ' re-extraction uses the selected surface's source file.
                                        MpzFil = SurInf.SurDes

                                        If (OpenExtract()) Then
                                            Dim SpcDct As Dictionary(Of String, String) = Surfaces.GetStatDict(SurInf.ObjOid, False)

                                            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Select NEW Surface Extents ...", True)

                                            Dim BoxExt As Extents3d = ObtainRect()

                                            If (SupExtExtents3d.IsValid(BoxExt)) Then
                                                If (SurInf.SurTyp = "GRD") Then
                                                    ' The default cell size is the mean of the existing
                                                    ' surface's cell height and width. For example,
                                                    ' height 5 and width 7 give 6.
                                                    Dim CelSiz As Double = (SupExtStrings.ToDouble(SpcDct("CellHeight")) + SupExtStrings.ToDouble(SpcDct("CellWidth"))) / 2

                                                    Dim DblOpts As New Autodesk.AutoCAD.EditorInput.PromptDoubleOptions(vbCrLf & "DS> Grid Cell Size:")
                                                    DblOpts.DefaultValue = CelSiz
                                                    DblOpts.UseDefaultValue = True

                                                    Dim DblResult As PromptDoubleResult = SupExtEditor.ActEdt.GetDouble(DblOpts)

                                                    If (DblResult.Status = PromptStatus.OK) Then
                                                        If (ObtainData(BoxExt)) Then

                                                            Dim TmpFil As String = System.IO.Path.GetTempPath & "tempfile.asc"

                                                            Dim VirSur As New GridSurface(SupExtDateTime.DateTimeKey(Nothing), BoxExt, DblResult.Value)

                                                            For Each Tri As TinSupport.TinTriangle In TriLst
                                                                Dim TriPt1 As Point3d = PntLst(CInt(Tri.Id1))
                                                                Dim TriPt2 As Point3d = PntLst(CInt(Tri.Id2))
                                                                Dim TriPt3 As Point3d = PntLst(CInt(Tri.Id3))
                                                                VirSur.ApplyTriangle(TriPt1, TriPt2, TriPt3)
                                                            Next

                                                            VirSur.UpdateBounds() : VirSur.IsValid = True

                                                            ' The old surface is erased only after the
                                                            ' replacement file has been written. A failed save
                                                            ' therefore leaves the original surface in place.
                                                            If (VirSur.SaveFile(TmpFil, 0)) Then
                                                                SupExtDatabase.ObjectErase(SupExtDatabase.ActDbs, SurInf.ObjOid)
                                                                Surfaces.ImportGrid(TmpFil, SurNam, MpzFil)
                                                            End If

                                                            VirSur = Nothing

                                                            ' This temporary file is queued only when ObtainData
                                                            ' succeeded, which is also the only case where it is
                                                            ' written.
                                                            DelLst.Add(TmpFil)
                                                        End If
                                                    End If
                                                ElseIf (SurInf.SurTyp = "TIN") Then
                                                    Dim TmpFil As String = System.IO.Path.GetTempPath & "tempfile.xml"

                                                    If (ObtainData(BoxExt)) Then
                                                        Dim NewTin As New TinFile()
                                                        NewTin.Extents = SupExtPoint3d.Extents(PntLst)
                                                        NewTin.Description = MpzFil
                                                        NewTin.Points = PntLst
                                                        NewTin.Triangles = TriLst
                                                        NewTin.Units = FilUni

                                                        If (NewTin.Export(TmpFil, 0)) Then
                                                            SupExtDatabase.ObjectErase(SupExtDatabase.ActDbs, SurInf.ObjOid)
                                                            Surfaces.ImportTin(TmpFil, SurNam, MpzFil)
                                                        End If

                                                        NewTin = Nothing

                                                        DelLst.Add(TmpFil)
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If

                            SurTrx.Commit()
                        End Using
                End Select
            End If

            ' Runs for every option and also after a cancelled prompt.
            LstFil = MpzFil

        Else
            Call SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Current Drawing Units Must Be Feet/Meter", True)
        End If

#Region "File Cleanup"

        ' Runs whether or not the unit check passed.
        If (DelLst.Count > 0) Then
            For Each FilSpc As String In DelLst
                If (System.IO.File.Exists(FilSpc)) Then
                    System.IO.File.Delete(FilSpc)
                End If
            Next
        End If

#End Region

    End Sub

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Returns True only when at least one triangle lies fully inside BoxExt's bins. PntLst and
    ''' TriLst are replaced on every call, so on False they are empty. Each selected triangle's
    ''' points are read by seeking into the point file. Shared points are kept once, keyed by their
    ''' file index. Triangles are rewritten to use compact zero-based positions in PntLst.
    ''' </summary>
    Private Function ObtainData(ByVal BoxExt As Extents3d) As Boolean
        ObtainData = False

        PntLst = New List(Of Point3d)
        TriLst = New List(Of TinSupport.TinTriangle)

        ' If the rectangle does not overlap the data extents, the files are never opened and a
        ' message is echoed instead.
        If SupExtExtents3d.Overlaps(BoxExt, ZipExt, True) Then

            ' Bin size per axis. For example, NorMin 1000 and NorMax 3560 give a bin height of 10.
            Dim NumNor As Double = (NorMax - NorMin) / 256
            Dim NumEas As Double = (EasMax - EasMin) / 256

            ' CInt rounds to the nearest integer. With the numbers above, a box from Y 1253 to
            ' 1500 gives StrNor 25 (from 25.3) and EndNor 49 (50 minus 1). Triangles spanning
            ' north bins 25 to 49 qualify.
            Dim StrNor As Integer = CInt(((BoxExt.MinPoint.Y - NorMin) / NumNor) + 0)
            Dim StrEas As Integer = CInt(((BoxExt.MinPoint.X - EasMin) / NumEas) + 0)
            Dim EndNor As Integer = CInt(((BoxExt.MaxPoint.Y - NorMin) / NumNor) - 1)
            Dim EndEas As Integer = CInt(((BoxExt.MaxPoint.X - EasMin) / NumEas) - 1)

            ' TriTot counts qualifying triangles. PntDic grows only by distinct point indices, so
            ' the echoed point count can be lower than three times TriTot.
            Dim TriTot As UInteger = 0

            Dim BegDat As Date = Now

            ' IdxLst keeps each triangle's original file indices until the new numbering exists.
            Dim IdxLst As New List(Of List(Of UInteger))
            Dim PntDic As New Dictionary(Of UInteger, Point3d)

            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Obtaining Triangles ... ", False)
            SupGenSystem.DoEvents()

            Using TriRdr As New BinaryReader(File.Open(TriFil, FileMode.Open, FileAccess.Read))
                Using XDepRdr As New BinaryReader(File.Open(PntFil, FileMode.Open, FileAccess.Read))

                    ' Each triangle record is 16 bytes, so a 1,600-byte file holds 100 triangles.
                    Dim NumObj As UInteger = CUInt(TriRdr.BaseStream.Length / 16)

                    For SegCnt As UInteger = 0 To NumObj - 1

                        ' The byte order is fixed: north-min, east-min, north-max, east-max bin,
                        ' then three point indices. Reading in any other order would misalign
                        ' every later record.
                        Dim CurNorMin As Byte = TriRdr.ReadByte
                        Dim CurEasMin As Byte = TriRdr.ReadByte
                        Dim CurNorMax As Byte = TriRdr.ReadByte
                        Dim CurEasMax As Byte = TriRdr.ReadByte

                        Dim PntMe1 As UInteger = TriRdr.ReadUInt32
                        Dim PntMe2 As UInteger = TriRdr.ReadUInt32
                        Dim PntMe3 As UInteger = TriRdr.ReadUInt32

                        ' A triangle is kept only when its whole bin range lies inside the
                        ' rectangle's bin range. Triangles straddling an edge are dropped, not
                        ' clipped.
                        If (CurNorMin >= StrNor AndAlso CurNorMax <= EndNor AndAlso CurEasMin >= StrEas AndAlso CurEasMax <= EndEas) Then

                            ' Point records are fixed at 24 bytes (three doubles), so index 10
                            ' starts at byte 240.
                            XDepRdr.BaseStream.Seek(PntMe1 * 24, SeekOrigin.Begin)
                            Dim X As Double = XDepRdr.ReadDouble
                            Dim Y As Double = XDepRdr.ReadDouble
                            Dim Z As Double = XDepRdr.ReadDouble
                            Dim Loc1 As New Point3d(X, Y, Z)

                            XDepRdr.BaseStream.Seek(PntMe2 * 24, SeekOrigin.Begin)
                            X = XDepRdr.ReadDouble
                            Y = XDepRdr.ReadDouble : Z = XDepRdr.ReadDouble
                            Dim Loc2 As New Point3d(X, Y, Z)

                            XDepRdr.BaseStream.Seek(PntMe3 * 24, SeekOrigin.Begin)
                            X = XDepRdr.ReadDouble
                            Y = XDepRdr.ReadDouble : Z = XDepRdr.ReadDouble
                            Dim Loc3 As New Point3d(X, Y, Z)

                            ' The first coordinates read for an index are kept. Later triangles
                            ' that share the point add nothing new.
                            If (Not PntDic.ContainsKey(PntMe1)) Then PntDic.Add(PntMe1, Loc1)
                            If (Not PntDic.ContainsKey(PntMe2)) Then PntDic.Add(PntMe2, Loc2)
                            If (Not PntDic.ContainsKey(PntMe3)) Then PntDic.Add(PntMe3, Loc3)

                            IdxLst.Add(New List(Of UInteger)({PntMe1, PntMe2, PntMe3}))

                            TriTot += 1
                        End If
                    Next

                    XDepRdr.Close()
                End Using

                TriRdr.Close()
            End Using

            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Obtained (" & TriTot & ") Triangles & (" & PntDic.Count & ") Points ... " & Now.Subtract(BegDat).TotalSeconds.ToString("0.0000 Seconds"), True)
            SupGenSystem.DoEvents()

            ' Renumbering runs only when something was found. With no triangles, the function
            ' stays False after echoing a message.
            If (TriTot > 0) Then

                Dim NewDic As New Dictionary(Of UInteger, UInteger)

                Dim NewExt As New Extents3d()
                ' Each original index gets the next free PntLst position in the dictionary's
                ' enumeration order. For example, keys 7, 9, 12 and 15 become 0, 1, 2 and 3, so
                ' triangle (9, 12, 15) becomes (1, 2, 3).
                For Each KyVal As KeyValuePair(Of UInteger, Point3d) In PntDic
                    NewDic.Add(KyVal.Key, CUInt(PntLst.Count))
                    NewExt.AddPoint(KyVal.Value)
                    PntLst.Add(KyVal.Value)
                Next

                Dim NewTri As TinSupport.TinTriangle
                ' TinTriangle is assigned by value, so reusing NewTri for every entry still adds
                ' separate triangles.
                For Each IdxLet As List(Of UInteger) In IdxLst
                    NewTri.Id1 = NewDic(IdxLet(0))
                    NewTri.Id2 = NewDic(IdxLet(1))
                    NewTri.Id3 = NewDic(IdxLet(2))
                    TriLst.Add(NewTri)
                Next

                NewDic.Clear() : PntDic.Clear() : IdxLst.Clear()

                ObtainData = True
            Else
                SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> No Qualifying Triangles Found !!!", True)
            End If

        Else
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Tin DataBase Does Not Overlap Selected Area !!!", True)
        End If
    End Function

    ''' <summary>
    ''' Prompts for a first point and then a rubber-band opposite corner. On success, both points
    ''' are added to the extents and a closed outline of the box is drawn on screen. If either
    ''' prompt is cancelled, the extents are returned untouched, and callers test them with
    ''' SupExtExtents3d.IsValid before use.
    ''' </summary>
    Private Function ObtainRect() As Extents3d
        Dim ObjExt As New Extents3d

        Dim PntOpt1 As PromptPointOptions = New PromptPointOptions(vbCrLf & "DS> First Corner: ")
        Dim PntRes1 As PromptPointResult = SupExtEditor.ActEdt.GetPoint(PntOpt1)
        If (PntRes1.Status = PromptStatus.OK) Then
            ' GetCorner shows a rectangle from the first point while the cursor moves, so the pick
            ' matches the outline drawn afterwards.
            Dim crnOpts As PromptCornerOptions = New PromptCornerOptions(vbCrLf & "DS> Other Corner: ", PntRes1.Value)
            Dim crnRslt As PromptPointResult = SupExtEditor.ActEdt.GetCorner(crnOpts)
            If (crnRslt.Status = PromptStatus.OK) Then
                ObjExt.AddPoint(PntRes1.Value)
                ObjExt.AddPoint(crnRslt.Value)

                Dim R2DLst As List(Of Point3d) = SupExtExtents3d.Points2D(ObjExt)
                ' Repeating the first corner closes the outline, so the four corners draw as four
                ' edges.
                R2DLst.Add(R2DLst.Item(0))
                SupExtEditor.DrawLines(SupExtEditor.ActEdt, R2DLst, 1)
            End If
        End If

        Return ObjExt
    End Function

#End Region

End Module
