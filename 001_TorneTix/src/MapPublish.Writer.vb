Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

''' <summary>
''' The wizard's steps and its writer: the chosen layers' (or selection's) objects, taken from the drawing's system to
''' LL84, written as KML / KMZ (Google Earth) or as an HTML page on Leaflet or Google Maps.
''' </summary>
Partial Class MapPublish

    ''' <summary>The grid form of SendToBrowser (the name stands in two modules).</summary>
    Private Shared Sub SendToBrowser(ByVal Grd As DataGridView)
        SupExtDataGrid.SendToBrowser(Grd)
    End Sub

    ''' <summary>Tile layers offered: name, tile address, highest zoom.</summary>
    Private Shared ReadOnly BakMap As New Dictionary(Of String, Tuple(Of String, Integer)) From {
        {"OpenStreetMap", Tuple.Create("https://tile.openstreetmap.org/{z}/{x}/{y}.png", 19)},
        {"OpenTopoMap", Tuple.Create("https://tile.opentopomap.org/{z}/{x}/{y}.png", 17)},
        {"Esri World Imagery", Tuple.Create("https://server.arcgisonline.com/ArcGIS/rest/services/World_Imagery/MapServer/tile/{z}/{y}/{x}", 19)}}
    ''' <summary>
    ''' Each tuple holds a tile address template and the highest zoom. BuildAllLayers copies the
    ''' overlays into LeaOvl, and UpdateRange and Html then read the grid rows, not this dictionary.
    ''' </summary>
    Private Shared ReadOnly OvlMap As New Dictionary(Of String, Tuple(Of String, Integer)) From {
        {"OpenRailwayMap", Tuple.Create("https://tiles.openrailwaymap.org/standard/{z}/{x}/{y}.png", 19)},
        {"Hiking Trails", Tuple.Create("https://tile.waymarkedtrails.org/hiking/{z}/{x}/{y}.png", 18)}}

    ''' <summary>One object to publish: its layer, kind (Point, LineString, Polygon), LL84 points, colour, block and properties.</summary>
    Private Class WebFeature
        ''' <summary>
        ''' Kind names both the KML geometry element and the GeoJSON type. Block stays Nothing
        ''' except for block references, and BlockRow never matches Nothing.
        ''' </summary>
        Public Layer, Kind, Block As String
        ''' <summary>
        ''' Points hold drawing coordinates until Features transforms them; after that, X is
        ''' longitude and Y is latitude.
        ''' </summary>
        Public Points As New List(Of Point3d)
        Public Colour As Color
        ''' <summary>
        ''' Props gets Handle, Layer and Type, plus Length for non-point curves. They fill the KML
        ''' description table and the web popups.
        ''' </summary>
        Public Props As New Dictionary(Of String, String)
    End Class

    ''' <summary>The dark theme for the form; the colour swatches keep their colours (they are values, not theme).</summary>
    Private Sub SetDark(Ctl As Control)
        Dim SwtLst As Panel() = {FtrBak, FtrFor, HdrBak, HdrFor, IndBak, IndFor}
        ' The swatch colours are saved before the theme and restored after, because SetDark
        ' overwrites backgrounds and Html reads these BackColor values as page colours.
        Dim SwtClr As Color() = SwtLst.Select(Function(Swt) Swt.BackColor).ToArray
        SupExtControls.SetDark(Ctl)
        For Pos As Integer = 0 To SwtLst.Length - 1 : SwtLst(Pos).BackColor = SwtClr(Pos) : Next
    End Sub

    Private Shared Function Num(ByVal Val As Double) As String
        ' Numbers get up to seven decimals with no trailing zeros and always a dot: 12.50 gives
        ' "12.5" and 0.123456789 gives "0.1234568". Comma cultures therefore cannot break
        ' coordinate lists.
        Return Val.ToString("0.#######", Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Shared Function Esc(ByVal Txt As String) As String
        ' Escape replaces <, >, &, quotes and apostrophes with XML entities, for text placed in
        ' KML and the page title.
        Return Security.SecurityElement.Escape(Txt)
    End Function

    ''' <summary>The base maps in LeaBak and the overlays in LeaOvl.</summary>
    Private Sub BuildAllLayers()
        ' "<None>" heads the list. UpdateCheck compares against this exact text, and BakMap has no
        ' such key.
        LeaBak.Items.Clear() : LeaBak.Items.Add("<None>")
        For Each Nam As String In BakMap.Keys : LeaBak.Items.Add(Nam) : Next
        LeaOvl.Rows.Clear()
        ' Row cells are set in column order: toggle (off), name, tile address, highest zoom. Later
        ' code reads them as OvlTog, OvlUrl and OvlZom.
        For Each Ovl In OvlMap : LeaOvl.Rows.Add(False, Ovl.Key, Ovl.Value.Item1, Ovl.Value.Item2) : Next
    End Sub

    ''' <summary>Next is open on the Leaflet page only when a base map or an overlay is chosen.</summary>
    Private Sub UpdateCheck()
        If IsInit OrElse TabCon.SelectedTab IsNot TabLea Then Return
        PrgFor.Enabled = LeaBak.Text <> "<None>" OrElse LeaOvl.Rows.Cast(Of DataGridViewRow).Any(Function(Row) CBool(Row.Cells("OvlTog").Value))
    End Sub

    ''' <summary>The zoom lists run up to the highest zoom the chosen tile layers all have.</summary>
    Private Sub UpdateRange()
        ' The top zoom is 19 when no listed base map is chosen, and each checked overlay can only
        ' lower it. OpenTopoMap (17) with Hiking Trails (18) gives 17.
        Dim MaxZom As Integer = 19
        If BakMap.ContainsKey(LeaBak.Text) Then MaxZom = BakMap(LeaBak.Text).Item2
        For Each Row As DataGridViewRow In LeaOvl.Rows
            If CBool(Row.Cells("OvlTog").Value) Then MaxZom = Math.Min(MaxZom, CInt(Row.Cells("OvlZom").Value))
        Next
        For Each Cbo As ComboBox In {ZomIni, IndZom}
            Dim CurTxt As String = Cbo.Text
            Cbo.Items.Clear()
            For Zom As Integer = 1 To MaxZom : Cbo.Items.Add(Zom.ToString) : Next
            ' The current choice survives the refill unless it is now too high: "19" with a top of
            ' 17 becomes "17". Empty text reads as 0 and stays.
            Cbo.Text = If(Val(CurTxt) > MaxZom, MaxZom.ToString, CurTxt)
        Next
    End Sub

    ''' <summary>Reads a block image table (.mks: "FilKey 1.0", the row count, rows "block¦image¦scale¦colour") into KmlGrd.</summary>
    Private Sub LoadFile(ByVal FilNam As String)
        If Not File.Exists(FilNam) Then Return
        Dim Lines As String() = File.ReadAllLines(FilNam, Encoding.Default)
        ' Without a FilKey first line and a count line, the grid is left as it was.
        If Lines.Length < 2 OrElse Not Lines(0).StartsWith(FilKey) Then Return
        KmlGrd.Rows.Clear()
        For Pos As Integer = 2 To Math.Min(Lines.Length - 1, CInt(Val(Lines(1))) + 1)
            ' The "¦"-split fields fill the grid columns in order, and Cast(Of Object) gives the
            ' ParamArray that Rows.Add takes.
            KmlGrd.Rows.Add(Lines(Pos).Split("¦"c).Cast(Of Object).ToArray)
        Next
    End Sub

    ''' <summary>Next: Begin, Geometry, then Leaflet and Html, Html, or Kml by the output, then Finish, which writes.</summary>
    Private Sub PrgFor_Click(sender As Object, e As EventArgs)
        Select Case TabCon.SelectedTab.Name
            Case "TabBeg" : TabCon.SelectedTab = TabGeo : PrgBak.Enabled = True
            Case "TabGeo"
                ' The Geometry page will not move on with the layer option and no layer picked, or
                ' with the selection option and an empty OidLst.
                If (GeoUsl.Checked AndAlso GeoLay.SelectedItems.Count = 0) OrElse (GeoUsd.Checked AndAlso OidLst.Count = 0) Then
                    MsgBox("Nothing Selected", MsgBoxStyle.Exclamation, Text) : Return
                End If
                ' Leaflet goes to its tile page, Google Maps straight to the page settings, and
                ' anything else to the KML page.
                TabCon.SelectedTab = If(OutLea.Checked, TabLea, If(OutGmp.Checked, TabHtm, TabKml))
                ' Both run after the tab change because UpdateCheck returns unless TabLea is
                ' showing.
                UpdateCheck() : UpdateRange()
            Case "TabLea" : TabCon.SelectedTab = TabHtm
            Case "TabHtm", "TabKml" : TabCon.SelectedTab = TabFin : PrgFor.Text = "Finish"
            Case "TabFin"
                ' A failed Publish keeps the wizard open, and Return skips the caption update.
                If Publish() Then Close()
                Return
        End Select
        ' The caption becomes the original one plus the current page's title.
        Text = OrgCap & " - " & TabCon.SelectedTab.Text
    End Sub

    ''' <summary>Writes the file; False (with a message) when the drawing has no coordinate system.</summary>
    Private Function Publish() As Boolean
        ' An empty DwgCod stops before any object is read, since every point is transformed from
        ' it to LL84.
        If DwgCod = "" Then MsgBox("Drawing System Not Set!", MsgBoxStyle.Information, Text) : Return False
        Dim FeaLst As List(Of WebFeature) = Features()
        ' KML output is written inside WriteKml, while both web outputs come from Html.
        If OutKml.Checked Then WriteKml(FeaLst) Else File.WriteAllText(FilNam.Text, Html(FeaLst))
        EchoString(ActEdt, "DS> " & FeaLst.Count & " object(s) written to " & FilNam.Text, True)
        If ShoNow.Checked Then Process.Start(FilNam.Text)
        Return True
    End Function

    ''' <summary>The objects of the chosen layers in model space, or of the selection, in LL84.</summary>
    Private Function Features() As List(Of WebFeature)
        Dim FeaLst As New List(Of WebFeature)
        Dim LaySet As New HashSet(Of String)(GeoLay.SelectedItems.Cast(Of String), StringComparer.OrdinalIgnoreCase)
        Using ActTrn As Transaction = ActDbs.TransactionManager.StartTransaction
            ' The selection option takes the stored ids; otherwise all of model space is used. The
            ' layer filter below applies only when the layer option is on.
            Dim OidSrc As IEnumerable(Of ObjectId) = If(GeoUsd.Checked, OidLst, ActDbs.ModelSpace(OpenMode.ForRead).Cast(Of ObjectId))
            For Each EntOid As ObjectId In OidSrc
                Dim EntObj As Entity = ActTrn.GetObject(EntOid, OpenMode.ForRead)
                If GeoUsl.Checked AndAlso Not LaySet.Contains(EntObj.Layer) Then Continue For
                Dim Fea As New WebFeature With {.Layer = EntObj.Layer, .Kind = "LineString"}
                Select Case True
                    Case TypeOf EntObj Is Arc OrElse TypeOf EntObj Is Circle
                        Dim CrvObj As Curve = EntObj
                        ' Arcs and circles become 37 points at 36 equal parameter steps. On a
                        ' circle the last point equals the first, which closes the ring.
                        For Stp As Integer = 0 To 36 : Fea.Points.Add(CrvObj.GetPointAtParameter(CrvObj.StartParam + (CrvObj.EndParam - CrvObj.StartParam) * Stp / 36)) : Next
                        If TypeOf EntObj Is Circle Then Fea.Kind = "Polygon"
                    Case TypeOf EntObj Is Polyline OrElse TypeOf EntObj Is Line
                        Fea.Points = SupExtObjectId.GetPoints(EntOid)
                        ' A closed polyline repeats its first point so the ring closes, as KML
                        ' LinearRing and GeoJSON polygons need.
                        If TypeOf EntObj Is Polyline AndAlso CType(EntObj, Polyline).Closed Then Fea.Kind = "Polygon" : Fea.Points.Add(Fea.Points(0))
                    Case TypeOf EntObj Is BlockReference OrElse TypeOf EntObj Is DBPoint
                        ' Blocks and points become point features, and the block name lets
                        ' WriteKml look up an image row.
                        Fea.Kind = "Point" : Fea.Points = SupExtObjectId.GetPoints(EntOid)
                        If TypeOf EntObj Is BlockReference Then Fea.Block = CType(EntObj, BlockReference).Name
                    Case Else
                        Continue For
                End Select
                If Fea.Points.Count = 0 Then Continue For
                Dim EntClr As Autodesk.AutoCAD.Colors.Color = EntObj.Color
                ' ByLayer colours are resolved to the layer's own colour.
                If EntClr.IsByLayer Then EntClr = CType(ActTrn.GetObject(EntObj.LayerId, OpenMode.ForRead), LayerTableRecord).Color
                Dim RgbVal As Color = EntClr.ColorValue
                ' ColAdj scales every channel, capped at 255: R 200 at 1.5 gives 255 and R 100
                ' gives 150.
                Fea.Colour = Color.FromArgb(Math.Min(255, CInt(RgbVal.R * ColAdj.Value)), Math.Min(255, CInt(RgbVal.G * ColAdj.Value)), Math.Min(255, CInt(RgbVal.B * ColAdj.Value)))
                Fea.Props.Add("Handle", EntObj.Handle.ToString) : Fea.Props.Add("Layer", EntObj.Layer) : Fea.Props.Add("Type", EntObj.GetType.Name)
                ' Length is measured in drawing units, to three decimals, before the transform
                ' below.
                If TypeOf EntObj Is Curve AndAlso Fea.Kind <> "Point" Then Fea.Props.Add("Length", CType(EntObj, Curve).GetDistanceAtParameter(CType(EntObj, Curve).EndParam).ToString("0.000"))
                Fea.Points = Project.TransformPoints(DwgCod, "LL84", Fea.Points)
                FeaLst.Add(Fea)
            Next
        End Using
        Return FeaLst
    End Function

    ''' <summary>Fill opacity (0 to 1) of closed areas by the fill option.</summary>
    Private Function FillOpacity() As Double
        ' GeoFpv is a percent, so 40 gives 0.4. GeoFda gives full fill, and any other option gives
        ' 0, no fill.
        Return If(GeoFal.Checked, GeoFpv.Value / 100, If(GeoFda.Checked, 1.0, 0.0))
    End Function

    ''' <summary>The block image row of the block (KmlGrd), or Nothing.</summary>
    Private Function BlockRow(ByVal BlkNam As String) As DataGridViewRow
        ' The new-row placeholder is skipped and a Nothing name never matches. Names compare
        ' without case.
        Return KmlGrd.Rows.Cast(Of DataGridViewRow).FirstOrDefault(Function(Row) Not Row.IsNewRow AndAlso BlkNam IsNot Nothing AndAlso String.Equals(CStr(Row.Cells("BlkNam").Value), BlkNam, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>KML (or KMZ with its images in files/): a folder per layer, a placemark per object.</summary>
    Private Sub WriteKml(ByVal FeaLst As List(Of WebFeature))
        Dim ImgLst As New List(Of String)
        Dim Kml As New StringBuilder("<?xml version=""1.0"" encoding=""UTF-8""?>" & vbLf & "<kml xmlns=""http://www.opengis.net/kml/2.2""><Document><name>" & Esc(Path.GetFileNameWithoutExtension(FilNam.Text)) & "</name>" & vbLf)
        ' GroupBy keeps the layers in the order they first appear in FeaLst.
        For Each LayGrp In FeaLst.GroupBy(Function(Fea) Fea.Layer)
            Kml.Append("<Folder><name>" & Esc(LayGrp.Key) & "</name>" & vbLf)
            For Each Fea As WebFeature In LayGrp
                ' KML colours are aabbggrr hex with alpha from the fill opacity: opacity 0.4 and
                ' RGB 255,128,0 give "660080ff".
                Dim KmlClr As String = (CInt(FillOpacity() * 255)).ToString("x2") & Fea.Colour.B.ToString("x2") & Fea.Colour.G.ToString("x2") & Fea.Colour.R.ToString("x2")
                Kml.Append("<Placemark><name>" & Esc(Fea.Props("Type") & " " & Fea.Props("Handle")) & "</name>")
                Dim BlkRow As DataGridViewRow = BlockRow(Fea.Block)
                ' Property values are escaped inside the table, and the whole description is
                ' wrapped in CDATA.
                Dim Desc As String = If(KmlPrp.Checked, "<table>" & String.Concat(Fea.Props.Select(Function(Kvp) "<tr><td>" & Kvp.Key & "</td><td>" & Esc(Kvp.Value) & "</td></tr>")) & "</table>", "")
                Dim ImgRef As String = ""
                If BlkRow IsNot Nothing AndAlso File.Exists(CStr(BlkRow.Cells("ImgFil").Value)) Then
                    Dim ImgFil As String = BlkRow.Cells("ImgFil").Value
                    ' Inside a KMZ with embedding, the image is a path within the archive;
                    ' otherwise it is the local file's file URI.
                    ImgRef = If(KmlZip.Checked AndAlso KmlEmb.Checked, "files/" & Path.GetFileName(ImgFil), New Uri(ImgFil).AbsoluteUri)
                    ' Each image file is packed once, however many placemarks use it.
                    If KmlZip.Checked AndAlso KmlEmb.Checked AndAlso Not ImgLst.Contains(ImgFil) Then ImgLst.Add(ImgFil)
                    If KmlEmb.Checked Then Desc &= "<img src=""" & ImgRef & """ width=""" & KmlWid.Text & """ height=""" & KmlHgt.Text & """/>"
                End If
                If Desc <> "" Then Kml.Append("<description><![CDATA[" & Desc & "]]></description>")
                ' Lines are always opaque: the alpha is replaced with ff, so "660080ff" becomes
                ' "ff0080ff".
                Kml.Append("<Style><LineStyle><color>ff" & KmlClr.Substring(2) & "</color><width>" & Num(LinWid.Value) & "</width></LineStyle>")
                ' Fill is on when the opacity is above 0. The outline is drawn when edges are
                ' asked for or when there is no fill, so an unfilled polygon still shows.
                Kml.Append("<PolyStyle><color>" & KmlClr & "</color><fill>" & If(FillOpacity() > 0, 1, 0) & "</fill><outline>" & If(GeoEdg.Checked OrElse FillOpacity() = 0, 1, 0) & "</outline></PolyStyle>")
                ' Appending "" turns a Nothing scale cell into "", which Val reads as 0.
                If ImgRef <> "" Then Kml.Append("<IconStyle><scale>" & Num(Val(BlkRow.Cells("ImgScl").Value & "")) & "</scale><Icon><href>" & Esc(ImgRef) & "</href></Icon></IconStyle>")
                ' KML takes space-separated lon,lat,alt triples, and altitude is always 0 here.
                Dim Crd As String = String.Join(" ", Fea.Points.Select(Function(Pnt) Num(Pnt.X) & "," & Num(Pnt.Y) & ",0"))
                Kml.Append("</Style>" & If(Fea.Kind = "Point", "<Point><coordinates>" & Crd & "</coordinates></Point>",
                                          If(Fea.Kind = "Polygon", "<Polygon><outerBoundaryIs><LinearRing><coordinates>" & Crd & "</coordinates></LinearRing></outerBoundaryIs></Polygon>",
                                             "<LineString><coordinates>" & Crd & "</coordinates></LineString>")) & "</Placemark>" & vbLf)
                If KmlNod.Checked AndAlso Fea.Kind <> "Point" Then
                    ' With KmlNod every vertex of a line or polygon also gets a point placemark. A
                    ' closed shape's repeated first point gets two.
                    For Each Pnt As Point3d In Fea.Points : Kml.Append("<Placemark><Point><coordinates>" & Num(Pnt.X) & "," & Num(Pnt.Y) & ",0</coordinates></Point></Placemark>" & vbLf) : Next
                End If
            Next
            Kml.Append("</Folder>" & vbLf)
        Next
        Kml.Append("</Document></kml>" & vbLf)
        ' KmlAsc writes plain KML and stops; otherwise a KMZ archive is built.
        If KmlAsc.Checked Then File.WriteAllText(FilNam.Text, Kml.ToString) : Return
        ' ZipArchiveMode.Create opens with FileMode.CreateNew, which fails on an existing file, so
        ' the file is deleted first.
        If File.Exists(FilNam.Text) Then File.Delete(FilNam.Text)
        Using ZipArc As ZipArchive = ZipFile.Open(FilNam.Text, ZipArchiveMode.Create)
            ' The doc.kml entry is written through StreamWriter's default UTF-8, matching the
            ' declared encoding.
            Using Wtr As New StreamWriter(ZipArc.CreateEntry("doc.kml").Open) : Wtr.Write(Kml.ToString) : End Using
            ' Images go under files/, the same path ImgRef gave them.
            For Each ImgFil As String In ImgLst : ZipArc.CreateEntryFromFile(ImgFil, "files/" & Path.GetFileName(ImgFil)) : Next
        End Using
    End Sub

    ''' <summary>A web page: header, layer index, map (Leaflet or Google Maps) of the objects as GeoJSON, footer.</summary>
    Private Function Html(ByVal FeaLst As List(Of WebFeature)) As String
        Dim Geo As String = "{""type"":""FeatureCollection"",""features"":[" & String.Join("," & vbLf, FeaLst.Select(Function(Fea)
            Dim Crd As String = String.Join(",", Fea.Points.Select(Function(Pnt) "[" & Num(Pnt.X) & "," & Num(Pnt.Y) & "]"))
            ' A Point keeps only its first coordinate. "[x,y],[x2,y2]" split at "]" gives "[x,y",
            ' which is trimmed to "x,y" and rewrapped as "[x,y]". A Polygon is one ring in
            ' [[...]], and a LineString is a plain [...].
            Crd = If(Fea.Kind = "Point", Crd.Split("]"c)(0).TrimStart("["c).Insert(0, "[") & "]", If(Fea.Kind = "Polygon", "[[" & Crd & "]]", "[" & Crd & "]"))
            ' ToHtml of a FromArgb colour gives "#RRGGBB". Double quotes in values become
            ' apostrophes so the JSON strings stay closed.
            Return "{""type"":""Feature"",""geometry"":{""type"":""" & Fea.Kind & """,""coordinates"":" & Crd & "},""properties"":{""color"":""" & ColorTranslator.ToHtml(Fea.Colour) & """," &
                   String.Join(",", Fea.Props.Select(Function(Kvp) """" & Kvp.Key & """:""" & Kvp.Value.Replace("""", "'") & """")) & "}}"
        End Function)) & "]}"
        Dim PagNam As String = Path.GetFileName(DwgFull(ActEdt))
        ' {FileName} and {LongDate} are the only placeholders. The header and footer text go into
        ' the page as written, so they may hold HTML.
        Dim HdrStr As String = HdrTxt.Text.Replace("{FileName}", PagNam).Replace("{LongDate}", Date.Now.ToLongDateString)
        ' The header spans the top at HdrHgt pixels, the footer the bottom at FtrHgt, and the
        ' index a left column IndWid percent wide; the map takes the rest. With 60, 30 and 20, the
        ' map starts 60px down, ends 30px up and sits 20% from the left.
        Dim Css As String = "body{margin:0;font-family:'" & FntNam.Text & "';font-size:" & FntSiz.Text & "}" &
            "#hdr{position:absolute;top:0;left:0;right:0;height:" & HdrHgt.Value & "px;background:" & ColorTranslator.ToHtml(HdrBak.BackColor) & ";color:" & ColorTranslator.ToHtml(HdrFor.BackColor) & "}" &
            "#ind{position:absolute;top:" & HdrHgt.Value & "px;bottom:" & FtrHgt.Value & "px;left:0;width:" & IndWid.Value & "%;overflow:auto;background:" & ColorTranslator.ToHtml(IndBak.BackColor) & ";color:" & ColorTranslator.ToHtml(IndFor.BackColor) & "}" &
            "#map{position:absolute;top:" & HdrHgt.Value & "px;bottom:" & FtrHgt.Value & "px;left:" & IndWid.Value & "%;right:0}" &
            "#ftr{position:absolute;bottom:0;left:0;right:0;height:" & FtrHgt.Value & "px;background:" & ColorTranslator.ToHtml(FtrBak.BackColor) & ";color:" & ColorTranslator.ToHtml(FtrFor.BackColor) & "}"
        Dim Pag As New StringBuilder("<!DOCTYPE html>" & vbLf & "<html><head><meta charset=""utf-8""><title>" & Esc(PagNam) & "</title>" & vbLf)
        Dim Fill As String = Num(FillOpacity()) : Dim Wid As String = Num(LinWid.Value)
        ' Distinct layer names, in first-seen order, feed the index links of the Leaflet page.
        Dim LayNam As String = "[" & String.Join(",", FeaLst.Select(Function(Fea) """" & Fea.Layer & """").Distinct) & "]"
        If OutLea.Checked Then
            Pag.Append("<link rel=""stylesheet"" href=""https://unpkg.com/leaflet@1.9.4/dist/leaflet.css""/><script src=""https://unpkg.com/leaflet@1.9.4/dist/leaflet.js""></script>" & vbLf)
        Else
            ' The loader calls init, defined below, once Google Maps has loaded. GmpKey supplies
            ' the key.
            Pag.Append("<script src=""https://maps.googleapis.com/maps/api/js?key=" & GmpKey.Text & "&callback=init"" async defer></script>" & vbLf)
        End If
        Pag.Append("<style>" & Css & "</style></head><body>" & vbLf & "<div id=""hdr"">" & HdrStr & "</div><div id=""ind""></div><div id=""map""></div><div id=""ftr"">" & FtrTxt.Text & "</div>" & vbLf)
        Pag.Append("<script>" & vbLf & "var data = " & Geo & ";" & vbLf & "var layers = " & LayNam & ";" & vbLf)
        If OutLea.Checked Then
            Pag.Append("var map = L.map('map');" & vbLf)
            ' "<None>" is not a BakMap key, so it adds no base layer.
            If BakMap.ContainsKey(LeaBak.Text) Then Pag.Append("L.tileLayer('" & BakMap(LeaBak.Text).Item1 & "', {maxZoom: " & BakMap(LeaBak.Text).Item2 & "}).addTo(map);" & vbLf)
            For Each Row As DataGridViewRow In LeaOvl.Rows
                ' Overlays come from the grid rows, so any address or zoom changed there is what
                ' gets written.
                If CBool(Row.Cells("OvlTog").Value) Then Pag.Append("L.tileLayer('" & Row.Cells("OvlUrl").Value & "', {maxZoom: " & Row.Cells("OvlZom").Value & "}).addTo(map);" & vbLf)
            Next
            ' Each feature is styled from its color property and gets a popup of all its
            ' properties. The view fits all features up to ZomIni, and each index link fits one
            ' layer's features up to IndZom.
            Pag.Append("var geo = L.geoJSON(data, {style: function (f) { return {color: f.properties.color, weight: " & Wid & ", fillOpacity: " & Fill & "}; }," &
                       " onEachFeature: function (f, l) { l.bindPopup(Object.keys(f.properties).map(function (k) { return k + ': ' + f.properties[k]; }).join('<br>')); }}).addTo(map);" & vbLf &
                       "map.fitBounds(geo.getBounds(), {maxZoom: " & Val(ZomIni.Text) & "});" & vbLf &
                       "layers.forEach(function (n) { var a = document.createElement('a'); a.href = '#'; a.textContent = n; a.style.display = 'block';" &
                       " a.onclick = function () { map.fitBounds(L.geoJSON(data, {filter: function (f) { return f.properties.Layer === n; }}).getBounds(), {maxZoom: " & Val(IndZom.Text) & "}); return false; };" &
                       " document.getElementById('ind').appendChild(a); });" & vbLf)
        Else
            ' Google Maps gets the same GeoJSON in map.data, the same colour and opacity, and a
            ' view fitted to every coordinate. mapTypeId comes straight from GmpOpt's text, and no
            ' layer index is built.
            Pag.Append("function init() { var map = new google.maps.Map(document.getElementById('map'), {mapTypeId: '" & GmpOpt.Text & "'});" & vbLf &
                       " map.data.addGeoJson(data); map.data.setStyle(function (f) { return {strokeColor: f.getProperty('color'), strokeWeight: " & Wid & ", fillColor: f.getProperty('color'), fillOpacity: " & Fill & "}; });" & vbLf &
                       " var b = new google.maps.LatLngBounds(); map.data.forEach(function (f) { f.getGeometry().forEachLatLng(function (p) { b.extend(p); }); }); map.fitBounds(b); }" & vbLf)
        End If
        Pag.Append("</script></body></html>" & vbLf)
        Return Pag.ToString
    End Function

End Class
