' Builds a Civil 3D alignment, up to two layout profiles and a profile view from a picked linear
' figure and two station/elevation grids. The pick buttons fill the grids: the design pick reads a
' 3D figure's own elevations into ProGrd, and the existing pick samples a chosen surface along a
' figure into ExiGrd. Both picks can set SelOid, the path the alignment follows. Accept then reads
' SelOid and the grids in one transaction and creates the objects in dependency order: alignment,
' then profiles, then view. Layer and style choices persist under the ObjKey registry section
' between Load and FormClosing, and the toolbar handlers load, save and export ProGrd.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Public Class ProStaElevData
    ''' <summary>
    ''' True from construction until the last step of MainForm_Load, after the lists are filled and
    ''' the saved selections restored.
    ''' </summary>
    Private IsInit As Boolean = True
    ''' <summary>
    ''' Path for the alignment. It stays Null until DesPik sets it, or until ExiPik sets it while it
    ''' is still Null, and Accept returns at once while it is not valid.
    ''' </summary>
    Private SelOid As ObjectId = ObjectId.Null
    ''' <summary>
    ''' Registry subsection for this dialog's saved layer and style names, and also the topic passed
    ''' to ShowHelp.
    ''' </summary>
    Private ObjKey As String = "ProStaElv"


    ''' <summary>
    ''' Creates everything from the current dialog state, then closes the form; cancelling the point
    ''' prompt brings the form back with nothing created.
    ''' </summary>
    Private Sub Accept_Click(sender As Object, e As EventArgs) Handles Accept.Click
        If Not SelOid.IsValid Then
            Exit Sub
        End If

        'Are we good to go
        If ProGrd.RowCount <= 2 And ExiGrd.RowCount <= 2 Then
            MsgBox("Insufficent Data", MsgBoxStyle.Exclamation, Text)
            Exit Sub
        End If

        'Hide Form
        FormHide(ActEdt, Me, False)

        'Get Insert Point
        Dim O As New Autodesk.AutoCAD.EditorInput.PromptPointOptions(vbCrLf & "DS> Profile Insertion:")
        ' The picked point is where the profile view is placed later.
        Dim R As Autodesk.AutoCAD.EditorInput.PromptPointResult = ActEdt.GetPoint(O)
        If R.Status <> Autodesk.AutoCAD.EditorInput.PromptStatus.OK Then
            FormShow(ActEdt, Me, False)
            Exit Sub
        End If

        '-----------------------------------
        'Open Transaction
        Using Tx As Transaction = ActDbs.TransactionManager.StartTransaction

            '-------------------------------
            'Get Civil Document
            Dim Cd As Autodesk.Civil.ApplicationServices.CivilDocument = Autodesk.Civil.ApplicationServices.CivilApplication.ActiveDocument

            '-------------------------------
            'Create the Alignment
            Dim Bd As Database = ActDbs()

            LayerAdd(Bd, AliLay.Text, -1)
            ' The alignment must exist before the profiles, which attach to it by the name in
            ' AliNam, and before the view, which uses AliOid; LayerAdd is called first so the
            ' named layer is there.
            Dim AliOid As ObjectId = Autodesk.Civil.DatabaseServices.Alignment.Create(Cd, AliNam.Text, "", AliLay.Text, AliSty.Text, AliSet.Text)
            Dim Ali As Autodesk.Civil.DatabaseServices.Alignment = AliOid.GetObject(OpenMode.ForWrite)

            '--------------------------------------------------
            Dim Pth As Curve = SelOid.GetObject(OpenMode.ForRead)
            ' GetData supplies the vertices with bulges, and MidPoints supplies one point per
            ' segment for the arc case.
            Dim Ver As List(Of Vertex3d) = GetData(Pth)
            Dim Mid As List(Of Point3d) = MidPoints(Pth)

            ' Repeating the first vertex lets the loop below emit the closing segment back to the
            ' start.
            If IsClosed(Pth) Then Ver.Add(Ver(0))

            ' Each consecutive pair of vertices becomes one fixed entity, chosen by the bulge of
            ' the first vertex: 4 vertices give I = 0..2, so 3 entities.
            For I As Integer = 0 To Ver.Count - 2
                Dim A As Vertex3d = Ver(I + 0)
                Dim B As Vertex3d = Ver(I + 1)

                If A.Bulge = 0 Then
                    Ali.Entities.AddFixedLine(A.Point, B.Point)
                Else
                    ' Three points (start, the segment's midpoint Mid(I) and end) define the arc,
                    ' which supplies the radius and, through Clockwise, the turn direction for
                    ' AddFixedCurve.
                    Using Arc As New Autodesk.AutoCAD.Geometry.CircularArc3d(A.Point, Mid(I), B.Point)
                        Ali.Entities.AddFixedCurve(Arc.StartPoint, Arc.EndPoint, Arc.Radius, Clockwise(Arc))
                    End Using
                End If
            Next

            '-------------------------------
            'Create Proposed Profile
            'If STA/ELEV is not empty
            If ProGrd.RowCount > 2 Then
                Bd = ActDbs()
                LayerAdd(Bd, ProLay.Text, -1)
                ' Created by layout on the alignment named in AliNam, so the name must match the
                ' alignment created above.
                Dim ProOid As ObjectId = Autodesk.Civil.DatabaseServices.Profile.CreateByLayout(ProNam.Text, Cd, AliNam.Text, ProLay.Text, ProSty.Text, ProSet.Text)
                Dim Pro As Autodesk.Civil.DatabaseServices.Profile = ProOid.GetObject(OpenMode.ForWrite)

                For I As Integer = 0 To ProGrd.RowCount - 3
                    Dim X1 As Double = ProGrd(0, I + 0).Value
                    Dim Y1 As Double = ProGrd(1, I + 0).Value
                    Dim P1 As New Point2d(X1, Y1)

                    Dim X2 As Double = ProGrd(0, I + 1).Value
                    Dim Y2 As Double = ProGrd(1, I + 1).Value
                    Dim P2 As New Point2d(X2, Y2)

                    Pro.Entities.AddFixedTangent(P1, P2)
                Next
            End If

            '-------------------------------
            'Create Existing Profile
            'If STA/ELEV is not empty
            If ExiGrd.RowCount > 2 Then
                Bd = ActDbs()
                LayerAdd(Bd, ExiLay.Text, -1)
                Dim ExiOid As ObjectId = Autodesk.Civil.DatabaseServices.Profile.CreateByLayout(ExiNam.Text, Cd, AliNam.Text, ExiLay.Text, ExiSty.Text, ExiSet.Text)
                Dim Exi As Autodesk.Civil.DatabaseServices.Profile = ExiOid.GetObject(OpenMode.ForWrite)

                ' This loop runs to RowCount - 2, so I + 1 reaches the final row of ExiGrd; each
                ' row is joined to the next by one fixed tangent.
                For I As Integer = 0 To ExiGrd.RowCount - 2
                    Dim X1 As Double = ExiGrd(0, I + 0).Value
                    Dim Y1 As Double = ExiGrd(1, I + 0).Value
                    Dim P1 As New Point2d(X1, Y1)

                    Dim X2 As Double = ExiGrd(0, I + 1).Value
                    Dim Y2 As Double = ExiGrd(1, I + 1).Value
                    Dim P2 As New Point2d(X2, Y2)

                    Exi.Entities.AddFixedTangent(P1, P2)
                Next
            End If

            '-------------------------------
            'Create Profile View

            Dim VueBasOid As ObjectId = Cd.Styles.ProfileViewStyles(VueSty.Text)
            Dim VueBndOid As ObjectId = Cd.Styles.ProfileViewBandSetStyles(VueSet.Text)
            Dim VueBndSet As Autodesk.Civil.DatabaseServices.Styles.ProfileViewBandSetStyle = VueBndOid.GetObject(OpenMode.ForRead)

            ' The view is built on the new alignment at the point picked before the transaction
            ' opened.
            Dim VueOid As ObjectId = Autodesk.Civil.DatabaseServices.ProfileView.Create(AliOid, R.Value, VueNam.Text, VueBndOid, VueBasOid, Nothing)
            Dim Vue As Autodesk.Civil.DatabaseServices.ProfileView = VueOid.GetObject(OpenMode.ForWrite)

            Bd = ActDbs()
            ' LayerAdd both makes sure the layer exists and returns its id, which is then assigned
            ' to the view after creation.
            Vue.LayerId = LayerAdd(Bd, VueLay.Text, -1)
            Vue.Description = "Profile view of alignment '" & Ali.Name & "'"

            'Close Transaction
            Tx.Commit()
        End Using

        'Close form
        Close()
    End Sub

    Private Sub Cancel_Click(sender As Object, e As EventArgs) Handles Cancel.Click
        Close()
    End Sub

    ''' <summary>
    ''' Fills ProGrd with station/elevation pairs taken from a 3D polyline or feature line, and
    ''' always makes it the alignment path.
    ''' </summary>
    Private Sub DesPik_Click(sender As Object, e As EventArgs) Handles DesPik.Click
        'Selection
        FormHide(ActEdt, Me, False)

        Dim O As New Autodesk.AutoCAD.EditorInput.PromptEntityOptions(vbLf & "DS> Select 3D Linear Figure")
        O.SetRejectMessage(vbLf & "Selected is not a supported linear figure !")
        O.AddAllowedClass(GetType(Polyline3d), True)
        O.AddAllowedClass(GetType(Autodesk.Civil.DatabaseServices.FeatureLine), True)

        Dim R As Autodesk.AutoCAD.EditorInput.PromptEntityResult = ActEdt.GetEntity(O)
        If R.Status <> Autodesk.AutoCAD.EditorInput.PromptStatus.OK Then
            FormShow(ActEdt, Me, False)
            Exit Sub
        End If
        ' Set before sampling, so a later ExiPik no longer replaces it.
        SelOid = R.ObjectId

        '----------------------------------------
        'Get the Pts
        Dim Pts As New List(Of Point2d)

        Using Tx As Transaction = ActDbs.TransactionManager.StartTransaction
            Dim Crv As Curve = R.ObjectId.GetObject(OpenMode.ForRead)
            ' A Double loop steps by 1, so it samples whole parameter values only. For EndParam 3
            ' it reads U = 0, 1, 2, 3 and gives four rows; any fractional tail past the last whole
            ' value is skipped.
            For U As Double = 0 To Crv.EndParam

                ' The station is the length along the curve up to U, and the elevation is the Z of
                ' the point there.
                Dim D As Double = Crv.GetDistanceAtParameter(U)
                Dim Z As Double = Crv.GetPointAtParameter(U).Z

                Pts.Add(New Point2d(D, Z))
            Next
            Tx.Commit()
        End Using

        '----------------------------------------
        'Add to Grid
        If Pts.Count > 0 Then
            ProGrd.Rows.Clear()
            For Each P In Pts
                ProGrd.Rows.Add(New Object() {P.X, P.Y, 0.0, ""})
            Next
            ProGrd.CurrentCell = Nothing
        End If

        '----------------------------------------
        'Set ui back
        FormShow(ActEdt, Me, False)
    End Sub

    ''' <summary>
    ''' Samples the surface chosen in ExiLst along any supported linear figure into ExiGrd. The
    ''' figure also becomes the alignment path, but only if no path was chosen before.
    ''' </summary>
    Private Sub ExiPik_Click(sender As Object, e As EventArgs) Handles ExiPik.Click
        'Selection
        FormHide(ActEdt, Me, False)

        Dim O As New Autodesk.AutoCAD.EditorInput.PromptEntityOptions(vbLf & "DS> Select Linear Figure")
        O.SetRejectMessage(vbLf & "Selected is not a supported linear figure !")
        O.AddAllowedClass(GetType(Line), True)
        O.AddAllowedClass(GetType(Polyline), True)
        O.AddAllowedClass(GetType(Polyline2d), True)
        O.AddAllowedClass(GetType(Polyline3d), True)
        O.AddAllowedClass(GetType(Spline), True)
        O.AddAllowedClass(GetType(Autodesk.Civil.DatabaseServices.FeatureLine), True)

        Dim R As Autodesk.AutoCAD.EditorInput.PromptEntityResult = ActEdt.GetEntity(O)
        If R.Status <> Autodesk.AutoCAD.EditorInput.PromptStatus.OK Then
            FormShow(ActEdt, Me, False)
            Exit Sub
        End If

        '-------------------------------
        'Open Transaction
        Using Tx As Transaction = ActDbs.TransactionManager.StartTransaction

            '----------------------------------------
            'Get STA/ELEV
            'Extract the Path
            Dim Dcv As List(Of Point3d) = DeCurved(R.ObjectId.GetObject(OpenMode.ForRead))

            'Get Elevations
            Dim Elv As List(Of Point3d) = Surfaces.Samples(ExiLst.Text, Dcv)

            '----------------------------------------
            'Add to Grid
            If Elv.Count > 0 Then
                ' Stations are cumulative: the first sample is station 0, and each later one adds
                ' Distance from the previous sample, so gaps of 5 and 6 give stations 0, 5 and 11.
                ExiGrd.Rows.Clear()
                Dim Dst As Double = 0
                ExiGrd.Rows.Add(New Object() {0.0, Elv(0).Z})
                For I As Integer = 1 To Elv.Count - 1
                    Dst += Distance(Elv(I - 1), Elv(I - 0), False)
                    ExiGrd.Rows.Add(New Object() {Dst, Elv(I).Z})
                Next
                ' Clearing the current cell leaves no row selected after the refill.
                ExiGrd.CurrentCell = Nothing
            End If

            'Close Transaction
            Tx.Commit()
        End Using

        '----------------------------------------
        'Set default Profile Figure
        'If Inserting new Alignment
        If SelOid.IsNull Then SelOid = R.ObjectId

        '----------------------------------------
        'Set ui back
        FormShow(ActEdt, Me, False)
    End Sub

    ''' <summary>
    ''' Saves the twelve layer and style names for the next Load; object names are not saved,
    ''' because Load generates new ones each time.
    ''' </summary>
    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        RegPutValue("C3DTools", ObjKey, "AliLay", AliLay.Text)
        RegPutValue("C3DTools", ObjKey, "AliSty", AliSty.Text)
        RegPutValue("C3DTools", ObjKey, "AliSet", AliSet.Text)
        RegPutValue("C3DTools", ObjKey, "ExiLay", ExiLay.Text)
        RegPutValue("C3DTools", ObjKey, "ExiSty", ExiSty.Text)
        RegPutValue("C3DTools", ObjKey, "ExiSet", ExiSet.Text)
        RegPutValue("C3DTools", ObjKey, "ProLay", ProLay.Text)
        RegPutValue("C3DTools", ObjKey, "ProSty", ProSty.Text)
        RegPutValue("C3DTools", ObjKey, "ProSet", ProSet.Text)
        RegPutValue("C3DTools", ObjKey, "VueLay", VueLay.Text)
        RegPutValue("C3DTools", ObjKey, "VueSty", VueSty.Text)
        RegPutValue("C3DTools", ObjKey, "VueSet", VueSet.Text)
    End Sub

    ''' <summary>
    ''' Prepares the dialog: theme, default names, surface and style lists, layers, then the saved
    ''' selections.
    ''' </summary>
    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        If DarkTheme(ActEdt) Then SetDark(Me)
        If Not Debugger.IsAttached Then Text = "C3DTools " & Text
        '--------------------------------------------------

        'Setting layer defaults
        AliLay.Text = RegGetValue("C3DTools", ObjKey, "AliLay", "C-MISC-ALIN")
        ExiLay.Text = RegGetValue("C3DTools", ObjKey, "ExiLay", "C-MISC-PROF")
        ProLay.Text = RegGetValue("C3DTools", ObjKey, "ProLay", "C-MISC-PROF")
        VueLay.Text = RegGetValue("C3DTools", ObjKey, "VueLay", "C-MISC-PROF-GRID")

        'DateTime
        Dim Key As String = SupExtDateTime.DateTimeKey(Nothing)

        ' The date-time key gives each session new default names for the alignment, both profiles
        ' and the view.
        AliNam.Text = "ALI" & Key
        ExiNam.Text = "EXI" & Key
        ProNam.Text = "PRO" & Key
        VueNam.Text = "VUE" & Key

        Using Tx As Transaction = ActDbs.TransactionManager.StartTransaction

            Dim Cd As Autodesk.Civil.ApplicationServices.CivilDocument = Autodesk.Civil.ApplicationServices.CivilApplication.ActiveDocument

            '-------------------------------------------------------------
            'Existing Surface
            ExiLst.Items.AddRange(KeyArray(Surfaces.GetNameDict))
            ' The existing-ground frame is enabled only when the drawing has at least one surface,
            ' and the first surface is preselected.
            If ExiLst.Items.Count > 0 Then
                ExiFrm.Enabled = True
                ExiLst.SelectedIndex = 0
            End If

            '-------------------------------------------------------------
            'Alignment
            Dim AliStyCol As Autodesk.Civil.DatabaseServices.Styles.AlignmentStyleCollection = Cd.Styles.AlignmentStyles
            For Each Oid As ObjectId In AliStyCol
                Dim Ali As Autodesk.Civil.DatabaseServices.Styles.AlignmentStyle = Oid.GetObject(OpenMode.ForRead)
                AliSty.Items.Add(Ali.Name)
            Next

            Dim AliSetCol As Autodesk.Civil.DatabaseServices.Styles.AlignmentLabelSetStyleCollection = Cd.Styles.LabelSetStyles.AlignmentLabelSetStyles
            For Each Oid As ObjectId In AliSetCol
                Dim Ali As Autodesk.Civil.DatabaseServices.Styles.AlignmentLabelSetStyle = Oid.GetObject(OpenMode.ForRead)
                AliSet.Items.Add(Ali.Name)
            Next

            '-------------------------------------------------------------
            'Profile
            Dim ProStyCol As Autodesk.Civil.DatabaseServices.Styles.ProfileStyleCollection = Cd.Styles.ProfileStyles
            For Each Oid As ObjectId In ProStyCol
                Dim Pro As Autodesk.Civil.DatabaseServices.Styles.ProfileStyle = Oid.GetObject(OpenMode.ForRead)
                ProSty.Items.Add(Pro.Name)
                ' The existing profile offers the same style list as the proposed one, and the
                ' same is done for label sets below.
                ExiSty.Items.Add(Pro.Name)
            Next

            Dim ProSetCol As Autodesk.Civil.DatabaseServices.Styles.ProfileLabelSetStyleCollection = Cd.Styles.LabelSetStyles.ProfileLabelSetStyles
            For Each Oid As ObjectId In ProSetCol
                Dim Pro As Autodesk.Civil.DatabaseServices.Styles.ProfileLabelSetStyle = Oid.GetObject(OpenMode.ForRead)
                ProSet.Items.Add(Pro.Name)
                ExiSet.Items.Add(Pro.Name)
            Next

            '-------------------------------------------------------------
            'Profile View
            For Each Oid As ObjectId In Cd.Styles.ProfileViewStyles
                Dim Vue As Autodesk.Civil.DatabaseServices.Styles.ProfileViewStyle = Oid.GetObject(OpenMode.ForRead)
                VueSty.Items.Add(Vue.Name)
            Next

            For Each Oid As ObjectId In Cd.Styles.ProfileViewBandSetStyles
                Dim Vue As Autodesk.Civil.DatabaseServices.Styles.ProfileViewBandSetStyle = Oid.GetObject(OpenMode.ForRead)
                VueSet.Items.Add(Vue.Name)
            Next

            ' Get the list of layers in the drawing
            Dim Bd As Database = ActDbs()

            ' One layer list feeds all four layer combos.
            Dim Lst As List(Of String) = LayerList(Bd, False)
            AliLay.Items.AddRange(Lst.ToArray)
            ProLay.Items.AddRange(Lst.ToArray)
            ExiLay.Items.AddRange(Lst.ToArray)
            VueLay.Items.AddRange(Lst.ToArray)

            '-------------------------------
            'Complete the Transaction
            Tx.Commit()
        End Using

        '-------------------------------------------------------------
        'Style selection
        Dim Stl As String = ""

        ' Each style combo starts on its first entry, so a saved name that is missing or no longer
        ' in the drawing leaves that default in place.
        AliSty.SelectedIndex = 0
        AliSet.SelectedIndex = 0
        ProSty.SelectedIndex = 0
        ProSet.SelectedIndex = 0
        ExiSty.SelectedIndex = 0
        ExiSet.SelectedIndex = 0
        VueSty.SelectedIndex = 0
        VueSet.SelectedIndex = 0

        'Alignment
        Stl = RegGetValue("C3DTools", ObjKey, "AliSty", "")
        ' A saved name is applied only if it is valid and still present in the list.
        If IsValid(Stl) And AliSty.Items.Contains(Stl) Then AliSty.Text = Stl

        Stl = RegGetValue("C3DTools", ObjKey, "AliSet", "")
        If IsValid(Stl) And AliSet.Items.Contains(Stl) Then AliSet.Text = Stl

        'Profile
        Stl = RegGetValue("C3DTools", ObjKey, "ProSty", "")
        If IsValid(Stl) And ProSty.Items.Contains(Stl) Then ProSty.Text = Stl

        Stl = RegGetValue("C3DTools", ObjKey, "ProSet", "")
        If IsValid(Stl) And ProSet.Items.Contains(Stl) Then ProSet.Text = Stl

        'Existing
        Stl = RegGetValue("C3DTools", ObjKey, "ExiSty", "")
        If IsValid(Stl) And ExiSty.Items.Contains(Stl) Then ExiSty.Text = Stl

        Stl = RegGetValue("C3DTools", ObjKey, "ExiSet", "")
        If IsValid(Stl) And ExiSet.Items.Contains(Stl) Then ExiSet.Text = Stl

        'Profile view
        Stl = RegGetValue("C3DTools", ObjKey, "VueSty", "")
        If IsValid(Stl) And VueSty.Items.Contains(Stl) Then VueSty.Text = Stl

        Stl = RegGetValue("C3DTools", ObjKey, "VueSet", "")
        If IsValid(Stl) And VueSet.Items.Contains(Stl) Then VueSet.Text = Stl

        '-------------------------------------------------------------
        'Reset flag
        IsInit = False
    End Sub

    ''' <summary>
    ''' Opens help for this dialog using ObjKey as the topic.
    ''' </summary>
    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        ShowHelp(ActEdt, ObjKey)
    End Sub

    ''' <summary>
    ''' This and the following toolbar handlers each export ProGrd to a different target.
    ''' </summary>
    Private Sub TbrCpy_Click(sender As Object, e As EventArgs) Handles TbrCpy.Click
        SendToClipboard(ProGrd)
    End Sub

    Private Sub TbrExl_Click(sender As Object, e As EventArgs) Handles TbrExl.Click
        SendToExcel(ProGrd, False)
    End Sub

    Private Sub TbrExp_Click(sender As Object, e As EventArgs) Handles TbrExp.Click
        SendToFile(ProGrd)
    End Sub

    ''' <summary>
    ''' Appends the rows from a comma-separated file to ProGrd without clearing it first, in the
    ''' same four-column layout TbrSav writes.
    ''' </summary>
    Private Sub TbrLod_Click(sender As Object, e As EventArgs) Handles TbrLod.Click

        '--------------------------------------
        'Select File but exit if cancelled
        Using Dlg As New OpenFileDialog
            Dlg.Filter = "Carlson Profile Files (*.pro)|*.pro"
            Dlg.Title = "Select Data File"

            If Dlg.ShowDialog <> Windows.Forms.DialogResult.OK Then Exit Sub

            '------------------------
            'Define File
            Using Reader As New System.IO.StreamReader(Dlg.FileName, System.Text.Encoding.Default)

                'Loop thrtough file
                While Reader.Peek >= 0
                    Dim Prv As String = Reader.ReadLine
                    Dim Val As New List(Of String)(Prv.Split(","c))

                    'Check for valid data
                    If ToDouble(Val(0).Trim) < 0.0 Then Continue While
                    If ToDouble(Val(1).Trim) <= 0.0 Then Continue While

                    Dim R As Integer = ProGrd.Rows.Add

                    ProGrd(0, R).Value = ToDouble(Val(0).Trim)
                    ProGrd(1, R).Value = ToDouble(Val(1).Trim)
                    ProGrd(2, R).Value = ToDouble(Val(2).Trim)
                    ProGrd(3, R).Value = Val(3).Trim
                End While

                'Close the File
                Reader.Close()
            End Using

        End Using

    End Sub

    Private Sub TbrPrt_Click(sender As Object, e As EventArgs) Handles TbrPrt.Click
        SendToBrowser(ProGrd)
    End Sub

    Private Sub TbrSav_Click(sender As Object, e As EventArgs) Handles TbrSav.Click
        '============================================================
        'Save Data

        Using Dlg As New SaveFileDialog
            Dlg.Filter = "Carlson Profile Files (*.pro)|*.pro"
            Dlg.Title = "Specify Data File"

            If Dlg.ShowDialog <> Windows.Forms.DialogResult.OK Then Exit Sub

            '------------------------
            'Define File
            Using Writer As New System.IO.StreamWriter(Dlg.FileName, False, System.Text.Encoding.Default)
                ' The loop stops at RowCount - 2, so the final grid row is not written. Each row
                ' becomes one line "station,elevation,col2,col3", and the False argument
                ' overwrites any existing file.
                For I As Integer = 0 To ProGrd.RowCount - 2
                    Writer.WriteLine("{0},{1},{2},{3}", ProGrd(0, I).Value, ProGrd(1, I).Value, ProGrd(2, I).Value, ProGrd(3, I).Value)
                Next

                'Close the File
                Writer.Close()
            End Using

        End Using
    End Sub

    Private Sub TbrTbl_Click(sender As Object, e As EventArgs) Handles TbrTbl.Click
        ' The Tag is set to this text just before the grid is passed to SendToTable.
        ProGrd.Tag = "Station/Elevation Data"
        SendToTable(ProGrd)
    End Sub

    Private Sub TbrWrd_Click(sender As Object, e As EventArgs) Handles TbrWrd.Click
        SendToWord(ProGrd, False)
    End Sub
End Class
