''' <summary>ParLegWriter (command ParLegWrt): a parcel's legal description, closure and RW5 traverse; settings files.</summary>
Public Class LegalTests
    ' Lot1: lines east 100 and north 50, a quarter arc (radius 50, turning left) to the north-west, lines west 50 and south 100.
    Private Const Drawing As String =
        "Site 30 Name=Lots" & vbLf &
        "Parcel 31 Name=Lot1 SiteId=30 Verts=[1000,1000;1100,1000;1100,1050,0.414213562373095;1050,1100;1000,1100]"

    <Fact>
    Public Sub ParcelDescriptionHasBearingsCurveDataClosureAndTraverse()
        ' The settings file is section markers, each followed by a value line; the Footer
        ' template's [CloDis] and [CloRat] tokens become the misclosure and precision figures
        ' checked below.
        Dim Settings As New Dictionary(Of String, String) From {{"legal.txt", "*RawOpt*" & vbCrLf & "2" & vbCrLf & "*Footer*" & vbCrLf & "Misclosure [CloDis], precision [CloRat]." & vbCrLf}}
        Using Run As New HostRun(Settings, Drawing, "command ParLegWrt", "click ActMod", "click SetImp", "set FileName legal.txt", "click Open", "click ActMod",
                                 "set ParLst Lot1", "click RtfFil", "set FileName desc.txt", "click Save", "click CloBtn")
            Assert.Empty(Run.Errors)
            Dim Text As String = File.ReadAllText(Run.FilePath("desc.txt"))
            ' The third vertex's bulge 0.414213562373095 is tan(22.5°), a 90° arc, positive so it
            ' turns left; its chord is 50√2 = 70.71 and its length 25π = 78.54, and the area is
            ' 100 × 100 less the 50 × 50 corner plus a quarter circle of 1963.50, giving 9463.50,
            ' which over 43560 is 0.217 acres.
            Assert.Contains("Beginning at a point having coordinates of N:1000.00, E:1000.00; " &
                "thence with a bearing of N 90°00'00"" E a distance of 100.00 feet to a point; " &
                "thence with a bearing of N 00°00'00"" E a distance of 50.00 feet to a point; " &
                "thence in a northwesterly direction with a tangent curve turning to the left with a radius of 50.00 feet, having a chord bearing of N 45°00'00"" W " &
                "and a chord distance of 70.71, having a central angle of 90°00'00"" and an arc length of 78.54 to a point; " &
                "thence with a bearing of N 90°00'00"" W a distance of 50.00 feet to a point; " &
                "thence with a bearing of S 00°00'00"" E a distance of 100.00 feet to the point of beginning. " &
                "containing 9463.50 square feet or 0.217 acres.", Text)
            ' The chord call rounded to 70.71 leaves 0.000678 of the 370.71 run open.
            Assert.Contains("Misclosure 0.000678, precision 1/546", Text)
            ' The traverse gives the start point, then one line per call, each occupying the
            ' previous point and sighting the next; the arc appears only as its chord, N 45 W at
            ' 70.71.
            Assert.Equal({"SP,PN1,N 1000.0000,E 1000.0000,EL0,--POB", "TR,OP1,FP2,BRN90.0000E,VA0,HD100.00,--Line Call",
                          "TR,OP2,FP3,BRN00.0000E,VA0,HD50.00,--Line Call", "TR,OP3,FP4,BRN45.0000W,VA0,HD70.71,--Chord Call",
                          "TR,OP4,FP5,BRN90.0000W,VA0,HD50.00,--Line Call", "TR,OP5,FP6,BRS00.0000E,VA0,HD100.00,--Line Call"},
                         File.ReadAllLines(Run.FilePath("test.RW5")))
        End Using
    End Sub

    ''' <summary>The closing call fills the point of beginning's coordinates, and its description when no closing words are set.</summary>
    <Fact>
    Public Sub ClosingCallFillsThePointTokensOfThePointOfBeginning()
        ' Settings file -> the closing call it gives.
        Dim Cases As New Dictionary(Of String, String) From {
            {"*LinSeg*" & vbCrLf & "thence [Bearing] to N:[PntNorth];", "thence S 00°00'00"" E to N:1000.00 to the point of beginning. "},
            {"*LinSeg*" & vbCrLf & "thence [Bearing] to a [PntDesc] at N:[PntNorth];" & vbCrLf & "*EndStr*" & vbCrLf, "thence S 00°00'00"" E to a point at N:1000.00; "}}
        ' Each case runs in a fresh HostRun folder, so the settings of one case cannot carry into
        ' the next.
        For Each Setting As KeyValuePair(Of String, String) In Cases
            Using Run As New HostRun(New Dictionary(Of String, String) From {{"legal.txt", Setting.Key & vbCrLf}}, Drawing, "command ParLegWrt", "click ActMod", "click SetImp",
                                     "set FileName legal.txt", "click Open", "click ActMod", "set ParLst Lot1", "click RtfFil", "set FileName desc.txt", "click Save", "click CloBtn")
                Assert.Empty(Run.Errors)
                ' In the first case, with no EndStr section, the closing call gets "to the point
                ' of beginning. " in place of the template's semicolon; in the second, an empty
                ' EndStr line keeps the semicolon and [PntDesc] becomes "point"; both fill
                ' N:1000.00 from the point of beginning.
                Assert.Contains(Setting.Value, File.ReadAllText(Run.FilePath("desc.txt")))
            End Using
        Next
    End Sub

    ''' <summary>Picked lines and arc: the picked direction sets the way round, along a curve and at a right-angle corner.</summary>
    <Fact>
    Public Sub PickedDirectionSetsTheWayRound()
        ' This is the same outline as Lot1, built from four lines and an arc about 1050,1050 from
        ' 1100,1050 to 1050,1100.
        Dim Lines As String = String.Join(vbLf, "Line 40 StartPoint=1000,1000 EndPoint=1100,1000", "Line 41 StartPoint=1100,1000 EndPoint=1100,1050",
            "Arc 42 Center=1050,1050 Radius=50 StartAngle=0 EndAngle=1.5707963267949", "Line 43 StartPoint=1050,1100 EndPoint=1000,1100", "Line 44 StartPoint=1000,1100 EndPoint=1000,1000")
        ' Each pick gives the entities, a start point and a point showing the direction, then ESC;
        ' 1085.3553,1085.3553 is 1050 + 50 cos 45° on each axis, the middle of the arc, and "show
        ' RtfBox" writes the box's text to the output.
        Using Run As New HostRun(Lines, "command ParLegWrt", "click SelGeo", "> 42 40 41 43 44", "> 1100,1050", "> 1085.3553,1085.3553", "> ESC", "show RtfBox",
                                 "click SelGeo", "> 40 41 42 43 44", "> 1000,1000", "> 1000,1050", "> ESC", "show RtfBox", "click CloBtn")
            Assert.Empty(Run.Errors)
            ' Element 0 holds the output before the first show, so elements 1 and 2 are the two
            ' descriptions in order.
            Dim Shown As String() = Run.Output.Split({"RtfBox: "}, StringSplitOptions.None)
            ' Pointed at the middle of the arc: the arc is the first call.
            Assert.Contains("E:1100.00; thence in a northwesterly direction with a tangent curve", Shown(1))
            ' Pointed north from the south-west corner: the lot is run clockwise, so its south line runs west.
            Assert.Contains("N 90°00'00"" W a distance of 100.00 feet", Shown(2))
        End Using
    End Sub

    <Fact>
    Public Sub SettingsExportedAndImportedComeBackTheSame()
        Dim Mine As New Dictionary(Of String, String) From {{"mine.txt", "*LinSeg*" & vbCrLf & "thence [Bearing], [Distance];" & vbCrLf & "*PrcDis*" & vbCrLf & "3" & vbCrLf}}
        ' Exports the defaults to first.txt, imports mine.txt and exports second.txt, then imports
        ' first.txt again and exports third.txt.
        Using Run As New HostRun(Mine, Drawing, "command ParLegWrt", "click ActMod", "click SetExp", "set FileName first.txt", "click Save",
                                 "click SetImp", "set FileName mine.txt", "click Open", "click SetExp", "set FileName second.txt", "click Save",
                                 "click SetImp", "set FileName first.txt", "click Open", "click SetExp", "set FileName third.txt", "click Save", "click CloBtn")
            Assert.Empty(Run.Errors)
            Dim First As String() = File.ReadAllLines(Run.FilePath("first.txt"))
            Dim Second As String() = File.ReadAllLines(Run.FilePath("second.txt"))
            ' Importing what was exported restores the same settings, line for line.
            Assert.Equal(First, File.ReadAllLines(Run.FilePath("third.txt")))
            Assert.Equal("thence [Bearing], [Distance];", Second(Array.IndexOf(Second, "*LinSeg*") + 1))
            ' Second carries mine.txt's values for the two sections that mine.txt sets.
            Assert.Equal("3", Second(Array.IndexOf(Second, "*PrcDis*") + 1))
            ' Exporting after an import that sets only two sections still writes every section, so
            ' both exports have the same line count.
            Assert.Equal(First.Length, Second.Length)
        End Using
    End Sub

    <Fact>
    Public Sub KeywordIsInsertedAtTheCaretOfTheTemplate()
        ' KeyWds picks an entry whose token is followed by spaces and a description; KeyIns
        ' inserts only the token.
        Using Run As New HostRun(Drawing, "command ParLegWrt", "click ActMod", "set TplTyp LinSeg", "set SetRtb thence [Bearing] for [Distance] feet;",
                                 "set KeyWds [CallNum]      Sequential Call Number", "click KeyIns", "click SetExp", "set FileName out.txt", "click Save", "click CloBtn")
            Assert.Empty(Run.Errors)
            Dim Saved As String() = File.ReadAllLines(Run.FilePath("out.txt"))
            ' The token lands before "thence", so the caret sat at the start of the text that the
            ' script set.
            Assert.Equal("[CallNum]thence [Bearing] for [Distance] feet;", Saved(Array.IndexOf(Saved, "*LinSeg*") + 1))
        End Using
    End Sub
End Class
