' Lists the JPEG files of a chosen folder as thumbnails, and clicking a thumbnail shows that
' image's geotag values and, when zoom is enabled, zooms the active drawing to the projected
' position and draws a direction pointer there. The last folder and the two checkbox states
' persist in the registry: they are read at construction and load, and written when a folder is
' picked and when the form handle is destroyed. FillGrid tags each row with the image's full path,
' which the cell click handler reads back. Document events keep the drawing code label current and
' clear the transient graphics.
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Public Class ImgThumbReview

    Private ObjKey As String = "ImgThmRev"

    ''' <summary>
    ''' Read once when the form is built, falling back to C:\ when no value is stored; the folder
    ''' dialog, load, grid fill and shutdown handlers all share it.
    ''' </summary>
    Private LstFol As String = SupExtRegistry.RegGetValue("C3DTools", ObjKey, "LstFol", "C:\")

    Private Sub FilGrd_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles FilGrd.CellClick

        ' Header clicks report a row index of -1 and have no image behind them.
        If e.RowIndex < 0 Then Exit Sub

        ' FillGrid stores the image's full path in the row tag.
        Dim ImgFil As String = FilGrd.Rows(e.RowIndex).Tag

        FilNam.Text = IO.Path.GetFileName(ImgFil)
        Dim ImgInf As SupExtImage.ImageInfo = SupExtImage.GetGeoInfo(ImgFil)

        LatVal.Text = SupGenFormat.FmtLatitude(ImgInf.LatVal, 0)
        LonVal.Text = SupGenFormat.FmtLongitude(ImgInf.LngVal, 0)
        AltVal.Text = ImgInf.AltVal.ToString("0.000")
        AziVal.Text = SupGenFormat.FmtDmsAng(ImgInf.VueDir, 0)
        DisVal.Text = ImgInf.VueDis.ToString("0.000")

        ' Projection and zooming need a drawing code, so an empty or invalid code only fills the
        ' text fields.
        If SupExtStrings.IsValid(DwgCod.Text) Then

            ' START TRANSACTION ---------------------------------------------------------------------------------------
            Using myT As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction

                Dim ImgCor As New Point3d(ImgInf.LngVal, ImgInf.LatVal, ImgInf.AltVal)
                ' A point exactly at the origin is taken as an image without a geotag, and a
                ' drawing code of exactly LL84 skips the projection and zoom.
                If Not ImgCor.Equals(Point3d.Origin) AndAlso Not DwgCod.Text = "LL84" Then

                    Dim SetCor As Point3d = Project.FromLatLon(ImgCor, -1)

                    If ZomOpt.Checked Then
                        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Zooming to (" & SupExtPoint3d.ToStringXYZ(SetCor, "") & ")", True)
                        SupExtEditor.ZoomCenter(SupExtEditor.ActEdt(), SetCor, 0)
                        ' Focus goes to the editor window before and after the pointer is drawn.
                        AppActivate(SupExtEditor.Caption(SupExtEditor.ActEdt))
                        SupExtEditor.DrawClear(SupExtEditor.ActEdt)
                        SupExtEditor.DrawPointer(SupExtEditor.ActEdt, SetCor, ImgInf.VueDir, 24)
                        AppActivate(SupExtEditor.Caption(SupExtEditor.ActEdt))
                    End If

                End If

                ' The commit closes the transaction even when nothing was written.
                myT.Commit()

            End Using
            ' END TRANSACTION -----------------------------------------------------------------------------------------

        End If

    End Sub

    Private Sub FolSel_Click(sender As Object, e As EventArgs) Handles FolSel.Click

        ' The dialog opens only when a document is open.
        If Application.DocumentManager.Count > 0 Then
            Using DlgSet As New FolderBrowserDialog
                With DlgSet
                    .Description = "Select Image Folder"
                    .ShowNewFolderButton = True
                    If SupExtStrings.IsValid(LstFol) Then
                        .SelectedPath = LstFol
                    End If
                    If .ShowDialog = Windows.Forms.DialogResult.OK Then
                        LstFol = .SelectedPath
                        ' The folder is stored right away, not only when the form handle is
                        ' destroyed.
                        SupExtRegistry.RegPutValue("C3DTools", ObjKey, "LstFol", LstFol)
                        StaLab.Text = LstFol
                        FillGrid()
                    End If
                End With
            End Using
        End If

    End Sub

    Private Sub ImgInf_CheckedChanged(sender As Object, e As EventArgs) Handles ImgInf.CheckedChanged
        InfLyo.Visible = ImgInf.Checked
    End Sub

    Private Sub MainForm_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        ' Thumbnail width follows the status strip width, so every resize reloads all the images
        ' from disk.
        FillGrid()
    End Sub

    Private Sub MainForm_HandleDestroyed(sender As Object, e As EventArgs) Handles Me.HandleDestroyed
        ' These removals match the AddHandler calls in MainForm_Load, so document events stop
        ' reaching the closed form.
        RemoveHandler Application.DocumentManager.DocumentCreated, AddressOf DocCreated
        RemoveHandler Application.DocumentManager.DocumentBecameCurrent, AddressOf DocActivated
        RemoveHandler Application.DocumentManager.DocumentToBeDestroyed, AddressOf DocToBeDestroyed
        SupExtRegistry.RegPutValue("C3DTools", ObjKey, "LstFol", LstFol)
        SupExtRegistry.RegPutValue("C3DTools", ObjKey, "ImgInf", ImgInf.Checked)
        SupExtRegistry.RegPutValue("C3DTools", ObjKey, "ZomOpt", ZomOpt.Checked)
    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' If the AutoCAD GUI is set to Dark then set the color scheme
        If SupExtEditor.DarkTheme(SupExtEditor.ActEdt) Then SupExtControls.SetDark(Me)

        ' Both options default to checked when no registry value exists.
        ImgInf.Checked = SupExtRegistry.RegGetValue("C3DTools", ObjKey, "ImgInf", True)
        ZomOpt.Checked = SupExtRegistry.RegGetValue("C3DTools", ObjKey, "ZomOpt", True)
        InfLyo.Visible = ImgInf.Checked

        If SupExtStrings.IsValid(LstFol) Then
            If IO.Directory.Exists(LstFol) Then
                StaLab.Text = LstFol
                FillGrid()
            Else
                ' The grid stays empty when the stored folder is gone.
                StaLab.Text = "Symbol Folder Doesn't Exist!"
            End If
        End If

        AddHandler Application.DocumentManager.DocumentCreated, AddressOf DocCreated
        AddHandler Application.DocumentManager.DocumentBecameCurrent, AddressOf DocActivated
        AddHandler Application.DocumentManager.DocumentToBeDestroyed, AddressOf DocToBeDestroyed

        ' Called by hand so a document already open at load gets the same setup as a newly opened
        ' one.
        DocCreated(Nothing, Nothing)
        DocActivated(Nothing, Nothing)

        DwgCod.Text = Project.DwgCodeGet()

    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        If Application.DocumentManager.Count > 0 Then
            SupExtEditor.ShowHelp(SupExtEditor.ActEdt, ObjKey)
        End If
    End Sub

    Private Sub DocActivated(sender As Object, e As Autodesk.AutoCAD.ApplicationServices.DocumentCollectionEventArgs)
        DwgCod.Text = Project.DwgCodeGet()
        SupExtEditor.DrawClear(SupExtEditor.ActEdt())
    End Sub

    Private Sub DocCreated(sender As Object, e As Autodesk.AutoCAD.ApplicationServices.DocumentCollectionEventArgs)
        DwgCod.Text = Project.DwgCodeGet()
        SupExtEditor.DrawClear(SupExtEditor.ActEdt())
    End Sub

    Private Sub DocToBeDestroyed(sender As Object, e As Autodesk.AutoCAD.ApplicationServices.DocumentCollectionEventArgs)
        SupExtEditor.DrawClear(SupExtEditor.ActEdt())
        ' The label is blanked because the document it described is closing.
        DwgCod.Text = ""
    End Sub


    Private Sub FillGrid()

        ' Thumbnails are 25 pixels narrower than the status strip.
        Dim ResGrdWid As Single = StaStr.Width - 25
        If Not IO.Directory.Exists(LstFol) Then Exit Sub
        Dim JpgFils() As String = IO.Directory.GetFiles(LstFol, "*.jpg")
        Dim LstFil1 As New List(Of String)(JpgFils)
        LstFil1.Sort()

        FilGrd.SuspendLayout()
        Dim OldImgs As New List(Of Image)
        ' The old thumbnails are collected before the rows are cleared and disposed only
        ' afterwards, so no row still shows a disposed image.
        For Each OldRow As DataGridViewRow In FilGrd.Rows
            If OldRow.IsNewRow Then Continue For
            Dim OldImg As Image = TryCast(OldRow.Cells(0).Value, Image)
            If OldImg IsNot Nothing Then OldImgs.Add(OldImg)
        Next
        FilGrd.Rows.Clear()
        For Each OldImg As Image In OldImgs
            OldImg.Dispose()
        Next

        If LstFil1.Count > 0 Then

            For Each ImgFil As String In LstFil1

                Dim ImgInp As Image = Image.FromFile(ImgFil)
                ' The height keeps the aspect ratio: with a 750-pixel width and a 4000x3000 image,
                ' 750*3000/4000 = 562.5, which converts to 562 under banker's rounding.
                Dim ImgHit As Integer = (ResGrdWid * ImgInp.Height) / ImgInp.Width
                Dim ImgThm As Bitmap = ImgInp.GetThumbnailImage(ResGrdWid, ImgHit, Nothing, IntPtr.Zero)
                ' Disposing the full image releases the file while the grid keeps only the
                ' thumbnail.
                ImgInp.Dispose()
                Dim ThmIdx As Integer = FilGrd.Rows.Add(ImgThm)
                FilGrd.Rows(ThmIdx).Tag = ImgFil

                ' Adjust the image height for easier scrolling across the drawing
                FilGrd.Rows(FilGrd.RowCount - 1).Height = ImgThm.Height * 1.05

            Next
        End If

        ' Clearing the current cell leaves no row selected, so no image is marked until the user
        ' clicks one.
        FilGrd.CurrentCell = Nothing
        FilGrd.ResumeLayout()
        FilGrd.AutoResizeColumns()

    End Sub

End Class
