Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime

''' <summary>
''' Dialog that edits one entity data table for a set of picked objects. Column 0 of the grid holds
''' each row's ObjectId. Edited cells are coloured red and their row's first cell is tagged "*", and
''' Accept writes back only those.
''' </summary>
Public Class ObjGridEdit

    Private OidLst As New List(Of ObjectId)
    Private ObjKey As String = "ObjDatGrd"

    ''' <summary>
    ''' All changed rows are written in one transaction. The form closes even when no table is
    ''' selected.
    ''' </summary>
    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click

        ' Check that a table is selected
        If IsValid(TblNam.Text) = True Then
            ' Start a transaction
            Using Ta As Transaction = ActDbs.TransactionManager.StartTransaction

                ' Loop through the rows
                For i As Integer = 0 To WrkGrd.RowCount - 1 Step 1

                    ' Check if the row contents may have changed
                    If WrkGrd(0, i).Tag = "*" Then

                        ' Get the current line ObjectId
                        Dim Oid As ObjectId = WrkGrd(0, i).Value

                        ' Get the line XData
                        Dim Data As Dictionary(Of String, String) = EntityData.GetData(Oid, TblNam.Text)

                        ' Loop through the columns
                        For j = 1 To WrkGrd.ColumnCount - 1

                            ' Check if the cell has been edited
                            If WrkGrd(j, i).Style.ForeColor = Color.Red Then
                                ' Assign current values
                                Dim Key As String = WrkGrd.Columns(j).Name
                                ' Only cells coloured red by WrkGrd_CellEndEdit or MarkEdited reach this point.
                                ' A key missing from the object's data is added by the assignment
                                ' below.
                                Dim Val As String = WrkGrd.Rows(i).Cells(j).Value

                                ' Add to the XData dictionary
                                Data(Key) = Val

                            End If

                        Next ' Loop through the columns

                        ' Finally update the XData
                        EntityData.SetData(Oid, TblNam.Text, Data)

                    End If

                Next ' Loop through the rows

                ' Comit the transaction
                Ta.Commit()

            End Using ' End the transaction

        End If ' Check that a table is selected

        ' Finally close the form
        Me.Close()

    End Sub

    ''' <summary>
    ''' Each action reuses the two label and value pairs. The setting for an action is chosen by the
    ''' ending of its list text.
    ''' </summary>
    Private Sub ActLst_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ActLst.SelectedIndexChanged

        ' Auto assign values to Option 1
        If ActLst.Text.EndsWith("Value") Then

            LabOne.Enabled = True
            ValOne.Enabled = True
            LabOne.Text = "Value:"
            ValOne.Text = ""
            LabTwo.Enabled = True
            ValTwo.Enabled = True
            LabTwo.Text = "Round:"
            ' Rounding defaults to 8 decimals for the arithmetic actions.
            ValTwo.Text = "8"

            ' Auto asign values to option 2
        ElseIf ActLst.Text.EndsWith("Range") Then
            LabOne.Enabled = True
            ValOne.Enabled = True
            LabOne.Text = "Begin:"
            ValOne.Text = ""
            LabTwo.Enabled = True
            ValTwo.Enabled = True
            LabTwo.Text = "End:"
            ValTwo.Text = ""

            ' Auto Asign values to Option 3
        ElseIf ActLst.Text.EndsWith("Set String") Then
            LabOne.Enabled = True
            ValOne.Enabled = True
            LabOne.Text = "Value:"
            ValOne.Text = ""
            LabTwo.Enabled = False
            ValTwo.Enabled = False
            LabTwo.Text = "Value:"
            ValTwo.Text = ""

            ' Auto assign values to option 4
        ElseIf ActLst.Text = "Prefix/Suffix" Then
            LabOne.Enabled = True
            ValOne.Enabled = True
            LabOne.Text = "Prefix:"
            ValOne.Text = ""
            LabTwo.Enabled = True
            ValTwo.Enabled = True
            LabTwo.Text = "Suffix:"
            ValTwo.Text = ""

        ElseIf ActLst.Text = "Find/Replace" Then
            LabOne.Enabled = True
            ValOne.Enabled = True
            LabOne.Text = "Find:"
            ValOne.Text = ""
            LabTwo.Enabled = True
            ValTwo.Enabled = True
            LabTwo.Text = "Replace:"
            ValTwo.Text = ""

            ' Assign values to the other options
        Else
            ' Case actions and separator lines take no input, so both fields are disabled and
            ' cleared.
            LabOne.Enabled = False
            ValOne.Enabled = False
            ValOne.Text = ""
            LabTwo.Enabled = False
            ValTwo.Enabled = False
            ValTwo.Text = ""

        End If

    End Sub

    Private Sub CmdBeg_Click(sender As Object, e As EventArgs) Handles CmdBeg.Click

        ' Get the number of selected cells
        Dim Count As Integer = WrkGrd.GetCellCount(DataGridViewElementStates.Selected)

        If Count > 0 Then

            ' This matches Upper, Lower, Sentence and Title Case.
            If ActLst.Text.EndsWith("Case") Then
                Dim C As Integer = 0
                Dim Opt As String = ActLst.Text.SplitFirst("").ToUpper

                ' C stays 0 when Opt matches none of the four names.
                If Opt = "UPPER" Then
                    C = 1
                ElseIf Opt = "LOWER" Then
                    C = 2
                ElseIf Opt = "SENTENCE" Then
                    C = 3
                ElseIf Opt = "TITLE" Then
                    C = 4
                End If

                ' Setting values does not change the selection, so Count stays valid through the
                ' loop.
                For I As Integer = 0 To Count - 1 Step 1
                    Dim Row As Integer = WrkGrd.SelectedCells(I).RowIndex
                    Dim Col As Integer = WrkGrd.SelectedCells(I).ColumnIndex
                    WrkGrd(Col, Row).Value = WrkGrd.Item(Col, Row).Value.ToString.ToCase(C)
                    MarkEdited(Col, Row)
                Next

            ElseIf ActLst.Text.Equals("Find/Replace") Then
                For I As Integer = 0 To Count - 1 Step 1
                    Dim Row As Integer = WrkGrd.SelectedCells(I).RowIndex
                    Dim Col As Integer = WrkGrd.SelectedCells(I).ColumnIndex
                    Dim Str1 As String = WrkGrd(Col, Row).Value

                    ' Replace Strings
                    Dim Str2 As String = Str1.Replace(ValOne.Text, ValTwo.Text)

                    WrkGrd(Col, Row).Value = Str2
                    MarkEdited(Col, Row)

                Next

            ElseIf ActLst.Text.Equals("Prefix/Suffix") Then
                For I As Integer = 0 To Count - 1 Step 1
                    Dim Row As Integer = WrkGrd.SelectedCells(I).RowIndex
                    Dim Col As Integer = WrkGrd.SelectedCells(I).ColumnIndex
                    Dim Str1 As String = WrkGrd(Col, Row).Value

                    ' Add Prefix and Suffix
                    Dim Str2 As String = ValOne.Text & Str1 & ValTwo.Text


                    WrkGrd(Col, Row).Value = Str2
                    MarkEdited(Col, Row)

                Next

            ElseIf ActLst.Text.Equals("Select Range") Then
                ' Create a List of DataGrid Points
                Dim PtsLst As New List(Of Point)
                ' Coordinates are copied first because the loop below changes Selected, which
                ' changes SelectedCells while it would be read.
                For I As Integer = 0 To Count - 1 Step 1
                    Dim Row As Integer = WrkGrd.SelectedCells(I).RowIndex
                    Dim Col As Integer = WrkGrd.SelectedCells(I).ColumnIndex
                    ' Row is stored in X and column in Y, and they are read back the same way
                    ' below.
                    PtsLst.Add(New Point(Row, Col))
                Next

                ' Loop through the selected cells
                For Each P As Point In PtsLst

                    Dim Row As Integer = P.X
                    Dim Col As Integer = P.Y
                    Dim Val As String = WrkGrd(Col, Row).Value
                    If IsNumeric(Val) Then
                        Dim Cur As Double = SupExtStrings.ToDouble(Val)
                        ' Both bounds are inclusive, so with Begin 5 and End 10, the values 5, 7.5
                        ' and 10 stay selected.
                        If Cur >= SupExtStrings.ToDouble(ValOne.Text) AndAlso Cur <= SupExtStrings.ToDouble(ValTwo.Text) Then
                            WrkGrd(Col, Row).Selected = True
                        Else
                            WrkGrd(Col, Row).Selected = False
                        End If

                    Else
                        ' Non-numeric values are compared as strings against Begin and End. Cells
                        ' outside the range are deselected, so this only narrows the current
                        ' selection.
                        If Val >= ValOne.Text AndAlso Val <= ValTwo.Text Then
                            WrkGrd(Col, Row).Selected = True
                        Else
                            WrkGrd(Col, Row).Selected = False
                        End If
                    End If

                Next ' Loop through the selected cells

            ElseIf ActLst.Text.Equals("Set String") Then
                For I As Integer = 0 To Count - 1 Step 1
                    Dim Row As Integer = WrkGrd.SelectedCells(I).RowIndex
                    Dim Col As Integer = WrkGrd.SelectedCells(I).ColumnIndex
                    ' Assign the value
                    WrkGrd(Col, Row).Value = ValOne.Text
                    MarkEdited(Col, Row)
                Next


            ElseIf ActLst.Text.EndsWith("Value") Then

                ' Opt is one of ADD, SUBTRACT, MULTIPLY, DIVIDE or INVERT, taken from the action
                ' text.
                Dim Opt As String = ActLst.Text.SplitFirst("").ToUpper
                Dim Val1 As Double = ValOne.Text.ToDouble
                ' Dec is the number of decimals, read as an integer and passed back through CInt.
                Dim Dec As Double = ValTwo.Text.ToInteger

                For I As Integer = 0 To Count - 1 Step 1
                    Dim Row As Integer = WrkGrd.SelectedCells(I).RowIndex
                    Dim Col As Integer = WrkGrd.SelectedCells(I).ColumnIndex
                    ' A cell whose value cannot convert to Double, such as plain text, raises
                    ' InvalidCastException here.
                    Dim Cur As Double = WrkGrd(Col, Row).Value
                    Dim New1 As Double = Cur
                    Select Case Opt
                        Case "ADD"
                            New1 += Val1
                        Case "SUBTRACT"
                            New1 -= Val1
                        Case "MULTIPLY"
                            New1 *= Val1
                        Case "DIVIDE"
                            ' Dividing by 0 gives Infinity or NaN in Double arithmetic, not an
                            ' exception.
                            New1 /= Val1
                        Case "INVERT"
                            New1 = New1.Inverted
                    End Select


                    ' With a cell of 2.5, Multiply by 3 and Round 8, the cell becomes 7.5.
                    WrkGrd(Col, Row).Value = New1.RoundTo(CInt(Dec))
                    MarkEdited(Col, Row)


                Next

            End If
        Else
            MsgBox("No Cells Selected", vbExclamation)
        End If

    End Sub

    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click

        ' Finally close the form
        Me.Close()

    End Sub

    ''' <summary>
    ''' This only receives keys because KeyPreview is set in MainForm_Load.
    ''' </summary>
    Private Sub MainForm_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown

        ' Try to close the form by hitting Escape
        If e.KeyCode = Keys.Escape Then
            Me.Close()
        End If

    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load

        ' Auto detect dark theme
        If ActEdt.DarkTheme Then
            Dim S As Control = Me
            S.SetDark()
        End If

        ' Set the Title Bar
        If Not System.Diagnostics.Debugger.IsAttached Then
            ' The prefix is left off while a debugger is attached.
            Me.Text = "C3DTools " & Me.Text
        End If

        ' Start a transaction
        Using Ta As Transaction = ActDbs.TransactionManager.StartTransaction

            ' Get the tables
            Dim Tables As List(Of String) = EntityData.GetTables(ObjectId.Null)
            ' TblNam is sorted, so index 0 is the first table alphabetically. Selecting it runs
            ' FillDataGrid, which does nothing until objects are picked.
            TblNam.Items.AddRange(Tables.ToArray)

            ' End the transaction
            Ta.Commit()
        End Using

        ' Select the first table
        If TblNam.Items.Count > 0 Then TblNam.SelectedIndex = 0

        ' Set KeyPreview to True
        Me.KeyPreview = True

    End Sub

    Private Sub SelObj_Click(sender As Object, e As EventArgs) Handles SelObj.Click

        ' Hide the Form
        ActEdt.FormHide(Me, False)

        ' Prompt for selection
        ActEdt.WriteMessage(vbLf & "DS> Select Objects ...")

        ' Set the selection settings
        Dim Filter1 As New List(Of TypedValue)
        ' DXF group 0 with "*" accepts every entity type.
        Filter1.Add(New TypedValue(DxfCode.Start, "*"))
        Dim Filter2 As New SelectionFilter(Filter1.ToArray)

        ' Prompt for selection
        Dim SetAttRes As PromptSelectionResult = ActEdt.GetSelection(Filter2)

        ' Process if OK
        If SetAttRes.Status = PromptStatus.OK Then

            ' This replaces the previous list. A cancelled pick keeps the old list and grid.
            OidLst = New List(Of ObjectId)(SetAttRes.Value.GetObjectIds)

            ' Fill the Datagrid
            FillDataGrid()

        End If

        ' Show the Form
        ActEdt.FormShow(Me, False)

    End Sub

    Private Sub ShoHlp_Click_1(sender As Object, e As EventArgs) Handles ShoHlp.Click

        ' Show the help file for this command
        ActEdt.ShowHelp(ObjKey)

    End Sub

    Private Sub TblNam_SelectedIndexChanged(sender As Object, e As EventArgs) Handles TblNam.SelectedIndexChanged

        ' Refresh the Datagrid to reflect the new table name
        FillDataGrid()

    End Sub

    ''' <summary>
    ''' CellEndEdit fires whenever editing ends, so a cell is marked even if its value did not
    ''' change.
    ''' </summary>
    Private Sub WrkGrd_CellEndEdit(sender As Object, e As DataGridViewCellEventArgs) Handles WrkGrd.CellEndEdit

        ' Make edited cells Red
        WrkGrd(e.ColumnIndex, e.RowIndex).Style.ForeColor = Color.Red

        ' Mark rows with edits with a *
        WrkGrd(0, e.RowIndex).Tag = "*"

    End Sub

    ''' <summary>
    ''' Marks a cell set in code the same way WrkGrd_CellEndEdit marks a cell edited by hand.
    ''' </summary>
    Private Sub MarkEdited(Col As Integer, Row As Integer)
        WrkGrd(Col, Row).Style.ForeColor = Color.Red
        WrkGrd(0, Row).Tag = "*"
    End Sub

    ''' <summary>
    ''' Rebuilding the grid drops all red colours and "*" tags, so switching tables or reselecting
    ''' discards unsaved edits. An empty object list leaves the grid untouched.
    ''' </summary>
    Private Sub FillDataGrid()

        ' Check if there are any objects 
        If OidLst.Count > 0 Then

            ' Suspend the Layout
            WrkGrd.SuspendLayout()

            ' Clear the Grid
            WrkGrd.DataSource = Nothing
            WrkGrd.Rows.Clear()
            WrkGrd.Columns.Clear()

            ' Define a datatable
            Dim Dt As DataTable = Nothing

            ' Start a transaction
            Using Ta As Transaction = ActDbs.TransactionManager.StartTransaction

                ' Get the table data
                Dt = EntityData.DataTable(TblNam.Text, OidLst)

                ' End the transaction
                Ta.Commit()
            End Using

            ' Assign the datatable
            WrkGrd.DataSource = Dt

            ' Set the grid layout
            WrkGrd.AutoResizeColumns()
            WrkGrd.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells

            ' Resume the grid layout
            WrkGrd.ResumeLayout()

            ' Hide the ObjectId column
            WrkGrd.Columns(0).ReadOnly = True
            ' Accept reads the ObjectId from this column, so it stays read-only and hidden.
            WrkGrd.Columns(0).Visible = False

            ' Focus the data grid
            WrkGrd.Focus()

        End If

    End Sub

    Private Sub ClpCpy_Click(sender As Object, e As EventArgs) Handles ClpCpy.Click
        WrkGrd.Copy()
    End Sub

    Private Sub DrwTbl_Click(sender As Object, e As EventArgs) Handles DrwTbl.Click
        WrkGrd.SendToTable()
    End Sub

    Private Sub ExpExl_Click(sender As Object, e As EventArgs) Handles ExpExl.Click
        WrkGrd.SendToExcel(True)
    End Sub

    Private Sub ExpWrd_Click(sender As Object, e As EventArgs) Handles ExpWrd.Click
        WrkGrd.SendToWord(True)
    End Sub

    Private Sub FilSav_Click(sender As Object, e As EventArgs) Handles FilSav.Click
        WrkGrd.SendToFile()
    End Sub

    Private Sub Print_Click(sender As Object, e As EventArgs) Handles Print.Click
        WrkGrd.SendToBrowser()
    End Sub

End Class
