' A Windows form that shows the Civil 3D point description keys of the active drawing in an
' editable grid and writes each edit straight back to the key objects. Load starts one transaction
' on the active database, and every GetObject call here works inside it; Accept commits it, Cancel
' aborts it, and FormClosing disposes it. DataGridFill rebuilds ActTbl from the drawing's key
' sets, and DataGridSort binds the grid to a sorted view of that table. Imports from .dkz or .xlsx
' files, or from other drawings, first go into a staging table. DataGridMerge writes that table
' into the drawing, and DataGridFill then re-reads it, so the grid always shows the drawing's
' state. The IsInit flag stops the cell-edit handler from writing to the drawing while code is
' filling the grid.
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.Civil
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.DatabaseServices
Imports TorneTix.GlobalDeclarations.CivSurfDeclarations
Imports System.Data.OleDb
Imports System.Runtime.CompilerServices
Imports System.Xml
Imports System.IO

''' <summary>
''' The column index constants below must follow the Columns.Add order in DataGridInit, because
''' handlers reach grid cells both by these indexes and by column name.
''' </summary>
Public Class PntDescKeys

    ''' <summary>
    ''' IsInit starts True so that CellEndEdit ignores everything raised while the form loads and
    ''' fills. MainForm_Load sets it False only after the first fill. Any method that changes grid
    ''' values in code sets it True first and False afterwards.
    ''' </summary>
    Dim IsInit As Boolean = True
    ''' <summary>
    ''' The New DataTable created here is replaced on load, because DataGridInit takes ActTbl ByRef
    ''' and assigns a fresh table to it; TbrNew_Click replaces it the same way.
    ''' </summary>
    Dim ActTbl As New DataTable           'Local Dim for working data, initialized on open
    ''' <summary>
    ''' ActVue holds the sorted DefaultView of ActTbl that DataGridSort binds to the grid; it stays
    ''' Nothing until the first fill.
    ''' </summary>
    Dim ActVue As DataView = Nothing
    ''' <summary>
    ''' ObjKey is passed to ShowHelp as the help key for this dialog.
    ''' </summary>
    Dim ObjKey As String = "PntDesKey"
    ''' <summary>
    ''' TrnAct is the single transaction that lasts as long as the dialog. Every drawing change made
    ''' here, including erasures, purges and merges, stays pending in it until Accept commits it or
    ''' Cancel aborts it.
    ''' </summary>
    Dim TrnAct As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing

    ''' <summary>
    ''' These are column positions in ActTbl and in the bound grid.
    ''' </summary>
    Private Const GrpCol As Integer = 0      'Description Key Group (system)
    Private Const CodCol As Integer = 1      'Description Key Code (system)
    Private Const PstCol As Integer = 2      'Point Style Name
    Private Const LstCol As Integer = 3      'Label Style Name
    Private Const FmtCol As Integer = 4      'Label Format
    Private Const LayCol As Integer = 5      'Layer Name
    Private Const SclCol As Integer = 6      'Scale Parameter
    ''' <summary>
    ''' The Handle column holds the key's handle as uppercase hex text. Handlers pass it to
    ''' SupExtObjectId.ObjMix2Oid to reach the drawing object behind a row.
    ''' </summary>
    Private Const HndCol As Integer = 7      'Entity Handle

