Imports System.IO
Imports System.Text
Imports Autodesk.AutoCAD.Geometry

' The traverse form's file loading, coordinate calculation and closure reset.
Partial Public Class PntAddTraverse

    Private ReadOnly ObjKey As String = "PntAddTrv"
    Private ReadOnly FrmCap As String = "Traverse Editor"
    Private CurFil As String = ""
    Private TrvPts As New List(Of SurveyPoint)

    ''' <summary>
    ''' Loads a .drd file as TbrSav writes it: a title line, the row count, then one row a line with the
    ''' cells "¦"-joined in grid column order. The other raw formats of the open dialog are named only
    ''' (their layout is not known here), so they are reported and not read.
    ''' </summary>
    Private Sub FileLoad(ByVal FilNam As String)
        Dim RawLin As String() = File.ReadAllLines(FilNam, Encoding.Default)
        If Path.GetExtension(FilNam).ToUpper <> ".DRD" OrElse RawLin.Length < 2 OrElse Not RawLin(0).StartsWith("AlreMex RawData") Then
            MsgBox("Raw Data Format Not Supported [" & Path.GetFileName(FilNam) & "]", vbExclamation, FrmCap)
            Return
        End If
        WrkGrd.Enabled = False
        WrkGrd.Rows.Clear()
        For Each DatLin As String In RawLin.Skip(2).Take(CInt(Val(RawLin(1))))
            Dim CelVal As String() = DatLin.Split("¦"c)
            Dim Row As Integer = WrkGrd.Rows.Add()
            For Col As Integer = 0 To Math.Min(CelVal.Length, WrkGrd.Columns.Count) - 1
                WrkGrd.Item(Col, Row).Value = If(Col = RecTog.Index, CObj(CelVal(Col) <> "False"), CelVal(Col))
            Next
        Next
        Call MenuReact(Nothing, Nothing)
        Call ShoCom_Click(Nothing, Nothing)
        CoordCalc(0)
        WrkGrd.Enabled = True
    End Sub

    ''' <summary>
    ''' Computes the raw coordinates of the rows from BegRow on. A row without a slope distance is a known
    ''' point (its coordinates as entered). A shot stands on the point of the last earlier row that is not a
    ''' side shot (code "SS"), sights BakPnt (by default the station before), turns HorAng (angle right,
    ''' DDD.MMSS) and measures SlpDis at zenith VerAng (DDD.MMSS, default 90) times DisScl; the elevation
    ''' adds InsHgt less RodHgt. Comment rows ("--") and rows not ticked in Use are passed over. TrvPts
    ''' gets every point for the closure.
    ''' </summary>
    Private Sub CoordCalc(ByVal BegRow As Integer)
        TrvPts = New List(Of SurveyPoint)
        Dim StaNam As String = "", PrvSta As String = ""
        Dim SclFac As Double = If(Val(DisScl.Text) > 0, Val(DisScl.Text), 1.0)
        For Row As Integer = 0 To WrkGrd.Rows.Count - 1
            If WrkGrd.Rows(Row).IsNewRow Then Exit For
            Dim CurRow As Integer = Row
            Dim Cel = Function(ColNam As String) Trim(CStr(If(WrkGrd.Item(ColNam, CurRow).Value, "")))
            If Cel("ShtCod") = "--" OrElse Cel("StoPnt") = "" OrElse Not CBool(If(WrkGrd.Item("RecTog", Row).Value, True)) Then Continue For
            If Row >= BegRow AndAlso Cel("SlpDis") <> "" AndAlso StaNam <> "" Then
                Dim StaLoc As Point3d = PointList.LocationOf(TrvPts, StaNam)
                Dim BakLoc As Point3d = PointList.LocationOf(TrvPts, If(Cel("BakPnt") = "", PrvSta, Cel("BakPnt")))
                Dim ZenAng As Double = If(Cel("VerAng") = "", 90.0, DmsVal(Cel("VerAng"))) * Math.PI / 180
                Dim AziAng As Double = (SupGenMath.Azimuth(StaLoc, BakLoc) + DmsVal(Cel("HorAng"))) * Math.PI / 180
                Dim HorDis As Double = Val(Cel("SlpDis")) * Math.Sin(ZenAng) * SclFac
                WrkGrd.Item("RawNor", Row).Value = (StaLoc.Y + HorDis * Math.Cos(AziAng)).ToString("0.0000", Globalization.CultureInfo.InvariantCulture)
                WrkGrd.Item("RawEas", Row).Value = (StaLoc.X + HorDis * Math.Sin(AziAng)).ToString("0.0000", Globalization.CultureInfo.InvariantCulture)
                WrkGrd.Item("RawElv", Row).Value = (StaLoc.Z + Val(Cel("SlpDis")) * Math.Cos(ZenAng) + Val(Cel("InsHgt")) - Val(Cel("RodHgt"))).ToString("0.0000", Globalization.CultureInfo.InvariantCulture)
            End If
            TrvPts.Add(New SurveyPoint With {.Point = Cel("StoPnt"), .Northing = Val(Cel("RawNor")), .Easting = Val(Cel("RawEas")), .Elevation = Val(Cel("RawElv")), .RawDescription = Cel("PntDes"), .IsValid = True})
            If Cel("ShtCod").ToUpper <> "SS" Then PrvSta = StaNam : StaNam = Cel("StoPnt")
        Next
    End Sub

    ''' <summary>Degrees of a DDD.MMSS angle (invariant decimal point).</summary>
    Private Shared Function DmsVal(ByVal AngTxt As String) As Double
        Dim AngVal As Double = Math.Abs(Val(AngTxt)), DegVal As Double = Math.Floor(AngVal + 0.0000000001)
        Dim MinSec As Double = (AngVal - DegVal) * 100, MinVal As Double = Math.Floor(MinSec + 0.0000001)
        Return Math.Sign(Val(AngTxt)) * (DegVal + MinVal / 60 + (MinSec - MinVal) * 100 / 3600)
    End Function

    ' One home for the helper names that stand in several modules (BC30562) or as extensions.
    Private Shared Function IsValid(ByVal PrcStr As String) As Boolean
        Return SupExtStrings.IsValid(PrcStr)
    End Function
    Private Shared Sub SetDark(ByVal Ctl As Control)
        SupExtControls.SetDark(Ctl)
    End Sub

    ''' <summary>Empties the closure results.</summary>
    Private Sub ClosureClear()
        For Each ResBox As TextBox In {CloNor, CloEas, CloElv, CloAzi, CloErr, CloDis, CloRat, CloAng}
            ResBox.Text = ""
        Next
    End Sub

End Class
