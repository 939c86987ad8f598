Imports System.Globalization
Imports System.IO
Imports System.Runtime.CompilerServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput

''' <summary>
'''     Helpers for data grids: send the grid to the clipboard, a file, the browser, a drawing table,
'''     Excel or Word, and add, remove or move rows.
''' </summary>
Public Module SupExtDataGrid

#Region "Send"

    ''' <summary>
    '''     Copies the whole grid (header line first) to the clipboard as tab separated text.
    ''' </summary>
    <Extension()>
    Public Sub SendToClipboard(ByVal Grd As DataGridView)
        Clipboard.SetText(String.Join(vbCrLf, GridText(Grd, False).Select(Function(Row) String.Join(vbTab, Row))))
    End Sub

    ''' <summary>
    '''     Writes the grid to a CSV or tab delimited text file the user names.
    ''' </summary>
    <Extension()>
    Public Sub SendToFile(ByVal Grd As DataGridView)
        Using FilDlg As New SaveFileDialog
            FilDlg.Filter = "Comma Separated (*.csv)|*.csv|Tab Delimited (*.txt)|*.txt"
            If FilDlg.ShowDialog <> DialogResult.OK Then Exit Sub
            Dim SepChr As String = If(FilDlg.FilterIndex = 2, vbTab, ",")
            File.WriteAllLines(FilDlg.FileName, GridText(Grd, False).Select(Function(Row) String.Join(SepChr, Row.Select(Function(Val) CsvField(Val, SepChr)))))
        End Using
    End Sub

    ''' <summary>
    '''     Shows the grid as an HTML table in the browser (title from the grid's Tag).
    ''' </summary>
    <Extension()>
    Public Sub SendToBrowser(ByVal Grd As DataGridView)
        Dim TitStr As String = Net.WebUtility.HtmlEncode(If(Grd.Tag Is Nothing, Grd.FindForm?.Text, Grd.Tag.ToString))
        Dim HtmStr As New Text.StringBuilder
        HtmStr.AppendLine("<html><head><meta charset=""utf-8""><title>" & TitStr & "</title>")
        HtmStr.AppendLine("<style>table{border-collapse:collapse;font-family:sans-serif;font-size:10pt}th,td{border:1px solid #999;padding:2px 6px}th{background:#ddd}</style></head><body>")
        HtmStr.AppendLine("<h3>" & TitStr & "</h3><table>")
        Dim CelTag As String = "th"
        For Each Row As String() In GridText(Grd, False)
            HtmStr.AppendLine("<tr>" & String.Concat(Row.Select(Function(Val) "<" & CelTag & ">" & Net.WebUtility.HtmlEncode(Val) & "</" & CelTag & ">")) & "</tr>")
            CelTag = "td"
        Next
        HtmStr.AppendLine("</table></body></html>")
        ' The file name is fixed, so each call overwrites the previous page.
        Dim HtmFil As String = Path.GetTempPath & "tempgrid.htm"
        File.WriteAllText(HtmFil, HtmStr.ToString)
        Process.Start(HtmFil)
    End Sub

    ''' <summary>
    '''     Adds the grid as a table entity to model space at a picked point; the grid's Tag is the title row.
    ''' </summary>
    <Extension()>
    Public Sub SendToTable(ByVal Grd As DataGridView)
        Dim GrdTxt As List(Of String()) = GridText(Grd, False)
        Dim ActFrm As Form = Grd.FindForm
        SupExtEditor.FormHide(SupExtEditor.ActEdt, ActFrm, False)
        Dim PntRes As PromptPointResult = SupExtEditor.ActEdt.GetPoint(New PromptPointOptions(vbLf & "DS> Table Insertion Point:"))
        If PntRes.Status = PromptStatus.OK Then
            Dim TitStr As String = If(Grd.Tag Is Nothing, "", Grd.Tag.ToString)
            Dim RowOff As Integer = If(TitStr = "", 0, 1)
            Using Trn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                Dim DwgTbl As New Table
                DwgTbl.Position = PntRes.Value
                DwgTbl.SetSize(GrdTxt.Count + RowOff, GrdTxt(0).Length)
                If RowOff = 1 Then DwgTbl.SetTextString(0, 0, TitStr)
                For RowIdx As Integer = 0 To GrdTxt.Count - 1
                    For ColIdx As Integer = 0 To GrdTxt(RowIdx).Length - 1
                        DwgTbl.SetTextString(RowIdx + RowOff, ColIdx, GrdTxt(RowIdx)(ColIdx))
                    Next
                Next
                SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs, OpenMode.ForWrite).AppendEntity(DwgTbl)
                Trn.AddNewlyCreatedDBObject(DwgTbl, True)
                Trn.Commit()
            End Using
        End If
        SupExtEditor.FormShow(SupExtEditor.ActEdt, ActFrm, False)
    End Sub

    ''' <summary>
    '''     Opens a new Excel workbook holding the grid (header in row 1).
    ''' </summary>
    ''' <param name="SelOnly">Only the selected rows (all rows when none is selected)</param>
    <Extension()>
    Public Sub SendToExcel(ByVal Grd As DataGridView, ByVal SelOnly As Boolean)
        Dim GrdTxt As List(Of String()) = GridText(Grd, SelOnly)
        Dim XlsApp As Object = CreateObject("Excel.Application")
        Dim XlsSht As Object = XlsApp.Workbooks.Add.Worksheets(1)
        For RowIdx As Integer = 0 To GrdTxt.Count - 1
            For ColIdx As Integer = 0 To GrdTxt(RowIdx).Length - 1
                XlsSht.Cells(RowIdx + 1, ColIdx + 1).Value = GrdTxt(RowIdx)(ColIdx)
            Next
        Next
        XlsApp.Visible = True
    End Sub

    ''' <summary>
    '''     Opens a new Word document holding the grid as a table (header in row 1).
    ''' </summary>
    ''' <param name="SelOnly">Only the selected rows (all rows when none is selected)</param>
    <Extension()>
    Public Sub SendToWord(ByVal Grd As DataGridView, ByVal SelOnly As Boolean)
        Dim GrdTxt As List(Of String()) = GridText(Grd, SelOnly)
        Dim WrdApp As Object = CreateObject("Word.Application")
        Dim WrdDoc As Object = WrdApp.Documents.Add
        Dim WrdTbl As Object = WrdDoc.Tables.Add(WrdDoc.Range, GrdTxt.Count, GrdTxt(0).Length)
        For RowIdx As Integer = 0 To GrdTxt.Count - 1
            For ColIdx As Integer = 0 To GrdTxt(RowIdx).Length - 1
                WrdTbl.Cell(RowIdx + 1, ColIdx + 1).Range.Text = GrdTxt(RowIdx)(ColIdx)
            Next
        Next
        WrdApp.Visible = True
    End Sub

