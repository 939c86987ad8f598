
''' <summary>LAS files for the lidar tests, written and read through the LASzip stand-in.</summary>
Public Class LasCloud
    Implements IDisposable

    Public Structure LasPoint
        Public X, Y, Z As Double
        Public C As Byte
        Public I, R, G, B As UShort
    End Structure

    ''' <summary>The folder of the files; the runner works in its own.</summary>
    Public ReadOnly Dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "TorneTix-las-" & Guid.NewGuid.ToString("N"))).FullName

    ''' <summary>
    ''' 6 x 6 points 10 apart from (X0, Y0), z = 100 + column; columns 0-2 class 2 (ground, 16-bit RGB 200,100,50),
    ''' columns 3-5 class 6 (8-bit RGB 10,20,30); intensity 2048.
    ''' </summary>
    Public Shared Function Grid(ByVal X0 As Double, ByVal Y0 As Double) As List(Of LasPoint)
        ' Points are added column by column, so index = Col * 6 + Row; index 19 is column 3, row
        ' 1, at (X0 + 30, Y0 + 10) with z 103, the point the transform tests check.
        Dim Pnts As New List(Of LasPoint)
        For Col As Integer = 0 To 5
            For Row As Integer = 0 To 5
                ' Columns 0-2 give 18 class 2 points and columns 3-5 give 18 class 6 points; the
                ' counts 18 and 36 in the report and tile tests come from this split.
                Dim Gnd As Boolean = Col < 3
                ' The ground channels 51200, 25600 and 12800 are 200, 100 and 50 times 256, while
                ' the class 6 channels 10, 20 and 30 are small values as they stand.
                Pnts.Add(New LasPoint With {.X = X0 + Col * 10, .Y = Y0 + Row * 10, .Z = 100 + Col, .C = If(Gnd, 2, 6), .I = 2048,
                                            .R = If(Gnd, 51200, 10), .G = If(Gnd, 25600, 20), .B = If(Gnd, 12800, 30)})
            Next
        Next
        Return Pnts
    End Function

    Public Function FilePath(ByVal Name As String) As String
        ' Every file a test makes goes through this folder, so Dispose removes them all with it.
        Return Path.Combine(Dir, Name)
    End Function

    ''' <summary>Writes a LAS 1.2 file, point format 3 (GPS time and RGB), or format 8 (LAS 1.4, RGB and NIR) with NIR on every point.</summary>
    Public Function Write(ByVal Name As String, ByVal Pnts As List(Of LasPoint), Optional ByVal Nir As UShort? = Nothing) As String
        ' Each call makes its own writer object, so nothing is shared between files written in one
        ' test.
        Dim Las As New Global.LASzip.Net.laszip
        Las.header.point_data_format = If(Nir.HasValue, 8, 3)
        ' The offsets are the floors of the first point's x and y, so a list far from the origin
        ' (500000, 4500000) is stored near zero; an empty list throws here, so Pnts must hold at
        ' least one point.
        Las.header.x_offset = Math.Floor(Pnts(0).X) : Las.header.y_offset = Math.Floor(Pnts(0).Y)
        ' The test fails unless open_writer returns 0.
        Assert.Equal(0, Las.open_writer(FilePath(Name), False))
        For Each Pnt As LasPoint In Pnts
            Las.set_coordinates({Pnt.X, Pnt.Y, Pnt.Z})
            Las.point.classification = Pnt.C : Las.point.intensity = Pnt.I
            ' The fourth slot carries the NIR value; without one GetValueOrDefault gives 0, and
            ' format 3 has no NIR field to hold it.
            Las.point.rgb = {Pnt.R, Pnt.G, Pnt.B, Nir.GetValueOrDefault}
            Las.write_point()
        Next
        ' The writer is closed before the path is returned, so callers and commands can open the
        ' file at once.
        Las.close_writer()
        Return FilePath(Name)
    End Function

    Public Shared Function Read(ByVal FilNam As String) As List(Of LasPoint)
        Dim Las As New Global.LASzip.Net.laszip, IsCmp As Boolean
        ' IsCmp receives whether the file is compressed, so the same routine reads the .las inputs
        ' and the .laz outputs.
        Assert.Equal(0, Las.open_reader(FilNam, IsCmp))
        Dim Pnts As New List(Of LasPoint), Crd(2) As Double
        ' The loop runs as many times as the header's point count, so a file with no points gives
        ' an empty list.
        For Ind As Integer = 1 To CInt(Las.header.number_of_point_records)
            ' read_point loads the next point, and get_coordinates then fills Crd with its x, y
            ' and z after the header's scale and offset are applied.
            Las.read_point() : Las.get_coordinates(Crd)
            ' Only rgb(0) to rgb(2) are read, so a NIR channel written by Write never comes back
            ' in a LasPoint.
            Pnts.Add(New LasPoint With {.X = Crd(0), .Y = Crd(1), .Z = Crd(2), .C = Las.point.classification, .I = Las.point.intensity,
                                        .R = Las.point.rgb(0), .G = Las.point.rgb(1), .B = Las.point.rgb(2)})
        Next
        ' Closing the reader releases the file, so Dispose can delete the folder.
        Las.close_reader()
        Return Pnts
    End Function

    ''' <summary>The point of the list nearest to (X, Y) within 0.01, else Nothing.</summary>
    Public Shared Function At(ByVal Pnts As List(Of LasPoint), ByVal X As Double, ByVal Y As Double) As LasPoint?
        ' This is a linear scan that returns the first point in list order whose x and y each lie
        ' within 0.01 of the target, so the match area is a square.
        For Each Pnt As LasPoint In Pnts
            If Math.Abs(Pnt.X - X) < 0.01 AndAlso Math.Abs(Pnt.Y - Y) < 0.01 Then Return Pnt
        Next
        ' An empty LasPoint? is returned when nothing matches, and callers that use .Value then
        ' throw, so a missing point fails the test.
        Return Nothing
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The recursive delete throws if any file in the folder is still open.
        Directory.Delete(Dir, True)
    End Sub
