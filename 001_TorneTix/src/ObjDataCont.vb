' Dialog that copies values found inside closed boundary objects into the object data records
' attached to those boundaries. ObjSel collects the boundaries into BndLst. Accept then runs a
' polygon window selection for each boundary and turns each hit into TxtRec entries: block
' attributes, text, mtext or surface slope labels, depending on the chosen mode. Every entry whose
' name matches a data field is written into the object's data tables. Slope mode also averages the
' label slopes and can put per-label rows on the clipboard. The mode persists in the registry, and
' the field list order set by MovUpp and MovDnn decides which field each stacked text fills.
#Region "Imports"
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.Civil.DatabaseServices
Imports System.Text
#End Region

Public Class ObjDataCont
  ''' <summary>
  ''' Subkey under the C3DTools registry settings where the mode options are kept, and also the
  ''' topic passed to ShowHelp.
  ''' </summary>
  Private ObjKey As String = "ObjDatCon"
  ''' <summary>
  ''' Boundaries from the last successful ObjSel pick; while it is empty, Accept only shows a
  ''' warning.
  ''' </summary>
  Private BndLst As New List(Of ObjectId)
  ''' <summary>
  ''' One candidate value for a field. FldNam is matched against data table field names and FldVal
  ''' is what gets written. VerPos holds the text insertion Y, or 0 otherwise, and matters only for
  ''' ordering in stacked mode.
  ''' </summary>
  Private Structure TxtRec
    Public VerPos As Double
    Public FldNam As String
    Public FldVal As String
  End Structure
  ''' <summary>
  ''' All boundaries share one transaction that is committed only after the loop. If any boundary
  ''' throws, the transaction is disposed uncommitted and no boundary keeps its changes.
  ''' </summary>
  Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click
    If BndLst.Count > 0 Then
      ProgressInit(ActEdt, "Processing:", BndLst.Count)
      Dim ItmCnt As Integer = 0
      Dim SB As New StringBuilder
      SB.AppendLine("Name" & vbTab & "Slope" & vbTab & "Distance")
      Using Ts As Transaction = ActDbs.TransactionManager.StartTransaction
        For Each ObjId As ObjectId In BndLst
          ' TmpRec is reused for the whole boundary. Being a structure, each Items.Add stores a
          ' copy, but fields that are not reset carry over from the previous item to the next one.
          Dim TmpRec As New TxtRec
          Dim Items As New List(Of TxtRec)
          Dim Slopes As New List(Of Double)
          Dim Distances As New List(Of Double)
          Dim Points As List(Of Point3d) = CType(ObjId.GetObject(OpenMode.ForWrite), Autodesk.AutoCAD.DatabaseServices.Entity).Points(0)
          Dim Contnr As String = GetName(ObjId)
          ' A polygon needs at least three vertices. With fewer, no selection runs, and the slope
          ' and data steps below see empty lists.
          If Points.Count > 2 Then
            Dim Filter As New List(Of TypedValue)
            If OptAtt.Checked = True Then
              Filter.Add(New TypedValue(CInt(DxfCode.Start), "INSERT"))
            ElseIf OptLay.Checked = True Then
              Filter.Add(New TypedValue(CInt(DxfCode.Start), "TEXT,MTEXT"))
            ElseIf OptSlp.Checked = True Then
              Filter.Add(New TypedValue(CInt(DxfCode.Start), "AECC_SURFACE_SLOPE_LABEL"))
            ElseIf OptSta.Checked = True Then
              Filter.Add(New TypedValue(CInt(DxfCode.Start), "TEXT,MTEXT"))
            End If
            Dim FilterList As New SelectionFilter(Filter.ToArray)
            ' The polygon window takes only entities lying fully inside it, chosen from what is
            ' shown on screen, which is why the Error branch suggests zooming.
            Dim PromptRes As PromptSelectionResult = ActEdt.SelectWindowPolygon(SupExtPntCollection.ToCollection(Points), FilterList)
            If PromptRes.Status = PromptStatus.OK Then
              ActEdt.EchoString("DS> Processing [" & Contnr & "], (" & PromptRes.Value.GetObjectIds.Length & ") Objects.", True)
              For Each ItmId As ObjectId In PromptRes.Value.GetObjectIds
                Select Case ItmId.ObjectClass.Name
                  Case "AcDbBlockReference"
                    ' Each attribute becomes a record named by its tag, so it reaches any data
                    ' field with the same name.
                    Dim AttDic As Dictionary(Of String, String) = GetAttributes(ItmId.GetObject(OpenMode.ForRead))
                    For Each ItmAtt As KeyValuePair(Of String, String) In AttDic
                      TmpRec.VerPos = 0
                      TmpRec.FldNam = ItmAtt.Key
                      TmpRec.FldVal = ItmAtt.Value
                      Items.Add(TmpRec)
                    Next
                  Case "AcDbMText"
                    Dim TxtEnt As MText = ItmId.GetObject(OpenMode.ForRead)
                    Dim ObjLoc As Point3d = TxtEnt.Location
                    TmpRec.VerPos = ObjLoc.Y
                    ' Outside layer mode, the FldNam carried by TmpRec is kept; in stacked mode
                    ' the name is assigned later from the field order.
                    If OptLay.Checked = True Then
                      TmpRec.FldNam = TxtEnt.Layer
                    End If
                    TmpRec.FldVal = TxtEnt.Text
                    Items.Add(TmpRec)
                  Case "AcDbText"
                    Dim TxtEnt As DBText = ItmId.GetObject(OpenMode.ForRead)
                    Dim ObjLoc As Point3d = TxtEnt.Position
                    Dim ObjVal As Double = ObjLoc.Y
                    TmpRec.VerPos = CDbl(ObjVal.ToString)
                    ' Same rule as for MText: only layer mode names the record after the text's
                    ' layer.
                    If OptLay.Checked = True Then
                      TmpRec.FldNam = TxtEnt.Layer
                    End If
                    TmpRec.FldVal = TxtEnt.TextString
                    Items.Add(TmpRec)
                  Case "AeccDbSurfaceSlopeLabel"
                    Dim SlpLbl As SurfaceSlopeLabel = ItmId.GetObject(OpenMode.ForRead)
                    Dim TrgSrf As Autodesk.Civil.DatabaseServices.Surface = SlpLbl.FeatureId.GetObject(OpenMode.ForRead)
                    ' The slope is read from the surface the label belongs to, not from the label
                    ' text.
                    Dim SlpVal As Double = Surfaces.SlopeOf(TrgSrf, SlpLbl, -1)
                    ' One-point labels get distance 0, which later rules out the distance-based
                    ' average and the clipboard rows for this boundary.
                    If SlpLbl.SlopeLabelType = SurfaceSlopeLabelType.OnePoint Then
                      Slopes.Add(SlpVal)
                      Distances.Add(0)
                    ElseIf SlpLbl.SlopeLabelType = SurfaceSlopeLabelType.TwoPoint Then
                      Slopes.Add(SlpVal)
                      Distances.Add(Distance(SlpLbl.Location.To3D, SlpLbl.Location2.To3D, False))
                    End If
                End Select
              Next
            ElseIf PromptRes.Status = PromptStatus.Error Then
              ActEdt.EchoString("DS> No Qualifying Items Found, Zoom Object Extents?", True)
            End If
          End If
          If Slopes.Count > 0 Then
            Dim SlpAvg As Double = SupGenDouble.Average(Slopes)
            ' For example, slopes 2 and 4 with distances 10 and 30 switch to the two-argument
            ' Average with those distances, and two rows are copied. If either label were
            ' one-point, the plain mean 3 would stay and no rows would be copied.
            If Distances.Count > 0 AndAlso Not Distances.Contains(0) Then
              SlpAvg = SupGenDouble.Average(Slopes, Distances)
              For ItrSlp As Integer = 0 To Slopes.Count - 1
                SB.AppendLine(Contnr & vbTab & Slopes.Item(ItrSlp) & vbTab & Distances.Item(ItrSlp))
                ItmCnt += 1
              Next
            End If
            ' FldLst.Text is the selected field's name. The average is written to that field,
            ' converted to text on assignment.
            If IsValid(FldLst.Text) Then
              TmpRec.VerPos = 0
              TmpRec.FldNam = FldLst.Text
              TmpRec.FldVal = SlpAvg
              Items.Add(TmpRec)
            End If
          End If
          If Items.Count > 0 Then
            ' Stacked text only: the Nth checked field name goes to the Nth text from the top. For
            ' example, texts at Y 30, 20 and 10 with fields A and B checked give 30→A and 20→B.
            ' The text at 10 keeps the FldNam it already carried, none, and is written nowhere.
            If OptSta.Checked And FldLst.CheckedIndices.Count > 0 Then
              ' Sort is ascending by VerPos, and Reverse makes the list top-down. List.Sort is not
              ' stable, so texts at the same Y may come out in either order.
              Items.Sort(AddressOf CompareVerPos)
              Items.Reverse()
              Dim ItmPas As Integer = 0
              Dim NewTbl As New List(Of TxtRec)
              For Each Tbl As TxtRec In Items
                If ItmPas < FldLst.CheckedIndices.Count Then
                  ' CheckedItems follows the list order, which MovUpp and MovDnn rearrange.
                  Tbl.FldNam = FldLst.CheckedItems.Item(ItmPas)
                End If
                NewTbl.Add(Tbl)
                ItmPas += 1
              Next
              Items = NewTbl
            End If
            ' Every table defined in the drawing is tried on this object, not only the one shown
            ' in TblNam.
            Dim TblLst As List(Of String) = EntityData.GetTables(ObjectId.Null)
            For Each TblEnt As String In TblLst
              Dim IsMod As Boolean = False
              EntityData.Initialize(ObjId, TblEnt)
              Dim Flds As Dictionary(Of String, String) = EntityData.GetData(ObjId, TblEnt)
              ' If two records share a field name, the later one in Items wins.
              For Each TmpTab As TxtRec In Items
                If TmpTab.FldNam IsNot Nothing AndAlso Flds.ContainsKey(TmpTab.FldNam) Then
                  Flds.Item(TmpTab.FldNam) = TmpTab.FldVal
                  IsMod = True
                End If
              Next
              ' Only tables with at least one matched field are written back.
              If IsMod = True Then
                EntityData.SetData(ObjId, TblEnt, Flds)
              End If
            Next
          End If
          ProgressBump(ActEdt)
        Next
        Ts.Commit()
      End Using
      ' ItmCnt counts only slope rows, so the clipboard is left as it was unless some were
      ' produced.
      If ItmCnt > 0 Then
        Clipboard.Clear()
        Clipboard.SetText(SB.ToString)
        ActEdt.EchoString("DS> Copied (" & CStr(ItmCnt) & ") Detail Records to Clipboard", True)
      End If
      ProgressStop(ActEdt)
      Me.Close()
    Else
      MsgBox("No Objects Selected !!!", MsgBoxStyle.Exclamation, Me.Text)
    End If
  End Sub
  Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel.Click
    Me.Close()
  End Sub
  Private Sub Help_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Help.Click
    ActEdt.ShowHelp(ObjKey)
  End Sub
  Private Sub MovUpp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MovUpp.Click
    ' With items [A,X] and X selected, a copy of A is inserted after X, giving [A,X,A]. The
    ' original A is then removed and the selection follows X to index 0. The copy at index 1 gets
    ' A's saved check state, since inserted items start unchecked.
    If FldLst.SelectedIndex > 0 Then
      Dim DstChk As Boolean = FldLst.GetItemChecked(FldLst.SelectedIndex - 1)
      FldLst.Items.Insert(FldLst.SelectedIndex + 1, FldLst.Items(FldLst.SelectedIndex - 1))
      FldLst.Items.RemoveAt(FldLst.SelectedIndex - 1)
      FldLst.SetItemChecked(FldLst.SelectedIndex + 1, DstChk)
    End If
  End Sub
  Private Sub MovDnn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MovDnn.Click
    ' With items [X,B] and X selected, a copy of B is inserted before X, giving [B,X,B], and the
    ' selection moves to X at 1. The original B at 2 is removed, and the copy at 0 gets B's saved
    ' check state.
    If FldLst.SelectedIndex >= 0 And FldLst.SelectedIndex < FldLst.Items.Count - 1 Then
      Dim DstChk As Boolean = FldLst.GetItemChecked(FldLst.SelectedIndex + 1)
      FldLst.Items.Insert(FldLst.SelectedIndex, FldLst.Items(FldLst.SelectedIndex + 1))
      FldLst.Items.RemoveAt(FldLst.SelectedIndex + 1)
      FldLst.SetItemChecked(FldLst.SelectedIndex - 1, DstChk)
    End If
  End Sub
  Private Sub MainForm_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
    RegPutValue("C3DTools", ObjKey, "OptAtt", OptAtt.Checked)
    RegPutValue("C3DTools", ObjKey, "OptLay", OptLay.Checked)
    RegPutValue("C3DTools", ObjKey, "OptSlp", OptSlp.Checked)
    RegPutValue("C3DTools", ObjKey, "OptSta", OptSta.Checked)
  End Sub
  ''' <summary>
  ''' The options are restored before the tables are loaded, so the DoGray calls they trigger act on
  ''' an empty field list.
  ''' </summary>
  Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    If DarkTheme(ActEdt) = True Then
      SetDark(Me)
    End If
    If Not Debugger.IsAttached Then Me.Text = "C3DTools " & Me.Text
    OptAtt.Checked = RegGetValue("C3DTools", ObjKey, "OptAtt", True)
    OptLay.Checked = RegGetValue("C3DTools", ObjKey, "OptLay", False)
    OptSlp.Checked = RegGetValue("C3DTools", ObjKey, "OptSlp", False)
    OptSta.Checked = RegGetValue("C3DTools", ObjKey, "OptSta", False)
    ' Datatable populate
    Using Ts As Transaction = ActDbs.TransactionManager.StartTransaction
      Dim AllTbl As List(Of String) = EntityData.GetTables(ObjectId.Null)
      TblNam.Items.AddRange(AllTbl.ToArray)
      Ts.Commit()
    End Using
    ' Selecting the first table raises TblNam_SelectedIndexChanged, which fills FldLst. With no
    ' tables, this step is skipped.
    If TblNam.Items.Count > 0 Then
      TblNam.SelectedIndex = 0
      FldLst.Enabled = True
      TooStr.Enabled = True
    End If
    Me.KeyPreview = True
  End Sub
  ''' <summary>
  ''' The form is hidden for the pick and shown again whether or not the pick succeeds. A cancelled
  ''' pick keeps the earlier BndLst. The filter admits every entity type.
  ''' </summary>
  Private Sub ObjSel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ObjSel.Click
    FormHide(ActEdt, Me, False)
    ActEdt.WriteMessage(vbLf & "DS> Zoom to show the full extents of boundaries first !!!")
    ActEdt.WriteMessage(vbLf & "DS> Select Linear Closed Objects ...")
    Dim Filter As New List(Of TypedValue)
    Filter.Add(New TypedValue(CInt(DxfCode.Start), "*"))
    Dim FilterList As New SelectionFilter(Filter.ToArray)
    Dim PromptRes As PromptSelectionResult = ActEdt.GetSelection(FilterList)
    If PromptRes.Status = PromptStatus.OK Then
      BndLst = New List(Of ObjectId)(PromptRes.Value.GetObjectIds)
      ObjRes.Text = "(" & Format(BndLst.Count) & ") Objects Selected"
      Accept.Enabled = True
    End If
    FormShow(ActEdt, Me, False)
  End Sub
  Private Sub OptChanged(sender As System.Object, e As System.EventArgs) Handles OptAtt.CheckedChanged, OptSta.CheckedChanged, OptLay.CheckedChanged
    DoGray()
  End Sub
  Private Sub SelAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SelAll.Click
    For I As Integer = 0 To FldLst.Items.Count - 1
      FldLst.SetItemChecked(I, True)
    Next
  End Sub
  Private Sub SelNon_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SelNon.Click
    For I As Integer = 0 To FldLst.Items.Count - 1
      FldLst.SetItemChecked(I, False)
    Next
  End Sub
  ''' <summary>
  ''' Refilled items start unchecked, so stacked mode maps nothing until fields are checked again.
  ''' </summary>
  Private Sub TblNam_SelectedIndexChanged(sender As Object, e As EventArgs) Handles TblNam.SelectedIndexChanged
    FldLst.Items.Clear()
    Using Ts As Transaction = ActDbs.TransactionManager.StartTransaction
      Dim AllFld As List(Of String) = EntityData.GetFields(TblNam.Text)
      FldLst.Items.AddRange(AllFld.ToArray)
      FldLst.Enabled = True
      Ts.Commit()
    End Using
  End Sub
  ''' <summary>
  ''' Gives ascending order by VerPos for List.Sort; Accept reverses the result.
  ''' </summary>
  Private Function CompareVerPos(ByVal RecOne As TxtRec, ByVal RecTwo As TxtRec) As Integer
    If RecOne.VerPos = RecTwo.VerPos Then
      Return 0
    ElseIf RecOne.VerPos < RecTwo.VerPos Then
      Return -1
    Else
      Return 1
    End If
  End Function
  ''' <summary>
  ''' Stacked mode needs checked fields to map texts, so it checks all of them. Other modes clear
  ''' every check and lock the list. Clearing the selection leaves MovUpp and MovDnn with nothing to
  ''' move until an item is picked again.
  ''' </summary>
  Private Sub DoGray()
    If OptSta.Checked = True Then
      FldLst.Enabled = True
      FldLst.SelectedIndex = -1
      TooStr.Enabled = True
      For I As Integer = 0 To FldLst.Items.Count - 1
        FldLst.SetItemChecked(I, True)
      Next
    Else
      For I As Integer = 0 To FldLst.Items.Count - 1
        FldLst.SetItemChecked(I, False)
      Next
      FldLst.Enabled = False
      FldLst.SelectedIndex = -1
      TooStr.Enabled = False
    End If
  End Sub
End Class
