' Imports borehole logs into the active drawing from one of four sources, picked by the selected
' tab page: .hol files, a pair of ASCII header and geology CSV files, an .ags file, or a .gpj/.mdb
' database. Every path ends the same way inside one transaction. It inserts the borehole block
' into model space at the collar point with an attribute dictionary and puts it on the borehole
' layer. It then writes XData, which is the GeoBoreSupport application name followed by key¦value
' strings, and attaches a layer table through GeoBoreSupport.SetBoreData. Layer rows hold a
' thickness, a running depth from 0 and an elevation counted down from the collar. The browse and
' evaluate buttons fill the path boxes and column pickers that the Accept functions read, so they
' must run before Accept.
Imports System.IO
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Public Class GeoBoreImport
    ''' <summary>
    ''' Value name under the C3DTools registry section that remembers the last tab, and also the
    ''' topic key passed to ShowHelp.
    ''' </summary>
    Private ObjKey As String = "GeoBorImp"
    ''' <summary>
    ''' Code-to-strata lookup loaded from a .cst file by GinAccept and kept on the form; Nothing
    ''' means no lookup is available, and descriptions then fall back to NO DESCRIPTION.
    ''' </summary>
    Dim StrTbl As DataTable = Nothing

#Region "Form Controls"
    ''' <summary>
    ''' Dispatches on the selected tab's Name, so these strings must match the tab page names; the
    ''' form closes only when the chosen import returns True, so a rejected input leaves the dialog
    ''' open with its settings intact.
    ''' </summary>
    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click
        Dim ValFlg As Boolean = False
        Select Case TabCon.SelectedTab.Name
            Case Is = "ImpAgs"
                ValFlg = AgsAccept()
            Case Is = "ImpAsc"
                ValFlg = AscAccept()
            Case Is = "ImpGin"
                ValFlg = GinAccept()
            Case Is = "ImpHol"
                ValFlg = HolAccept()
        End Select

        If ValFlg Then Close()
    End Sub

    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Stores the active tab's name so MainForm_Load can reopen the same page next session.
    ''' </summary>
    Private Sub MainForm_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Call SupExtRegistry.RegPutValue("C3DTools", ObjKey, "LstPag", TabCon.SelectedTab.Name)
    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        If SupExtEditor.DarkTheme(SupExtEditor.ActEdt) Then Call SupExtControls.SetDark(Me)
        If Debugger.IsAttached = False Then Me.Text = "C3DTools " & Me.Text
        ' ImpHol is the fallback when nothing has been stored yet; the stored name must still be a
        ' tab page name for the lookup to find it.
        Dim LstFrm As String = SupExtRegistry.RegGetValue("C3DTools", ObjKey, "LstPag", "ImpHol")
        TabCon.SelectedTab = TabCon.TabPages(LstFrm)
    End Sub

    Private Sub MainForm_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' A True result from CoreBlockCheck means the borehole block definition had to be added,
        ' so the user is told the drawing was changed before any import runs.
        If GeoBoreSupport.CoreBlockCheck Then Call SupExtEditor.EchoString(SupExtEditor.ActEdt, "Borehole Block [" & MapDefault.GeoBorBlk & "] Defined ... Drawing Modification Occurred.", True)
    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        Call SupExtEditor.ShowHelp(SupExtEditor.ActEdt, ObjKey)
    End Sub
#End Region

