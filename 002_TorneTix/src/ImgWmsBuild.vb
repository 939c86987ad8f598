' Lets the user pick a window in the current drawing, list the layers a chosen web map server
' offers, preview a map image of selected layers and insert that image into the drawing. Server
' definitions and credentials come from an XML dataset read on load, while the chosen server and
' the size limit are kept in the registry between sessions. The window corners live in shared
' fields: they are taken in drawing units, converted in place to LL84 latitude/longitude, sent in
' the map request, and converted back to drawing units only when the image is inserted. The image
' button is enabled only after capabilities load, and insertion does nothing until a map image has
' been downloaded to the temp file.
Imports Acd = Autodesk.AutoCAD.ApplicationServices.Application
Imports Abe = Autodesk.AutoCAD.ApplicationServices
Imports Aed = Autodesk.AutoCAD.EditorInput
Imports Adb = Autodesk.AutoCAD.DatabaseServices
Imports Age = Autodesk.AutoCAD.Geometry
Imports System.IO
Imports System.Data


Public Class ImgWmsBuild

    Dim TmsRec As DataRow
    Dim UsrNam As String = ""
    Dim PasWrd As String = ""
    ''' <summary>
    ''' Path of the last downloaded map image; each new download overwrites it, insertion copies it,
    ''' and closing the form deletes it.
    ''' </summary>
    Dim TmpFil As String = ""
    ''' <summary>
    ''' Coordinate system code of the drawing; empty means none is set, and "LL84" skips every
    ''' transform.
    ''' </summary>
    Dim DwgCod As String = ""
    Dim BufFol As String = ""
    Dim DatSet As New DataSet
    ''' <summary>
    ''' Stays True until the Load handler finishes, so the layout reset in
    ''' PrcMth_SelectedIndexChanged does nothing during startup.
    ''' </summary>
    Dim IsInit As Boolean = True
    ''' <summary>
    ''' Minimum corner of the request window, held as LL84 longitude (X) and latitude (Y) once
    ''' WindowCalcLatLong has run.
    ''' </summary>
    Dim LlcPnt As Age.Point3d
    Dim UrcPnt As Age.Point3d
    ''' <summary>
    ''' Serves as the registry subkey for saved settings and as the help topic key.
    ''' </summary>
    Dim ObjKey As String = "ImgWmsGet"
    Dim RowCnt As Integer
    Dim ColCnt As Integer
    Dim TotCnt As Integer
    Dim RowMin As Long
    Dim RowMax As Long
    Dim ColMin As Long
    Dim ColMax As Long

    Private Sub ImgIns_Click(sender As Object, e As EventArgs) Handles ImgIns.Click
        ' Each insertion gets its own file, named from the editor prefix, "WMS", a date-time key
        ' and the temp file's extension, because the temp file is overwritten by the next download
        ' and deleted on close.
        Dim OutFil As String = SupExtEditor.Prefix(SupExtEditor.ActEdt) + "WMS" + SupExtDateTime.DateTimeKey(Nothing) + IO.Path.GetExtension(TmpFil)
        Dim TmpLlc As Age.Point3d = LlcPnt
        Dim TmpUrc As Age.Point3d = UrcPnt
        If System.IO.File.Exists(TmpFil) = False Then Exit Sub
        System.IO.File.Copy(TmpFil, OutFil, True)
        ' The corners are stored in LL84, so they are converted back into the drawing system
        ' before placing the image; local copies keep the fields in LL84 for later requests.
        If DwgCod <> "LL84" Then
            TmpLlc = Project.TransformPoint("LL84", DwgCod, TmpLlc)
            TmpUrc = Project.TransformPoint("LL84", DwgCod, TmpUrc)
        End If
        Using ActTrn As Adb.Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction()
            Dim BlkTblRec As Adb.BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs(), Adb.OpenMode.ForWrite)
            Dim RasImgDef As Adb.RasterImageDef = SupExtDatabase.ImageLoad(SupExtDatabase.ActDbs(), OutFil)
            ' The image is anchored at the lower corner and sized by the corner differences, so it
            ' covers the same area that was requested.
            Dim RasImg As Adb.RasterImage = SupExtBlockRec.AddImage(SupExtEditor.ActSpc, RasImgDef, TmpLlc, TmpUrc.X - TmpLlc.X, TmpUrc.Y - TmpLlc.Y)
            ' Sending the image to the bottom of the draw order keeps existing drawing geometry
            ' visible on top of it.
            SupExtBlockRec.MoveToBottom(BlkTblRec, RasImg.ObjectId)
            ActTrn.Commit()
        End Using

        SupExtEditor.EchoString(SupExtEditor.ActEdt, "The imported image(s) should be used for general reference", True)
        SupExtEditor.EchoString(SupExtEditor.ActEdt, "only.  Use extreme caution when tracing geometry onto images", True)
        SupExtEditor.EchoString(SupExtEditor.ActEdt, "especially if the image represents a large scale area!", True)
        SupExtEditor.ActEdt.Regen()
        Close()
    End Sub

    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' The server and size limit are saved here so the next Load restores them.
        SupExtRegistry.RegPutValue("C3DTools", ObjKey, "WmsSrv", WmsSrv.Text)
        SupExtRegistry.RegPutValue("C3DTools", ObjKey, "WmsMax", WmsMax.Text)
        If System.IO.File.Exists(TmpFil) = True Then System.IO.File.Delete(TmpFil)
    End Sub


    Private Sub MainForm_KeyDown(sender As Object, e As Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then Me.Close()
    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim DatPth As String
        Dim DatRec As DataRow

        If SupExtEditor.DarkTheme(SupExtEditor.ActEdt) Then SupExtControls.SetDark(Me)
        If Not Debugger.IsAttached Then Me.Text = "C3DTools " + Me.Text
        DatPth = MapDefault.GenDatFol + "\" + "WebImgDat"
        ' The schema is read before the data so column types, such as the Boolean Enabled and
        ' Cache flags, come from the .xsd rather than being inferred as text.
        DatSet.ReadXmlSchema(DatPth + ".xsd")
        DatSet.ReadXml(DatPth + ".xml")
        If Debugger.IsAttached Then
            For Each DatRec In DatSet.Tables("Passwords").Rows

            Next
        End If
        ' Only servers flagged Enabled are offered, but WmsServers lookups elsewhere search the
        ' whole table by key.
        For Each DatRec In DatSet.Tables("WmsServers").Rows
            If DatRec.Item("Enabled") = True Then WmsSrv.Items.Add(DatRec.Item("Key"))
        Next
        WmsSrv.Text = SupExtRegistry.RegGetValue("C3DTools", ObjKey, "WmsSrv", "")
        ' The size limit defaults to 1200 pixels on the longer side when no value has been saved.
        WmsMax.Text = SupExtRegistry.RegGetValue("C3DTools", ObjKey, "WmsMax", "1200")

        BufFol = MapDefault.GenWebFol
        DwgCod = Project.DwgCodeGet()
        Me.KeyPreview = True
        IsInit = False
        DoEvents()

    End Sub

    Private Sub MainForm_Resize(sender As Object, e As EventArgs) Handles MyBase.Resize
        WmsUrl.Width = WmsBar.Width - 400
    End Sub

    Private Sub MainForm_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        Dim WinPtr As List(Of Age.Point3d)

        DoEvents()
        ' Without a drawing system the corners cannot be converted, so the top bar is disabled and
        ' no window is taken.
        If DwgCod = "" Then
            MsgBox("Drawing System Not Set!", MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "MapWorks")
            TopBar.Enabled = False
        Else
            WinPtr = SupExtEditor.CurrWindow(SupExtEditor.ActEdt)
            ' The current view window becomes the initial request window; PntExtents fills LlcPnt
            ' and UrcPnt through their ByRef arguments.
            Call SupGenMath.PntExtents(WinPtr, LlcPnt, UrcPnt)
            Call PrcMth_SelectedIndexChanged(Nothing, Nothing)
            ' Conversion to lat/long must follow the corner assignment, because it rewrites the
            ' same fields in place.
            Call WindowCalcLatLong()
        End If

    End Sub


    ''' <summary>
    ''' Resets the status note and the preview area to a blank bitmap once the form has finished
    ''' loading.
    ''' </summary>
    Private Sub PrcMth_SelectedIndexChanged(sender As Object, e As EventArgs)
        If IsInit = False Then
            WmsBar.Visible = True
            SplCon.Panel1Collapsed = False
            StaNot.Text = ""
            StaNot.Tag = ""
            Call WindowViewReset()
        End If
    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        Call SupExtEditor.ShowHelp(SupExtEditor.ActEdt, ObjKey)
    End Sub


    Private Sub StaLbl_Click(sender As Object, e As EventArgs) Handles StaNot.Click
        ' The Tag holds a target to open; an empty Tag makes the click do nothing.
        If CStr(StaNot.Tag).Length > 0 Then
            Process.Start(StaNot.Tag)
        End If
    End Sub
    Private Sub StaLbl_MouseEnter(sender As Object, e As EventArgs) Handles StaNot.MouseEnter
        Me.Cursor = Cursors.Hand
    End Sub

    Private Sub StaLbl_MouseLeave(sender As Object, e As EventArgs) Handles StaNot.MouseLeave
        Me.Cursor = Cursors.Default
    End Sub


    Private Sub WinPik_Click(sender As Object, e As EventArgs) Handles WinPik.Click

        Dim FstPtr As Aed.PromptPointResult
        Dim FstOpt As Aed.PromptPointOptions
        Dim OthPtr As Aed.PromptPointResult
        Dim OthOpt As Aed.PromptCornerOptions
        Dim WinExt As Adb.Extents3d
        ' The form is hidden so the user can pick points in the drawing, and it is shown again
        ' below even when either pick is cancelled.
        SupExtEditor.FormHide(SupExtEditor.ActEdt, Me, False)
        FstOpt = New Aed.PromptPointOptions(ControlChars.NewLine + "DS> First Corner")
        FstPtr = SupExtEditor.ActEdt.GetPoint(FstOpt)
        If FstPtr.Status = Aed.PromptStatus.OK Then
            OthOpt = New Aed.PromptCornerOptions(ControlChars.NewLine + "DS> Other Corner", FstPtr.Value)
            OthPtr = SupExtEditor.ActEdt.GetCorner(OthOpt)
            If OthPtr.Status = Aed.PromptStatus.OK Then
                ' Feeding both picks into Extents3d orders the corners, so LlcPnt gets the minimum
                ' X and Y whichever corner was picked first.
                WinExt = New Adb.Extents3d
                WinExt.AddPoint(FstPtr.Value)
                WinExt.AddPoint(OthPtr.Value)
                LlcPnt = WinExt.MinPoint
                UrcPnt = WinExt.MaxPoint
                ' The fresh corners are in drawing units here, which WindowCalcLatLong expects
                ' before converting them.
                Call WindowCalcLatLong()
                Call WindowViewReset()
            End If
        End If
        SupExtEditor.FormShow(SupExtEditor.ActEdt, Me, False)

    End Sub

    ''' <summary>
    ''' Converts the corners in place from the drawing system to LL84; the input must be in drawing
    ''' units, which both callers provide just before calling, since a second call would transform
    ''' already converted values.
    ''' </summary>
    Private Sub WindowCalcLatLong()
        If DwgCod <> "LL84" Then
            LlcPnt = Project.TransformPoint(DwgCod, "LL84", LlcPnt)
            UrcPnt = Project.TransformPoint(DwgCod, "LL84", UrcPnt)
        End If
        ' Echoes the window rounded to four decimals, for example
        ' (-97.1234,32.5678)-(-97.1000,32.6000).
        SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Lat/Long Window (" + LlcPnt.X.ToString("N4") + "," + LlcPnt.Y.ToString("N4") + ")" + "-" + "(" + UrcPnt.X.ToString("N4") + "," + UrcPnt.Y.ToString("N4") + ")", True)
    End Sub


    Private Sub WindowViewReset()
        ' A blank bitmap the size of the panel clears any previous preview.
        VuePic.Image = New Bitmap(VuePan.Width, VuePan.Height)
    End Sub

    Private Sub WmsCap_Click(sender As Object, e As EventArgs) Handles WmsCap.Click
        ' Single quotes are doubled so a server key containing an apostrophe still forms a valid
        ' filter expression.
        Dim SrvRws As DataRow() = DatSet.Tables("WmsServers").Select("KEY = '" + WmsSrv.Text.Replace("'", "''") + "'")
        If SrvRws.Length = 0 Then Exit Sub
        Dim SrvRec As DataRow = SrvRws(0)
        Dim XmlDoc As Xml.XmlDocument
        Dim RtnStr As String
        Dim LayNod As Xml.XmlNodeList
        WmsUrl.Text = SrvRec.Item("GetCap")
        UsrNam = ""
        PasWrd = ""
        ' Every password row whose Server text appears in the capabilities URL is applied, so the
        ' last match wins; a server without one sends none.
        For Each DatRow As DataRow In DatSet.Tables("Passwords").Rows
            If WmsUrl.Text.Contains(DatRow.Item("Server")) Then
                UsrNam = DatRow.Item("Username")
                PasWrd = DatRow.Item("Password")
            End If
        Next

        Me.Cursor = Cursors.WaitCursor
        DoEvents()
        ' On a failed request WmsGetCap returns an empty document, so HasChildNodes is False and
        ' the grid and buttons stay as they are.
        XmlDoc = WmsGetCap(WmsUrl.Text)
        If XmlDoc.HasChildNodes = True Then
            Dim XmlNod As Xml.XmlElement = XmlDoc.DocumentElement
            Dim LayCol As DataGridViewColumn
            WmsGrd.Rows.Clear()
            ' Auto-sizing is turned off while rows are added so columns are not measured again for
            ' each row, then restored to AllCells once filling ends.
            WmsGrd.SuspendLayout()

            For Each LayCol In WmsGrd.Columns
                LayCol.AutoSizeMode = DataGridViewAutoSizeColumnMode.None
            Next

            ' GetElementsByTagName finds Layer elements at every depth, so nested layers are
            ' listed alongside their parents.
            LayNod = XmlNod.GetElementsByTagName("Layer")
            SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Evaluating:", LayNod.Count)
            For Each XmlLay As Xml.XmlNode In LayNod
                Dim XmlName As String = ""
                Dim XmlTitl As String = ""
                Dim MinLat As Double
                Dim MaxLat As Double
                Dim MinLon As Double
                Dim MaxLon As Double
                For Each XmlRec As Xml.XmlNode In XmlLay
                    Select Case XmlRec.Name
                        Case "Name"
                            XmlName = XmlRec.InnerText
                        Case "Title"
                            XmlTitl = XmlRec.InnerText
                        ' Bounds are read from either the element form or the attribute form of
                        ' the box; Val yields 0 for text that is not a number.
                        Case "EX_GeographicBoundingBox"
                            For Each XmlSubRec As Xml.XmlNode In XmlRec
                                Select Case XmlSubRec.Name
                                    Case "westBoundLongitude"
                                        MinLon = Val(XmlSubRec.InnerText)
                                    Case "southBoundLatitude"
                                        MinLat = Val(XmlSubRec.InnerText)
                                    Case "eastBoundLongitude"
                                        MaxLon = Val(XmlSubRec.InnerText)
                                    Case "northBoundLatitude"
                                        MaxLat = Val(XmlSubRec.InnerText)
                                End Select
                            Next
                        Case "LatLonBoundingBox"
                            MinLon = Val(XmlRec.Attributes("minx").InnerText)
                            MinLat = Val(XmlRec.Attributes("miny").InnerText)
                            MaxLon = Val(XmlRec.Attributes("maxx").InnerText)
                            MaxLat = Val(XmlRec.Attributes("maxy").InnerText)
                    End Select
                Next
                ' A layer is listed only when it has both a Name and a Title; the Title is shown,
                ' and the Name, kept in the row Tag, is what the map request sends.
                If XmlName.Length > 0 Then
                    If XmlTitl.Length > 0 Then
                        Dim RowInd As Integer = WmsGrd.Rows.Add()
                        WmsGrd.Item("LayTog", RowInd).Value = False
                        WmsGrd.Item("LayDes", RowInd).Value = XmlTitl
                        WmsGrd.Item("LatBot", RowInd).Value = MinLat
                        WmsGrd.Item("LonLft", RowInd).Value = MinLon
                        WmsGrd.Item("LatTop", RowInd).Value = MaxLat
                        WmsGrd.Item("LonRgt", RowInd).Value = MaxLon
                        WmsGrd.Rows(RowInd).Tag = XmlName
                    End If
                End If
                SupExtEditor.ProgressBump(SupExtEditor.ActEdt)
            Next
            SupExtEditor.ProgressStop(SupExtEditor.ActEdt)
            For Each LayCol In WmsGrd.Columns
                LayCol.AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
            Next
            WmsGrd.Columns("LayDes").AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            WmsGrd.ResumeLayout()
            ' Rows are sorted by title after filling, so grid order does not follow the
            ' capabilities order.
            WmsGrd.Sort(WmsGrd.Columns("LayDes"), System.ComponentModel.ListSortDirection.Ascending)
            WmsMax.Enabled = True
            WmsImg.Enabled = True
        End If
        Me.Cursor = Cursors.Default
        DoEvents()

    End Sub


    Private Sub WmsImg_Click(sender As Object, e As EventArgs) Handles WmsImg.Click
        Dim LayStr As String = ""
        For Idx As Integer = 0 To WmsGrd.RowCount - 1
            ' Checked layers are joined with commas in grid order, for example "roads,parcels".
            If WmsGrd.Item("LayTog", Idx).Value = True Then
                LayStr &= IIf(LayStr.Length > 0, ",", "")
                LayStr &= WmsGrd.Rows(Idx).Tag
            End If
        Next
        If LayStr.Length > 0 Then
            Dim WmsObj As Adb.Extents3d = New Adb.Extents3d(LlcPnt, UrcPnt)
            Dim ImgWid As Integer
            Dim ImgHgt As Integer
            ' One side is set to the size limit and the other scaled by the window ratio; in the
            ' first branch a limit of 1200 with a window 0.02 wide and 0.01 high gives 1200 by
            ' 600, and the Double result is rounded when assigned to Integer.
            If SupExtExtents3d.Aspect(WmsObj) > 1 Then
                ImgWid = WmsMax.Text
                ImgHgt = WmsMax.Text * (SupExtExtents3d.Height(WmsObj) / SupExtExtents3d.Width(WmsObj))
            Else
                ImgWid = WmsMax.Text * (SupExtExtents3d.Width(WmsObj) / SupExtExtents3d.Height(WmsObj))
                ImgHgt = WmsMax.Text
            End If

            Dim SrvRec As DataRow = DatSet.Tables("WmsServers").Select("KEY = '" + WmsSrv.Text.Replace("'", "''") + "'")(0)
            Dim GetMap As String = SrvRec.Item("GetMap")
            ' The corners are written in round-trip invariant format so no precision is lost and
            ' the decimal separator is always a period, whatever the user's locale.
            GetMap = GetMap.Replace("[x1]", LlcPnt.X.ToString("R", System.Globalization.CultureInfo.InvariantCulture))
            GetMap = GetMap.Replace("[y1]", LlcPnt.Y.ToString("R", System.Globalization.CultureInfo.InvariantCulture))
            GetMap = GetMap.Replace("[x2]", UrcPnt.X.ToString("R", System.Globalization.CultureInfo.InvariantCulture))
            GetMap = GetMap.Replace("[y2]", UrcPnt.Y.ToString("R", System.Globalization.CultureInfo.InvariantCulture))
            GetMap = GetMap.Replace("[LayStr]", LayStr)
            GetMap = GetMap.Replace("[ImgWid]", ImgWid)
            GetMap = GetMap.Replace("[ImgHgt]", ImgHgt)

            WmsUrl.Text = GetMap
            Me.Cursor = Cursors.WaitCursor
            DoEvents()
            ' The extension follows the requested format: a URL containing "image/png", in any
            ' case, gives png, otherwise jpg.
            TmpFil = System.IO.Path.GetTempPath + "tempfile." & IIf(GetMap.ToLower.Contains("image/png"), "png", "jpg")
            If WmsGetMap(GetMap, TmpFil) = True Then
                ' The file is opened with shared read-write access and copied into a new Bitmap,
                ' so the preview holds no lock on the temp file once the streams close.
                Using LclFil As FileStream = New FileStream(TmpFil, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                    Using LclImg As System.Drawing.Image = System.Drawing.Image.FromStream(LclFil)
                        VuePic.Image = New Bitmap(LclImg)
                    End Using
                    LclFil.Close()
                End Using
            End If

            Me.Cursor = Cursors.Default
            DoEvents()
        Else
                MsgBox("No Layers Selected", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, Me.Text)
        End If

    End Sub

    Private Sub WmsGrd_CurrentCellDirtyStateChanged(sender As Object, e As EventArgs) Handles WmsGrd.CurrentCellDirtyStateChanged
        ' Committing at once makes a checkbox click update the cell value right away, so
        ' WmsImg_Click reads the current state.
        If WmsGrd.IsCurrentCellDirty Then WmsGrd.CommitEdit(DataGridViewDataErrorContexts.Commit)
    End Sub

    Private Sub WmsSrv_SelectedIndexChanged(sender As Object, e As EventArgs) Handles WmsSrv.SelectedIndexChanged
        If WmsSrv.SelectedIndex > -1 Then
            Dim SrvRec As DataRow = DatSet.Tables("WmsServers").Select("KEY = '" + WmsSrv.Text.Replace("'", "''") + "'")(0)
            WmsDes.Text = SrvRec.Item("Desc")

        End If
        ' A new server invalidates the listed layers, so map requests stay disabled until
        ' capabilities are fetched again.
        WmsMax.Enabled = False
        WmsImg.Enabled = False
        WmsUrl.Text = ""

    End Sub


    Private Sub WmsAll_Click(sender As Object, e As EventArgs) Handles WmsAll.Click
        WmsGrdToggle(True)
    End Sub

    Private Sub WmsExl_Click(sender As Object, e As EventArgs) Handles WmsExl.Click
        Call SupExtDataGrid.SendToExcel(WmsGrd, False)
    End Sub

    Private Sub WmsNon_Click(sender As Object, e As EventArgs) Handles WmsNon.Click
        WmsGrdToggle(False)
    End Sub

    Private Sub WmsWrd_Click(sender As Object, e As EventArgs) Handles WmsWrd.Click
        Call SupExtDataGrid.SendToWord(WmsGrd, False)
    End Sub

    ''' <summary>
    ''' Sets the check state of every grid row, advancing the progress display once per row.
    ''' </summary>
    Private Sub WmsGrdToggle(SetTog As Boolean)
        WmsGrd.SuspendLayout()
        SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Setting:", WmsGrd.RowCount)
        For Idx As Integer = 0 To WmsGrd.RowCount - 1
            WmsGrd.Item("LayTog", Idx).Value = SetTog
            SupExtEditor.ProgressBump(SupExtEditor.ActEdt)
        Next
        SupExtEditor.ProgressStop(SupExtEditor.ActEdt)
        WmsGrd.ResumeLayout()
    End Sub

    Private Function WmsGetCap(CapPrm As String) As Xml.XmlDocument
        Dim FilNam As String = ""
        ' Keys are compared case-insensitively, and a cache path is built only when the server row
        ' has Cache set; otherwise FilNam stays empty and no cache file is read or written.
        For Each DatRow As DataRow In DatSet.Tables("WmsServers").Rows
            If DatRow.Item("Key").ToString.ToUpper = WmsSrv.Text.ToUpper Then
                If DatRow.Item("Cache") = True Then
                    FilNam = BufFol + "\" & DatRow.Item("Key") & " Capabilities.xml"
                End If
            End If
        Next
        Dim XmlDoc As New Xml.XmlDocument

        If System.IO.File.Exists(FilNam) Then
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Retrieving Cached Capabilities ... ", False)
            XmlDoc.Load(FilNam)
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Retrieving Cached Capabilities ... Done.", True)
        Else
            Try
                SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Requesting Capabilities File ... ", False)
                ' TLS 1.2 is set process-wide before the request, so it also applies to the later
                ' map requests.
                System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
                Dim WmsReq As System.Net.WebRequest
                Dim WmsRsp As System.Net.WebResponse
                WmsReq = System.Net.WebRequest.Create(CapPrm)
                ' Credentials are attached only when both the username and the password are
                ' non-empty.
                If UsrNam.Length > 0 AndAlso PasWrd.Length > 0 Then
                    WmsReq.Credentials = New System.Net.NetworkCredential(UsrNam, PasWrd)
                End If
                WmsRsp = WmsReq.GetResponse()
                Using LclFil As New System.IO.StreamReader(WmsRsp.GetResponseStream())
                    XmlDoc.LoadXml(LclFil.ReadToEnd)
                    LclFil.Close()
                End Using
                If FilNam.Length > 0 Then
                    ' A fetched document is written to the cache only if no file exists there, so
                    ' the first saved copy is reused until it is removed.
                    If System.IO.File.Exists(FilNam) = False Then XmlDoc.Save(FilNam)
                End If
                SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Requesting Capabilities File ... Done.", True)
            Catch ex As Exception
                ' Errors are reported and swallowed, leaving XmlDoc empty for the caller to
                ' detect.
                MsgBox(ex.ToString)
            End Try
        End If
        Return XmlDoc
    End Function


    ''' <summary>
    ''' Downloads the map image, decodes it as a bitmap and saves it in the format that matches the
    ''' target file's extension; returns True only when every step succeeds.
    ''' </summary>
    Private Function WmsGetMap(MapPrm As String, FilNam As String) As Boolean
        WmsGetMap = False
        Try
            Dim WmsReq As System.Net.WebRequest
            WmsReq = System.Net.WebRequest.Create(MapPrm)
            If UsrNam.Length > 0 AndAlso PasWrd.Length > 0 Then
                WmsReq.Credentials = New System.Net.NetworkCredential(UsrNam, PasWrd)
            End If
            Using WmsRsp As System.Net.WebResponse = WmsReq.GetResponse()
                Using RspStr As IO.Stream = WmsRsp.GetResponseStream()
                    ' Decoding the response as a bitmap makes a non-image reply, such as an error
                    ' page, raise an exception and return False.
                    Using FilRes As Bitmap = New Bitmap(RspStr)
                        FilRes.Save(FilNam, SupExtImage.FormatByExt(IO.Path.GetExtension(FilNam)))
                    End Using
                End Using
            End Using
            WmsGetMap = True
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Function


    ''' <summary>
    ''' Copies a stream to a file in fixed-size chunks, stopping when Read returns zero bytes.
    ''' </summary>
    Private Shared Sub WmsStreamToFile(SrcStr As IO.Stream, TarFil As String)
        Const BufSiz As Integer = 4096
        Dim BytCnt As Integer
        Using Buffer = New BufferedStream(SrcStr)
            Using Output As IO.FileStream = IO.File.OpenWrite(TarFil)
                Dim Bytes(BufSiz) As Byte
                Do
                    BytCnt = Buffer.Read(Bytes, 0, Bytes.Length)
                    If (BytCnt > 0) Then Output.Write(Bytes, 0, BytCnt)
                Loop While (BytCnt > 0)
            End Using
        End Using
    End Sub

End Class
