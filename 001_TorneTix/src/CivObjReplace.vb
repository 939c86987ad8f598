' Finds a text string and replaces it in the names and descriptions of the active drawing's Civil
' 3D objects, with checkboxes choosing which object kinds and which of the two fields are touched.
' The Preview click opens one transaction, edits every matching object through ObjectCheckAdd, and
' logs each change as a grid row. Accept commits that transaction and Cancel aborts it, so nothing
' is kept until Accept. The checkbox states are read from the registry on load and written back on
' close.
Option Compare Text
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.DatabaseServices

Public Class CivObjReplace
    ''' <summary>
    ''' Started on the first Preview click and kept open for the life of the form. Every later click
    ''' edits objects inside this same transaction.
    ''' </summary>
    Private TrnAct As Transaction = Nothing
    ''' <summary>
    ''' Registry subkey for the saved toggles, and also the help topic key passed to ShowHelp.
    ''' </summary>
    Private ObjKey As String = "CivObjRep"

    ''' <summary>
    ''' Grid rows are only added while TrnAct is open, so a non-empty grid means there is a
    ''' transaction to commit.
    ''' </summary>
    Private Sub Accept_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Accept.Click
        If PrcGrd.Rows.Count > 0 Then
            TrnAct.Commit()
            Me.Close()
        Else
            MsgBox("No Rows To Change, Nothing To Do",
                   MsgBoxStyle.Exclamation, Me.Text)
        End If
    End Sub
    Private Sub Cancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Cancel.Click
        ' Cancel can be pressed before any Preview, when no transaction exists yet.
        If TrnAct IsNot Nothing Then TrnAct.Abort()
        Me.Close()
    End Sub

    ''' <summary>
    ''' Runs after Commit or Abort, and also when the form is closed by Escape or the title bar. In
    ''' that last case the transaction is disposed without a commit, and AutoCAD then discards the
    ''' pending edits.
    ''' </summary>
    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        TrnAct?.Dispose()
        RegPutValue("C3DTools", ObjKey, "PrcAli", PrcAli.Checked)
        RegPutValue("C3DTools", ObjKey, "PrcAss", PrcAss.Checked)
        RegPutValue("C3DTools", ObjKey, "PrcCor", PrcCor.Checked)
        RegPutValue("C3DTools", ObjKey, "PrcInt", PrcInt.Checked)
        RegPutValue("C3DTools", ObjKey, "PrcPip", PrcPip.Checked)
        RegPutValue("C3DTools", ObjKey, "PrcSit", PrcSit.Checked)
        RegPutValue("C3DTools", ObjKey, "PrcSub", PrcSub.Checked)
        RegPutValue("C3DTools", ObjKey, "PrcSur", PrcSur.Checked)
        RegPutValue("C3DTools", ObjKey, "PrcSuc", PrcSuc.Checked)
        RegPutValue("C3DTools", ObjKey, "IncNam", IncNam.Checked)
        RegPutValue("C3DTools", ObjKey, "IncDes", IncDes.Checked)
    End Sub
    ''' <summary>
    ''' Only reaches the form because Load sets KeyPreview, which lets the form see keys before the
    ''' focused control does.
    ''' </summary>
    Private Sub MainForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then Me.Close()
    End Sub
    Private Sub MainForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        If DarkTheme(ActEdt) = True Then SetDark(Me)
        If Not Debugger.IsAttached Then Me.Text = "C3DTools " & Me.Text
        ' Every toggle defaults to on when nothing is saved, except IncDes.
        PrcAli.Checked = CBool(RegGetValue("C3DTools", ObjKey, "PrcAli", True))
        PrcAss.Checked = CBool(RegGetValue("C3DTools", ObjKey, "PrcAss", True))
        PrcCor.Checked = CBool(RegGetValue("C3DTools", ObjKey, "PrcCor", True))
        PrcInt.Checked = CBool(RegGetValue("C3DTools", ObjKey, "PrcInt", True))
        PrcPip.Checked = CBool(RegGetValue("C3DTools", ObjKey, "PrcPip", True))
        PrcSit.Checked = CBool(RegGetValue("C3DTools", ObjKey, "PrcSit", True))
        PrcSub.Checked = CBool(RegGetValue("C3DTools", ObjKey, "PrcSub", True))
        PrcSur.Checked = CBool(RegGetValue("C3DTools", ObjKey, "PrcSur", True))
        PrcSuc.Checked = CBool(RegGetValue("C3DTools", ObjKey, "PrcSuc", True))
        IncNam.Checked = CBool(RegGetValue("C3DTools", ObjKey, "IncNam", True))
        IncDes.Checked = CBool(RegGetValue("C3DTools", ObjKey, "IncDes", False))
        If Debugger.IsAttached = True Then
            FndStr.Text = "Pile"
            RepStr.Text = "Stockpile"
        End If
        ' Accept stays disabled until a Preview run has logged at least one change.
        Accept.Enabled = False
        Me.KeyPreview = True
    End Sub

    Private Sub PrcChg_Click(ByVal sender As Object, ByVal e As EventArgs) Handles PrcChg.Click
        ' Nothing is done unless at least one field toggle is on and both text boxes pass IsValid.
        If IncNam.Checked = True Or IncDes.Checked = True Then
            If IsValid(FndStr.Text) = True And IsValid(RepStr.Text) = True Then
                ' Reusing the open transaction means a second click runs over values already
                ' changed by the first. With Find "Pile" and Replace "Stockpile", "Pile A" becomes
                ' "Stockpile A" on the first click, then "StockStockpile A" on the second, adding
                ' another grid row.
                If TrnAct Is Nothing Then
                    TrnAct = ActDbs.TransactionManager.StartTransaction
                End If
                Dim CivDoc As CivilDocument = CivilApplication.ActiveDocument
                If PrcAli.Checked = True Then
                    For Each ObjId As ObjectId In CivDoc.GetAlignmentIds
                        ' Opened for write inside TrnAct, so the assignments stay pending until
                        ' Commit or Abort.
                        Dim Alm As Alignment = ObjId.GetObject(OpenMode.ForWrite)
                        ' ObjectCheckAdd hands back the old value when its toggle is off or there
                        ' is no match, so Name and Description are always reassigned, often to the
                        ' same text. The type name passed through SplitLast fills the grid's first
                        ' column.
                        Alm.Name = ObjectCheckAdd(SplitLast(Alm.GetType.ToString, "."),
                                                  Alm.Name, IncNam)
                        Alm.Description =
                            ObjectCheckAdd(SplitLast(Alm.GetType.ToString, "."),
                                           Alm.Description, IncDes)
                    Next
                End If
                If PrcAss.Checked = True Then
                    For Each ObjId As ObjectId In CivDoc.AssemblyCollection
                        Dim Assy As Assembly = ObjId.GetObject(OpenMode.ForWrite)
                        Assy.Name = ObjectCheckAdd(SplitLast(Assy.GetType.ToString, "."),
                                                   Assy.Name, IncNam)
                        Assy.Description =
                            ObjectCheckAdd(SplitLast(Assy.GetType.ToString, "."),
                                           Assy.Description, IncDes)
                    Next
                End If
                If PrcCor.Checked = True Then
                    For Each ObjId As ObjectId In CivDoc.CorridorCollection
                        Dim Cord As Corridor = ObjId.GetObject(OpenMode.ForWrite)
                        Cord.Name = ObjectCheckAdd(SplitLast(Cord.GetType.ToString, "."),
                                                   Cord.Name, IncNam)
                        Cord.Description =
                            ObjectCheckAdd(SplitLast(Cord.GetType.ToString, "."),
                                           Cord.Description, IncDes)
                    Next
                End If
                If PrcInt.Checked = True Then
                    For Each ObjId As ObjectId In CivDoc.GetIntersectionIds
                        Dim Inter As Intersection = ObjId.GetObject(OpenMode.ForWrite)
                        Inter.Name = ObjectCheckAdd(SplitLast(Inter.GetType.ToString, "."),
                                                    Inter.Name, IncNam)
                        Inter.Description =
                            ObjectCheckAdd(SplitLast(Inter.GetType.ToString, "."),
                                           Inter.Description, IncDes)
                    Next
                End If
                If PrcPip.Checked = True Then
                    For Each ObjId As ObjectId In CivDoc.GetPipeNetworkIds
                        Dim Ntw As Network = ObjId.GetObject(OpenMode.ForWrite)
                        Ntw.Name = ObjectCheckAdd(SplitLast(Ntw.GetType.ToString, "."),
                                                  Ntw.Name, IncNam)
                        Ntw.Description =
                            ObjectCheckAdd(SplitLast(Ntw.GetType.ToString, "."),
                                           Ntw.Description, IncDes)
                    Next
                End If
                If PrcSit.Checked = True Then
                    For Each ObjId As ObjectId In CivDoc.GetSiteIds
                        Dim Site As Site = ObjId.GetObject(OpenMode.ForWrite)
                        Site.Name = ObjectCheckAdd(SplitLast(Site.GetType.ToString, "."),
                                                   Site.Name, IncNam)
                        Site.Description =
                            ObjectCheckAdd(SplitLast(Site.GetType.ToString, "."),
                                           Site.Description, IncDes)
                    Next
                End If
                If PrcSub.Checked = True Then
                    For Each ObjId As ObjectId In CivDoc.SubassemblyCollection
                        Dim SubAs As Subassembly = ObjId.GetObject(OpenMode.ForWrite)
                        SubAs.Name = ObjectCheckAdd(SplitLast(SubAs.GetType.ToString, "."),
                                                    SubAs.Name, IncNam)
                        SubAs.Description =
                            ObjectCheckAdd(SplitLast(SubAs.GetType.ToString, "."),
                                           SubAs.Description, IncDes)
                    Next
                End If
                If PrcSur.Checked = True Then
                    For Each ObjId As ObjectId In CivDoc.GetSurfaceIds
                        ' Fully qualified because both imported DatabaseServices namespaces
                        ' declare a Surface type.
                        Dim Surf As Autodesk.Civil.DatabaseServices.Surface = ObjId.GetObject(OpenMode.ForWrite)
                        Surf.Name = ObjectCheckAdd(SplitLast(Surf.GetType.ToString, "."),
                                                   Surf.Name, IncNam)
                        Surf.Description =
                            ObjectCheckAdd(SplitLast(Surf.GetType.ToString, "."),
                                           Surf.Description, IncDes)
                        ' Boundary and breakline renaming only happens for surfaces already being
                        ' processed, because this toggle is checked inside the PrcSur loop.
                        If PrcSuc.Checked = True Then
                            If Surf.BoundariesDefinition.Count > 0 Then
                                For i As Int32 = 0 To Surf.BoundariesDefinition.Count - 1
                                    ' Boundaries only have their Name changed, and that is
                                    ' governed by the IncNam toggle.
                                    Dim Bnd As SurfaceOperationAddBoundary =
                                        Surf.BoundariesDefinition.Item(i)
                                    Bnd.Name =
                                        ObjectCheckAdd(SplitLast(Bnd.GetType.ToString, "."),
                                                       Bnd.Name, IncNam)
                                Next
                            End If
                            ' Only TIN surfaces are cast here to reach their breakline
                            ' definitions. Other surface types get boundary processing only.
                            If TypeOf Surf Is TinSurface Then
                                Dim Tin As TinSurface = Surf
                                If Tin.BreaklinesDefinition.Count > 0 Then
                                    For i As Int32 = 0 To Tin.BreaklinesDefinition.Count - 1
                                        Dim Brk As SurfaceOperationAddBreakline =
                                            Tin.BreaklinesDefinition.Item(i)
                                        ' Breakline descriptions are controlled by the IncNam
                                        ' toggle, not IncDes, so their grid rows carry the name
                                        ' toggle's label.
                                        Brk.Description =
                                            ObjectCheckAdd(SplitLast(Brk.GetType.ToString, "."),
                                                       Brk.Description, IncNam)
                                    Next
                                End If
                            End If
                        End If
                    Next
                End If
                ' Clearing CurrentCell removes the grid's selection highlight. Once enabled,
                ' Accept stays enabled for later clicks.
                If PrcGrd.Rows.Count > 0 Then
                    PrcGrd.CurrentCell = Nothing
                    Accept.Enabled = True
                End If
            Else
                MsgBox("Find and/or Replace Fields Empty",
                       MsgBoxStyle.Exclamation, Me.Text)
            End If
        Else
            MsgBox("Name/Description Toggles Off, Nothing To Do",
                   MsgBoxStyle.Exclamation, Me.Text)
        End If
    End Sub
    Private Sub ShoHlp_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ShoHlp.Click
        ShowHelp(ActEdt, ObjKey)
    End Sub

    ''' <summary>
    ''' Shared by every object type. It returns the value to store and, when a replacement happens,
    ''' records it as a grid row holding the type, the first four characters of the toggle's
    ''' caption, and the old and new text. That Substring call needs a caption of at least four
    ''' characters.
    ''' </summary>
    Private Function ObjectCheckAdd(ByVal ObjTyp As String, ByVal OldStr As String,
                                    ByRef IncTog As CheckBox) As String
        Dim NewStr As String = OldStr
        If IncTog.Checked = True Then
            ' The test upper-cases both sides. So Find "pile" matches "Stockpile Pad", and Replace
            ' then changes every occurrence in any case: "PILE pile" with Replace "Mound" becomes
            ' "Mound Mound".
            If OldStr.ToUpper.Contains(FndStr.Text.ToUpper) Then
                NewStr = Replace(OldStr, FndStr.Text, RepStr.Text)
                PrcGrd.Rows.Add(ObjTyp, IncTog.Text.Substring(0, 4),
                                OldStr, NewStr)
            End If
        End If
        Return NewStr
    End Function
End Class
