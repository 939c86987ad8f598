' Merges point data from every file listed in PrcGrd into one temporary binary file, filters it,
' and writes the result to one of several outputs: a point-cloud, TIN or grid file, a Civil 3D
' grid or TIN surface, a post-processor job, or drawing points. Each record is written as a class
' byte followed by X, Y and Z doubles. Every later reader consumes records in that same order,
' exactly PntCnt times. The form's check boxes choose which filters and which output branch run.
' PrcAct gates the file loop and is cleared in the Finally block together with the temporary file.
Imports System.IO
Imports LASzip.Net
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.DatabaseServices.Styles
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.DatabaseServices

Partial Public Class SurMassPoints
  Inherits Form

  ''' <summary>
  ''' Runs the whole job on the UI thread. It calls DoEvents after each status message so the editor
  ''' echo, StaLab and progress bars repaint while the reading, filtering and saving steps run in
  ''' order.
  ''' </summary>
  Private Sub DoProcess()

    ' NoFilt ends up True only when all five filter check boxes (bounds, distance, elevation,
    ' interval, factor) are unchecked. In that case the filtering block after reading is skipped
    ' entirely.
    Dim NoFilt As Boolean = False
    If Not BndApp.Checked Then
      If Not DisApp.Checked Then
        If Not ElvApp.Checked Then
          If Not IntApp.Checked Then
            If Not FacApp.Checked Then
              NoFilt = True
            End If
          End If
        End If
      End If
    End If

    'Build Class Filters ..

    Dim ClsLst As New List(Of Byte)
    ' Grid rows stand for class numbers by position. If rows 2 and 6 are ticked, ClsLst becomes
    ' {2, 6}, and only LAS points whose mapped class is 2 or 6 are kept. The drawing-points output
    ' later keys its layers by these same row indices.
    For J As Integer = 0 To (ClaGrd.RowCount - 1)
      If ClaGrd(0, J).Value = True Then ClsLst.Add(CByte(J))
    Next

    'Build Bounds ..

    If (BndApp.Checked) AndAlso (BndPts.Count > 0) Then
      ' With the elevation filter on, the box is clamped in Z to ElvMin..ElvMax, for example
      ' 100..250. Without it, Z spans the full Double range, so only X and Y limit the bounds.
      Dim LowElv As Double = IIf(ElvApp.Checked, ElvMin.Value, Double.MinValue)
      Dim TopElv As Double = IIf(ElvApp.Checked, ElvMax.Value, Double.MaxValue)
      Dim LwrCrn As Point3d = New Point3d(BndExt.MinPoint.X, BndExt.MinPoint.Y, LowElv)
      Dim UprCrn As Point3d = New Point3d(BndExt.MaxPoint.X, BndExt.MaxPoint.Y, TopElv)
      BndExt = New Extents3d(LwrCrn, UprCrn)
    Else
      ' Without an active boundary, BndExt is handed to SupExtExtents3d.Initialize. The Overlaps
      ' and Encloses tests below then work against whatever extents that call leaves.
      SupExtExtents3d.Initialize(BndExt)
    End If

    'Process Control Files ..

    Dim ClsNum As Byte = 0
    ' Running total of records written to BinFil. It is the only count that later readers, filters
    ' and output branches rely on to know how many records to read.
    Dim PntCnt As UInt32 = 0

    'Create Binary Data File ..

    Dim BegSrv As Date = Now
    ' GetTempFileName creates an empty file with a unique name, which is then opened with
    ' FileMode.Create and reused. The Finally block deletes it whatever path the method takes.
    Dim BinFil As String = IO.Path.GetTempFileName

    ' The Finally block restores the UI state, deletes BinFil and clears PrcAct, even when
    ' reading, filtering or output throws.
    Try

    EchoString(ActEdt, "DS> Reading [" & PrcGrd.RowCount.ToString & "] File(s) ... ", False)

    DoEvents()

    ' Every input file appends its records to this single writer, so BinFil holds the points of
    ' all files one after another, in grid order.
    Using BovBin As New BinaryWriter(File.Open(BinFil, FileMode.Create))

      '***********************************************************
      'Process Each Individual File ..

      For PrcIdx As Integer = 0 To (PrcGrd.Rows.Count - 1)

        ' Scrolls and selects the current row so the user can see which file is being read. The
        ' selection is cleared again once its point total has been written.
        PrcGrd.FirstDisplayedScrollingRowIndex = PrcIdx

        PrcGrd.Rows(PrcIdx).Selected = True
        DoEvents()

        Dim FilNam As String = PrcGrd("FilNam", PrcIdx).Value
        Dim PthNam As String = PrcGrd("PthNam", PrcIdx).Value
        Dim CrdSys As String = PrcGrd("CrdSys", PrcIdx).Value
        Dim DatFil As String = String.Concat(PthNam, "\", FilNam)

        ' When PrcAct is False, the loop exits and the remaining files are not read. Records
        ' already written stay in BinFil and still go through filtering and output.
        If PrcAct Then

          '***********************************************************
          'Track Totals ..

          Dim MatPts As Integer = 0
          Dim RdrPts As Integer = 0

          '***********************************************************
          'Read The Data ..

          Dim CurSrv As DateTime = Now

          Dim TrnPrj As ProjectX = Nothing

          ' A projection is set up only when both the file's coordinate system and the drawing
          ' code pass IsValid and differ, ignoring case. For example, "utm10" against "UTM10"
          ' needs no transform and TrnPrj stays Nothing.
          If (CrdSys.IsValid) AndAlso (DwgCod.IsValid) Then
            If (Not CrdSys.ToUpper.Equals(DwgCod.ToUpper)) Then
              TrnPrj = New ProjectX(CrdSys, DwgCod)
            End If
          End If

          StaLab.Text = DatFil

          ' LAS/LAZ files are streamed point by point through LASzip. Every other extension is
          ' fully loaded into a Point3d list by the matching importer first.
          Select Case IO.Path.GetExtension(DatFil).ToUpper
            Case ".LAS", ".LAZ"

              Dim ClsVal As Byte = 0

              Dim TstZip As New laszip

              ' Opens the file with LASzip. The header min/max values read next give the file's
              ' bounding box without reading any points.
              TstZip.open_reader(DatFil, True)

              Dim LasMin As Point3d = New Point3d(TstZip.header.min_x, TstZip.header.min_y, TstZip.header.min_z)
              Dim LasMax As Point3d = New Point3d(TstZip.header.max_x, TstZip.header.max_y, TstZip.header.max_z)

              ' The header corners are moved into the drawing's coordinate system so the overlap
              ' test compares like with like.
              If TrnPrj IsNot Nothing Then
                TrnPrj.TransformPoint(LasMin)
                TrnPrj.TransformPoint(LasMax)
              End If

              ' Files whose box does not touch BndExt are skipped whole. Points inside an
              ' overlapping file are not tested against BndExt here; only their class decides.
              If SupExtExtents3d.Overlaps(BndExt, New Extents3d(LasMin, LasMax), True) Then

                Dim TtlPts As UInt32 = TstZip.header.number_of_point_records
                ' When the legacy 32-bit point count in a LAS header is zero, the count is held in
                ' the extended field instead, which is used here.
                If TtlPts = 0 Then TtlPts = CType(TstZip.header.extended_number_of_point_records, UInt32)

                Dim LasXyz As Double() = New Double(2) {}

                ' Every record must be read in sequence even when its class is rejected, because
                ' read_point advances the reader one point at a time.
                For LasIdx As Integer = 0 To TtlPts - 1
                  TstZip.read_point()
                  TstZip.get_coordinates(LasXyz)
                  ClsVal = CloudSupport.ClassValue(TstZip.point.classification)
                  ' Only classes ticked in ClaGrd are written. Coordinates are transformed per
                  ' point, after the class test, so rejected points cost no projection work.
                  If ClsLst.Contains(ClsVal) Then
                    If TrnPrj IsNot Nothing Then TrnPrj.TransformXYZ(LasXyz(0), LasXyz(1), LasXyz(2))
                    BovBin.WriteByte(ClsVal, 1)
                    BovBin.WriteDouble(LasXyz(0), 1)
                    BovBin.WriteDouble(LasXyz(1), 1)
                    BovBin.WriteDouble(LasXyz(2), 1)
                    ' Progress is matched points so far over total records. With 2,000 records and
                    ' 500 kept so far, it reports 25.
                    UpdatePerc(CShort((RdrPts / TtlPts) * 100))
                    RdrPts += 1
                  End If
                Next

                ' The grid's TotPts column shows the file's total record count, while PntCnt grows
                ' only by the points actually kept (RdrPts).
                MatPts = CInt(TtlPts)

              End If

              ' The reader is closed whether or not the file overlapped the bounds, before its
              ' kept count is added to PntCnt.
              TstZip.close_reader()
              TstZip = Nothing

              PntCnt += RdrPts

            Case Else

              ' The branch tried depends on which filter list contains the extension: cloud, grid,
              ' then TIN. An extension in none of them leaves CldRes empty, so the file
              ' contributes no points.
              Dim CurCld As Date = Now

              Dim CldRes As New List(Of Point3d)

              Dim FilNamNoExt As String = IO.Path.GetFileNameWithoutExtension(DatFil)

              EchoString(ActEdt, "DS> Importing [" & FilNamNoExt & "] ... ", False)

              DoEvents()

              'Import Point Cloud File -------------------------------------------------------------------

              If ExtContains(CloudSupport.CldImportFilters, IO.Path.GetExtension(DatFil)) Then

                ' Only layer 1 of the cloud importer's points is taken.
                Using CldLoader As New CloudFile
                  CldLoader.Import(DatFil, False)
                  CldRes = CldLoader.Points(1)
                End Using

              ElseIf ExtContains(GridSupport.GrdImportFilters, IO.Path.GetExtension(DatFil)) Then

                ' As with clouds, only the point list at index 1 of the grid import is used.
                Dim GrdLoader As New GridFile
                GrdLoader.Import(DatFil, False)
                CldRes = GrdLoader(1)
                GrdLoader = Nothing

              ElseIf ExtContains(TinSupport.TinImportFilters, IO.Path.GetExtension(DatFil)) Then

                Dim TinFileX As New TinFile
                TinFileX.Import(DatFil, False)
                CldRes = TinFileX.Points
                TinFileX = Nothing

              End If

              '-------------------------------------------------------------------------------------------
              EchoString(ActEdt, "DS> Importing [" & FilNamNoExt & "] ... " & (Now.Subtract(CurCld).TotalSeconds.ToString("0.000 Seconds")), True)
              DoEvents()

              'If the Point has Values, Evaluate it and write to our Binary File ..

              If CldRes.Count > 0 Then

                Dim CurEva As Date = Now
                ProgressInit(ActEdt, "Evaluating:", CldRes.Count)
                EchoString(ActEdt, "DS> Evaluating [" & FilNamNoExt & "] ... ", False)
                DoEvents()

                ' Non-LAS points carry no class, so each is transformed and then tested
                ' individually against BndExt. This differs from the LAS path, which only tests
                ' the file box.
                For Each CloEnt As Point3d In CldRes

                  If TrnPrj IsNot Nothing Then TrnPrj.TransformPoint(CloEnt)

                  '**************************************************
                  'Test The Point for Qualifying Attributes ..

                  If SupExtExtents3d.Encloses(BndExt, CloEnt, True) Then

                    ' Class 0 is written for all imported non-LAS points. In the drawing-points
                    ' output, class 0 always stays on the default layer.
                    BovBin.WriteByte(0, 1)
                    BovBin.WriteDouble(CloEnt.X, 1)
                    BovBin.WriteDouble(CloEnt.Y, 1)
                    BovBin.WriteDouble(CloEnt.Z, 1)

                    RdrPts += 1

                  End If

                  ProgressBump(ActEdt)

                Next

                EchoString(ActEdt, "DS> Evaluating [" & FilNamNoExt & "] ... " & (Now.Subtract(CurEva).TotalSeconds.ToString("0.000 Seconds")), True)
                DoEvents()
                ProgressStop(ActEdt)

              End If

              ' As in the LAS branch, the grid shows all imported points while PntCnt only grows
              ' by those inside BndExt.
              MatPts = CldRes.Count
              PntCnt += RdrPts

          End Select

          '***********************************************************
          'Set Confirmation ..

          PrcGrd("TotPts", PrcIdx).Value = MatPts.ToString("N0")

          PrcGrd.Rows(PrcIdx).Selected = False

          ' The projection is disposed once per file, because each file may carry a different
          ' coordinate system.
          If TrnPrj IsNot Nothing Then
            TrnPrj.Dispose()
            TrnPrj = Nothing
          End If
        Else

          Exit For

        End If

        ' Overall progress counts finished files. With 3 rows, after the second file (PrcIdx 1) it
        ' is 2/3*100, which CInt rounds to 67.
        SetValue(OvrPro, CInt(((PrcIdx + 1) / PrcGrd.RowCount) * 100))

        SetValue(CurPro, 100)

        DoEvents()

      Next

      ' BinFil must be closed before the filters and output branches reopen it for reading.
      BovBin.Close()

    End Using

    EchoString(ActEdt, "DS> Reading [" & PrcGrd.RowCount.ToString & "] File(s) ...  " & (Now.Subtract(BegSrv).TotalSeconds.ToString("0.000 Seconds")), True)

    DoEvents()

    SetValue(OvrPro, 100)

    '***********************************************************
    'Now create Masspoints File ..

    If PntCnt > 0 Then

      '***********************************************************
      'Apply no filters if active ..

      If Not NoFilt Then

        Dim CurSrv As DateTime = Now

        StaLab.Text = "Filtering Points ..."

        Dim OutMsg As String = "DS> Filtering [" & PntCnt.ToString("N0") & "] Points ... "

        EchoString(ActEdt, OutMsg, False)

        DoEvents()

        ' Each filter is handed the file and the current count, in a fixed order: boundary,
        ' distance, elevation, factor, then interval. The outputs below read PntCnt records from
        ' BinFil.
        If (BndApp.Checked) AndAlso (BndPts.Count > 0) Then

          FilterBoundary(BinFil, PntCnt)

        End If

        If DisApp.Checked Then

          FilterDistance(BinFil, PntCnt)

        End If

        If ElvApp.Checked Then

          FilterElevations(BinFil, PntCnt)

        End If

        If FacApp.Checked Then

          ' A factor filter choice at index 0 means no factor filter.
          If FacOpt.SelectedIndex > 0 Then

            FilterFactor(BinFil, PntCnt)

          End If

        End If

        If IntApp.Checked Then

          ' An interval of zero or less skips the throw-out filter even when its box is ticked.
          If CDbl(IntVal.Value) > 0 Then

            FilterThrowout(BinFil, PntCnt)

          End If

        End If

        EchoString(ActEdt, OutMsg & (Now.Subtract(CurSrv).TotalSeconds.ToString("0.000 Seconds")), True)
        DoEvents()

      End If

      '***********************************************************
      'Set Last Percentage ..

      LstPer = 0

      ' Checked again after filtering, so an empty result shows "No Qualifying Points Remain"
      ' instead of running an output.
      If PntCnt > 0 Then

        If OutFil.Checked Then

          ' File output: "CLD" copies records, class included, into a cloud file. "TIN" or "GRD"
          ' first triangulate the points; any other value writes nothing.
          If OutFmt = "CLD" Then

            Dim CurSrv As DateTime = Now

            StaLab.Text = "Saving Points ..."

            EchoString(ActEdt, "DS> Saving (" & PntCnt.ToString("N0") & ") Points ...", False)
            DoEvents()

            Using MulFil As New CloudFile

              Using BinRdr As New BinaryReader(File.Open(BinFil, FileMode.Open, FileAccess.Read))

                ' Records are read strictly in written order — class byte, then X, Y, Z — for
                ' PntCnt records. Reading a different count would misalign or overrun the stream.
                For SavIdx As Integer = 0 To (PntCnt - 1)

                  Dim NewCld As New CloudSupport.CloudPoint
                  ' Every exported point gets S = 1, while C carries the stored class byte.
                  NewCld.S = 1
                  NewCld.C = BinRdr.ReadByte
                  NewCld.X = BinRdr.ReadDouble
                  NewCld.Y = BinRdr.ReadDouble
                  NewCld.Z = BinRdr.ReadDouble
                  MulFil.Add(NewCld)

                Next

                BinRdr.Close()

              End Using

              'Export Points --------------------------------------------------------------

              MulFil.Export(ExtFil.Text)

            End Using

            '-------------------------------------------------------------------------------------------
            'End of Points Flag!

            SetValue(OutPro, 100)

            EchoString(ActEdt, "DS> Saving (" & PntCnt.ToString("N0") & ") Points ... " & (Now.Subtract(CurSrv).TotalSeconds.ToString("0.000 Seconds")), True)
            DoEvents()

          Else

            Dim CurSrv As DateTime = Now

            StaLab.Text = "Creating Surface File ..."

            EchoString(ActEdt, "DS> Creating Surface File ... ", False)

            DoEvents()

            Dim ActPts As New List(Of Point3d)

            '***********************************************************
            'Set ActPts ..

            Using BinRdr As New BinaryReader(File.Open(BinFil, FileMode.Open, FileAccess.Read))

              ' The class byte is read only to keep the stream aligned. Surfaces use just the
              ' coordinates.
              For ActIdx As Integer = 0 To (PntCnt - 1)

                Dim KydVal As Byte = BinRdr.ReadByte
                Dim CldVal As Double = BinRdr.ReadDouble
                Dim NthVal As Double = BinRdr.ReadDouble
                Dim ElvVal As Double = BinRdr.ReadDouble
                ActPts.Add(New Point3d(CldVal, NthVal, ElvVal))

              Next

              BinRdr.Close()

            End Using

            '***********************************************************
            'Build And Save TIN/GRD Surface ..

            Dim TmpTin As New TinSurface
            ' Build(True) triangulates the point set before any boundary is applied, so the
            ' boundary clips an already built TIN.
            TmpTin.SetPoints(ActPts)
            TmpTin.Build(True)

            'Apply Boundary ..

            If (BndApp.Checked) AndAlso (BndPts.Count > 0) Then
              ' The boundary is passed as a single entry keyed 1, holding the user's boundary
              ' vertices.
              Dim TmpBnd As New List(Of KeyValuePair(Of Integer, List(Of Point3d)))
              TmpBnd.Add(New KeyValuePair(Of Integer, List(Of Point3d))(1, BndPts))
              TmpTin.ApplyBoundaries(TmpBnd)
            End If

            If OutFmt = "TIN" Then

              TmpTin.SaveFile(ExtFil.Text)

            ElseIf OutFmt = "GRD" Then

              ' The grid covers the TIN's extents with a cell size from GrdSiz. It is filled by
              ' sampling the triangulation, and it is stamped with the drawing's projection code
              ' before saving.
              Dim TmpGrd As New GridSurface(SupExtDateTime.DateTimeKey(Nothing), New Extents3d(TmpTin.Extents.MinPoint, TmpTin.Extents.MaxPoint), CDbl(GrdSiz.Value))
              TmpGrd.PrjCod = Project.DwgCodeGet
              TmpGrd.ApplyTriangulation(TmpTin)
              TmpGrd.SaveFile(ExtFil.Text, FilOpt)
              TmpGrd = Nothing

            End If

            SetValue(OutPro, 100)

            TmpTin = Nothing

            EchoString(ActEdt, "DS> Creating Surface File ... " & (Now.Subtract(CurSrv).TotalSeconds.ToString("0.000 Seconds")), True)

            DoEvents()

          End If

        ElseIf OutGrd.Checked Then

          Dim CurSrv As DateTime = Now

          StaLab.Text = "Creating Surface File ..."

          EchoString(ActEdt, "DS> Creating Surface File ... ", False)

          DoEvents()

          Dim ActPts As New List(Of Point3d)

          '***********************************************************
          'Set ActPts ..

          Using BinRdr As New BinaryReader(File.Open(BinFil, FileMode.Open, FileAccess.Read))

            For ActIdx As Integer = 0 To (PntCnt - 1)

              Dim KydVal As Byte = BinRdr.ReadByte
              Dim CldVal As Double = BinRdr.ReadDouble
              Dim NthVal As Double = BinRdr.ReadDouble
              Dim ElvVal As Double = BinRdr.ReadDouble
              ActPts.Add(New Point3d(CldVal, NthVal, ElvVal))

            Next

            BinRdr.Close()

          End Using

          Dim TmpTin As New TinSurface
          TmpTin.SetPoints(ActPts)
          TmpTin.Build(True)

          'Apply Boundary ..

          If (BndApp.Checked) AndAlso (BndPts.Count > 0) Then
            Dim TmpBnd As New List(Of KeyValuePair(Of Integer, List(Of Point3d)))
            TmpBnd.Add(New KeyValuePair(Of Integer, List(Of Point3d))(1, BndPts))
            TmpTin.ApplyBoundaries(TmpBnd)
          End If

          'Build and Save Grid ..

          Dim TmpGrd As New GridSurface(SupExtDateTime.DateTimeKey(Nothing), New Extents3d(TmpTin.Extents.MinPoint, TmpTin.Extents.MaxPoint), CDbl(GrdSiz.Value))
          TmpGrd.ApplyTriangulation(TmpTin)

          ' GetTempFileName creates the base file on disk, and ".asc" is appended for the real
          ' grid. Both are deleted once the import is done.
          Dim TmpBasNam As String = IO.Path.GetTempFileName
          Dim TmpGrdNam As String = String.Concat(TmpBasNam, ".asc")
          TmpGrd.SaveFile(TmpGrdNam, FilTyps.FilAscNew)

          ' Civil 3D imports the ASCII grid into a surface named from GrdNam inside a committed
          ' transaction.
          Using BegTrn As Transaction = ActDbs.TransactionManager.StartTransaction

            Surfaces.ImportGrid(TmpGrdNam, GrdNam.Text, "")
            BegTrn.Commit()

          End Using

          File.Delete(TmpGrdNam)
          File.Delete(TmpBasNam)

          TmpGrd = Nothing

          SetValue(OutPro, 100)

          TmpTin = Nothing

          EchoString(ActEdt, "DS> Creating Surface File ... " & (Now.Subtract(CurSrv).TotalSeconds.ToString("0.000 Seconds")), True)

          DoEvents()

        ElseIf OutPst.Checked Then

          '***********************************************************
          'Build and Save Post File ..

          Dim PstBnd As New Extents3d

          '***********************************************************
          'Process The File ..

          Dim CurSrv As Date = Now
          Dim RawNam As String = IO.Path.GetFileNameWithoutExtension(PstFil.Text)
          ' Each post job gets its own temp folder named after the output file. Any leftover files
          ' from an earlier run are deleted first so the folder holds only this job's files.
          Dim MpzDir As String = String.Concat(Path.GetTempPath, "MPZ-", RawNam)
          Directory.CreateDirectory(MpzDir)

          Dim TmpIfo = New DirectoryInfo(MpzDir)

          For Each DirFil As FileInfo In TmpIfo.GetFiles
            DirFil.Delete()
          Next

          StaLab.Text = "Saving Points ..."

          Dim MpcFil As String = String.Concat(MpzDir, "\", RawNam, ".mpc")

          EchoString(ActEdt, "DS> Saving (" & PntCnt.ToString("N0") & ") Points ...", False)

          DoEvents()

          Using BinRdr As New BinaryReader(File.Open(BinFil, FileMode.Open, FileAccess.Read))

            Using BovBin As New BinaryWriter(File.Open(MpcFil, FileMode.Create))

              ' The .mpc file keeps only X, Y, Z, dropping the class byte. PstBnd grows to the
              ' extents of every written point so the header can record them.
              For ActIdx As Integer = 0 To (PntCnt - 1)

                Dim KydVal As Byte = BinRdr.ReadByte
                Dim CldVal As Double = BinRdr.ReadDouble
                Dim NthVal As Double = BinRdr.ReadDouble
                Dim ElvVal As Double = BinRdr.ReadDouble

                PstBnd.AddPoint(New Point3d(CldVal, NthVal, ElvVal))

                BovBin.WriteDouble(CldVal, 1)
                BovBin.WriteDouble(NthVal, 1)
                BovBin.WriteDouble(ElvVal, 1)

              Next

              BovBin.Close()

            End Using

            BinRdr.Close()

          End Using

          EchoString(ActEdt, "DS> Saving (" & PntCnt.ToString("N0") & ") Points ... " & (Now.Subtract(CurSrv).TotalSeconds.ToString("0.000 Seconds")), True)

          DoEvents()

          Dim MpiFil As String = String.Concat(MpzDir, "\", RawNam, ".mpi")

          Dim PrjNam As String = Project.DwgCodeGet
          ' The drawing's projection alias is looked up for its EPSG number, and both go into the
          ' header.
          Dim PrjEpg As Integer = Project.FindEpsgFromAlias(PrjNam)

          Using BovStr As New StreamWriter(MpiFil, False, System.Text.Encoding.Default)

            BovStr.WriteLine("MassPoints Information Header")
            BovStr.WriteLine("HDRVER=1")
            BovStr.WriteLine("PNTVER=1")
            BovStr.WriteLine("TINVER=1")
            BovStr.WriteLine("PRJALI=" & PrjNam)
            BovStr.WriteLine("PRJEPG=" & PrjEpg)
            BovStr.WriteLine("DWGUNI=" & Project.SystemDetails("").UniVal)
            BovStr.WriteLine("EASMIN=" & PstBnd.MinPoint.X)
            BovStr.WriteLine("NORMIN=" & PstBnd.MinPoint.Y)
            BovStr.WriteLine("ELVMIN=" & PstBnd.MinPoint.Z)
            BovStr.WriteLine("EASMAX=" & PstBnd.MaxPoint.X)
            BovStr.WriteLine("NORMAX=" & PstBnd.MaxPoint.Y)
            BovStr.WriteLine("ELVMAX=" & PstBnd.MaxPoint.Z)
            BovStr.WriteLine("TINDIV=256")
            BovStr.WriteLine("NUMPTS=" & PntCnt.ToString)
            BovStr.WriteLine("NUMTRI=???")

            If (BndApp.Checked) AndAlso (BndPts.Count > 0) Then

              BovStr.WriteLine("BNDACT=TRUE")
              BovStr.WriteLine("BNDCNT=" & BndPts.Count.ToString)
              For Each ThsPnt As Point3d In BndPts
                ' InvariantCulture keeps a period as the decimal mark, so the comma reliably
                ' separates X from Y in each boundary vertex line.
                BovStr.WriteLine(String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0},{1}", ThsPnt.X, ThsPnt.Y))
              Next

            Else

              BovStr.WriteLine("BNDACT=FALSE")

            End If

            BovStr.Close()

          End Using

          'Write the Correct Config File for the TinPostProc Program ..

          Dim CfgFil As String = String.Concat(My.Application.Info.DirectoryPath, "\TinPostProc.exe.config")

          ' The post-processor's .config file is rewritten before each launch.
          ' gcAllowVeryLargeObjects lets a 64-bit .NET Framework process use arrays over 2 GB,
          ' which large point sets may need.
          Using BovStr As New StreamWriter(CfgFil, False, System.Text.Encoding.Default)

            BovStr.WriteLine("<?xml version='1.0' encoding='utf-8'?>")
            BovStr.WriteLine("<configuration>")
            BovStr.WriteLine("  <runtime>")
            BovStr.WriteLine("    <gcAllowVeryLargeObjects enabled='true' />")
            BovStr.WriteLine("  </runtime>")
            BovStr.WriteLine("</configuration>")

            BovStr.Close()

          End Using

          EchoString(ActEdt, "DS> Post Processor Application Starting ...", False)
          DoEvents()

          Dim AppPth As String = String.Concat(My.Application.Info.DirectoryPath, "\TinPostProc.exe")

          ' The post-processor is started with the output file path as its only argument. This
          ' method does not wait for it, so the 100% shown next only means it was launched.
          Using PstPrc As New System.Diagnostics.Process
            With PstPrc
              .StartInfo.UseShellExecute = False
              .StartInfo.RedirectStandardOutput = True
              .StartInfo.CreateNoWindow = True
              .StartInfo.Arguments = PstFil.Text.InQuotes("""")
              .StartInfo.FileName = AppPth.InQuotes("""")
              .Start()
            End With
          End Using

          EchoString(ActEdt, "DS> Post Processor Application Started.", True)
          DoEvents()

          'Special Case, Always Shows 100%

          SetValue(OutPro, 100)

          '-------------------------------------------------------------------------------------------

        ElseIf OutPts.Checked Then

          '-------------------------------------------------------------------------------------------
          'Drawing Points!

          Dim BrkPer As Integer = 0

          Dim CurSrv As DateTime = Now

          StaLab.Text = "Creating Points ..."

          EchoString(ActEdt, "DS> Creating (" & PntCnt.ToString("N0") & ") Points ...", False)

          DoEvents()

          Using ActTrn As Transaction = ActDbs.TransactionManager.StartTransaction

            Dim CldSpc As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)

            '*********************************************************
            'Turn on Class Layers ..

            Dim LayLst As New Dictionary(Of Byte, ObjectId)

            ' One layer is created or fetched per ticked class row, named and coloured from
            ' columns 2 and 3. It is keyed by row index, the same number ClsLst used as the class
            ' value.
            For IdxLop As Integer = 0 To (ClaGrd.RowCount - 1)

              If ClaGrd(0, IdxLop).Value = True Then

                Dim PntDes As String = ClaGrd(2, IdxLop).Value
                Dim PntClr As String = ClaGrd(3, IdxLop).Value

                Dim LayIdx As ObjectId = LayerAdd(ActDbs, PntDes, PntClr)
                LayLst.Add(CByte(IdxLop), LayIdx)

              End If

            Next

            '*********************************************************
            'Create the Default Layer ..

            Dim BasLyr As ObjectId = LayerAdd(ActDbs, PntLay.Text, -1)

            '-------------------------------------------------------------------------------------------
            'Start processing points from our Binary File ..
            Using BinRdr As New BinaryReader(File.Open(BinFil, FileMode.Open, FileAccess.Read))

              ' All points are added inside one transaction that is committed only after the loop,
              ' so a failure part way leaves none of them in the drawing.
              For ActIdx As Integer = 0 To (PntCnt - 1)

                ClsNum = BinRdr.ReadByte
                Dim CldVal As Double = BinRdr.ReadDouble
                Dim NthVal As Double = BinRdr.ReadDouble
                Dim ElvVal As Double = BinRdr.ReadDouble

                Using ObjPnt As New DBPoint

                  ObjPnt.SetDatabaseDefaults()
                  ObjPnt.Position = New Point3d(CldVal, NthVal, ElvVal)
                  ObjPnt.LayerId = BasLyr
                  ' Colour index 256 is ByLayer, so each point takes the colour of the class layer
                  ' it lands on.
                  ObjPnt.ColorIndex = 256

                  ' Class 0, and any class without a ticked layer, stays on the default layer from
                  ' PntLay.
                  If ClsNum > 0 Then
                    If LayLst.ContainsKey(ClsNum) Then
                      ObjPnt.LayerId = LayLst(ClsNum)
                    End If
                  End If

                  CldSpc.AppendEntity(ObjPnt)
                  ActTrn.AddNewlyCreatedDBObject(ObjPnt, True)

                End Using

                ' The percentage runs from 0 and never reaches 100 inside the loop, so 100 is set
                ' after it. The bar is updated only when the whole-number value changes, about 100
                ' times for any large count.
                BrkPer = CInt((ActIdx / PntCnt) * 100)

                If BrkPer <> LstPer Then
                  SetValue(OutPro, BrkPer)
                  LstPer = CShort(BrkPer)
                End If

              Next

              BinRdr.Close()

            End Using

            '-------------------------------------------------------------------------------------------
            'End of Points Flag!

            SetValue(OutPro, 100)

            EchoString(ActEdt, "DS> Creating (" & PntCnt.ToString("N0") & ") Points, Committing ...", False)

            DoEvents()

            ActTrn.Commit()

          End Using

          '-------------------------------------------------------------------------------------------

          EchoString(ActEdt, "DS> Creating (" & PntCnt.ToString("N0") & ") Points ... " & (Now.Subtract(CurSrv).TotalSeconds.ToString("0.000 Seconds")), True)
          DoEvents()

        ElseIf OutTin.Checked Then

          Dim CurSrv As DateTime = Now

          Dim CldOrd As New List(Of Point3d)

          StaLab.Text = "Preparing Data ..."

          EchoString(ActEdt, "DS> Preparing Data (" & PntCnt.ToString("N0") & ") Points ... ", False)

          DoEvents()

          Using BinRdr As New BinaryReader(File.Open(BinFil, FileMode.Open, FileAccess.Read))

            For ActIdx As Integer = 0 To (PntCnt - 1)

              ClsNum = BinRdr.ReadByte
              Dim CldVal As Double = BinRdr.ReadDouble
              Dim NthVal As Double = BinRdr.ReadDouble
              Dim ElvVal As Double = BinRdr.ReadDouble
              CldOrd.Add(New Point3d(CldVal, NthVal, ElvVal))

            Next

            BinRdr.Close()

          End Using

          ' Duplicate positions are purged before the vertices reach the surface. The PntCnt shown
          ' in the messages is still the count before purging.
          SupExtPoint3d.PurgeDups(CldOrd, False)

          EchoString(ActEdt, "DS> Preparing Data (" & PntCnt.ToString("N0") & ") Points ... " & (Now.Subtract(CurSrv).TotalSeconds.ToString("0.000 Seconds")), True)

          DoEvents()

          CurSrv = Now

          StaLab.Text = "Creating TinSurface ..."

          EchoString(ActEdt, "DS> Creating TinSurface (" & PntCnt.ToString("N0") & ") Points ... ", False)

          DoEvents()

          Dim CMDoc As CivilDocument = CivilApplication.ActiveDocument
          Dim CMDbs As Database = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database

          Using BegTrn As Transaction = CMDbs.TransactionManager.StartTransaction

            ' The "Border Only" style is created if missing, so the new surface always has a style
            ' to reference.
            If Not CivilApplication.ActiveDocument.Styles.SurfaceStyles.Contains("Border Only") Then
              CivilApplication.ActiveDocument.Styles.SurfaceStyles.Add("Border Only")
            End If

            Dim TinOid As ObjectId = CivilApplication.ActiveDocument.Styles.SurfaceStyles("Border Only")
            Dim TmpIdt As ObjectId = Autodesk.Civil.DatabaseServices.TinSurface.Create(TinNam.Text, TinOid)
            Dim TinSur As Autodesk.Civil.DatabaseServices.TinSurface = DirectCast(TmpIdt.GetObject(OpenMode.ForWrite), Autodesk.Civil.DatabaseServices.TinSurface)

            TinSur.Description = "Imported Using AlreMex Mass Points Processor"

            ' Vertices are added first, then standard breaklines using BreaklineParms values, then
            ' the boundary. Rebuild at the end applies all three definitions.
            TinSur.AddVertices(SupExtPntCollection.ToCollection(CldOrd))

            'Add Breaklines..

            If BrkLst.Count > 0 Then
              Dim BrkDic As Dictionary(Of String, Double) = Surfaces.BreaklineParms()
              TinSur.BreaklinesDefinition.AddStandardBreaklines(SupExtObjectId.ToCollection(BrkLst), BrkDic("MidOrd"), BrkDic("MaxDis"), BrkDic("WedDis"), BrkDic("WedAng"))
            End If

            'Add Boundary...

            If (BndApp.Checked) AndAlso (BndPts.Count > 0) Then
              ' The boundary is added as a data clip, with 0.1 as the mid-ordinate distance.
              TinSur.BoundariesDefinition.AddBoundaries(SupExtPntCollection.ToCollection(BndPts), 0.1, Autodesk.Civil.SurfaceBoundaryType.DataClip, True)
            End If

            ' Only when a debugger is attached, the surface is switched to the "Contours and
            ' Triangles" style, if present, so the triangulation can be seen.
            If System.Diagnostics.Debugger.IsAttached Then

              For Each StlIdt As ObjectId In CivilApplication.ActiveDocument.Styles.SurfaceStyles
                Dim StlSur As SurfaceStyle = StlIdt.GetObject(OpenMode.ForRead)
                If StlSur.Name = "Contours and Triangles" Then
                  TinSur.StyleId = StlIdt
                  Exit For
                End If
              Next

            End If

            TinSur.Rebuild()

            BegTrn.Commit()

          End Using

          SetValue(OutPro, 100)

          EchoString(ActEdt, "DS> Creating TinSurface (" & PntCnt.ToString("N0") & ") Points ... " & (Now.Subtract(CurSrv).TotalSeconds.ToString("0.000 Seconds")), True)

          DoEvents()

        End If
      Else
        ' Points were read, but the filters left none.
        MsgBox("No Qualifying Points Remain", MsgBoxStyle.Exclamation, Text)
      End If
    Else
      ' No input file produced any point that passed the class and bounds tests.
      MsgBox("No Qualifying Points Found", MsgBoxStyle.Exclamation, Text)
    End If

    EchoString(ActEdt, "DS> MassPoints Process Complete !!!", True)
    DoEvents()

    EchoString(ActEdt, "", True)
    DoEvents()

    ActEdt.UpdateScreen()

    Finally

    StaLab.Text = "Ready"

    PrcTog.Text = "Start"

    ' The merged binary file is removed on every exit path. Temp grid files and the
    ' post-processing folder are handled in their own branches.
    File.Delete(BinFil)

    ' Clearing PrcAct lets a new run start and stops any loop still checking it.
    PrcAct = False

    End Try

  End Sub

End Class
