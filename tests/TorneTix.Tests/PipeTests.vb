Imports System.Text.RegularExpressions

''' <summary>PipStrRen, EpaSwmInp and EpaSwmSur.</summary>
Public Class PipeTests
    ''' <summary>A network along alignment 20 (west to east) with structures at stations 80, 10 and 50.</summary>
    Private Const Network As String =
        "Alignment 20 Name=Main Pts=[0,0,0;100,0,0]" & vbLf &
        "Network 10 Name=Storm ReferenceAlignmentId=20" & vbLf &
        "Structure 31 Name=MH-7 NetworkId=10 Location=80,5,0" & vbLf &
        "Structure 32 Name=MH-3 NetworkId=10 Location=10,-5,0" & vbLf &
        "Structure 33 Name=CB12 NetworkId=10 Location=50,2,0"

    ''' <summary>
    ''' Returns the structure names joined by spaces, ordered by handle (31, 32, 33). This makes the
    ''' expected string independent of the order of the dump.
    ''' </summary>
    Private Shared Function Names(ByVal Run As HostRun) As String
        Return String.Join(" ", Regex.Matches(Run.Drawing(), "(?m)^Structure (\w+) .*?Name=(\S+)").Cast(Of Match).
                           OrderBy(Function(M) M.Groups(1).Value).Select(Function(M) M.Groups(2).Value))
    End Function

    <Fact>
    Public Sub RenameNumbersStructuresInPickedOrderFromTheLowestNumber()
        ' The picked order is 33, 31, 32. Each name keeps its prefix, and numbering starts from
        ' the lowest number among the selected names, which is 3 from MH-3. So 33 becomes CB3, 31
        ' becomes MH-4 and 32 becomes MH-5.
        Using Run As New HostRun(Network, "command PipStrRen", "> 33 31 32", "> Picked")
            Assert.Empty(Run.Errors)
            Assert.Equal("MH-4 MH-5 CB3", Names(Run))
        End Using
    End Sub

    <Fact>
    Public Sub RenameByStationFollowsTheReferenceAlignment()
        Using Run As New HostRun(Network, "command PipStrRen", "> 33 31 32", "> Station")
            ' By station the order is 32 at 10, 33 at 50 and 31 at 80. They get 3, 4 and 5, which
            ' in handle order reads MH-5 MH-3 CB4.
            Assert.Equal("MH-5 MH-3 CB4", Names(Run))
        End Using
        ' structures before the start and past the end take the station of the nearer end
        Using Run As New HostRun(Network & vbLf & "Structure 34 Name=MH-1 NetworkId=10 Location=130,4,0" & vbLf & "Structure 35 Name=OUT NetworkId=10 Location=-20,3,0",
                                 "command PipStrRen", "> 33 31 32 34 35", "> Station")
            Assert.Empty(Run.Errors)
            Assert.Equal("MH-4 MH-2 CB3 MH-5 OUT1", Names(Run))
        End Using
    End Sub

    <Fact>
    Public Sub RenameOfASingleStructureWarnsAndChangesNothing()
        ' With only one structure selected, the command warns and stops, and all three names stay
        ' as they were.
        Using Run As New HostRun(Network, "command PipStrRen", "> 31")
            Assert.Contains("Insufficient number of structures selected", Run.Output)
            Assert.Equal("MH-7 MH-3 CB12", Names(Run))
        End Using
    End Sub
    <Fact>
    Public Sub SwmmInputListsCatchmentsAndNamedPolylinesWithTheirData()
        ' Catchment 40 is a 100 by 100 square with an OD record in table Sub. Closed polyline 41
        ' is 200 by 100 and is named p2 by its XData. Catchment 42 shares the name p2.
        Dim Drawing As String =
            "RegApp 5 Name=DSMW_XDATA" & vbLf &
            "Catchment 40 Name=C1 Pts=[0,0;100,0;100,100;0,100]" & vbLf &
            "Polyline 41 Closed=True Verts=[200,0;400,0;400,100;200,100] XData=[1001:DSMW_XDATA;1000:Name¦p2]" & vbLf &
            "Catchment 42 Name=p2 Pts=[0,0;10,0;10,10]" & vbLf &
            "ODTable 20 Name=Sub Fields=[%Imperv=Character;Outlet=Character;Width=Real;%Slope=Real]" & vbLf &
            "ODRecord 30 Table=Sub Entity=40 Values=[%Imperv=25;Outlet=J1;Width=50;%Slope=0.5]"
        Using Run As New HostRun(Drawing, "command EpaSwmInp", "> 40 41 42", "set FileName out.inp", "click Save")
            Assert.Empty(Run.Errors)
            ' Runs of spaces and tabs in each file line are collapsed to single spaces so rows
            ' compare as plain strings.
            Dim Rows = File.ReadAllLines(Run.FilePath("out.inp")).Select(Function(L) String.Join(" ", L.Split({" "c, vbTab}, StringSplitOptions.RemoveEmptyEntries))).ToList
            ' Skips the section name and the two lines after it, then takes rows up to the first
            ' blank line.
            Dim Section = Function(Nam As String) Rows.Skip(Rows.IndexOf(Nam) + 3).TakeWhile(Function(L) L <> "").ToList
            ' The area column matches square units / 43,560: 10,000 gives 0.230 and 20,000 gives
            ' 0.459. C1 takes Outlet, %Imperv, Width and %Slope from its OD record. P2 has no
            ' record, so it shows * and zeros, and its name comes out in upper case.
            Assert.Equal({"C1 * J1 0.230 25 50 0.5 0", "P2 * * 0.459 0 0 0 0"}, Section("[SUBCATCHMENTS]"))
            Assert.Equal({"C1 0.000 0.000", "C1 100.000 0.000", "C1 100.000 100.000", "C1 0.000 100.000",
                          "P2 200.000 0.000", "P2 400.000 0.000", "P2 400.000 100.000", "P2 200.000 100.000"}, Section("[Polygons]"))
        End Using
    End Sub
    <Fact>
    Public Sub SwmmSurfaceTakesNodeCoordinatesAndReportElevations()
        ' Builds one report row with its fields padded so the value sits right-aligned in a fixed
        ' 7-character column after position 52.
        Dim Row = Function(Nam As String, Hgl As Double) ("  " & Nam & "  JUNCTION  0.45  1.20").PadRight(52) & Hgl.ToString("0.00").PadLeft(7) & "  0  01:00  1.20"
        ' J2's coordinate row uses a tab as its separator. The report lists the nodes in the order
        ' J1, J3, J2.
        Dim Files As New Dictionary(Of String, String) From {
            {"net.inp", String.Join(vbLf, "[TITLE]", "", "[COORDINATES]", ";;Node  X-Coord  Y-Coord", ";;----  -------  -------",
                                    "J1  100.000  200.000", "J2" & vbTab & "150.000  200.000", "J3  150.000  260.000", "", "[VERTICES]")},
            {"net.rpt", String.Join(vbLf, "  EPA STORM WATER MANAGEMENT MODEL", "", "  ******************", "  Node Depth Summary", "  ******************", "",
                                    "  " & New String("-"c, 70), "                                 Average  Maximum  Maximum",
                                    "  Node   Type  Feet", "  " & New String("-"c, 70), Row("J1", 101.2), Row("J3", 99.75), Row("J2", 100.5))}}
        Using Run As New HostRun(Files, "Var INSUNITS=2", "command EpaSwmSur", "click InpSel", "set FileName net.inp", "click Open", "click RepSel", "set FileName net.rpt", "click Open",
                                 "set SecLst Node Depth Summary", "click CalElv", "click Accept")
            Assert.Empty(Run.Errors)
            Dim Dwg As String = Run.Drawing()
            ' The TIN points follow the node order of the input file (J1, J2, J3). Each elevation
            ' is matched to its node by name from the report, whatever order the report uses.
            Assert.Matches("(?m)^TinSurface .*Name=net .*Pts=\[100,200,101.2;150,200,100.5;150,260,99.75\]", Dwg)
            Assert.Equal(3, Regex.Matches(Dwg, "(?m)^CogoPoint .*Elevation=(101.2|100.5|99.75)").Count)
        End Using
    End Sub
End Class
