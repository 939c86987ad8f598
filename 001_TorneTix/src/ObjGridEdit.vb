' A form for viewing and editing one named data table's records for a set of drawing objects in a
' grid. On load, the table names are listed. Picking objects, or switching tables, rebinds the
' grid through FillDataGrid. Manual edits and batch actions from CmdBeg raise the cell events that
' mark changed cells red and flag their rows. Accept then writes only those marked cells back
' through EntityData inside one transaction, and the remaining buttons hand the grid to
' SupExtDataGrid for copying or export.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput

Public Class ObjGridEdit
    ''' <summary>
    ''' Holds the current selection and is replaced, not merged, by each new pick. FillDataGrid does
    ''' nothing while it is empty, so switching tables before picking leaves the grid blank.
    ''' </summary>
    Private OidLst As New List(Of ObjectId)
    ''' <summary>
    ''' The key passed to ShowHelp for this form.
    ''' </summary>
    Private ObjKey As String = "ObjDatGrd"

    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click
        'writes changes made to data back to the drawing
        If TblNam.Text.IsValid Then
            Using DwgTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                For RowIdx = 0 To WrkGrd.RowCount - 1
                    ' Column 0 is the hidden object-id column; a "*" in its Tag marks a row where
                    ' at least one cell was changed (by hand or by an action), so unmarked rows are
                    ' never written back.
                    If WrkGrd(0, RowIdx).Tag = "*" Then
                        Dim EntId = CType(WrkGrd(0, RowIdx).Value, ObjectId)
                        ' The stored record is read fresh for each flagged row, patched with the
                        ' red cells, then written back whole by SetData below.
                        Dim EntRec = EntityData.GetData(EntId, TblNam.Text)
                        For ColIdx = 1 To WrkGrd.ColumnCount - 1
                            ' The red foreground set in CellEndEdit is the only change marker, so
                            ' only changed cells are copied into the record; other fields keep
                            ' their stored values.
                            If WrkGrd(ColIdx, RowIdx).Style.ForeColor = Color.Red Then
                                Dim RecKey As String = WrkGrd.Columns(ColIdx).Name
                                Dim RecVal As String = WrkGrd.Rows(RowIdx).Cells(ColIdx).Value
                                EntRec(RecKey) = RecVal
                            End If
                        Next
                        EntityData.SetData(EntId, TblNam.Text, EntRec)
                    End If
                Next
                ' A single commit covers every row, so all record writes are kept together.
                DwgTrn.Commit()
            End Using
        End If
        ' Close runs on both paths, so Accept always dismisses the form.
        Close()
    End Sub

    Private Sub ActLst_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ActLst.SelectedIndexChanged
        ' Actions are matched by suffix, so every "... Value" entry shares one layout, with Round
        ' defaulting to 8 digits. Case actions match no branch and fall to Else, which disables
        ' both inputs.
        If ActLst.Text.EndsWith("Value") Then
            LabOne.Enabled = True : ValOne.Enabled = True : LabOne.Text = "Value:" : ValOne.Text = ""
            LabTwo.Enabled = True : ValTwo.Enabled = True : LabTwo.Text = "Round:" : ValTwo.Text = "8"
        ElseIf ActLst.Text.EndsWith("Range") Then
            LabOne.Enabled = True : ValOne.Enabled = True : LabOne.Text = "Begin:" : ValOne.Text = ""
            LabTwo.Enabled = True : ValTwo.Enabled = True : LabTwo.Text = "End:" : ValTwo.Text = ""
        ElseIf ActLst.Text.EndsWith("Set String") Then
            LabOne.Enabled = True : ValOne.Enabled = True : LabOne.Text = "Value:" : ValOne.Text = ""
            ' Set String uses only the first box; the second is disabled and emptied.
            LabTwo.Enabled = False : ValTwo.Enabled = False : LabTwo.Text = "Value:" : ValTwo.Text = ""
        ElseIf ActLst.Text = "Prefix/Suffix" Then
            LabOne.Enabled = True : ValOne.Enabled = True : LabOne.Text = "Prefix:" : ValOne.Text = ""
            LabTwo.Enabled = True : ValTwo.Enabled = True : LabTwo.Text = "Suffix:" : ValTwo.Text = ""
        ElseIf ActLst.Text = "Find/Replace" Then
            LabOne.Enabled = True : ValOne.Enabled = True : LabOne.Text = "Find:" : ValOne.Text = ""
            LabTwo.Enabled = True : ValTwo.Enabled = True : LabTwo.Text = "Replace:" : ValTwo.Text = ""
        Else
            LabOne.Enabled = False : ValOne.Enabled = False : ValOne.Text = ""
            LabTwo.Enabled = False : ValTwo.Enabled = False : ValTwo.Text = ""
        End If
    End Sub

    Private Sub CmdBeg_Click(sender As Object, e As EventArgs) Handles CmdBeg.Click
        ' Every action below works only on the currently selected cells; with none selected, the
        ' message is shown instead.
        Dim Cnt = WrkGrd.GetCellCount(DataGridViewElementStates.Selected)
        If Cnt > 0 Then
            Dim Row, Col As Integer
            If ActLst.Text.EndsWith("Case") Then
                Dim CasMth As Integer = 0
                ' The uppercased first word picks the mode, so "Upper Case" gives 1. An unmatched
                ' word leaves CasMth at 0 for ToCase.
                Select Case SplitFirst(ActLst.Text, "").ToUpper
                    Case "UPPER"
                        CasMth = 1
                    Case "LOWER"
                        CasMth = 2
                    Case "SENTENCE"
                        CasMth = 3
                    Case "TITLE"
                        CasMth = 4
                End Select
                For IdxRow = 0 To Cnt - 1
                    Row = WrkGrd.SelectedCells(IdxRow).RowIndex
                    Col = WrkGrd.SelectedCells(IdxRow).ColumnIndex
                    WrkGrd(Col, Row).Value = WrkGrd(Col, Row).Value.ToString.ToCase(CasMth)
                Next
            ElseIf ActLst.Text.Equals("Find/Replace") Then
                For IdxRow = 0 To Cnt - 1
                    Row = WrkGrd.SelectedCells(IdxRow).RowIndex
                    Col = WrkGrd.SelectedCells(IdxRow).ColumnIndex
                    ' String.Replace is case-sensitive and throws ArgumentException when the Find
                    ' box is empty.
                    WrkGrd(Col, Row).Value = CStr(WrkGrd(Col, Row).Value).Replace(ValOne.Text, ValTwo.Text)
                Next
            ElseIf ActLst.Text.Equals("Prefix/Suffix") Then
                For IdxRow = 0 To Cnt - 1
                    Row = WrkGrd.SelectedCells(IdxRow).RowIndex
                    Col = WrkGrd.SelectedCells(IdxRow).ColumnIndex
                    Dim Tmp As String = WrkGrd(Col, Row).Value
                    Tmp = ValOne.Text & Tmp & ValTwo.Text
                    WrkGrd(Col, Row).Value = Tmp
                Next
            ElseIf ActLst.Text.Equals("Select Range") Then
                ' Positions are copied first because changing Selected inside the loop would alter
                ' SelectedCells while it is being read. X holds the row and Y the column.
                Dim SelLst As New List(Of Point)
                For IdxRow = 0 To Cnt - 1
                    Row = WrkGrd.SelectedCells(IdxRow).RowIndex
                    Col = WrkGrd.SelectedCells(IdxRow).ColumnIndex
                    SelLst.Add(New Point(Row, Col))
                Next
                For Each PtLoc As Point In SelLst
                    Row = PtLoc.X
                    Col = PtLoc.Y
                    Dim CelVal As String = WrkGrd(Col, Row).Value
                    ' Numeric cells are compared as numbers and others as strings, and this only
                    ' narrows the existing selection. For example, with Begin 2 and End 10, a cell
                    ' "5" stays selected and "12" is deselected; text "b" stays selected between
                    ' "a" and "c".
                    If IsNumeric(CelVal) Then
                        Dim NumVal As Double = CelVal.ToDouble
                        If NumVal >= ValOne.Text.ToDouble AndAlso NumVal <= ValTwo.Text.ToDouble Then
                            WrkGrd(Col, Row).Selected = True
                        Else
                            WrkGrd(Col, Row).Selected = False
                        End If
                    Else
                        If CelVal >= ValOne.Text AndAlso CelVal <= ValTwo.Text Then
                            WrkGrd(Col, Row).Selected = True
                        Else
                            WrkGrd(Col, Row).Selected = False
                        End If
                    End If
                Next
            ElseIf ActLst.Text.Equals("Set String") Then
                For IdxRow = 0 To Cnt - 1
                    Row = WrkGrd.SelectedCells(IdxRow).RowIndex
                    Col = WrkGrd.SelectedCells(IdxRow).ColumnIndex
                    WrkGrd(Col, Row).Value = ValOne.Text
                Next
            ElseIf ActLst.Text.EndsWith("Value") Then
                Dim StrCmd As String = SplitFirst(ActLst.Text, "").ToUpper
                Dim ArgOne As Double = ValOne.Text.ToDouble
                ' The second box is parsed as an integer count of rounding digits.
                Dim ArgTwo As Double = ValTwo.Text.ToInteger
                For IdxRow = 0 To Cnt - 1
                    Row = WrkGrd.SelectedCells(IdxRow).RowIndex
                    Col = WrkGrd.SelectedCells(IdxRow).ColumnIndex
                    ' The cell value is converted implicitly to Double, so a non-numeric cell
                    ' throws InvalidCastException here.
                    Dim CelVal As Double = WrkGrd(Col, Row).Value
                    Select Case StrCmd
                        Case "ADD"
                            CelVal += ArgOne
                        Case "SUBTRACT"
                            CelVal -= ArgOne
                        Case "MULTIPLY"
                            CelVal *= ArgOne
                        Case "DIVIDE"
                            CelVal /= ArgOne
                        Case "INVERT"
                            ' Invert ignores the Value box and uses only the cell's own number.
                            CelVal = CelVal.Inverted
                    End Select
                    ' Example: a cell of 10 with Add and Value 2.5 becomes 12.5 before RoundTo
                    ' with the Round digits. Writing the cell raises CellValueChanged, which marks
                    ' it for Accept.
                    WrkGrd(Col, Row).Value = CelVal.RoundTo(CInt(ArgTwo))
                Next
            End If
        Else
            MsgBox("No Cells Selected", vbExclamation)
        End If
    End Sub

    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        Close()
    End Sub

    Private Sub MainForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then Close()
    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        'check for theme
        If SupExtEditor.DarkTheme(SupExtEditor.ActEdt) Then Me.SetDark()
        If Not System.Diagnostics.Debugger.IsAttached Then Me.Text = "C3DTools " & Me.Text
        Using DwgTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
            ' ObjectId.Null asks for the table names without reference to any one object.
            Dim TblLst = EntityData.GetTables(ObjectId.Null)
            TblNam.Items.AddRange(TblLst.ToArray)
            DwgTrn.Commit()
        End Using
        ' Setting the index raises TblNam_SelectedIndexChanged. FillDataGrid exits at once here,
        ' because nothing is selected yet.
        If TblNam.Items.Count > 0 Then TblNam.SelectedIndex = 0
        ' KeyPreview lets the Escape handler see keys even when a child control has focus.
        KeyPreview = True
    End Sub

    Private Sub SelObj_Click(sender As Object, e As EventArgs) Handles SelObj.Click
        ' The form is hidden while the user picks in the drawing and shown again below, whatever
        ' the prompt's outcome.
        SupExtEditor.FormHide(SupExtEditor.ActEdt, Me, False)
        SupExtEditor.ActEdt.WriteMessage(vbLf & "DS> Select Objects ...")
        Dim TypVal As New List(Of TypedValue)
        ' A Start code of "*" matches any entity type, so the filter admits every object.
        TypVal.Add(New TypedValue(DxfCode.Start, "*"))
        Dim SelFlt As New SelectionFilter(TypVal.ToArray)
        Dim SelRes = SupExtEditor.ActEdt.GetSelection(SelFlt)
        If SelRes.Status = PromptStatus.OK Then
            ' On a cancelled prompt, this is skipped, so the previous selection and grid stay as
            ' they were.
            OidLst = New List(Of ObjectId)(SelRes.Value.GetObjectIds())
            FillDataGrid()
        End If
        SupExtEditor.FormShow(SupExtEditor.ActEdt, Me, False)
    End Sub

    Private Sub ShoHlp_Click_1(sender As Object, e As EventArgs) Handles ShoHlp.Click
        SupExtEditor.ShowHelp(SupExtEditor.ActEdt, ObjKey)
    End Sub

    Private Sub TblNam_SelectedIndexChanged(sender As Object, e As EventArgs) Handles TblNam.SelectedIndexChanged
        FillDataGrid()
    End Sub

    ''' <summary>
    ''' This handles both events, so values changed in code by CmdBeg actions are marked exactly
    ''' like hand edits.
    ''' </summary>
    Private Sub WrkGrd_CellEndEdit(sender As Object, e As DataGridViewCellEventArgs) Handles WrkGrd.CellEndEdit, WrkGrd.CellValueChanged
        WrkGrd(e.ColumnIndex, e.RowIndex).Style.ForeColor = Color.Red
        WrkGrd(0, e.RowIndex).Tag = "*"
    End Sub

    Private Sub FillDataGrid()
        If OidLst.Count > 0 Then
            'suspends the grid and forces using formatted data
            WrkGrd.SuspendLayout()
            ' The binding is dropped before clearing, because Rows.Clear throws on a data-bound
            ' grid. Rebinding also discards every red marker and "*" tag, so unsaved edits are
            ' lost.
            WrkGrd.DataSource = Nothing
            WrkGrd.Rows.Clear()
            WrkGrd.Columns.Clear()
            Dim DwgTbl As DataTable = Nothing
            Using Trn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                'pull data for current categorie and selected objects
                DwgTbl = EntityData.DataTable(TblNam.Text, OidLst)
                Trn.Commit()
            End Using
            'assign data to grid and resume
            WrkGrd.DataSource = DwgTbl
            WrkGrd.AutoResizeColumns()
            WrkGrd.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells
            WrkGrd.ResumeLayout()
            ' Column 0 is locked and hidden after binding, since the columns exist only once
            ' DataSource is set.
            WrkGrd.Columns(0).ReadOnly = True
            WrkGrd.Columns(0).Visible = False
            WrkGrd.Focus()
        End If
    End Sub

    Private Sub ClpCpy_Click(sender As Object, e As EventArgs) Handles ClpCpy.Click
        ' Each export handler passes the grid as it stands, including unsaved edits, to a
        ' SupExtDataGrid helper.
        SupExtDataGrid.Copy(WrkGrd)
    End Sub

    Private Sub DrwTbl_Click(sender As Object, e As EventArgs) Handles DrwTbl.Click
        SupExtDataGrid.SendToTable(WrkGrd)
    End Sub

    Private Sub ExpExl_Click(sender As Object, e As EventArgs) Handles ExpExl.Click
        SupExtDataGrid.SendToExcel(WrkGrd, True)
    End Sub

    Private Sub ExpWrd_Click(sender As Object, e As EventArgs) Handles ExpWrd.Click
        SupExtDataGrid.SendToWord(WrkGrd, True)
    End Sub

    Private Sub FilSav_Click(sender As Object, e As EventArgs) Handles FilSav.Click
        SupExtDataGrid.SendToFile(WrkGrd)
    End Sub

    Private Sub Print_Click(sender As Object, e As EventArgs) Handles Print.Click
        SupExtDataGrid.SendToBrowser(WrkGrd)
    End Sub
End Class
