' A Windows form for pairing selected drawing objects with data tables and entity properties in a
' grid. On load it lists the table names in TblNam, and choosing a table refills the grid's two
' combo columns through FillDataGrid. SelObj_Click hides the form, takes a drawing selection into
' OidLst and enables Accept. Accept_Click then opens each selected entity for write inside one
' transaction, with progress feedback. The grid can also be saved to or loaded from .opx files,
' and it can be sent to a browser.
Imports System.Runtime.InteropServices
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime
Imports Microsoft.Win32

Public Class ObjDataProp

    ''' <summary>
    ''' Set only by a successful selection in SelObj_Click. Accept starts disabled and is enabled at
    ''' that same point, so Accept_Click never reaches this list before it is assigned.
    ''' </summary>
    Private OidLst As List(Of ObjectId)
    ''' <summary>
    ''' Key handed to ShowHelp to choose the help topic for this form.
    ''' </summary>
    Private ObjKey As String = "ObjDatPrp"

    Private Sub Accept_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Accept.Click
        ' With an empty grid, a message is shown and the form stays open.
        If WrkGrd.RowCount > 0 Then
            Dim ChgNeeded As Boolean = False
            Dim CurDbs As Database = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database
            Using CurTrn As Transaction = CurDbs.TransactionManager.StartTransaction
                ' The progress total equals OidLst.Count and is bumped once per id. For example,
                ' 40 selected objects give 40 bumps.
                ProgressInit(ActEdt, "Processing:", OidLst.Count)
                For Each CurOid As ObjectId In OidLst
                    Dim CurEnt As Entity = CurOid.GetObject(OpenMode.ForWrite)
                    ProgressBump(ActEdt)
                Next
                ProgressStop(ActEdt)
                ' The transaction is committed only when ChgNeeded is True. Otherwise the Using
                ' block disposes it uncommitted, and AutoCAD discards anything done through it.
                If ChgNeeded = True Then CurTrn.Commit()
            End Using
            Me.Close()
        Else
            MsgBox("Nothing to Do!", vbExclamation, Me.Text)
        End If
    End Sub

    Private Sub Cancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub

    Private Sub FilLod_Click(ByVal sender As Object, ByVal e As EventArgs) Handles FilLod.Click
        FileLoad(WrkGrd, "EntData Property Exchange (*.opx)", "")
    End Sub

    Private Sub FilSav_Click(ByVal sender As Object, ByVal e As EventArgs) Handles FilSav.Click
        FileSave(WrkGrd, "EntData Property Exchange (*.opx)")
    End Sub

    Private Sub MainForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' The form takes the dark theme only when the editor reports one.
        If DarkTheme(ActEdt) = True Then SetDark(Me)
        Using Trn As Transaction = ActDbs.TransactionManager.StartTransaction
            Dim LstTbl As List(Of String) = EntityData.GetTables(ObjectId.Null)
            TblNam.Items.AddRange(LstTbl.ToArray)
            Trn.Commit()
        End Using
        ' Setting index 0 raises SelectedIndexChanged, which fills the grid's combo columns. With
        ' no tables this does not happen.
        If TblNam.Items.Count > 0 Then TblNam.SelectedIndex = 0
        Accept.Enabled = False
        Me.KeyPreview = True
    End Sub

    Private Sub RowAdd_Click(ByVal sender As Object, ByVal e As EventArgs) Handles RowAdd.Click
        SupExtDataGrid.RowAdd(WrkGrd)
    End Sub

    Private Sub RowDel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles RowDel.Click
        SupExtDataGrid.RowDelete(WrkGrd)
    End Sub

    Private Sub SelObj_Click(sender As Object, e As EventArgs) Handles SelObj.Click
        ' The form is hidden so the user can pick in the drawing. It is shown again below,
        ' whatever the prompt result.
        SupExtEditor.FormHide(ActEdt, Me, False)
        ActEdt.WriteMessage(vbLf & "DS> Select Objects ...")
        Dim SelFlt As SelectionFilter
        Dim TypVals As New List(Of TypedValue)
        ' A start-code wildcard of "*" matches every entity type, so the filter admits any object.
        TypVals.Add(New TypedValue(DxfCode.Start, "*"))
        SelFlt = New SelectionFilter(TypVals.ToArray)
        Dim SetPmt As PromptSelectionResult = ActEdt.GetSelection(SelFlt)
        ' A cancel or any other non-OK status leaves the earlier OidLst and Accept state
        ' untouched.
        Select Case SetPmt.Status
            Case PromptStatus.OK
                OidLst = New List(Of ObjectId)(SetPmt.Value.GetObjectIds)
                Accept.Enabled = True
        End Select
        SupExtEditor.FormShow(ActEdt, Me, False)
    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        SupExtEditor.ShowHelp(ActEdt, ObjKey)
    End Sub

    Private Sub TblNam_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles TblNam.SelectedIndexChanged
        FillDataGrid()
    End Sub


    Private Sub TbrPrt_Click(ByVal sender As Object, ByVal e As EventArgs) Handles TbrPrt.Click
        SendToBrowser(WrkGrd)
    End Sub

    Private Sub WrkGrd_CurrentCellDirtyStateChanged(ByVal sender As Object, ByVal e As EventArgs) Handles WrkGrd.CurrentCellDirtyStateChanged
        ' Committing at once makes a combo-box choice take effect before the cell loses focus.
        If WrkGrd.IsCurrentCellDirty = True Then WrkGrd.CommitEdit(DataGridViewDataErrorContexts.Commit)
    End Sub

    Private Sub WrkGrd_RowsAdded(sender As Object, e As DataGridViewRowsAddedEventArgs) Handles WrkGrd.RowsAdded
        ' The table choice is locked while rows exist, because changing it runs FillDataGrid,
        ' which clears the rows. Adding the first row disables TblNam, and removing the last row
        ' enables it again.
        TblNam.Enabled = IIf(WrkGrd.RowCount = 0, True, False)
    End Sub

    Private Sub WrkGrd_RowsRemoved(sender As Object, e As DataGridViewRowsRemovedEventArgs) Handles WrkGrd.RowsRemoved
        TblNam.Enabled = IIf(WrkGrd.RowCount = 0, True, False)
    End Sub

    Private Sub FillDataGrid()
        WrkGrd.Rows.Clear()
        Using CurTrn As Transaction = ActDbs.TransactionManager.StartTransaction
            Dim TblLst As List(Of String) = EntityData.GetTables(ObjectId.Null)
            ' The columns are found by name, so "_EntData" and "_Property" must exist on the grid.
            Dim ColCrt As DataGridViewComboBoxColumn = WrkGrd.Columns("_EntData")
                ColCrt.Items.Clear()
                For Each CurTbl As String In TblLst
                    ColCrt.Items.Add(CurTbl)
                Next
            CurTrn.Commit()
        End Using
        Dim ColPrp As DataGridViewComboBoxColumn = WrkGrd.Columns("_Property")
            ColPrp.Items.Clear()
            ' A fixed list of property names offered in each row's property combo.
            ColPrp.Items.AddRange("Color", "Diameter", "Elevation", "EndPointZ", "Layer", "Length2D", "Length3D", "Linetype", "NodeZ", "Radius", "StartPointZ", "Thickness")
    End Sub

End Class