#Region " Implementation "

    ''' <summary>
    ''' Commits every pending change. IsInit is set True before Close, so a cell edit that ends
    ''' while the form closes is not written back. FormClosing then runs and disposes ActVue and the
    ''' committed transaction.
    ''' </summary>
    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click
        ActVue.Dispose()
        TrnAct.Commit()
        IsInit = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' Aborting throws away every change made since load, including keys erased, groups purged and
    ''' records merged from files or drawings.
    ''' </summary>
    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        ActVue.Dispose()
        TrnAct.Abort()
        IsInit = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' Runs the bulk action named in CmdLst. The select actions only change row selection. The
    ''' style actions look up the name typed in FldOne in a name-to-ObjectId dictionary of the
    ''' active drawing, then set that style and its Apply flag on the key behind each selected row.
    ''' They also update the row's cell, so the grid matches the drawing without a refill. If the
    ''' name is not in the dictionary, nothing changes and a message is shown.
    ''' </summary>
    Private Sub CmdBeg_Click(sender As Object, e As EventArgs) Handles CmdBeg.Click
        Dim WrkRow As DataGridViewRow = Nothing
        Dim WrkEnt As ObjectId = Nothing

        ' The cell writes made below would otherwise raise grid events that write back to the
        ' drawing.
        IsInit = True                                         'Disable local events
        Select Case CmdLst.Text
            Case "Select All", "Clear All"
                ' "Select All" gives True and "Clear All" gives False, so one loop handles both.
                Dim SelFlg As Boolean = CmdLst.Text.StartsWith("Select")
                For RowIdx As Integer = 0 To WrkGrd.RowCount - 1
                    WrkGrd.Rows(RowIdx).Selected = SelFlg
                Next

            Case "Set LabelStyle"
                Dim CivDoc As CivilDocument = CivilDocument.GetCivilDocument(SupExtDatabase.ActDbs)
                Dim LabDat As Dictionary(Of String, ObjectId) = CivCommon.PointLabelReference(CivDoc)
                ' The text must be a key in the dictionary. With the "<default>" text that
                ' CmdLst_SelectedIndexChanged places in FldOne, the action goes ahead only if the
                ' dictionary holds that name.
                If LabDat.ContainsKey(FldOne.Text) Then
                    For Each WrkRow In WrkGrd.SelectedRows
                        WrkEnt = SupExtObjectId.ObjMix2Oid(WrkRow.Cells(HndCol).Value)
                        Using WrkObj As PointDescriptionKey = WrkEnt.GetObject(OpenMode.ForWrite)
                            WrkObj.LabelStyleId = LabDat(FldOne.Text)
                            ' DataGridFill shows a label style name only when ApplyLabelStyleId is
                            ' True, so the flag is set together with the id. Without it, the grid
                            ' would show "<default>" after the next fill.
                            WrkObj.ApplyLabelStyleId = True
                            WrkGrd(LstCol, WrkRow.Index).Value = FldOne.Text
                        End Using
                    Next
                Else
                    MsgBox("LabelStyle Record Not Found")
                End If
                CivDoc.Dispose()

            Case "Set PointStyle"
                Dim CivDoc As CivilDocument = CivilDocument.GetCivilDocument(SupExtDatabase.ActDbs)
                Dim StyDat As Dictionary(Of String, ObjectId) = CivCommon.PointStyleReference(CivDoc)
                If StyDat.ContainsKey(FldOne.Text) Then
                    For Each WrkRow In WrkGrd.SelectedRows
                        WrkEnt = SupExtObjectId.ObjMix2Oid(WrkRow.Cells(HndCol).Value)
                        Using WrkObj As PointDescriptionKey = WrkEnt.GetObject(OpenMode.ForWrite)
                            WrkObj.StyleId = StyDat(FldOne.Text)
                            ' The same rule applies to point styles: ApplyStyleId must be True for
                            ' DataGridFill to show the style name.
                            WrkObj.ApplyStyleId = True
                            WrkGrd(PstCol, WrkRow.Index).Value = FldOne.Text
                        End Using
                    Next
                Else
                    MsgBox("PointStyle Record Not Found")
                End If
                CivDoc.Dispose()
        End Select
        ' From here on, user edits write to the drawing again.
        IsInit = False                                        'Enable local events
    End Sub

    ''' <summary>
    ''' Only the two style actions need a value. They show the first label and field, prefill the
    ''' field with "&lt;default&gt;", and hide and clear the second pair. Every other choice hides
    ''' both pairs.
    ''' </summary>
    Private Sub CmdLst_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CmdLst.SelectedIndexChanged
        Select Case CmdLst.Text
            Case "Set LabelStyle", "Set PointStyle"
                LabOne.Visible = True
                LabOne.Text = "Value:"
                FldOne.Visible = True
                FldOne.Text = "<default>"
                LabTwo.Visible = False
                LabTwo.Text = ":"
                FldTwo.Visible = False
                FldTwo.Text = ""
            Case Else
                LabOne.Visible = False
                FldOne.Visible = False
                LabTwo.Visible = False
                FldTwo.Visible = False
        End Select
    End Sub

    Private Sub PntDescKeys_Activated(sender As Object, e As EventArgs) Handles Me.Activated

    End Sub

    'Handle Dialog Closing
    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Runs after Accept and Cancel, and also on Escape or the window's close box. Disposing a
        ' transaction that was neither committed nor aborted rolls it back, so closing any other
        ' way acts like Cancel. The Nothing checks cover objects that were never created.
        If ActVue IsNot Nothing Then ActVue.Dispose()
        If TrnAct IsNot Nothing Then TrnAct.Dispose()
    End Sub

    'Handle Keyboard Activity
    Private Sub MainForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' Because Load sets KeyPreview, the form sees Escape even when a grid cell has focus.
        Select Case e.KeyCode
            Case Keys.Escape
                Me.Close()
        End Select
    End Sub

    'Handle Dialog Initialization
    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        'Set form theme here and not in designer
        If SupExtEditor.DarkTheme(SupExtEditor.ActEdt) Then
            ' SetDark is given the form itself as the root control.
            Dim CurCon As Control = Me
            SupExtControls.SetDark(CurCon)
        End If

        'Perform Local Initializations
        TrnAct = SupExtDatabase.ActDbs.TransactionManager.StartTransaction

        ' The transaction must already exist here, because DataGridFill opens drawing objects
        ' through it. DataGridInit must run before DataGridFill, which adds rows to ActTbl by
        ' column index.
        DataGridInit(ActTbl)                          'Initialize the Grid and table
        DataGridFill()                                'Initial Row Values from Drawing
        ' This comes after DataGridFill, whose AutoResizeColumns would otherwise override the
        ' width.
        WrkGrd.Columns(CodCol).Width = 150            'Adjust GridView
        ' Clearing CurrentCell leaves no cell highlighted when the dialog opens.
        WrkGrd.CurrentCell = Nothing
        Me.KeyPreview = True

        ' From here on, CellEndEdit writes user edits to the drawing.
        IsInit = False                                'Specify Initialization Complete

    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        SupExtEditor.ShowHelp(SupExtEditor.ActEdt, ObjKey)
    End Sub

    Private Sub TbrCpy_Click(sender As Object, e As EventArgs) Handles TbrCpy.Click
        SupExtDataGrid.SendToClipboard(WrkGrd)
    End Sub

    ''' <summary>
    ''' Erases the key behind each selected row; the erase stays pending in TrnAct. The row is then
    ''' removed, so the grid matches the drawing without a refill.
    ''' </summary>
    Private Sub TbrDel_Click(sender As Object, e As EventArgs) Handles TbrDel.Click
        Dim WrkRow As DataGridViewRow = Nothing
        Dim WrkEtt As ObjectId = Nothing

        For Each WrkRow In WrkGrd.SelectedRows
            WrkEtt = SupExtObjectId.ObjMix2Oid(WrkRow.Cells(HndCol).Value)
            Using WrkKey As PointDescriptionKey = WrkEtt.GetObject(OpenMode.ForWrite)
                WrkKey.Erase()
            End Using
            WrkGrd.Rows.RemoveAt(WrkRow.Index)
        Next
    End Sub

    Private Sub TbrExl_Click(sender As Object, e As EventArgs) Handles TbrExl.Click
        SupExtDataGrid.SendToExcel(WrkGrd, False)
    End Sub
    ''' <summary>
    ''' The chosen extension decides the format inside DataGridSave. A name that is neither .dkz nor
    ''' .xlsx reaches neither case there, so DataGridSave returns False and the error message is
    ''' shown.
    ''' </summary>
    Private Sub TbrExp_Click(sender As Object, e As EventArgs) Handles TbrExp.Click
        Using WrkDlg As New SaveFileDialog
            WrkDlg.Filter = "All Supported Formats|*.dkz;*.xlsx|Description Key Tables (*.dkz)|*.dkz|Microsoft Excel OpenXML (*.xlsx)|*.xlsx"
            WrkDlg.Title = "Specify Output File"
            If WrkDlg.ShowDialog = DialogResult.OK Then
                ' The file-in-use check runs before any write, so a workbook held open elsewhere
                ' gets a message instead of an export attempt.
                If Not SupGenSystem.FileInUse(WrkDlg.FileName) Then
                    If DataGridSave(WrkDlg.FileName) = False Then MsgBox("Error Exporting File", MsgBoxStyle.Exclamation, "C3DTools Description Keys")
                Else
                    MsgBox("File Appears Open (In Excel)", MsgBoxStyle.Exclamation)
                End If
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Loads the file into a separate table, writes it into the drawing with DataGridMerge, and
    ''' then refills the grid from the drawing rather than from the file. The grid therefore shows
    ''' the merged result, including keys that were already there.
    ''' </summary>
    Private Sub TbrImp_Click(sender As Object, e As EventArgs) Handles TbrImp.Click
        Using WrkDlg As New OpenFileDialog
            WrkDlg.Filter = "All Supported Formats|*.dkz;*.xlsx|Description Key Tables (*.dkz)|*.dkz|Microsoft Excel OpenXML (*.xlsx)|*.xlsx"
            WrkDlg.Title = "Specify Source File"
            If WrkDlg.ShowDialog = DialogResult.OK Then
                If Not SupGenSystem.FileInUse(WrkDlg.FileName) Then
                    Dim WrkTbl As DataTable = DataGridLoad(WrkDlg.FileName)
                    ' When the file has no rows, neither the drawing nor the grid is touched.
                    If WrkTbl.Rows.Count > 0 Then
                        DataGridMerge(WrkTbl)
                        DataGridFill()
                        WrkTbl.Clear()
                        WrkTbl = Nothing
                    End If
                Else
                    MsgBox("File Appears Open (In Excel)", MsgBoxStyle.Exclamation)
                End If
            End If
        End Using
    End Sub

    ''' <summary>
    ''' After confirmation, this clears and erases every description key set in the active drawing.
    ''' The changes are pending in TrnAct, so Cancel still restores them.
    ''' </summary>
    Private Sub TbrNew_Click(sender As Object, e As EventArgs) Handles TbrNew.Click
        Dim MsgRes As MsgBoxResult = MsgBox("Purge all existing description keys in current drawing?", MsgBoxStyle.YesNo, "C3DTools Description Keys")
        If MsgRes = MsgBoxResult.Yes Then
            Dim WrkSet As PointDescriptionKeySetCollection = PointDescriptionKeySetCollection.GetPointDescriptionKeySets(SupExtDatabase.ActDbs)
            If WrkSet.Count > 0 Then
                For Each Entity As ObjectId In WrkSet
                    Using WrkObj As PointDescriptionKeySet = Entity.GetObject(OpenMode.ForWrite)
                        WrkObj.Clear()
                        WrkObj.Erase()
                    End Using
                Next
            End If
            WrkSet.Clear()
            ' Since every set has been erased, the grid is bound to a new empty table instead of
            ' being refilled from the drawing.
            DataGridInit(ActTbl)
        End If
    End Sub

    ''' <summary>
    ''' The Handle column is hidden only while output is produced, so the hex handles do not appear
    ''' in it; it is shown again afterwards.
    ''' </summary>
    Private Sub TbrPrt_Click(sender As Object, e As EventArgs) Handles TbrPrt.Click
        WrkGrd.Columns("Handle").Visible = False
        SupExtDataGrid.SendToBrowser(WrkGrd)
        WrkGrd.Columns("Handle").Visible = True
    End Sub

    ''' <summary>
    ''' Collects description keys from other drawing files into a staging table and merges them into
    ''' the active drawing. Each file is opened as a side database without becoming a document. Its
    ''' style, label style and layer ids are turned into names through that file's own dictionaries,
    ''' because ids only mean something inside their own database. DataGridMerge later resolves
    ''' those names against the active drawing.
    ''' </summary>
    Private Sub TbrScn_Click(sender As Object, e As EventArgs) Handles TbrHar.Click
        Using WrkFil = New OpenFileDialog
            WrkFil.Filter = "All Supported Formats|*.dwg;*.dwt|AutoCAD Drawing File (*.dwg)|*.dwg|AutoCAD Drawing Template (*.dwt)|*.dwt"
            WrkFil.Title = "Select Files to Import"
            WrkFil.Multiselect = True
            ' The initial folder is set only when a debugger is attached; in normal use, the
            ' dialog opens in its default folder.
            If Debugger.IsAttached Then
                WrkFil.InitialDirectory = "D:\Temp\Data\DescKeys"
            End If
            If WrkFil.ShowDialog = DialogResult.OK Then
                WrkGrd.SuspendLayout()
                ' Clone copies only the columns, so the staging table starts empty but matches
                ' ActTbl's schema, which DataGridMerge reads by name.
                Dim WrkTbl As DataTable = ActTbl.Clone()                 'Create working Table based on current Table for new records
                SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Evaluating:", WrkFil.FileNames.Length)
                For Each WrkFile In WrkFil.FileNames
                    ' A drawing saved in a newer format than the running host cannot be read, so
                    ' it is skipped with a message, and the progress bar still advances.
                    If SupExtEditor.DwgVersInt(WrkFile) <= SupExtEditor.VersionNum(SupExtEditor.ActEdt) Then 'Test version
                        Dim SavDrw As Database = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database
                        ' The arguments create a database with no default drawing objects and no
                        ' attached document, so ReadDwgFile can fill it.
                        Using ActDbs As New Database(False, True)
                            ActDbs.ReadDwgFile(WrkFile, System.IO.FileShare.Read, False, vbNullString)
                            ' Objects in the side database are not under TrnAct's manager, so they
                            ' need their own transaction.
                            Using TrnDbs As Transaction = ActDbs.TransactionManager.StartTransaction
                                Dim WrkDoc As CivilDocument = CivilDocument.GetCivilDocument(ActDbs)
                                Dim LayDct As Dictionary(Of ObjectId, String) = SupExtDatabase.LayerNameDictionary(ActDbs)   'Layer Name by ID
                                Dim PstDct As Dictionary(Of ObjectId, String) = CivCommon.PointStyleDictionary(WrkDoc)
                                Dim PlbDct As Dictionary(Of ObjectId, String) = CivCommon.PointLabelDictionary(WrkDoc)
                                Dim WrkSet As PointDescriptionKeySetCollection = PointDescriptionKeySetCollection.GetPointDescriptionKeySets(ActDbs)
                                If WrkSet.Count > 0 Then
                                    For Each Entity As ObjectId In WrkSet                   'Iterate through the KeySets in drawing
                                        Using WrkObj As PointDescriptionKeySet = Entity.GetObject(OpenMode.ForRead)
                                            Dim KeyLst As ObjectIdCollection = WrkObj.GetPointDescriptionKeyIds
                                            For Each DesKey As ObjectId In KeyLst                      'Iterate through the Keys (Codes)
                                                Using WrkKey As PointDescriptionKey = DesKey.GetObject(OpenMode.ForRead)
                                                    ' Builds a DataTable.Select filter. Single quotes
                                                    ' are doubled so names that contain one still parse;
                                                    ' for example, a group named O'Neil becomes
                                                    ' 'O''Neil'.
                                                    Dim WrkStg As String = "Group = '" & Replace(WrkObj.Name, "'", "''") & "' And Code = '" & Replace(WrkKey.Code, "'", "''") & "'"
                                                    ' The first occurrence wins. When several files hold
                                                    ' the same group and code, only the key from the
                                                    ' earliest file processed is kept.
                                                    If WrkTbl.Select(WrkStg).Length = 0 Then           'Not existing in aggregate processing table
                                                        Dim AggRow As DataRow = WrkTbl.Rows.Add()      'Assign values to table from all the various layers
                                                        AggRow.Item(GrpCol) = True
                                                        AggRow.Item(GrpCol) = WrkObj.Name
                                                        AggRow.Item(CodCol) = WrkKey.Code
                                                        If WrkKey.ApplyStyleId = True Then AggRow.Item(PstCol) = PstDct(WrkKey.StyleId)
                                                        If WrkKey.ApplyLabelStyleId = True Then
                                                            ' The id is checked before the lookup, so a key with
                                                            ' no label style leaves the cell empty.
                                                            If WrkKey.LabelStyleId.IsValid Then AggRow.Item(LstCol) = PlbDct(WrkKey.LabelStyleId)
                                                        End If
                                                        AggRow.Item(FmtCol) = WrkKey.Format
                                                        If WrkKey.ApplyLayerId = True Then
                                                            ' Any failure while reading the layer is swallowed,
                                                            ' so one bad layer reference only leaves Layer
                                                            ' empty.
                                                            Try
                                                                If WrkKey.LayerId.IsValid Then
                                                                    If LayDct.ContainsKey(WrkKey.LayerId) Then AggRow.Item(LayCol) = LayDct(WrkKey.LayerId)
                                                                End If
                                                            Catch ex As Exception
                                                            End Try
                                                        End If
                                                        ' ScaleParameter takes precedence; the fixed scale
                                                        ' factor is used only when the parameter is not
                                                        ' applied. The cell is typed Double.
                                                        If WrkKey.ApplyScaleParameter Then
                                                            AggRow.Item(SclCol) = WrkKey.ScaleParameter      'String or Numeric
                                                        ElseIf WrkKey.ApplyFixedScaleFactor Then
                                                            AggRow.Item(SclCol) = WrkKey.FixedScaleFactor
                                                        End If
                                                    End If
                                                End Using
                                            Next
                                        End Using
                                    Next
                                End If
                                WrkDoc.Dispose()
                                TrnDbs.Commit()
                            End Using
                        End Using
                        ' After each file is read, the working database is set back to the active
                        ' document's database that was saved before the file was read.
                        HostApplicationServices.WorkingDatabase = SavDrw              'Restore the current Drawing
                    Else
                        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> [" & Path.GetFileNameWithoutExtension(WrkFile) & "] Skipped, Drawing Version Higher!", True)
                    End If
                    SupExtEditor.ProgressBump(SupExtEditor.ActEdt)
                Next
                SupExtEditor.ProgressStop(SupExtEditor.ActEdt)

                ' Nothing is merged when no file gave a new group and code pair.
                If WrkTbl.Rows.Count > 0 Then
                    Dim StrTmr As Date = Now                                       'Benchmark Start
                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Merging (" & WrkTbl.Rows.Count & ") Records ... ", False)
                    ' DoEvents lets the echoed text appear before the merge starts.
                    SupGenSystem.DoEvents()
                    DataGridMerge(WrkTbl)                                          'Merge into working table
                    DataGridFill()                                                 'refresh grid view with new table (resort - not necessary)
                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Merging (" & WrkTbl.Rows.Count & ") Records ... " & Now.Subtract(StrTmr).TotalSeconds.ToString("0.0000 Seconds"), True)
                    SupGenSystem.DoEvents()
                    WrkTbl.Clear()                                                   'Clear and dispose of working Table
                    WrkTbl = Nothing
                End If
            End If
        End Using

    End Sub

    ''' <summary>
    ''' Applies the Group then Code sort again and rebinds the grid.
    ''' </summary>
    Private Sub TbrSrt_Click(sender As Object, e As EventArgs) Handles TbrSrt.Click
        DataGridSort()
    End Sub

    Private Sub TbrTbl_Click(sender As Object, e As EventArgs) Handles TbrTbl.Click
        ' The Tag text is set on the grid before SendToTable is called. As with the other output
        ' buttons, Handle is hidden only for the duration of the call.
        WrkGrd.Tag = "Description Keys"
        WrkGrd.Columns("Handle").Visible = False
        SupExtDataGrid.SendToTable(WrkGrd)
        WrkGrd.Columns("Handle").Visible = True
    End Sub

    Private Sub TbrWrd_Click(sender As Object, e As EventArgs) Handles TbrWrd.Click
        WrkGrd.Columns("Handle").Visible = False
        SupExtDataGrid.SendToWord(WrkGrd, False)
        WrkGrd.Columns("Handle").Visible = True
    End Sub

    ''' <summary>
    ''' Writes one edited cell back to the key named in the row's Handle cell. It does nothing while
    ''' IsInit is True or while Group or Code fails IsValid. Code and Format are assigned directly.
    ''' Style, label style and layer are assigned only if the typed name exists in the active
    ''' drawing; otherwise the key keeps its value and the cell keeps the typed text. Changing Group
    ''' moves the key into another set.
    ''' </summary>
    Private Sub WrkGrd_CellEndEdit(sender As Object, e As DataGridViewCellEventArgs) Handles WrkGrd.CellEndEdit
        'Called when (1) Text is changed, (2) a CellEditor item is selected or (3) Cell Combobox item possibly selected
        If IsInit = False Then
            If SupExtStrings.IsValid(WrkGrd("Group", e.RowIndex).Value.ToString) AndAlso SupExtStrings.IsValid(WrkGrd("Code", e.RowIndex).Value.ToString) Then
                Dim CivDoc As CivilDocument = CivilDocument.GetCivilDocument(SupExtDatabase.ActDbs)
                Dim DscEtt As ObjectId = SupExtObjectId.ObjMix2Oid(WrkGrd(HndCol, e.RowIndex).Value)
                ' WrkStr takes the cell value as the user typed or chose it.
                Dim WrkStr As String = WrkGrd(e.ColumnIndex, e.RowIndex).Value
                Select Case e.ColumnIndex
                    Case GrpCol
                        ' Inside this Case, GrpCol names the key-set collection and no longer the
                        ' column constant.
                        Dim GrpCol As PointDescriptionKeySetCollection = PointDescriptionKeySetCollection.GetPointDescriptionKeySets(SupExtDatabase.ActDbs)
                        Dim WrkEtt As ObjectId = ObjectId.Null
                        ' A group name not yet in the drawing creates a new set.
                        If GrpCol.Contains(WrkStr) = False Then
                            WrkEtt = GrpCol.Add(WrkStr)               'Add DescKeySet if doesn't exist
                        Else
                            WrkEtt = GrpCol.Item(WrkStr)              'Get the existing one instead
                        End If
                        'Add a new record to the group and copy select values from the current Key
                        Using WrkSet As PointDescriptionKeySet = WrkEtt.GetObject(OpenMode.ForWrite)
                            ' The source key is opened for write because it will be erased once
                            ' its values are copied.
                            Dim SouKey As PointDescriptionKey = DscEtt.GetObject(OpenMode.ForWrite)
                            Dim TarEtt As ObjectId = ObjectId.Null
                            ' If the target set already has a key with this code, that key is
                            ' overwritten rather than duplicated. For example, moving TREE from
                            ' set A to set B, where B already holds TREE, gives B's TREE A's
                            ' values and erases A's TREE.
                            If WrkSet.Contains(SouKey.Code) = False Then
                                TarEtt = WrkSet.Add(SouKey.Code)      'Add DescKey if not already exist
                            Else
                                TarEtt = WrkSet.Item(SouKey.Code)     'Otherwise set to the one already existing
                            End If
                            Dim TarKey As PointDescriptionKey = TarEtt.GetObject(OpenMode.ForWrite)
                            TarKey.ApplyStyleId = SouKey.ApplyStyleId
                            TarKey.StyleId = SouKey.StyleId
                            TarKey.ApplyLabelStyleId = SouKey.ApplyLabelStyleId
                            TarKey.LabelStyleId = SouKey.LabelStyleId
                            TarKey.Format = SouKey.Format
                            TarKey.ApplyLayerId = SouKey.ApplyLayerId
                            TarKey.LayerId = SouKey.LayerId
                            TarKey.ScaleParameter = SouKey.ScaleParameter
                            ' Erasing comes after the copy, so every value is read from the source
                            ' key first.
                            SouKey.Erase()                            'remove the old key
                            SouKey.Dispose()
                            TarKey.Dispose()
                            ' This uses the same uppercase hex form that DataGridFill writes.
                            WrkGrd(HndCol, e.RowIndex).Value = TarEtt.Handle.Value.ToString("X")    'the row now edits the key in the target set
                        End Using

                    Case CodCol
                        Using EttKey As PointDescriptionKey = DscEtt.GetObject(OpenMode.ForWrite)
                            EttKey.Code() = WrkGrd(CodCol, e.RowIndex).Value
                        End Using

                    Case PstCol
                        Using EttKey As PointDescriptionKey = DscEtt.GetObject(OpenMode.ForWrite)
                            Dim StyDat As Dictionary(Of String, ObjectId) = CivCommon.PointStyleReference(CivDoc)
                            ' In a single-line If, the statement after the colon also belongs to
                            ' Then. Both the id and the Apply flag are set only when the name is
                            ' found.
                            If StyDat.ContainsKey(WrkStr) Then EttKey.StyleId() = StyDat(WrkStr) : EttKey.ApplyStyleId = True
                        End Using

                    Case LstCol
                        Using EttKey As PointDescriptionKey = DscEtt.GetObject(OpenMode.ForWrite)
                            Dim LabDat As Dictionary(Of String, ObjectId) = CivCommon.PointLabelReference(CivDoc)
                            If LabDat.ContainsKey(WrkStr) Then EttKey.LabelStyleId() = LabDat(WrkStr) : EttKey.ApplyLabelStyleId = True
                        End Using

                    Case FmtCol
                        Using EttKey As PointDescriptionKey = DscEtt.GetObject(OpenMode.ForWrite)
                            EttKey.Format() = WrkGrd(FmtCol, e.RowIndex).Value
                        End Using

                    Case LayCol
                        Using EttKey As PointDescriptionKey = DscEtt.GetObject(OpenMode.ForWrite)
                            ' This dictionary maps layer names to layer ids in the active drawing.
                            Dim LayDat As Dictionary(Of String, ObjectId) = SupExtDatabase.LayerNameReference(SupExtDatabase.ActDbs)   'Layer ID by Name
                            If LayDat.ContainsKey(WrkStr) Then EttKey.LayerId() = LayDat(WrkStr) : EttKey.ApplyLayerId = True
                        End Using

                    Case SclCol
                        Using EttKey As PointDescriptionKey = DscEtt.GetObject(OpenMode.ForWrite)
                            ' The typed text goes through SupExtStrings.ToInteger, so the key
                            ' receives whatever whole number that helper returns.
                            EttKey.ScaleParameter() = SupExtStrings.ToInteger(WrkStr)
                        End Using

                End Select
                ' The Civil document obtained at the top is disposed on every path through the
                ' Select.
                CivDoc.Dispose()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs when the user starts the grid's new row. It creates the key in the drawing at once, so
    ''' later CellEndEdit calls on this row have a real object to update. The key goes into the
    ''' first key set, or into a new set named "NEW" when the drawing has none. Its code comes from
    ''' SupExtDateTime.DateTimeKey.
    ''' </summary>
    Private Sub WrkGrd_DefaultValuesNeeded(sender As Object, e As DataGridViewRowEventArgs) Handles WrkGrd.DefaultValuesNeeded
        Dim GrpNam As String = "NEW"
        Dim WrkKey As String = SupExtDateTime.DateTimeKey(Nothing)
        Dim WrkEtt As ObjectId = ObjectId.Null
        Dim DscEtt As ObjectId = ObjectId.Null

        Dim WrkSet As PointDescriptionKeySetCollection = PointDescriptionKeySetCollection.GetPointDescriptionKeySets(SupExtDatabase.ActDbs)
        If WrkSet.Count > 0 Then
            ' Item(0) is the first set in the drawing's collection.
            Using WrkObj As PointDescriptionKeySet = WrkSet.Item(0).GetObject(OpenMode.ForRead)
                GrpNam = WrkObj.Name
                WrkEtt = WrkObj.ObjectId
            End Using
        Else
            WrkEtt = WrkSet.Add(GrpNam)
        End If
        ' The set is opened for write only long enough to add the key; the new key's ObjectId is
        ' kept for the Handle cell.
        Using WrkObj As PointDescriptionKeySet = WrkEtt.GetObject(OpenMode.ForWrite)
            DscEtt = WrkObj.Add(WrkKey)
        End Using

        With e.Row
            .Cells("Group").Value = GrpNam
            .Cells("Code").Value = WrkKey
            .Cells("PointStyle").Value = ""
            .Cells("LabelStyle").Value = ""
            .Cells("Format").Value = ""
            .Cells("Layer").Value = ""
            ' Scale shows 1 in the grid; this method does not assign a scale to the new key.
            .Cells("Scale").Value = 1
            .Cells("Handle").Value = DscEtt.Handle.Value.ToString("X")
        End With

    End Sub

