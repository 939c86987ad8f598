' Loads the Map object data records that one chosen table attaches to the drawing objects the user
' picks, and shows them in a grid where values can be edited by hand or with bulk actions. Changed
' values are then written back to those records. SelObj_Click fills OidLst, and FillDataGrid turns
' it into a DataTable with one row per object. Manual edits and CmdBeg both paint a changed cell
' red and tag its row's column-0 cell with "*". Accept_Click relies on those two marks to decide
' what to write. Picking another table rebuilds the grid and clears every mark.
Imports Autodesk.AutoCAD.ApplicationServices.Core.Application
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports AcApp = Autodesk.AutoCAD.ApplicationServices.Core.Application

Public Class ObjDataEdit
    ''' <summary>
    ''' Objects from the last successful selection; it stays Nothing until then, and FillDataGrid
    ''' does nothing while it is Nothing or empty.
    ''' </summary>
    Dim OidLst As List(Of ObjectId)
    ''' <summary>
    ''' Key handed to ShowHelp to pick this form's help topic.
    ''' </summary>
    Dim ObjKey As String = "ObjDatEdt"

#Region "Buttons"
    ''' <summary>
    ''' Writes edits back: only rows whose column-0 Tag is "*" are reopened for write, and within
    ''' each record only fields whose cell is red get a new value. Record values are paired with
    ''' field definitions by position idx, the same pairing FillDataGrid uses to name the columns.
    ''' </summary>
    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click
        ' When the table name is rejected nothing is written, but the form still closes below.
        If SupExtStrings.IsValid(TblNam.Text) Then
            Dim Tbl As Autodesk.Gis.Map.ObjectData.Table
            Dim Def As Autodesk.Gis.Map.ObjectData.FieldDefinitions
            Dim ObjId As ObjectId
            Dim Rcs As Autodesk.Gis.Map.ObjectData.Records
            Dim ADB = DocumentManager.MdiActiveDocument.Database
            Tbl = Autodesk.Gis.Map.HostMapApplicationServices.Application.ActiveProject.ODTables.Item(TblNam.Text)
            Def = Tbl.FieldDefinitions
            For Row As Integer = 0 To WrkGrd.RowCount - 1
                If WrkGrd.Item(0, Row).Tag = "*" Then
                    ObjId = CType(WrkGrd.Item(0, Row).Value, ObjectId)
                    ' Reopens this object's records in the chosen table for writing, using the
                    ' ObjectId held in the read-only column 0.
                    Rcs = Tbl.GetObjectTableRecords(0, ObjId, Autodesk.Gis.Map.Constants.OpenMode.OpenForWrite, True)
                    If Rcs.Count > 0 Then
                        For Each record As Autodesk.Gis.Map.ObjectData.Record In Rcs
                            For idx = 0 To record.Count - 1
                                Dim Vlu As Autodesk.Gis.Map.Utilities.MapValue = record(idx)
                                Dim Fld As Autodesk.Gis.Map.ObjectData.FieldDefinition = Def(idx)
                                If WrkGrd.Item(Fld.Name, Row).Style.ForeColor = Color.Red Then
                                    ' A cell left empty holds DBNull, whose ToString is an empty
                                    ' string.
                                    Dim Val = WrkGrd.Item(Fld.Name, Row).Value.ToString
                                    Select Case Vlu.Type
                                        Case Autodesk.Gis.Map.Constants.DataType.Character
                                            Vlu.Assign(Val)
                                        Case Autodesk.Gis.Map.Constants.DataType.Integer
                                            Vlu.Assign(SupExtStrings.ToInteger(Val))
                                        Case Autodesk.Gis.Map.Constants.DataType.Point
                                            ' Point cells hold "x,y,z" text as built by
                                            ' FillDataGrid. Any other part count skips only this
                                            ' field (Continue For resumes the idx loop), so the
                                            ' record is still updated.
                                            Dim Lst = Val.Split(","c)
                                            If Lst.Length <> 3 Then Continue For
                                            Dim Loc = New Point3d(SupExtStrings.ToDouble(Lst(0)), SupExtStrings.ToDouble(Lst(1)), SupExtStrings.ToDouble(Lst(2)))
                                            Vlu.Assign(Loc)
                                        Case Autodesk.Gis.Map.Constants.DataType.Real
                                            ' Empty text leaves the stored real value unchanged
                                            ' instead of converting a blank.
                                            If Val.Length > 0 Then
                                                Vlu.Assign(SupExtStrings.ToDouble(Val))
                                            End If
                                    End Select
                                End If
                            Next
                            ' Each record is written once after all of its fields have been
                            ' assigned.
                            Rcs.UpdateRecord(record)
                        Next
                    End If
                    ' Released for every flagged object, whether or not it had records.
                    Rcs.Dispose()
                End If
            Next

        End If
        Me.Close()
    End Sub
    ''' <summary>
    ''' Shows, relabels and resets the two input boxes to fit the chosen action. Actions that match
    ''' no branch, such as the case changes, need no input, so both boxes are disabled.
    ''' </summary>
    Private Sub ActLst_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ActLst.SelectedIndexChanged
        If ActLst.Text.EndsWith("Value") Then
            LabOne.Enabled = True : ValOne.Enabled = True
            LabOne.Text = "Value:" : ValOne.Text = ""
            LabTwo.Enabled = True : ValTwo.Enabled = True
            ' The "Round" box is read by CmdBeg's Value branch as the rounding argument, with 8 as
            ' default.
            LabTwo.Text = "Round:" : ValTwo.Text = "8"
        ElseIf ActLst.Text.EndsWith("Range") Then
            LabOne.Enabled = True : ValOne.Enabled = True
            LabOne.Text = "Begin:" : ValOne.Text = ""
            LabTwo.Enabled = True : ValTwo.Enabled = True
            LabTwo.Text = "End:" : ValTwo.Text = ""
        ElseIf ActLst.Text.EndsWith("Set String") Then
            LabOne.Enabled = True : ValOne.Enabled = True
            LabOne.Text = "Value:" : ValOne.Text = ""
            LabTwo.Enabled = False : ValTwo.Enabled = False
            ' Set String uses only the first box; the second is disabled and cleared.
            LabTwo.Text = "Value:" : ValTwo.Text = ""
        ElseIf ActLst.Text = "Prefix/Suffix" Then
            LabOne.Enabled = True : ValOne.Enabled = True
            LabOne.Text = "Prefix:" : ValOne.Text = ""
            LabTwo.Enabled = True : ValTwo.Enabled = True
            LabTwo.Text = "Suffix:" : ValTwo.Text = ""
        ElseIf ActLst.Text = "Find/Replace" Then
            LabOne.Enabled = True : ValOne.Enabled = True
            LabOne.Text = "Find:" : ValOne.Text = ""
            LabTwo.Enabled = True : ValTwo.Enabled = True
            LabTwo.Text = "Replace:" : ValTwo.Text = ""
        Else
            LabOne.Enabled = False : ValOne.Enabled = False
            ValOne.Text = ""
            LabTwo.Enabled = False : ValTwo.Enabled = False
            ValTwo.Text = ""
        End If
    End Sub
    ''' <summary>
    ''' Applies the chosen action to every selected cell. Each editing branch marks the cell red and
    ''' the row "*" so Accept_Click will save it. Select Range only changes which cells are selected
    ''' and marks nothing.
    ''' </summary>
    Private Sub CmdBeg_Click(sender As Object, e As EventArgs) Handles CmdBeg.Click
        Dim selCnt = WrkGrd.GetCellCount(DataGridViewElementStates.Selected)
        If selCnt > 0 Then
            If ActLst.Text.EndsWith("Case") Then
                Dim Opt As Integer = 0
                ' The action text, reduced by SplitFirst and upper-cased, picks mode 1 to 4 for
                ' ToCase; any other result leaves 0.
                Select Case SupExtStrings.SplitFirst(ActLst.Text, "").ToUpper
                    Case "UPPER" : Opt = 1
                    Case "LOWER" : Opt = 2
                    Case "SENTENCE" : Opt = 3
                    Case "TITLE" : Opt = 4
                End Select
                For cIdx = 0 To selCnt - 1
                    Dim Row As Integer = WrkGrd.SelectedCells.Item(cIdx).RowIndex
                    Dim Col As Integer = WrkGrd.SelectedCells.Item(cIdx).ColumnIndex
                    ' ToString turns an empty (DBNull) cell into an empty string before the case
                    ' change.
                    WrkGrd.Item(Col, Row).Value = SupExtStrings.ToCase(WrkGrd.Item(Col, Row).Value.ToString, Opt)
                    WrkGrd.Item(Col, Row).Style.ForeColor = Color.Red : WrkGrd.Item(0, Row).Tag = "*"
                Next
            ElseIf ActLst.Text.Equals("Find/Replace") Then
                For cIdx = 0 To selCnt - 1
                    Dim Row As Integer = WrkGrd.SelectedCells.Item(cIdx).RowIndex
                    Dim Col As Integer = WrkGrd.SelectedCells.Item(cIdx).ColumnIndex
                    Dim OldVal As String = CStr(WrkGrd.Item(Col, Row).Value)
                    ' Replaces every case-sensitive occurrence of the Find text with the Replace
                    ' text.
                    Dim NewVal = OldVal.Replace(ValOne.Text, ValTwo.Text)
                    WrkGrd.Item(Col, Row).Value = NewVal
                    WrkGrd.Item(Col, Row).Style.ForeColor = Color.Red : WrkGrd.Item(0, Row).Tag = "*"
                Next
            ElseIf ActLst.Text.Equals("Prefix/Suffix") Then
                For cIdx = 0 To selCnt - 1
                    Dim Row As Integer = WrkGrd.SelectedCells.Item(cIdx).RowIndex
                    Dim Col As Integer = WrkGrd.SelectedCells.Item(cIdx).ColumnIndex
                    Dim OldVal As String = CStr(WrkGrd.Item(Col, Row).Value)
                    ' Example: prefix "A-", value "12", suffix "x" gives "A-12x".
                    Dim NewVal = ValOne.Text & OldVal & ValTwo.Text
                    WrkGrd.Item(Col, Row).Value = NewVal
                    WrkGrd.Item(Col, Row).Style.ForeColor = Color.Red : WrkGrd.Item(0, Row).Tag = "*"
                Next
            ElseIf ActLst.Text.Equals("Select Range") Then
                ' Cell coordinates are copied first because setting Selected below changes
                ' SelectedCells, which the loop would otherwise be reading. X holds the row and Y
                ' the column.
                Dim celLst As New List(Of Point)
                For cIdx = 0 To selCnt - 1
                    Dim Row As Integer = WrkGrd.SelectedCells.Item(cIdx).RowIndex
                    Dim Col As Integer = WrkGrd.SelectedCells.Item(cIdx).ColumnIndex
                    celLst.Add(New Point(Row, Col))
                Next
                For Each Pnt In celLst
                    Dim Row As Integer = Pnt.X
                    Dim Col As Integer = Pnt.Y
                    Dim Val As String = CStr(WrkGrd.Item(Col, Row).Value)
                    ' Numeric cells are compared with inclusive numeric bounds: with Begin 10 and
                    ' End 20, "15" stays selected and "25" is deselected. Other text is compared
                    ' as strings, following the project's Option Compare setting.
                    If IsNumeric(Val) Then
                        Dim Num = SupExtStrings.ToDouble(Val)
                        If Num >= SupExtStrings.ToDouble(ValOne.Text) AndAlso Num <= SupExtStrings.ToDouble(ValTwo.Text) Then
                            WrkGrd.Item(Col, Row).Selected = True
                        Else
                            WrkGrd.Item(Col, Row).Selected = False
                        End If
                    Else
                        If Val >= ValOne.Text AndAlso Val <= ValTwo.Text Then
                            WrkGrd.Item(Col, Row).Selected = True
                        Else
                            WrkGrd.Item(Col, Row).Selected = False
                        End If
                    End If
                Next
            ElseIf ActLst.Text.Equals("Set String") Then
                For cIdx = 0 To selCnt - 1
                    Dim Row As Integer = WrkGrd.SelectedCells.Item(cIdx).RowIndex
                    Dim Col As Integer = WrkGrd.SelectedCells.Item(cIdx).ColumnIndex
                    WrkGrd.Item(Col, Row).Value = ValOne.Text
                    WrkGrd.Item(Col, Row).Style.ForeColor = Color.Red : WrkGrd.Item(0, Row).Tag = "*"
                Next
            ElseIf ActLst.Text.EndsWith("Value") Then
                ' The reduced action text chooses the arithmetic: ADD, SUBTRACT, MULTIPLY, DIVIDE
                ' or INVERT.
                Dim Opt As String = SupExtStrings.SplitFirst(ActLst.Text, "").ToUpper
                Dim Vl1 As Double = SupExtStrings.ToDouble(ValOne.Text)
                ' The Round box is read as an integer and later passed back through CInt to
                ' RoundTo.
                Dim Vl2 As Double = SupExtStrings.ToInteger(ValTwo.Text)
                For cIdx = 0 To selCnt - 1
                    Dim Row As Integer = WrkGrd.SelectedCells.Item(cIdx).RowIndex
                    Dim Col As Integer = WrkGrd.SelectedCells.Item(cIdx).ColumnIndex
                    Dim VlO As Double = CDbl(WrkGrd.Item(Col, Row).Value)
                    Select Case Opt
                        Case "ADD" : VlO += Vl1
                        Case "SUBTRACT" : VlO -= Vl1
                        Case "MULTIPLY" : VlO *= Vl1
                        Case "DIVIDE" : VlO /= Vl1
                        Case "INVERT" : VlO = SupGenDouble.Inverted(VlO)
                    End Select
                    ' Example: with Value 3 and Round 8, a cell holding 2.5 under MULTIPLY becomes
                    ' RoundTo(7.5, 8).
                    WrkGrd.Item(Col, Row).Value = SupGenDouble.RoundTo(VlO, CInt(Vl2))
                    WrkGrd.Item(Col, Row).Style.ForeColor = Color.Red : WrkGrd.Item(0, Row).Tag = "*"
                Next
            End If
        Else
            ' No action runs without a selected cell.
            MsgBox("No Cells Selected", MsgBoxStyle.Exclamation)
        End If
    End Sub
    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub
    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        SupExtEditor.ShowHelp(SupExtEditor.ActEdt, ObjKey)
    End Sub
#End Region
#Region "Form"
    ''' <summary>
    ''' Escape reaches this handler even when a child control has focus, because Load sets
    ''' KeyPreview.
    ''' </summary>
    Private Sub MainForm_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then Me.Close()
    End Sub
    ''' <summary>
    ''' Applies the dark theme if the editor uses one and prefixes the title outside the debugger.
    ''' It then lists the project's object data tables and preselects the first, so a table is
    ''' already chosen before any objects are picked.
    ''' </summary>
    Private Sub MainForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        '----<Check Theme>-------------------------------
        If SupExtEditor.DarkTheme(SupExtEditor.ActEdt) Then SupExtControls.SetDark(Me)
        '----</Check Theme>------------------------------
        If Not Diagnostics.Debugger.IsAttached Then Text = "C3DTools " & Text
        For Each TblN In Autodesk.Gis.Map.HostMapApplicationServices.Application.ActiveProject.ODTables.GetTableNames
            TblNam.Items.Add(TblN)
        Next
        If TblNam.Items.Count > 0 Then TblNam.Text = CStr(TblNam.Items.Item(0))
        Me.KeyPreview = True
    End Sub
