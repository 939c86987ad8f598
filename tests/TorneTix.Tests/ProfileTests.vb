''' <summary>ProExtOpt and ProGenPln on an alignment with a profile view (vertical exaggeration 2) and a profile.</summary>
Public Class ProfileTests
    ''' <summary>
    ''' The view's origin is station 0, elevation 90 at 1000,500, with vertical exaggeration 2. So x
    ''' = 1000 + station and y = 500 + 2·(elevation − 90). Polyline vertex 1010,510 therefore reads
    ''' as station 10, elevation 95.
    ''' </summary>
    Private Const Drawing As String =
        "Alignment 20 Name=Main" & vbLf &
        "ProfileView 21 Name=PV1 AlignmentId=20 Location=1000,500,0 StationStart=0 StationEnd=120 ElevationMin=90 ElevationMax=110 VerticalExaggeration=2" & vbLf &
        "Profile 22 Name=EG AlignmentId=20 Pvis=[0,100;40,104.5;80,102;120,97.25]" & vbLf &
        "Polyline 23 Verts=[1010,510;1050,530;1100,520]"

    <Fact>
    Public Sub ExportWritesStationsAndElevationsOfProfilesAndViewPolylines()
        Using Run As New HostRun(Drawing, "command ProExtOpt", "> Type", "> Csv", "> Proceed", "> 22 23")
            Assert.Empty(Run.Errors)
            ' The profile's file is named after the view and the profile, and it lists the PVIs as
            ' they are.
            Assert.Equal({"Station,Elevation", "0,100", "40,104.5", "80,102", "120,97.25"}, File.ReadAllLines(Run.FilePath("PV1-EG.csv")))
            ' The view polyline's file has another name, so it is found as the PV1 file that does
            ' not end in EG.csv.
            Dim ViewCsv As String = Directory.GetFiles(Run.Dir, "PV1-*.csv").Single(Function(F) Not F.EndsWith("EG.csv"))
            Assert.Equal({"Station,Elevation", "10,95", "50,105", "100,100"}, File.ReadAllLines(ViewCsv))
        End Using
    End Sub

    <Fact>
    Public Sub ExportReportsAProfileWhoseAlignmentHasNoViewAndGoesOn()
        Using Run As New HostRun(Drawing & vbLf & "Alignment 24 Name=Side" & vbLf & "Profile 25 Name=PG AlignmentId=24 Pvis=[0,10;50,12;90,11]",
                                 "command ProExtOpt", "> Type", "> Csv", "> Proceed", "> 25 22")
            Assert.Empty(Run.Errors)
            Assert.Contains("No Profile Points Found", Run.Output)
            Assert.True(File.Exists(Run.FilePath("PV1-EG.csv")))
        End Using
    End Sub

    <Fact>
    Public Sub DxfExportClosesTheOutlineDownToTheViewBottom()
        Using Run As New HostRun(Drawing, "command ProExtOpt", "> Type", "> dXf", "> Bottom", "> Yes", "> Proceed", "> 22")
            Dim Dxf As String() = File.ReadAllLines(Run.FilePath("PV1-EG.dxf"))
            Assert.Contains("LWPOLYLINE", Dxf)
            Assert.Equal("EG", Dxf(Array.IndexOf(Dxf, "LWPOLYLINE") + 2))
            Dim Ys = Dxf.Select(Function(L, I) If(L = "20", Dxf(I + 1), Nothing)).Where(Function(V) V IsNot Nothing).ToArray
            ' The Y values are elevations, not drawing coordinates. After the four PVIs, the
            ' outline closes down to the view bottom at 90 at both ends.
            Assert.Equal({"100", "104.5", "102", "97.25", "90", "90"}, Ys)
        End Using
    End Sub

    <Fact>
    Public Sub GeneratePolylineFollowsTheProfileInItsView()
        Using Run As New HostRun(Drawing, "command ProGenPln", "> 22")
            Assert.Empty(Run.Errors)
            ' Each PVI maps through the view formula: 0,100 goes to 1000,520 and 120,97.25 goes to
            ' 1120,514.5.
            Assert.Contains("Verts=[1000,520;1040,529;1080,524;1120,514.5]", Run.Drawing())
        End Using
    End Sub
End Class
