''' <summary>SurMasPts (the mass-points form) and SurQueDbs (its .mpz database read back into a TIN or grid).</summary>
Public Class MassPointsTests
    Implements IDisposable
    Private Const Drawing As String = "Var INSUNITS=6" & vbLf & "Polyline 30 Closed=True Verts=[5,5;35,5;35,35;5,35]" & vbLf & "Polyline3d 31 Pts=[5,15,120;25,15,121]"

    ''' <summary>Source and output files of the form sit in a new current folder.</summary>
    Private ReadOnly Src As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "TorneTix-src-" & Guid.NewGuid.ToString("N"))).FullName

    ''' <summary>A 5 x 5 cloud (x, y 0..40 step 10, z = 100 + x/10 + y/20) and a point below the elevation filter.</summary>
    Private Function Xyz() As String
        Dim Lines As New List(Of String)
        For X As Integer = 0 To 40 Step 10
            For Y As Integer = 0 To 40 Step 10
                Lines.Add(X & " " & Y & " " & (100 + X / 10 + Y / 20).ToString(Globalization.CultureInfo.InvariantCulture))
            Next
        Next
        Lines.Add("20 20.5 5")
        File.WriteAllLines(Path.Combine(Src, "pts.xyz"), Lines)
        Return Path.Combine(Src, "pts.xyz")
    End Function

    ''' <summary>The form reads the source file, keeps elevations 50..200 and makes the output.</summary>
    Private Function FormRun(ByVal Source As String, ByVal ParamArray Output As String()) As HostRun
        Directory.SetCurrentDirectory(Src)
        Return New HostRun(Drawing, {"command SurMasPts", "click TbrNew", "click TbrOpn", "set FileName " & Source, "click Open",
                                     "set ElvApp True", "set ElvMin 50", "set ElvMax 200", "set BndApp False"}.Concat(Output).Concat({"click PrcTog", "close"}).ToArray)
    End Function

    ''' <summary>The .mpz of the cloud that the form's MPZ output makes through TinPostProc.exe.</summary>
    Private Function Mpz() As String
        Dim MpzFil As String = Path.Combine(Src, "site.mpz")
        Using Run As HostRun = FormRun(Xyz(), "set OutPst True", "click PstSel", "set FileName " & MpzFil, "click Save")
            Assert.True(Run.Errors.Count = 0, Run.Output)
            ' TinPostProc.exe runs on its own: the archive is whole once its central directory can be read
            Dim Zipped = Function() As Boolean
                             Try
                                 IO.Compression.ZipFile.OpenRead(MpzFil).Dispose() : Return True
                             Catch
                                 Return False
                             End Try
                         End Function
            Dim Waited As Integer = 0
            While Not Zipped() AndAlso Waited < 60000
                Threading.Thread.Sleep(200) : Waited += 200
            End While
            Assert.True(Zipped(), "TinPostProc.exe wrote no .mpz: " & Run.Output)
        End Using
        Return MpzFil
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.SetCurrentDirectory(Path.GetTempPath())
        Directory.Delete(Src, True)
        ' the form's MPZ output works in %TEMP%\MPZ-site, SurQueDbs in %TEMP%\MPZ-site-<path hash>
        For Each Fol As String In Directory.GetDirectories(Path.GetTempPath(), "MPZ-site*") : Directory.Delete(Fol, True) : Next
    End Sub

    ''' <summary>Tin and Grid make a Civil surface of the picked window; Update remakes a picked surface of the database over a new window.</summary>
    <Fact>
    Public Sub MpzDatabaseOfTheFormIsReadBackIntoASurfaceOfThePickedWindow()
        Dim MpzFil As String = Mpz()
        Using Qry As New HostRun(Drawing, "command SurQueDbs", "> Tin", "set FileName " & MpzFil, "click Open", "> -1,-1", "> 41,41")
            Assert.True(Qry.Errors.Count = 0, Qry.Output)
            Dim Text As String = Qry.Drawing()
            Assert.Matches("TinSurface \w+ .*Description=" & System.Text.RegularExpressions.Regex.Escape(MpzFil) & " .*Name=site .*40,40,106", Text)
            Assert.DoesNotContain("20,20.5", Text)
        End Using
        Using Qry As New HostRun(Drawing, "command SurQueDbs", "> Grid", "set FileName " & MpzFil, "click Open", "> -1,-1", "> 21,21", "> 10")
            Assert.True(Qry.Errors.Count = 0, Qry.Output)
            Assert.Matches("GridSurface \w+ .*Columns=3 .*Elevations=\[NaN;NaN;NaN;NaN;101.35;102.35;NaN;101.85\d*;102.85\d*\] .*Name=site Origin=-1,-1,0 Rows=3", Qry.Drawing())
        End Using
        Using Upd As New HostRun(Drawing & vbLf & "TinSurface 40 Name=old Description=" & MpzFil & " Pts=[0,0,1;9,0,1;9,9,1]", "command SurQueDbs", "> Update", "> 40", "> 9,9", "> 31,31")
            Assert.True(Upd.Errors.Count = 0, Upd.Output)
            Dim Text As String = Upd.Drawing()
            Assert.Contains("IsErased=True Name=old", Text)
            Assert.Matches("TinSurface \w+ .*Name=site Pts=\[([\d.]+,[\d.]+,[\d.]+;){8}10,10,101.5\]", Text)
        End Using
    End Sub

    ''' <summary>A database of the same name in another folder is read from its own extract, not from the first one's.</summary>
    <Fact>
    Public Sub MpzDatabaseOfTheSameNameInAnotherFolderIsReadFromItsOwnExtract()
        Dim MpzFil As String = Mpz()
        Dim Other As String = Path.Combine(Directory.CreateDirectory(Path.Combine(Src, "b")).FullName, "site.mpz")
        File.Copy(MpzFil, Other)
        Using Zip = IO.Compression.ZipFile.Open(Other, IO.Compression.ZipArchiveMode.Update)
            Dim Mpc = Zip.Entries.Single(Function(E) E.Name = "site.mpc")
            Dim Pts As New MemoryStream
            Using Str = Mpc.Open() : Str.CopyTo(Pts) : End Using
            Dim Bytes As Byte() = Pts.ToArray
            ' every elevation (the third double of each 24-byte record) 10 higher
            For Ofs As Integer = 16 To Bytes.Length - 8 Step 24
                BitConverter.GetBytes(BitConverter.ToDouble(Bytes, Ofs) + 10).CopyTo(Bytes, Ofs)
            Next
            Using Str = Mpc.Open() : Str.Write(Bytes, 0, Bytes.Length) : End Using
        End Using
        File.SetLastWriteTime(Other, File.GetLastWriteTime(MpzFil))
        For Each Db In {New With {.Fil = MpzFil, .Elv = "106"}, New With {.Fil = Other, .Elv = "116"}}
            Using Qry As New HostRun(Drawing, "command SurQueDbs", "> Tin", "set FileName " & Db.Fil, "click Open", "> -1,-1", "> 41,41")
                Assert.True(Qry.Errors.Count = 0, Qry.Output)
                Assert.Matches("TinSurface \w+ .*Name=site .*40,40," & Db.Elv, Qry.Drawing())
            End Using
        Next
    End Sub

    ''' <summary>Export writes the type its file name gives (cloud, ASCII grid, LandXML TIN) from the picked window; Bounds draws the database's tile.</summary>
    <Fact>
    Public Sub MpzDatabaseIsExportedByFileTypeAndItsBoundsDrawn()
        Dim MpzFil As String = Mpz()
        Dim Export = Function(Fil As String, More As String()) New HostRun(Drawing, {"command SurQueDbs", "> Export", "set FileName " & MpzFil, "click Open",
                                                                                             "set FileName " & Path.Combine(Src, Fil), "click Save", "> -1,-1", "> 21,21"}.Concat(More).ToArray)
        For Each Run As HostRun In {Export("win.xyz", {}), Export("win.asc", {"> 10"}), Export("win.xml", {})}
            Assert.True(Run.Errors.Count = 0, Run.Output)
            Run.Dispose()
        Next
        Dim Cld As String() = File.ReadAllLines(Path.Combine(Src, "win.xyz"))
        Assert.Equal(9, Cld.Length)
        Assert.Contains(Cld, Function(L) L.StartsWith("20 20 103"))
        Assert.Contains("-9999 101.35 102.35", File.ReadAllText(Path.Combine(Src, "win.asc")))
        Assert.Contains("20 20 103", File.ReadAllText(Path.Combine(Src, "win.xml")))
        Using Bnd As New HostRun(Drawing, "command SurQueDbs", "> Bounds", "set FileName " & MpzFil, "click Open")
            Assert.True(Bnd.Errors.Count = 0, Bnd.Output)
            Assert.Matches("Polyline .*0,0;40,0;40,40;0,40", Bnd.Drawing())
            Assert.Contains("NumPts: 25", Bnd.Drawing())
        End Using
    End Sub

    <Fact>
    Public Sub TinFileOutputKeepsThePointsOfTwoFilesInsideThePickedBoundaryAndElevations()
        Dim OutFil As String = Path.Combine(Src, "out.xml")
        Dim Two As String = Path.Combine(Src, "two.xyz")
        File.WriteAllLines(Two, {"15 15 150", "25 25 300", "45 45 150"})
        Using Run As HostRun = FormRun("""" & Xyz() & """ """ & Two & """", "set BndApp True", "> 30", "click BndSel", "set OutFil True", "click ExtSel", "set FileName " & OutFil, "click Save")
            Assert.True(Run.Errors.Count = 0, Run.Output)
            Dim Pnts As String() = XDocument.Load(OutFil).Descendants().Where(Function(E) E.Name.LocalName = "P").Select(Function(E) E.Value).ToArray
            Assert.Equal(10, Pnts.Length)
            Assert.Contains("15 15 150", Pnts)
            Assert.Contains("10 10 101.5", Pnts)
            Assert.Contains("30 30 104.5", Pnts)
        End Using
    End Sub

    ''' <summary>The file output's type follows the picked name: a cloud keeps the filtered points, a grid samples their TIN.</summary>
    <Fact>
    Public Sub CloudAndGridFileOutputsFollowTheFileType()
        For Each Fil As String In {"out.csv", "out.asc"}
            Using Run As HostRun = FormRun(Xyz(), "set OutFil True", "click ExtSel", "set FileName " & Path.Combine(Src, Fil), "click Save", "set GrdSiz 20")
                Assert.True(Run.Errors.Count = 0, Run.Output)
            End Using
        Next
        Dim Cld As String() = File.ReadAllLines(Path.Combine(Src, "out.csv"))
        Assert.Equal(25, Cld.Length)
        Assert.Contains("20,20,103", Cld)
        Assert.Contains("102 104 106" & vbLf & "101 103 105" & vbLf & "100 102 104", String.Join(vbLf, File.ReadAllLines(Path.Combine(Src, "out.asc"))))
    End Sub

    ''' <summary>LAS points of the ticked classes go onto their class layers; an unticked class and a point below the elevation filter are left out.</summary>
    <Fact>
    Public Sub LasSourceGivesPointsOnTheLayersOfTheirClasses()
        Dim Las As New LASzip.Net.laszip
        Las.open_writer(Path.Combine(Src, "pts.las"), False)
        For Each P As Double() In {({10.0, 10, 101, 2}), ({20.0, 10, 102, 2}), ({10.0, 20, 103, 6}), ({20.0, 20, 5, 2}), ({30.0, 30, 104, 7})}
            Las.point.classification = CByte(P(3))
            Las.set_coordinates(P)
            Las.write_point()
        Next
        Las.close_writer()
        Using Run As HostRun = FormRun(Path.Combine(Src, "pts.las"), "click ClaNon", "set ClaGrd[2,0] True", "set ClaGrd[6,0] True", "set OutPts True", "set PntLay MASS")
            Assert.True(Run.Errors.Count = 0, Run.Output)
            Dim Text As String = Run.Drawing()
            Assert.Matches("DBPoint .*Layer=""LAS Ground"" .*Position=10,10,101", Text)
            Assert.Matches("DBPoint .*Layer=""LAS Ground"" .*Position=20,10,102", Text)
            Assert.Matches("DBPoint .*Layer=""LAS Buildings"" .*Position=10,20,103", Text)
            Assert.Equal(3, Text.Split({vbLf}, StringSplitOptions.None).Count(Function(L) L.StartsWith("DBPoint")))
        End Using
    End Sub

    ''' <summary>An ESRI ASCII grid (rows from the top) gives its cell centres as the points of a Civil TIN (with the picked breakline) and of a Civil grid.</summary>
    <Fact>
    Public Sub AsciiGridSourceGivesACivilTinAndACivilGrid()
        Dim Asc As String = Path.Combine(Src, "dem.asc")
        File.WriteAllLines(Asc, {"ncols 3", "nrows 3", "xllcorner 0", "yllcorner 0", "cellsize 10", "NODATA_value -9999", "110 111 112", "107 108 109", "104 105 106"})
        Using Run As HostRun = FormRun(Asc, "set OutTin True", "set TinNam dem", "> 31 30", "click TinBrk")
            Assert.True(Run.Errors.Count = 0, Run.Output)
            Dim Text As String = Run.Drawing()
            Assert.Matches("TinSurface \w+ .*Breaks=\[[^;\]]+\] .*Name=dem .*5,5,104.*25,25,112.*5,15,120.*25,15,121", Text)
            Assert.DoesNotContain("5,5,0", Text)
        End Using
        Using Run As HostRun = FormRun(Asc, "set OutGrd True", "set GrdNam demgrid", "set GrdSiz 5")
            Assert.True(Run.Errors.Count = 0, Run.Output)
            Assert.Matches("GridSurface \w+ .*Columns=5 .*Elevations=\[104;104.5;105;.*;111.5;112\] .*Name=demgrid Origin=5,5,0 Rows=5", Run.Drawing())
        End Using
    End Sub
End Class