#End Region
#Region "Table Tool Strip"
    ''' <summary>
    ''' Hides the form so the user can pick in the drawing. The single DxfCode.Start "*" filter
    ''' accepts any entity type. The form is shown again whether or not the selection succeeds.
    ''' </summary>
    Private Sub SelObj_Click(sender As Object, e As EventArgs) Handles SelObj.Click
        SupExtEditor.FormHide(SupExtEditor.ActEdt, Me, False)
        SupExtEditor.ActEdt.WriteMessage(vbLf & "DS> Select Objects ...")
        Dim flt As New List(Of TypedValue)
        flt.Add(New TypedValue(DxfCode.Start, "*"))
        Dim sfl As New SelectionFilter(flt.ToArray)
        Dim pso As PromptSelectionResult = SupExtEditor.ActEdt.GetSelection(sfl)
        If pso.Status = PromptStatus.OK Then
            ' A cancelled or failed selection keeps the previous object list and grid.
            OidLst = New List(Of ObjectId)(pso.Value.GetObjectIds)
            Call FillDataGrid()
        End If
        SupExtEditor.FormShow(SupExtEditor.ActEdt, Me, False)

    End Sub
    ''' <summary>
    ''' Rebuilds the grid for the same objects from the newly chosen table, which discards unsaved
    ''' edits and their marks.
    ''' </summary>
    Private Sub TblNam_SelectedIndexChanged(sender As Object, e As EventArgs) Handles TblNam.SelectedIndexChanged
        Call FillDataGrid()
    End Sub
    ''' <summary>
    ''' Hand edits get the same red and "*" marks that CmdBeg sets.
    ''' </summary>
    Private Sub WrkGrd_CellEndEdit(sender As Object, e As DataGridViewCellEventArgs) Handles WrkGrd.CellEndEdit
        WrkGrd.Item(e.ColumnIndex, e.RowIndex).Style.ForeColor = Color.Red
        WrkGrd.Item(0, e.RowIndex).Tag = "*"
    End Sub
#Region "DataGrid"
    ''' <summary>
    ''' Builds a fresh DataTable: an ObjectID column, then one column per field, typed by the
    ''' field's data type. Objects with no record in the table get no row. If an object has several
    ''' records, later records overwrite the same row's values, since all are written to one row.
    ''' </summary>
    Private Sub FillDataGrid()
        If OidLst IsNot Nothing AndAlso OidLst.Count > 0 Then
            WrkGrd.SuspendLayout()
            ' The grid is unbound first, because Rows.Clear throws on a data-bound DataGridView.
            WrkGrd.DataSource = Nothing
            WrkGrd.Rows.Clear() : WrkGrd.Columns.Clear()
            Dim Grd As New DataTable
            Dim Tbl As Autodesk.Gis.Map.ObjectData.Table
            Dim Def As Autodesk.Gis.Map.ObjectData.FieldDefinitions
            Tbl = Autodesk.Gis.Map.HostMapApplicationServices.Application.ActiveProject.ODTables.Item(TblNam.Text)
            Def = Tbl.FieldDefinitions
            Grd.Columns.Add("ObjectID", GetType(ObjectId))
            For idx = 0 To Def.Count - 1
                Dim fld As Autodesk.Gis.Map.ObjectData.FieldDefinition = Def(idx)
                Select Case fld.Type
                    Case Autodesk.Gis.Map.Constants.DataType.Character : Grd.Columns.Add(fld.Name, GetType(String))
                    Case Autodesk.Gis.Map.Constants.DataType.Integer : Grd.Columns.Add(fld.Name, GetType(Integer))
                    ' Points are held as text so they can be edited and parsed back as "x,y,z".
                    Case Autodesk.Gis.Map.Constants.DataType.Point : Grd.Columns.Add(fld.Name, GetType(String))
                    Case Autodesk.Gis.Map.Constants.DataType.Real : Grd.Columns.Add(fld.Name, GetType(Double))
                    ' Unknown-type fields get a column, but the value loop below assigns them
                    ' nothing, so they stay empty.
                    Case Autodesk.Gis.Map.Constants.DataType.UnknownType : Grd.Columns.Add(fld.Name, GetType(String))
                End Select
            Next
            For Each ObjId In OidLst
                Dim rtb As Autodesk.Gis.Map.ObjectData.Records
                rtb = Tbl.GetObjectTableRecords(0, ObjId, Autodesk.Gis.Map.Constants.OpenMode.OpenForRead, True)
                If rtb.Count > 0 Then
                    Dim Row = Grd.NewRow
                    Row("ObjectID") = ObjId
                    For Each record As Autodesk.Gis.Map.ObjectData.Record In rtb
                        For idx = 0 To record.Count - 1
                            Dim Vlu As Autodesk.Gis.Map.Utilities.MapValue = record(idx)
                            Dim Fld As Autodesk.Gis.Map.ObjectData.FieldDefinition = Def(idx)
                            Select Case Vlu.Type
                                Case Autodesk.Gis.Map.Constants.DataType.Character : Row(Fld.Name) = Vlu.StrValue
                                Case Autodesk.Gis.Map.Constants.DataType.Integer : Row(Fld.Name) = Vlu.Int32Value
                                ' Point3d.ToString yields "(x,y,z)"; removing the parentheses
                                ' gives the three-part text Accept_Click splits on commas.
                                Case Autodesk.Gis.Map.Constants.DataType.Point : Row(Fld.Name) = Vlu.Point.ToString.Replace("(", "").Replace(")", "")
                                ' The text is converted by the DataTable into the Double column
                                ' created above.
                                Case Autodesk.Gis.Map.Constants.DataType.Real : Row(Fld.Name) = Vlu.DoubleValue.ToString
                            End Select
                        Next
                    Next
                    Grd.Rows.Add(Row)
                End If
                rtb.Dispose()
            Next
            WrkGrd.DataSource = Grd
            WrkGrd.AutoResizeColumns()
            WrkGrd.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells
            WrkGrd.ResumeLayout()
            '-------------------------------------------------------
            WrkGrd.Columns(0).DefaultCellStyle.BackColor = Color.Gainsboro
            ' Column 0 is shaded and read-only so the ObjectId that Accept_Click writes back to
            ' cannot be altered.
            WrkGrd.Columns(0).ReadOnly = True

            WrkGrd.Focus()
        End If
    End Sub
#End Region
#Region "Table Buttons"
    ''' <summary>
    ''' The export buttons pass the grid as displayed, including edits that have not been saved back
    ''' to the records.
    ''' </summary>
    Private Sub ClpCpy_Click(sender As Object, e As EventArgs) Handles ClpCpy.Click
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
#End Region
#End Region
End Class
