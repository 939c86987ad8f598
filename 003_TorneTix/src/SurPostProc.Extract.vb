' Opens the mass-points database named by MpzFil, asking for one when it is unset, and unpacks it
' into a cache folder under the temp path. That cache is extracted once and then re-extracted only
' when the archive is newer than the folder. The header file's key=value lines fill module fields
' with the extents, counts, units, boundary values and coordinate-system code, and ZipExt is built
' from the extents. The result is True only when all three cache files exist and the header's
' coordinate system matches the drawing's; the paths and header values stay in module fields
' either way.
Imports System.Text
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

''' <summary>OpenExtract of the mass-points database query (from 001's copy of the module).</summary>
Partial Public Module SurPostProc

    Private Function OpenExtract() As Boolean
        Dim RtnVal As Boolean = False
        If SupExtStrings.IsInvalid(MpzFil) = True Then
            ' A cancelled dialog leaves MpzFil unset, so the function returns False without any
            ' message.
            Using FilDlg As New OpenFileDialog
                FilDlg.Filter = "MassPoints Zip Database (*.mpz)|*.mpz"
                FilDlg.Title = "Select Zip Database"
                FilDlg.FileName = LstFil
                If FilDlg.ShowDialog() = DialogResult.OK Then
                    MpzFil = FilDlg.FileName
                End If
            End Using
        End If
        ' Checked again because the dialog above may have left it unset.
        If SupExtStrings.IsValid(MpzFil) = True Then
            SurNam = System.IO.Path.GetFileNameWithoutExtension(MpzFil)
            ' The archive is unpacked into a temp folder named after the file and its full path, so
            ' later calls on the same database reuse it.
            SrcFol = IO.Path.GetTempPath() & "MPZ-" & SurNam & "-" & BitConverter.ToString(System.Security.Cryptography.SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(IO.Path.GetFullPath(MpzFil).ToUpperInvariant()))).Replace("-", "").Substring(0, 16)
            ' The header, point and triangle files are looked for under the archive's own base
            ' name inside the cache folder.
            HdrFil = SrcFol & "\" & SurNam & ".mpi"
            PntFil = SrcFol & "\" & SurNam & ".mpc"
            TriFil = SrcFol & "\" & SurNam & ".mpt"
            If Not System.IO.Directory.Exists(SrcFol) Then
                System.IO.Directory.CreateDirectory(SrcFol)
                GenCompression.DecompressZip(MpzFil, SrcFol)
            Else
                ' An existing cache is kept unless the folder was last written more than one
                ' second before the archive. For example, an archive written 5 s after the folder
                ' gives -5 and forces a fresh extract, while equal times give 0 and keep the
                ' cache.
                Dim MpzInf As New System.IO.FileInfo(MpzFil)
                Dim OutInf As New System.IO.DirectoryInfo(SrcFol)
                Dim TimSpn As TimeSpan = OutInf.LastWriteTime.Subtract(MpzInf.LastWriteTime)
                If TimSpn.TotalSeconds < -1 Then
                    System.IO.Directory.Delete(SrcFol, True)
                    Dim SysDat As DateTime = DateAndTime.Now

                    ' Echoing and then calling DoEvents lets the message show before the extract
                    ' blocks, and the second echo adds the elapsed seconds.
                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Extracting Database ... ", False)
                    SupGenSystem.DoEvents()

                    GenCompression.DecompressZip(MpzFil, SrcFol)

                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Extracting Database ... " & DateAndTime.Now.Subtract(SysDat).TotalSeconds.ToString("0.0000 Seconds"), True)
                    SupGenSystem.DoEvents()

                End If
            End If
            If IO.File.Exists(PntFil) = True AndAlso IO.File.Exists(HdrFil) = True AndAlso IO.File.Exists(TriFil) = True Then
                Using SR As New System.IO.StreamReader(HdrFil, Encoding.Default)
                    ' Keys are read only when the first line is the fixed header title; otherwise
                    ' every header field keeps whatever value it held before this call.
                    If SR.ReadLine.Equals("MassPoints Information Header") Then
                        While SR.Peek >= 0
                            Dim XCurLin As String = SR.ReadLine
                            If XCurLin.StartsWith("EASMIN") Then
                                ' Keys match by line prefix, and each value is the text after the
                                ' first "=".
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
                Dim MinPnt As New Point3d(EasMin, NorMin, ElvMin)
                Dim MaxPnt As New Point3d(EasMax, NorMax, ElvMax)
                ZipExt = New Extents3d(MinPnt, MaxPnt)
                Dim CurCod As String = Project.DwgCodeGet
                ' The header's PRJALI code is compared without regard to case; a mismatch shows a
                ' message and leaves the result False.
                If FilSys.ToUpper.Equals(CurCod.ToUpper) Then
                    RtnVal = True
                Else
                    MsgBox("Current Drawing & File Coordinate System Must Match", MsgBoxStyle.Exclamation, "C3DTools")
                End If
            Else
                ' Reached when any of the header, point or triangle files is missing from the
                ' cache folder after extraction.
                MsgBox("Error Accessing TIN Database Cache Files")
            End If
        End If
        Return RtnVal
    End Function

End Module
