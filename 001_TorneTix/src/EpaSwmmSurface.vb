' Reads node coordinates from an EPA SWMM input file into a grid, fills their elevations from a
' chosen section of a SWMM report file, and on Accept builds a TIN surface and/or posts survey
' points in the active AutoCAD drawing. ReadInputFile fills PntGrd and KeyDic, which maps each
' node name to its grid row. ReadReportFile loads the report into RawTxt and StrLst and records
' the wanted section headings in LinDic. Picking a section enables CalElv, which reads a
' fixed-width column from the lines under that heading into grid column 3. Form settings are saved
' to the registry on close and restored on load.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

Imports System.IO
Imports System.Text

Public Class EpaSwmmSurface

    Dim DatSet As New DataSet
    ''' <summary>
    ''' Used both as the registry key for saved settings and as the help topic.
    ''' </summary>
    Dim ObjKey As String = "EpaSwmSur"

    ''' <summary>
    ''' Maps a section heading to the index in StrLst of the asterisk line just above it.
    ''' </summary>
    Dim LinDic As New Dictionary(Of String, Integer)
    ''' <summary>
    ''' Maps a node name to its PntGrd row. Filled by ReadInputFile and read by CalElv_Click to
    ''' place elevations.
    ''' </summary>
    Dim KeyDic As New Dictionary(Of String, Integer)
    ''' <summary>
    ''' Report lines, indexed the same way as the values in LinDic.
    ''' </summary>
    Dim StrLst As New List(Of String)
    ''' <summary>
    ''' Only headings in this list are offered in SecLst.
    ''' </summary>
    Dim ValLst As New List(Of String)({"Node Summary", "Node Depth Summary", "Node Inflow Summary", "Node Surcharge Summary"})

    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click

        ' Three points are the minimum for one triangle, so fewer rows are rejected.
        If PntGrd.RowCount > 2 Then

            Dim Verts As New List(Of Point3d)
            Dim Descs As New List(Of SurveyPoint)

            Dim PntFrm As Boolean = MapDefault.PntUseNam

            For R As Integer = 0 To PntGrd.RowCount - 1

                Dim Pnam As String = PntGrd.Item(0, R).Value

                Dim N As Double = PntGrd.Item(1, R).Value
                Dim Ea As Double = PntGrd.Item(2, R).Value
                Dim Z As Double = PntGrd.Item(3, R).Value

                ' Point3d takes X = easting and Y = northing, while the grid holds northing in
                ' column 1 and easting in column 2.
                Verts.Add(New Point3d(Ea, N, Z))

                Dim PntUtm As New SurveyPoint

                ' With PntUseNam the node name becomes the point number; otherwise points are
                ' numbered automatically and the name goes into the raw description.
                If PntFrm Then
                    PntUtm.Point = Pnam
                    PntUtm.RawDescription = ""
                ElseIf Not PntFrm Then
                    PntUtm.Point = "<Auto>"
                    PntUtm.RawDescription = Pnam
                End If

                PntUtm.Northing = N
                PntUtm.Easting = Ea
                PntUtm.Elevation = Z

                PntUtm.ObjectId = ObjectId.Null

                Descs.Add(PntUtm)

            Next

            ' The surface and the points are created under one transaction, committed once after
            ' both steps.
            Using DbsTrn As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction

                If GenSur.Checked Then
                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Generating TinSurface ... ", False)
                    ' DoEvents lets the echoed message appear before the longer operation starts.
                    SupGenSystem.DoEvents()
                    Surfaces.QuickMakeTin(Verts, SurNam.Text)
                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Generating TinSurface ... Done.", True)
                    SupGenSystem.DoEvents()
                End If

                If GenPts.Checked Then
                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Posting Points to Drawing ... ", False)
                    SupGenSystem.DoEvents()
                    Points.Add(Descs, False, PntGrp.Text)
                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Posting Points to Drawing ... Done.", True)
                    SupGenSystem.DoEvents()
                End If

                DbsTrn.Commit()

            End Using

            Me.Close()

        Else
            MsgBox("Insuffient Number of Points to Triangulate", MsgBoxStyle.Exclamation, Me.Text)
        End If
    End Sub
    Private Sub CalElv_Click(sender As Object, e As EventArgs) Handles CalElv.Click

        Dim ElvBeg As Integer = ToInteger(BegTxt.Text)
        Dim ElvLen As Integer = ToInteger(LenTxt.Text)

        ' Skips the asterisk line, the heading and the second asterisk line. Example: asterisks at
        ' index 100 and heading at 101 give a first scanned line of 103.
        Dim RowCnt As Integer = LinDic.Item(SecLst.Text) + 3

        For Lin As Integer = RowCnt To StrLst.Count - 1 Step 1
            ' Padding to ElvBeg + ElvLen keeps the Substring below within the string. With the
            ' defaults 52 and 7, every line is at least 59 characters.
            Dim StrSec As String = StrLst(Lin).PadRight(ElvBeg + ElvLen)
            If IsValid(StrSec.Trim) Then
                ' Banner and dash rule lines are skipped, as are lines whose first ten characters
                ' fail IsValid.
                If Not StrSec.Trim.StartsWith("*****") AndAlso
                    Not StrSec.Trim.StartsWith("-----") AndAlso
                    IsValid(StrSec.PadRight(10).Substring(0, 10).Trim) Then
                    Dim ValTmp As String = StrSec.Trim
                    Dim OffLft As Integer = ValTmp.IndexOf(" ")
                    ' The node name is the text before the first space of the trimmed line.
                    Dim PntKey As String = ValTmp.Substring(0, OffLft)
                    If KeyDic.ContainsKey(PntKey) Then
                        Dim ElvTxt As String = StrSec.Substring(ElvBeg, ElvLen)
                        ' Only nodes loaded from the input file receive an elevation, rounded to
                        ' three decimals.
                        PntGrd.Item(3, KeyDic.Item(PntKey)).Value = ToDouble(ElvTxt).ToString("0.000")
                    End If
                End If
            Else
                ' If no command check for additional, if, none exit
                If Lin > RowCnt + 10 Then
                    ' A failing line within the first eleven scanned lines is passed over. After
                    ' that, one ends the table: with RowCnt 103, such lines up to index 113 are
                    ' skipped and one at 114 or later stops the scan.
                    Exit For
                Else
                    Continue For
                End If
            End If

        Next

    End Sub
    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub
    Private Sub InpSel_Click(sender As Object, e As EventArgs) Handles InpSel.Click

        Using SelFil As New OpenFileDialog

            SelFil.Filter = "EPA SWMM Input File (*.inp)|*.inp"
            SelFil.Title = "Select Input File"

            If SelFil.ShowDialog() = DialogResult.OK Then
                ReadInputFile(SelFil.FileName)

                ' Appends the number of rows just loaded to the window title.
                Me.Text = Me.Text & " (" & PntGrd.RowCount & ")" & " Points"
                InpFil.Text = SelFil.FileName

            End If

        End Using

    End Sub
    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Values are stored under ObjKey and read back in MainForm_Load.
        RegPutValue("C3DTools", ObjKey, "BegTxt", BegTxt.Text)
        RegPutValue("C3DTools", ObjKey, "LenTxt", LenTxt.Text)
        RegPutValue("C3DTools", ObjKey, "GenPts", GenPts.Checked)
        RegPutValue("C3DTools", ObjKey, "GenSur", GenSur.Checked)
    End Sub
    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load

        ' Form Appearance
        Dim DarkMod As Boolean = DarkTheme(SupExtEditor.ActEdt)
        If DarkMod Then SetDark(Me)

        ' 52 and 7 are the column start and width used when nothing is stored yet.
        BegTxt.Text = RegGetValue("C3DTools", ObjKey, "BegTxt", "52")
        LenTxt.Text = RegGetValue("C3DTools", ObjKey, "LenTxt", "7")
        GenPts.Checked = RegGetValue("C3DTools", ObjKey, "GenPts", True)
        GenSur.Checked = RegGetValue("C3DTools", ObjKey, "GenSur", True)

        PntGrd.Columns(0).HeaderCell.Style.Alignment =
            DataGridViewContentAlignment.MiddleRight

        ' Surface name and point group start from the same DateTimeKey value. RepSel_Click
        ' replaces both with the report file name.
        SurNam.Text = DateTimeKey(Nothing)
        PntGrp.Text = SurNam.Text

        ' Stays disabled until a section is picked, because CalElv_Click looks up SecLst.Text in
        ' LinDic.
        CalElv.Enabled = False

    End Sub
    Private Sub RepSel_Click(sender As Object, e As EventArgs) Handles RepSel.Click

        Using SelFil As New OpenFileDialog

            SelFil.Filter = "EPA SWMM Report File (*.rpt)|*.rpt"
            SelFil.Title = "Select Report File"

            If SelFil.ShowDialog() = DialogResult.OK Then
                ReadReportFile(SelFil.FileName)

                RepFil.Text = SelFil.FileName
                ' Surface and point group both take the report's base file name, passed through
                ' StripSpecial.
                SurNam.Text = StripSpecial(Path.GetFileNameWithoutExtension(RepFil.Text), "")
                PntGrp.Text = StripSpecial(Path.GetFileNameWithoutExtension(RepFil.Text), "")
            End If

        End Using

    End Sub
    Private Sub SecLst_SelectedIndexChanged(sender As Object, e As EventArgs) Handles SecLst.SelectedIndexChanged

        ' Highlights the first occurrence of the heading in the raw text, then sends Shift+Home to
        ' the focused box.
        RawTxt.SelectionStart = RawTxt.Text.IndexOf(SecLst.Text.Trim)
        RawTxt.SelectionLength = SecLst.Text.Length
        RawTxt.Focus()

        SendKeys.Send("+{HOME}")

        CalElv.Enabled = True
    End Sub
    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        SupExtEditor.ShowHelp(SupExtEditor.ActEdt, ObjKey)
    End Sub
    Private Sub TbrBro_Click(sender As Object, e As EventArgs) Handles TbrBro.Click
        SendToBrowser(PntGrd)
    End Sub
    Private Sub TbrCpy_Click(sender As Object, e As EventArgs) Handles TbrCpy.Click
        SendToClipboard(PntGrd)
    End Sub
    Private Sub TbrExl_Click(sender As Object, e As EventArgs) Handles TbrExl.Click
        SendToExcel(PntGrd, False)
    End Sub
    Private Sub TbrSav_Click(sender As Object, e As EventArgs) Handles TbrSav.Click
        SendToFile(PntGrd)
    End Sub
    Private Sub TbrTbl_Click(sender As Object, e As EventArgs) Handles TbrTbl.Click
        SendToTable(PntGrd)
    End Sub
    Private Sub TbrWrd_Click(sender As Object, e As EventArgs) Handles TbrWrd.Click
        SendToWord(PntGrd, False)
    End Sub

    Sub ReadInputFile(FilNam As String)

        ' Cleared together with the rows so that stored row indexes match the new grid.
        KeyDic.Clear()

        PntGrd.SuspendLayout()
        PntGrd.Rows.Clear()

        Dim NewLin As String = " "

        Dim StrTim As DateTime = Now

        Me.Cursor = Cursors.WaitCursor

        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Extracting Coordinates from Input File ... ", False)
        SupGenSystem.DoEvents()

        Using Lin As New FileStream(FilNam, FileMode.Open, FileAccess.Read, FileShare.Read)

            Using Frd As New StreamReader(Lin)

                ' Lines are skipped up to the [COORDINATES] tag, and the two lines after it are
                ' discarded as column headings.
                Do While Frd.Peek >= 0
                    NewLin = Frd.ReadLine.Trim.Replace(vbTab, " ")

                    If NewLin.StartsWith("[COORDINATES]") Then

                        NewLin = Frd.ReadLine
                        NewLin = Frd.ReadLine
                        Exit Do

                    End If

                Loop

                ' Rows are read until the first line that fails IsValid, taken as the end of the
                ' section, or the end of the file.
                Do While Frd.Peek >= 0
                    NewLin = Frd.ReadLine.Trim.Replace(vbTab, " ").Trim

                    If IsValid(NewLin) Then
                        ' After StripDouble, the line splits on single spaces into name, X and Y.
                        ' Example: "J1 1000.5 2000.25" gives northing 2000.250 and easting
                        ' 1000.500.
                        Dim TmpLst As New List(Of String)(StripDouble(NewLin).Split(Chr(32)))
                        Dim NewRow As Integer = PntGrd.Rows.Add()

                        PntGrd.Item(0, NewRow).Value = StripSpecial(TmpLst.Item(0), "")
                        PntGrd.Item(1, NewRow).Value = ToDouble(TmpLst.Item(2)).ToString("0.000")
                        PntGrd.Item(2, NewRow).Value = ToDouble(TmpLst.Item(1)).ToString("0.000")
                        ' The row header shows a 1-based row number.
                        PntGrd.Rows.Item(NewRow).HeaderCell.Value = SupExtInteger.Add(NewRow, 1).ToString

                        ' A node name that appears twice makes Add throw.
                        KeyDic.Add(TmpLst.Item(0), NewRow)

                    Else
                        Exit Do
                    End If

                Loop

                Frd.Close()

            End Using

            Lin.Close()

        End Using

        PntGrd.ResumeLayout()

        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Extracting Coordinates from Input File ... " &
                      Now.Subtract(StrTim).TotalSeconds.ToString("0.0000 Seconds"), True)
        SupGenSystem.DoEvents()

        Me.Cursor = Cursors.Default

        ' Accept becomes usable only once coordinates have been read.
        Accept.Enabled = True
    End Sub
    Sub ReadReportFile(FilNam As String)

        ' A missing file leaves the earlier report and section list unchanged.
        If Not File.Exists(FilNam) Then Exit Sub

        Dim TmpStr As String = ""
        Dim StrBld As New StringBuilder

        Me.Cursor = Cursors.WaitCursor
        SupGenSystem.DoEvents()

        Using Frd As New StreamReader(FilNam, Encoding.Default)

            Do While Frd.Peek >= 0
                TmpStr = Frd.ReadLine
                StrBld.AppendLine(TmpStr)

            Loop

            Frd.Close()

        End Using

        RawTxt.SuspendLayout()
        RawTxt.Text = StrBld.ToString
        RawTxt.ResumeLayout()

        LinDic.Clear()
        SecLst.Items.Clear()

        ' Splitting on NewLine matches the AppendLine calls above, so StrLst indexes follow the
        ' file's lines.
        StrLst = New List(Of String)(StrBld.ToString.Split({Environment.NewLine}, StringSplitOptions.None))

        ' Starting at 1 and stopping at Count - 2 keeps I - 1 and I + 1 inside the list.
        For I As Integer = 1 To StrLst.Count - 2 Step 1
            If IsValid(StrLst(I)) AndAlso
                StrLst(I - 1).Trim.Contains("*****") AndAlso
                StrLst(I + 1).Trim.Contains("*****") Then
                If ValLst.Contains(StrLst(I).Trim) Then
                    SecLst.Items.Add(StrLst(I).Trim)
                    ' Stores the upper banner line. A heading found twice makes Add throw.
                    LinDic.Add(StrLst(I).Trim, I - 1)
                End If
            End If
        Next

        Me.Cursor = Cursors.Default
        SupGenSystem.DoEvents()

    End Sub

End Class