#End Region

#Region " DataGrid and DataTable Methods "

    ''' <summary>
    ''' Because the parameter is ByRef, the caller's variable is replaced with a fresh table, and
    ''' the grid is bound to it. The column order here defines the index constants at the top. When
    ''' DataGridLoad calls this, the grid is bound to the loaded table until DataGridFill, through
    ''' DataGridSort, rebinds it to ActVue.
    ''' </summary>
    Sub DataGridInit(ByRef PrcTbl As DataTable)
        PrcTbl = New DataTable
        PrcTbl.TableName = "DescKeys"
        PrcTbl.Columns.Add("Group", GetType(String))              'Description Key Set Group Name
        PrcTbl.Columns.Add("Code", GetType(String))               'Description Key Code
        PrcTbl.Columns.Add("PointStyle", GetType(String))         'Point Style Name
        PrcTbl.Columns.Add("LabelStyle", GetType(String))         'Label Style Name
        PrcTbl.Columns.Add("Format", GetType(String))             'Label Format
        PrcTbl.Columns.Add("Layer", GetType(String))              'Layer Name
        ' Scale is typed Double, so only numeric values fit in this column.
        PrcTbl.Columns.Add("Scale", GetType(Double))              'Scaling Parameter (mixed type)
        PrcTbl.Columns.Add("Handle", GetType(String))             'Entity Handle string
        WrkGrd.DataSource = PrcTbl                                'Assign Empty Table to Grid
    End Sub

    ''' <summary>
    ''' Picks the reader from the file extension, in any letter case. A .dkz file is unzipped into a
    ''' unique temporary folder, and datafile.xml is read into a table with the grid's schema; the
    ''' folder is deleted afterwards. For .xlsx, the first table LoadXLSx puts in the DataSet is
    ''' used. Any other extension returns Nothing.
    ''' </summary>
    Function DataGridLoad(FilNam As String) As DataTable
        Dim OutTbl As DataTable = Nothing

        Select Case Path.GetExtension(FilNam).ToUpper
            Case ".DKZ"
                ' A new Guid gives each call its own staging folder.
                Dim StgDir As String = Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString)
                Directory.CreateDirectory(StgDir)
                GenCompression.DecompressZip(FilNam, StgDir)                                'Unzip file to Staging Area
                Dim StrNam As String = Path.GetFileNameWithoutExtension(FilNam)             'Table Name
                Dim StrXml As String = StgDir & "\datafile.xml"                             'Data File
                Dim StrSch As String = StgDir & "\datafile.xsd"                             'Schema File
                OutTbl = New DataTable
                DataGridInit(OutTbl)                                                        'Create default Grid Datatable Columns
                ' DTD processing is prohibited and no resolver is set, so the reader does not load
                ' DTDs or external resources.
                Dim XmlSet As New XmlReaderSettings With {.DtdProcessing = DtdProcessing.Prohibit, .XmlResolver = Nothing}
                Using XmlRdr As XmlReader = XmlReader.Create(StrXml, XmlSet)
                    ' DataGridInit names this table "DescKeys", the same name ActTbl carries into
                    ' DataGridSave's WriteXml. Row elements in a saved .dkz therefore match this
                    ' table, and their child elements fill the columns with matching names.
                    OutTbl.ReadXml(XmlRdr)
                End Using
                Directory.Delete(StgDir, True)                                              'Delete Staging Area

            Case ".XLSX"
                Dim WrkSet As DataSet = New DataSet
                SupExtDataTable.LoadXLSx(WrkSet, FilNam)
                OutTbl = WrkSet.Tables(0)

        End Select

        Return OutTbl
    End Function

    ''' <summary>
    ''' Writes the rows of a table into the active drawing's key sets, matching by group and code. A
    ''' table without both Group and Code columns is ignored. Existing sets and keys are first
    ''' indexed by upper-cased names. Each row then finds or creates its set and key, and sets the
    ''' code, format, and any optional column whose name resolves in the active drawing. The caller
    ''' must refill the grid to see the result.
    ''' </summary>
    Sub DataGridMerge(DatTbl As DataTable)
        If DatTbl IsNot Nothing Then
            If DatTbl.Columns.Contains("Group") AndAlso DatTbl.Columns.Contains("Code") Then
                WrkGrd.SuspendLayout()
                ' Adding rows is turned off during the merge and turned back on at the end.
                WrkGrd.AllowUserToAddRows = False
                Dim StrTmr As Date = Now                                       'Benchmark Start
                SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Evaluating (" & DatTbl.Rows.Count & ") Rows of Data ... ", False)
                SupGenSystem.DoEvents()
                Dim CivDoc As CivilDocument = CivilDocument.GetCivilDocument(SupExtDatabase.ActDbs)
                Dim LayDat As Dictionary(Of String, ObjectId) = SupExtDatabase.LayerNameReference(SupExtDatabase.ActDbs)   'Layer ID by Name
                Dim StyDat As Dictionary(Of String, ObjectId) = CivCommon.PointStyleReference(CivDoc)
                Dim LabDat As Dictionary(Of String, ObjectId) = CivCommon.PointLabelReference(CivDoc)
                Dim WrkSet As PointDescriptionKeySetCollection = PointDescriptionKeySetCollection.GetPointDescriptionKeySets(SupExtDatabase.ActDbs)     'Get the collection of description keys from the drawing
                ' Both dictionaries ignore case and are keyed by upper-cased text, so "Trees" and
                ' "TREES" count as the same group.
                Dim DwgGrp As New Dictionary(Of String, ObjectId)(StringComparer.OrdinalIgnoreCase) 'Description Key Groups
                Dim DwgKey As New Dictionary(Of String, ObjectId)(StringComparer.OrdinalIgnoreCase) 'Description Key DescKey (code)

                For Each Entity As ObjectId In WrkSet                           'Iterate through the KeySets in drawing
                    Using WrkObj As PointDescriptionKeySet = Entity.GetObject(OpenMode.ForRead)
                        DwgGrp.Add(WrkObj.Name.ToUpper, WrkObj.ObjectId)
                        For Each DesKey As ObjectId In WrkObj.GetPointDescriptionKeyIds   'Iterate through the Keys (Codes)
                            Using WrkKey As PointDescriptionKey = DesKey.GetObject(OpenMode.ForRead)
                                ' A key's lookup text joins group and code with a bar, for example
                                ' "SURVEY|TR*".
                                DwgKey.Add(WrkObj.Name.ToUpper & "|" & WrkKey.Code.ToUpper, WrkKey.ObjectId)
                            End Using
                        Next
                    End Using
                Next

                For Each WrkRow As DataRow In DatTbl.Rows
                    Dim GrpNam As String = CStr(WrkRow.Item("Group"))
                    Dim CodKey As String = CStr(WrkRow.Item("Code"))
                    Dim GrpRef As ObjectId = ObjectId.Null
                    Dim CodRef As ObjectId = ObjectId.Null
                    ' For example, Group "Survey" and Code "tr*" give FltKey "SURVEY|TR*", and the
                    ' split gives "SURVEY" and "TR*".
                    Dim FltKey As String = GrpNam.ToUpper & "|" & CodKey.ToUpper
                    Dim SplKey As List(Of String) = New List(Of String)(FltKey.Split("|"c))
                    If DwgGrp.ContainsKey(SplKey(0)) = False Then                       'Create new group if not exits
                        ' A new set is created under the upper-cased name, so a row with Group
                        ' "Survey" adds a set named "SURVEY".
                        GrpRef = WrkSet.Add(SplKey(0))                                  'Add the group to the collection
                        DwgGrp.Add(SplKey(0), GrpRef)                                   'Add Name to dictionary
                    Else
                        GrpRef = DwgGrp(SplKey(0))                                      'Get name reference from dictionary
                    End If
                    Using DesSet As PointDescriptionKeySet = GrpRef.GetObject(OpenMode.ForWrite)    'Open the Description Key Set
                        If DwgKey.ContainsKey(FltKey) = False Then                      'Doesnt Exist in drawing
                            ' A new key is also created under its upper-cased code; the assignment
                            ' of Code below restores the row's own letter case.
                            CodRef = DesSet.Add(SplKey(1))                              'Add to current row - new record
                            DwgKey.Add(FltKey, CodRef)                                  'Add to dictionary
                        Else
                            CodRef = DesSet(SplKey(1))                                  'Get existing record
                        End If
                        Using DesKey As PointDescriptionKey = CodRef.GetObject(OpenMode.ForWrite)
                            DesKey.Code = CodKey
                            ' The optional columns are applied only when present, not empty per
                            ' IsValid, and found in the active drawing. Only the ids are set here;
                            ' the Apply flags are left as they are.
                            If DatTbl.Columns.Contains("PointStyle") Then
                                If SupExtStrings.IsValid(WrkRow.Item("PointStyle").ToString) Then
                                    If StyDat.ContainsKey(WrkRow.Item("PointStyle")) Then DesKey.StyleId = StyDat(WrkRow.Item("PointStyle"))
                                End If
                            End If
                            If DatTbl.Columns.Contains("LabelStyle") Then
                                If SupExtStrings.IsValid(WrkRow.Item("LabelStyle").ToString) Then
                                    If LabDat.ContainsKey(WrkRow.Item("LabelStyle")) Then DesKey.LabelStyleId = LabDat(WrkRow.Item("LabelStyle"))
                                End If
                            End If
                            DesKey.Format = WrkRow.Item("Format")
                            If DatTbl.Columns.Contains("Layer") Then
                                If SupExtStrings.IsValid(WrkRow.Item("Layer").ToString) Then
                                    Dim LayStr As String = WrkRow.Item("Layer")
                                    If LayDat.ContainsKey(LayStr) Then DesKey.LayerId = LayDat(LayStr)
                                End If
                            End If
                            If DatTbl.Columns.Contains("Scale") Then
                                If SupExtStrings.IsValid(WrkRow.Item("Scale").ToString) Then
                                    ' The value is taken as it stands in the row.
                                    DesKey.ScaleParameter = WrkRow.Item("Scale")
                                End If
                            End If
                        End Using
                    End Using
                Next
                CivDoc.Dispose()
                ' The new row placeholder is available again, and the elapsed time is echoed.
                WrkGrd.AllowUserToAddRows = True
                SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Evaluating (" & DatTbl.Rows.Count & ") Rows of Data ... " & Now.Subtract(StrTmr).TotalSeconds.ToString("0.0000 Seconds"), True)
                SupGenSystem.DoEvents()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns True only when a file was written. A .dkz file is a zip of the table's XML schema
    ''' and data, built in a temporary folder. For .xlsx, the result of SaveXLSx is returned. Any
    ''' other extension returns False and echoes nothing.
    ''' </summary>
    Function DataGridSave(FilNam As String)
        Dim OutSts As Boolean = False

        Select Case Path.GetExtension(FilNam).ToUpper
            Case ".DKZ"
                Dim StgDir As String = Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString)
                Directory.CreateDirectory(StgDir)
                Dim StrXml As String = StgDir & "\datafile.xml"                                          'Data File
                Dim StrSch As String = StgDir & "\datafile.xsd"                                          'Schema File
                ' The copy has ActTbl's schema and rows in table order, so the file follows the
                ' order in which the rows were loaded, not the grid's sort.
                Dim WrkTbl As DataTable = ActTbl.Copy()
                WrkTbl.WriteXmlSchema(StrSch)
                WrkTbl.WriteXml(StrXml)
                GenCompression.CompressZip(StgDir, FilNam)                                               'Zip Staging Area to file
                Directory.Delete(StgDir, True)                                                           'Delete Staging Area
                OutSts = True

            Case ".XLSX"
                Dim WrkSet As DataSet = New DataSet
                ' The DataSet is named after the current drawing.
                WrkSet.DataSetName = SupExtEditor.DwgName(SupExtEditor.ActEdt)    'From Drawing Name
                WrkSet.Tables.Add(ActTbl.Copy())                                  'Copy the Actives Table into the DataSet
                OutSts = SupExtDataTable.SaveXLSx(WrkSet, FilNam, True)
                WrkSet.Clear()
                WrkSet.Dispose()
        End Select

        If OutSts = True Then SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Export FIle: [" & FilNam & "] Created", True)
        Return OutSts
    End Function

    ''' <summary>
    ''' Rebuilds ActTbl's rows from the drawing while keeping its columns, then sorts and rebinds.
    ''' Ids are turned into names with lookup dictionaries. Point and label styles show
    ''' "&lt;default&gt;" unless the key's Apply flag is set and the id is found. Layer is blank
    ''' when the lookup fails. Scale is filled only when ApplyScaleParameter is set. Handle gets the
    ''' hex handle. IsInit is held True throughout so the bulk changes are not written back.
    ''' </summary>
    Sub DataGridFill()
        IsInit = True
        ActTbl.Rows.Clear()
        WrkGrd.SuspendLayout()

        'Resource the ActTable with Point Description Keys and associated Properties
        Dim StrTmr As Date = Now                                       'Benchmark Start
        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Loading Keys in Current Drawing ... ", False)
        SupGenSystem.DoEvents()
        Dim WrkDoc As CivilDocument = CivilDocument.GetCivilDocument(SupExtDatabase.ActDbs)
        Dim LayDct As Dictionary(Of ObjectId, String) = SupExtDatabase.LayerNameDictionary(SupExtDatabase.ActDbs)      'Layer Name by ID
        Dim PstDct As Dictionary(Of ObjectId, String) = CivCommon.PointStyleDictionary(WrkDoc)
        Dim PlbDct As Dictionary(Of ObjectId, String) = CivCommon.PointLabelDictionary(WrkDoc)
        Dim WrkEnu As PointDescriptionKeySetCollection = PointDescriptionKeySetCollection.GetPointDescriptionKeySets(SupExtDatabase.ActDbs)     'Get the collection of DK Set entities
        For Each EttEnu As ObjectId In WrkEnu
            Using EttGrp As PointDescriptionKeySet = EttEnu.GetObject(OpenMode.ForRead)                     'For each DK Group, check for keys
                For Each EttKey As ObjectId In EttGrp.GetPointDescriptionKeyIds
                    If EttKey.IsErased = False Then                                                         'for undoed command
                        Using DscKey As PointDescriptionKey = EttKey.GetObject(OpenMode.ForRead)
                            Dim WrkRow As DataRow = ActTbl.Rows.Add()
                            WrkRow.Item(0) = True                                 'groups selected
                            WrkRow.Item(GrpCol) = EttGrp.Name
                            WrkRow.Item(CodCol) = DscKey.Code
                            WrkRow.Item(PstCol) = "<default>"
                            ' In this nested single-line If, the dictionary is consulted only when
                            ' ApplyStyleId is True; the label style line below works the same way.
                            If DscKey.ApplyStyleId = True Then If PstDct.ContainsKey(DscKey.StyleId) Then WrkRow.Item(PstCol) = PstDct(DscKey.StyleId)
                            WrkRow.Item(LstCol) = "<default>"
                            If DscKey.ApplyLabelStyleId = True Then If PlbDct.ContainsKey(DscKey.LabelStyleId) Then WrkRow.Item(LstCol) = PlbDct(DscKey.LabelStyleId)
                            WrkRow.Item(FmtCol) = DscKey.Format
                            If DscKey.ApplyLayerId = True Then                                                'Layer Assigned
                                Try
                                    ' A layer id missing from the dictionary throws, and the catch
                                    ' leaves the cell blank.
                                    WrkRow.Item(LayCol) = LayDct(DscKey.LayerId)
                                Catch ex As Exception
                                    WrkRow.Item(LayCol) = ""
                                End Try
                            End If
                            ' Only the scale parameter is shown here; a key that applies a fixed
                            ' scale factor leaves Scale empty.
                            If DscKey.ApplyScaleParameter = True Then WrkRow.Item(SclCol) = DscKey.ScaleParameter()
                            ' The handle value is written as uppercase hex with no prefix; for
                            ' example, 675 becomes "2A3".
                            WrkRow.Item(HndCol) = DscKey.ObjectId.Handle.Value.ToString("X")
                        End Using
                    End If
                Next
            End Using
        Next
        WrkDoc.Dispose()
        DataGridSort()                                 'Display Grid, sorted
        ' Handle is made read-only after the rebind, so users cannot retarget a row.
        WrkGrd.Columns(HndCol).ReadOnly = True
        WrkGrd.AutoResizeColumns()
        WrkGrd.ResumeLayout()
        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Loading Keys in Current Drawing ... " & Now.Subtract(StrTmr).TotalSeconds.ToString("0.0000 Seconds"), True)
        SupGenSystem.DoEvents()


        ' RowCount includes the grid's new-row placeholder, so one is subtracted. With 12 keys,
        ' RowCount is 13, and the status reads "(12) Description Keys".
        StaLbl.Text = "(" & WrkGrd.RowCount - 1 & ") Description Keys"  'Adjust status
        WrkGrd.CurrentCell = Nothing
        IsInit = False
    End Sub

    ''' <summary>
    ''' ActVue becomes the table's DefaultView, sorted by Group and then by Code, both ascending.
    ''' Rebinding the grid to it shows the rows in that order while ActTbl keeps its own row order.
    ''' </summary>
    Sub DataGridSort()
        ActVue = ActTbl.DefaultView
        ActVue.Sort = "Group ASC, Code ASC"
        WrkGrd.DataSource = ActVue                'Reassign WorkVue Connection
    End Sub

#End Region

End Class
