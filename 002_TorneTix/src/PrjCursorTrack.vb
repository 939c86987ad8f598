' Shows the cursor position as coordinates in several coordinate systems at once, in a grid inside
' an AutoCAD form. Row 0 is the drawing's own system, and the later rows are systems the user
' adds, whose points are converted with Project.TransformPoint. Load restores the options and
' extra rows from the registry, then hooks document manager events and attaches CommandEnded and
' PointMonitor handlers to every open document. HoverCallBack refreshes the grid on each cursor
' move, and DocCommandEnded echoes converted values after the ID command. The handlers share
' DwgSys (the drawing's system code, refreshed by DocActivated), FmtStr (the number format) and
' each row's Tag (the system type).
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Public Class PrjCursorTrack
    ''' <summary>
    ''' Number format built from the decimal count and the comma option, and used for every plain
    ''' numeric value shown or echoed.
    ''' </summary>
    Private FmtStr As String = ""
    ''' <summary>
    ''' The current drawing's system code. When it is empty, the added rows show blanks because
    ''' there is no source system to transform from.
    ''' </summary>
    Private DwgSys As String = ""
    ''' <summary>
    ''' Registry sub-key under "C3DTools" for all saved settings, also passed as the help topic key.
    ''' </summary>
    Private ObjKey As String = "PrjCurTrk"
    ''' <summary>
    ''' An empty result from SelectSystem means nothing was picked. The row Tag stores the system
    ''' type so formatting can later recognise geographic "G" systems, and the saved list is
    ''' rewritten at once.
    ''' </summary>
    Private Sub CrdAdd_Click(sender As Object, e As EventArgs) Handles CrdAdd.Click
        Dim CrdSys As String = Project.SelectSystem("")
        If CrdSys.Length > 0 Then
            Dim RecDat As Project.PrjDatRec = Project.SystemDetails(CrdSys)
            Dim RowIdx As Integer = CrdGrd.Rows.Add(CrdSys, "", "", "")
            CrdGrd.Rows(RowIdx).Tag = RecDat.SysTyp
            CrdUpdReg()
        End If
    End Sub
    Private Sub CrdCom_CheckedChanged(sender As Object, e As EventArgs) Handles CrdCom.CheckedChanged
        ' When the decimal box is empty the previous FmtStr is kept and nothing is saved.
        If CrdDec.Text.Length > 0 Then
            FmtStr = SupGenFormat.FormatStr(CrdDec.Text.ToInteger, CrdCom.Checked)
            SupExtRegistry.RegPutValue("C3DTools", ObjKey, "CrdCom", CrdCom.Checked)
        End If
    End Sub
    Private Sub CrdDec_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CrdDec.SelectedIndexChanged
        If CrdDec.Text.Length > 0 Then
            FmtStr = SupGenFormat.FormatStr(CrdDec.Text.ToInteger, CrdCom.Checked)
            SupExtRegistry.RegPutValue("C3DTools", ObjKey, "CrdDec", CrdDec.Text)
        End If
    End Sub
    Private Sub CrdDel_Click(sender As Object, e As EventArgs) Handles CrdDel.Click
        If CrdGrd.CurrentCell IsNot Nothing Then
            ' Index 0 is the drawing's own row, so selecting it and pressing delete silently does
            ' nothing.
            If CrdGrd.CurrentCell.RowIndex > 0 Then
                CrdGrd.Rows.RemoveAt(CrdGrd.CurrentCell.RowIndex)
                CrdUpdReg()
            End If
        Else
            MsgBox("No Row Selected")
        End If
    End Sub
    Private Sub CrdDms_CheckedChanged(sender As Object, e As EventArgs) Handles CrdDms.CheckedChanged
        SupExtRegistry.RegPutValue("C3DTools", ObjKey, "CrdDms", CrdDms.Checked)
    End Sub
    Private Sub CrdEch_CheckedChanged(sender As Object, e As EventArgs) Handles CrdEch.CheckedChanged
        SupExtRegistry.RegPutValue("C3DTools", ObjKey, "CrdEch", CrdEch.Checked)
    End Sub
    Private Sub CrdElv_CheckedChanged(sender As Object, e As EventArgs) Handles CrdElv.CheckedChanged
        ' Hiding the column only affects display; HoverCallBack still writes elevation values into
        ' it.
        CrdGrd.Columns("ColElv").Visible = CrdElv.Checked
        SupExtRegistry.RegPutValue("C3DTools", ObjKey, "CrdElv", CrdElv.Checked)
    End Sub
    Private Sub CrdInf_Click(sender As Object, e As EventArgs) Handles CrdInf.Click
        If CrdGrd.CurrentCell IsNot Nothing Then
            ' Column 0 holds the system name.
            Dim SysNam As String = CrdGrd(0, CrdGrd.CurrentCell.RowIndex).Value
            If SysNam.ToUpper = "ACAD" Then
                MsgBox("System ACAD represents your current drawing," & vbCrLf & "with no coodinate systems assigned." & vbCrLf &
                       vbCrLf & "Therefore no additional information available.", vbOKOnly + vbInformation, "C3DTools")
            Else
                Dim CrdXml As String = Project.XmlInfo(SysNam)
                If CrdXml.IsValid Then
                    ' A GUID file name with FileMode.CreateNew gives a fresh file; CreateNew
                    ' throws rather than overwrite an existing one.
                    Dim TmpFle As String = IO.Path.Combine(IO.Path.GetTempPath, Guid.NewGuid.ToString("N") & ".xml")
                    Using TmpStm As New IO.FileStream(TmpFle, IO.FileMode.CreateNew, IO.FileAccess.Write), TmpWrt As New IO.StreamWriter(TmpStm)
                        TmpWrt.Write(CrdXml)
                    End Using
                    Process.Start("iexplore.exe", TmpFle)
                Else
                    MsgBox("No XML Content Obtained")
                End If
            End If
        Else
            MsgBox("No Row Selected")
        End If
    End Sub
    ''' <summary>
    ''' All options are written again here so the last state is kept even if a change handler
    ''' skipped saving.
    ''' </summary>
    Private Sub MainForm_HandleDestroyed(sender As Object, e As EventArgs) Handles MyBase.HandleDestroyed
        SupExtRegistry.RegPutValue("C3DTools", ObjKey, "CrdCom", CrdCom.Checked)
        SupExtRegistry.RegPutValue("C3DTools", ObjKey, "CrdDms", CrdDms.Checked)
        SupExtRegistry.RegPutValue("C3DTools", ObjKey, "CrdElv", CrdElv.Checked)
        SupExtRegistry.RegPutValue("C3DTools", ObjKey, "CrdEch", CrdEch.Checked)
        SupExtRegistry.RegPutValue("C3DTools", ObjKey, "CrdDec", CrdDec.Text)
    End Sub
    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If SupExtEditor.DarkTheme(SupExtEditor.ActEdt) Then SupExtControls.SetDark(Me)
        If Not System.Diagnostics.Debugger.IsAttached Then Me.Text = "C3DTools " & Me.Text
        ' Defaults when nothing is stored: commas on, DMS off, elevation hidden, echo on, 3
        ' decimals.
        CrdCom.Checked = SupExtRegistry.RegGetValue("C3DTools", ObjKey, "CrdCom", True)
        CrdDms.Checked = SupExtRegistry.RegGetValue("C3DTools", ObjKey, "CrdDms", False)
        CrdElv.Checked = SupExtRegistry.RegGetValue("C3DTools", ObjKey, "CrdElv", False)
        CrdEch.Checked = SupExtRegistry.RegGetValue("C3DTools", ObjKey, "CrdEch", True)
        CrdDec.Text = SupExtRegistry.RegGetValue("C3DTools", ObjKey, "CrdDec", "3")
        ' The format must exist before any row is filled, since the first hover update uses it.
        FmtStr = SupGenFormat.FormatStr(CrdDec.Text, CrdCom.Checked)
        CrdGrd.Columns("ColElv").Visible = CrdElv.Checked
        ' Row 0 is added first as a placeholder; DocActivated replaces its name with the drawing's
        ' system when one is set.
        CrdGrd.Rows.Add({"ACAD", "", "", ""})
        Dim sCrdSys As String = SupExtRegistry.RegGetValue("C3DTools", ObjKey, "CrdAdd", "")
        If sCrdSys.Length > 0 Then
            ' Chr(44) is a comma, matching the join in CrdUpdReg; for example "A,B" restores two
            ' rows, so system names containing commas would be split.
            Dim TmpSys As New List(Of String)(sCrdSys.Split(Chr(44)))
            For Each ItmSys As String In TmpSys
                Dim RowIdx As Integer = CrdGrd.Rows.Add(ItmSys, "", "", "")
                Dim RecDat As Project.PrjDatRec = Project.SystemDetails(ItmSys)
                CrdGrd.Rows(RowIdx).Tag = RecDat.SysTyp
            Next
        End If
        CrdGrd.AutoResizeColumns()
        ' Clears the selection left by filling the grid.
        CrdGrd.CurrentCell = Nothing
        AddHandler Core.Application.DocumentManager.DocumentCreated, AddressOf DocCreated
        AddHandler Core.Application.DocumentManager.DocumentBecameCurrent, AddressOf DocActivated
        AddHandler Core.Application.DocumentManager.DocumentToBeDestroyed, AddressOf DocToBeDestroyed
        ' Document events fire only for documents opened later, so the open documents are
        ' attached and the current one read here directly.
        DocCreated(Nothing, Nothing)
        DocActivated(Nothing, Nothing)
        ' Under IntelliCAD the decimal choice is locked, so the restored or default value stays in
        ' use.
        If SupExtEditor.ProductType(SupExtEditor.ActEdt) = SupExtEditor.ProductEnum.IntelliCAD Then CrdDec.Enabled = False
    End Sub
    Private Sub MainForm_Resize(sender As Object, e As EventArgs) Handles MyBase.Resize

    End Sub
    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        SupExtEditor.ShowHelp(SupExtEditor.ActEdt, ObjKey)
    End Sub
    ''' <summary>
    ''' Joins the names of rows 1 onward with commas, skipping row 0; rows ACAD, UTM, LL give
    ''' "UTM,LL", and with only row 0 an empty string is saved.
    ''' </summary>
    Private Sub CrdUpdReg()
        Dim sCrdSys As String = ""
        For Idx As Int16 = 1 To CrdGrd.RowCount - 1
            sCrdSys &= IIf(sCrdSys.Length > 0, ",", "") & CrdGrd(0, Idx).Value
        Next
        SupExtRegistry.RegPutValue("C3DTools", ObjKey, "CrdAdd", sCrdSys)
    End Sub
    Private Sub DocActivated(sender As Object, e As DocumentCollectionEventArgs)
        ' Reads the active drawing's system code and shows it in row 0, or "ACAD" when none is
        ' assigned.
        DwgSys = Project.DwgCodeGet
        If DwgSys.Length > 0 Then
            CrdGrd(0, 0).Value = DwgSys
        Else
            CrdGrd(0, 0).Value = "ACAD"
        End If
    End Sub
    ''' <summary>
    ''' Called with e as Nothing from Load to hook every open document; from the event it hooks only
    ''' the new document. It re-enables the form that DocToBeDestroyed disables when the last
    ''' document closes.
    ''' </summary>
    Private Sub DocCreated(sender As Object, e As DocumentCollectionEventArgs)
        If e IsNot Nothing Then
            AddHandler e.Document.CommandEnded, AddressOf DocCommandEnded
            AddHandler e.Document.Editor.PointMonitor, AddressOf HoverCallBack
        Else
            For Each Doc As Document In Core.Application.DocumentManager
                AddHandler Doc.CommandEnded, AddressOf DocCommandEnded
                AddHandler Doc.Editor.PointMonitor, AddressOf HoverCallBack
            Next
        End If
        Me.Enabled = True
    End Sub
    ''' <summary>
    ''' Nothing happens unless SysEna is checked. Commands that change the drawing's system refresh
    ''' DwgSys, and ID with echo on writes one line per grid row.
    ''' </summary>
    Private Sub DocCommandEnded(sender As Object, e As CommandEventArgs)
        If SysEna.Checked Then
            If e.GlobalCommandName.ToUpper = "ADESETCRDSYS" Then
                DocActivated(Nothing, Nothing)
            ElseIf e.GlobalCommandName.ToUpper = "PRJDWGSYS" Then
                DocActivated(Nothing, Nothing)
            ElseIf CrdEch.Checked Then
                If e.GlobalCommandName.ToUpper = "ID" Then
                    If SysEna.Checked And AppCommand.CurTrk.Visible Then
                        ' LASTPOINT holds the point the ID command just reported.
                        Dim IdPnt As Point3d = CType(Core.Application.GetSystemVariable("LASTPOINT"), Point3d)
                        For Idx As Integer = 0 To CrdGrd.RowCount - 1
                            Dim SysNam As String = CrdGrd(0, Idx).Value
                            Dim SysTyp As String = CrdGrd.Rows(Idx).Tag
                            Dim DspSth As String = ""
                            Dim DspEst As String = ""
                            Dim DspElv As String = ""
                            ' Unlike the hover path, row 0 also goes through TransformPoint here,
                            ' from DwgSys to its own name. Without a drawing system every row
                            ' echoes empty N and E values.
                            If DwgSys.Length > 0 Then
                                Dim TmpSys As String = CrdGrd(0, Idx).Value
                                Dim TrnPnt As Point3d = Project.TransformPoint(DwgSys, TmpSys, IdPnt)
                                If CrdDms.Checked AndAlso SysTyp = "G" Then
                                    DspEst = SupGenFormat.FmtDmsAng(TrnPnt.X, CrdDec.Text.ToInteger)
                                    DspSth = SupGenFormat.FmtDmsAng(TrnPnt.Y, CrdDec.Text.ToInteger)
                                Else
                                    DspEst = Format(TrnPnt.X, FmtStr)
                                    DspSth = Format(TrnPnt.Y, FmtStr)
                                End If
                                DspElv = Format(TrnPnt.Z, FmtStr)
                            End If
                            ' Y is printed as northing and X as easting, the same order the grid
                            ' columns use.
                            SupExtEditor.EchoString(SupExtEditor.ActEdt, $"{SysNam}  N:{DspSth}  E:{DspEst}", True)
                        Next
                    End If
                End If
            End If
        End If
    End Sub
    Private Sub DocToBeDestroyed(sender As Object, e As DocumentCollectionEventArgs)
        ' A count of 1 means the closing document is the last one. The shown values are cleared
        ' and the form is disabled until DocCreated runs again.
        If Core.Application.DocumentManager.Count = 1 Then
            For Idx As Integer = 0 To CrdGrd.RowCount - 1
                CrdGrd(1, Idx).Value = ""
                CrdGrd(2, Idx).Value = ""
                CrdGrd(3, Idx).Value = ""
            Next
            Me.Enabled = False
        End If
    End Sub
    ''' <summary>
    ''' Runs on every cursor move in each hooked document while SysEna is checked and the tracking
    ''' window is visible. Row 0 shows the raw point, and the other rows show it transformed from
    ''' DwgSys.
    ''' </summary>
    Private Sub HoverCallBack(sender As Object, e As PointMonitorEventArgs)
        If SysEna.Checked And AppCommand.CurTrk.Visible Then
            Try
                CrdGrd.SuspendLayout()
                For Idx As Integer = 0 To CrdGrd.RowCount - 1
                    Dim SysNam As String = CrdGrd(0, Idx).Value
                    Dim SysTyp As String = CrdGrd.Rows(Idx).Tag
                    If Idx = 0 Then
                        ' The row 0 name is rewritten on each move so it follows the active
                        ' drawing's system.
                        CrdGrd(0, Idx).Value = IIf(DwgSys.Length > 0, DwgSys, "ACAD")
                        ' Column 1 is northing (Y) and column 2 is easting (X), so the grid reads
                        ' N, E, elevation.
                        CrdGrd(1, Idx).Value = e.Context.RawPoint.Y.ToString(FmtStr)
                        CrdGrd(2, Idx).Value = e.Context.RawPoint.X.ToString(FmtStr)
                        CrdGrd(3, Idx).Value = e.Context.RawPoint.Z.ToString(FmtStr)
                    Else
                        Dim DspSth As String = ""
                        Dim DspEst As String = ""
                        Dim DspElv As String = ""
                        If DwgSys.Length > 0 Then
                            Dim TmpSys As String = CrdGrd(0, Idx).Value
                            Dim InnPnt As New Point3d(e.Context.RawPoint.X, e.Context.RawPoint.Y, e.Context.RawPoint.Z)
                            Dim TrnPnt As Point3d = Project.TransformPoint(DwgSys, TmpSys, InnPnt)
                            ' For geographic systems in DMS mode, X is formatted as longitude and
                            ' Y as latitude, with the decimal count taken from the dropdown.
                            If CrdDms.Checked AndAlso SysTyp = "G" Then
                                DspEst = SupGenFormat.FmtLongitude(TrnPnt.X, DirectCast(CrdDec, ToolStripControlHost).Text.ToInteger)
                                DspSth = SupGenFormat.FmtLatitude(TrnPnt.Y, DirectCast(CrdDec, ToolStripControlHost).Text.ToInteger)
                            Else
                                DspEst = Format(TrnPnt.X, FmtStr)
                                DspSth = Format(TrnPnt.Y, FmtStr)
                            End If
                            DspElv = Format(TrnPnt.Z, FmtStr)
                        End If
                        CrdGrd(1, Idx).Value = DspSth
                        CrdGrd(2, Idx).Value = DspEst
                        CrdGrd(3, Idx).Value = DspElv
                    End If
                Next
                CrdGrd.ResumeLayout()
                CrdGrd.CurrentCell = Nothing
            Catch ex As Exception
                Exit Sub
            End Try
        End If
    End Sub

End Class