End Class

''' <summary>SurLidRot, SurLidScl, SurLidPrj: copies of one LAS file moved point by point; SurLidGnd classes it.</summary>
Public Class LidarTransformTests
    Implements IDisposable
    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own folder and its own
    ''' site.las, and Dispose runs after it.
    ''' </summary>
    Private ReadOnly Las As New LasCloud
    ''' <summary>
    ''' Field initialisers run in order, so Las exists before Src writes into it; the grid starts at
    ''' 500000, 4500000, in the range of the UTM coordinates the projection test uses.
    ''' </summary>
    Private ReadOnly Src As String = Las.Write("site.las", LasCloud.Grid(500000, 4500000))

    Public Sub Dispose() Implements IDisposable.Dispose
        Las.Dispose()
    End Sub

    ''' <summary>
    ''' The drawing holds only INSUNITS=6, and Name is a bare file name, so the command must write
    ''' its output beside the source file in Las.Dir.
    ''' </summary>
    Private Function Out(ByVal Name As String, ParamArray Script As String()) As List(Of LasCloud.LasPoint)
        ' Return inside Using reads the file first and disposes the runner after that.
        Using Run As New HostRun("Var INSUNITS=6", Script)
            Assert.True(Run.Errors.Count = 0, Run.Output)
            Assert.True(File.Exists(Las.FilePath(Name)), Run.Output)
            Return LasCloud.Read(Las.FilePath(Name))
        End Using
    End Function

    ''' <summary>Class, 8-bit colour and intensity of every output point match the input point at the same index.</summary>
    Private Sub AssertKept(ByVal Pnts As List(Of LasCloud.LasPoint))
        ' The expected values come from Grid(0, 0) because class, intensity and colour do not
        ' depend on the origin; the comparison is by index, so the output must keep the input's
        ' point order.
        Dim Inp = LasCloud.Grid(0, 0)
        Assert.Equal(36, Pnts.Count)
        For Ind As Integer = 0 To 35
            Assert.Equal(Inp(Ind).C, Pnts(Ind).C)
            Assert.Equal(2048, CInt(Pnts(Ind).I))
            ' Ground points read back as 200, 100, 50 even though 51200, 25600, 12800 went in,
            ' while class 6 points must keep 10, 20, 30.
            Assert.Equal(If(Inp(Ind).C = 2, {200, 100, 50}, {10, 20, 30}), {CInt(Pnts(Ind).R), CInt(Pnts(Ind).G), CInt(Pnts(Ind).B)})
        Next
    End Sub

    <Fact>
    Public Sub RotateTurnsClockwiseAboutTheBasePointKeepingElevations()
        ' The base point is the grid's corner and the angle is 90; the output name is the source
        ' name with " (Rotated)" and the extension .laz.
        Dim Pnts = Out("site (Rotated).laz", "command SurLidRot", "set FileName " & Src, "click Open", "> 500000,4500000,0", "> 90")
        AssertKept(Pnts)
        ' column 3 row 1 (x +30, y +10, z 103) turns a quarter clockwise to (x +10, y -30)
        Assert.Equal(103, Pnts(19).Z, 3)
        ' Offset from the base is (30, 10); a quarter turn clockwise maps (dx, dy) to (dy, -dx) =
        ' (10, -30), giving x 500010 and y 4499970.
        Assert.Equal(500010, Pnts(19).X, 2)
        Assert.Equal(4499970, Pnts(19).Y, 2)
    End Sub

    <Fact>
    Public Sub ScaleKeepsTheBasePointAndScalesOnlyTheDimensionAsked()
        ' The base is (500010, 4500010, 100) and the factor is 2. Point 19 at (500030, 4500010,
        ' 103) has dx 20, which doubles to 40 (x 500050), dy 0, which stays 0, and dz 3, which
        ' doubles to 6 (z 106).
        Dim AllPnts = Out("site (Scaled).laz", "command SurLidScl", "set FileName " & Src, "click Open", "> 500010,4500010,100", "> 2", "> All")
        AssertKept(AllPnts)
        Assert.Equal(500050, AllPnts(19).X, 2)
        Assert.Equal(4500010, AllPnts(19).Y, 2)
        Assert.Equal(106, AllPnts(19).Z, 3)
        ' The second run writes the same output name again; with only Z scaled, x stays 500030
        ' while z still becomes 106.
        Dim ZPnts = Out("site (Scaled).laz", "command SurLidScl", "set FileName " & Src, "click Open", "> 500010,4500010,100", "> 2", "> Z")
        Assert.Equal(500030, ZPnts(19).X, 2)
        Assert.Equal(4500010, ZPnts(19).Y, 2)
        Assert.Equal(106, ZPnts(19).Z, 3)
    End Sub

    <Fact>
    Public Sub ProjectToWritesTheTargetSystemCopy()
        ' The copy goes from UTM84-18N to LL84, so X reads back as longitude and Y as latitude.
        Dim Pnts = Out("site (LL84).laz", "command SurLidPrj", "set FileName " & Src, "click Open", "> UTM84-18N", "> LL84")
        AssertKept(Pnts)
        ' x 500000 lies on the zone's central meridian, 75 W
        Assert.Equal(-75, Pnts(0).X, 2)
        Assert.InRange(Pnts(0).Y, 40.6, 40.7)
    End Sub

    ''' <summary>The web elevations (the runner's stand-in on the shipped WebImgDat.xml's port) lie at 103.5 over the file.</summary>
    <Fact>
    Public Sub ClassGroundFollowsTheWebElevationsOutsideTheKeepOut()
        ' Five columns by twenty rows of 0.005 from (-75.01, 40.6) cover longitude -75.01 to
        ' -74.985 and latitude 40.6 to 40.7, all at 103.5.
        File.WriteAllLines(Las.FilePath("dem.asc"), {"ncols 5", "nrows 20", "xllcorner -75.01", "yllcorner 40.6", "cellsize 0.005"}.Concat(Enumerable.Repeat("103.5 103.5 103.5 103.5 103.5", 20)))
        ' The drawing gives the coordinate system and outline 30, a 10 x 10 square around (500000,
        ' 4500000) that holds only the grid's corner point.
        Using Run As New HostRun("Var INSUNITS=6" & vbLf & "GeoLocationData 10 Code=UTM84-18N" & vbLf & "Polyline 30 Closed=True Verts=[499995,4499995;500005,4499995;500005,4500005;499995,4500005]",
                                 "elev " & Las.FilePath("dem.asc") & " 8090", "command SurLidGnd", "set FileName " & Src, "click Open", "> 30", "> 1")
            Assert.True(Run.Errors.Count = 0, Run.Output)
            Assert.True(Run.Output.Contains("Total of (225) Reference Surface Points Obtained."), Run.Output)
        End Using
        ' below 104.5 ground (columns 0-4, z 100-104), above it not (column 5); the point inside the keep-out not either
        Dim Pnts = LasCloud.Read(Las.FilePath("site (Grounded).laz"))
        ' The corner point lies in the keep-out, so it gets 0. Points at z 100, 102 and 104 become
        ' 2, including the class 6 point of column 4. The column 5 point at z 105 gets 0. P.Value
        ' throws if a probe finds no point.
        Assert.Equal({0, 2, 2, 2, 0}, {LasCloud.At(Pnts, 500000, 4500000), LasCloud.At(Pnts, 500000, 4500010), LasCloud.At(Pnts, 500020, 4500000),
                                       LasCloud.At(Pnts, 500040, 4500050), LasCloud.At(Pnts, 500050, 4500020)}.Select(Function(P) CInt(P.Value.C)))
    End Sub
End Class

''' <summary>SurLidCom, SurLidCrp, SurLidSpl, SurLidCnv: files made from the points of others.</summary>
Public Class LidarFileTests
    Implements IDisposable
    Private ReadOnly Las As New LasCloud
    ''' <summary>
    ''' This grid lies at the origin, so its points cover x and y from 0 to 50.
    ''' </summary>
    Private ReadOnly Src As String = Las.Write("site.las", LasCloud.Grid(0, 0))

    Public Sub Dispose() Implements IDisposable.Dispose
        Las.Dispose()
    End Sub

    ''' <summary>
    ''' Ran only checks for errors; each test reads its output files after the runner is disposed.
    ''' </summary>
    Private Shared Sub Ran(ByVal Drawing As String, ParamArray Script As String())
        Using Run As New HostRun(Drawing, Script)
            Assert.True(Run.Errors.Count = 0, Run.Output)
        End Using
    End Sub

    <Fact>
    Public Sub CombineJoinsThePointsOfEveryFile()
        Dim Two As String = Las.Write("east.las", LasCloud.Grid(100, 0))
        ' Both inputs go in one quoted FileName for a multi-file Open, and the Save dialog then
        ' names the combined output.
        Ran("Var INSUNITS=6", "command SurLidCom", "set FileName """ & Src & """ """ & Two & """", "click Open", "set FileName " & Las.FilePath("all.laz"), "click Save")
        Dim Pnts = LasCloud.Read(Las.FilePath("all.laz"))
        ' 36 + 36 points from the two grids.
        Assert.Equal(72, Pnts.Count)
        ' (150, 50) is column 5 of the east grid, a class 6 point.
        Assert.Equal(CByte(6), LasCloud.At(Pnts, 150, 50).Value.C)
        Assert.Equal(CUShort(200), LasCloud.At(Pnts, 0, 0).Value.R)
        Assert.Equal(CUShort(2048), LasCloud.At(Pnts, 120, 10).Value.I)
    End Sub

    <Fact>
    Public Sub CropKeepsThePointsInsideThePickedOutline()
        ' Inside 5..25 by 5..45 lie x 10, 20 and y 10, 20, 30, 40, which is 2 x 4 = 8 points; (20,
        ' 40) is column 2, so z 102.
        Ran("Var INSUNITS=6" & vbLf & "Polyline 30 Closed=True Verts=[5,5;25,5;25,45;5,45]", "command SurLidCrp", "set FileName " & Src, "click Open", "> 30")
        Dim Pnts = LasCloud.Read(Las.FilePath("site (Cropped).laz"))
        Assert.Equal(8, Pnts.Count)
        Assert.True(Pnts.All(Function(P) P.X > 5 AndAlso P.X < 25 AndAlso P.Y > 5 AndAlso P.Y < 45))
        Assert.Equal(102, LasCloud.At(Pnts, 20, 40).Value.Z, 3)
    End Sub

    <Fact>
    Public Sub SplitWritesOneFilePerTileWithItsPoints()
        ' With 30 x 30 tiles, x and y from 0 to 50 span two columns and two rows, which is 4
        ' tiles.
        Ran("Var INSUNITS=6", "command SurLidSpl", "set FileName " & Src, "click Open", "> 30", "> 30")
        Dim Tiles = Directory.GetFiles(Las.Dir, "site R*.laz").Select(Function(F) LasCloud.Read(F)).ToList
        Assert.Equal(4, Tiles.Count)
        Assert.Equal(36, Tiles.Sum(Function(T) T.Count))
        ' rows count from the top; the points on the far edges (x or y 50) fall in the last tiles
        Dim TopRight = LasCloud.Read(Las.FilePath("site R001 C002.laz"))
        ' Top row, second column: x 30, 40, 50 by y 30, 40, 50 gives 9 points.
        Assert.Equal(9, TopRight.Count)
        Assert.True(TopRight.All(Function(P) P.X >= 30 AndAlso P.Y >= 30))
        Assert.Equal(CByte(6), LasCloud.At(TopRight, 50, 50).Value.C)
        ' the maximum x and y (50) on a tile line: the far-edge points get tiles of their own
        For Each Fil In Directory.GetFiles(Las.Dir, "site R*.laz") : File.Delete(Fil) : Next
        Ran("Var INSUNITS=6", "command SurLidSpl", "set FileName " & Src, "click Open", "> 25", "> 25")
        Assert.Equal(36, Directory.GetFiles(Las.Dir, "site R*.laz").Sum(Function(F) LasCloud.Read(F).Count))
        ' With 25 tiles, 50 lands on a tile line; since rows count from the top, R001 C003 holds
        ' only (50, 50).
        Assert.Equal(1, LasCloud.Read(Las.FilePath("site R001 C003.laz")).Count)
    End Sub

    <Fact>
    Public Sub ConvertWritesLasAndGridFilesAsLidar()
        ' Three by two cells of size 10 with values 1 to 6 should give 6 class 2 points with a top
        ' z of 6.
        File.WriteAllLines(Las.FilePath("dem.asc"), {"ncols 3", "nrows 2", "xllcorner 0", "yllcorner 0", "cellsize 10", "NODATA_value -9999", "1 2 3", "4 5 6"})
        Ran("Var INSUNITS=6", "command SurLidCnv", "set FileName """ & Src & """ """ & Las.FilePath("dem.asc") & """", "click Open", "> 1")
        ' Each input is converted to a .laz of its own base name in the same folder.
        Dim Pnts = LasCloud.Read(Las.FilePath("site.laz"))
        Assert.Equal(36, Pnts.Count)
        ' The converted LAS keeps the 16-bit 51200, unlike the 200 the AssertKept commands give.
        Assert.Equal(CUShort(51200), LasCloud.At(Pnts, 0, 0).Value.R)
        Dim Grd = LasCloud.Read(Las.FilePath("dem.laz"))
        Assert.Equal(6, Grd.Count)
        Assert.True(Grd.All(Function(P) P.C = 2))
        Assert.Equal(6, Grd.Max(Function(P) P.Z), 3)
    End Sub

    ''' <summary>An ENVI .bil (with its .hdr) goes through the DemZip tool of SupportExec.bin: cell centres from the map info, rows from the top, the ignore value left out.</summary>
    <Fact>
    Public Sub ConvertReadsEnviBilThroughDemZip()
        File.WriteAllLines(Las.FilePath("dem.hdr"), {"ENVI", "samples = 3", "lines = 2", "bands = 1", "data type = 2", "interleave = bil", "byte order = 1",
                                                      "data ignore value = -9999", "map info = {UTM, 1.0, 1.0, 100.0,", " 220.0, 10.0, 10.0, 13, North, WGS-84}"})
        File.WriteAllBytes(Las.FilePath("dem.bil"), {255, 253, 0, 2, 216, 241, 0, 4, 0, 5, 0, 6}) ' big-endian int16: -3 2 -9999 / 4 5 6
        Ran("Var INSUNITS=6", "command SurLidCnv", "set FileName " & Las.FilePath("dem.bil"), "click Open", "> 1")
        Dim Grd = LasCloud.Read(Las.FilePath("dem.laz"))
        ' Six cells less the one equal to the ignore value leave 5 points.
        Assert.Equal(5, Grd.Count)
        ' The map info puts pixel (1, 1) at (100, 220) with size 10, so the top row's centres are
        ' y 215 at x 105, 115, 125 and the bottom row's are y 205; (125, 215) is the ignored cell.
        Assert.Equal(-3, LasCloud.At(Grd, 105, 215).Value.Z, 3)
        Assert.Equal(6, LasCloud.At(Grd, 125, 205).Value.Z, 3)
        Assert.False(LasCloud.At(Grd, 125, 215).HasValue)
    End Sub

    ''' <summary>Grids read in the plug-in: DTED level 1 (big-endian posts), GXF (12-character fields), a headerless .grd of 1 x 4 cells.</summary>
    <Fact>
    Public Sub ConvertReadsDtedGxfAndHeaderlessGrids()
        Dim Dsi As String = New String(" "c, 185) & "400000.0N0750000.0W".PadRight(96) & "00020003".PadRight(367)
        Dim Dted As New List(Of Byte)(Text.Encoding.ASCII.GetBytes("UHL".PadRight(80) & Dsi & "ACC".PadRight(2700)))
        For Lin As Integer = 0 To 2 ' a longitude line: sentinel, block, counts, posts south to north, checksum
            Dted.AddRange(New Byte() {&HAA, 0, 0, CByte(Lin), 0, CByte(Lin), 0, 2, 0, CByte(100 + Lin), 0, CByte(110 + Lin), 0, 0, 0, 0})
        Next
        File.WriteAllBytes(Las.FilePath("n40.dt1"), Dted.ToArray)
        ' Three points by two rows at spacing 10 from (0, 0); the test expects 6, the last value
        ' of the second listed row, at (25, 15).
        File.WriteAllLines(Las.FilePath("g.gxf"), {"#POINTS", "3", "#ROWS", "2", "#PTSEPARATION", "10", "#RWSEPARATION", "10", "#XORIGIN", "0", "#YORIGIN", "0", "#GRID",
                                                   "       1.000       2.000       3.000", "       4.000       5.000       6.000"})
        File.WriteAllLines(Las.FilePath("c.grd"), {"0", "0", "10", "40", "1", "4"}.Concat(Enumerable.Range(1, 10).Select(Function(I) CStr(I))))
        Ran("Var INSUNITS=6", "command SurLidCnv", "set FileName """ & Las.FilePath("n40.dt1") & """ """ & Las.FilePath("g.gxf") & """ """ & Las.FilePath("c.grd") & """", "click Open", "> 1")
        ' Only the sorted set of z values, rounded to 3 places, is compared, so the order of the
        ' DTED posts in the output is not checked.
        Assert.Equal({100.0, 101, 102, 110, 111, 112}, LasCloud.Read(Las.FilePath("n40.laz")).Select(Function(P) Math.Round(P.Z, 3)).OrderBy(Function(Z) Z))
        Assert.Equal(6, LasCloud.At(LasCloud.Read(Las.FilePath("g.laz")), 25, 15).Value.Z, 3)
        ' 1 row of 4 cells over 40 x 10: the last node (value 10) at x 40, y 10
        Assert.Equal(10, LasCloud.At(LasCloud.Read(Las.FilePath("c.laz")), 40, 10).Value.Z, 3)
    End Sub
End Class

''' <summary>SurLidPlt, SurLidTil, SurLidLst, SurLidPad, SurLidDwg, SurLidClr: lidar files and drawing objects.</summary>
Public Class LidarDrawingTests
    Implements IDisposable
    Private ReadOnly Las As New LasCloud
    Private ReadOnly Src As String = Las.Write("site.las", LasCloud.Grid(0, 0))

    Public Sub Dispose() Implements IDisposable.Dispose
        Las.Dispose()
    End Sub

    <Fact>
    Public Sub PlotDrawsTheClassPointsOfTheWindowInTheirColour()
        ' The plot uses class 2 and window 5,5 to 45,45, which takes ground x 10 and 20 with y 10
        ' to 40, so 8 points.
        Using Run As New HostRun("Var INSUNITS=6", "command SurLidPlt", "click Yes", "set FileName " & Src, "click Open", "> 2", "> 5,5", "> 45,45")
            Assert.True(Run.Errors.Count = 0, Run.Output)
            Dim Pts = Run.Drawing().Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Where(Function(L) L.StartsWith("DBPoint ")).ToList
            Assert.Equal(8, Pts.Count)
            Assert.True(Pts.All(Function(L) L.Contains("Color=RGB:200,100,50")), Pts.First)
            Assert.Contains(Pts, Function(L) L.Contains("Position=20,40,102"))
        End Using
        ' A near-infrared channel at its top value is not added into the colour sum's 16 bits.
        Using Run As New HostRun("Var INSUNITS=6", "command SurLidPlt", "click Yes", "set FileName " & Las.Write("nir.las", LasCloud.Grid(0, 0), 65535US), "click Open", "> 2", "> 5,5", "> 45,45")
            Assert.True(Run.Errors.Count = 0, Run.Output)
            ' Multiline lets ^ match at every line of the drawing dump.
            Assert.Equal(8, Text.RegularExpressions.Regex.Matches(Run.Drawing(), "^DBPoint .*Color=RGB:200,100,50", Text.RegularExpressions.RegexOptions.Multiline).Count)
        End Using
    End Sub

    <Fact>
    Public Sub TilesOutlineEachFileWithItsLabel()
        Using Run As New HostRun("Var INSUNITS=6", "command SurLidTil", "set FileName " & Src, "click Open", "> Yes")
            Assert.True(Run.Errors.Count = 0, Run.Output)
            Dim Text As String = Run.Drawing()
            ' The outline must be the file's extent, 0 to 50 on both axes.
            Assert.Matches("Polyline \w+ .*Verts=\[0,0;50,0;50,50;0,50\]", Text)
            Assert.Matches("Thickness=-5", Text)
            ' The 18 ground points of columns 0-2.
            Assert.Contains("18 Ground (2)", Text)
            Assert.Contains("(36) Colored Points", Text)
        End Using
    End Sub
    <Fact>
    Public Sub PadsOutlineTheGapsInTheGroundPoints()
        ' ground every 5 over 0..30 with a gap from 5 to 25 in x and y, where roof points (class 6) lie
        Dim Pnts As New List(Of LasCloud.LasPoint)
        ' Seven by seven points at step 5 make 49; the gap keeps x and y strictly between 5 and
        ' 25, so x and y 10, 15, 20, nine class 6 points at z 110.
        For X As Integer = 0 To 30 Step 5
            For Y As Integer = 0 To 30 Step 5
                Dim Gap As Boolean = X > 5 AndAlso X < 25 AndAlso Y > 5 AndAlso Y < 25
                Pnts.Add(New LasCloud.LasPoint With {.X = X, .Y = Y, .Z = If(Gap, 110, 100), .C = If(Gap, 6, 2)})
            Next
        Next
        Dim Pad As String = Las.Write("pad.las", Pnts)
        Using Run As New HostRun("Var INSUNITS=6", "command SurLidPad", "set FileName " & Pad, "click Open", "> 8", "> 100")
            Assert.True(Run.Errors.Count = 0, Run.Output)
            Dim Plines = Run.Drawing().Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Where(Function(L) L.StartsWith("Polyline ")).ToList
            Assert.Equal(1, Plines.Count)
            ' Vertices are parsed with the invariant culture, so "." is read as the decimal point
            ' whatever the machine's settings.
            Dim Verts = Text.RegularExpressions.Regex.Match(Plines(0), "Verts=\[([^\]]*)\]").Groups(1).Value.Split(";"c).Select(Function(V) V.Split(","c).Select(Function(N) Double.Parse(N, Globalization.CultureInfo.InvariantCulture)).ToArray).ToList
            ' The outline's bounding box must be exactly 5 to 25 on both axes, the ground points
            ' next to the gap.
            Assert.Equal({5.0, 25.0, 5.0, 25.0}, {Verts.Min(Function(V) V(0)), Verts.Max(Function(V) V(0)), Verts.Min(Function(V) V(1)), Verts.Max(Function(V) V(1))})
            ' This is the shoelace area; the full 20 x 20 box is 400, so 300 to 400 lets the
            ' outline cut its corners.
            Assert.InRange(Math.Abs(Enumerable.Range(0, Verts.Count).Sum(Function(I) Verts(I)(0) * Verts((I + 1) Mod Verts.Count)(1) - Verts((I + 1) Mod Verts.Count)(0) * Verts(I)(1))) / 2, 300, 400)
        End Using
    End Sub

    <Fact>
    Public Sub ReportListsEveryFileWithItsCounts()
        ' The east file keeps only its 18 class 6 points.
        Dim Two As String = Las.Write("east.las", LasCloud.Grid(100, 0).Where(Function(P) P.C = 6).ToList)
        Using Run As New HostRun("Var INSUNITS=6", "command SurLidLst", "set FileName """ & Src & """ """ & Two & """", "click Open", "> Yes")
            Dim Htm As String = File.ReadAllText(Las.FilePath("LidarReport.htm"))
            Assert.Contains("site", Htm)
            Assert.Contains("east", Htm)
            ' the totals row: points, class counts of both files
            Assert.Contains("&nbsp;54&nbsp;", Htm)
            Assert.Contains("18&nbsp;Ground&nbsp;(2)<br>36&nbsp;Buildings&nbsp;(6)", Htm)
        End Using
    End Sub

    <Fact>
    Public Sub DrawingMakeWritesTheObjectPointsAsGround()
        ' Four points, two of them at the same position and one at z 0, must give exactly two
        ' output points, all of class 2.
        Dim Drawing As String = "Var INSUNITS=6" & vbLf & "Point 20 Position=10,20,30" & vbLf & "Point 21 Position=10,20,30" & vbLf &
                                "Point 22 Position=15,25,35" & vbLf & "Point 23 Position=40,40,0"
        Using Run As New HostRun(Drawing, "command SurLidDwg", "set FileName " & Las.FilePath("dwg.laz"), "click Save", "> Objects", "> 20,21,22,23")
            Assert.True(Run.Errors.Count = 0, Run.Output)
        End Using
        Dim Pnts = LasCloud.Read(Las.FilePath("dwg.laz"))
        Assert.Equal(2, Pnts.Count)
        Assert.True(Pnts.All(Function(P) P.C = 2))
        Assert.Equal(35, LasCloud.At(Pnts, 15, 25).Value.Z, 3)
    End Sub
    <Fact>
    Public Sub DrawingMakeSamplesTheSurfaceAtTheIntervalToItsFarEdges()
        ' The surface covers 0..20 by 0..10, with z rising from 100 to 102 along x.
        Dim Dwg As String = "Var INSUNITS=6" & vbLf & "TinSurface 31 Name=EG Pts=[0,0,100;20,0,102;20,10,102;0,10,100]"
        Using Run As New HostRun(Dwg, "command SurLidDwg", "set FileName " & Las.FilePath("eg.laz"), "click Save", "> Tinsurface", "> 31", "> 10")
            Assert.True(Run.Errors.Count = 0, Run.Output)
        End Using
        Dim Pnts = LasCloud.Read(Las.FilePath("eg.laz"))
        ' Interval 10 samples x 0, 10, 20 by y 0, 10, which is 6 points including the far edges.
        Assert.Equal(6, Pnts.Count)
        ' Halfway along x, z is 101, between 100 and 102.
        Assert.Equal(101, LasCloud.At(Pnts, 10, 0).Value.Z, 3)
        Assert.Equal(102, LasCloud.At(Pnts, 20, 10).Value.Z, 3)
    End Sub

    <Fact>
    Public Sub ColorByImageTakesThePixelUnderEachPoint()
        ' a 2 x 1 pixel image over x 0..20, y 0..10: red on the left, blue on the right
        Using Bmp As New Drawing.Bitmap(2, 1)
            ' Pixel 0 is red and pixel 1 is blue.
            Bmp.SetPixel(0, 0, Drawing.Color.FromArgb(255, 0, 0)) : Bmp.SetPixel(1, 0, Drawing.Color.FromArgb(0, 0, 255))
            Bmp.Save(Las.FilePath("img.png"), Drawing.Imaging.ImageFormat.Png)
        End Using
        Dim Dwg As String = "Var INSUNITS=6" & vbLf & "RasterImageDef 20 SourceFileName=""" & Las.FilePath("img.png") & """" & vbLf &
                                "RasterImage 21 ImageDefId=20 Orientation=0,-5,0,20,0,0,0,10,0"
        Using Run As New HostRun(Dwg, "command SurLidClr", "set FileName " & Src, "click Open", "> 21")
            Assert.True(Run.Errors.Count = 0, Run.Output)
        End Using
        Dim Pnts = LasCloud.Read(Las.FilePath("site (Colored).laz"))
        Assert.Equal(36, Pnts.Count)
        ' The pixel colour reads back as plain 0..255 values.
        Assert.Equal({255, 0, 0}, {CInt(LasCloud.At(Pnts, 0, 0).Value.R), CInt(LasCloud.At(Pnts, 0, 0).Value.G), CInt(LasCloud.At(Pnts, 0, 0).Value.B)})
        ' x 10 is where the test expects the right-hand, blue pixel to begin.
        Assert.Equal({0, 0, 255}, {CInt(LasCloud.At(Pnts, 10, 0).Value.R), CInt(LasCloud.At(Pnts, 10, 0).Value.G), CInt(LasCloud.At(Pnts, 10, 0).Value.B)})
        ' outside the image the point keeps its colour
        Assert.Equal(CUShort(10), LasCloud.At(Pnts, 30, 0).Value.R)
        Assert.Equal(CByte(6), LasCloud.At(Pnts, 30, 0).Value.C)
    End Sub
End Class
