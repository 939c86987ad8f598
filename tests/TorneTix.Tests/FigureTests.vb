Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.GraphicsInterface
Imports System.Text.RegularExpressions

''' <summary>Figure labels, collinear vertices, feature-line elevation points, profiles from a figure, section views.</summary>
Public Class FigureTests

    <Fact>
    Public Sub LabelsDrawForTheChosenTypesAndTheSecondRunTurnsThemOff()
        Using Run As New HostRun("Polyline3d 20 Pts=[0,0,100;10,0,101;20,0,100]" & vbLf & "Line 21 StartPoint=0,5,0 EndPoint=10,5,0",
                                 "command _-TORRERO_FIGLABINF", "set LabPl3 True", "set LabLin False", "set LabFea False", "set LabArc False",
                                 "set LabFac False", "set LabPln False", "set DrwSeg True", "set SegArr False", "set SegGrd True", "set SegDis True", "set DrwVtx True",
                                 "set VtxElv True", "set MinLen 0", "click AccBtn", "save on.dwg", "command _-TORRERO_FIGLABINF")
            Assert.Empty(Run.Errors)
            Dim OnTxt As String = File.ReadAllText(Run.FilePath("on.dwg"))
            ' Drawn graphics are written as "#  drawn:" lines directly under the entity they
            ' belong to, so this takes the run of such lines that follows the Polyline3d entry.
            Dim Drawn = OnTxt.Split({vbLf}, StringSplitOptions.None).SkipWhile(Function(L) Not L.StartsWith("Polyline3d ")).Skip(1).TakeWhile(Function(L) L.StartsWith("#  drawn:")).ToList
            ' The first segment runs from 0,0,100 to 10,0,101: its midpoint is 5,0,100.5, and a
            ' rise of 1 over a horizontal 10 gives 10.00% and a length of 10.00.
            Assert.Contains(Drawn, Function(L) L.Contains("Text 5,0,100.5 ""10.00% 10.00"""))
            Assert.DoesNotContain("#  drawn:", OnTxt.Substring(OnTxt.IndexOf("Line 21") + 1).Split({vbLf}, StringSplitOptions.None)(1))
            ' After the second run of the command, no drawn lines remain anywhere in the drawing.
            Assert.DoesNotContain("#  drawn:", Run.Drawing())
        End Using
    End Sub

    <Fact>
    Public Sub CollinearVerticesAreRemovedAlsoOnDueNorthRuns()
        Using Run As New HostRun("Polyline 20 Verts=[0,0;10,0;20,0;20,10;20,20;30,25]",
                                 "command _-TORRERO_FIGVTXLIN", "> 20", "> 0.05")
            Assert.Empty(Run.Errors)
            ' 10,0 sits inside the eastward run and 20,10 inside the northward run, where X never
            ' changes; both go, while 20,0 and 20,20 stay as corners.
            Assert.Contains("Verts=[0,0;20,0;20,20;30,25]", Run.Drawing())
        End Using
    End Sub

    ''' <summary>
    ''' The surface rises from 100 at Y=-10 to 104 at Y=10, so along Y=0, where the feature lines
    ''' below lie, it reads 102.
    ''' </summary>
    Private Const FeaDwg As String = "TinSurface 31 Name=EG Pts=[-10,-10,100;50,-10,100;50,10,104;-10,10,104]" & vbLf

    <Fact>
    Public Sub ElevationPointsAreAddedFromTheSurfaceAndRemoved()
        Using Run As New HostRun(FeaDwg & "FeatureLine 30 Pts=[0,0,100;40,0,100]",
                                 "command FeaEdtCmd", "> Elevation", "> Add", "> Surface", "> 31", "> 30", "> 10", "save added.dwg",
                                 "command FeaEdtCmd", "> Elevation", "> Remove", "> 30")
            Assert.Empty(Run.Errors)
            ' Points come every 10 between the ends only, at X 10, 20 and 30, and each takes the
            ' surface's 102.
            Assert.Contains("Elvs=[10,0,102;20,0,102;30,0,102]", File.ReadAllText(Run.FilePath("added.dwg")))
            ' After Remove, no elevation list may still begin with the added 10,0,102 point.
            Assert.DoesNotContain("Elvs=[1", Run.Drawing())
            ' Removing elevation points leaves the feature line's own vertices untouched.
            Assert.Contains("Pts=[0,0,100;40,0,100]", Run.Drawing())
        End Using
    End Sub

    <Fact>
    Public Sub CurvesPutElevationPointsAlongTheArcsAtTheInterval()
        Using Run As New HostRun("FeatureLine 30 Pts=[0,0,100;40,0,100;80,0,100] Bulges=[0;1]",
                                 "command FeaEdtCmd", "> Elevation", "> Add", "> Curves", "> 30", "> 10")
            Assert.Empty(Run.Errors)
            'the arc turns about 60,0 from 40,0 (radius 20, through 60,-20): D along it lies at 60 - 20 cos(D/20), -20 sin(D/20)
            Dim Elvs = Regex.Match(Run.Drawing(), "Elvs=\[(.*?)\]").Groups(1).Value.Split(";"c).Select(Function(P) P.Split(","c).Select(Function(V) Val(V)).ToArray).ToList
            ' Distance along the arc is 20 times the angle swept from 40,0, so the points must sit
            ' at 10 through 50; the half circle is about 62.83 long, so 60 would fall past its
            ' end, and none lands on the straight first segment.
            Assert.Equal({10.0, 20, 30, 40, 50}, Elvs.Select(Function(P) Math.Round(20 * Math.Atan2(-P(1), 60 - P(0)), 6)))
            ' Each point lies 20 from the arc's center to six decimal places.
            Assert.All(Elvs, Sub(P) Assert.Equal(20, Math.Sqrt((60 - P(0)) ^ 2 + P(1) ^ 2), 6))
        End Using
        ' Increment puts them along the whole line
        Using Run As New HostRun("FeatureLine 30 Pts=[0,0,100;40,0,104]", "command FeaEdtCmd", "> Elevation", "> Add", "> Increment", "> 30", "> 10")
            Assert.Empty(Run.Errors)
            ' Values are rounded to six places before joining, so floating noise cannot break the
            ' string comparison.
            Dim Elvs = Regex.Match(Run.Drawing(), "Elvs=\[(.*?)\]").Groups(1).Value.Split(";"c).Select(Function(P) P.Split(","c).Select(Function(V) Math.Round(Val(V), 6)).ToArray).ToList
            ' Elevations follow the grade linearly: at X 8 the elevation is 100 + 4 × 8/40 =
            ' 100.8.
            Assert.Equal({"8,0,100.8", "16,0,101.6", "24,0,102.4", "32,0,103.2"}, Elvs.Select(Function(P) String.Join(",", P)))
        End Using
    End Sub

    <Fact>
    Public Sub CompareLabelsElevationPointsOffTheSurface()
        ' Against the surface's 102 at Y=0, the point at 102 differs by nothing and the point at
        ' 101 by 1.
        Using Run As New HostRun(FeaDwg & "FeatureLine 30 Pts=[0,0,100;40,0,100] Elvs=[10,0,102;20,0,101]",
                                 "command FeaEdtCmd", "> Elevation", "> Compare", "> 30", "> 31")
            Assert.Empty(Run.Errors)
            ' Labels are read from the transient manager, so they exist as temporary graphics
            ' rather than drawing entities.
            Dim Labels = TransientManager.CurrentTransientManager.Items.OfType(Of DBText).ToList
            ' Only one label comes out, for the point 1.000 off the surface; the point lying on
            ' the surface gets none.
            Assert.Equal({"1.000"}, Labels.Select(Function(T) T.TextString))
            Assert.Equal(3, Labels(0).ColorIndex)
        End Using
    End Sub

    <Fact>
    Public Sub AlignmentTwoProfilesAndAViewAreCreatedFromA3DPolyline()
        ' This surface is 101 + 0.1 Y, so the polyline's vertices at Y 0 and 40 sample 101 and
        ' 105.
        Using Run As New HostRun("TinSurface 31 Name=EG Pts=[-10,-10,100;70,-10,100;70,50,106;-10,50,106]" & vbLf & "Polyline3d 20 Pts=[0,0,100;30,40,102;60,40,101]",
                                 "command ProStaElv", "click DesPik", "> 20", "click ExiPik", "> 20", "click Accept", "> 1000,500")
            Assert.Empty(Run.Errors)
            Dim Dwg As String = Run.Drawing()
            ' The alignment takes the polyline's plan vertices with Z set to 0.
            Assert.Matches("Alignment \w+ .*Pts=\[0,0,0;30,40,0;60,40,0\]", Dwg)
            ' The design profile takes the polyline's own Z values at stations 0, 50 (the 30-40-50
            ' first leg) and 80; the pattern allows a tiny floating excess on the stations.
            Assert.Matches("Profile \w+ .*Name=PRO\S* .*Pvis=\[0,100;50(\.0\d*)?,102;80(\.0\d*)?,101\]", Dwg)
            ' The existing profile samples the surface at the same three stations.
            Assert.Matches("Profile \w+ .*Name=EXI\S* .*Pvis=\[0,101;50,105;80,105\]", Dwg)
            ' The view is placed at the point given in answer to the last prompt.
            Assert.Matches("ProfileView \w+ .*Location=1000,500", Dwg)
        End Using
    End Sub

    <Fact>
    Public Sub PaletteStepsThroughTheSectionViews()
        Using Run As New HostRun("SectionView 42 Name=SV1 Location=0,0,0 OffsetLeft=-20 OffsetRight=20 ElevationMin=95 ElevationMax=105" & vbLf &
                                 "SectionView 43 Name=SV2 Location=100,0,0 OffsetLeft=-30 OffsetRight=30 ElevationMin=90 ElevationMax=110",
                                 "command SelVueSel", "click ForLst", "click BakOne")
            Assert.Empty(Run.Errors)
            Dim Pal = System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form).First(Function(F) F.Text = "Section Views")
            ' Reads the texts shown in the ElvMin and OfsMin controls, searching nested containers
            ' as well.
            Dim Shown = {"ElvMin", "OfsMin"}.Select(Function(N) Pal.Controls.Find(N, True).Single.Text).ToArray
            'the palette is the host's to dispose: done here, before its images are finalized
            Pal.Dispose()
            ' After stepping forward and back one, the palette shows SV1's ElevationMin and
            ' OffsetLeft to two decimals; the texts were read before Dispose, so comparing them
            ' afterwards still works.
            Assert.Equal({"95.00", "-20.00"}, Shown)
        End Using
    End Sub
End Class
