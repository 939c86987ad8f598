Imports System.ComponentModel
Imports System.IO
Imports System.Text.RegularExpressions
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.Civil.DatabaseServices

''' <summary>
''' ParLegWriter's own members that the other pieces call: the description text from the geometry, the number,
''' angle and bearing wording from the settings, the closure table and the editors' tool buttons.
''' </summary>
Partial Public Class ParLegWriter
    Inherits System.Windows.Forms.Form

    Public Sub New()
        InitializeComponent()
        ObjKey = "ParLegWrt"
        IsInit = True
        ' ProcessPair, AreaParse, HeaderFooter and the wording functions index VarDic directly, so
        ' every key they read must be present before they run; an absent key raises
        ' KeyNotFoundException rather than yielding a blank.
        VarDic = New Dictionary(Of String, Object)
        LegSet = New LegSetClass
        ' DesCol starts empty, so the first GetPointDes call triggers CollectDesc to fill it.
        DesCol = New List(Of PntDesRec)
        ' These entries double as VarDic keys: TplTyp_SelectedIndexChanged loads
        ' VarDic(TplTyp.Text), SetRtb_Validated stores back under the same text, and the Select
        ' Case there matches these names, so renaming one entry means renaming its key too.
        TplTyp.Items.AddRange({"RefBeg", "RefEnd", "BndBeg", "BndEnd", "LinSeg", "CrvTan", "CrvCom", "CrvRev", "CrvNon", "Header", "Footer"})
    End Sub

