' Manages a form's LAS point-class table and a set of point-cloud filters that each rewrite a
' binary work file. The class grid is filled from registry values with per-class defaults, and
' values are written back only where they differ from those defaults. Each Filter method streams
' fixed-size records from the current work file into a fresh temp file. A record is one class byte
' followed by three doubles. The method then deletes the input and returns the new path and the
' kept-record count through its ByRef arguments, so filters can run one after another on the same
' pair of variables. Progress and toolbar handlers act on the form's controls.
Imports System.IO
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Partial Public Class SurMassPoints
    Inherits System.Windows.Forms.Form

    '= GENERAL DEFINITIONS


    '= CLASSIFICATION

    Private Sub ClassGridInit()
        ' Layout is suspended while the 256 rows are added, so the grid redraws once instead of
        ' once per row.
        Me.ClaGrd.SuspendLayout()
        ' There is one row per possible class byte value, so the row index equals the class
        ' number; ClassGridSave relies on this by reading row ClaCnt for class ClaCnt.
        For ClaCnt As Integer = 0 To 255
            Dim ClaNam As String = ClassGridName(ClaCnt)
            Dim ClaNum As String = ClaCnt.ToString("000")
            ' Stored registry values override the defaults. With nothing stored, only class 2
            ' starts checked, layers come from ClassGridLayer and colours from ClassGridColor; for
            ' example, class 3 gets layer "LAS Low vegetation" and colour 62.
            Dim ClaChk As Boolean = CBool(SupExtRegistry.RegGetValue("C3DTools", Me.ObjKey, "Chk" + ClaNum, IIf(ClaCnt = 2, True, False)))
            Dim ClaLay As String = CStr(SupExtRegistry.RegGetValue("C3DTools", Me.ObjKey, "Lay" + ClaNum, ClassGridLayer(ClaCnt)))
            Dim ClaCol As String = CStr(SupExtRegistry.RegGetValue("C3DTools", Me.ObjKey, "Col" + ClaNum, ClassGridColor(ClaCnt).ToString))
            ' The columns are the checked flag, a "number name" label, the layer and the colour;
            ' ClassGridSave reads columns 0, 2 and 3 by position, so this order must not change.
            Me.ClaGrd.Rows.Add(New Object() {ClaChk, ClaCnt.ToString + " " + ClaNam, ClaLay, ClaCol})
        Next
        Me.ClaGrd.ResumeLayout()
        ' Clearing the current cell leaves no cell selected when the grid is first shown.
        Me.ClaGrd.CurrentCell = Nothing
    End Sub

    ''' <summary>
    ''' Must run after ClassGridInit, because it reads cells by row index and expects all 256 rows
    ''' in class order.
    ''' </summary>
    Private Sub ClassGridSave()
        For ClaCnt As Integer = 0 To 255
            Dim ClaNum As String = ClaCnt.ToString("000")
            Dim ClaChk As Boolean = CBool(Me.ClaGrd.Item(0, ClaCnt).Value)
            ' Check flags for classes 0 to 18 are always stored, so unchecking one of them
            ' persists; classes 19 and above are stored only when checked.
            If ClaCnt < 19 Or ClaChk = True Then SupExtRegistry.RegPutValue("C3DTools", Me.ObjKey, "Chk" + ClaNum, ClaChk)
            Dim ClaLay As String = CStr(Me.ClaGrd.Item(2, ClaCnt).Value)
            ' A layer is stored only when it is neither DefPoints nor its class default, both
            ' compared case-insensitively; for example, "las ground" for class 2 is not stored.
            If Not (ClaLay.ToUpper = "DEFPOINTS") AndAlso Not ClaLay.ToUpper = ClassGridLayer(ClaCnt).ToUpper Then SupExtRegistry.RegPutValue("C3DTools", Me.ObjKey, "Lay" + ClaNum, ClaLay)
            Dim ClaCol As String = CStr(Me.ClaGrd.Item(3, ClaCnt).Value)
            ' 253 is the shared fallback colour from ClassGridColor, so that value is not stored.
            If Not ClaCol = "253" Then SupExtRegistry.RegPutValue("C3DTools", Me.ObjKey, "Col" + ClaNum, ClaCol)
        Next
    End Sub

    ''' <summary>
    ''' Returns the default colour index for a class; classes without their own case fall back to
    ''' 253.
    ''' </summary>
    Private Function ClassGridColor(ClaInd As Integer) As Integer
        Select Case ClaInd
            Case 2 : Return 44
            Case 3 : Return 62
            Case 4 : Return 72
            Case 5 : Return 82
            Case 6 : Return 8
            Case 9 : Return 140
            Case 12 : Return 12
            Case Else : Return 253
        End Select
    End Function

    ''' <summary>
    ''' Returns the default target layer per class; class 0 and classes 19 and above map to
    ''' DefPoints.
    ''' </summary>
    Private Function ClassGridLayer(ClaInd As Integer) As String
        Select Case ClaInd
            Case 1 : Return "LAS Unclassified"
            Case 2 : Return "LAS Ground"
            Case 3 : Return "LAS Low vegetation"
            Case 4 : Return "LAS Medium vegetation"
            Case 5 : Return "LAS High vegetation"
            Case 6 : Return "LAS Buildings"
            Case 7 : Return "LAS Low point"
            Case 8 : Return "LAS Model key point"
            Case 9 : Return "LAS Water"
            Case 10 : Return "LAS Rail"
            Case 11 : Return "LAS Road Surface"
            Case 12 : Return "LAS Reserved"
            Case 13 : Return "LAS Wire - Guard (Shield)"
            Case 14 : Return "LAS Wire - Conductor (Phase)"
            Case 15 : Return "LAS Transmission Tower"
            Case 16 : Return "LAS Wire-Structure Connector (Insulator)"
            Case 17 : Return "LAS Bridge Deck"
            Case 18 : Return "LAS High Noise"
            Case Else : Return "DefPoints"
        End Select
    End Function

    ''' <summary>
    ''' Returns the display label per class; 0 to 22 have their own names and every other value
    ''' reads "Reserved".
    ''' </summary>
    Private Function ClassGridName(ClaInd As Integer) As String
        Select Case ClaInd
            Case 0 : Return "Created, never classified"
            Case 1 : Return "Unclassified"
            Case 2 : Return "Ground"
            Case 3 : Return "Low vegetation"
            Case 4 : Return "Medium vegetation"
            Case 5 : Return "High vegetation"
            Case 6 : Return "Buildings"
            Case 7 : Return "Low point"
            Case 8 : Return "Model key point"
            Case 9 : Return "Water"
            Case 10 : Return "Rail"
            Case 11 : Return "Road Surface"
            Case 12 : Return "Reserved"
            Case 13 : Return "Wire - Guard (Shield)"
            Case 14 : Return "Wire - Conductor (Phase)"
            Case 15 : Return "Transmission Tower"
            Case 16 : Return "Wire-Structure Connector (Insulator)"
            Case 17 : Return "Bridge Deck"
            Case 18 : Return "High Noise"
            Case 19 : Return "Overhead Structure"
            Case 20 : Return "Ignored Ground"
            Case 21 : Return "Snow"
            Case 22 : Return "Temporal Exclusion"
            Case Else : Return "Reserved"
        End Select
    End Function

    ''' <summary>
    ''' Keeps only records whose first two doubles fall inside the polygon held in BndExt and
    ''' BndPts. On return, WrkFil names the new temp file and WrkCnt holds the kept count.
    ''' </summary>
    Private Sub FilterBoundary(ByRef WrkFil As String, ByRef WrkCnt As UInt32)
        Dim WrkCls As Byte = 0
        Dim WrkOut As UInt32 = 0
        Dim WrkFltPnt3d As Point3d

        'Process
        Dim TmpFil As String = Path.GetTempFileName
        ' The input is opened read-only, and its records are copied unchanged and in their
        ' original field order, so the record layout stays the same for the next filter.
        Using RdrBin As New BinaryReader(File.Open(WrkFil, FileMode.Open, FileAccess.Read))
            Using WtrBin As New BinaryWriter(File.Open(TmpFil, FileMode.Create))
                ' WrkCnt - 1 mixes UInteger and Integer, so it is evaluated as Long; a zero count
                ' gives -1, the loop body never runs, and the output file stays empty.
                For AllCnt As Integer = 0 To CInt(WrkCnt - 1)
                    WrkCls = RdrBin.ReadByte
                    Dim WrkFltX As Double = RdrBin.ReadDouble
                    Dim WrkFltY As Double = RdrBin.ReadDouble
                    Dim WrkFltZ As Double = RdrBin.ReadDouble
                    ' Z is flattened to zero so the polygon test is planar; the original Z is
                    ' still written out.
                    WrkFltPnt3d = New Point3d(WrkFltX, WrkFltY, 0.0)
                    If SupGenMath.PntInPoly(WrkFltPnt3d, BndExt, BndPts, False) Then
                        SupExtBinary.WriteByte(WtrBin, WrkCls, 1)
                        SupExtBinary.WriteDouble(WtrBin, WrkFltX, 1)
                        SupExtBinary.WriteDouble(WtrBin, WrkFltY, 1)
                        SupExtBinary.WriteDouble(WtrBin, WrkFltZ, 1)
                        WrkOut += 1
                    End If
                Next
                WtrBin.Close()
            End Using
            RdrBin.Close()
        End Using
        ' The input is deleted only after both streams are closed, and then the caller's variables
        ' are switched to the new file.
        File.Delete(WrkFil)
        WrkFil = TmpFil
        WrkCnt = WrkOut
    End Sub

    ''' <summary>
    ''' Thins points so that kept points are not closer than DisTol. DisRel index 0 uses a spatial
    ''' grid checked against all kept points, and index 1 compares each point with the last kept
    ''' point only.
    ''' </summary>
    Private Sub FilterDistance(ByRef WrkFil As String, ByRef WrkCnt As UInt32)
        Dim WrkCls As Byte = 0
        Dim WrkOut As UInt32 = 0
        Dim DisCmx, DisCmy, DisCmz As Double
        Dim WrkFltX, WrkFltY, WrkFltZ As Double

        'Logic
        Dim WrkDis As Double = CDbl(Me.DisTol.Value)
        ' The squared tolerance lets the grid test compare squared distances without taking a
        ' square root.
        Dim WrkDsq As Double = WrkDis * WrkDis

        'Process
        Dim TmpFil As String = Path.GetTempFileName
        ' Mode "2D" ignores Z in the grid test; any other mode text measures full 3D distance.
        Dim WrkSht As Boolean = CBool(IIf(Me.DisMod.Text = "2D", True, False))
        If Me.DisRel.SelectedIndex = 0 Then
            Dim GrdExtMin As Double = Double.MaxValue
            Dim GrdDimMin As Double = Double.MaxValue
            Dim GrdExtMax As Double = Double.MinValue
            Dim GrdDimMax As Double = Double.MinValue
            Dim GrdDimWdt As Double
            Dim GrdDimHgt As Double
            Dim GrdSqrWdt As Double
            Dim GrdSqrHgt As Double
            ' This first pass only finds the bounding box of the first two doubles, so that grid
            ' cells can be sized before any point is tested.
            Using RdrBin As New BinaryReader(File.Open(WrkFil, FileMode.Open, FileAccess.Read))
                For AllCnt As Integer = 0 To CInt(WrkCnt - 1)
                    RdrBin.ReadByte()
                    WrkFltY = RdrBin.ReadDouble
                    WrkFltX = RdrBin.ReadDouble
                    RdrBin.ReadDouble()
                    GrdExtMin = Math.Min(GrdExtMin, WrkFltX)
                    GrdDimMin = Math.Min(GrdDimMin, WrkFltY)
                    GrdExtMax = Math.Max(GrdExtMax, WrkFltX)
                    GrdDimMax = Math.Max(GrdDimMax, WrkFltY)
                Next
            End Using
            GrdDimWdt = GrdExtMax - GrdExtMin
            GrdDimHgt = GrdDimMax - GrdDimMin
            ' Cells start at twice the tolerance but are widened so an axis never exceeds 990
            ' cells. For example, a 5000-unit extent with tolerance 1 would give 2500 cells of
            ' width 2, so the width becomes 5000/990 ≈ 5.05. Cells are never narrower than twice
            ' the tolerance.
            GrdSqrWdt = WrkDis * 2.0
            If GrdSqrWdt < GrdDimWdt Then
                If GrdDimWdt / GrdSqrWdt > 990 Then
                    GrdSqrWdt = GrdDimWdt / 990
                End If
            End If
            GrdSqrHgt = WrkDis * 2.0
            If GrdSqrHgt < GrdDimHgt Then
                If GrdDimHgt / GrdSqrHgt > 990 Then
                    GrdSqrHgt = GrdDimHgt / 990
                End If
            End If
            Dim DisUse3d As Boolean = True
            ' Maps a cell key to the list of kept points whose cell is that key.
            Dim DisLstDic As New Dictionary(Of String, List(Of SupGenDouble.DoubleTrio))
            Dim DisCurKey As String
            Using RdrBin As New BinaryReader(File.Open(WrkFil, FileMode.Open, FileAccess.Read))
                Using WtrBin As New BinaryWriter(File.Open(TmpFil, FileMode.Create))
                    For AllCnt As Integer = 0 To CInt(WrkCnt - 1)
                        DisUse3d = True
                        WrkCls = RdrBin.ReadByte
                        WrkFltY = RdrBin.ReadDouble
                        WrkFltX = RdrBin.ReadDouble
                        WrkFltZ = RdrBin.ReadDouble
                        ' CInt rounds to the nearest cell index. Because a cell is at least twice
                        ' the tolerance, any kept point within the tolerance lies in this cell or
                        ' one of its eight neighbours, so only that 3×3 block is searched.
                        Dim X As Integer = CInt((WrkFltX - GrdExtMin) / GrdSqrWdt)
                        Dim Y As Integer = CInt((WrkFltY - GrdDimMin) / GrdSqrHgt)
                        Dim BB As Integer = X - 1
                        Dim BE As Integer = Y - 1
                        Dim EB As Integer = X + 1
                        Dim EE As Integer = Y + 1
                        If DisLstDic.Count > 0 Then
                            For BX As Integer = BB To EB
                                For BY As Integer = BE To EE
                                    ' Keys join two three-digit cell numbers; the 990-cell cap
                                    ' keeps in-range indices within three digits, so different
                                    ' cells get different keys.
                                    DisCurKey = BX.ToString("000") + BY.ToString("000")
                                    If DisLstDic.ContainsKey(DisCurKey) Then
                                        For Each DisCurPnt As SupGenDouble.DoubleTrio In DisLstDic(DisCurKey)
                                            DisCmx = DisCurPnt.Item1 - WrkFltX
                                            DisCmy = DisCurPnt.Item2 - WrkFltY
                                            If WrkSht Then
                                                ' The comparison is strict, so a point exactly at
                                                ' the tolerance from a kept point is not rejected.
                                                If DisCmy * DisCmy + DisCmx * DisCmx < WrkDsq Then
                                                    DisUse3d = False
                                                    Exit For
                                                End If
                                            Else
                                                DisCmz = DisCurPnt.Item3 - WrkFltZ
                                                If DisCmy * DisCmy + DisCmx * DisCmx + DisCmz * DisCmz < WrkDsq Then
                                                    DisUse3d = False
                                                    Exit For
                                                End If
                                            End If
                                        Next
                                    End If
                                    ' The flag carries the rejection out of both enclosing loops
                                    ' once one close point has been found.
                                    If Not DisUse3d Then
                                        Exit For
                                    End If
                                Next
                                If Not DisUse3d Then
                                    Exit For
                                End If
                            Next
                        End If
                        ' Only kept points enter the grid, so later points are tested against
                        ' survivors only, and the result depends on record order.
                        If DisUse3d Then
                            SupExtBinary.WriteByte(WtrBin, WrkCls, 1)
                            SupExtBinary.WriteDouble(WtrBin, WrkFltY, 1)
                            SupExtBinary.WriteDouble(WtrBin, WrkFltX, 1)
                            SupExtBinary.WriteDouble(WtrBin, WrkFltZ, 1)
                            DisCurKey = X.ToString("000") + Y.ToString("000")
                            If Not DisLstDic.ContainsKey(DisCurKey) Then
                                Dim DisCurLst As New List(Of SupGenDouble.DoubleTrio)
                                DisCurLst.Add(New SupGenDouble.DoubleTrio(WrkFltX, WrkFltY, WrkFltZ))
                                DisLstDic.Add(DisCurKey, DisCurLst)
                            Else
                                DisLstDic(DisCurKey).Add(New SupGenDouble.DoubleTrio(WrkFltX, WrkFltY, WrkFltZ))
                            End If
                            WrkOut += 1
                        End If
                    Next
                    WtrBin.Close()
                End Using
                RdrBin.Close()
            End Using
            ' Clears the dictionary, releasing its point lists.
            DisLstDic.Clear()
        ElseIf Me.DisRel.SelectedIndex = 1 Then
            ' The last kept point (none yet: every distance from it is infinite).
            Dim DisOft As Double = Double.MaxValue, DisOfx As Double = Double.MaxValue
            Dim DisBse As Double
            Dim DisDim As Double
            Dim DisHip As Double
            Dim DisVal As Boolean
            Using RdrBin As New BinaryReader(File.Open(WrkFil, FileMode.Open, FileAccess.Read))
                Using WtrBin As New BinaryWriter(File.Open(TmpFil, FileMode.Create))
                    For AllCnt As Integer = 0 To CInt(WrkCnt - 1)
                        WrkCls = RdrBin.ReadByte
                        WrkFltY = RdrBin.ReadDouble
                        WrkFltX = RdrBin.ReadDouble
                        WrkFltZ = RdrBin.ReadDouble
                        DisBse = WrkFltY - DisOft
                        DisDim = WrkFltX - DisOfx
                        DisHip = Math.Sqrt(DisDim * DisDim + DisBse * DisBse)
                        ' This mode measures 2D distance only, and a point exactly at the
                        ' tolerance is kept. The reference moves only when a point is kept; for
                        ' example, with tolerance 1 and points along a line at 0, 0.6 and 1.2, the
                        ' points at 0 and 1.2 are kept.
                        DisVal = CBool(IIf(DisHip >= WrkDis, True, False))
                        If DisVal Then
                            DisOft = WrkFltY : DisOfx = WrkFltX
                            SupExtBinary.WriteByte(WtrBin, WrkCls, 1)
                            SupExtBinary.WriteDouble(WtrBin, WrkFltY, 1)
                            SupExtBinary.WriteDouble(WtrBin, WrkFltX, 1)
                            SupExtBinary.WriteDouble(WtrBin, WrkFltZ, 1)
                            WrkOut += 1
                        End If
                    Next
                    WtrBin.Close()
                End Using
                RdrBin.Close()
            End Using
        End If
        ' If DisRel has neither index, nothing is written, so the result is the empty temp file
        ' with a count of zero.
        File.Delete(WrkFil)
        WrkFil = TmpFil
        WrkCnt = WrkOut
    End Sub

    ''' <summary>
    ''' Keeps records whose third double lies between ElvMin and ElvMax, as judged by
    ''' SupGenDouble.Between; both bounds are read from the controls for every record.
    ''' </summary>
    Private Sub FilterElevations(ByRef WrkFil As String, ByRef WrkCnt As UInt32)
        Dim WrkCls As Byte = 0
        Dim WrkOut As UInt32 = 0
        Dim Wrkfltx, WrkFlty, WrkFltz As Double

        'Process
        Dim TmpFil As String = Path.GetTempFileName
        Using RdrBin As New BinaryReader(File.Open(WrkFil, FileMode.Open, FileAccess.Read))
            Using WtrBin As New BinaryWriter(File.Open(TmpFil, FileMode.Create))
                For AllCnt As Integer = 0 To CInt(WrkCnt - 1)
                    WrkCls = RdrBin.ReadByte
                    WrkFlty = RdrBin.ReadDouble
                    Wrkfltx = RdrBin.ReadDouble
                    WrkFltz = RdrBin.ReadDouble
                    If SupGenDouble.Between(WrkFltz, CDbl(Me.ElvMin.Value), CDbl(Me.ElvMax.Value)) Then
                        SupExtBinary.WriteByte(WtrBin, WrkCls, 1)
                        SupExtBinary.WriteDouble(WtrBin, WrkFlty, 1)
                        SupExtBinary.WriteDouble(WtrBin, Wrkfltx, 1)
                        SupExtBinary.WriteDouble(WtrBin, WrkFltz, 1)
                        WrkOut += 1
                    End If
                Next
                WtrBin.Close()
            End Using
            RdrBin.Close()
        End Using
        File.Delete(WrkFil)
        WrkFil = TmpFil
        WrkCnt = WrkOut
    End Sub

    ''' <summary>
    ''' Rewrites every record, changing only the third double according to FacOpt. Index 0, or any
    ''' index without a case, leaves values unchanged, so the count out always equals the count in.
    ''' </summary>
    Private Sub FilterFactor(ByRef WrkFil As String, ByRef WrkCnt As UInt32)
        Dim WrkCls As Byte = 0
        Dim WrkOut As UInt32 = 0
        Dim WrkfltX, WrkFlty, WrkFltz As Double

        'Process
        Dim TmpFil As String = Path.GetTempFileName
        Using RdrBin As New BinaryReader(File.Open(WrkFil, FileMode.Open, FileAccess.Read))
            Using WtrBin As New BinaryWriter(File.Open(TmpFil, FileMode.Create))
                For AllCnt As Integer = 0 To CInt(WrkCnt - 1)
                    WrkCls = RdrBin.ReadByte
                    WrkFlty = RdrBin.ReadDouble
                    WrkfltX = RdrBin.ReadDouble
                    WrkFltz = RdrBin.ReadDouble
                    Select Case Me.FacOpt.SelectedIndex
                        Case 1 : WrkFltz += CDbl(Me.FacVal.Value)
                        Case 2 : WrkFltz -= CDbl(Me.FacVal.Value)
                        Case 3 : WrkFltz *= CDbl(Me.FacVal.Value)
                        Case 4 : WrkFltz /= CDbl(Me.FacVal.Value)
                        Case 5 : WrkFltz = SupGenDouble.Inverted(WrkFltz)
                    End Select
                    SupExtBinary.WriteByte(WtrBin, WrkCls, 1)
                    SupExtBinary.WriteDouble(WtrBin, WrkFlty, 1)
                    SupExtBinary.WriteDouble(WtrBin, WrkfltX, 1)
                    SupExtBinary.WriteDouble(WtrBin, WrkFltz, 1)
                    WrkOut += 1
                Next
                WtrBin.Close()
            End Using
            RdrBin.Close()
        End Using
        File.Delete(WrkFil)
        WrkFil = TmpFil
        WrkCnt = WrkOut
    End Sub

    ''' <summary>
    ''' Keeps records whose third double lies less than IntTol above a whole multiple of IntVal.
    ''' </summary>
    Private Sub FilterThrowout(ByRef WrkFil As String, ByRef WrkCnt As UInt32)
        Dim WrkCls As Byte = 0
        Dim WrkOut As UInt32 = 0
        Dim WrkfltX, WrkFlty, WrkFltz As Double

        'Process
        Dim TmpFil As String = Path.GetTempFileName
        Using RdrBin As New BinaryReader(File.Open(WrkFil, FileMode.Open, FileAccess.Read))
            Using WtrBin As New BinaryWriter(File.Open(TmpFil, FileMode.Create))
                For AllCnt As Integer = 0 To CInt(WrkCnt - 1)
                    WrkCls = RdrBin.ReadByte
                    WrkFlty = RdrBin.ReadDouble
                    WrkfltX = RdrBin.ReadDouble
                    WrkFltz = RdrBin.ReadDouble
                    ' Int rounds down, so this is the remainder above the multiple just below. For
                    ' example, with IntVal 0.5 and IntTol 0.01, a Z of 12.004 leaves 0.004 and is
                    ' kept, while 11.998 leaves 0.498 and is dropped even though it is close to
                    ' 12.
                    If Math.Abs(WrkFltz - Int(WrkFltz / CDbl(Me.IntVal.Value)) * CDbl(Me.IntVal.Value)) < CDbl(Me.IntTol.Value) Then
                        SupExtBinary.WriteByte(WtrBin, WrkCls, 1)
                        SupExtBinary.WriteDouble(WtrBin, WrkFlty, 1)
                        SupExtBinary.WriteDouble(WtrBin, WrkfltX, 1)
                        SupExtBinary.WriteDouble(WtrBin, WrkFltz, 1)
                        WrkOut += 1
                    End If
                Next
                WtrBin.Close()
            End Using
            RdrBin.Close()
        End Using
        File.Delete(WrkFil)
        WrkFil = TmpFil
        WrkCnt = WrkOut
    End Sub

    '= CONTROL

    Private Sub UpdatePerc(CurPer As Int16)
        ' The bar is touched only when the percentage changes, and messages are pumped only on
        ' multiples of five, which limits UI work during long loops while keeping the form
        ' responsive.
        If Not CurPer = LstPer Then
            SupGenForms.SetValue(Me.CurPro, CurPer)
            LstPer = CurPer
            If CurPer Mod 5 = 0 Then SupGenSystem.DoEvents()
        End If
    End Sub

    '= OUTPUT

    Private Sub TbrCpy_Click(sender As Object, e As EventArgs) Handles TbrCpy.Click
        ' The four toolbar handlers each pass the PrcGrd grid to a SupExtDataGrid helper: copy,
        ' browser, Excel or Word.
        SupExtDataGrid.Copy(Me.PrcGrd)
    End Sub

    Private Sub TbrBro_Click(sender As Object, e As EventArgs) Handles TbrBro.Click
        SupExtDataGrid.SendToBrowser(Me.PrcGrd)
    End Sub

    Private Sub TbrExl_Click(sender As Object, e As EventArgs) Handles TbrExl.Click
        SupExtDataGrid.SendToExcel(Me.PrcGrd, False)
    End Sub

    Private Sub TbrWrd_Click(sender As Object, e As EventArgs) Handles TbrWrd.Click
        SupExtDataGrid.SendToWord(Me.PrcGrd, False)
    End Sub

End Class