#Region "COREPRO"
    ''' <summary>
    ''' Imports each .hol file listed in the grid: column 0 holds the file name, column 1 its folder
    ''' with a trailing backslash, and column 2 is a status cell. All inserts share one transaction
    ''' committed after the last row. The function returns True whenever the grid had rows, even if
    ''' some files could not be read; those rows keep their old status text and only advance the
    ''' progress bar.
    ''' </summary>
    Private Function HolAccept() As Boolean
        HolAccept = False

        If HolGrd.RowCount > 0 Then
            Call SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Importing: ", HolGrd.RowCount)
            Using tr As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                Dim BlkTblRecMod As BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, OpenMode.ForWrite)
                Dim BoreBlkRec As BlockTableRecord = SupExtDatabase.BlockRecByName(SupExtDatabase.ActDbs, MapDefault.GeoBorBlk, OpenMode.ForWrite)
                For Item As Integer = 0 To (HolGrd.RowCount) - 1
                    Dim TmpTbl As New DataTable
                    ' Case-insensitive so the header keys from CoreProRead are found whatever
                    ' their casing, and so no two keys can differ only by case; TmpTbl receives
                    ' the layer table read from the same file.
                    Dim ColDic As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                    ' The folder already ends in a backslash (see HolAdd_Click), so plain
                    ' concatenation gives a full path, e.g. C:\Logs\ and BH1.hol give
                    ' C:\Logs\BH1.hol.
                    Dim TmpFil As String = HolGrd(1, Item).Value & HolGrd(0, Item).Value
                    If GeoBoreSupport.CoreProRead(TmpFil, ColDic, TmpTbl) Then
                        Dim XdtLst As New List(Of Integer)
                        Dim XdtVal As New List(Of Object)
                        XdtLst.Add(1001)
                        XdtVal.Add(GeoBoreSupport.GeoDatNam)

                        Dim TmpDic As New Dictionary(Of String, String)

                        Dim BorNor As Double, BorEst As Double, BorEle As Double
                        ' Only keys equal to NORTH or EAST after upper-casing are left out of
                        ' XData and attributes; a key such as NORTHING still sets the coordinate
                        ' through StartsWith but is kept as an attribute too, and COLLAR is never
                        ' excluded.
                        Dim XcllLst As New List(Of String)({"NORTH", "EAST"})
                        For Each TmpEnt As KeyValuePair(Of String, String) In ColDic
                            ' Each key starting with the prefix overwrites the value, so with
                            ' several matching keys the last one enumerated wins; a missing key
                            ' leaves the coordinate at 0.
                            If TmpEnt.Key.ToUpper.StartsWith("NORTH") Then BorNor = SupExtStrings.ToDouble(TmpEnt.Value)
                            If TmpEnt.Key.ToUpper.StartsWith("EAST") Then BorEst = SupExtStrings.ToDouble(TmpEnt.Value)
                            If TmpEnt.Key.ToUpper.StartsWith("COLLAR") Then BorEle = SupExtStrings.ToDouble(TmpEnt.Value)
                            If XcllLst.Contains(TmpEnt.Key.ToUpper) = False Then
                                XdtLst.Add(1000)
                                XdtVal.Add(TmpEnt.Key & "¦" & TmpEnt.Value)
                                ' Attribute keys are upper-cased while the XData string keeps the
                                ' original casing; because ColDic is case-insensitive,
                                ' upper-casing cannot produce a duplicate key here.
                                TmpDic.Add(TmpEnt.Key.ToUpper, TmpEnt.Value)
                            End If
                        Next

                        ' X is easting and Y northing, so the block is placed at (East, North,
                        ' Collar).
                        Dim TmpPnt As New Point3d(BorEst, BorNor, BorEle)

                        ' Inserted at the MapDefault borehole scale with rotation 0, using TmpDic
                        ' to fill the block's attributes.
                        Dim BorRef As BlockReference = SupExtBlockRec.AddInsert(BlkTblRecMod, BoreBlkRec, TmpPnt, MapDefault.GeoBorScl, 0, TmpDic)
                        BorRef.LayerId = SupExtDatabase.LayerAdd(SupExtDatabase.ActDbs, MapDefault.GeoBorLay, -1)
                        Call SupExtEntity.XdataSet(BorRef, XdtLst.ToArray, XdtVal.ToArray)
                        Call GeoBoreSupport.SetBoreData(BorRef.ObjectId, TmpTbl)
                        HolGrd(2, Item).Value = "Borehole Imported Successfully"
                    End If
                    Call SupExtEditor.ProgressBump(SupExtEditor.ActEdt)
                Next
                Call tr.Commit()
            End Using

            Call SupExtEditor.ProgressStop(SupExtEditor.ActEdt)
            Call SupExtEditor.ActEdt.UpdateScreen()
            HolAccept = True
        Else
            MsgBox("Nothing To Do!", MsgBoxStyle.Exclamation, Me.Text)
        End If
    End Function

    ''' <summary>
    ''' Adds one grid row per selected file, split into name and folder; the folder gets a trailing
    ''' backslash because HolAccept rebuilds the path by concatenation. Selecting the same file
    ''' twice adds two rows, and both would be imported.
    ''' </summary>
    Private Sub HolAdd_Click(sender As Object, e As EventArgs) Handles HolAdd.Click
        Using FolDlg As New OpenFileDialog()
            FolDlg.Filter = "CorePro Drillhole Files (*.hol)|*.hol"
            FolDlg.Title = "Select Hole Files"
            FolDlg.Multiselect = True
            If FolDlg.ShowDialog() = DialogResult.OK Then
                For Each Item As String In FolDlg.FileNames
                    Dim TmpFil As String = Path.GetFileName(Item)
                    Dim TmpFld As String = Path.GetDirectoryName(Item) & "\"
                    HolGrd.Rows.Add({TmpFil, TmpFld})
                Next
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Clears the file list only; blocks already inserted into the drawing are left alone.
    ''' </summary>
    Private Sub HolNew_Click(sender As Object, e As EventArgs) Handles HolNew.Click
        HolGrd.Rows.Clear()
    End Sub
#End Region

#Region "ASCII"
    ''' <summary>
    ''' Builds one borehole per row of the header CSV, with layers taken from the geology CSV rows
    ''' whose id column matches. Column names come from the pickers filled by AscSe1_Click and
    ''' AscSe2_Click. The id column name chosen for the header file is also used to filter the
    ''' geology file, so both files need a column with that header. An empty header file inserts
    ''' nothing and still returns True, which closes the form.
    ''' </summary>
    Private Function AscAccept() As Boolean
        ' Header columns already used for name, position and collar; every other header column
        ' becomes an extra attribute.
        Dim ImpExl As New List(Of String)
        ImpExl.Add(AscIds.Text)
        ImpExl.Add(AscNor.Text)
        ImpExl.Add(AscEas.Text)
        ImpExl.Add(AscElv.Text)

        Dim HdrTbl As New DataTable
        Call SupExtDataTable.LoadCSV(HdrTbl, AscHdr.Text)
        Dim GeoTbl As New DataTable
        Call SupExtDataTable.LoadCSV(GeoTbl, AscGeo.Text)

        Call SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Importing: ", HdrTbl.Rows.Count)
        Using tr As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
            Dim BlkTblRecMod As BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, OpenMode.ForWrite)
            Dim BoreBlkRec As BlockTableRecord = SupExtDatabase.BlockRecByName(SupExtDatabase.ActDbs, MapDefault.GeoBorBlk, OpenMode.ForWrite)
            For Each HdrRow As DataRow In HdrTbl.Rows
                Dim BorNam As String = HdrRow.Item(AscIds.Text)
                ' Header cells are converted to Double implicitly, unlike layer thicknesses below,
                ' which go through Val.
                Dim BorNor As Double = HdrRow.Item(AscNor.Text)
                Dim BorEst As Double = HdrRow.Item(AscEas.Text)
                Dim BorCol As Double = HdrRow.Item(AscElv.Text)

                Dim TmpDic As New Dictionary(Of String, String)
                TmpDic.Add("NAME", BorNam)
                ' The collar is stored as text with two decimals, e.g. 12.3 becomes 12.30.
                TmpDic.Add("COLLAR", BorCol.ToString("F2"))

                For Col As Integer = 0 To (HdrTbl.Columns.Count) - 1
                    Dim TmpKey As String = HdrTbl.Columns(Col).ColumnName
                    Dim TmpVal As String = HdrRow.Item(TmpKey)
                    If ImpExl.Contains(TmpKey) = False Then
                        TmpDic.Add(TmpKey, TmpVal)
                    End If
                Next

                Dim XdtLst As New List(Of Integer)
                Dim XdtVal As New List(Of Object)
                XdtLst.Add(1001)
                XdtVal.Add(GeoBoreSupport.GeoDatNam)

                ' XData mirrors the attribute dictionary: NAME, COLLAR, then each extra header
                ' column as key¦value.
                For Each TmpEnt As KeyValuePair(Of String, String) In TmpDic
                    XdtLst.Add(1000)
                    XdtVal.Add(TmpEnt.Key & "¦" & TmpEnt.Value)
                Next

                Dim BorTbl As DataTable = GeoBoreSupport.NewBoreEmpty()

                ' Geology columns that map onto fixed layer fields; every other geology column is
                ' carried through as an extra text column.
                Dim ExcLst As New List(Of String)
                ExcLst.Add(AscIds.Text)
                ExcLst.Add(AscCod.Text)
                ExcLst.Add(AscDes.Text)
                ExcLst.Add(AscTh1.Text)
                ExcLst.Add(AscTh2.Text)
                ExcLst.Add(AscStr.Text)
                ExcLst.Add(AscCom.Text)

                ' BorTbl is new for each borehole, so the extra columns are worked out again each
                ' time; StrCol records the ones added so every layer row can copy them. A geology
                ' column whose name matches an existing layer column is not added and not copied.
                Dim StrCol As New List(Of String)
                For Col As Integer = 0 To (GeoTbl.Columns.Count) - 1
                    Dim ColNam As String = GeoTbl.Columns(Col).ColumnName
                    If ExcLst.Contains(ColNam) = False Then
                        If BorTbl.Columns.Contains(ColNam) = False Then
                            BorTbl.Columns.Add(ColNam, GetType(String))
                            StrCol.Add(ColNam)
                        End If
                    End If
                Next

                ' Closing brackets in the column name and single quotes in the id are escaped for
                ' DataTable filter syntax, so an id such as BH'1 still matches.
                Dim TmpSel As DataRow() = GeoTbl.Select("[" & AscIds.Text.Replace("]", "\]") & "] = '" & Convert.ToString(HdrRow.Item(AscIds.Text)).Replace("'", "''") & "'")
                If TmpSel.Length > 0 Then
                    Dim TotDep As Double = 0
                    ' TotDep grows from 0 while PreDep starts at the collar and drops by each
                    ' thickness. For example, collar 50 with thicknesses 1.5 then 2 gives depths
                    ' 1.5 and 3.5 and elevations 48.5 and 46.5.
                    Dim PreDep As Double = BorCol
                    For Each TmpRow As DataRow In TmpSel
                        Dim TmpThk As Double = 0
                        ' With no second column, the first column holds the thickness itself;
                        ' otherwise thickness is first minus second, e.g. base 3.5 and top 1.0
                        ' give 2.5. Val reads only a leading number, so a blank cell counts as 0.
                        If AscTh2.Text = "" Then
                            TmpThk = Val(TmpRow.Item(AscTh1.Text))
                        Else
                            TmpThk = Val(TmpRow.Item(AscTh1.Text)) - Val(TmpRow.Item(AscTh2.Text))
                        End If

                        Dim NewRow As DataRow = BorTbl.NewRow
                        NewRow.Item("Code") = TmpRow.Item(AscCod.Text)
                        ' A blank code is stored as ??? so no layer is left without a code.
                        If NewRow.Item("Code") = "" Then NewRow.Item("Code") = "???"
                        NewRow.Item("Description") = TmpRow.Item(AscDes.Text)
                        NewRow.Item("Thick") = TmpThk
                        NewRow.Item("Depth") = TotDep + TmpThk
                        NewRow.Item("Elevation") = PreDep - TmpThk
                        ' Strata can be left unset through the blank first entry AscSe2_Click adds
                        ' to its picker, in which case the field is written empty.
                        If AscStr.Text.Length > 0 Then
                            NewRow.Item("Strata") = TmpRow.Item(AscStr.Text)
                        Else
                            NewRow.Item("Strata") = ""
                        End If
                        NewRow.Item("Split") = ""
                        ' Unlike Strata, the comment column has no blank option and is always
                        ' read, so a column must be selected.
                        NewRow.Item("Comment") = TmpRow.Item(AscCom.Text)

                        For Each TmpCol As String In StrCol
                            NewRow.Item(TmpCol) = TmpRow.Item(TmpCol)
                        Next
                        BorTbl.Rows.Add(NewRow)

                        TotDep += TmpThk
                        PreDep -= TmpThk
                    Next
                End If

                Dim BorPnt As New Point3d(BorEst, BorNor, BorCol)
                Dim BorRef As BlockReference = SupExtBlockRec.AddInsert(BlkTblRecMod, BoreBlkRec, BorPnt, MapDefault.GeoBorScl, 0, TmpDic)
                BorRef.LayerId = SupExtDatabase.LayerAdd(SupExtDatabase.ActDbs, MapDefault.GeoBorLay, -1)
                Call SupExtEntity.XdataSet(BorRef, XdtLst.ToArray, XdtVal.ToArray)
                Call GeoBoreSupport.SetBoreData(BorRef.ObjectId, BorTbl)

                Call SupExtEditor.ProgressBump(SupExtEditor.ActEdt)
            Next

            ' The whole file goes in as one transaction: if any row throws, the Using block
            ' disposes the transaction uncommitted and none of the inserts remain.
            Call SupExtEditor.ProgressStop(SupExtEditor.ActEdt)
            Call SupExtEditor.ActEdt.UpdateScreen()
            Call tr.Commit()
        End Using

        Return True
    End Function

    ''' <summary>
    ''' Reads only the first line of the chosen file, splits it on commas and offers every name in
    ''' all four pickers. Each name is tested in the order ID, NORTH prefix, EAST prefix, then
    ''' GROUND or COLLAR. A name containing ID is therefore never taken as a coordinate. When
    ''' several names pass the same test the last one wins, and a picker with no match gets the
    ''' first column.
    ''' </summary>
    Private Sub AscSe1_Click(sender As Object, e As EventArgs) Handles AscSe1.Click
        Using FleDlg As New OpenFileDialog()
            FleDlg.Filter = "All Supported Formats|*.csv;*.txt|Comma Separated Values File (*.csv)|*.csv|Ascii Text Files (*.txt)|*.txt"
            FleDlg.Title = "Select Header File"
            If FleDlg.ShowDialog() = DialogResult.OK Then
                AscHdr.Text = FleDlg.FileName
                AscIds.Items.Clear()
                AscNor.Items.Clear()
                AscEas.Items.Clear()
                AscElv.Items.Clear()

                Dim IdsBor As String = ""
                Dim NorBor As String = ""
                Dim EasBor As String = ""
                Dim ElvBor As String = ""

                Using Stm As New StreamReader(AscHdr.Text, System.Text.Encoding.Default)
                    Dim Rec As String = Stm.ReadLine()

                    ' Names are the text between commas, taken as they stand, with any quotes
                    ' included.
                    Dim AryVal As New List(Of String)(Rec.Split(","))
                    For Each Cel As String In AryVal
                        AscIds.Items.Add(Cel)
                        AscNor.Items.Add(Cel)
                        AscEas.Items.Add(Cel)
                        AscElv.Items.Add(Cel)

                        ' Contains matches ID anywhere in the name, e.g. HOLEID or WIDTH.
                        If Cel.ToUpper.Contains("ID") Then
                            IdsBor = Cel
                        ElseIf Cel.ToUpper.StartsWith("NORTH") Then
                            NorBor = Cel
                        ElseIf Cel.ToUpper.StartsWith("EAST") Then
                            EasBor = Cel
                        ElseIf Cel.ToUpper.Contains("GROUND") Or Cel.ToUpper.Contains("COLLAR") Then
                            ElvBor = Cel

                        End If
                    Next
                    Stm.Close()
                End Using

                ' Splitting any line yields at least one entry, so Items(0) exists; IIf evaluates
                ' both branches, so it is read even when a match was found.
                AscIds.Text = IIf(IdsBor.Length > 0, IdsBor, AscIds.Items(0))
                AscNor.Text = IIf(NorBor.Length > 0, NorBor, AscNor.Items(0))
                AscEas.Text = IIf(EasBor.Length > 0, EasBor, AscEas.Items(0))
                AscElv.Text = IIf(ElvBor.Length > 0, ElvBor, AscElv.Items(0))
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Same header scan for the geology file. Exact names map as LEGCODE to code, GEOLOGYCODE to
    ''' description, DEPTHBASE to the first thickness column and DEPTHTOP to the second. Any name
    ''' starting with DESC maps to comment. With both depth columns found, AscAccept computes the
    ''' thickness as base minus top.
    ''' </summary>
    Private Sub AscSe2_Click(sender As Object, e As EventArgs) Handles AscSe2.Click
        Using FleDlg As New OpenFileDialog()
            FleDlg.Filter = "All Supported Formats|*.csv;*.txt|Comma Separated Values File (*.csv)|*.csv|Ascii Text Files (*.txt)|*.txt"
            FleDlg.Title = "Select Header File"
            If FleDlg.ShowDialog() = DialogResult.OK Then
                AscGeo.Text = FleDlg.FileName
                AscCod.Items.Clear()
                AscDes.Items.Clear()
                AscTh1.Items.Clear()
                AscTh2.Items.Clear()
                AscStr.Items.Clear()
                ' The blank first entry lets strata stay unset; StrCol is never assigned in the
                ' loop, so the strata picker always starts on this blank entry.
                AscStr.Items.Add("")
                AscCom.Items.Clear()

                Dim CodCol As String = ""
                Dim DesCol As String = ""
                Dim TthCol As String = ""
                Dim TbaCol As String = ""
                Dim StrCol As String = ""
                Dim ComCol As String = ""

                Using Stm As New StreamReader(AscGeo.Text, System.Text.Encoding.Default)
                    Dim Rec As String = Stm.ReadLine()

                    Dim AryVal As New List(Of String)(Rec.Split(","))
                    For Each Cel As String In AryVal
                        AscCod.Items.Add(Cel)
                        AscDes.Items.Add(Cel)
                        AscTh1.Items.Add(Cel)
                        AscTh2.Items.Add(Cel)
                        AscStr.Items.Add(Cel)
                        AscCom.Items.Add(Cel)

                        If Cel.ToUpper = "LEGCODE" Then
                            CodCol = Cel
                        ElseIf Cel.ToUpper = "GEOLOGYCODE" Then
                            DesCol = Cel
                        ElseIf Cel.ToUpper = "DEPTHBASE" Then
                            TthCol = Cel
                        ElseIf Cel.ToUpper = "DEPTHTOP" Then
                            TbaCol = Cel
                        ElseIf Cel.ToUpper.StartsWith("DESC") Then
                            ComCol = Cel

                        End If
                    Next
                    Stm.Close()
                End Using

                AscCod.Text = IIf(CodCol.Length > 0, CodCol, AscCod.Items(0))
                AscDes.Text = IIf(DesCol.Length > 0, DesCol, AscDes.Items(0))
                AscTh1.Text = IIf(TthCol.Length > 0, TthCol, AscTh1.Items(0))
                ' With no DEPTHTOP column, the second thickness picker falls back to the first
                ' column in the file, and AscAccept then subtracts that column's value.
                AscTh2.Text = IIf(TbaCol.Length > 0, TbaCol, AscTh2.Items(0))
                AscStr.Text = IIf(StrCol.Length > 0, StrCol, AscStr.Items(0))
                AscCom.Text = IIf(ComCol.Length > 0, ComCol, AscCom.Items(0))
            End If
        End Using

    End Sub
#End Region

#Region "AGS"
    ''' <summary>
    ''' Parses an .ags text file in three passes: joining wrapped lines, merging &lt;CONT&gt; rows
    ''' and dropping &lt;UNITS&gt; rows, then sorting rows into ABBR, HOLE and GEOL tables by group
    ''' heading. A second stage inserts one block per HOLE row, with layers from that hole's GEOL
    ''' rows. Only a blank file name is rejected up front; otherwise it returns True after the
    ''' commit.
    ''' </summary>
    Private Function AgsAccept() As Boolean
        AgsAccept = False

        If AgsDbs.Text.Length > 0 Then
            Dim PreLin As String = ""
            Dim RawLst As New List(Of String)
            Using LasStm As New StreamReader(AgsDbs.Text, System.Text.Encoding.Default)
                ' A non-empty line is appended to the last kept record when the line before it
                ' ended with a comma, e.g. "A","B", followed by "C" becomes one record. Empty
                ' lines are dropped and do not reset PreLin.
                Do While LasStm.Peek() >= 0
                    Dim InpLin As String = LasStm.ReadLine()
                    If InpLin.Length > 0 Then
                        If PreLin.EndsWith(",") Then
                            RawLst(RawLst.Count - 1) &= InpLin
                        Else
                            RawLst.Add(InpLin)
                        End If
                        PreLin = InpLin
                    End If
                Loop

                LasStm.Close()
            End Using

            Dim ParLst As New List(Of String)
            For Each TmpLin As String In RawLst
                ' Turns each "," separator into ¦ and then removes every remaining quote, so
                ' "HOLE_ID","HOLE_NATE" becomes HOLE_ID¦HOLE_NATE. A one-field line gets no ¦,
                ' which later marks it as a group heading.
                TmpLin = TmpLin.Replace(""",""", "¦")
                TmpLin = TmpLin.Replace("""", "")

                If TmpLin.StartsWith("<UNITS>") Then Continue For
                ' A <CONT> row extends the previous row: field 0 is the marker and is skipped, and
                ' each later field is appended at the same position, e.g. BH1¦Soft cla plus
                ' <CONT>¦y gives BH1¦Soft clay.
                If TmpLin.StartsWith("<CONT>") Then
                    PreLin = ParLst(ParLst.Count - 1)
                    Dim AryTmp As New List(Of String)(PreLin.Split("¦"))
                    Dim AryCur As New List(Of String)(TmpLin.Split("¦"))
                    For Ind As Integer = 1 To (AryCur.Count - 1)
                        AryTmp(Ind) = AryTmp(Ind) & AryCur(Ind)
                    Next
                    PreLin = Join(AryTmp.ToArray, "¦")
                    ParLst(ParLst.Count - 1) = PreLin
                Else
                    ParLst.Add(TmpLin)
                End If
            Next

            RawLst.Clear()
            RawLst.AddRange(ParLst.ToArray)

            Dim ColHdr As String = ""
            Dim AbrTbl As New DataTable
            Dim HolTbl As New DataTable
            Dim GeoTbl As New DataTable
            ' A row with no ¦ sets the current group, with stars stripped so **HOLE becomes HOLE.
            ' Rows of groups other than ABBR, HOLE and GEOL are read past and ignored.
            For Row As Integer = 0 To (RawLst.Count - 1)
                Dim RawRow As String = RawLst(Row)
                If RawRow.Contains("¦") = False Then
                    ColHdr = RawRow.Replace("*", "")
                    Continue For
                End If
                Dim RawArr As New List(Of String)(RawRow.Split("¦"))
                Select Case ColHdr.ToUpper
                    Case Is = "ABBR"
                        ' An empty column set means this is the group's header row. Stars and
                        ' question marks are stripped from the names, and columns added without a
                        ' type hold strings. Later rows fill cells by position.
                        If AbrTbl.Columns.Count = 0 Then
                            For Each RawCol As String In RawArr
                                RawCol = RawCol.Replace("*", "").Replace("?", "")
                                AbrTbl.Columns.Add(RawCol)
                            Next
                        Else
                            Dim NewRow As DataRow = AbrTbl.Rows.Add()
                            For Cel As Integer = 0 To (RawArr.Count - 1)
                                NewRow(Cel) = RawArr(Cel)
                            Next
                        End If
                    Case Is = "HOLE"
                        If HolTbl.Columns.Count = 0 Then
                            For Each RawCol As String In RawArr
                                RawCol = RawCol.Replace("*", "").Replace("?", "")
                                HolTbl.Columns.Add(RawCol)
                            Next
                        Else
                            Dim NewRow As DataRow = HolTbl.Rows.Add()
                            For Cel As Integer = 0 To (RawArr.Count - 1)
                                NewRow(Cel) = RawArr(Cel)
                            Next
                        End If
                    Case Is = "GEOL"
                        If GeoTbl.Columns.Count = 0 Then
                            For Each RawCol As String In RawArr
                                RawCol = RawCol.Replace("*", "").Replace("?", "")
                                GeoTbl.Columns.Add(RawCol)
                            Next
                        Else
                            Dim NewRow As DataRow = GeoTbl.Rows.Add()
                            For Cel As Integer = 0 To (RawArr.Count - 1)
                                NewRow(Cel) = RawArr(Cel)
                            Next
                        End If
                End Select
            Next

            Using tr As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                Dim BlkTblRecMod As BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, OpenMode.ForWrite)
                Dim BoreBlkRec As BlockTableRecord = SupExtDatabase.BlockRecByName(SupExtDatabase.ActDbs, MapDefault.GeoBorBlk, OpenMode.ForWrite)
                For Row As Integer = 0 To (HolTbl.Rows.Count) - 1
                    Dim BorNam As String = HolTbl.Rows(Row).Item("HOLE_ID")
                    ' X is taken from HOLE_NATE and Y from HOLE_NATN; Val gives 0 for blank text,
                    ' which the checks below report.
                    Dim BorNor As Double = Val(HolTbl.Rows(Row).Item("HOLE_NATE"))
                    Dim BorEst As Double = Val(HolTbl.Rows(Row).Item("HOLE_NATN"))
                    Dim BorCol As Double = Val(HolTbl.Rows(Row).Item("HOLE_GL"))
                    Dim TmpPnt As New Point3d(BorNor, BorEst, BorCol)
                    ' A zero X, Y or ground level only prints a warning; the block is still
                    ' inserted at that point.
                    If TmpPnt.X = 0 Or TmpPnt.Y = 0 Then Call SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Borehole [" & BorNam & "] Coordinates Absent !!!", True)
                    If TmpPnt.Z = 0 Then Call SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Borehole [" & BorNam & "] Elevation Absent !!!", True)

                    Dim BorTbl As DataTable = GeoBoreSupport.NewBoreEmpty()

                    ' HolTbl and GeoTbl are both read through HOLE_ID; quotes in the name are
                    ' doubled for the filter.
                    Dim TmpSel As DataRow() = GeoTbl.Select("HOLE_ID = '" & BorNam.Replace("'", "''") & "'")
                    If TmpSel.Length > 0 Then
                        Dim TotDep As Double = 0
                        Dim PreDep As Double = TmpPnt.Z
                        For Each TmpRow As DataRow In TmpSel
                            Dim TthCol As Double = TmpRow.Item("GEOL_TOP")
                            Dim TbaCol As Double = TmpRow.Item("GEOL_BASE")
                            ' Math.Abs makes the order of top and base irrelevant, e.g. top 1.2
                            ' and base 3.0 give 1.8; depth and elevation then come from the
                            ' running sums, not from GEOL_TOP.
                            Dim TmpThk As Double = Math.Abs(TthCol - TbaCol)

                            Dim NewRow As DataRow = BorTbl.NewRow
                            NewRow.Item("Code") = TmpRow.Item("GEOL_LEG")

                            ' The ABBR description replaces GEOL_GEOL only when exactly one ABBR
                            ' row has the same code; without an ABBR_CODE column the empty array
                            ' falls through to GEOL_GEOL.
                            Dim AbrRows As DataRow() = If(AbrTbl.Columns.Contains("ABBR_CODE"), AbrTbl.Select("ABBR_CODE = '" & Convert.ToString(TmpRow.Item("GEOL_LEG")).Replace("'", "''") & "'"), New DataRow() {})
                            If AbrRows.Length = 1 Then
                                NewRow.Item("Description") = AbrRows(0)("ABBR_DESC")
                            Else
                                NewRow.Item("Description") = TmpRow.Item("GEOL_GEOL")
                            End If

                            NewRow.Item("Comment") = TmpRow.Item("GEOL_DESC")
                            NewRow.Item("Thick") = TmpThk
                            NewRow.Item("Depth") = TotDep + TmpThk
                            NewRow.Item("Elevation") = PreDep - TmpThk
                            NewRow.Item("Strata") = ""
                            NewRow.Item("Split") = ""
                            BorTbl.Rows.Add(NewRow)

                            TotDep += TmpThk
                            PreDep -= TmpThk
                        Next
                    End If

                    Dim XdtLst As New List(Of Integer)
                    Dim XdtVal As New List(Of Object)
                    XdtLst.Add(1001)
                    XdtVal.Add(GeoBoreSupport.GeoDatNam)
                    XdtLst.Add(1000)
                    ' NAME is written first; HOLE_ID is also written below as its own entry,
                    ' because only the position and ground-level columns are excluded.
                    XdtVal.Add("NAME¦" & BorNam)

                    Dim HolDic As New Dictionary(Of String, String)
                    HolDic.Add("NAME", BorNam)
                    HolDic.Add("COLLAR", TmpPnt.Z.ToString("F2"))

                    Dim AgsCol As New List(Of String)({"HOLE_NATE", "HOLE_NATN", "HOLE_GL"})
                    For Each TmpCol As DataColumn In HolTbl.Columns
                        Dim TmpNam As String = TmpCol.ColumnName.ToUpper
                        Dim TmpVal As String = HolTbl.Rows(Row).Item(TmpCol.ColumnName)
                        ' Caps the XData text: a 10-character name with a 300-character value
                        ' keeps 240 characters of the value, 251 with the ¦. The attribute
                        ' dictionary still receives the full value.
                        If TmpNam.Length + TmpVal.Length > 250 Then
                            TmpVal = TmpVal.Substring(0, 250 - TmpNam.Length)
                        End If
                        If AgsCol.Contains(TmpNam) = False Then
                            XdtLst.Add(1000)
                            XdtVal.Add(TmpNam & "¦" & TmpVal)
                            HolDic.Add(TmpCol.ColumnName.ToUpper, HolTbl.Rows(Row).Item(TmpCol.ColumnName))
                        End If
                    Next

                    Dim BorRef As BlockReference = SupExtBlockRec.AddInsert(BlkTblRecMod, BoreBlkRec, TmpPnt, MapDefault.GeoBorScl, 0, HolDic)
                    BorRef.LayerId = SupExtDatabase.LayerAdd(SupExtDatabase.ActDbs, MapDefault.GeoBorLay, -1)
                    Call SupExtEntity.XdataSet(BorRef, XdtLst.ToArray, XdtVal.ToArray)
                    Call GeoBoreSupport.SetBoreData(BorRef.ObjectId, BorTbl)
                Next
                Call tr.Commit()
            End Using

            ' This path uses no progress bar; the screen is refreshed once after the commit.
            Call SupExtEditor.ActEdt.UpdateScreen()

            AgsAccept = True
        Else
            MsgBox("File Name is Blank", MsgBoxStyle.Exclamation, Me.Text)
        End If

    End Function

    Private Sub AgsSel_Click(sender As Object, e As EventArgs) Handles AgsSel.Click
        Using FleDlg As New OpenFileDialog()
            FleDlg.Filter = "AGS Geology Projects|*.ags"
            FleDlg.Title = "Select Project"
            If FleDlg.ShowDialog() = DialogResult.OK Then
                AgsDbs.Text = FleDlg.FileName
            End If
        End Using
    End Sub
#End Region

#Region "gINT"
    ''' <summary>
    ''' Imports from a .gpj/.mdb database, with one block per row of the chosen point table and
    ''' layers from sample-table rows whose name field equals the point name. Both tables are read
    ''' in full through AppSupport before the transaction opens. It returns False and keeps the form
    ''' open when the file name is blank, the table names are unset, or the point table is empty. A
    ''' missing database file also returns False, with no message.
    ''' </summary>
    Private Function GinAccept() As Boolean
        GinAccept = False

        If GinDbs.Text.Length > 0 Then
            If File.Exists(GinDbs.Text) Then
                If GinPts.Text.Length > 0 AndAlso GinSmp.Text.Length > 0 Then
                    ' The .cst table is optional; when loaded, it supplies descriptions only when
                    ' no description column is chosen.
                    If File.Exists(GinCst.Text) Then
                        StrTbl = GeoBoreSupport.StrataTableGet(GinCst.Text)
                    End If

                    ' The wait cursor and DoEvents let the cursor change show before the table
                    ' reads block the UI thread.
                    Me.Cursor = Cursors.WaitCursor
                    Call SupGenSystem.DoEvents()

                    Call SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Reading Point Table ...", False)
                    Dim PnyTbl As DataTable = AppSupport.DbGetDataTable(GinDbs.Text, GinPts.Text)
                    Call SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Reading Point Table ... Done.", True)

                    Call SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Reading Sample Table ...", False)
                    Dim SamTbl As DataTable = AppSupport.DbGetDataTable(GinDbs.Text, GinSmp.Text)
                    Call SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Reading Sample Table ... Done.", True)

                    Me.Cursor = Cursors.Default
                    Call SupGenSystem.DoEvents()

                    If PnyTbl.Rows.Count > 0 Then
                        Using tr As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                            Dim BlkTblRecMod As BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, OpenMode.ForWrite)
                            Dim BoreBlkRec As BlockTableRecord = SupExtDatabase.BlockRecByName(SupExtDatabase.ActDbs, MapDefault.GeoBorBlk, OpenMode.ForWrite)

                            Call SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Importing: ", PnyTbl.Rows.Count)
                            For Row As Integer = 0 To (PnyTbl.Rows.Count) - 1
                                ' The same name field (GinNam) reads the point table and filters
                                ' the sample table, so both tables must have that field.
                                Dim BorNam As String = PnyTbl.Rows(Row).Item(GinNam.Text)
                                Dim BorNor As Double, BorEst As Double, BorEle As Double
                                Dim BorLen As Double = 0

                                Dim HolDic As New Dictionary(Of String, String)
                                HolDic.Add("NAME", BorNam)
                                ' BorEle is still 0 here; the entry reserves the COLLAR key and is
                                ' overwritten after the column loop, once the elevation is known.
                                HolDic.Add("COLLAR", BorEle.ToString("F2"))

                                ' Each column is either one of the four chosen numeric fields or
                                ' copied as a text attribute, with DBNull stored as empty. The
                                ' name field is not in that chain, so it appears again under its
                                ' own field name.
                                For Col As Integer = 0 To (PnyTbl.Columns.Count) - 1
                                    Dim ColNam As String = PnyTbl.Columns(Col).ColumnName
                                    If ColNam = GinNor.Text Then
                                        BorNor = PnyTbl.Rows(Row).Item(Col)
                                    ElseIf ColNam = GinEas.Text Then
                                        BorEst = PnyTbl.Rows(Row).Item(Col)
                                    ElseIf ColNam = GinElv.Text Then
                                        BorEle = PnyTbl.Rows(Row).Item(Col)
                                    ElseIf ColNam = GinTot.Text Then
                                        BorLen = PnyTbl.Rows(Row).Item(Col)
                                    Else
                                        Dim TmpVal As String = ""
                                        If Not IsDBNull(PnyTbl.Rows(Row).Item(Col)) Then
                                            TmpVal = PnyTbl.Rows(Row).Item(Col).ToString
                                        End If
                                        HolDic.Add(PnyTbl.Columns(Col).ColumnName, TmpVal)
                                    End If
                                Next
                                HolDic("COLLAR") = BorEle.ToString("F2")

                                Dim BorTbl As DataTable = GeoBoreSupport.NewBoreEmpty()
                                Dim TmpFlt As String = GinNam.Text & " = '" & BorNam.Replace("'", "''") & "'"
                                Dim TmpSrt As String = GinDep.Text & " ASC"
                                ' Sorting by the top-depth field in ascending order keeps layers
                                ' in downhole order whatever the table order.
                                Dim TmpSel As DataRow() = SamTbl.Select(TmpFlt, TmpSrt)
                                If TmpSel.Length > 0 Then
                                    Dim TotDep As Double = 0
                                    Dim PreDep As Double = 0
                                    Dim PreEle As Double = BorEle
                                    For Each TmpRow As DataRow In TmpSel
                                        ' IIf evaluates both arguments, so the field must exist
                                        ' even for null cells; a null top or bottom leaves the
                                        ' string empty and the sample is skipped.
                                        Dim InpFrm As String = IIf(IsDBNull(TmpRow.Item(GinDep.Text)) = False, TmpRow.Item(GinDep.Text), "")
                                        Dim InpTil As String = IIf(IsDBNull(TmpRow.Item(GinBot.Text)) = False, TmpRow.Item(GinBot.Text), "")
                                        Dim TmpThk As Double = 0
                                        If InpFrm.Length > 0 AndAlso InpTil.Length > 0 Then
                                            ' The strings convert to Double implicitly, e.g. 1.5
                                            ' to 4.0 gives 2.5. Depth and elevation use the
                                            ' running sums, so gaps are closed up: samples 0–2 and
                                            ' 3–5 under collar 100 give depths 2 and 4 and
                                            ' elevations 98 and 96.
                                            TmpThk = InpTil - InpFrm
                                            Dim InpCod As String = Convert.ToString(TmpRow.Item(GinCod.Text))
                                            If InpCod.Length = 0 Then InpCod = "???"
                                            Dim InpDes As String = ""
                                            ' A chosen description column wins; otherwise the .cst
                                            ' lookup needs exactly one Code match, and anything
                                            ' else gives NO DESCRIPTION.
                                            If GinDes.Text.Length > 0 Then
                                                InpDes = Convert.ToString(TmpRow.Item(GinDes.Text))
                                            Else
                                                If StrTbl IsNot Nothing Then
                                                    Dim Fnd As DataRow() = StrTbl.Select("Code = '" & InpCod.Replace("'", "''") & "'")
                                                    If Fnd.Length = 1 Then InpDes = Fnd(0)("Strata")
                                                End If
                                            End If
                                            If InpDes.Length = 0 Then InpDes = "NO DESCRIPTION"
                                            Dim InpStr As String = ""
                                            If GinStr.Text.Length > 0 Then InpStr = Convert.ToString(TmpRow.Item(GinStr.Text))
                                            Dim InpCom As String = ""
                                            If GinCom.Text.Length > 0 Then InpCom = Convert.ToString(TmpRow.Item(GinCom.Text))

                                            Dim NewRow As DataRow = BorTbl.NewRow
                                            NewRow.Item("Code") = InpCod
                                            NewRow.Item("Description") = InpDes
                                            NewRow.Item("Thick") = TmpThk
                                            NewRow.Item("Depth") = TotDep + TmpThk
                                            NewRow.Item("Elevation") = PreEle - TmpThk
                                            NewRow.Item("Strata") = InpStr
                                            NewRow.Item("Split") = ""
                                            NewRow.Item("Comment") = InpCom
                                            BorTbl.Rows.Add(NewRow)

                                            TotDep += TmpThk
                                            PreEle -= TmpThk
                                        End If
                                    Next
                                End If

                                ' XData holds every HolDic entry, including NAME and the updated
                                ' COLLAR.
                                Dim XdtLst As New List(Of Integer)
                                Dim XdtVal As New List(Of Object)
                                XdtLst.Add(1001)
                                XdtVal.Add(GeoBoreSupport.GeoDatNam)
                                For Each TmpEnt As KeyValuePair(Of String, String) In HolDic
                                    XdtLst.Add(1000)
                                    XdtVal.Add(TmpEnt.Key & "¦" & TmpEnt.Value)
                                Next

                                Dim BorPnt As New Point3d(BorEst, BorNor, BorEle)
                                Dim BorRef As BlockReference = SupExtBlockRec.AddInsert(BlkTblRecMod, BoreBlkRec, BorPnt, MapDefault.GeoBorScl, 0, HolDic)
                                BorRef.LayerId = SupExtDatabase.LayerAdd(SupExtDatabase.ActDbs, MapDefault.GeoBorLay, -1)
                                Call SupExtEntity.XdataSet(BorRef, XdtLst.ToArray, XdtVal.ToArray)
                                Call GeoBoreSupport.SetBoreData(BorRef.ObjectId, BorTbl)

                                Call SupExtEditor.ProgressBump(SupExtEditor.ActEdt)
                            Next

                            Call tr.Commit()
                        End Using

                        Call SupExtEditor.ProgressStop(SupExtEditor.ActEdt)
                        Call SupExtEditor.ActEdt.UpdateScreen()
                        ' Every point row produces one insert, so the row count is the number of
                        ' blocks added.
                        Call SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Total of (" & PnyTbl.Rows.Count.ToString & ") Boreholes Imported.", True)

                        GinAccept = True
                    End If
                Else
                    MsgBox("Field Names Not Designated ... Evaluation Needed?", MsgBoxStyle.Exclamation, Me.Text)
                End If
            End If
        Else
            MsgBox("No File Selected", MsgBoxStyle.Exclamation, Me.Text)
        End If

    End Function

    ''' <summary>
    ''' The chosen .cst path is only read when GinAccept runs.
    ''' </summary>
    Private Sub GinCss_Click(sender As Object, e As EventArgs) Handles GinCss.Click
        Using FleDlg As New OpenFileDialog()
            FleDlg.Filter = "Code Strata Tables|*.cst"
            FleDlg.Title = "Select Table"
            If FleDlg.ShowDialog() = DialogResult.OK Then
                GinCst.Text = FleDlg.FileName
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Lists the database's tables into both table pickers and preselects POINT for points, and
    ''' LITHOLOGY ahead of SAMPLE for layers. Picking a table then fills the field pickers through
    ''' the SelectedIndexChanged handlers below.
    ''' </summary>
    Private Sub GinEvl_Click(sender As Object, e As EventArgs) Handles GinEvl.Click
        If GinDbs.Text.Length > 0 Then
            If File.Exists(GinDbs.Text) Then
                Me.Cursor = Cursors.WaitCursor
                Call SupGenSystem.DoEvents()

                Dim TblLst As List(Of String) = AppSupport.DbGetTableList(GinDbs.Text)
                GinPts.Items.Clear()
                GinPts.Items.AddRange(TblLst.ToArray)
                If SupGenForms.Includes(GinPts, "POINT") Then GinPts.Text = "POINT"
                GinSmp.Items.Clear()
                GinSmp.Items.AddRange(TblLst.ToArray)
                If SupGenForms.Includes(GinSmp, "LITHOLOGY") Then
                    GinSmp.Text = "LITHOLOGY"
                Else
                    If SupGenForms.Includes(GinSmp, "SAMPLE") Then GinSmp.Text = "SAMPLE"
                End If

                Me.Cursor = Cursors.Default
                Call SupGenSystem.DoEvents()
            Else
                MsgBox("Specified File Not Found", MsgBoxStyle.Exclamation, Me.Text)
            End If
        Else
            MsgBox("No File Selected", MsgBoxStyle.Exclamation, Me.Text)
        End If
    End Sub

    ''' <summary>
    ''' Loads the point table's field names into the five point pickers and then tries default field
    ''' names; any exception while setting them is swallowed, so the pickers keep whatever they
    ''' hold.
    ''' </summary>
    Private Sub GinPts_SelectedIndexChanged(sender As Object, e As EventArgs) Handles GinPts.SelectedIndexChanged
        Me.Cursor = Cursors.WaitCursor
        Call SupGenSystem.DoEvents()

        Dim FldLst As List(Of String) = AppSupport.DbGetFieldList(GinDbs.Text, GinPts.Text)
        GinNam.Items.Clear()
        GinNor.Items.Clear()
        GinEas.Items.Clear()
        GinElv.Items.Clear()
        GinTot.Items.Clear()
        GinNam.Items.AddRange(FldLst.ToArray)
        GinNor.Items.AddRange(FldLst.ToArray)
        GinEas.Items.AddRange(FldLst.ToArray)
        GinElv.Items.AddRange(FldLst.ToArray)
        GinTot.Items.AddRange(FldLst.ToArray)

        Try
            GinNam.Text = "PointID"
            GinNor.Text = "North"
            GinEas.Text = "East"
            GinElv.Text = "Elevation"
            GinTot.Text = "HoleDepth"
        Catch ex As Exception

        End Try

        Me.Cursor = Cursors.Default
        Call SupGenSystem.DoEvents()
    End Sub

    Private Sub GinSel_Click(sender As Object, e As EventArgs) Handles GinSel.Click
        Using FleDlg As New OpenFileDialog()
            FleDlg.Filter = "gINT Databases|*.gpj;*.mdb"
            FleDlg.Title = "Select Database"
            If FleDlg.ShowDialog() = DialogResult.OK Then
                GinDbs.Text = FleDlg.FileName
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Same for the sample table's fields. Description and strata get no default here, and
    ''' GinAccept reads them only when their text is not empty.
    ''' </summary>
    Private Sub GinSmp_SelectedIndexChanged(sender As Object, e As EventArgs) Handles GinSmp.SelectedIndexChanged
        Me.Cursor = Cursors.WaitCursor
        Call SupGenSystem.DoEvents()

        Dim FldLst As List(Of String) = AppSupport.DbGetFieldList(GinDbs.Text, GinSmp.Text)
        GinCod.Items.Clear()
        GinDes.Items.Clear()
        GinDep.Items.Clear()
        GinBot.Items.Clear()
        GinStr.Items.Clear()
        GinCom.Items.Clear()
        GinCod.Items.AddRange(FldLst.ToArray)
        GinDes.Items.AddRange(FldLst.ToArray)
        GinDep.Items.AddRange(FldLst.ToArray)
        GinBot.Items.AddRange(FldLst.ToArray)
        GinStr.Items.AddRange(FldLst.ToArray)
        GinCom.Items.AddRange(FldLst.ToArray)

        Try
            GinCod.Text = "USCS"
            GinDep.Text = "Depth"
            GinBot.Text = "Bottom"
            GinCom.Text = "Description"
        Catch ex As Exception

        End Try

        Me.Cursor = Cursors.Default
        Call SupGenSystem.DoEvents()
    End Sub
#End Region
End Class