#Region "Names bound in several modules (BC30562)"
    Private Shared Function ToDouble(ByVal PrcStr As String) As Double
        Return SupExtStrings.ToDouble(PrcStr)
    End Function
    Private Shared Function ToInteger(ByVal PrcStr As String) As Integer
        Return SupExtStrings.ToInteger(PrcStr)
    End Function
    Private Shared Function ToSingle(ByVal PrcStr As String) As Single
        Return SupExtStrings.ToSingle(PrcStr)
    End Function
    Private Shared Function IsValid(ByVal PrcStr As String) As Boolean
        Return SupExtStrings.IsValid(PrcStr)
    End Function
    ''' <summary>
    ''' Same routing for GetObjectId, which goes to the Alignments module.
    ''' </summary>
    Private Shared Function GetObjectId(ByVal LstTxt As String) As ObjectId
        Return Alignments.GetObjectId(LstTxt)
    End Function
    Private Shared Sub SetDark(ByVal CtlObj As Control)
        SupExtControls.SetDark(CtlObj)
    End Sub
#End Region

#Region "Description"
    ''' <summary>Writes the description of BndPln (after the commencing calls of RefPln when there is one) with its closure.</summary>
    Private Sub ProcessPair()
        ' Without a boundary polyline nothing is written and the editor keeps its previous
        ' content.
        If BndPln Is Nothing Then Exit Sub
        ' Blanks the closure labels first so values from an earlier pair do not linger;
        ' HeaderFooter at the end reads whatever the labels hold at that moment.
        ClosureFill(Nothing)
        Dim OutStr As String = ""
        If RefPln IsNot Nothing Then
            ' PrcClo is off while the reference polyline is written and on for the boundary, so
            ' the two Poly2String calls see different values of this shared field and must stay in
            ' this order.
            PrcClo = False
            ' The reference line takes RefBeg as it stands, with no area keywords filled, and
            ' RefEnd is appended raw after it.
            VarDic("BegTpl") = VarDic("RefBeg")
            OutStr = Poly2String(RefPln) & " " & VarDic("RefEnd") & " "
        End If
        PrcClo = True
        ' The boundary's begin and end templates get their area and parcel keywords filled before
        ' use; EndTpl is appended after the boundary text.
        VarDic("BegTpl") = AreaParse(BndPln.Area, VarDic("BndBeg"))
        VarDic("EndTpl") = AreaParse(BndPln.Area, VarDic("BndEnd"))
        OutStr &= Poly2String(BndPln, True) & " " & VarDic("EndTpl")
        ' Header, body and footer become three paragraphs; HtmlToRich turns each closing p tag
        ' into two paragraph breaks and drops the opening tags.
        SetEditorContent("<p>" & HeaderFooter(VarDic("Header")) & "</p><p>" & OutStr & "</p><p>" & HeaderFooter(VarDic("Footer")) & "</p>")
    End Sub

    ''' <summary>Fills the area and parcel keywords of a template (drawing units are feet).</summary>
    Private Function AreaParse(ByVal AreVal As Double, ByVal TplStr As Object) As String
        ' 0.09290304 converts square feet to square metres, so 43560 sq ft gives 4046.8564224 m²,
        ' which divides to 1 acre below and to 0.40468564224 ha.
        Dim SqrMet As Double = AreVal * 0.09290304
        Dim OutStr As String = CStr(TplStr)
        ' Square feet and metres use Ar1Msk and the WrdAr1 switch; acres and hectares use Ar2Msk
        ' and WrdAr2. Replace is case-sensitive, so keywords must match exactly.
        OutStr = OutStr.Replace("[AreaSF]", SpecFormat(AreVal, Ar1Msk, VarDic("WrdAr1")))
        OutStr = OutStr.Replace("[AreaSM]", SpecFormat(SqrMet, Ar1Msk, VarDic("WrdAr1")))
        OutStr = OutStr.Replace("[AreaAC]", SpecFormat(AreVal / 43560.0, Ar2Msk, VarDic("WrdAr2")))
        OutStr = OutStr.Replace("[AreaHE]", SpecFormat(SqrMet / 10000.0, Ar2Msk, VarDic("WrdAr2")))
        Return OutStr.Replace("[ParName]", ParNam).Replace("[ParDesc]", ParDes)
    End Function

    ''' <summary>Fills the date, drawing, parcel and closure keywords of the header or footer.</summary>
    Private Function HeaderFooter(ByVal TplStr As Object) As String
        Dim OutStr As String = CStr(TplStr)
        ' Each keyword is a closure label's control name in brackets, such as [CloNor], so
        ' renaming a label changes the keyword that templates must use.
        For Each CloLbl As Label In {CloNor, CloEas, CloAzi, CloDis, CloTot, CloRat}
            OutStr = OutStr.Replace("[" & CloLbl.Name & "]", CloLbl.Text)
        Next
        ' Date and time come from the moment of writing, in the current culture's long or short
        ' format.
        OutStr = OutStr.Replace("[DateLong]", Now.ToLongDateString).Replace("[Date]", Now.ToShortDateString)
        OutStr = OutStr.Replace("[TimeLong]", Now.ToLongTimeString).Replace("[Time]", Now.ToShortTimeString)
        OutStr = OutStr.Replace("[DwgName]", DwgName(ActEdt)).Replace("[DwgPath]", DwgPath(ActEdt))
        Return OutStr.Replace("[ParName]", ParNam).Replace("[ParDesc]", ParDes)
    End Function

    ''' <summary>Shows the closure values (N, E, azimuth, distance, total, ratio); Nothing blanks them.</summary>
    Private Sub ClosureFill(ByVal CloVal As List(Of String))
        ' The label order must match CloVal's order, and a non-Nothing list needs at least six
        ' entries or the indexing fails.
        Dim CloLbl As Label() = {CloNor, CloEas, CloAzi, CloDis, CloTot, CloRat}
        For Ind As Integer = 0 To CloLbl.Length - 1
            CloLbl(Ind).Text = If(CloVal Is Nothing, "", CloVal(Ind))
        Next
    End Sub

    ''' <summary>Shows the description (simple HTML: b, i, u, br, p) in the description editor.</summary>
    Private Sub SetEditorContent(ByVal HtmStr As String)
        HtmlToRich(RtfBox, HtmStr)
    End Sub

    Private Shared Sub HtmlToRich(ByVal SetRtb As RichTextBox, ByVal HtmStr As String)
        ' The RTF header declares the editor's font as font 0; \fs takes half-points, so a
        ' 10-point font gives \fs20.
        Dim RtfStr As New System.Text.StringBuilder("{\rtf1\ansi{\fonttbl{\f0 " & SetRtb.Font.Name & ";}}\f0\fs" & CInt(SetRtb.Font.Size * 2) & " ")
        ' CRLF is reduced to LF so one line break yields one \par; the capturing group makes
        ' Regex.Split keep each tag as its own item, so "a<b>c" splits into "a", "<b>", "c".
        For Each PrtStr As String In Regex.Split(HtmStr.Replace(vbCrLf, vbLf), "(<[^>]*>)")
            ' Tags match only in these exact forms after lowercasing; a tag with attributes, or an
            ' opening p tag, falls to Case Else and is dropped.
            Select Case PrtStr.ToLower
                Case "<b>" : RtfStr.Append("\b ")
                Case "</b>" : RtfStr.Append("\b0 ")
                Case "<i>" : RtfStr.Append("\i ")
                Case "</i>" : RtfStr.Append("\i0 ")
                Case "<u>" : RtfStr.Append("\ul ")
                Case "</u>" : RtfStr.Append("\ulnone ")
                Case "<br>", "<br/>", "<br />" : RtfStr.Append("\par ")
                Case "</p>" : RtfStr.Append("\par\par ")
                Case Else
                    If PrtStr.StartsWith("<") Then Continue For
                    ' Entities are decoded first, so &amp; becomes &, and the RTF control
                    ' characters are then escaped.
                    For Each ChrVal As Char In Net.WebUtility.HtmlDecode(PrtStr)
                        Select Case ChrVal
                            Case "\"c, "{"c, "}"c : RtfStr.Append("\" & ChrVal)
                            Case vbLf : RtfStr.Append("\par ")
                            Case Is > ChrW(127) : RtfStr.Append("\u" & AscW(ChrVal) & "?")
                            Case Else : RtfStr.Append(ChrVal)
                        End Select
                    Next
            End Select
        Next
        SetRtb.Rtf = RtfStr.Append("}").ToString
    End Sub

    ''' <summary>The template in the settings editor as simple HTML (b, i, u).</summary>
    Private Shared Function RichToHtml(ByVal SetRtb As RichTextBox) As String
        Dim OutStr As New System.Text.StringBuilder
        Dim CurSty As FontStyle = FontStyle.Regular
        ' Line feeds become spaces, so the template reads as one line; each is still one
        ' character, so indexes in TxtStr stay aligned with the box's own positions.
        Dim TxtStr As String = SetRtb.Text.Replace(vbLf, " ")
        ' The user's selection is saved because the loop below selects each character in turn; it
        ' is restored at the end.
        Dim SelBeg As Integer = SetRtb.SelectionStart, SelLen As Integer = SetRtb.SelectionLength
        For Ind As Integer = 0 To TxtStr.Length - 1
            SetRtb.Select(Ind, 1)
            ' A Nothing SelectionFont carries the previous style forward.
            Dim NewSty As FontStyle = If(SetRtb.SelectionFont Is Nothing, CurSty, SetRtb.SelectionFont.Style)
            For Each TagVal In {New With {.Sty = FontStyle.Bold, .Tag = "b"}, New With {.Sty = FontStyle.Italic, .Tag = "i"}, New With {.Sty = FontStyle.Underline, .Tag = "u"}}
                ' A tag is emitted only where a style bit flips between neighbouring characters,
                ' so "ab" with only b bold gives a<b>b</b>.
                If (CurSty And TagVal.Sty) <> (NewSty And TagVal.Sty) Then OutStr.Append(If((NewSty And TagVal.Sty) = 0, "</", "<") & TagVal.Tag & ">")
            Next
            CurSty = NewSty
            OutStr.Append(Net.WebUtility.HtmlEncode(TxtStr(Ind)))
        Next
        ' Styles still on after the last character are closed in the reverse of their opening
        ' order.
        If (CurSty And FontStyle.Underline) <> 0 Then OutStr.Append("</u>")
        If (CurSty And FontStyle.Italic) <> 0 Then OutStr.Append("</i>")
        If (CurSty And FontStyle.Bold) <> 0 Then OutStr.Append("</b>")
        SetRtb.Select(SelBeg, SelLen)
        ' HtmlEncode turns apostrophes and quotes into entities; they are put back as literal
        ' characters, while &amp;, &lt; and &gt; stay and are decoded again by HtmlToRich.
        Return OutStr.ToString.Replace("&#39;", "'").Replace("&quot;", """")
    End Function

    ''' <summary>Collects the descriptions and positions of the drawing's civil points.</summary>
    Private Sub CollectDesc()
        ' The list is rebuilt from scratch, reading model space only; entities that are not
        ' CogoPoints are skipped.
        DesCol.Clear()
        Using LocTrx As Transaction = ActDbs.TransactionManager.StartTransaction
            Dim MdlSpc As BlockTableRecord = LocTrx.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(ActDbs), OpenMode.ForRead)
            For Each EntOid As ObjectId In MdlSpc
                Dim PntObj As CogoPoint = TryCast(LocTrx.GetObject(EntOid, OpenMode.ForRead), CogoPoint)
                If PntObj Is Nothing Then Continue For
                ' A DesSrc of 1 selects the full description; any other value uses the raw
                ' description.
                DesCol.Add(New PntDesRec With {.LocNor = PntObj.Northing, .LocEas = PntObj.Easting, .DesStr = If(VarDic("DesSrc") = 1, PntObj.FullDescription, PntObj.RawDescription)})
            Next
        End Using
    End Sub

    ''' <summary>The description of the nearest civil point within the radius; "point" when there is none.</summary>
    Private Function GetPointDes(ByVal NorVal As Double, ByVal EasVal As Double, ByVal FndRad As Double) As String
        ' The point list is loaded lazily and then reused, so points added to the drawing
        ' afterwards are not seen until DesCol is cleared.
        If DesCol.Count = 0 Then CollectDesc()
        Dim OutStr As String = "point"
        ' Starting at the radius means only points within FndRad can win; with <=, a later point
        ' at an equal distance replaces an earlier one, and points whose description fails IsValid
        ' are passed over. For example, with radius 0.5 and points at 0.3 and then 0.2, the second
        ' is chosen.
        Dim MinDis As Double = FndRad
        For Each DesRec As PntDesRec In DesCol
            Dim PntDis As Double = Math.Sqrt((DesRec.LocNor - NorVal) ^ 2 + (DesRec.LocEas - EasVal) ^ 2)
            If PntDis <= MinDis AndAlso IsValid(DesRec.DesStr) Then MinDis = PntDis : OutStr = DesRec.DesStr
        Next
        Return OutStr
    End Function
#End Region

#Region "Geometry"
    ''' <summary>Chains picked lines and arcs end to end into a new polyline (closed when the chain closes).</summary>
    Private Function ToPolyline(ByVal EntIds As List(Of ObjectId)) As Polyline
        ' Each tuple holds a start point, an end point and the bulge of the segment from start to
        ' end.
        Dim SegLst As New List(Of Tuple(Of Point3d, Point3d, Double))
        For Each EntOid As ObjectId In EntIds
            ' ObjectId.GetObject needs a top transaction to be open in the caller.
            Dim EntObj As Autodesk.AutoCAD.DatabaseServices.Entity = EntOid.GetObject(OpenMode.ForRead)
            If TypeOf EntObj Is Arc Then
                Dim ArcObj As Arc = EntObj
                ' An arc runs counterclockwise from StartPoint to EndPoint, and its bulge is
                ' tan(included angle / 4), so a half circle gets tan(45°) = 1. Entities other than
                ' arcs and lines are ignored.
                SegLst.Add(Tuple.Create(ArcObj.StartPoint, ArcObj.EndPoint, Math.Tan(ArcObj.TotalAngle / 4)))
            ElseIf TypeOf EntObj Is Line Then
                Dim LinObj As Line = EntObj
                SegLst.Add(Tuple.Create(LinObj.StartPoint, LinObj.EndPoint, 0.0))
            End If
        Next
        ' Two points count as the same vertex when they lie within 0.000001 drawing units of each
        ' other.
        Dim Fits = Function(PntOne As Point3d, PntTwo As Point3d) PntOne.DistanceTo(PntTwo) < 0.000001
        ' An open chain starts at the segment end that no other segment meets.
        Dim BegInd As Integer = 0
        ' A free end is one that no other segment touches. If a start is free the chain begins
        ' there; if an end is free the segment is flipped, swapping its points and negating its
        ' bulge because the arc now runs the other way, so that end becomes the start. The last
        ' free end found wins, and a closed chain has none, which leaves BegInd at 0.
        For Ind As Integer = 0 To SegLst.Count - 1
            Dim SegBeg As Point3d = SegLst(Ind).Item1
            If Not SegLst.Where(Function(S, J) J <> Ind AndAlso (Fits(S.Item1, SegBeg) OrElse Fits(S.Item2, SegBeg))).Any Then BegInd = Ind
            Dim SegEnd As Point3d = SegLst(Ind).Item2
            If Not SegLst.Where(Function(S, J) J <> Ind AndAlso (Fits(S.Item1, SegEnd) OrElse Fits(S.Item2, SegEnd))).Any Then
                SegLst(Ind) = Tuple.Create(SegLst(Ind).Item2, SegLst(Ind).Item1, -SegLst(Ind).Item3)
                BegInd = Ind
            End If
        Next
        Dim PlnObj As New Polyline
        Dim CurSeg = SegLst(BegInd)
        SegLst.RemoveAt(BegInd)
        ' Each vertex carries the bulge of the segment that leaves it.
        PlnObj.AddVertexAt(0, New Point2d(CurSeg.Item1.X, CurSeg.Item1.Y), CurSeg.Item3, 0, 0)
        Do While SegLst.Count > 0
            Dim CurEnd As Point3d = CurSeg.Item2
            Dim NxtInd As Integer = SegLst.FindIndex(Function(S) Fits(S.Item1, CurEnd) OrElse Fits(S.Item2, CurEnd))
            ' At a gap the walk stops, and any segments not reached are left out of the polyline.
            If NxtInd < 0 Then Exit Do
            CurSeg = SegLst(NxtInd)
            SegLst.RemoveAt(NxtInd)
            If Not Fits(CurSeg.Item1, CurEnd) Then CurSeg = Tuple.Create(CurSeg.Item2, CurSeg.Item1, -CurSeg.Item3)
            PlnObj.AddVertexAt(PlnObj.NumberOfVertices, New Point2d(CurSeg.Item1.X, CurSeg.Item1.Y), CurSeg.Item3, 0, 0)
        Loop
        ' When the last end meets the first vertex, the polyline is closed instead of repeating
        ' that vertex; otherwise the final end is added with zero bulge. The new polyline is not
        ' added to any database.
        If Fits(CurSeg.Item2, PlnObj.StartPoint) Then
            PlnObj.Closed = True
        Else
            PlnObj.AddVertexAt(PlnObj.NumberOfVertices, New Point2d(CurSeg.Item2.X, CurSeg.Item2.Y), 0, 0, 0)
        End If
        Return PlnObj
    End Function

    ''' <summary>Starts the outline at the vertex nearest the origin point (an open one is reversed when it ends there).</summary>
    Private Sub SetOrigin(ByVal PlnObj As Polyline, ByVal OrgPnt As Point3d)
        Dim VtxCnt As Integer = PlnObj.NumberOfVertices
        Dim BegInd As Integer = 0
        For Ind As Integer = 1 To VtxCnt - 1
            ' On equal distances the earlier vertex is kept.
            If PlnObj.GetPoint3dAt(Ind).DistanceTo(OrgPnt) < PlnObj.GetPoint3dAt(BegInd).DistanceTo(OrgPnt) Then BegInd = Ind
        Next
        If BegInd = 0 Then Exit Sub
        ' An open polyline cannot be rotated: it is reversed only when the nearest vertex is its
        ' last one, and is otherwise left unchanged.
        If Not PlnObj.Closed Then
            If BegInd = VtxCnt - 1 Then PlnObj.ReverseCurve()
            Exit Sub
        End If
        ' Points and bulges are copied out before writing, because SetPointAt overwrites the
        ' vertices being read; each bulge moves with its vertex, so arcs stay on their segments.
        ' With 4 vertices and BegInd 2, the new order is 2, 3, 0, 1.
        Dim VtxPnt As New List(Of Point2d)
        Dim VtxBlg As New List(Of Double)
        For Ind As Integer = 0 To VtxCnt - 1
            VtxPnt.Add(PlnObj.GetPoint2dAt((BegInd + Ind) Mod VtxCnt))
            VtxBlg.Add(PlnObj.GetBulgeAt((BegInd + Ind) Mod VtxCnt))
        Next
        For Ind As Integer = 0 To VtxCnt - 1
            PlnObj.SetPointAt(Ind, VtxPnt(Ind))
            PlnObj.SetBulgeAt(Ind, VtxBlg(Ind))
        Next
    End Sub
#End Region

#Region "Wording"
    ''' <summary>A number by the mask, or in words (HunWds: "and forty-five hundredths", else "and 45/100").</summary>
    Private Function SpecFormat(ByVal NumVal As Double, ByVal NumMsk As String, ByVal UseWrd As Boolean) As String
        If Not UseWrd Then Return Format(NumVal, NumMsk)
        ' The number of decimals is the count of mask characters after the point, so "#,##0.00"
        ' gives 2 and a mask with no point gives 0.
        Dim DecCnt As Integer = If(NumMsk.Contains("."), NumMsk.Length - NumMsk.IndexOf(".") - 1, 0)
        ' Rounding happens before the split, so 12.999 at 2 places becomes thirteen and zero
        ' hundredths rather than twelve and 100. Math.Round on a Decimal rounds halves to even.
        Dim RndVal As Decimal = Math.Round(CDec(Math.Abs(NumVal)), DecCnt)
        Dim WhlVal As Long = Math.Truncate(RndVal)
        Dim OutStr As String = If(NumVal < 0, "minus ", "") & NumWords(WhlVal)
        If DecCnt = 0 Then Return OutStr
        ' The fraction becomes a whole count of the smallest unit, so 12.45 gives 45.
        Dim FrcVal As Long = Math.Round((RndVal - WhlVal) * CDec(10 ^ DecCnt))
        Dim FrcNam As String = If(DecCnt = 1, "tenths", If(DecCnt = 2, "hundredths", If(DecCnt = 3, "thousandths", "1/" & 10 ^ DecCnt)))
        ' With HunWds, 12.45 reads "twelve and forty-five hundredths"; otherwise it reads "twelve
        ' and 45/100". Beyond three decimals the slash form is always used.
        If VarDic("HunWds") AndAlso DecCnt <= 3 Then Return OutStr & " and " & NumWords(FrcVal) & " " & FrcNam
        Return OutStr & " and " & FrcVal & "/" & 10 ^ DecCnt
    End Function

    Private Shared Function NumWords(ByVal NumVal As Long) As String
        Dim OneNam As String() = {"zero", "one", "two", "three", "four", "five", "six", "seven", "eight", "nine", "ten", "eleven", "twelve",
            "thirteen", "fourteen", "fifteen", "sixteen", "seventeen", "eighteen", "nineteen"}
        Dim TenNam As String() = {"", "", "twenty", "thirty", "forty", "fifty", "sixty", "seventy", "eighty", "ninety"}
        ' Below 1000 the number is spelled directly; larger numbers split off billions, millions
        ' or thousands recursively, so 1234567 becomes "one million two hundred thirty-four
        ' thousand five hundred sixty-seven".
        If NumVal < 20 Then Return OneNam(NumVal)
        If NumVal < 100 Then Return TenNam(NumVal \ 10) & If(NumVal Mod 10 > 0, "-" & OneNam(NumVal Mod 10), "")
        If NumVal < 1000 Then Return OneNam(NumVal \ 100) & " hundred" & If(NumVal Mod 100 > 0, " " & NumWords(NumVal Mod 100), "")
        For Each GrpVal In {New With {.Div = 1000000000L, .Nam = " billion"}, New With {.Div = 1000000L, .Nam = " million"}, New With {.Div = 1000L, .Nam = " thousand"}}
            If NumVal >= GrpVal.Div Then Return NumWords(NumVal \ GrpVal.Div) & GrpVal.Nam & If(NumVal Mod GrpVal.Div > 0, " " & NumWords(NumVal Mod GrpVal.Div), "")
        Next
        Return NumVal.ToString
    End Function

    ''' <summary>An angle as degrees, minutes and seconds with the settings' marks (in words with WrdBrg).</summary>
    Private Function SpecDmsAng(ByVal AngVal As Double, ByVal PrcVal As Integer) As String
        ' The angle is split into degree, minute and second strings, with PrcVal decimals on the
        ' seconds.
        Dim DmsVal As SupGenConvert.DmsData = SupGenConvert.Dd2DmsData(AngVal, PrcVal)
        If VarDic("WrdBrg") Then
            ' In words, degrees and minutes are spelled as whole numbers and seconds with PrcVal
            ' decimal places, each followed by its mark and separated by spaces.
            Return SpecFormat(ToDouble(DmsVal.Degrees), "0", True) & " " & VarDic("BrgDeg") & " " & SpecFormat(ToDouble(DmsVal.Minutes), "0", True) & " " &
                VarDic("BrgMin") & " " & SpecFormat(ToDouble(DmsVal.Seconds), "0." & StrDup(PrcVal, "0"), True) & " " & VarDic("BrgSec")
        End If
        ' Otherwise the parts and marks are joined with no spaces.
        Return DmsVal.Degrees & VarDic("BrgDeg") & DmsVal.Minutes & VarDic("BrgMin") & DmsVal.Seconds & VarDic("BrgSec")
    End Function

    ''' <summary>A quadrant bearing from a north azimuth (CrdOvr: the cardinal word on the four main directions).</summary>
    Private Function SpecBearing(ByVal AziVal As Double, ByVal PrcVal As Integer) As String
        AziVal = SupGenMath.AngleNormalize(AziVal)
        ' The comparison uses formatted strings, so an azimuth that rounds to a multiple of 90°
        ' counts as cardinal. With PrcVal 0, 89.99999° leaves 0.036 seconds to 90°, which formats
        ' as zero, so the result is the cardinal word for east.
        If VarDic("CrdOvr") AndAlso (SpecDmsAng(AziVal Mod 90.0, PrcVal) = SpecDmsAng(0, PrcVal) OrElse SpecDmsAng(90.0 - AziVal Mod 90.0, PrcVal) = SpecDmsAng(0, PrcVal)) Then
            Return Cardinal(AziVal, False)
        End If
        ' The cases are tested in order, so exactly 90 falls in the first quadrant and 180 in the
        ' second. For example, 135° gives south 45° east, 200° gives south 20° west and 300° gives
        ' north 60° west.
        Select Case AziVal
            Case Is <= 90.0 : Return VarDic("BrgNor") & SpecDmsAng(AziVal, PrcVal) & VarDic("BrgEas")
            Case Is <= 180.0 : Return VarDic("BrgSou") & SpecDmsAng(180.0 - AziVal, PrcVal) & VarDic("BrgEas")
            Case Is >= 270.0 : Return VarDic("BrgNor") & SpecDmsAng(360.0 - AziVal, PrcVal) & VarDic("BrgWes")
            Case Else : Return VarDic("BrgSou") & SpecDmsAng(AziVal - 180.0, PrcVal) & VarDic("BrgWes")
        End Select
    End Function

    ''' <summary>The cardinal word of a north azimuth: four directions, or eight with Eight.</summary>
    Private Function Cardinal(ByVal AziVal As Double, ByVal Eight As Boolean) As String
        Dim CrdKey As String() = If(Eight, {"CrdNor", "CrdNoe", "CrdEas", "CrdSoe", "CrdSou", "CrdSow", "CrdWes", "CrdNow"}, {"CrdNor", "CrdEas", "CrdSou", "CrdWes"})
        Dim SecAng As Double = 360.0 / CrdKey.Length
        ' Adding half a sector centres each word on its direction: with four words, 44° gives
        ' floor(89/90) = 0 (north), 46° gives 1 (east), and 350° gives 4, which Mod wraps back to
        ' north.
        Return VarDic(CrdKey(CInt(Math.Floor((SupGenMath.AngleNormalize(AziVal) + SecAng / 2) / SecAng)) Mod CrdKey.Length))
    End Function
#End Region

#Region "Settings"
    ''' <summary>Copies the settings from VarDic into the property grid's LegSet, or back with ToDic.</summary>
    Private Sub PrpFieldsSet(Optional ByVal ToDic As Boolean = False)
        For Each PrpDsc As PropertyDescriptor In TypeDescriptor.GetProperties(LegSet)
            ' Two grid properties carry different names from their keys (CasStr and RawStr); all
            ' others use the key name, and properties with no matching key are skipped.
            Dim KeyNam As String = PrpDsc.Name.Replace("CasStr", "DesCas").Replace("RawStr", "RawOpt")
            If Not VarDic.ContainsKey(KeyNam) Then Continue For
            ' Choice lists are kept in VarDic as the index of the choice.
            Dim ChoLst As IList = Nothing
            ' A string property whose stored value is an Integer is a choice list; its choices
            ' come from the property's TypeConverter.
            If PrpDsc.PropertyType Is GetType(String) AndAlso TypeOf VarDic(KeyNam) Is Integer Then ChoLst = New ArrayList(PrpDsc.Converter.GetStandardValues())
            If ToDic Then
                Dim PrpVal As Object = PrpDsc.GetValue(LegSet)
                ' Choices are stored as their index, and an unknown value stores 0; other values
                ' are converted to the type already stored, so the key keeps its type.
                VarDic(KeyNam) = If(ChoLst Is Nothing, Convert.ChangeType(PrpVal, VarDic(KeyNam).GetType), Math.Max(0, ChoLst.IndexOf(PrpVal)))
            ElseIf ChoLst IsNot Nothing Then
                ' A stored index past the end of the list shows the last choice.
                PrpDsc.SetValue(LegSet, ChoLst(Math.Min(ChoLst.Count - 1, CInt(VarDic(KeyNam)))))
            Else
                PrpDsc.SetValue(LegSet, Convert.ChangeType(VarDic(KeyNam), PrpDsc.PropertyType))
            End If
        Next
        ' The masks are rebuilt on every call. UseCom adds the thousands separator, so PrcDis 2
        ' gives "#,##0.00".
        Dim MskBeg As String = IIf(VarDic("UseCom"), "#,##0.", "0.")
        DisMsk = MskBeg & StrDup(CInt(VarDic("PrcDis")), "0")
        CrdMsk = MskBeg & StrDup(CInt(VarDic("PrcCrd")), "0")
        Ar1Msk = MskBeg & StrDup(CInt(VarDic("PrcAr1")), "0")
        Ar2Msk = MskBeg & StrDup(CInt(VarDic("PrcAr2")), "0")
        PrpGrd.Refresh()
        ' Reloads the template editor so its text and keyword list reflect the current settings.
        If TplTyp.SelectedIndex > -1 Then TplTyp_SelectedIndexChanged(Nothing, Nothing)
    End Sub

    Private Sub PrpGrd_PropertyValueChanged(sender As Object, e As PropertyValueChangedEventArgs) Handles PrpGrd.PropertyValueChanged
        ' Each edit in the grid is written back at once, which also rebuilds the masks.
        PrpFieldsSet(True)
    End Sub

    Private Sub TplTyp_SelectedIndexChanged(sender As Object, e As EventArgs) Handles TplTyp.SelectedIndexChanged
        HtmlToRich(SetRtb, VarDic(TplTyp.Text))
        KeyWds.Items.Clear()
        ' Header and footer get one keyword set, the four begin and end templates get two sets
        ' added in turn, and the leg templates get the curve set only.
        Select Case TplTyp.Text
            Case "Header", "Footer" : TemplateEndCom()
            Case "RefBeg", "RefEnd", "BndBeg", "BndEnd" : TemplateBndCom() : TemplateCrvCom()
            Case Else : TemplateCrvCom()
        End Select
        If KeyWds.Items.Count > 0 Then KeyWds.SelectedIndex = 0
    End Sub

    Private Sub SetRtb_Validated(sender As Object, e As EventArgs) Handles SetRtb.Validated
        ' When focus leaves the template editor, its formatting is converted back to HTML and
        ' stored under the selected template's name.
        If TplTyp.SelectedIndex > -1 Then VarDic(TplTyp.Text) = RichToHtml(SetRtb)
    End Sub

    Private Sub KeyIns_Click(sender As Object, e As EventArgs) Handles KeyIns.Click
        If KeyWds.Text = "" Then Exit Sub
        ' Only the text before the first space is inserted, so an item such as "[AreaAC] acres"
        ' inserts just [AreaAC]. The template is saved straight away because focus may not leave
        ' the editor.
        SetRtb.SelectedText = KeyWds.Text.Split(" "c)(0)
        SetRtb_Validated(Nothing, Nothing)
    End Sub

    Private Sub SetExp_Click(sender As Object, e As EventArgs) Handles SetExp.Click
        Using SavDlg As New SaveFileDialog With {.Filter = "Settings (*.txt)|*.txt|All files (*.*)|*.*", .FileName = "LegWrtCfg.txt"}
            If SavDlg.ShowDialog() = DialogResult.OK Then VariablesExport(SavDlg.FileName)
        End Using
    End Sub

    Private Sub SetImp_Click(sender As Object, e As EventArgs) Handles SetImp.Click
        Using OpnDlg As New OpenFileDialog With {.Filter = "Settings (*.txt)|*.txt|All files (*.*)|*.*"}
            If OpnDlg.ShowDialog() <> DialogResult.OK Then Exit Sub
            VariablesImport(OpnDlg.FileName)
        End Using
        ' Runs only after a file was imported; cancelling the dialog exits earlier.
        PrpFieldsSet()
    End Sub

    Private Sub SetSav_Click(sender As Object, e As EventArgs) Handles SetSav.Click
        VariablesPut()
    End Sub

    Private Sub SetRes_Click(sender As Object, e As EventArgs) Handles SetRes.Click
        ' Resets to defaults, then pushes them into the grid and masks.
        VariablesInit()
        PrpFieldsSet()
    End Sub

    Private Sub SetUnd_Click(sender As Object, e As EventArgs) Handles SetUnd.Click
        ' Reloads the stored settings, discarding unsaved edits.
        VariablesGet()
        PrpFieldsSet()
    End Sub
