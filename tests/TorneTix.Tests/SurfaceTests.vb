''' <summary>SurDelPts thins a TIN's vertices; SurElvLab adds spot elevation labels and sums them up; SurIncVol tabulates stage/storage; CivObjRep renames civil objects.</summary>
Public Class SurfaceTests

    <Fact>
    Public Sub DeletePointsRemovesVerticesOffTheContourInterval()
        ' Contour interval 0.5 with tolerance 0.01: 10, 10.5, 11.005 (0.005 off) and 10.495 lie
        ' within 0.01 of a multiple of 0.5 and stay, while 10.26 and 10.3 are deleted.
        Using Run As New HostRun("TinSurface 30 Name=EG Pts=[0,0,10;10,0,10.26;10,10,10.5;0,10,11.005;5,5,10.3;5,10,10.495]",
                                 "command SurDelPts", "> 30", ">", "> Contour", "> 0.5", "> 0.01")
            Assert.Empty(Run.Errors)
            Assert.Contains("Pts=[0,0,10;10,10,10.5;0,10,11.005;5,10,10.495]", Run.Drawing())
        End Using
    End Sub

    <Fact>
    Public Sub ElevationLabelsGoAtVerticesAndTheirStatsReadTheSurface()
        ' The four surface points lie on the plane z = 10 + 0.1x + 0.2y, so any triangulation
        ' gives the same elevations at the polyline's vertices.
        Using Run As New HostRun("TinSurface 30 Name=EG Pts=[0,0,10;10,0,11;10,10,13;0,10,12]" & vbLf & "Polyline 40 Verts=[2,2;8,2;8,8]",
                                 "command SurElvLab", "> 30", "> Add", "> Objects", "> 40", "> 0",
                                 "command SurElvLab", "> 30", "> Stats", "> ALL", "> 20,20")
            Assert.Empty(Run.Errors)
            Dim Labels = Run.Drawing().Split(vbLf).Where(Function(L) L.StartsWith("SurfaceElevationLabel")).ToList
            Assert.Equal({"2,2", "8,2", "8,8"}, Labels.Select(Function(L) L.Substring(L.IndexOf("Location=") + 9)))
            Assert.All(Labels, Sub(L) Assert.Contains("FeatureId=30 ", L))
            ' At (2,2), (8,2) and (8,8) that plane gives 10.6, 11.2 and 12.4, and their mean is
            ' 34.2 / 3 = 11.4.
            Assert.Contains("Contents=""Min: 10.6000\\PMax: 12.4000\\PAvg: 11.4000""", Run.Drawing())
        End Using
    End Sub

    <Fact>
    Public Sub ElevationLabelsAlongAnAlignmentTakeItsStationsOnEnter()
        ' The alignment runs 10 units along y = 5. With 5 entered as the step, stations 0, 5 and
        ' 10 fall at x = 0, 5 and 10.
        Using Run As New HostRun("TinSurface 30 Name=EG Pts=[0,0,10;10,0,11;10,10,13;0,10,12]" & vbLf & "Alignment 20 Name=Main Pts=[0,5,0;10,5,0]",
                                 "command SurElvLab", "> 30", "> Add", "> Alignment", "> 20", ">", ">", "> 5", "> 0")
            Assert.Empty(Run.Errors)
            Dim Labels = Run.Drawing().Split(vbLf).Where(Function(L) L.StartsWith("SurfaceElevationLabel")).ToList
            ' Only the part before the first space is the location; anything after it on the label
            ' line is ignored.
            Assert.Equal({"0,5", "5,5", "10,5"}, Labels.Select(Function(L) L.Substring(L.IndexOf("Location=") + 9).Split(" "c)(0)))
        End Using
    End Sub

    <Fact>
    Public Sub StageStorageTableListsTheVolumeAtEachElevation()
        ' A 20 by 20 rim at 110 slopes to a single low point of 100 at the centre, an inverted
        ' pyramid of volume 400 × 10 / 3 ≈ 1333.33.
        Using Run As New HostRun("TinSurface 30 Name=Pond Pts=[0,0,110;20,0,110;20,20,110;0,20,110;10,10,100]",
                                 "command SurIncVol", "set BegElv 100", "set EndElv 110", "set IntVal 5", "click AddInt",
                                 "click PrcLst", "> 50,50", "click TbrTbl", "click Cancel")
            Assert.Empty(Run.Errors)
            ' At 100 the cut is the 400 × 10 prism minus the pyramid, 2666.67. At 105 the fill is
            ' the 10 by 10, 5-deep pyramid, 166.67, and the cut is 2000 − (1333.33 − 166.67) =
            ' 833.33. At 110 all 1333.33 is fill.
            Assert.Contains("Elevation;Rise;Cut;Fill;100.00;0.00;2666.67;0.00;105.00;5.00;833.33;166.67;110.00;10.00;0.00;1333.33]", Run.Drawing())
        End Using
        ' A fractional interval keeps the end elevation: 100 to 102 by 0.2 gives 11 rows, 102.00 the last
        Using Run As New HostRun("TinSurface 30 Name=Pond Pts=[0,0,110;20,0,110;20,20,110;0,20,110;10,10,100]",
                                 "command SurIncVol", "set BegElv 100", "set EndElv 102", "set IntVal 0.2", "click AddInt",
                                 "click PrcLst", "> 50,50", "click TbrTbl", "click Cancel")
            Assert.Empty(Run.Errors)
            ' The closing bracket after 102.00 shows it is the last row, with no row past the end
            ' elevation.
            Assert.Matches(";101.80;1.80;[\d.]+;[\d.]+;102.00;2.00;[\d.]+;[\d.]+\]", Run.Drawing())
        End Using
    End Sub

    <Fact>
    Public Sub ReplaceRenamesCivilObjectsAndKeepsDescriptionsByDefault()
        Using Run As New HostRun("TinSurface 30 Name=Pile-EG Pts=[0,0,10;10,0,11;10,10,12]" & vbLf & "Alignment 31 Name=""Pile Road"" Description=""Pile access""",
                                 "command CivObjRep", "set FndStr Pile", "set RepStr Stockpile", "click PrcChg", "click Accept")
            Assert.Empty(Run.Errors)
            ' Pile is replaced inside both names, while the alignment's description, which has the
            ' same word, stays as it was.
            Assert.Contains("Name=Stockpile-EG", Run.Drawing())
            Assert.Contains("Description=""Pile access"" Name=""Stockpile Road""", Run.Drawing())
        End Using
        ' Accept is off until Process has found something to change
        Using Run As New HostRun("TinSurface 30 Name=Pile-EG Pts=[0,0,10;10,0,11;10,10,12]", "command CivObjRep", "set FndStr Pile", "set RepStr Stockpile", "click Accept")
            ' With no Process click, Accept is still disabled, so the host reports the click as an
            ' error and the name is unchanged.
            Assert.Contains("Accept is disabled", Run.Errors)
            Assert.Contains("Name=Pile-EG", Run.Drawing())
        End Using
    End Sub

    <Fact>
    Public Sub PondContourHoldsTheTargetVolumeWithinTheTolerance()
        Using Run As New HostRun("FeatureLine 30 Name=Pond Closed=True Pts=[100,100,100;120,100,100;120,120,100;100,120,100]",
                                 "command SurPndDes", "click FeaPik", "> 30", "set TarVol 2000", "click Accept")
            Assert.Empty(Run.Errors)
            ' The kept contour is a square ring at elevation E around the 20 x 20 bottom, on a 1:1 side slope.
            Dim Ring = Run.Drawing().Split(vbLf).Single(Function(L) L.StartsWith("Polyline") AndAlso Not L.Contains("IsErased=True"))
            ' "Elevation=" is 10 characters, so Substring(10) leaves the number.
            Dim E = Double.Parse(Ring.Split(" "c).First(Function(W) W.StartsWith("Elevation=")).Substring(10), Globalization.CultureInfo.InvariantCulture)
            Dim H = E - 100, Top = (20 + 2 * H) ^ 2
            ' Frustum volume H/3 × (A1 + A2 + √(A1·A2)) uses the 400 bottom and the (20 + 2H)² top
            ' of a 1:1 slope. A rise near 3.57 gives about 2000, and the range allows 1%.
            Assert.InRange(H / 3 * (400 + Top + Math.Sqrt(400 * Top)), 1980, 2020)
        End Using
        ' An open line picked after the pond is refused: Accept still designs on the pond.
        Using Run As New HostRun("FeatureLine 30 Name=Pond Closed=True Pts=[100,100,100;120,100,100;120,120,100;100,120,100]" & vbLf & "FeatureLine 31 Name=Ditch Pts=[0,0,100;50,0,100]",
                                 "command SurPndDes", "click FeaPik", "> 30", "click FeaPik", "> 31", "set TarVol 2000", "click Accept")
            Assert.Empty(Run.Errors)
            ' A single live ring means the open Ditch line added no contour of its own.
            Assert.Single(Run.Drawing().Split(vbLf).Where(Function(L) L.StartsWith("Polyline") AndAlso Not L.Contains("IsErased=True")))
        End Using
    End Sub

    <Fact>
    Public Sub ElevationLabelsComeFromPointsAndTheHighestVertex()
        Using Run As New HostRun("TinSurface 30 Name=EG Pts=[0,0,10;10,0,11;10,10,13;0,10,12]" & vbLf & "DBPoint 40 Position=4,6,0" & vbLf & "DBText 41 Position=0,0,0 TextString=x",
                                 "command SurElvLab", "> 30", "> Convert", "> 40,41",
                                 "command SurElvLab", "> 30", "> High")
            Assert.Empty(Run.Errors)
            Dim Labels = Run.Drawing().Split(vbLf).Where(Function(L) L.StartsWith("SurfaceElevationLabel")).ToList
            ' Convert makes a label at point 40's position (4,6), and High adds one at (10,10),
            ' the vertex with the largest elevation, 13.
            Assert.Equal({"4,6", "10,10"}, Labels.Select(Function(L) L.Substring(L.IndexOf("Location=") + 9)))
            Assert.Matches("DBPoint 40 .*IsErased=True", Run.Drawing())
            ' The text object was picked too but is not converted, so it is left in place.
            Assert.DoesNotMatch("DBText 41 .*IsErased", Run.Drawing())
        End Using
    End Sub

    <Fact>
    Public Sub ElevationLabelsExportWithTheSurfaceElevationAndImportBack()
        ' Points (0,0,10), (10,0,11) and (10,10,13) fit z = 10 + 0.1x + 0.2y, so the label at
        ' (8,2) inside the triangle reads 10.8 + 0.4 = 11.2.
        Using Run As New HostRun("TinSurface 30 Name=EG Pts=[0,0,10;10,0,11;10,10,13]" & vbLf & "SurfaceElevationLabel 40 FeatureId=30 Location=8,2",
                                 "command SurElvLab", "> 30", "> Export", "> 40", "set FileName spots.csv", "click Save",
                                 "command SurElvLab", "> 30", "> Import", "set FileName spots.csv", "click Open")
            Assert.Empty(Run.Errors)
            Dim Fields = File.ReadAllText(Run.FilePath("spots.csv")).Trim.Split(","c)
            Assert.Equal({"8", "2"}, Fields.Take(2))
            Assert.Equal(11.2, Double.Parse(Fields(2), Globalization.CultureInfo.InvariantCulture), 6)
            ' Importing the exported file adds a second label at the same place, beside the
            ' existing label 40.
            Assert.Equal(2, Run.Drawing().Split(vbLf).Count(Function(L) L.StartsWith("SurfaceElevationLabel") AndAlso L.EndsWith("Location=8,2")))
        End Using
    End Sub

    <Fact>
    Public Sub RotatedLabelsFollowTheirFigureAndDuplicatesKeepTheTurnOnTheOtherSurface()
        ' Surface 31 is surface 30 raised by 10, so the FeatureId is what tells the duplicate
        ' apart. Label 40 sits on layer Old.
        Using Run As New HostRun("TinSurface 30 Name=EG Pts=[0,0,10;10,0,11;10,10,13]" & vbLf & "TinSurface 31 Name=FG Pts=[0,0,20;10,0,21;10,10,23]" & vbLf &
                                 "Layer 50 Name=Old" & vbLf & "Line 45 StartPoint=0,0,0 EndPoint=10,10,0" & vbLf & "SurfaceElevationLabel 40 FeatureId=30 Layer=Old Location=5,5",
                                 "command SurElvLab", "> 30", "> Rotate", "> 40", "> 45", "> Figures", "> 45",
                                 "command SurElvLab", "> 31", "> Duplicate", "> 40", "> Yes")
            Assert.Empty(Run.Errors)
            ' The line runs at 45 degrees; the relative 45 degrees turns the label to 90.
            Assert.Matches("SurfaceElevationLabel 40 .*RotationAngle=1.5707963267948966", Run.Drawing())
            ' The duplicate on surface 31 keeps the original location and the 90-degree turn, π/2
            ' radians.
            Assert.Matches("FeatureId=31 .*Location=5,5 .*RotationAngle=1.5707963267948966", Run.Drawing())
            ' After the runs, layer Old is expected to be frozen.
            Assert.Matches("IsFrozen=True .*Name=Old", Run.Drawing())
        End Using
    End Sub

End Class
