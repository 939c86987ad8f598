Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput

Public Class ObjDataProp

    Private OidLst As List(Of ObjectId)
    Private ObjKey As String = "ObjDatPrp"

    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click

        If WrkGrd.RowCount > 0 Then

            Dim AutoCommit As Boolean = False

            Using Tx As Transaction = Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction

                ' The progress total matches the number of selected objects, with one bump per
                ' object.
                ActEdt.ProgressInit("Processing:", OidLst.Count)

                For Each Oid As ObjectId In OidLst
                    Dim Ent As Entity = Oid.GetObject(OpenMode.ForWrite)
                    ActEdt.ProgressBump()
                Next

                ActEdt.ProgressStop()

                ' Disposing the transaction without Commit rolls back everything opened for write
                ' in the loop.
                If AutoCommit Then Tx.Commit()

            End Using

            Me.Close()

        Else

            MsgBox("Nothing to Do!", vbOKOnly Or vbExclamation, Me.Text)

        End If

    End Sub

    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click

        Me.Close()

    End Sub

    Private Sub FilLod_Click(sender As Object, e As EventArgs) Handles FilLod.Click

        WrkGrd.FileLoad("EntData Property Exchange (*.opx)", "")

    End Sub

    Private Sub FilSav_Click(sender As Object, e As EventArgs) Handles FilSav.Click

        WrkGrd.FileSave("EntData Property Exchange (*.opx)")

    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        If ActEdt.DarkTheme() Then CType(Me, Control).SetDark()

        Using Tx As Transaction = ActDbs.TransactionManager.StartTransaction

            Dim TblNams As List(Of String) = EntityData.GetTables(ObjectId.Null)

            TblNam.Items.AddRange(TblNams.ToArray)

            Tx.Commit()

        End Using

        ' Setting the index raises SelectedIndexChanged, which fills the grid's combo lists. With
        ' no tables the lists stay empty.
        If TblNam.Items.Count > 0 Then TblNam.SelectedIndex = 0

        ' OK stays disabled until a selection succeeds, so OidLst is set before Accept_Click reads
        ' it.
        Accept.Enabled = False

        Me.KeyPreview = True

    End Sub

    Private Sub RowAdd_Click(sender As Object, e As EventArgs) Handles RowAdd.Click

        WrkGrd.RowAdd()

    End Sub

    Private Sub RowDel_Click(sender As Object, e As EventArgs) Handles RowDel.Click

        WrkGrd.RowDelete()

    End Sub

    Private Sub SelObj_Click(sender As Object, e As EventArgs) Handles SelObj.Click

        ' The form is hidden so the user can pick in the drawing. It is shown again whatever the
        ' prompt status.
        ActEdt.FormHide(Me, False)

        ActEdt.WriteMessage(vbLf & "DS> Select Objects ...")

        Dim SelFltLst As New List(Of TypedValue)
        ' The "*" wildcard on the start code lets any entity type pass the filter.
        SelFltLst.Add(New TypedValue(DxfCode.Start, "*"))

        Dim SelFlt As New SelectionFilter(SelFltLst.ToArray)
        Dim SelRes As PromptSelectionResult = ActEdt.GetSelection(SelFlt)

        If SelRes.Status = PromptStatus.OK Then
            ' A new selection replaces the previous one. A cancelled prompt keeps the earlier
            ' list.
            OidLst = New List(Of ObjectId)(SelRes.Value.GetObjectIds)
            Accept.Enabled = True
        End If

        ActEdt.FormShow(Me, False)

    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click

        ActEdt.ShowHelp(ObjKey)

    End Sub

    Private Sub TblNam_SelectedIndexChanged(sender As Object, e As EventArgs) Handles TblNam.SelectedIndexChanged

        FillDataGrid()

    End Sub

    Private Sub TbrPrt_Click(sender As Object, e As EventArgs) Handles TbrPrt.Click

        WrkGrd.SendToBrowser()

    End Sub

    ''' <summary>
    ''' Committing on every dirty change makes a combo box choice take effect at once, not only when
    ''' the cell loses focus.
    ''' </summary>
    Private Sub WrkGrd_CurrentCellDirtyStateChanged(sender As Object, e As EventArgs) Handles WrkGrd.CurrentCellDirtyStateChanged

        If WrkGrd.IsCurrentCellDirty Then

            WrkGrd.CommitEdit(DataGridViewDataErrorContexts.Commit)

        End If

    End Sub

    Private Sub WrkGrd_RowsAdded(sender As Object, e As DataGridViewRowsAddedEventArgs) Handles WrkGrd.RowsAdded

        ' The table choice is locked while pairings exist, because changing the table runs
        ' FillDataGrid, which clears every row.
        TblNam.Enabled = IIf(WrkGrd.RowCount = 0, True, False)

    End Sub

    Private Sub WrkGrd_RowsRemoved(sender As Object, e As DataGridViewRowsRemovedEventArgs) Handles WrkGrd.RowsRemoved

        TblNam.Enabled = IIf(WrkGrd.RowCount = 0, True, False)

    End Sub

    Private Sub FillDataGrid()

        WrkGrd.Rows.Clear()

        Using Tx As Transaction = ActDbs.TransactionManager.StartTransaction

            Dim TblNams As List(Of String) = EntityData.GetTables(ObjectId.Null)

            Using EntDats As DataGridViewComboBoxColumn = WrkGrd.Columns("_EntData")

                EntDats.Items.Clear()

                For Each TblNam As String In TblNams

                    EntDats.Items.Add(TblNam)

                Next

            End Using

            Tx.Commit()

        End Using

        Using Prps As DataGridViewComboBoxColumn = WrkGrd.Columns("_Property")

            Prps.Items.Clear()

            Prps.Items.AddRange({"Color",
                                 "Diameter",
                                 "Elevation",
                                 "EndPointZ",
                                 "Layer",
                                 "Length2D",
                                 "Length3D",
                                 "Linetype",
                                 "NodeZ",
                                 "Radius",
                                 "StartPointZ",
                                 "Thickness"})

        End Using

    End Sub

End Class
