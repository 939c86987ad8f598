' Builds text labels for picked drawing entities from a template whose [Field] placeholders are
' filled with each entity's data from the chosen table. Loading the form restores the splitter,
' options and template through RegGetValue, and closing it stores them again under the same ObjKey
' keys. Showing the form lists the tables, and picking a table fills the field list that FldAdd
' turns into placeholders. Accept erases earlier labels if asked, then adds one centred MText per
' entity, tagged through XData with the entity's handle, all in one transaction that commits at
' the end.
#Region " Imports Statements "
Imports System
Imports System.IO
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.ApplicationServices
Imports Microsoft
Imports Microsoft.Win32
Imports System.Windows.Forms

' TorneTix.Generic Class Library
Imports TorneTix.Generic

' TorneTix.Extensions Class Library
Imports TorneTix.Extensions

#End Region

Public Class ObjDataLabel

    ''' <summary>
    ''' Used both as the settings key under "C3DTools" and as the help topic passed to ShowHelp.
    ''' </summary>
    Private ObjKey As String = "ObjDatLab"

#Region " Event Handlers "

    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' The stored panel width is read back as SplitterDistance in MainForm_Load.
        RegPutValue("C3DTools", ObjKey, "SplCon", SplCon.Panel1.Width)
        RegPutValue("C3DTools", ObjKey, "DatTpl", DatTpl.Text)
        RegPutValue("C3DTools", ObjKey, "DelOld", DelOld.Checked)
        RegPutValue("C3DTools", ObjKey, "LstFld", LstFld.Checked)
        RegPutValue("C3DTools", ObjKey, "LstSrt", LstSrt.Checked)
    End Sub

    Private Sub MainForm_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' Works even when a child control has focus, because MainForm_Load sets KeyPreview.
        If (e.KeyCode = Keys.Escape) Then Close()
    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        If (DarkTheme(ActEdt)) Then : SetDark(Me) : End If
        If (Not System.Diagnostics.Debugger.IsAttached) Then Text = "C3DTools " + Text

        ' The current panel width, True and an empty string are passed as the fallbacks when
        ' nothing has been stored yet.
        SplCon.SplitterDistance = RegGetValue("C3DTools", ObjKey, "SplCon", SplCon.Panel1.Width)
        DelOld.Checked = RegGetValue("C3DTools", ObjKey, "DelOld", True)
        LstFld.Checked = RegGetValue("C3DTools", ObjKey, "LstFld", True)
        LstSrt.Checked = RegGetValue("C3DTools", ObjKey, "LstSrt", True)
        DatTpl.Text = RegGetValue("C3DTools", ObjKey, "DatTpl", "")
        ' FldAdd can leave a trailing CR/LF on the template, so trailing line breaks are removed
        ' from the restored text.
        DatTpl.Text = StripEndingChars(DatTpl.Text, vbCrLf)

        KeyPreview = True
    End Sub

    Private Sub MainForm_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Using acTrans As Transaction = ActDbs.TransactionManager.StartTransaction()

            ' Determine All Data Tables
            Dim Tables As List(Of String) = EntityData.GetTables(ObjectId.Null)
            ' Filling the list here and then selecting the first item raises
            ' TblNam_SelectedIndexChanged, which loads that table's fields.
            TblNam.Items.AddRange(Tables.ToArray)

            acTrans.Commit()
        End Using

        ' Select 1st Table
        If (TblNam.Items.Count > 0) Then TblNam.Text = TblNam.Items(0)
    End Sub

#End Region

#Region " Data Label Routines "

    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click
        ' The form is hidden so the user can pick in the drawing, and it is shown again if the
        ' selection is cancelled.
        FormHide(ActEdt, Me, False)
        ActEdt.WriteMessage(vbLf & "DS> Select Objects ...")

        ' A-priori Selection of Entities with Data Links
        Dim acTypVal As New List(Of TypedValue)
        ' A start code of "*" matches every entity type, so the filter accepts any pick.
        acTypVal.Add(New TypedValue(DxfCode.Start, "*"))
        Dim acSelFtrObjs As New SelectionFilter(acTypVal.ToArray)
        Dim acPrmSelRes As PromptSelectionResult = ActEdt.GetSelection(acSelFtrObjs)
        If (acPrmSelRes.Status <> PromptStatus.OK) Then
            FormShow(ActEdt, Me, False)
            Exit Sub
        End If

        ' This application name marks every label made here, for both finding old labels and
        ' stamping new ones.
        Dim RegAppKey As String = "DSGM_OBJDATLAB"
        Dim objIds As List(Of ObjectId) = New List(Of ObjectId)(acPrmSelRes.Value.GetObjectIds())

        ' Start a transaction
        Using Tx As Transaction = ActDbs.TransactionManager.StartTransaction()
            Dim Model As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)

            ' Deleting Previous?
            If (DelOld.Checked) Then
                Dim acTypValDel As New List(Of TypedValue)
                acTypValDel.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, RegAppKey))
                Dim acSelFtrDel As SelectionFilter = New SelectionFilter(acTypValDel.ToArray)
                ' SelectAll searches the whole drawing, so labels from earlier runs are found even
                ' if they were not picked.
                Dim acPrmSelResDel As PromptSelectionResult = ActEdt.SelectAll(acSelFtrDel)
                If (acPrmSelResDel.Value IsNot Nothing) Then
                    ObjectErase(ActDbs, acPrmSelResDel.Value.GetObjectIds())
                    For Each Id As ObjectId In acPrmSelResDel.Value.GetObjectIds()
                        ' Erased labels are dropped from the work list so they are not read or
                        ' labelled after being erased.
                        objIds.Remove(Id)
                    Next
                End If
            End If

            ' Create a registered application record for XData
            RegAppAdd(ActDbs, RegAppKey)

            Dim Pct As Integer = 0
            Dim i As Integer = 0
            ' \P is the MText paragraph break, so each template line becomes its own paragraph.
            Dim StrTpl As String = DatTpl.Text.Replace(vbCrLf, "\P")

            ' The range is 100 because the bar is bumped once per whole percent, not once per
            ' object.
            ProgressInit(ActEdt, "Processing:", 100L)
            For Each objId As ObjectId In objIds

                ' Get the (Data Label) Point
                Dim aryPnt As List(Of Point3d) = SupExtEntity.Points(objId.GetObject(OpenMode.ForRead), 0)
                ' With no points Loc keeps its default value, one point is used as is, and several
                ' points give a centroid kept inside the shape; IsValid then decides whether the
                ' entity is skipped.
                Dim Loc As Point3d = New Point3d()
                If (aryPnt.Count = 1) Then
                    Loc = aryPnt(0)
                ElseIf (aryPnt.Count > 1) Then
                    Loc = aryPnt.Centroid(SupExtPoint3d.CentroidMethod.AlwaysInside)
                End If

                ' Want to Label?
                If (Not Loc.IsValid) Then GoTo Incr

                ' We have a Label
                Dim Lbl As String = StrTpl
                ' Each field value replaces every "[key]" in the template, so "Id: [Id]" with Id=7
                ' gives "Id: 7"; placeholders with no matching field stay as literal text.
                Dim Inf As Dictionary(Of String, String) = EntityData.GetData(objId, TblNam.Text)
                For Each Kvp As KeyValuePair(Of String, String) In Inf
                    Lbl = Lbl.Replace("[" + Kvp.Key + "]", Kvp.Value)
                Next

                ' Label
                Using MTx As MText = New MText()
                    MTx.SetDatabaseDefaults()
                    MTx.Location = Loc.Flattened(0)
                    ' MiddleCenter centres the label on the computed point.
                    MTx.Attachment = AttachmentPoint.MiddleCenter
                    MTx.Contents = Lbl
                    Model.AppendEntity(MTx)
                    ' The new MText must be registered with the transaction, or it is not saved
                    ' when the transaction commits.
                    Tx.AddNewlyCreatedDBObject(MTx, True)

                    Using acRsbEnt As ResultBuffer = New ResultBuffer()
                        acRsbEnt.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, RegAppKey))
                        ' The handle links each label back to the entity it describes.
                        acRsbEnt.Add(New TypedValue(DxfCode.ExtendedDataHandle, objId.Handle))
                        ' XData is accepted only because RegAppAdd registered RegAppKey before the
                        ' loop.
                        MTx.XData = acRsbEnt
                    End Using
                End Using

' Skipped entities also jump here, so the progress count still reaches every object.
Incr:
                ' Dialog Progress Bump
                i += 1
                ' CInt rounds to even: with 400 objects, i=2 gives 0.5 and rounds to 0, so the
                ' first bump comes at i=3 (0.75 rounds to 1); an empty list never reaches this
                ' line.
                Dim NewPct As Integer = CInt((i) / objIds.Count * 100)
                If (Not NewPct = Pct) Then
                    Call ProgressBump(ActEdt())
                    ' DoEvents lets the progress display repaint during a long loop.
                    Pct = NewPct : DoEvents()
                End If
            Next

            ' Clean up @ End
            Call ProgressStop(ActEdt())

            ' Let the world know ...
            Call EchoString(ActEdt, "DS> Committing Transaction ... ", False) : DoEvents()

            ' Commiting
            Call Tx.Commit()

            ' Let the world know ...
            Call EchoString(ActEdt, "DS> Committing Transaction ... Done.", True) : DoEvents()
        End Using

        'Routines finished Close the Form
        Close()
    End Sub

    Private Sub Cancel_Click(sender As Object, e As EventArgs)
        Close()
    End Sub

    Private Sub FldAdd_Click(sender As Object, e As EventArgs) Handles FldAdd.Click
        Dim DataTpl As String = ""

        ' Get Fields in List
        For Each Itm In FldLst.SelectedItems
            Dim Fld As String = Itm
            Dim FMT As String = "[" + Fld + "]"
            ' Each selected field adds "Name: [Name]" when LstFld is checked, or " [Name]"
            ' otherwise, all on one line.
            DataTpl &= IIf(LstFld.Checked, Fld + ": ", " ") & FMT
        Next

        ' Add Fields to Format Box
        DataTpl &= IIf(DatTpl.Text.IsValid(), vbCrLf, "")
        ' Paste inserts at the caret and replaces any selected text, so it does not overwrite the
        ' whole template.
        DatTpl.Paste(DataTpl)
    End Sub

    Private Sub LstSrt_CheckedChanged(sender As Object, e As EventArgs) Handles LstSrt.CheckedChanged
        FldLst.Sorted = LstSrt.Checked
    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        ShowHelp(ActEdt, ObjKey)
    End Sub

    Private Sub TblNam_SelectedIndexChanged(sender As Object, e As EventArgs) Handles TblNam.SelectedIndexChanged
        ' Clearing first keeps fields of the earlier table out of the list.
        FldLst.Items.Clear()

        ' Determine All Fields in Data Table
        Dim Start As Date = Now

        ' Let the world know ...
        Call EchoString(ActEdt, "DS> Determining All Fields ... ", False) : DoEvents()

        Using Tx As Transaction = ActDbs.TransactionManager.StartTransaction()
            ' The time taken by this call is what the closing EchoString reports in seconds.
            Dim Flds As List(Of String) = EntityData.GetFields(TblNam.Text)
            FldLst.Items.AddRange(Flds.ToArray)
            Tx.Commit()
        End Using

        ' Let the world know ...
        Call EchoString(ActEdt, "DS> Determining All Fields ... " &
            Now.Subtract(Start).TotalSeconds.ToString("0.0000 Seconds"), True) : DoEvents()
    End Sub

    Private Sub TbrNew_Click(sender As Object, e As EventArgs) Handles TbrNew.Click
        DatTpl.Clear()
    End Sub

    Private Sub TbrLod_Click(sender As Object, e As EventArgs) Handles TbrLod.Click
        Using Ofr As New System.Windows.Forms.OpenFileDialog
            Ofr.Filter = "Text Files (*.txt)|*.txt"
            Ofr.Title = "Select Text File"
            If (Ofr.ShowDialog() = DialogResult.OK) Then
                ' Loading replaces the whole template; the file contents are not merged with the
                ' text already there.
                DatTpl.Text = File.ReadAllText(Ofr.FileName)
            End If
        End Using
    End Sub

    Private Sub TbrSav_Click(sender As Object, e As EventArgs) Handles TbrSav.Click
        Using Sfr As New System.Windows.Forms.SaveFileDialog
            Sfr.Filter = "Text Files (*.txt)|*.txt"
            Sfr.Title = "Designate Text File"
            If (Sfr.ShowDialog() = DialogResult.OK) Then
                ' WriteAllText overwrites any existing file with the current template.
                File.WriteAllText(Sfr.FileName, DatTpl.Text)
            End If
        End Using
    End Sub

#End Region

End Class
