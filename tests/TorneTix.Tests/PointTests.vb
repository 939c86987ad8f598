''' <summary>The point and survey screens.</summary>
Public Class PointTests

    <Fact>
    Public Sub ImportingTwoPointFilesPostsTheirPointsToTheGroup()
        ' The fields are number, northing, easting, elevation and description. The third row of
        ' a.txt has x as its northing, so it cannot be read.
        Dim Files As New Dictionary(Of String, String) From {
            {"a.txt", "1,100,200,10.5,TREE" & vbLf & "2,110,210,11,POLE" & vbLf & "3,x,220,12,BAD"},
            {"b.csv", "7,120,230,9.25,MH"}}
        ' The two files are opened one after the other, and the points of both go into the group
        ' Survey.
        Using Run As New HostRun(Files, "", "command PntFilImp", "set PntGrp Survey", "click TbrOpn", "set FileName a.txt", "click Open",
                                 "click TbrOpn", "set FileName b.csv", "click Open", "click Accept")
            Assert.Empty(Run.Errors)
            Dim Dwg As String = Run.Drawing()
            Assert.Contains("Northing=100 PointNumber=1 RawDescription=TREE", Dwg)
            ' b.csv's row gives point 7 northing 120 and easting 230.
            Assert.Contains("Easting=230 Elevation=9.25 Northing=120 PointNumber=7 RawDescription=MH", Dwg)
            Assert.DoesNotContain("BAD", Dwg)
            ' The group's list collapses points 1, 2 and 7 into the range string 1-2,7.
            Assert.Contains("IncludeNumbers=""1-2,7"" Name=Survey", Dwg)
        End Using
    End Sub

    <Fact>
    Public Sub KeyEditorEditsExportsAndImportsKeys()
        Dim Drawing As String = "Layer 11 Name=TREES" & vbLf & "PointDescriptionKeySet 32 Name=Keys" & vbLf &
            "PointDescriptionKey 33 Owner=32 SetId=32 Code=TR* Format=$* LayerId=11 ApplyLayerId=True ScaleParameter=3 ApplyScaleParameter=True"
        ' The script edits the format, exports to keys.dkz, starts a new list (answering Yes to
        ' the prompt), imports the file back, clicks a cell and accepts.
        Using Run As New HostRun(Drawing, "command PntDesKey", "set WrkGrd[0,Format] TREE $1", "click TbrExp", "set FileName keys.dkz", "click Save",
                                 "click TbrNew", "click Yes", "click TbrImp", "set FileName keys.dkz", "click Open", "click WrkGrd[1,1]", "click Accept")
            Assert.Empty(Run.Errors)
            Dim Dwg As String = Run.Drawing()
            ' The key that was edited ends up erased.
            Assert.Contains("Code=TR* Format=""TREE $1"" IsErased=True", Dwg)
            ' The .dkz file is a zip archive whose datafile.xml stores the layer by name.
            Using Zip = IO.Compression.ZipFile.OpenRead(Run.FilePath("keys.dkz"))
                Assert.Contains("<Layer>TREES</Layer>", New StreamReader(Zip.GetEntry("datafile.xml").Open).ReadToEnd)
            End Using
            ' The imported key is created anew, with the layer name resolved back to layer 11 and
            ' scale parameter 3.
            Assert.Matches("PointDescriptionKey \w+ Owner=\w+ Code=TR\* Format=\$\* LayerId=11 ScaleParameter=3", Dwg)
        End Using
    End Sub

    ''' <summary>A point style typed into the grid is applied; a row moved to another set by its group keeps editing the moved key.</summary>
    <Fact>
    Public Sub KeyEditorCellEditsReachTheKeyOfTheRow()
        Dim Drawing As String = "PointStyle 50 Name=Tree" & vbLf & "PointDescriptionKeySet 32 Name=Keys" & vbLf & "PointDescriptionKey 33 Owner=32 SetId=32 Code=TR* Format=$*"
        ' Setting Group to Other moves the row's key to another set. The format edit that follows
        ' must still reach that moved key.
        Using Run As New HostRun(Drawing, "command PntDesKey", "set WrkGrd[0,PointStyle] Tree", "set WrkGrd[0,Group] Other", "set WrkGrd[0,Format] TREE $1", "click Accept")
            Assert.Empty(Run.Errors)
            ' The backreference \1 requires SetId to equal the key's Owner, so both must name the
            ' set the key was moved to.
            Assert.Matches("PointDescriptionKey \w+ Owner=(\w+) .*ApplyStyleId=True Code=TR\* Format=""TREE \$1"" .*SetId=\1 StyleId=50", Run.Drawing())
        End Using
    End Sub

    <Fact>
    Public Sub TraverseComputesCoordinatesAndClosureAndSaves()
        ' Two known points, then three legs turning 90 degrees right; the last leg overshoots by 0.02.
        Dim Raw As String = String.Join(vbLf, "AlreMex RawData 1.0", "5", "True¦¦¦¦¦¦¦¦1¦1000¦1000¦100¦¦¦¦START", "True¦¦¦¦¦¦¦¦2¦1000¦1100¦100¦¦¦¦",
                                        "True¦¦¦90¦¦100¦¦¦3¦¦¦¦¦¦¦", "True¦¦¦90¦¦100¦¦¦4¦¦¦¦¦¦¦", "True¦¦¦90¦¦100.02¦¦¦5¦¦¦¦¦¦¦")
        Using Run As New HostRun(New Dictionary(Of String, String) From {{"t.drd", Raw}}, "", "command PntAddTrv",
                                 "click TbrOpn", "set FileName t.drd", "click Open", "set CloGrd[0,0] 1", "set CloGrd[1,0] 2", "set CloGrd[2,0] 3",
                                 "set CloGrd[3,0] 4", "set CloGrd[4,0] 5", "set BegNum 1", "set EndNum 5", "set CmpNum 1", "click CloCal",
                                 "show CloErr", "show CloRat", "click TbrSav", "set FileName out.drd", "click Save", "close")
            Assert.Empty(Run.Errors)
            ' The ratio is the total length over the closure error: (100 + 100 + 100 + 100.02) /
            ' 0.02 = 20,001.
            Assert.Contains("CloErr: 0.020000" & vbLf & "CloRat: 1/20,001", Run.Output.Replace(vbCrLf, vbLf))
            Dim Saved As String() = File.ReadAllLines(Run.FilePath("out.drd"))
            ' Saved(5) holds point 4. The rows start after the two header lines.
            Assert.Equal("True¦¦¦90¦¦100¦¦¦4¦1100.0000¦1000.0000¦100.0000¦¦¦¦", Saved(5))
            Assert.Equal("True¦¦¦90¦¦100.02¦¦¦5¦999.9800¦1000.0000¦100.0000¦¦¦¦", Saved(6))
        End Using
    End Sub

    <Fact>
    Public Sub BoreholeIsInsertedFromACoreProFileWithItsLayers()
        ' The layer rows give code, name, thickness and description. With the collar at 50, SP
        ' ends at depth 1.5, elevation 48.5, and CL ends at depth 3.5, elevation 46.5.
        Dim Hole As String = String.Join(vbLf, "NAME=BH1", "NORTH=500", "EAST=300", "COLLAR=50", "SP,Sand,1.5,loose", "CL,Clay,2")
        Using Run As New HostRun(New Dictionary(Of String, String) From {{"bh1.hol", Hole}}, "", "command GeoBorImp",
                                 "click HolAdd", "set FileName bh1.hol", "click Open", "click Accept")
            Assert.Empty(Run.Errors)
            Dim Dwg As String = Run.Drawing()
            ' The position is easting, northing, collar, that is 300,500,50.
            Assert.Contains("Layer=Boreholes Position=300,500,50 ", Dwg)
            Assert.Contains("XData=[1001:C3DTOOLS_BOREHOLE;1000:NAME¦BH1;1000:COLLAR¦50]", Dwg)
            Assert.Contains("1000:SP¦Sand¦1.5¦1.5¦48.5¦¦¦loose;1000:CL¦Clay¦2¦3.5¦46.5¦¦¦]", Dwg)
        End Using
    End Sub

    ''' <summary>AGS: a file with HOLE and GEOL groups but no ABBR group keeps the GEOL_GEOL text.</summary>
    <Fact>
    Public Sub BoreholeIsInsertedFromAnAgsFileWithoutAbbreviations()
        Dim Ags As String = String.Join(vbCrLf, """**HOLE""", """*HOLE_ID"",""*HOLE_NATE"",""*HOLE_NATN"",""*HOLE_GL""", """BH1"",""300"",""500"",""50""", "",
                                        """**GEOL""", """*HOLE_ID"",""*GEOL_TOP"",""*GEOL_BASE"",""*GEOL_DESC"",""*GEOL_LEG"",""*GEOL_GEOL""", """BH1"",""0"",""1.5"",""loose"",""SP"",""Sand""")
        ' The dialog opens on the page it was closed on.
        Const Key As String = "HKEY_CURRENT_USER\Software\C3DTools\GeoBorImp"
        ' Keeps the current LstPag value, or ImpHol when none is set. Finally restores it, so the
        ' test leaves the registry as it found it.
        Dim Was As Object = If(Microsoft.Win32.Registry.GetValue(Key, "LstPag", Nothing), "ImpHol")
        ' Forces the dialog to open on the AGS page.
        Microsoft.Win32.Registry.SetValue(Key, "LstPag", "ImpAgs")
        Try
            Using Run As New HostRun(New Dictionary(Of String, String) From {{"site.ags", Ags}}, "", "command GeoBorImp",
                                     "click AgsSel", "set FileName site.ags", "click Open", "click Accept")
                Assert.Empty(Run.Errors)
                Dim Dwg As String = Run.Drawing()
                Assert.Contains("Layer=Boreholes Position=300,500,50 ", Dwg)
                Assert.Contains("1000:SP¦Sand¦", Dwg)
            End Using
        Finally
            Microsoft.Win32.Registry.SetValue(Key, "LstPag", Was)
        End Try
    End Sub

    <Fact>
    Public Sub RangeStringClosesARunBeforeANamedPoint()
        ' The numeric names sort to 1, 2, 3 and collapse into one run, and the named point A
        ' follows it.
        Assert.Equal("1-3,A", TorneTix.Points.RangeString(New List(Of String) From {"A", "3", "1", "2"}))
    End Sub

    ''' <summary>Relocate reports a point that it leaves in place; a group copy reports success and takes the source's query.</summary>
    <Fact>
    Public Sub RelocateAndGroupCopyReportWhatTheyDid()
        ' Point 1 lies on a locked layer, and group G1 includes points 1 and 2.
        Using Run As New HostRun("Layer 11 Name=Fixed IsLocked=True" & vbLf & "CogoPoint 30 PointNumber=1 Layer=Fixed" & vbLf & "CogoPoint 31 PointNumber=2" & vbLf & "PointGroup 40 Name=G1 IncludeNumbers=1-2")
            ' The points are read and changed inside one transaction that is committed before the
            ' drawing is dumped.
            Using Trn = TorneTix.SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                Dim Locked As TorneTix.SurveyPoint = TorneTix.Points.GetPoint("1"), Free As TorneTix.SurveyPoint = TorneTix.Points.GetPoint("2")
                Locked.Northing = 50 : Free.Northing = 50
                ' Relocate reports False for the point on the locked layer and leaves it where it
                ' is.
                Assert.False(TorneTix.Points.Relocate(Locked))
                Assert.True(TorneTix.Points.Relocate(Free))
                Assert.True(TorneTix.Points.GroupCopy("G1", "G2"))
                Trn.Commit()
            End Using
            Dim Dwg As String = Run.Drawing()
            Assert.Matches("CogoPoint 31 .*Northing=50 ", Dwg)
            ' The copy G2 takes the source group's include query, 1-2.
            Assert.Matches("PointGroup \w+ .*IncludeNumbers=1-2 Name=G2", Dwg)
        End Using
    End Sub

    <Fact>
    Public Sub PointsFillAnExistingClassifiedProperty()
        ' The Extended key Soil|Depth names the classification and then its property, which must
        ' already exist in the drawing.
        Using Run As New HostRun("UDPClassification 40 Name=Soil Props=[Depth:Double]")
            Dim Pnt As New TorneTix.SurveyPoint With {.Point = "5", .Northing = 1, .Easting = 2, .Elevation = 3, .IsValid = True,
                .Extended = New Dictionary(Of String, String) From {{"Soil|Depth", "1.5"}}}
            Using Trn = TorneTix.SupExtDatabase.ActDbs.TransactionManager.StartTransaction
                TorneTix.Points.Add(New List(Of TorneTix.SurveyPoint) From {Pnt}, False)
                Trn.Commit()
            End Using
            Assert.Contains("PointNumber=5 RawDescription="""" Udp=[""Soil|Depth=1.5""]", Run.Drawing())
        End Using
    End Sub

End Class