#End Region

#Region "Description editor buttons"
    Private Sub TbrPst_Click(sender As Object, e As EventArgs)
        RtfBox.Paste()
    End Sub
    Private Sub TbrSel_Click(sender As Object, e As EventArgs)
        RtfBox.SelectAll()
    End Sub
    Private Sub TbrCpy_Click(sender As Object, e As EventArgs)
        RtfBox.Copy()
    End Sub
    Private Sub TbrCut_Click(sender As Object, e As EventArgs)
        RtfBox.Cut()
    End Sub

    Private Sub TbrAlign_Click(sender As Object, e As EventArgs) Handles TbrLft.Click, TbrCen.Click, TbrRgt.Click
        ' Any sender other than the center and right buttons aligns left.
        RtfBox.SelectionAlignment = If(sender Is TbrCen, HorizontalAlignment.Center, If(sender Is TbrRgt, HorizontalAlignment.Right, HorizontalAlignment.Left))
    End Sub

    Private Sub FntNam_Changed(sender As Object, e As EventArgs) Handles FntNam.SelectedIndexChanged, FntSiz.SelectedIndexChanged
        ' A blank font name or a size that is not positive leaves both editors unchanged.
        If FntNam.Text = "" OrElse ToSingle(FntSiz.Text) <= 0 Then Exit Sub
        RtfBox.Font = New Font(FntNam.Text, ToSingle(FntSiz.Text), FontStyle.Regular)
        ' Both editors share the font, so HtmlToRich writes the template preview with the same
        ' font as the description.
        SetRtb.Font = RtfBox.Font
    End Sub

    ''' <summary>Reverses the picked polyline's direction and writes the description again.</summary>
    Private Sub TbrRev_Click(sender As Object, e As EventArgs) Handles TbrRev.Click
        If BndPln Is Nothing Then Exit Sub
        ' A clone is reversed so the object originally picked is left unchanged; ProcessPair then
        ' rewrites the description from the reversed copy.
        BndPln = BndPln.Clone()
        BndPln.ReverseCurve()
        ProcessPair()
    End Sub

    ''' <summary>Writes the description into the drawing as MText at a picked point.</summary>
    Private Sub RtfTxt_Click(sender As Object, e As EventArgs) Handles RtfTxt.Click
        If RtfBox.TextLength = 0 Then Exit Sub
        ' The form is hidden so the user can pick in the drawing, and it is shown again whether or
        ' not the pick succeeds.
        FormHide(ActEdt, Me, False)
        Dim PntRes = ActEdt.GetPoint(vbCrLf & "DS> Insertion Point of Description:")
        If PntRes.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK Then
            Using LocTrx As Transaction = ActDbs.TransactionManager.StartTransaction
                Dim SpcObj As BlockTableRecord = LocTrx.GetObject(ActDbs.CurrentSpaceId, OpenMode.ForWrite)
                Dim TxtObj As New MText
                TxtObj.SetDatabaseDefaults()
                TxtObj.Location = PntRes.Value
                ' Only plain text is written: each line feed becomes the MText paragraph code \P,
                ' and bold, italic and underline are not carried over.
                TxtObj.Contents = RtfBox.Text.Replace(vbLf, "\P")
                SpcObj.AppendEntity(TxtObj)
                LocTrx.AddNewlyCreatedDBObject(TxtObj, True)
                LocTrx.Commit()
            End Using
        End If
        FormShow(ActEdt, Me, False)
    End Sub

    ''' <summary>Saves the description as a rich text or plain text file.</summary>
    Private Sub RtfFil_Click(sender As Object, e As EventArgs) Handles RtfFil.Click
        ' The suggested file name is the drawing name with an .rtf extension.
        Using SavDlg As New SaveFileDialog With {.Filter = "Rich Text (*.rtf)|*.rtf|Text (*.txt)|*.txt", .FileName = Path.ChangeExtension(DwgName(ActEdt), ".rtf")}
            If SavDlg.ShowDialog() <> DialogResult.OK Then Exit Sub
            ' The format follows the extension typed, not the filter chosen; for plain text, line
            ' feeds become CRLF.
            If SavDlg.FileName.ToLower.EndsWith(".txt") Then
                File.WriteAllText(SavDlg.FileName, RtfBox.Text.Replace(vbLf, vbCrLf))
            Else
                RtfBox.SaveFile(SavDlg.FileName, RichTextBoxStreamType.RichText)
            End If
        End Using
    End Sub

    ''' <summary>Opens the description as a web page in the browser.</summary>
    Private Sub TbrBro_Click(sender As Object, e As EventArgs) Handles TbrBro.Click
        ' The same temporary file is overwritten each time.
        Dim HtmFil As String = Path.Combine(Path.GetTempPath(), "LegalDescription.html")
        ' Only plain text is written, HTML-encoded, with each line feed turned into a br tag.
        File.WriteAllText(HtmFil, "<html><body><p>" & Net.WebUtility.HtmlEncode(RtfBox.Text).Replace(vbLf, "<br>") & "</p></body></html>")
        Try
            ' Opening a file path this way relies on the system's file association for .html; a
            ' failure is reported on the command line.
            Process.Start(HtmFil)
        Catch ex As Exception
            EchoString(ActEdt, "DS> " & HtmFil & ": " & ex.Message, True)
        End Try
    End Sub

    ''' <summary>Reads the description aloud with the system's speech voice.</summary>
    Private Sub TbrWav_Click(sender As Object, e As EventArgs) Handles TbrWav.Click
        Try
            ' The voice is created late-bound through COM; flag 1 asks SAPI to speak
            ' asynchronously, so the call returns while speech continues.
            CreateObject("SAPI.SpVoice").Speak(RtfBox.Text, 1)
        Catch ex As Exception
            EchoString(ActEdt, "DS> No speech voice: " & ex.Message, True)
        End Try
    End Sub
#End Region

End Class
