' A form that pairs fields of an object-data table with entity properties and copies values
' between them across a set of selected drawing objects. On load it lists the drawing's tables,
' and choosing a table fills the grid's field column and a fixed property list. Selecting objects
' stores their ids and enables Accept. Accept then opens every object in one transaction and runs
' each grid row through PrpGet or PrpSet, depending on the direction option, before closing the
' form. Pairings can be saved to and loaded from .opx files.
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

Public Class ObjDataProp

    ''' <summary>
    ''' Ids from the last successful selection. The list is Nothing until SelObj succeeds, which is
    ''' why Accept starts disabled.
    ''' </summary>
    Private OidLst As List(Of ObjectId)
    Private ObjKey As String = "ObjDatPrp"

    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click

        If WrkGrd.RowCount > 0 Then

            ' Every object is opened for write inside this single transaction, so changes are kept
            ' only if the loop finishes and Commit is reached.
            Using Tx As Transaction = Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction

                ActEdt.ProgressInit("Processing:", OidLst.Count)

                ' Each pairing row names a data field of the chosen table and an entity property;
                ' the radio buttons give the direction of the copy.
                For Each Oid As ObjectId In OidLst
                    ' The data is read once per object, so that all rows for that object update
                    ' the same dictionary before a single SetData writes it back.
                    Dim DatDic As Dictionary(Of String, String) = EntityData.GetData(Oid, TblNam.Text)
                    Dim Ent As Entity = Oid.GetObject(OpenMode.ForWrite)
                    For Each Row As DataGridViewRow In WrkGrd.Rows
                        Dim Fld As String = Row.Cells("_EntData").Value
                        Dim Prp As String = Row.Cells("_Property").Value
                        ' Rows with either cell blank, such as a freshly added row, are skipped
                        ' instead of failing.
                        If String.IsNullOrEmpty(Fld) OrElse String.IsNullOrEmpty(Prp) Then Continue For
                        If PrpObj.Checked Then
                            Dim Val As String = PrpGet(Ent, Prp)
                            ' PrpGet gives Nothing when the entity lacks the property, and the
                            ' field then keeps its existing value rather than being blanked.
                            If Val IsNot Nothing Then DatDic(Fld) = Val
                        ElseIf DatDic.ContainsKey(Fld) Then
                            ' Fields absent from this object's data leave the property untouched.
                            PrpSet(Ent, Prp, DatDic(Fld))
                        End If
                    Next
                    ' Data is written back only in the property-to-data direction; in the other
                    ' direction the dictionary is only read.
                    If PrpObj.Checked Then EntityData.SetData(Oid, TblNam.Text, DatDic)
                    ActEdt.ProgressBump()
                Next

                ActEdt.ProgressStop()

                Tx.Commit()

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

        If ActEdt.DarkTheme() Then Me.SetDark()

        Using Tx As Transaction = ActDbs.TransactionManager.StartTransaction

            Dim TblNams As List(Of String) = EntityData.GetTables(ObjectId.Null)

            TblNam.Items.AddRange(TblNams.ToArray)

            Tx.Commit()

        End Using

        ' Setting the index raises SelectedIndexChanged, which fills the grid's columns for the
        ' first table.
        If TblNam.Items.Count > 0 Then TblNam.SelectedIndex = 0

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

        ActEdt.FormHide(Me, False)

        ActEdt.WriteMessage(vbLf & "DS> Select Objects ...")

        Dim SelFltLst As New List(Of TypedValue)
        ' A start code of "*" matches every entity type, so the filter lets the whole selection
        ' through.
        SelFltLst.Add(New TypedValue(DxfCode.Start, "*"))

        Dim SelFlt As New SelectionFilter(SelFltLst.ToArray)
        Dim SelRes As PromptSelectionResult = ActEdt.GetSelection(SelFlt)

        If SelRes.Status = PromptStatus.OK Then
            ' A new selection replaces the earlier one rather than adding to it. A cancelled
            ' prompt keeps the old list and the Accept state.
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

    Private Sub WrkGrd_CurrentCellDirtyStateChanged(sender As Object, e As EventArgs) Handles WrkGrd.CurrentCellDirtyStateChanged

        If WrkGrd.IsCurrentCellDirty Then

            ' Combo box choices are committed at once, so the cell holds the picked value without
            ' waiting for the user to leave the cell.
            WrkGrd.CommitEdit(DataGridViewDataErrorContexts.Commit)

        End If

    End Sub

    Private Sub WrkGrd_RowsAdded(sender As Object, e As DataGridViewRowsAddedEventArgs) Handles WrkGrd.RowsAdded

        ' The table choice is locked while any pairing exists, because the field names in the rows
        ' belong to the selected table.
        TblNam.Enabled = IIf(WrkGrd.RowCount = 0, True, False)

    End Sub

    Private Sub WrkGrd_RowsRemoved(sender As Object, e As DataGridViewRowsRemovedEventArgs) Handles WrkGrd.RowsRemoved

        TblNam.Enabled = IIf(WrkGrd.RowCount = 0, True, False)

    End Sub

    ''' <summary>
    ''' The value of a listed property of the entity as text; Nothing when the entity has none.
    ''' </summary>
    Private Function PrpGet(Ent As Object, Prp As String) As String
        ' Ent is typed Object, so members are late-bound. A member the entity does not have
        ' throws, and the Catch turns that into Nothing.
        Try
            Select Case Prp
                Case "Color" : Return Ent.ColorIndex.ToString
                ' For example, a radius of 2.5 gives "5".
                Case "Diameter" : Return (Ent.Radius * 2).ToString
                Case "EndPointZ" : Return Ent.EndPoint.Z.ToString
                Case "StartPointZ" : Return Ent.StartPoint.Z.ToString
                Case "NodeZ" : Return Ent.Position.Z.ToString
                ' This is the length along the curve from its start up to its end parameter.
                Case "Length3D" : Return Ent.GetDistanceAtParameter(Ent.EndParam).ToString
                Case "Length2D"
                    ' Lines and 3D polylines are measured flat from their vertices; other curves lie flat.
                    Dim Pts As New List(Of Point3d)
                    If TypeOf Ent Is Line Then
                        Pts.AddRange({Ent.StartPoint, Ent.EndPoint})
                    ElseIf TypeOf Ent Is Polyline3d Then
                        ' Whole-number parameters are taken as vertices. For example, an EndParam
                        ' of 3 collects the points at 0, 1, 2 and 3.
                        For Par As Integer = 0 To CInt(Ent.EndParam) : Pts.Add(Ent.GetPointAtParameter(Par)) : Next
                    Else
                        Return Ent.GetDistanceAtParameter(Ent.EndParam).ToString
                    End If
                    ' Sums the XY distances between consecutive points. For example, a line from
                    ' (0,0,0) to (3,4,12) gives 5, while Length3D gives 13.
                    Return Enumerable.Range(1, Pts.Count - 1).Sum(Function(i) New Point2d(Pts(i).X, Pts(i).Y).GetDistanceTo(New Point2d(Pts(i - 1).X, Pts(i - 1).Y))).ToString
                ' Names without a case of their own, such as Elevation, Radius and Thickness, are
                ' read by name at run time.
                Case Else : Return CallByName(Ent, Prp, CallType.Get).ToString
            End Select
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sets a listed property of the entity from text; properties the entity lacks or cannot set are skipped.
    ''' </summary>
    Private Sub PrpSet(Ent As Object, Prp As String, Val As String)
        Try
            ' The text is converted once up front. Layer and Linetype ignore this number and use
            ' the raw text instead.
            Dim Num As Double = SupExtStrings.ToDouble(Val)
            Select Case Prp
                Case "Color" : Ent.ColorIndex = CInt(Num)
                ' For example, "10" sets the radius to 5.
                Case "Diameter" : Ent.Radius = Num / 2
                ' X and Y are kept and only Z is replaced, because the point is set as a whole.
                Case "EndPointZ" : Ent.EndPoint = New Point3d(Ent.EndPoint.X, Ent.EndPoint.Y, Num)
                Case "StartPointZ" : Ent.StartPoint = New Point3d(Ent.StartPoint.X, Ent.StartPoint.Y, Num)
                Case "NodeZ" : Ent.Position = New Point3d(Ent.Position.X, Ent.Position.Y, Num)
                Case "Layer", "Linetype" : CallByName(Ent, Prp, CallType.Let, Val)
                Case Else : CallByName(Ent, Prp, CallType.Let, Num)
            End Select
        Catch
        End Try
    End Sub

    Private Sub FillDataGrid()

        ' Existing pairings name fields of the previous table, so they are dropped before the new
        ' fields are listed.
        WrkGrd.Rows.Clear()

        Using Tx As Transaction = ActDbs.TransactionManager.StartTransaction

            Dim FldNams As List(Of String) = EntityData.GetFields(TblNam.Text)

            Dim EntDats As DataGridViewComboBoxColumn = WrkGrd.Columns("_EntData")

                EntDats.Items.Clear()

                For Each FldNam As String In FldNams

                    EntDats.Items.Add(FldNam)

                Next

            Tx.Commit()

        End Using

        Dim Prps As DataGridViewComboBoxColumn = WrkGrd.Columns("_Property")

            Prps.Items.Clear()

            ' These names must match a Case in PrpGet and PrpSet, or else be real entity
            ' properties reachable through CallByName.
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

    End Sub

End Class
