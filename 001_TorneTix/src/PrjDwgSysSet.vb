' A Windows Forms dialog that chooses a coordinate system and applies it to the active AutoCAD
' drawing. The name can be typed as a name or numeric EPSG code, chosen through SelectSystem, or
' read from the geolocation data of another DWG file. Each of these routes ends in
' SysNam_Validated, which resolves the entry through SystemDetails, fills the number, description
' and unit fields, and stores the unit code in SysUni.Tag. Accept_Click then calls DwgCodeSet
' inside a transaction and can zoom to the extents, outline them, and set the unit system
' variables. The four option checkboxes are restored from the registry on load and saved on
' closing.
Option Explicit On
Option Infer On

Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

Public Class PrjDwgSysSet
    ''' <summary>
    ''' Names both the registry section for this form's checkbox states and the help topic opened by
    ''' ShoHlp.
    ''' </summary>
    Private ReadOnly ObjKey As String = "PrjDwgSys"

    ''' <summary>
    ''' Re-reads SystemDetails rather than trusting the display fields, so the extents and validity
    ''' come from the current name. The unit code, however, comes from SysUni.Tag, which is set by
    ''' the last SysNam_Validated run.
    ''' </summary>
    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click
        If IsValid(SysNam.Text) Then
            ' Validation failure leaves before T.Commit, so any change DwgCodeSet made is rolled back.
            ' The dialog only closes on full success, so the user can correct the entry and retry.
            Using T As Transaction = ActDbs.TransactionManager.StartTransaction()
                Using AcBlkTblRecSpc As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)
                    If DwgCodeSet(SysNam.Text) Then
                        Dim PrjDatRec = SystemDetails(SysNam.Text)
                        If PrjDatRec.ValRes Then
                            ' IIf returns an Object, so the value passed is the boxed integer 1 or
                            ' 0.
                            Core.Application.SetSystemVariable("GEOMARKERVISIBILITY", IIf(GeoMrk.Checked, 1, 0))
                            If ZomExt.Checked Then
                                EchoString(ActEdt, "DS> Zoom Window (" & Format(PrjDatRec.CrdMin.X, "0.0000") & "," _
                                                                    & Format(PrjDatRec.CrdMin.Y, "0.0000") & ") (" _
                                                                    & Format(PrjDatRec.CrdMax.X, "0.0000") & "," _
                                                                    & Format(PrjDatRec.CrdMax.Y, "0.0000") & ")", True)
                                ZoomWindow(ActEdt, PrjDatRec.CrdMin, PrjDatRec.CrdMax, 0.05F)
                                Dim iCols As Integer = 1
                                ' These are the other two rectangle corners, top-left and
                                ' bottom-right. With CrdMin (100,200) and CrdMax (300,400), they
                                ' are (100,400) and (300,200).
                                Dim AcPt3dMin As Point3d = New Point3d(PrjDatRec.CrdMin.X, PrjDatRec.CrdMax.Y, 0)
                                Dim AcPt3dMax As Point3d = New Point3d(PrjDatRec.CrdMax.X, PrjDatRec.CrdMin.Y, 0)
                                ' DrawVector draws temporary highlighted on-screen lines in colour
                                ' index 1 that are not added to the database. The four calls trace
                                ' the extents clockwise from the minimum corner.
                                ActEdt.DrawVector(PrjDatRec.CrdMin, AcPt3dMin, iCols, True)
                                ActEdt.DrawVector(AcPt3dMin, PrjDatRec.CrdMax, iCols, True)
                                ActEdt.DrawVector(PrjDatRec.CrdMax, AcPt3dMax, iCols, True)
                                ActEdt.DrawVector(AcPt3dMax, PrjDatRec.CrdMin, iCols, True)
                                Core.Application.UpdateScreen()
                            End If
                            If DrwExt.Checked Then
                                Using AcPlyLin As New Polyline
                                    AcPlyLin.SetDatabaseDefaults()
                                    ' Vertices go min, top-left, max, bottom-right. For CrdMin
                                    ' (100,200) and CrdMax (300,400), they are (100,200),
                                    ' (100,400), (300,400), (300,200), and Closed adds the fourth
                                    ' side.
                                    AcPlyLin.AddVertexAt(0, New Point2d(PrjDatRec.CrdMin.X, PrjDatRec.CrdMin.Y), 0, 0, 0)
                                    AcPlyLin.AddVertexAt(1, New Point2d(PrjDatRec.CrdMin.X, PrjDatRec.CrdMax.Y), 0, 0, 0)
                                    AcPlyLin.AddVertexAt(2, New Point2d(PrjDatRec.CrdMax.X, PrjDatRec.CrdMax.Y), 0, 0, 0)
                                    AcPlyLin.AddVertexAt(3, New Point2d(PrjDatRec.CrdMax.X, PrjDatRec.CrdMin.Y), 0, 0, 0)
                                    AcPlyLin.Closed = True
                                    ' The polyline must be appended to model space before
                                    ' AddNewlyCreatedDBObject, so the transaction commits it as a
                                    ' real entity.
                                    AcBlkTblRecSpc.AppendEntity(AcPlyLin)
                                    T.AddNewlyCreatedDBObject(AcPlyLin, True)
                                End Using
                            End If
                            EchoString(ActEdt, "DS> Coordinate System [" & SysNam.Text & "] Set Current.", True)
                            ' Writes a timestamp followed by a random number from 0 to 100 into
                            ' USERS5.
                            Core.Application.SetSystemVariable("USERS5", Now.ToString("yyyy-MM-ddHH:mm:ss") & Rnd() * 100)
                            If SetUni.Checked Then
                                Dim UniCod As Integer = CInt(SysUni.Tag)
                                ' The survey-foot code 21 shown as SVYFT is written to INSUNITS as
                                ' 0. Codes 2 and 6 pass through unchanged, and a non-projected
                                ' system gives Tag 0.
                                If UniCod = 21 Then
                                    UniCod = 0
                                End If
                                Core.Application.SetSystemVariable("INSUNITS", UniCod)
                                ' Sets decimal degrees and decimal lengths at four places each.
                                ' ANGDIR 1 with ANGBASE 90 degrees makes angles run clockwise from
                                ' north.
                                Core.Application.SetSystemVariable("AUNITS", 0)
                                Core.Application.SetSystemVariable("AUPREC", 4)
                                Core.Application.SetSystemVariable("LUNITS", 2)
                                Core.Application.SetSystemVariable("LUPREC", 4)
                                Core.Application.SetSystemVariable("ANGDIR", 1)
                                Core.Application.SetSystemVariable("ANGBASE", Deg2Rad(90.0))
                                Core.Application.SetSystemVariable("SNAPANG", 0.0)
                            End If
                            ' The last chosen system is stored under the PrjGenSet section, not
                            ' ObjKey, so other tools can read it.
                            RegPutValue("C3DTools", "PrjGenSet", "LstSrc", SysNam.Text)
                            ' Close raises FormClosing, which saves the checkbox states, before
                            ' control returns here and the transaction commits.
                            Close()
                        Else
                            MsgBox("Invalid System Specified", vbExclamation)
                            Exit Sub
                        End If
                    Else
                        ' This path still reaches T.Commit, but the dialog stays open.
                        MsgBox("Unable to save system", vbExclamation, Text)
                    End If
                End Using
                T.Commit()
            End Using
        Else
            MsgBox("No System Designated", vbExclamation, Text)
        End If
    End Sub

    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        Close()
    End Sub

    ''' <summary>
    ''' Reads the coordinate system name out of another drawing without opening it as a document,
    ''' and leaves SysNam unchanged when none is found.
    ''' </summary>
    Private Sub DwgSel_Click(sender As Object, e As EventArgs) Handles DwgSel.Click
        Using AcOpnFlt As New OpenFileDialog
            AcOpnFlt.Filter = "CAD Drawing Files (*.dwg)|*.dwg"
            AcOpnFlt.Title = "Select DWG File"
            AcOpnFlt.Multiselect = False
            If AcOpnFlt.ShowDialog() = DialogResult.OK Then
                Dim SrcSys As String = ""
                Dim DwgFil As String = AcOpnFlt.FileName
                ' Database(False, True) creates an empty database with no document, which
                ' ReadDwgFile then fills from the chosen file.
                Using AcDbs As New Database(False, True)
                    ' The file is only read, so it is opened shared. CloseInput(True) reads it fully
                    ' so the file is released before the transaction.
                    AcDbs.ReadDwgFile(DwgFil, FileOpenMode.OpenForReadAndAllShare, True, "")
                    AcDbs.CloseInput(True)
                    Using Trans As Transaction = AcDbs.TransactionManager.StartTransaction()
                        EchoString(ActEdt, "DS> Obtaining External Drawing System ... ", False)
                        DoEvents()
                        Dim GeoLocDatId As ObjectId = AcDbs.GeoDataObject
                        If GeoLocDatId.IsValid Then
                            Dim AcGeoLocDat As GeoLocationData = CType(GeoLocDatId.GetObject(OpenMode.ForWrite), GeoLocationData)
                            ' GeoLocationData.CoordinateSystem holds a definition string, and only
                            ' the text between its Name tags is kept.
                            SrcSys = Extract(AcGeoLocDat.CoordinateSystem, "<Name>", "</Name>")
                            EchoString(ActEdt, "DS> Obtaining Drawing System ... Done.", True)
                            DoEvents()
                        Else
                            EchoString(ActEdt, "DS> Obtaining Drawing System ... Failed!", True)
                            DoEvents()
                        End If
                        Trans.Commit()
                    End Using
                End Using
                If IsValid(SrcSys) Then
                    SysNam.Text = SrcSys
                    ' Assigning Text in code does not raise Validated, so the handler is called
                    ' directly to resolve the name and fill the other fields.
                    SysNam_Validated(Nothing, Nothing)
                End If
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Saves only the four checkboxes. The system choice is saved only by a successful Accept.
    ''' </summary>
    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        RegPutValue("C3DTools", ObjKey, "DrwExt", DrwExt.Checked)
        RegPutValue("C3DTools", ObjKey, "GeoMrk", GeoMrk.Checked)
        RegPutValue("C3DTools", ObjKey, "SetUni", SetUni.Checked)
        RegPutValue("C3DTools", ObjKey, "ZomExt", ZomExt.Checked)
    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        If ActEdt.DarkTheme Then
            SetDark(Me)
        End If
        If Not Debugger.IsAttached Then
            Me.Text = "C3DTools " & Me.Text
        End If
        ' Defaults apply on first use: only SetUni starts checked.
        DrwExt.Checked = RegGetValue("C3DTools", ObjKey, "DrwExt", False)
        GeoMrk.Checked = RegGetValue("C3DTools", ObjKey, "GeoMrk", False)
        SetUni.Checked = RegGetValue("C3DTools", ObjKey, "SetUni", True)
        ZomExt.Checked = RegGetValue("C3DTools", ObjKey, "ZomExt", False)
        Using AcTrans As Transaction = ActDbs.TransactionManager.StartTransaction
            ' DwgCodeGet reads the drawing's current code inside its own short transaction.
            SysNam.Text = DwgCodeGet()
            AcTrans.Commit()
        End Using
        SysNam_Validated(Nothing, Nothing)
        ' When the add-in runs from a path containing ".bundle", typing is blocked, so the system
        ' can only come from the two selectors.
        If My.Application.Info.DirectoryPath.Contains(".bundle") Then
            SysNam.ReadOnly = True
        End If
    End Sub

    Private Sub SrcSel_Click(sender As Object, e As EventArgs) Handles SysSel.Click
        Dim SrcSys As String = SelectSystem(SysNam.Text)
        If IsValid(SrcSys) Then
            SysNam.Text = SrcSys
            SysNam_Validated(Nothing, Nothing)
        End If
    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        ShowHelp(ActEdt, ObjKey)
    End Sub

    ''' <summary>
    ''' A purely numeric entry is treated as an EPSG code and replaced by its alias before lookup.
    ''' If the lookup fails, the number, unit and description fields keep their previous values.
    ''' </summary>
    Private Sub SysNam_Validated(sender As Object, e As EventArgs) Handles SysNam.Validated
        If IsValid(SysNam.Text) Then
            If IsNumeric(SysNam.Text) Then
                SysNam.Text = FindAliasFromEpsg(CInt(SysNam.Text))
            End If
            Dim PrjDatRec = SystemDetails(SysNam.Text)
            If PrjDatRec.ValRes Then
                ' Replaces the typed entry with the system's canonical code, so alias spellings
                ' are normalised.
                SysNam.Text = PrjDatRec.AutCod
                SysNum.Text = CStr(PrjDatRec.EpsCod)
                SysDes.Text = PrjDatRec.DesStr
                ' Only projected systems, SysTyp "P", get a unit. For example, UniVal 6 gives
                ' METER and Tag 6, and any code other than 2, 6 or 21 shows OTHER but keeps its
                ' raw code in Tag.
                If PrjDatRec.SysTyp = "P" Then
                    Select Case PrjDatRec.UniVal
                        Case 2
                            SysUni.Text = "INTFT"
                        Case 6
                            SysUni.Text = "METER"
                        Case 21
                            SysUni.Text = "SVYFT"
                        Case Else
                            SysUni.Text = "OTHER"
                    End Select
                    SysUni.Tag = PrjDatRec.UniVal
                Else
                    SysUni.Text = ""
                    SysUni.Tag = 0
                End If
                ' Appends the unit label in title case and then the reference after a slash. For
                ' example, a metre system with a reference would read "Description Meter / Ref".
                If IsValid(SysUni.Text) Then SysDes.Text += " " & ToCase(SysUni.Text, CaseMethod.Title)
                If IsValid(PrjDatRec.SysRef) Then SysDes.Text += " / " & PrjDatRec.SysRef
            End If
        Else
            ' An empty entry clears all three display fields but leaves SysUni.Tag as it was.
            SysNum.Text = ""
            SysUni.Text = ""
            SysDes.Text = ""
        End If
    End Sub
End Class
