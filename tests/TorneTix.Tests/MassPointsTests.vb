''' <summary>S9 SurMasPts (the mass-points form) and C6 SurQueDbs (its .mpz database read back into a TIN).</summary>
Public Class MassPointsTests
    Implements IDisposable
    Private Const Drawing As String = "Var INSUNITS=6" & vbLf & "Polyline 30 Closed=True Verts=[5,5;35,5;35,35;5,35]"

    ''' <summary>Source and output files of the form sit in a new current folder.</summary>
    Private ReadOnly Src As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "TorneTix-src-" & Guid.NewGuid.ToString("N"))).FullName

    ''' <summary>A 5 x 5 cloud (x, y 0..40 step 10, z = 100 + x/10 + y/20) and a point below the elevation filter.</summary>
    Private Function FormRun(ByVal ParamArray Output As String()) As HostRun
        Dim Lines As New List(Of String)
        For X As Integer = 0 To 40 Step 10
            For Y As Integer = 0 To 40 Step 10
                Lines.Add(X & " " & Y & " " & (100 + X / 10 + Y / 20).ToString(Globalization.CultureInfo.InvariantCulture))
            Next
        Next
        Lines.Add("20 20.5 5")
        File.WriteAllLines(Path.Combine(Src, "pts.xyz"), Lines)
        Directory.SetCurrentDirectory(Src)
        Return New HostRun(Drawing, {"command SurMasPts", "click TbrOpn", "set FileName " & Path.Combine(Src, "pts.xyz"), "click Open",
                                     "set ElvApp True", "set ElvMin 50", "set ElvMax 200"}.Concat(Output).Concat({"click PrcTog", "close"}).ToArray)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.SetCurrentDirectory(Path.GetTempPath())
        Directory.Delete(Src, True)
    End Sub

    <Fact>
    Public Sub MpzDatabaseOfTheFormIsReadBackIntoATinOfThePickedWindow()
        Dim MpzFil As String = Path.Combine(Src, "site.mpz")
        Using Run As HostRun = FormRun("set BndApp False", "set OutPst True", "click PstSel", "set FileName " & MpzFil, "click Save")
            Assert.True(Run.Errors.Count = 0, Run.Output)
            Dim Waited As Integer = 0
            While Not File.Exists(MpzFil) AndAlso Waited < 60000
                Threading.Thread.Sleep(200) : Waited += 200
            End While
            Threading.Thread.Sleep(1000)
            Assert.True(File.Exists(MpzFil), "TinPostProc.exe wrote no .mpz: " & Run.Output)
            Using Qry As New HostRun(Drawing, "command SurQueDbs", "> Tin", "set FileName " & MpzFil, "click Open", "> -1,-1", "> 41,41")
                Assert.True(Qry.Errors.Count = 0, Qry.Output)
                Dim Text As String = Qry.Drawing()
                Assert.Matches("TinSurface \w+ .*Description=" & System.Text.RegularExpressions.Regex.Escape(MpzFil) & " .*Name=site .*40,40,106", Text)
                Assert.DoesNotContain("20,20.5", Text)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub TinFileOutputKeepsThePointsInsideThePickedBoundary()
        Dim OutFil As String = Path.Combine(Src, "out.xml")
        Using Run As HostRun = FormRun("set BndApp True", "> 30", "click BndSel", "set OutFil True", "click ExtSel", "set FileName " & OutFil, "click Save")
            Assert.True(Run.Errors.Count = 0, Run.Output)
            Dim Pnts As String() = XDocument.Load(OutFil).Descendants().Where(Function(E) E.Name.LocalName = "P").Select(Function(E) E.Value).ToArray
            Assert.Equal(9, Pnts.Length)
            Assert.Contains("10 10 101.5", Pnts)
            Assert.Contains("30 30 104.5", Pnts)
        End Using
    End Sub
End Class