#End Region

#Region "Clipboard"

    ''' <summary>
    '''     Copies the selected cells to the clipboard (tab separated, one line a row).
    ''' </summary>
    Public Sub Copy(ByVal Grd As DataGridView)
        Dim SelCel As List(Of DataGridViewCell) = Grd.SelectedCells.Cast(Of DataGridViewCell).ToList
        If SelCel.Count = 0 Then Exit Sub
        Dim ColLst As List(Of Integer) = SelCel.Select(Function(Cel) Cel.ColumnIndex).Distinct.OrderBy(Function(Idx) Idx).ToList
        Dim TxtLst As New List(Of String)
        For Each RowIdx As Integer In SelCel.Select(Function(Cel) Cel.RowIndex).Distinct.OrderBy(Function(Idx) Idx)
            TxtLst.Add(String.Join(vbTab, ColLst.Select(Function(ColIdx) If(Grd(ColIdx, RowIdx).Selected, CellText(Grd(ColIdx, RowIdx)), ""))))
        Next
        Clipboard.SetText(String.Join(vbCrLf, TxtLst))
    End Sub

    ''' <summary>
    '''     Copies the selected cells to the clipboard and empties them.
    ''' </summary>
    Public Sub Cut(ByVal Grd As DataGridView)
        Copy(Grd)
        For Each Cel As DataGridViewCell In Grd.SelectedCells
            If Not Cel.ReadOnly Then Cel.Value = Nothing
        Next
    End Sub

    ''' <summary>
    '''     Pastes tab separated clipboard text from the current cell on, adding rows where needed.
    ''' </summary>
    Public Sub Paste(ByVal Grd As DataGridView)
        If Not Clipboard.ContainsText Then Exit Sub
        Dim TxtLin() As String = Clipboard.GetText.Replace(vbCrLf, vbLf).TrimEnd(vbLf(0)).Split(vbLf(0))
        Dim BegRow As Integer = If(Grd.CurrentCell Is Nothing, 0, Grd.CurrentCell.RowIndex)
        Dim BegCol As Integer = If(Grd.CurrentCell Is Nothing, 0, Grd.CurrentCell.ColumnIndex)
        For LinIdx As Integer = 0 To TxtLin.Length - 1
            Dim RowIdx As Integer = BegRow + LinIdx
            If RowIdx >= DataRowCount(Grd) Then Grd.Rows.Add()
            Dim CelTxt() As String = TxtLin(LinIdx).Split(vbTab(0))
            For TxtIdx As Integer = 0 To CelTxt.Length - 1
                If BegCol + TxtIdx < Grd.ColumnCount AndAlso Not Grd(BegCol + TxtIdx, RowIdx).ReadOnly Then SetCell(Grd(BegCol + TxtIdx, RowIdx), CelTxt(TxtIdx))
            Next
        Next
    End Sub

#End Region

#Region "Rows"

    ''' <summary>
    '''     Adds an empty row at the end and makes it current.
    ''' </summary>
    <Extension()>
    Public Sub RowAdd(ByVal Grd As DataGridView)
        Dim RowIdx As Integer = Grd.Rows.Add()
        SetCurrent(Grd, RowIdx)
    End Sub

    ''' <summary>
    '''     Inserts an empty row above the current row (at the end when there is none) and makes it current.
    ''' </summary>
    Public Sub RowInsert(ByVal Grd As DataGridView)
        Dim RowIdx As Integer = If(Grd.CurrentCell Is Nothing, DataRowCount(Grd), Math.Min(Grd.CurrentCell.RowIndex, DataRowCount(Grd)))
        Grd.Rows.Insert(RowIdx, 1)
        SetCurrent(Grd, RowIdx)
    End Sub

    ''' <summary>
    '''     Deletes the rows that hold selected cells (the current row when nothing is selected).
    ''' </summary>
    <Extension()>
    Public Sub RowDelete(ByVal Grd As DataGridView)
        Dim RowLst As List(Of Integer) = SelRows(Grd)
        If RowLst.Count = 0 AndAlso Grd.CurrentCell IsNot Nothing AndAlso Grd.CurrentCell.RowIndex < DataRowCount(Grd) Then RowLst.Add(Grd.CurrentCell.RowIndex)
        For Each RowIdx As Integer In RowLst.OrderByDescending(Function(Idx) Idx)
            Grd.Rows.RemoveAt(RowIdx)
        Next
    End Sub

    ''' <summary>
    '''     Moves the selected rows one place up (not past the first row).
    ''' </summary>
    Public Sub MoveRowsUp(ByVal Grd As DataGridView)
        Dim RowLst As List(Of Integer) = SelRows(Grd)
        If RowLst.Count = 0 OrElse RowLst(0) = 0 Then Exit Sub
        MoveRows(Grd, RowLst, RowLst.Select(Function(Idx) Idx - 1).ToList)
    End Sub

    ''' <summary>
    '''     Moves the selected rows one place down (not past the last row).
    ''' </summary>
    Public Sub MoveRowsDown(ByVal Grd As DataGridView)
        Dim RowLst As List(Of Integer) = SelRows(Grd)
        If RowLst.Count = 0 OrElse RowLst.Last = DataRowCount(Grd) - 1 Then Exit Sub
        MoveRows(Grd, RowLst, RowLst.Select(Function(Idx) Idx + 1).ToList)
    End Sub

    ''' <summary>
    '''     Moves the selected rows, in their order, to the top.
    ''' </summary>
    Public Sub MoveRowsToTop(ByVal Grd As DataGridView)
        Dim RowLst As List(Of Integer) = SelRows(Grd)
        MoveRows(Grd, RowLst, Enumerable.Range(0, RowLst.Count).ToList)
    End Sub

#End Region

#Region "Files"

    ''' <summary>
    '''     Replaces the grid's rows by those of a tab delimited file (one line a row, cells in column order).
    ''' </summary>
    ''' <param name="FltLbl">Filter label with the pattern in brackets, e.g. "Data (*.opx)"</param>
    ''' <param name="FilNam">File to read; empty asks the user</param>
    <Extension()>
    Public Sub FileLoad(ByVal Grd As DataGridView, ByVal FltLbl As String, ByVal FilNam As String)
        If FilNam = "" Then
            Using FilDlg As New OpenFileDialog
                FilDlg.Filter = FileFilter(FltLbl)
                If FilDlg.ShowDialog <> DialogResult.OK Then Exit Sub
                FilNam = FilDlg.FileName
            End Using
        End If
        Grd.Rows.Clear()
        For Each TxtLin As String In File.ReadAllLines(FilNam)
            If TxtLin = "" Then Continue For
            Dim RowIdx As Integer = Grd.Rows.Add()
            Dim CelTxt() As String = TxtLin.Split(vbTab(0))
            For ColIdx As Integer = 0 To Math.Min(CelTxt.Length, Grd.ColumnCount) - 1
                SetCell(Grd(ColIdx, RowIdx), CelTxt(ColIdx))
            Next
        Next
    End Sub

    ''' <summary>
    '''     Writes the grid's rows to a tab delimited file the user names (one line a row, cells in column order).
    ''' </summary>
    ''' <param name="FltLbl">Filter label with the pattern in brackets, e.g. "Data (*.opx)"</param>
    <Extension()>
    Public Sub FileSave(ByVal Grd As DataGridView, ByVal FltLbl As String)
        Using FilDlg As New SaveFileDialog
            FilDlg.Filter = FileFilter(FltLbl)
            If FilDlg.ShowDialog <> DialogResult.OK Then Exit Sub
            Dim TxtLst As New List(Of String)
            For RowIdx As Integer = 0 To DataRowCount(Grd) - 1
                TxtLst.Add(String.Join(vbTab, Grd.Rows(RowIdx).Cells.Cast(Of DataGridViewCell).Select(Function(Cel) Convert.ToString(Cel.Value, CultureInfo.InvariantCulture))))
            Next
            File.WriteAllLines(FilDlg.FileName, TxtLst)
        End Using
    End Sub

