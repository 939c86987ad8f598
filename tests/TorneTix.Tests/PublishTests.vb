Imports System.Drawing

''' <summary>Photo review, options page, WMS image import, web-map publishing.</summary>
Public Class PublishTests

    ''' <summary>A small JPEG whose EXIF GPS tags place it at 45°30'36"N 73°59'00"W.</summary>
    Private Shared Sub GpsJpeg(ByVal FilNam As String)
        ' Builds a 40 by 30 JPEG, then puts an APP1 EXIF segment right after its start marker. The
        ' TIFF block is written through BinaryWriter, which always writes little-endian.
        Dim Raw As New MemoryStream
        Using Bmp As New Bitmap(40, 30) : Bmp.Save(Raw, Imaging.ImageFormat.Jpeg) : End Using
        Dim Tif As New MemoryStream, W As New BinaryWriter(Tif)
        ' The TIFF header ends at offset 8, where IFD0 begins. IFD0 takes a 2-byte count, one
        ' 12-byte entry and a 4-byte zero next-IFD link, so 8+2+12+4 = 26 is where the GPS IFD
        ' follows.
        W.Write({73, 73, 42, 0}.Select(Function(B) CByte(B)).ToArray) : W.Write(8)
        W.Write(1S) : W.Write(&H8825S) : W.Write(4S) : W.Write(1) : W.Write(26) : W.Write(0)   ' IFD0: the GPS IFD at 26
        W.Write(4S)                                                                      ' GPS IFD: 4 tags, values from 80
        ' Latitude reference is type 2 (ASCII) with count 2, so the letter and its terminating
        ' zero fit in the 4-byte value field written as an Int32.
        W.Write(1S) : W.Write(2S) : W.Write(2) : W.Write(AscW("N"))
        ' Three type-5 rationals take 24 bytes and can't sit inline, so the field holds an offset.
        ' The GPS IFD is 2+4×12+4 = 54 bytes long starting at 26, so its values begin at 80.
        W.Write(2S) : W.Write(5S) : W.Write(3) : W.Write(80)
        W.Write(3S) : W.Write(2S) : W.Write(2) : W.Write(AscW("W"))
        ' The longitude rationals follow the latitude's 24 bytes, at 80+24 = 104.
        W.Write(4S) : W.Write(5S) : W.Write(3) : W.Write(104)
        ' A zero next-IFD link ends the GPS IFD.
        W.Write(0)
        ' Numerator/denominator pairs: 45/1 30/1 36/1 for the latitude and 73/1 59/1 0/1 for the
        ' longitude, about 45.51° and 73.983°.
        For Each V As Integer In {45, 1, 30, 1, 36, 1, 73, 1, 59, 1, 0, 1} : W.Write(V) : Next
        ' TIFF offsets count from the start of the TIFF block, so the six-byte Exif identifier in
        ' front of it does not shift them.
        Dim App As New List(Of Byte)(System.Text.Encoding.ASCII.GetBytes("Exif" & vbNullChar & vbNullChar)) : App.AddRange(Tif.ToArray)
        ' Start-of-image and APP1 markers come first, then the segment length as a big-endian
        ' 16-bit value that counts its own two bytes, hence App.Count + 2.
        Dim Jpg As New List(Of Byte) From {&HFF, &HD8, &HFF, &HE1, CByte((App.Count + 2) >> 8), CByte((App.Count + 2) And 255)}
        ' Skip(2) drops the bitmap's own start-of-image marker, so the file has just one, followed
        ' by the APP1 segment and the rest of the encoded image.
        Jpg.AddRange(App) : Jpg.AddRange(Raw.ToArray.Skip(2))
        File.WriteAllBytes(FilNam, Jpg.ToArray)
    End Sub

    ''' <summary>The values of the settings key (C3DTools) as they are, to put back after a test that stores settings.</summary>
    Private Shared Function RegSnap(ByVal KeyNam As String) As Dictionary(Of String, Object)
        ' CreateSubKey opens the key or makes it, so a missing key gives an empty snapshot, and
        ' RegBack then removes every value the test added.
        Using RegKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\C3DTools\" & KeyNam)
            Return RegKey.GetValueNames.ToDictionary(Function(Nam) Nam, Function(Nam) RegKey.GetValue(Nam))
        End Using
    End Function

    ''' <summary>
    ''' Puts a key back to a RegSnap snapshot. Values absent from the snapshot are deleted first,
    ''' then every snapshot value is written again.
    ''' </summary>
    Private Shared Sub RegBack(ByVal KeyNam As String, ByVal Snap As Dictionary(Of String, Object))
        Using RegKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\C3DTools\" & KeyNam)
            For Each Nam As String In RegKey.GetValueNames.Where(Function(N) Not Snap.ContainsKey(N)) : RegKey.DeleteValue(Nam) : Next
            For Each Kvp In Snap : RegKey.SetValue(Kvp.Key, Kvp.Value) : Next
        End Using
    End Sub

    <Fact>
    Public Sub PhotoGpsTagsShowItsPlaceAndZoomThereInTheDrawingSystem()
        Dim Fol As String = Path.Combine(Path.GetTempPath(), "TorneTix-img-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Fol) : GpsJpeg(Path.Combine(Fol, "a.jpg"))
        ' Stores the new folder under the ImgThmRev settings, so the command lists a.jpg, the only
        ' file there, in the grid's first row.
        TorneTix.SupExtRegistry.RegPutValue("C3DTools", "ImgThmRev", "LstFol", Fol)
        ' Clicking the first cell of the file grid picks the photo. Its GPS position is projected
        ' into the drawing's UTM zone 18N system and the view zooms there.
        Using Run As New HostRun("GeoLocationData 10 Code=UTM84-18N", "command ImgThmRev", "click FilGrd[0,0]")
            Assert.Empty(Run.Errors)
            ' The \d* after the fixed decimals leaves room for further digits of the projected
            ' easting and northing.
            Assert.Matches("DS> Zooming to \(579414\.78\d*,5040110\.12\d*,0\)", Run.Output)
        End Using
        Directory.Delete(Fol, True)
    End Sub

    <Fact>
    Public Sub OptionsPageLoadsTheSettingsAndStoresThemOnOk()
        ' Both keys are snapshotted so that the Finally block can put them back even when an
        ' assertion fails.
        Dim Kept = {RegSnap("AppGenSet"), RegSnap("AppPntSet")}
        ' The start values differ from the ones set in the run, so each assertion shows that OK
        ' stored them. AliStaFmt is not set by the run and must come back unchanged.
        TorneTix.MapDefault.AliStaFmt = "0+000.0" : TorneTix.MapDefault.GenUseAzi = False : TorneTix.MapDefault.GenMidOrd = 0.05
        TorneTix.MapDefault.GenWebFol = Path.GetTempPath()   ' an existing folder: the page makes no cache folder
        Try
            Using Run As New HostRun("", "command OPTIONS", "set UseAzi True", "set MidOrd 0.5", "click OK")
                Assert.Empty(Run.Errors)
            End Using
            Assert.True(TorneTix.MapDefault.GenUseAzi)
            Assert.Equal(0.5, TorneTix.MapDefault.GenMidOrd)
            Assert.Equal("0+000.0", TorneTix.MapDefault.AliStaFmt)
        Finally
            RegBack("AppGenSet", Kept(0)) : RegBack("AppPntSet", Kept(1))
        End Try
    End Sub

    <Fact>
    Public Sub WmsImageOfTheCheckedLayerIsInsertedAtTheWindowCorners()
        Dim Kept = RegSnap("AppGenSet")
        ' Run0 has an empty drawing and serves only for its folder, where the server list and its
        ' schema are written before the real run.
        Using Wms As New AcadHost.WmsServer, Run0 As New HostRun("")
            Dim Dat As New DataSet
            ' The schema shipped beside the plug-in gives the DataSet its WmsServers table, so the
            ' row added next has the columns the file needs.
            Dat.ReadXmlSchema(Path.Combine(Path.GetDirectoryName(GetType(TorneTix.AppStart).Assembly.Location), "Data", "WebImgDat.xsd"))
            ' The GetMap template has bracketed placeholders for the window corners, layer list
            ' and image size, which the command fills in. CRS:84 takes longitude/latitude axis
            ' order.
            Dat.Tables("WmsServers").Rows.Add("Local", True, "Stand-in", Wms.Url & "?SERVICE=WMS&REQUEST=GetCapabilities",
                Wms.Url & "?SERVICE=WMS&REQUEST=GetMap&CRS=CRS:84&BBOX=[x1],[y1],[x2],[y2]&LAYERS=[LayStr]&WIDTH=[ImgWid]&HEIGHT=[ImgHgt]&FORMAT=image/png", False)
            Dat.WriteXml(Run0.FilePath("WebImgDat.xml"))
            File.Copy(Path.Combine(Path.GetDirectoryName(GetType(TorneTix.AppStart).Assembly.Location), "Data", "WebImgDat.xsd"), Run0.FilePath("WebImgDat.xsd"))
            ' Points the data and web folders at Run0's folder, so the command reads the server
            ' list written just above.
            TorneTix.MapDefault.GenDatFol = Run0.Dir : TorneTix.MapDefault.GenWebFol = Run0.Dir
            Using Run As New HostRun("GeoLocationData 10 Code=UTM84-18N",
                                     "command ImgWmsGet", "set WmsSrv Local", "click WmsCap", "click WinPik", "> 579000,5040000", "> 581000,5041000",
                                     "set WmsGrd[1,LayTog] True", "set WmsMax 200", "click WmsImg", "click ImgIns")
                ' Settings are restored right after the run and before the asserts, so a failing
                ' assertion still leaves the key as it was.
                RegBack("AppGenSet", Kept)
                Assert.Empty(Run.Errors)
                ' Row 1 of the layer grid is expected to be the server's roads layer. WmsMax 200
                ' becomes the requested width, and the height is left to the command.
                Assert.Contains(Wms.Requests, Function(Q) Q.Contains("REQUEST=GetMap") AndAlso Q.Contains("LAYERS=roads&WIDTH=200&HEIGHT="))
                Dim Text As String = Run.Drawing()
                ' Takes the first quoted field of the RasterImage line, nine comma-separated
                ' numbers, rounded to 3 decimals so that tiny floating-point differences do not
                ' fail the compare.
                Dim Ori = Text.Split(vbLf).Single(Function(L) L.StartsWith("RasterImage ")).Split(""""c)(1).Split(","c).Select(Function(V) Math.Round(Double.Parse(V, Globalization.CultureInfo.InvariantCulture), 3))
                ' The origin is the first picked corner. The U vector is 581000−579000 = 2000
                ' along X and the V vector is 5041000−5040000 = 1000 along Y, so the image spans
                ' the picked window.
                Assert.Equal({579000.0, 5040000, 0, 2000, 0, 0, 0, 1000, 0}, Ori)
                ' The image definition names the saved file, whose width must equal the WmsMax
                ' value.
                Dim ImgFil As String = Text.Split(vbLf).Single(Function(L) L.StartsWith("RasterImageDef")).Split({"SourceFileName="}, StringSplitOptions.None)(1).Trim
                Using Img As Image = Image.FromFile(ImgFil)
                    Assert.Equal(200, Img.Width)
                End Using
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub WmsCapabilitiesWithNoServerAndInsertBeforeAPreviewDoNothing()
        Dim Kept = RegSnap("AppGenSet")
        ' The install's Data folder holds the shipped server list. The empty WmsSrv setting leaves
        ' no server selected, so WmsCap has nothing to query and ImgIns has no preview to insert.
        TorneTix.MapDefault.GenDatFol = Path.Combine(Path.GetDirectoryName(GetType(TorneTix.AppStart).Assembly.Location), "Data")
        TorneTix.SupExtRegistry.RegPutValue("C3DTools", "ImgWmsGet", "WmsSrv", "")
        Using Run As New HostRun("GeoLocationData 10 Code=UTM84-18N", "command ImgWmsGet", "click WmsCap", "click ImgIns", "close")
            ' Restored before the asserts, as in the previous test.
            RegBack("AppGenSet", Kept)
            Assert.Empty(Run.Errors)
            Assert.DoesNotContain("RasterImage", Run.Drawing())
        End Using
    End Sub

    <Fact>
    Public Sub KmlImagePickedWithNoCurrentCellIsStoredInANewRow()
        ' The dictionary seeds the run folder with an empty tree.png for the open dialog. No grid
        ' cell is current when the image is picked, so its name must go into a new row that the
        ' saved .mks file then holds.
        Using Run As New HostRun(New Dictionary(Of String, String) From {{"tree.png", ""}}, "", "command MapPub", "click KmlImg", "set FileName tree.png", "click Open",
                                 "click KmlSav", "set FileName icons.mks", "click Save", "close")
            Assert.Empty(Run.Errors)
            Assert.Contains("tree.png", File.ReadAllText(Run.FilePath("icons.mks")))
        End Using
    End Sub

    <Fact>
    Public Sub WebMapOfTwoLayersIsWrittenAsKmlAndAsLeafletPage()
        ' Roads is a two-vertex line. Lots is a closed three-vertex polyline whose sides are 100,
        ' 100 and the closing diagonal √(100²+100²) ≈ 141.421.
        Const Drawing As String = "GeoLocationData 10 Code=UTM84-18N" & vbLf & "Layer 30 Name=Roads Color=1" & vbLf & "Layer 31 Name=Lots Color=3" & vbLf &
            "Polyline 40 Layer=Roads Verts=[579000,5040000;581000,5041000]" & vbLf & "Polyline 41 Layer=Lots Closed=True Verts=[579100,5040100;579200,5040100;579200,5040200]"
        ' Each PrgFor click steps the wizard one page. This KML run uses four clicks and the
        ' Leaflet run below uses five.
        Using Run As New HostRun(Drawing, "command MapPub", "set OutKml True", "set KmlAsc True", "set KmlPrp True", "set ShoNow False",
                                 "click PrgFor", "click PrgFor", "click PrgFor", "click PrgFor")
            Assert.Empty(Run.Errors)
            Dim Kml As String = File.ReadAllText(Run.FilePath("test.kml"))
            ' The UTM vertices come out as longitude/latitude pairs, longitude first and negative
            ' for west.
            Assert.Matches("<Folder><name>Roads</name>\s*<Placemark>.*<LineString><coordinates>-73\.98866\d*,45\.50905\d*,0 -73\.96289\d*,45\.51782\d*,0</coordinates>", Kml)
            ' The property table shows the Lots perimeter, 100 + 100 + 141.421 = 341.421.
            Assert.Matches("<Folder><name>Lots</name>\s*<Placemark>.*<td>Length</td><td>341\.421</td>.*<Polygon>", Kml)
        End Using
        Using Run As New HostRun(Drawing, "command MapPub", "set OutLea True", "set LeaBak OpenStreetMap", "set ShoNow False",
                                 "click PrgFor", "click PrgFor", "click PrgFor", "click PrgFor", "click PrgFor")
            Assert.Empty(Run.Errors)
            Dim Htm As String = File.ReadAllText(Run.FilePath("test.htm"))
            ' The OpenStreetMap background choice becomes this standard tile URL template.
            Assert.Contains("L.tileLayer('https://tile.openstreetmap.org/{z}/{x}/{y}.png'", Htm)
            ' Colour index 1 of the Roads layer is written as #FF0000, and the properties carry
            ' the polyline's handle 40 and its layer.
            Assert.Matches("""type"":""LineString"",""coordinates"":\[\[-73\.98866\d*,45\.50905\d*\],\[-73\.96289\d*,45\.51782\d*\]\]\},""properties"":\{""color"":""#FF0000"",""Handle"":""40"",""Layer"":""Roads""", Htm)
            Assert.Matches("""type"":""Polygon"".*""Layer"":""Lots""", Htm)
        End Using
    End Sub

End Class
