' Lists the JPG files of a chosen folder as thumbnails in a grid, shows the stored location and
' view data of a clicked image, and can zoom the active drawing to that place with a direction
' pointer. The last folder and the two checkbox states are kept in the registry under ObjKey; they
' are read at load and written when the handle is destroyed. Load, folder selection and resize all
' rebuild the grid through FillGrid, which stores each file path in its row Tag for the click
' handler to read. Document events keep the drawing code label current and clear the drawn
' pointer.
Imports Autodesk.AutoCAD.ApplicationServices.Core.Application
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Windows.Forms

Public Class ImgThumbReview

    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Registry subkey for this control's settings, also passed as the help topic.
    ''' </summary>
    Dim ObjKey As String = "ImgThmRev"
    ''' <summary>
    ''' Read once when the control is built, with C:\ as the default; every handler reads or
    ''' replaces this shared folder path.
    ''' </summary>
    Dim LstFol As String = RegGetValue("C3DTools", ObjKey, "LstFol", "C:\")

    Private Sub FilGrd_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles FilGrd.CellClick

        'Ignore header clicks
        If e.RowIndex < 0 Then Exit Sub

        'Grab current image selection
        Dim ImgFil As String = FilGrd.Rows.Item(e.RowIndex).Tag

        'Set file name text
        FilNam.Text = Path.GetFileName(ImgFil)

        'Set geo info
        Dim ImgGeo As ImageInfo = GetGeoInfo(ImgFil)
        LatVal.Text = FmtLatitude(ImgGeo.LatVal, 0)
        LonVal.Text = FmtLongitude(ImgGeo.LngVal, 0)
        AltVal.Text = ImgGeo.AltVal.ToString("0.000")
        AziVal.Text = FmtDmsAng(ImgGeo.VueDir, 0)
        DisVal.Text = ImgGeo.VueDis.ToString("0.000")

        ' Zooming needs a drawing code; an LL84 drawing is skipped, so only other codes are
        ' projected.
        If IsValid(DwgCod.Text) Then

            Dim DbsInq As Database = ActDbs()
            Using Trns As Transaction = DbsInq.TransactionManager.StartTransaction

                ' Longitude is X, latitude Y and altitude Z; an image whose three values are all
                ' zero is not zoomed to.
                Dim ImgPos As Point3d = New Point3d(ImgGeo.LngVal, ImgGeo.LatVal, ImgGeo.AltVal)
                If Not ImgPos.Equals(Point3d.Origin) Then

                    If Not DwgCod.Text = "LL84" Then

                        ' Converts the lat/long point into drawing coordinates before zooming and
                        ' drawing.
                        Dim ImgPrj As Point3d = FromLatLon(ImgPos, -1)
                        If ZomOpt.Checked Then
                            EchoString(ActEdt, "DS> Zooming to (" & ToStringXYZ(ImgPrj, "") & ")", True)
                            ZoomCenter(ActEdt, ImgPrj, 0)
                            ' Brings the drawing window forward before the pointer is drawn, and
                            ' again afterwards.
                            AppActivate(Caption(ActEdt))
                            DrawClear(ActEdt)
                            DrawPointer(ActEdt, ImgPrj, ImgGeo.VueDir, 24)
                            AppActivate(Caption(ActEdt))
                        End If

                    End If

                End If

                ' Committed even when nothing was zoomed or drawn.
                Trns.Commit()

            End Using

        End If

    End Sub

    Private Sub FolSel_Click(sender As Object, e As EventArgs) Handles FolSel.Click

        ' The folder dialog only opens when at least one drawing is open.
        If DocumentManager.Count > 0 Then

            Using FolSel As New FolderBrowserDialog
                With FolSel
                    .Description = "Select Image Folder"
                    .ShowNewFolderButton = True
                    If IsValid(LstFol) Then .SelectedPath = LstFol
                End With
                Dim DlgRes As DialogResult = FolSel.ShowDialog()
                If DlgRes = Windows.Forms.DialogResult.OK Then
                    LstFol = FolSel.SelectedPath
                    RegPutValue("C3DTools", ObjKey, "LstFol", LstFol)
                    StaLab.Text = LstFol
                    FillGrid()
                End If
            End Using

        End If

    End Sub

    Private Sub ImgInf_CheckedChanged(sender As Object, e As EventArgs) Handles ImgInf.CheckedChanged

        InfLyo.Visible = ImgInf.Checked

    End Sub

    Private Sub MainForm_Resize(sender As Object, e As EventArgs) Handles Me.Resize

        ' Thumbnail width comes from StaStr's width, so every resize reloads and rescales all
        ' images in the folder.
        If Directory.Exists(LstFol) Then FillGrid()

    End Sub

    Private Sub MainForm_HandleDestroyed(sender As Object, e As EventArgs) Handles Me.HandleDestroyed

        'Save last folder selection
        RegPutValue("C3DTools", ObjKey, "LstFol", LstFol)

        'Save image info state
        RegPutValue("C3DTools", ObjKey, "ImgInf", ImgInf.Checked)

        'Save zoom option state
        RegPutValue("C3DTools", ObjKey, "ZomOpt", ZomOpt.Checked)

    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load

        'Set page colors
        If DarkTheme(ActEdt) Then SetDark(Me)

        'Set image info state
        ImgInf.Checked = RegGetValue("C3DTools", ObjKey, "ImgInf", True)

        'Set zoom option state
        ZomOpt.Checked = RegGetValue("C3DTools", ObjKey, "ZomOpt", True)

        'Set image info visibility
        InfLyo.Visible = ImgInf.Checked

        'Load last image folder
        If IsValid(LstFol) Then
            ' A saved folder that no longer exists leaves the grid empty and shows a message
            ' instead.
            If Directory.Exists(LstFol) Then
                StaLab.Text = LstFol
                FillGrid()
            Else
                StaLab.Text = "Symbol Folder Doesn't Exist!"
            End If
        End If

        'Set document events
        AddHandler DocumentManager.DocumentCreated, AddressOf DocCreated
        AddHandler DocumentManager.DocumentBecameCurrent, AddressOf DocActivated
        AddHandler DocumentManager.DocumentToBeDestroyed, AddressOf DocToBeDestroyed
        ' Called directly so the label and pointer match the drawing that is already open.
        DocCreated(Nothing, Nothing)
        DocActivated(Nothing, Nothing)

        'Set Dwg Projection
        DwgCod.Text = DwgCodeGet()

    End Sub

    Private Sub DocActivated(ByVal sender As Object, ByVal e As DocumentCollectionEventArgs)

        DwgCod.Text = DwgCodeGet()
        DrawClear(ActEdt)

    End Sub

    Private Sub DocCreated(ByVal sender As Object, ByVal e As DocumentCollectionEventArgs)

        DwgCod.Text = DwgCodeGet()
        DrawClear(ActEdt)

    End Sub

    Private Sub DocToBeDestroyed(ByVal sender As Object, ByVal e As DocumentCollectionEventArgs)

        DrawClear(ActEdt)
        DwgCod.Text = ""

    End Sub

    ''' <summary>
    ''' Rebuilds the grid from LstFol, one row per JPG sorted by full path; each row holds a scaled
    ''' thumbnail and its file path in Tag.
    ''' </summary>
    Private Sub FillGrid()

        'Establish column width
        Dim ImgLen As Single = Math.Max(1, StaStr.Width - 25)

        'Load image folder files into list and sort alphabetically by file name
        Dim FolArr() As String = Directory.GetFiles(LstFol, "*.jpg")
        Dim FolLst As List(Of String) = New List(Of String)(FolArr)
        FolLst.Sort()

        'Clear and refill grid
        FilGrd.SuspendLayout()
        ' Old thumbnails are collected before the rows are cleared, then disposed, so the grid
        ' never shows an image that is already disposed.
        Dim OldThm As List(Of Image) = FilGrd.Rows.Cast(Of DataGridViewRow).Select(Function(OldRow) TryCast(OldRow.Cells(0).Value, Image)).ToList
        FilGrd.Rows.Clear()
        OldThm.ForEach(Sub(OldImg) If OldImg IsNot Nothing Then OldImg.Dispose())
        If FolLst.Count > 0 Then
            For Each ImgFil As String In FolLst
                Dim RawImg As Image = Image.FromFile(ImgFil)
                ' Keeps the aspect ratio: a 4000x3000 photo at width 200 gives height 150.
                Dim ImgHit As Integer = CType(ImgLen * RawImg.Height / RawImg.Width, Integer)
                Dim ImgThm As Bitmap = CType(RawImg.GetThumbnailImage(ImgLen, ImgHit, Nothing, Nothing), Bitmap)
                ' The full-size image is released right away; only the thumbnail stays in the
                ' grid.
                RawImg.Dispose()
                Dim ImgInd As Integer = FilGrd.Rows.Add(ImgThm)
                FilGrd.Rows.Item(ImgInd).Tag = ImgFil
                ' Adds 5% spacing: 150 becomes 157.5, which rounds to 158.
                FilGrd.Rows(FilGrd.RowCount - 1).Height = CType(ImgThm.Height * 1.05, Integer)
            Next
        End If
        ' Leaves no cell selected, so no image looks picked after a refill.
        FilGrd.CurrentCell = Nothing
        FilGrd.ResumeLayout()

        'Resize thumbnail column
        FilGrd.AutoResizeColumns()

    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click

        ' Help is only shown when a drawing is open.
        If DocumentManager.Count > 0 Then ShowHelp(ActEdt, ObjKey)

    End Sub

End Class
