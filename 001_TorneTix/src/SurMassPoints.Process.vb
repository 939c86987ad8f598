' Reads point data from every file listed in the processing grid and writes each kept point to one
' temporary binary file as a class byte followed by three doubles. LAS points are kept by
' classification, and points from other formats are kept by the boundary box. Optional filter
' passes then work on that file and its point count. The chosen output is built from the result: a
' cloud, TIN or grid file, a grid surface imported into the drawing, a post-processing package
' handed to an external program, drawing points on class layers, or a Civil 3D TIN surface. The
' form's controls, the boundary fields and the PrcAct flag are shared state. Once the Try block is
' entered, the Finally block resets the form and removes the temporary file.
Imports System.ComponentModel
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports System.IO
Imports LASzip.Net
Imports TinSurface = TorneTix.Mass.TinSurface
Imports GridSurface = TorneTix.Mass.GridSurface
Imports System.Text
Imports System.Diagnostics
Imports System.Threading
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.DatabaseServices.Styles

Partial Public Class SurMassPoints
    Inherits System.Windows.Forms.Form

#Region "  Main Procedures  "
    ''' <summary>
    ''' Runs three stages in this order: gather points from all files into the temporary file, apply
    ''' the checked filters, then write one output. Each stage echoes its timing to the editor and
    ''' calls DoEvents so the form repaints and can respond during long loops.
    ''' </summary>
    Private Sub DoProcess()

        Dim FilNoF As Boolean = False
        ' FilNoF is True only when none of the five filter options is checked, and it then skips
        ' the whole filtering stage. The individual filters have further conditions of their own,
        ' so FilNoF being False does not mean that any filter will run.
        If BndApp.Checked = False AndAlso DisApp.Checked = False AndAlso ElvApp.Checked = False AndAlso IntApp.Checked = False AndAlso FacApp.Checked = False Then FilNoF = True

        ' FilCls holds the indexes of the classification grid rows whose first column is checked.
        ' The row index itself is the class value compared with each LAS point's mapped class, so
        ' checking row 2 keeps points whose mapped class is 2.
        Dim FilCls As New List(Of Byte)
        For R As Integer = 0 To ClaGrd.RowCount - 1
            If ClaGrd.Item(0, R).Value = True Then
                FilCls.Add(R)
            End If
        Next

        'Set up the Boundary
        If BndApp.Checked AndAlso BndPts.Count > 0 Then
            ' With a boundary active, only the Z range of the boundary extents is replaced. It
            ' becomes the elevation limits when the elevation filter is checked, and otherwise the
            ' full Double range so that Z never excludes a point. X and Y stay at the boundary's
            ' own extents.
            Dim dZMin As Double = IIf(ElvApp.Checked, ElvMin.Value, Double.MinValue)
            Dim dZMax As Double = IIf(ElvApp.Checked, ElvMax.Value, Double.MaxValue)
            Dim ePt1 As New Point3d(BndExt.MinPoint.X, BndExt.MinPoint.Y, dZMin)
            Dim ePt2 As New Point3d(BndExt.MaxPoint.X, BndExt.MaxPoint.Y, dZMax)
            BndExt = New Extents3d(ePt1, ePt2)
        Else
            ' Without an active boundary, BndExt is passed to Initialize, and whatever it holds
            ' afterwards is the box used for both the LAS file overlap test and the per-point
            ' enclosure test below.
            SupExtExtents3d.Initialize(BndExt)
        End If

        'Set up the counters
        Dim NumOut As UInt32 = 0
        ' BegTim times the whole reading stage, which is reported once all files are read.
        Dim BegTim As Date = Now()

        'Set up the temporary working file
        Dim strTmpFil As String = System.IO.Path.GetTempFileName

        ' GetTempFileName has already created the temporary file empty at this point. The Finally
        ' block deletes it and resets the button and PrcAct however the Try block ends, including
        ' through an exception.
        Try

        'Update status
        SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Reading [" + PrcGrd.RowCount.ToString + "] File(s) ... ", False)
        SupGenSystem.DoEvents()

        'Set up the input variables
        Dim ByCls As Byte
        Dim dNorth As Double
        Dim dEast As Double
        Dim dElevn As Double

        'Initialize LAS variable
        Dim LasReg As LASzip.Net.laszip

        'Initialize file integers
        Dim NumReg As UInt32 = 0
        ' get_coordinates fills X, Y and Z of each LAS point into DouArr, so it needs three slots.
        ' It is re-dimensioned to indices 0 to 2 before each file's point loop.
        Dim DouArr(2) As Double

        'Get the files
        Dim ptx As ProjectX = Nothing
        Dim strFil, strPth, strCrd, strFul As String

        'Set up the binary file 
        Using adBW As New BinaryWriter(File.Open(strTmpFil, FileMode.Create))
            ' Each grid row is one input file, and rows are processed in order. The loop is left
            ' early when PrcAct turns False, and the points already written are then still
            ' filtered and output.
            For j = 0 To PrcGrd.RowCount - 1
                strFil = PrcGrd.Item("FilNam", j).Value
                strPth = PrcGrd.Item("PthNam", j).Value
                strCrd = PrcGrd.Item("CrdSys", j).Value
                strFul = strPth + "\" + strFil

                'Set the reading row
                PrcGrd.FirstDisplayedScrollingRowIndex = j
                PrcGrd.Rows(j).Selected = True
                ' DoEvents lets the scroll and highlight repaint and lets a click that clears
                ' PrcAct take effect before the check just below.
                SupGenSystem.DoEvents()

                'Run the Process
                If Not PrcAct Then Exit For

                'Initialize count
                Dim TotPts As Integer = 0
                ' TotPts is the number of records or points read from this file and is shown in
                ' the grid. FilPts counts only those written to the temporary file and is added to
                ' NumOut.
                Dim FilPts As Integer = 0
                Dim StrTim As Date = Now

                'Set the transform
                ptx = Nothing

                'Set the project transform
                If SupExtStrings.IsValid(strCrd) AndAlso SupExtStrings.IsValid(DwgCod) AndAlso Not strCrd.ToUpper.Equals(DwgCod.ToUpper) Then
                    ' A transform is created only when both the file's and the drawing's
                    ' coordinate codes are valid and they differ ignoring case. Otherwise points
                    ' are written in their stored coordinates. The transform is disposed at the
                    ' end of each file's iteration.
                    ptx = New ProjectX(strCrd, DwgCod)
                End If
                StaLab.Text = strFul

                'Import LAS file
                Dim Ext As String = System.IO.Path.GetExtension(strFul).ToUpper
                ' LAS and LAZ files are streamed record by record through LASzip. Every other
                ' extension is loaded whole into a point list and tested against the boundary box
                ' instead of by class.
                If Ext = ".LAS" OrElse Ext = ".LAZ" Then
                    'Set up the class
                    ByCls = 0
                    LasReg = New LASzip.Net.laszip

                    'Open the registration reader
                    LasReg.open_reader(strFul, True)

                    'Get box points
                    Dim ptLow As New Point3d(LasReg.header.min_x, LasReg.header.min_y, LasReg.header.min_z)
                    ' The header's minimum and maximum corners form the file's bounding box,
                    ' transformed like the points when a transform exists. A file whose box misses
                    ' BndExt is skipped without reading a single record.
                    Dim ptHgh As New Point3d(LasReg.header.max_x, LasReg.header.max_y, LasReg.header.max_z)
                    If ptx IsNot Nothing Then
                        ptx.TransformPoint(ptLow)
                        ptx.TransformPoint(ptHgh)
                    End If

                    'Check against the encircle to boundary
                    If SupExtExtents3d.Overlaps(BndExt, New Extents3d(ptLow, ptHgh), True) Then

                        'Get the number of registration points
                        NumReg = LasReg.header.number_of_point_records
                        ' The legacy point count field can be zero in LAS 1.4 files, which carry
                        ' the count in the extended field, so that field is used instead.
                        If NumReg = 0 Then NumReg = LasReg.header.extended_number_of_point_records

                        'Loop through the points
                        ReDim DouArr(2)
                        ' Every record is read in sequence, and only the class test decides
                        ' whether a point is kept. There is no per-point boundary test in this
                        ' branch, so points of an overlapping file that lie outside BndExt still
                        ' reach the temporary file.
                        For i As Integer = 0 To NumReg - 1
                            LasReg.read_point()
                            LasReg.get_coordinates(DouArr)
                            ' The raw LAS classification is mapped through ClassValue before being
                            ' compared with the checked row indexes.
                            ByCls = CloudSupport.ClassValue(LasReg.point.classification)

                            'Get the point and tranform
                            If FilCls.Contains(ByCls) Then
                                dNorth = DouArr(0)
                                dEast = DouArr(1)
                                dElevn = DouArr(2)

                                'Transform the points
                                If ptx IsNot Nothing Then
                                    ptx.TransformXYZ(dNorth, dEast, dElevn)
                                End If

                                'Save to a file
                                SupExtBinary.WriteByte(adBW, ByCls, 1)
                                SupExtBinary.WriteDouble(adBW, dNorth, 1)
                                SupExtBinary.WriteDouble(adBW, dEast, 1)
                                SupExtBinary.WriteDouble(adBW, dElevn, 1)

                                'Update Counts
                                UpdatePerc(CShort((FilPts / NumReg) * 100))
                                FilPts += 1
                            End If
                        Next
                        ' A file whose box misses BndExt leaves TotPts at 0, so the grid shows 0
                        ' for it.
                        TotPts = NumReg
                    End If
                    ' The reader is closed whether or not the file overlapped the boundary.
                    LasReg.close_reader()
                    LasReg = Nothing

                    'Update total count
                    NumOut += FilPts

                Else
                    'Initialize Variables
                    Dim CldTim As Date = Now
                    ' PntBlk starts empty, so an extension that matches none of the import filter
                    ' lists reads no points and reports zero.
                    Dim PntBlk As New List(Of Point3d)()
                    Dim Filber As String = System.IO.Path.GetFileNameWithoutExtension(strFul)

                    'Import the file
                    SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Importing [" + Filber + "] ... ", False)
                    SupGenSystem.DoEvents()
                    ' The filter lists are checked cloud first, then grid, then TIN, so an
                    ' extension found in more than one list is handled by the first list that
                    ' contains it.
                    If SupGenSystem.ExtContains(CloudSupport.CldImportFilters, Path.GetExtension(strFul)) Then
                        'Import the cloud file
                        Using cldFil As New CloudFile
                            cldFil.Import(strFul, False)
                            PntBlk = cldFil.Points(CloudFieldEnum.E_xyz)
                        End Using
                    ElseIf SupGenSystem.ExtContains(GridSupport.GrdImportFilters(), Path.GetExtension(strFul)) Then
                        Dim grdFil As New GridFile
                        grdFil.Import(strFul, False)
                        PntBlk = grdFil.Points(CloudFieldEnum.E_xyz)
                    ElseIf SupGenSystem.ExtContains(TinSupport.TinImportFilters(), Path.GetExtension(strFul)) Then
                        Dim tinFil As New TinFile
                        tinFil.Import(strFul, False)
                        PntBlk = tinFil.Points
                    End If
                    SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Importing [" + Filber + "] ... " + Now.Subtract(CldTim).TotalSeconds.ToString("0.000 Seconds"), True)
                    SupGenSystem.DoEvents()

                    'Evaluate the points
                    If PntBlk.Count > 0 Then
                        Dim EvaTim As Date = Now
                        SupExtEditor.ProgressInit(SupExtEditor.ActEdt(), "Evaluating:", PntBlk.Count)
                        SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Evaluating [" + Filber + "] ... ", False)
                        SupGenSystem.DoEvents()
                        For Each EvaPnt As Point3d In PntBlk
                            If ptx IsNot Nothing Then ptx.TransformPoint(EvaPnt)
                            ' Each point is transformed first and then kept only if BndExt
                            ' encloses it. With no active boundary, the box is whatever Initialize
                            ' left in BndExt.
                            If SupExtExtents3d.Encloses(BndExt, EvaPnt, True) Then

                                'Write to stream
                                SupExtBinary.WriteByte(adBW, 0, 1)
                                SupExtBinary.WriteDouble(adBW, EvaPnt.X, 1)
                                SupExtBinary.WriteDouble(adBW, EvaPnt.Y, 1)
                                SupExtBinary.WriteDouble(adBW, EvaPnt.Z, 1)
                                FilPts += 1
                            End If
                            ' The editor progress is bumped for every point, rejected ones
                            ' included, so it reaches the count given to ProgressInit.
                            SupExtEditor.ProgressBump(SupExtEditor.ActEdt)
                        Next
                        SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Evaluating [" + Filber + "] ... " + Now.Subtract(EvaTim).TotalSeconds.ToString("0.000 Seconds"), True)
                        SupGenSystem.DoEvents()
                        SupExtEditor.ProgressStop(SupExtEditor.ActEdt())
                    End If
                    ' For these formats TotPts is every point loaded, not the number kept.
                    TotPts = PntBlk.Count

                    'Update total count
                    NumOut += FilPts
                End If

                'Release objects and update status
                PrcGrd.Item("TotPts", j).Value = TotPts.ToString("N0")
                PrcGrd.Rows(j).Selected = False
                ' The transform is disposed and cleared for each file, so the next file's
                ' coordinate check starts from Nothing.
                If ptx IsNot Nothing Then
                    ptx.Dispose()
                    ptx = Nothing
                End If
                ' Overall progress is files done over files listed: after the second of four files
                ' it is 50.
                SupGenForms.SetValue(OvrPro, CInt(((j + 1) / PrcGrd.RowCount) * 100))
                SupGenForms.SetValue(CurPro, 100)
                SupGenSystem.DoEvents()
            Next

            'Close the binary file
            adBW.Close()
        End Using

        'Update status
        SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Reading [" + PrcGrd.RowCount.ToString + "] File(s) ...  " + Now.Subtract(BegTim).TotalSeconds.ToString("0.000 Seconds"), True)
        SupGenSystem.DoEvents()
        SupGenForms.SetValue(OvrPro, 100)

        'Process the temporary file
        If NumOut > 0 Then
            If FilNoF = False Then

                'Start the timer
                Dim FilTim As Date = Now

                'Display Progress
                StaLab.Text = "Filtering Points ..."
                Dim FilMsg As String = "DS> Filtering [" + NumOut.ToString("N0") + "] Points ... "
                SupExtEditor.EchoString(SupExtEditor.ActEdt(), FilMsg, False)
                SupGenSystem.DoEvents()

                'Filter the temporary file
                If BndApp.Checked AndAlso BndPts.Count > 0 Then FilterBoundary(strTmpFil, NumOut)
                ' After the boundary filter, the distance, elevation, factor and throwout filters
                ' run in that fixed order on the same temporary file and count. Each runs only if
                ' its option is checked; the factor filter also needs a selection past the first
                ' entry, and the throwout filter a positive interval.
                If DisApp.Checked Then FilterDistance(strTmpFil, NumOut)
                If ElvApp.Checked Then FilterElevations(strTmpFil, NumOut)
                If FacApp.Checked AndAlso FacOpt.SelectedIndex > 0 Then FilterFactor(strTmpFil, NumOut)
                If IntApp.Checked AndAlso CDbl(IntVal.Value) > 0 Then FilterThrowout(strTmpFil, NumOut)

                'Display Progress
                SupExtEditor.EchoString(SupExtEditor.ActEdt(), FilMsg + Now.Subtract(FilTim).TotalSeconds.ToString("0.000 Seconds"), True)
                SupGenSystem.DoEvents()

            End If

            ' LstPer is reset so that the percentage tracking in the points output starts from
            ' zero. NumOut is tested again because the filter passes may have removed every point.
            LstPer = 0
            If NumOut > 0 Then

                'Create the output
                If OutFil.Checked Then
                    ' OutFmt CLD writes the records straight to a cloud file. Any other value
                    ' builds a TIN first and then saves it as TIN or GRD.
                    If OutFmt = "CLD" Then

                        'Start the timer
                        Dim OutTim As Date = Now

                        'Display Progress
                        StaLab.Text = "Saving Points ..."
                        SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Saving (" + NumOut.ToString("N0") + ") Points ...", False)
                        SupGenSystem.DoEvents()

                        'Save the points
                        Using cldFil As New CloudFile
                            'Access the file
                            Using adBR As New BinaryReader(File.Open(strTmpFil, FileMode.Open, FileAccess.Read))
                                For I As Integer = 0 To NumOut - 1
                                    Dim crdPt As New CloudSupport.CloudPoint
                                    ' Each record becomes a cloud point carrying its class byte
                                    ' and coordinates, and S is set to 1 for every point.
                                    crdPt.S = 1
                                    crdPt.C = adBR.ReadByte
                                    crdPt.X = adBR.ReadDouble
                                    crdPt.Y = adBR.ReadDouble
                                    crdPt.Z = adBR.ReadDouble
                                    cldFil.Add(crdPt)
                                Next
                                adBR.Close()
                            End Using
                            cldFil.Export(ExtFil.Text)
                        End Using
                        SupGenForms.SetValue(OutPro, 100)

                        'Display Progress
                        SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Saving (" + NumOut.ToString("N0") + ") Points ... " + Now.Subtract(OutTim).TotalSeconds.ToString("0.000 Seconds"), True)
                        SupGenSystem.DoEvents()

                    Else
                        'Start the timer
                        Dim OutTim As Date = Now

                        'Display progress
                        StaLab.Text = "Creating Surface File ..."
                        SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Creating Surface File ... ", False)
                        SupGenSystem.DoEvents()

                        'Open the file and read the points
                        Dim EncPts As New System.Collections.Generic.List(Of Point3d)
                        Using adBR As New BinaryReader(File.Open(strTmpFil, FileMode.Open, FileAccess.Read))
                            For i As Integer = 0 To NumOut - 1
                                'Read the point
                                adBR.ReadByte()
                                Dim DwgOrd As Double = adBR.ReadDouble
                                Dim DwgAbs As Double = adBR.ReadDouble
                                Dim DwgHgt As Double = adBR.ReadDouble
                                EncPts.Add(New Point3d(DwgOrd, DwgAbs, DwgHgt))
                            Next
                            adBR.Close()
                        End Using

                        'Build the surface
                        Dim TinSur As New TinSurface
                        TinSur.SetPoints(EncPts)
                        ' The TIN is triangulated from all remaining points before any boundary is
                        ' applied.
                        TinSur.Build(True)

                        'Add Boundary
                        If BndApp.Checked AndAlso BndPts.Count > 0 Then
                            Dim BndLst As New List(Of KeyValuePair(Of Integer, List(Of Point3d)))
                            ' The single boundary polygon is passed as the only entry of the
                            ' boundary list, under key 1.
                            BndLst.Add(New KeyValuePair(Of Integer, List(Of Point3d))(1, BndPts))
                            TinSur.ApplyBoundaries(BndLst)
                        End If

                        'Save the file
                        If OutFmt = "TIN" Then
                            TinSur.SaveFile(ExtFil.Text, 0)
                        ElseIf OutFmt = "GRD" Then
                            Dim DatKey As String = SupExtDateTime.DateTimeKey(Nothing)
                            ' The grid covers the TIN's extents at the cell size taken from
                            ' GrdSiz, with the date-time key as its key. ApplyTriangulation then
                            ' fills it from the TIN.
                            Dim OutGrd As New GridSurface(DatKey, New Extents3d(TinSur.Extents.MinPoint, TinSur.Extents.MaxPoint), GrdSiz.Value)
                            OutGrd.PrjCod = Project.DwgCodeGet()
                            OutGrd.ApplyTriangulation(TinSur)
                            OutGrd.SaveFile(ExtFil.Text, FilOpt)
                        End If
                        SupGenForms.SetValue(OutPro, 100)

                        TinSur = Nothing

                        'Display Progress
                        SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Creating Surface File ... " + Now.Subtract(OutTim).TotalSeconds.ToString("0.000 Seconds"), True)
                        SupGenSystem.DoEvents()

                    End If
                ElseIf OutGrd.Checked Then

                    'Create the output

                    'Start the timer
                    Dim OutTim As Date = Now

                    'Display progress
                    StaLab.Text = "Creating Surface File ..."
                    SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Creating Surface File ... ", False)
                    SupGenSystem.DoEvents()

                    'Open the file and read the points
                    Dim EncPts As New System.Collections.Generic.List(Of Point3d)
                    Using adBR As New BinaryReader(File.Open(strTmpFil, FileMode.Open, FileAccess.Read))
                        For i As Integer = 0 To NumOut - 1
                            'Read the point
                            adBR.ReadByte()
                            Dim DwgOrd As Double = adBR.ReadDouble
                            Dim DwgAbs As Double = adBR.ReadDouble
                            Dim DwgHgt As Double = adBR.ReadDouble
                            EncPts.Add(New Point3d(DwgOrd, DwgAbs, DwgHgt))
                        Next
                        adBR.Close()
                    End Using

                    'Build the surface
                    Dim TinSur As New TinSurface
                    TinSur.SetPoints(EncPts)
                    TinSur.Build(True)

                    'Add Boundary
                    If BndApp.Checked AndAlso BndPts.Count > 0 Then
                        Dim BndLst As New List(Of KeyValuePair(Of Integer, List(Of Point3d)))
                        BndLst.Add(New KeyValuePair(Of Integer, List(Of Point3d))(1, BndPts))
                        TinSur.ApplyBoundaries(BndLst)
                    End If

                    'Collect the grid
                    Dim ComKey As String = SupExtDateTime.DateTimeKey(Nothing)
                    ' This follows the same path as the GRD file output up to the grid. The grid
                    ' is then written to a temporary ASCII file and imported into the drawing as a
                    ' surface named from GrdNam.
                    Dim OutGrd As New GridSurface(ComKey, New Extents3d(TinSur.Extents.MinPoint, TinSur.Extents.MaxPoint), GrdSiz.Value)
                    OutGrd.ApplyTriangulation(TinSur)

                    'Save the file
                    Dim ascBas As String = System.IO.Path.GetTempFileName
                    ' GetTempFileName creates an empty file at ascBas, and the grid is written
                    ' beside it with .asc appended. Both files are deleted after the import.
                    Dim ascFile As String = ascBas & ".asc"
                    OutGrd.SaveFile(ascFile, 0)

                    'Import the grid
                    Using AcadTran As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction()
                        ' The import runs inside a transaction on the active database, which is
                        ' committed once ImportGrid returns.
                        Surfaces.ImportGrid(ascFile, GrdNam.Text, "")
                        AcadTran.Commit()
                    End Using

                    'Delete the grid
                    File.Delete(ascFile)
                    File.Delete(ascBas)

                    SupGenForms.SetValue(OutPro, 100)

                    TinSur = Nothing

                    'Display Progress
                    SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Creating Surface File ... " + Now.Subtract(OutTim).TotalSeconds.ToString("0.000 Seconds"), True)
                    SupGenSystem.DoEvents()


                ElseIf OutPst.Checked Then
                    ' extMas accumulates the extents of every point written, for the header file
                    ' below.
                    Dim extMas As Extents3d = New Extents3d
                    Dim OutTim As Date = Now

                    'Setup the temporary post file
                    Dim strPst As String = Path.GetFileNameWithoutExtension(PstFil.Text)
                    Dim strDir As String = Path.GetTempPath() + "MPZ-" + strPst
                    ' The working folder sits under the system temp path and is named after the
                    ' post file without its extension. It is created if missing and emptied of
                    ' files so that no leftovers from an earlier run remain; subfolders are left
                    ' as they are.
                    Directory.CreateDirectory(strDir)

                    'Remove the files from the temporary directory
                    Dim dirInf As New DirectoryInfo(strDir)
                    For Each filInf As FileInfo In dirInf.GetFiles()
                        filInf.Delete()
                    Next

                    'Display Progress
                    StaLab.Text = "Saving Points ..."

                    'Build the filename
                    Dim ptsFil As String = strDir + "\" + strPst + ".mpc"

                    'Display Progress
                    SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Saving (" + NumOut.ToString("N0") + ") Points ...", False)
                    SupGenSystem.DoEvents()

                    'Save the points
                    Using adBR As New BinaryReader(File.Open(strTmpFil, FileMode.Open, FileAccess.Read))
                        Using adBW As New BinaryWriter(File.Open(ptsFil, FileMode.Create))
                            ' The .mpc file holds three doubles per point with no class byte, in
                            ' the same coordinate order as the temporary file.
                            For i As Integer = 0 To NumOut - 1
                                'Source classification
                                adBR.ReadByte()

                                'Get the point
                                dNorth = adBR.ReadDouble
                                dEast = adBR.ReadDouble
                                dElevn = adBR.ReadDouble
                                extMas.AddPoint(New Point3d(dNorth, dEast, dElevn))

                                'Saving the points
                                SupExtBinary.WriteDouble(adBW, dNorth, 1)
                                SupExtBinary.WriteDouble(adBW, dEast, 1)
                                SupExtBinary.WriteDouble(adBW, dElevn, 1)
                            Next
                            adBW.Close()
                        End Using
                        adBR.Close()
                    End Using

                    'Display Progress
                    SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Saving (" + NumOut.ToString("N0") + ") Points ... " + Now.Subtract(OutTim).TotalSeconds.ToString("0.000 Seconds"), True)
                    SupGenSystem.DoEvents()

                    'Build the filename
                    Dim infFil As String = strDir + "\" + strPst + ".mpi"

                    'Get the project
                    Dim prjNam As String = Project.DwgCodeGet()
                    ' The drawing's coordinate alias is looked up to an EPSG code for the header.
                    Dim prjCod As Integer = Project.FindEpsgFromAlias(prjNam)
                    Using adSW As New StreamWriter(infFil, False, System.Text.Encoding.Default)
                        ' The .mpi header is plain key=value lines. The numeric extents here use
                        ' the current culture's number formatting, while the boundary vertices
                        ' below use the invariant culture.
                        adSW.WriteLine("MassPoints Information Header")
                        adSW.WriteLine("HDRVER=1")
                        adSW.WriteLine("PNTVER=1")
                        adSW.WriteLine("TINVER=1")
                        adSW.WriteLine("PRJALI=" + prjNam)
                        adSW.WriteLine("PRJEPG=" & prjCod)
                        adSW.WriteLine("DWGUNI=" & Project.SystemDetails("").UniVal)
                        adSW.WriteLine("EASMIN=" & extMas.MinPoint.X)
                        adSW.WriteLine("NORMIN=" & extMas.MinPoint.Y)
                        adSW.WriteLine("ELVMIN=" & extMas.MinPoint.Z)
                        adSW.WriteLine("EASMAX=" & extMas.MaxPoint.X)
                        adSW.WriteLine("NORMAX=" & extMas.MaxPoint.Y)
                        adSW.WriteLine("ELVMAX=" & extMas.MaxPoint.Z)
                        adSW.WriteLine("TINDIV=256")
                        adSW.WriteLine("NUMPTS=" + NumOut.ToString)
                        adSW.WriteLine("NUMTRI=" + "???")
                        ' With an active boundary, BNDCNT gives the vertex count and the vertices
                        ' follow one per line as X,Y. The Z of each vertex is not written.
                        If BndApp.Checked AndAlso BndPts.Count > 0 Then
                            adSW.WriteLine("BNDACT=TRUE")
                            adSW.WriteLine("BNDCNT=" + BndPts.Count.ToString)
                            For Each coor As Point3d In BndPts
                                adSW.WriteLine(String.Format(Globalization.CultureInfo.InvariantCulture, "{0},{1}", coor.X, coor.Y))
                            Next
                        Else
                            adSW.WriteLine("BNDACT=FALSE")
                        End If
                        adSW.Close()
                    End Using

                    'Build the config file
                    Dim appCfg As String = Path.Combine(AppDir(), "TinPostProc.exe.config")
                    ' The config file next to the executable gets gcAllowVeryLargeObjects before launch, so the
                    ' post processor's runtime reads it at startup (arrays over 2 GB in 64-bit processes). The
                    ' exe's own settings in it (assembly binding redirects) are kept.
                    Dim cfgDoc As XDocument = If(File.Exists(appCfg), XDocument.Load(appCfg), New XDocument(New XElement("configuration")))
                    If cfgDoc.Root.Element("runtime") Is Nothing Then cfgDoc.Root.Add(New XElement("runtime"))
                    ' A missing runtime element is created first. SetElementValue with Nothing
                    ' then removes any existing gcAllowVeryLargeObjects element, so adding a fresh
                    ' one leaves exactly one after repeated runs.
                    cfgDoc.Root.Element("runtime").SetElementValue("gcAllowVeryLargeObjects", Nothing)
                    cfgDoc.Root.Element("runtime").Add(New XElement("gcAllowVeryLargeObjects", New XAttribute("enabled", "true")))
                    cfgDoc.Save(appCfg)

                    'Display Progress
                    SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Post Processor Application Starting ...", False)
                    SupGenSystem.DoEvents()

                    'Start the post process application
                    Dim appPth As String = Path.Combine(AppDir(), "TinPostProc.exe")
                    ' The process is started without a window and is not waited for. Disposing the
                    ' Process object at the end of the Using releases only this side's handle, so
                    ' the post processor keeps running while DoProcess continues.
                    Using adPrc As New Process
                        With adPrc
                            'Set the startup info
                            .StartInfo.UseShellExecute = False
                            .StartInfo.RedirectStandardOutput = True
                            .StartInfo.CreateNoWindow = True
                            ' The post processor gets the post file path in quotes (the runtime quotes the program's path itself). The data it
                            ' works on sits in the temporary folder named after that file.
                            .StartInfo.Arguments = SupExtStrings.InQuotes(PstFil.Text, """")
                            .StartInfo.FileName = appPth

                            ' Start the process.
                            .Start()
                        End With
                    End Using

                    'Display Progress
                    SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Post Processor Application Started.", True)
                    SupGenSystem.DoEvents()

                    SupGenForms.SetValue(OutPro, 100)

                ElseIf OutPts.Checked Then
                    Dim NewPer As Integer = 0

                    'Start the timer
                    Dim CrePts As Date = Now

                    'Display Progress
                    StaLab.Text = "Creating Points ..."
                    SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Creating (" + NumOut.ToString("N0") + ") Points ...", False)
                    SupGenSystem.DoEvents()

                    'Process the temporary file
                    Using AcadTran As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction()
                        ' Model space is opened for write inside the transaction so that each new
                        ' point can be appended.
                        Dim CurSpc As BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, OpenMode.ForWrite)
                        ' FilCol maps each checked classification row index to a layer created
                        ' from that row's name and color in columns 2 and 3. The key is the row
                        ' index, matching the class byte stored in the records.
                        Dim FilCol As New Dictionary(Of Byte, ObjectId)

                        'Create the filter layers
                        For j = 0 To ClaGrd.RowCount - 1
                            If ClaGrd.Item(0, j).Value = True Then
                                'Get the values
                                Dim LayNam As String = ClaGrd.Item(2, j).Value
                                Dim LayClr As String = ClaGrd.Item(3, j).Value

                                'Add the layer and assign the color
                                Dim OutLay As ObjectId = SupExtDatabase.LayerAdd(SupExtDatabase.ActDbs, LayNam, LayClr)
                                FilCol.Add(j, OutLay)
                            End If
                        Next

                        'Add the output layer
                        Dim PntLayId As ObjectId = SupExtDatabase.LayerAdd(SupExtDatabase.ActDbs, PntLay.Text, -1)

                        Using adBR As New BinaryReader(File.Open(strTmpFil, FileMode.Open, FileAccess.Read))
                            For i As Integer = 0 To NumOut - 1
                                'Read the point
                                ByCls = adBR.ReadByte
                                dNorth = adBR.ReadDouble
                                dEast = adBR.ReadDouble
                                dElevn = adBR.ReadDouble

                                'Create the point
                                Using MpzPnt As New DBPoint
                                    MpzPnt.SetDatabaseDefaults()
                                    MpzPnt.Position = New Point3d(dNorth, dEast, dElevn)
                                    MpzPnt.LayerId = PntLayId
                                    MpzPnt.ColorIndex = 256
                                    ' Every point starts on PntLay with color index 256 (ByLayer).
                                    ' It moves to its class layer only when the class is above 0
                                    ' and has a layer, so class 0 stays on PntLay even if row 0 is
                                    ' checked.
                                    If ByCls > 0 AndAlso FilCol.ContainsKey(ByCls) Then MpzPnt.LayerId = FilCol(ByCls)
                                    CurSpc.AppendEntity(MpzPnt)
                                    AcadTran.AddNewlyCreatedDBObject(MpzPnt, True)
                                End Using
                                ' The percentage is points done over NumOut and is pushed to the
                                ' bar only when it changes. For i = 500 of 1000 it is 50, and the
                                ' bar is not touched again until the rounded value moves on.
                                NewPer = CInt((i / NumOut) * 100)
                                If NewPer <> LstPer Then
                                    SupGenForms.SetValue(OutPro, NewPer)
                                    LstPer = NewPer
                                End If
                            Next

                            adBR.Close()
                        End Using
                        SupGenForms.SetValue(OutPro, 100)

                        'Display Progress
                        SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Creating (" + NumOut.ToString("N0") + ") Points, Committing ...", False)
                        SupGenSystem.DoEvents()

                        ' All points are appended before this single commit. An exception earlier
                        ' leaves the transaction uncommitted, and disposing it then discards the
                        ' points added so far.
                        AcadTran.Commit()
                    End Using

                    'Display Progress
                    SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Creating (" + NumOut.ToString("N0") + ") Points ... " + Now.Subtract(CrePts).TotalSeconds.ToString("0.000 Seconds"), True)
                    SupGenSystem.DoEvents()

                ElseIf OutTin.Checked Then
                    Dim CurTim As Date = Now
                    Dim EncPts As New System.Collections.Generic.List(Of Point3d)

                    'Initialize the Progress Bar
                    StaLab.Text = "Preparing Data ..."
                    SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Preparing Data (" + NumOut.ToString("N0") + ") Points ... ", False)
                    SupGenSystem.DoEvents()

                    'Open the file and read the points
                    Using adBR As New BinaryReader(File.Open(strTmpFil, FileMode.Open, FileAccess.Read))
                        For i As Integer = 0 To NumOut - 1
                            'Read the point
                            ByCls = adBR.ReadByte
                            dNorth = adBR.ReadDouble
                            dEast = adBR.ReadDouble
                            dElevn = adBR.ReadDouble
                            EncPts.Add(New Point3d(dNorth, dEast, dElevn))
                        Next
                        adBR.Close()
                    End Using

                    'Perform the purge process
                    SupExtPoint3d.PurgeDups(EncPts, False)

                    'Update Progress
                    SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Preparing Data (" + NumOut.ToString("N0") + ") Points ... " + Now.Subtract(CurTim).TotalSeconds.ToString("0.000 Seconds"), True)
                    SupGenSystem.DoEvents()

                    'Start the timer
                    Dim TinTim As Date = Now

                    'Initialize the Progress Bar
                    StaLab.Text = "Creating TinSurface ..."
                    SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Creating TinSurface (" + NumOut.ToString("N0") + ") Points ... ", False)
                    SupGenSystem.DoEvents()

                    Dim adDoc As CivilDocument = Autodesk.Civil.ApplicationServices.CivilApplication.ActiveDocument

                    'Build the Surface
                    Using acTrans As Transaction = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction()

                        'Set up the border only style
                        If adDoc.Styles.SurfaceStyles.Contains("Border Only") = False Then
                            adDoc.Styles.SurfaceStyles.Add("Border Only")
                        End If

                        'Create the tinsurface
                        Dim litSid As ObjectId = adDoc.Styles.SurfaceStyles("Border Only")
                        Dim surSid As ObjectId = Autodesk.Civil.DatabaseServices.TinSurface.Create(TinNam.Text, litSid)
                        Dim totSur As Autodesk.Civil.DatabaseServices.TinSurface = CType(surSid.GetObject(OpenMode.ForWrite), Autodesk.Civil.DatabaseServices.TinSurface)
                        With totSur
                            .Description = "Imported Using AlreMex Mass Points Processor"
                            .AddVertices(SupExtPntCollection.ToCollection(EncPts))

                            'Set Breaklines
                            If BrkLst.Count > 0 Then
                                'Add the breaklines
                                Dim brkPrm As Dictionary(Of String, Double) = Surfaces.BreaklineParms()
                                ' Breaklines from BrkLst use the four values BreaklineParms
                                ' returns under the keys MidOrd, MaxDis, WedDis and WedAng. The
                                ' boundary from BndPts is added next when one is active.
                                .BreaklinesDefinition.AddStandardBreaklines(SupExtObjectId.ToCollection(BrkLst), brkPrm("MidOrd"), brkPrm("MaxDis"), brkPrm("WedDis"), brkPrm("WedAng"))
                            End If

                            'Add the Boundary
                            If BndApp.Checked AndAlso BndPts.Count > 0 Then .BoundariesDefinition.AddBoundaries(SupExtPntCollection.ToCollection(BndPts), 0.1, CType(4, Autodesk.Civil.SurfaceBoundaryType), True)

                            ' Only while a debugger is attached is the style switched to Contours
                            ' and Triangles, and only if a style of that name exists. In other
                            ' runs the surface keeps Border Only.
                            If Debugger.IsAttached Then
                                'Set the surface style
                                For Each sn As ObjectId In adDoc.Styles.SurfaceStyles
                                    Dim cs As Autodesk.Civil.DatabaseServices.Styles.SurfaceStyle = CType(sn.GetObject(OpenMode.ForRead), Autodesk.Civil.DatabaseServices.Styles.SurfaceStyle)
                                    If cs.Name = "Contours and Triangles" Then
                                        .StyleId = sn
                                        Exit For
                                    End If
                                Next
                            End If

                            'Rebuild the surface
                            .Rebuild()
                        End With
                        ' Rebuild has run before the commit, so the committed surface already
                        ' reflects its vertices, breaklines and boundary.
                        acTrans.Commit()
                    End Using

                    'Update Progress
                    SupGenForms.SetValue(OutPro, 100)
                    SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Creating TinSurface (" + NumOut.ToString("N0") + ") Points ... " + Now.Subtract(TinTim).TotalSeconds.ToString("0.000 Seconds"), True)
                    SupGenSystem.DoEvents()

                End If
            Else
                ' This message appears when points were read but the filter passes left none, as
                ' distinct from the case below where reading found none.
                MsgBox("No Qualifying Points Remain", MsgBoxStyle.Exclamation, Me.Text)
            End If
        Else
            MsgBox("No Qualifying Points Found", MsgBoxStyle.Exclamation, Me.Text)
        End If

        'Delete the temporary file and reset button
        SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> MassPoints Process Complete !!!", True)
        SupGenSystem.DoEvents()

        ' An empty echo ends the editor's current line before the screen is refreshed.
        SupExtEditor.EchoString(SupExtEditor.ActEdt(), "", True)
        SupGenSystem.DoEvents()
        SupExtEditor.ActEdt.UpdateScreen()
        Finally
        StaLab.Text = "Ready"
        PrcTog.Text = "Start"
        IO.File.Delete(strTmpFil)
        ' The temporary file is deleted whether or not an output was made. PrcAct is cleared so
        ' the next run starts in a stopped state.
        PrcAct = False
        End Try
    End Sub

#End Region

End Class