#End Region

#Region "Private"

    ' Header texts and cell texts of the visible (non-image) columns in display order.
    Private Function GridText(ByVal Grd As DataGridView, ByVal SelOnly As Boolean) As List(Of String())
        Dim ColLst As List(Of DataGridViewColumn) = Grd.Columns.Cast(Of DataGridViewColumn).Where(Function(Col) Col.Visible AndAlso Not TypeOf Col Is DataGridViewImageColumn).OrderBy(Function(Col) Col.DisplayIndex).ToList
        Dim RowLst As List(Of Integer) = If(SelOnly, SelRows(Grd), New List(Of Integer))
        If RowLst.Count = 0 Then RowLst = Enumerable.Range(0, DataRowCount(Grd)).ToList
        Dim OutLst As New List(Of String())
        OutLst.Add(ColLst.Select(Function(Col) Col.HeaderText).ToArray)
        For Each RowIdx As Integer In RowLst
            OutLst.Add(ColLst.Select(Function(Col) CellText(Grd(Col.Index, RowIdx))).ToArray)
        Next
        Return OutLst
    End Function

    Private Function CellText(ByVal Cel As DataGridViewCell) As String
        Dim FmtVal As Object = Cel.FormattedValue
        Return If(TypeOf FmtVal Is String, FmtVal, Convert.ToString(Cel.Value))
    End Function

    ' Sets a cell from text, converted to the cell's value type where it has one.
    Private Sub SetCell(ByVal Cel As DataGridViewCell, ByVal CelTxt As String)
        Dim ValTyp As Type = Cel.ValueType
        If ValTyp IsNot Nothing Then ValTyp = If(Nullable.GetUnderlyingType(ValTyp), ValTyp)
        If CelTxt = "" OrElse ValTyp Is Nothing OrElse ValTyp Is GetType(String) OrElse ValTyp Is GetType(Object) Then
            Cel.Value = CelTxt
        Else
            Cel.Value = Convert.ChangeType(CelTxt, ValTyp, CultureInfo.InvariantCulture)
        End If
    End Sub

    Private Function CsvField(ByVal Val As String, ByVal SepChr As String) As String
        If Val.Contains(SepChr) OrElse Val.Contains("""") OrElse Val.Contains(vbLf) Then Return """" & Val.Replace("""", """""") & """"
        Return Val
    End Function

    Private Function FileFilter(ByVal FltLbl As String) As String
        Dim PatBeg As Integer = FltLbl.LastIndexOf("(")
        Dim PatStr As String = If(PatBeg < 0, "*.*", FltLbl.Substring(PatBeg + 1).TrimEnd(")"c))
        Return FltLbl & "|" & PatStr
    End Function

    ' Rows that hold data (the new-row placeholder left out).
    Private Function DataRowCount(ByVal Grd As DataGridView) As Integer
        Return Grd.RowCount - If(Grd.AllowUserToAddRows AndAlso Grd.RowCount > 0, 1, 0)
    End Function

    ' Indices (ascending) of the data rows that hold selected cells.
    Private Function SelRows(ByVal Grd As DataGridView) As List(Of Integer)
        Dim RowCnt As Integer = DataRowCount(Grd)
        Return Grd.SelectedCells.Cast(Of DataGridViewCell).Select(Function(Cel) Cel.RowIndex).Where(Function(Idx) Idx < RowCnt).Distinct.OrderBy(Function(Idx) Idx).ToList
    End Function

    ' Moves the rows at OldIdx (ascending) to NewIdx (ascending) and keeps them selected.
    Private Sub MoveRows(ByVal Grd As DataGridView, ByVal OldIdx As List(Of Integer), ByVal NewIdx As List(Of Integer))
        Dim RowLst As List(Of DataGridViewRow) = OldIdx.Select(Function(Idx) Grd.Rows(Idx)).ToList
        For Each Row As DataGridViewRow In RowLst.AsEnumerable.Reverse
            Grd.Rows.Remove(Row)
        Next
        Grd.ClearSelection()
        For RowIdx As Integer = 0 To RowLst.Count - 1
            Grd.Rows.Insert(NewIdx(RowIdx), RowLst(RowIdx))
        Next
        For Each Row As DataGridViewRow In RowLst
            For Each Cel As DataGridViewCell In Row.Cells
                Cel.Selected = True
            Next
        Next
    End Sub

    Private Sub SetCurrent(ByVal Grd As DataGridView, ByVal RowIdx As Integer)
        Dim FstCol As DataGridViewColumn = Grd.Columns.GetFirstColumn(DataGridViewElementStates.Visible)
        If FstCol IsNot Nothing Then Grd.CurrentCell = Grd(FstCol.Index, RowIdx)
    End Sub

#End Region

End Module
