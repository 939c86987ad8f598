''' <summary>SurDelPts thins a TIN's vertices; SurElvLab adds spot elevation labels and sums them up.</summary>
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

End Class
