Imports System.Text.RegularExpressions
Imports System.Windows.Forms

''' <summary>PrjDwgSys: the drawing's coordinate system set from the dialog, by code and by EPSG number.</summary>
Public Class ProjectTests
    Private Const Drawing As String = "Var INSUNITS=6"

    <Fact>
    Public Sub DrawingSystemSetByCodeDrawsItsExtents()
        Using Run As New HostRun(Drawing, "command PrjDwgSys", "set SysNam UTM84-18N", "set DrwExt True", "set GeoMrk True", "set SetUni True", "click Accept")
            Assert.Empty(Run.Errors)
            Dim Text As String = Run.Drawing()
            Assert.Matches("GeoLocationData \w+ .*Code=UTM84-18N", Text)
            Assert.Matches("Polyline \w+ .*Closed=True", Text)
            Assert.Contains("INSUNITS=6", Text)
            Assert.Contains("GEOMARKERVISIBILITY=1", Text)
        End Using
    End Sub

    <Fact>
    Public Sub EpsgNumberIsTakenAsItsSystemAndSurveyFeetLeaveTheDrawingUnitless()
        Using Run As New HostRun(Drawing, "command PrjDwgSys", "set SysNam 2230", "set DrwExt False", "set SetUni True", "click Accept")
            Assert.Empty(Run.Errors)
            Dim Text As String = Run.Drawing()
            Assert.Matches("GeoLocationData \w+ .*Code=CA83-6F", Text)
            Assert.DoesNotContain("Polyline", Text)
            Assert.Contains("INSUNITS=0", Text)
        End Using
    End Sub

    ''' <summary>PrjAltGrd: a lat/long grid over a UTM drawing, saved as a block and opened again from its XData.</summary>
    <Fact>
    Public Sub AlternateGridIsDrawnWithLatLongLabelsAndOpensAgain()
        Dim Saved As String
        Using Run As New HostRun(Drawing, "command PrjDwgSys", "set SysNam UTM84-18N", "click Accept", "command PrjAltGrd", "set SysNam LL84",
                                 "set IntVal 30", "click CrdPik", "> 500000,4500000", "> 501000,4501000", "click TbrSav")
            Saved = Run.Drawing()
        End Using
        ' Labels are in the other system (30" steps), the lines in drawing (UTM) coordinates; 75°W is UTM 18's meridian.
        Assert.Contains("Contents=""40°39'30\"" N""", Saved)
        Assert.Contains("Contents=""74°59'30\"" W""", Saved)
        ' The north edge is a whole number of steps: one line there, labelled left and right.
        Assert.Equal(2, Regex.Matches(Saved, "Contents=""40°40'00").Count)
        Assert.Matches("Polyline \w+ .*Verts=\[500000,449990\d\.\d+;500000,450082\d", Saved)
        Assert.Matches("BlockReference \w+ .*Layer=ALTPROJGRIDS .*XData=\[1001:DSCS_ALTGRID;1000:1.0;1000:LL84;1000:40.65000000;1000:-75.00000000", Saved)
        Dim Ref As String = Regex.Match(Saved, "BlockReference (\w+)").Groups(1).Value
        Dim Block As String = Regex.Match(Saved, "BlockTableRecord (\w+) Owner=1 Ids=\[\w+;").Groups(1).Value
        Using Run As New HostRun(Saved, "command PrjAltGrd", "click TbrOpn", "> " & Ref, "click TbrSav")
            ' The dialog has no close button (Esc closes it): the runner cancels it.
            Assert.Equal({"dialog 'Alternate Grid Parameters' left open by the script: cancelled"}, Run.Errors)
            Dim Text As String = Run.Drawing()
            ' Opened from the XData, the grid is drawn again into the same block with the same window and interval
            ' (the old entities stay in the text as erased ones).
            Assert.Single(Regex.Matches(Text, "BlockReference "))
            Assert.Equal(Regex.Matches(Saved, "Owner=" & Block & " ").Count * 2, Regex.Matches(Text, "Owner=" & Block & " ").Count)
            Assert.Equal(Regex.Matches(Saved, "Contents=""40°39'30").Count * 2, Regex.Matches(Text, "Contents=""40°39'30").Count)
        End Using
        ' New after Open: the save makes a second grid and leaves the opened one as it was.
        Using Run As New HostRun(Saved, "command PrjAltGrd", "click TbrOpn", "> " & Ref, "click TbrNew", "set SysNam LL84", "set IntVal 30",
                                 "click CrdPik", "> 500000,4500000", "> 500500,4500500", "click TbrSav")
            Dim Text As String = Run.Drawing()
            Assert.Equal(2, Regex.Matches(Text, "BlockReference ").Count)
            Assert.Equal(Regex.Matches(Saved, "Owner=" & Block & " ").Count, Regex.Matches(Text, "Owner=" & Block & " ").Count)
        End Using
    End Sub

    ''' <summary>PrjCurTrk: the palette shows the cursor in the drawing's system and in two others.</summary>
    <Fact>
    Public Sub CursorTrackShowsThePointInThreeSystems()
        Using Run As New HostRun(Drawing, "command PrjDwgSys", "set SysNam CA83-6F", "click Accept", "command PrjCurTrk",
                                 "set CrdGrd[1,0] LL84", "set CrdGrd[2,0] UTM84-11N", "cursor 6300000,1850000")
            Assert.Empty(Run.Errors)
            Dim Grid As DataGridView = Application.OpenForms.OfType(Of Form).Select(Function(F) F.Controls.Find("CrdGrd", True).FirstOrDefault).OfType(Of DataGridView).Last
            Dim Cell = Function(Row As Integer, Col As Integer) CDbl(Grid(Col, Row).Value)
            Assert.Equal("CA83-6F", Grid(0, 0).Value)
            Assert.Equal({1850000.0, 6300000.0}, {Cell(0, 1), Cell(0, 2)})
            ' Near San Diego: about 32.7°N 117.1°W, and a little west of UTM zone 11's meridian (117°W).
            Assert.InRange(Cell(1, 1), 32.6, 32.9) : Assert.InRange(Cell(1, 2), -117.3, -117.0)
            Assert.InRange(Cell(2, 1), 3610000, 3640000) : Assert.InRange(Cell(2, 2), 480000, 500000)
        End Using
    End Sub

    ''' <summary>PrjCurTrk: a drawing opened after the palette is tracked too, and the system set there is read.</summary>
    <Fact>
    Public Sub CursorTrackFollowsADrawingOpenedLater()
        Using Run As New HostRun(New Dictionary(Of String, String) From {{"b.dwg", Drawing}}, Drawing, "command PrjCurTrk", "open b.dwg",
                                 "command PrjDwgSys", "set SysNam CA83-6F", "click Accept", "cursor 6300000,1850000")
            Assert.Empty(Run.Errors)
            Dim Grid As DataGridView = Application.OpenForms.OfType(Of Form).Select(Function(F) F.Controls.Find("CrdGrd", True).FirstOrDefault).OfType(Of DataGridView).Last
            Assert.Equal("CA83-6F", Grid(0, 0).Value)
            Assert.Equal({1850000.0, 6300000.0}, {CDbl(Grid(1, 0).Value), CDbl(Grid(2, 0).Value)})
        End Using
    End Sub

    ''' <summary>PrjCurTrk display: seconds that show as 60 at the asked decimals carry into minutes and degrees.</summary>
    <Fact>
    Public Sub DmsSecondsShownAsSixtyCarry()
        Assert.Equal("34°00'00.000000""", TorneTix.SupGenFormat.FmtDmsAng(33.9999999999, 6))
    End Sub

    ''' <summary>FormatSig with no decimals keeps the zeros of a whole number.</summary>
    <Fact>
    Public Sub FormatSigWithNoDecimalsKeepsWholeZeros()
        Assert.Equal("1200", TorneTix.SupGenFormat.FormatSig(1200, 0))
    End Sub

    ''' <summary>The pick list with descriptions (the system pick of PrjDwgSys and others): each item shows its own description, after an empty or a repeated one too.</summary>
    <Fact>
    Public Sub PickListShowsTheDescriptionOfEachItem()
        Dim Shown As New List(Of String)
        Using Run As New HostRun(Drawing), Tmr As New Timer With {.Interval = 30}
            AddHandler Tmr.Tick, Sub()
                                     Dim Frm As Form = Application.OpenForms.OfType(Of TorneTix.GenSelectCls).FirstOrDefault
                                     If Frm Is Nothing OrElse CType(Frm.Controls.Find("LstBar", True)(0), ToolStrip).Items("SelAll").Enabled Then Return
                                     Tmr.Stop()
                                     Dim Lst As ListBox = Frm.Controls.Find("LstBox", True)(0)
                                     For Ind = 0 To 2 : Lst.SelectedIndex = Ind : Shown.Add(Frm.Controls.Find("DesTxt", True)(0).Text) : Next
                                     Frm.Close()
                                 End Sub
            Tmr.Start()
            TorneTix.GenSelectMod.SelectItem("Pick", New Dictionary(Of String, String) From {{"A", ""}, {"B", "Road"}, {"C", "Road"}}, False)
        End Using
        Assert.Equal({"", "Road", "Road"}, Shown)
    End Sub

    ''' <summary>PrjDwgSys error path: an unknown system is refused with a message and the dialog stays open for another entry.</summary>
    <Fact>
    Public Sub UnknownSystemIsRefusedAndTheDialogStaysOpen()
        Using Run As New HostRun(Drawing, "command PrjDwgSys", "set SysNam XX99", "click Accept", "click OK", "set SysNam 32611", "click Accept")
            Assert.Empty(Run.Errors)
            Assert.Contains("Unable to save system", Run.Output)
            Assert.Matches("GeoLocationData \w+ .*Code=UTM84-11N", Run.Drawing())
        End Using
    End Sub
End Class
