Imports System.Text.RegularExpressions

''' <summary>The ObjDataCmds commands on a polyline (XD, OD and PS data), a block insert (OD data) and a bare polyline.</summary>
Public Class ObjDataTests
    ''' <summary>
    ''' The fixture gives each test the same data. Polyline 1A carries XData under DSMW_XDATA, one
    ''' Parcels OD record (30) and one Soil property set (40). Block reference 1B carries only OD
    ''' record 31. Polyline 1C carries no data at all, so it serves as a copy target and as the one
    ''' object without data. Block 50 holds a single line from 0,0,0 to 1,1,0.
    ''' </summary>
    Private Const Drawing As String =
        "RegApp 10 Name=DSMW_XDATA" & vbLf &
        "ODTable 20 Name=Parcels Fields=[Owner=Character;Elev=Real]" & vbLf &
        "PropertySetDefinition 21 Name=Soil Props=[Kind=Text]" & vbLf &
        "Block 50 Name=Tree" & vbLf &
        "Line 51 Owner=50 StartPoint=0,0,0 EndPoint=1,1,0" & vbLf &
        "Polyline 1A Verts=[0,0;10,0;10,10] XData=[1001:DSMW_XDATA;1000:""Zone¦North"";1000:""Height¦3.5""]" & vbLf &
        "ODRecord 30 Table=Parcels Entity=1A Values=[Owner=Smith;Elev=12.5]" & vbLf &
        "PropertySet 40 Entity=1A SetName=Soil Values=[Kind=Gravel]" & vbLf &
        "BlockReference 1B BlockTableRecord=50 Position=100,100,0" & vbLf &
        "ODRecord 31 Table=Parcels Entity=1B Values=[Owner=Jones;Elev=7]" & vbLf &
        "Polyline 1C Verts=[0,20;10,20]"

    ''' <summary>
    ''' Counts the lines of a drawing dump that start with the pattern. Multiline makes ^ match at
    ''' every line start, so a pattern cannot match in the middle of a line. Patterns that skip
    ''' properties use .* themselves.
    ''' </summary>
    Private Shared Function Count(ByVal Text As String, ByVal Pattern As String) As Integer
        Return Regex.Matches(Text, "^" & Pattern, RegexOptions.Multiline).Count
    End Function

    <Fact>
    Public Sub BreakAndExplodeHandTheDataOnToThePieces()
        Using Run As New HostRun(Drawing & vbLf & "Line 1D StartPoint=0,30,0 EndPoint=10,30,0 XData=[1001:DSMW_XDATA;1000:""Zone¦South""]",
                                 "command ObjDatBrk", "> 1A", "> 5,0", "> 10,5", "command ObjDatBrk", "> 1D", "> 4,30", "> 6,30")
            Dim Dwg As String = Run.Drawing()
            ' The source is erased, not edited, so every piece checked below is a new object.
            Assert.Contains("Polyline 1A Owner=58 IsErased=True", Dwg)
            ' Each piece must carry the source's XData. The dump writes the string groups without
            ' the quotes the fixture uses.
            Assert.Equal(3, Count(Dwg, "Polyline \w+ .*Verts=\[(0,0;5,0|5,0;10,0;10,5|10,5;10,10)\] XData=\[1001:DSMW_XDATA;1000:Zone¦North;1000:Height¦3.5\]"))
            Assert.Equal(3, Count(Dwg, "Line \w+ Owner=58 EndPoint=(4|6|10),30,0 StartPoint=(0|4|6),30,0 XData=\[1001:DSMW_XDATA;1000:Zone¦South\]"))
            Assert.Equal(3, Count(Dwg, "ODRecord \w+ Owner=0 Entity=(?!1A)\w+ Table=Parcels Values=\[Owner=Smith;Elev=12.5\]"))
            Assert.Equal(3, Count(Dwg, "PropertySet \w+ Owner=0 Entity=(?!1A)\w+ SetName=Soil Values=\[Kind=Gravel\]"))
        End Using
        ' Block 50's line runs to 1,1. Inserted at 100,100, the exploded piece therefore ends at
        ' 101,101, and its handle is read from the dump.
        Using Run As New HostRun(Drawing, "command ObjDatExp", "> 1B")
            Dim Dwg As String = Run.Drawing()
            Assert.Contains("BlockReference 1B Owner=58 BlockTableRecord=50 IsErased=True", Dwg)
            Dim Piece As String = Regex.Match(Dwg, "^Line (\w+) Owner=58 EndPoint=101,101,0", RegexOptions.Multiline).Groups(1).Value
            ' The piece must carry the OD record of the exploded reference 1B.
            Assert.Contains("Entity=" & Piece & " Table=Parcels Values=[Owner=Jones;Elev=7]", Dwg)
        End Using
    End Sub

    <Fact>
    Public Sub CopyGivesTheTargetsAllDataOfTheSource()
        Using Run As New HostRun(Drawing, "command ObjDatCpy", "> 1A", "> 1C")
            Dim Dwg As String = Run.Drawing()
            ' The target keeps its own vertices and gains the source's XData.
            Assert.Contains("Polyline 1C Owner=58 Verts=[0,20;10,20] XData=[1001:DSMW_XDATA;1000:Zone¦North;1000:Height¦3.5]", Dwg)
            ' Exactly one OD record and exactly one property set may point at 1C.
            Assert.Equal(1, Count(Dwg, "ODRecord \w+ Owner=0 Entity=1C Table=Parcels Values=\[Owner=Smith;Elev=12.5\]"))
            Assert.Equal(1, Count(Dwg, "PropertySet \w+ Owner=0 Entity=1C SetName=Soil Values=\[Kind=Gravel\]"))
        End Using
        ' Two records of one table on the source: the target gets one, with the later record's values.
        Using Run As New HostRun(Drawing & vbLf & "ODRecord 32 Table=Parcels Entity=1A Values=[Owner=Smith;Elev=14]", "command ObjDatCpy", "> 1A", "> 1C")
            Dim Dwg As String = Run.Drawing()
            ' The Elev of 14 comes from the added record 32, not the 12.5 of record 30.
            Assert.Equal(1, Count(Dwg, "ODRecord \w+ Owner=0 Entity=1C Table=Parcels Values=\[Owner=Smith;Elev=14\]"))
            Assert.Equal(1, Count(Dwg, "PropertySet \w+ Owner=0 Entity=1C SetName=Soil Values=\[Kind=Gravel\]"))
        End Using
    End Sub

    <Fact>
    Public Sub DeleteRemovesEveryKindOfData()
        ' Both handles are given in one selection.
        Using Run As New HostRun(Drawing, "command ObjDatDel", "> 1A 1B")
            Dim Dwg As String = Run.Drawing()
            ' The count in the message is the number of selected objects, not the number of
            ' records removed.
            Assert.Contains("Object data removed from 2 objects.", Run.Output)
            ' The line must end right after the vertices, which shows the XData is gone. CR LF is
            ' turned into LF first so the vbLf test holds whatever line ending the dump uses.
            Assert.Contains("Polyline 1A Owner=58 Verts=[0,0;10,0;10,10]" & vbLf, Dwg.Replace(vbCrLf, vbLf))
            ' Three records are erased: OD records 30 and 31 and property set 40.
            Assert.Equal(3, Count(Dwg, "(ODRecord|PropertySet) \w+ .*IsErased=True"))
        End Using
    End Sub

    <Fact>
    Public Sub ElevateTakesTheChosenFieldOfTheFirstTable()
        Using Run As New HostRun(Drawing, "command ObjDatElv", "> 1A 1B 1C", "> 1")
            ' The fields are offered as a numbered list, and answer 1 picks Height.
            Assert.Contains("1. Height", Run.Output)
            ' 1A's Height value of 3.5 becomes its Elevation.
            Assert.Contains("Polyline 1A Owner=58 Elevation=3.5 ", Run.Drawing())
            ' Only one of the three selected objects is reported as elevated.
            Assert.Contains("Total of (1) Objects Elevated.", Run.Output)
        End Using
        ' Escape at the field choice ends the command with nothing changed.
        Using Run As New HostRun(Drawing, "command ObjDatElv", "> 1A", "> ESC")
            Assert.Empty(Run.Errors)
            ' In the dump the properties after Owner come in alphabetical order. With no Elevation
            ' written, Verts follows Owner directly, which shows 1A is unchanged.
            Assert.Contains("Polyline 1A Owner=58 Verts=", Run.Drawing())
        End Using
    End Sub

    <Fact>
    Public Sub FindValueMatchesFieldPatternAndValueInAnyCase()
        ' The wildcard Own* matches the field Owner. The lower-case value part is matched against
        ' the owner value on 1A regardless of case.
        Using Run As New HostRun(Drawing, "command ObjDatFnd", "> 1A 1B 1C", "> Own*", "> smi")
            Assert.Empty(Run.Errors)
            Assert.Contains("Total of (1) Figures Selected", Run.Output)
        End Using
    End Sub

    <Fact>
    Public Sub HighlightAbsentMarksOnlyObjectsWithoutData()
        ' 1C is the only selected object with no XData, no OD record and no property set, so it is
        ' the only one highlighted.
        Using Run As New HostRun(Drawing, "command ObjDatHil", "> Absent", "> 1A 1B 1C")
            Dim Dwg As String = Run.Drawing()
            Assert.Contains("Polyline 1A Owner=58 Highlighted=False", Dwg)
            Assert.Contains("BlockReference 1B Owner=58 BlockTableRecord=50 Highlighted=False", Dwg)
            Assert.Contains("Polyline 1C Owner=58 Highlighted=True", Dwg)
        End Using
    End Sub
    <Fact>
    Public Sub LabelWritesTheTemplateWithEachObjectsDataAndReplacesOldLabels()
        ' MText 1D is a label that already exists for 1A. It is tagged by DSGM_OBJDATLAB XData
        ' whose 1005 group holds the handle 1A. The template's [Owner] is replaced by each
        ' object's Owner value.
        Using Run As New HostRun(Drawing & vbLf & "MText 1D Contents=Old XData=[1001:DSGM_OBJDATLAB;1005:1A]",
                                 "command ObjDatLab", "set TblNam OD¦Parcels", "set DatTpl Owner: [Owner]", "click Accept", "> 1A 1B")
            Dim Dwg As String = Run.Drawing()
            ' The old label for 1A is erased, not reused.
            Assert.Equal(1, Count(Dwg, "MText 1D .*IsErased=True"))
            Assert.Equal(1, Count(Dwg, "MText \w+ .*Contents=""Owner: Smith"" .*XData=\[1001:DSGM_OBJDATLAB;1005:1A\]"))
            ' The label for the block reference is placed at its insert position, 100,100,0.
            Assert.Equal(1, Count(Dwg, "MText \w+ .*Contents=""Owner: Jones"" .*Location=100,100,0 XData=\[1001:DSGM_OBJDATLAB;1005:1B\]"))
        End Using
    End Sub
    <Fact>
    Public Sub PropertyExchangeCopiesBetweenFieldsAndPropertiesAsTheRadioSays()
        ' The shared opening steps pick the OD table Parcels and select 1A. Each run then adds a
        ' direction radio and one grid row that pairs a field with a property.
        Dim Pairing As String() = {"command ObjDatPrp", "set TblNam OD¦Parcels", "click SelObj", "> 1A"}
        ' With ObjPrp, the field value flows into the property, so Elev 12.5 becomes 1A's
        ' Elevation.
        Using Run As New HostRun(Drawing, Pairing.Concat({"set ObjPrp True", "set WrkGrd[0,_EntData] Elev", "set WrkGrd[0,_Property] Elevation", "click Accept"}).ToArray)
            Assert.Contains("Polyline 1A Owner=58 Elevation=12.5 ", Run.Drawing())
        End Using
        ' With PrpObj, the property flows into the field. 1A runs 0,0 to 10,0 to 10,10, so its
        ' Length2D is 10 + 10 = 20, written as Elev=20.
        Using Run As New HostRun(Drawing, Pairing.Concat({"set PrpObj True", "set WrkGrd[0,_EntData] Elev", "set WrkGrd[0,_Property] Length2D", "click Accept"}).ToArray)
            Assert.Contains("Entity=1A Table=Parcels Values=[Owner=Smith;Elev=20]", Run.Drawing())
        End Using
    End Sub
    <Fact>
    Public Sub GridEditSavesTypedAndBatchEditedCells()
        ' Grid rows follow the selection order, so row 0 is 1A and row 1 is 1B. CmdBeg runs the
        ' batch action chosen in ActLst.
        Using Run As New HostRun(Drawing, "command ObjDatGrd", "set TblNam OD¦Parcels", "click SelObj", "> 1A 1B", "set WrkGrd[0,Owner] Brown",
                                 "set WrkGrd[1,Owner] jones", "set ActLst Upper Case", "click CmdBeg", "click Accept")
            Dim Dwg As String = Run.Drawing()
            ' Row 0 keeps its typed value as typed, while row 1's typed lower-case value comes out
            ' in upper case.
            Assert.Contains("Entity=1A Table=Parcels Values=[Owner=Brown;Elev=12.5]", Dwg)
            Assert.Contains("Entity=1B Table=Parcels Values=[Owner=JONES;Elev=7]", Dwg)
        End Using
        ' A property set table of objects that carry another set too.
        Using Run As New HostRun(Drawing & vbLf & "PropertySetDefinition 22 Name=Pipe Props=[Size=Real]" & vbLf & "PropertySet 41 Entity=1A SetName=Pipe Values=[Size=300]",
                                 "command ObjDatGrd", "set TblNam PS¦Soil", "click SelObj", "> 1A", "set WrkGrd[0,Kind] Sand", "click Accept")
            Assert.Contains("Entity=1A SetName=Soil Values=[Kind=Sand]", Run.Drawing())
        End Using
    End Sub
    <Fact>
    Public Sub ContainedLayeredTextFillsTheBoundarysFieldOfThatLayer()
        ' Boundary 1E is the square from 0,0 to 50,50. Text 1F at 10,10 lies inside it on layer
        ' Owner. The MText at 90,10, also on layer Owner, lies outside.
        Dim Bounded As String = "ODTable 20 Name=Parcels Fields=[Owner=Character;Elev=Real]" & vbLf &
            "Layer 5 Name=Owner" & vbLf & "Polyline 1E Closed=True Verts=[0,0;50,0;50,50;0,50]" & vbLf &
            "ODRecord 30 Table=Parcels Entity=1E Values=[Owner=Smith;Elev=1]" & vbLf &
            "Text 1F Layer=Owner Position=10,10,0 TextString=Green" & vbLf & "MText 21 Layer=Owner Location=90,10,0 Contents=Outside"
        ' With OptLay, a contained text on the layer named like a field fills that field. The
        ' outside MText is ignored.
        Using Run As New HostRun(Bounded, "command ObjDatCon", "set OptLay True", "click ObjSel", "> 1E", "click Accept")
            Assert.Contains("Entity=1E Table=Parcels Values=[Owner=Green;Elev=1]", Run.Drawing())
        End Using
        ' Help leaves the dialog open.
        Using Run As New HostRun(Bounded, "command ObjDatCon", "set OptLay True", "click Help", "click ObjSel", "> 1E", "click Accept")
            Assert.Contains("Entity=1E Table=Parcels Values=[Owner=Green;Elev=1]", Run.Drawing())
        End Using
        ' Stacked text: the checked fields take the texts from the top, a text left over is passed over;
        ' moving a field down with none selected does nothing.
        Using Run As New HostRun(Bounded & vbLf & "Text 22 Position=10,30,0 TextString=Brown" & vbLf & "Text 23 Position=10,20,0 TextString=2",
                                 "command ObjDatCon", "set OptSta True", "click MovDnn", "click ObjSel", "> 1E", "click Accept")
            Assert.Empty(Run.Errors)
            Assert.Contains("Entity=1E Table=Parcels Values=[Owner=Brown;Elev=2]", Run.Drawing())
        End Using
    End Sub
    <Fact>
    Public Sub ContainedSlopeLabelsGiveTheirLengthWeightedAverage()
        ' The TIN rises 10 over 100 in x and is level in y. Label 70 runs 10 units along x, so its
        ' slope is 10%. Label 71 runs 30 units along y, so its slope is 0%.
        Dim Bounded As String = "ODTable 20 Name=Parcels Fields=[Owner=Character;Elev=Real]" & vbLf &
            "Polyline 1E Closed=True Verts=[0,0;50,0;50,50;0,50]" & vbLf & "ODRecord 30 Table=Parcels Entity=1E Values=[Owner=Smith;Elev=1]" & vbLf &
            "TinSurface 60 Name=EG Pts=[0,0,0;100,0,10;100,100,10;0,100,0]" & vbLf &
            "SurfaceSlopeLabel 70 FeatureId=60 SlopeLabelType=TwoPoint Location=10,10 Location2=20,10" & vbLf &
            "SurfaceSlopeLabel 71 FeatureId=60 SlopeLabelType=TwoPoint Location=10,10 Location2=10,40"
        Using Run As New HostRun(Bounded, "command ObjDatCon", "set OptSlp True", "set FldLst Elev", "click ObjSel", "> 1E", "click Accept")
            ' The length-weighted average is (10·10 + 0·30) / 40 = 2.5.
            Assert.Contains("Entity=1E Table=Parcels Values=[Owner=Smith;Elev=2.5]", Run.Drawing())
        End Using
    End Sub
End Class
