''' <summary>S15, S17, S18, S19: the point and survey screens.</summary>
Public Class PointTests

    <Fact>
    Public Sub ImportingTwoPointFilesPostsTheirPointsToTheGroup()
        Dim Files As New Dictionary(Of String, String) From {
            {"a.txt", "1,100,200,10.5,TREE" & vbLf & "2,110,210,11,POLE" & vbLf & "3,x,220,12,BAD"},
            {"b.csv", "7,120,230,9.25,MH"}}
        Using Run As New HostRun(Files, "", "command PntFilImp", "set PntGrp Survey", "click TbrOpn", "set FileName a.txt", "click Open",
                                 "click TbrOpn", "set FileName b.csv", "click Open", "click Accept")
            Assert.Empty(Run.Errors)
            Dim Dwg As String = Run.Drawing()
            Assert.Contains("Northing=100 PointNumber=1 RawDescription=TREE", Dwg)
            Assert.Contains("Easting=230 Elevation=9.25 Northing=120 PointNumber=7 RawDescription=MH", Dwg)
            Assert.DoesNotContain("BAD", Dwg)
            Assert.Contains("IncludeNumbers=""1-2,7"" Name=Survey", Dwg)
        End Using
    End Sub

    <Fact>
    Public Sub KeyEditorEditsExportsAndImportsKeys()
        Dim Drawing As String = "Layer 11 Name=TREES" & vbLf & "PointDescriptionKeySet 32 Name=Keys" & vbLf &
            "PointDescriptionKey 33 Owner=32 SetId=32 Code=TR* Format=$* LayerId=11 ApplyLayerId=True"
        Using Run As New HostRun(Drawing, "command PntDesKey", "set WrkGrd[0,Format] TREE $1", "click TbrExp", "set FileName keys.dkz", "click Save",
                                 "click TbrNew", "click Yes", "click TbrImp", "set FileName keys.dkz", "click Open", "click Accept")
            Assert.Empty(Run.Errors)
            Dim Dwg As String = Run.Drawing()
            Assert.Contains("PointDescriptionKey 33 Owner=32 ApplyLayerId=True Code=TR* Format=""TREE $1"" IsErased=True", Dwg)
            Assert.Contains("<Layer>TREES</Layer>", New StreamReader(IO.Compression.ZipFile.OpenRead(Run.FilePath("keys.dkz")).GetEntry("datafile.xml").Open).ReadToEnd)
            Assert.Matches("PointDescriptionKey \w+ Owner=\w+ Code=TR\* Format=\$\* LayerId=11", Dwg)
        End Using
    End Sub

End Class
