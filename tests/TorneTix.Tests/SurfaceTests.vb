''' <summary>SurDelPts thins a TIN's vertices; SurElvLab adds spot elevation labels and sums them up; SurIncVol tabulates stage/storage; CivObjRep renames civil objects.</summary>
Public Class SurfaceTests

    <Fact>
    Public Sub DeletePointsRemovesVerticesOffTheContourInterval()
        Using Run As New HostRun("TinSurface 30 Name=EG Pts=[0,0,10;10,0,10.26;10,10,10.5;0,10,11.005;5,5,10.3]",
                                 "command SurDelPts", "> 30", ">", "> Contour", "> 0.5", "> 0.01")
            Assert.Empty(Run.Errors)
            Assert.Contains("Pts=[0,0,10;10,10,10.5;0,10,11.005]", Run.Drawing())
        End Using
    End Sub

    <Fact>
    Public Sub ElevationLabelsGoAtVerticesAndTheirStatsReadTheSurface()
        Using Run As New HostRun("TinSurface 30 Name=EG Pts=[0,0,10;10,0,11;10,10,13;0,10,12]" & vbLf & "Polyline 40 Verts=[2,2;8,2;8,8]",
                                 "command SurElvLab", "> 30", "> Add", "> Objects", "> 40", "> 0",
                                 "command SurElvLab", "> 30", "> Stats", "> ALL", "> 20,20")
            Assert.Empty(Run.Errors)
            Dim Labels = Run.Drawing().Split(vbLf).Where(Function(L) L.StartsWith("SurfaceElevationLabel")).ToList
            Assert.Equal({"2,2", "8,2", "8,8"}, Labels.Select(Function(L) L.Substring(L.IndexOf("Location=") + 9)))
            Assert.All(Labels, Sub(L) Assert.Contains("FeatureId=30 ", L))
            Assert.Contains("Contents=""Min: 10.6000\\PMax: 12.4000\\PAvg: 11.4000""", Run.Drawing())
        End Using
    End Sub

    <Fact>
    Public Sub StageStorageTableListsTheVolumeAtEachElevation()
        Using Run As New HostRun("TinSurface 30 Name=Pond Pts=[0,0,110;20,0,110;20,20,110;0,20,110;10,10,100]",
                                 "command SurIncVol", "set BegElv 100", "set EndElv 110", "set IntVal 5", "click AddInt",
                                 "click PrcLst", "> 50,50", "click TbrTbl", "click Cancel")
            Assert.Empty(Run.Errors)
            Assert.Contains("Elevation;Rise;Cut;Fill;100.00;0.00;2666.67;0.00;105.00;5.00;833.33;166.67;110.00;10.00;0.00;1333.33]", Run.Drawing())
        End Using
    End Sub

    <Fact>
    Public Sub ReplaceRenamesCivilObjectsAndKeepsDescriptionsByDefault()
        Using Run As New HostRun("TinSurface 30 Name=Pile-EG Pts=[0,0,10;10,0,11;10,10,12]" & vbLf & "Alignment 31 Name=""Pile Road"" Description=""Pile access""",
                                 "command CivObjRep", "set FndStr Pile", "set RepStr Stockpile", "click PrcChg", "click Accept")
            Assert.Empty(Run.Errors)
            Assert.Contains("Name=Stockpile-EG", Run.Drawing())
            Assert.Contains("Description=""Pile access"" Name=""Stockpile Road""", Run.Drawing())
        End Using
    End Sub

End Class
