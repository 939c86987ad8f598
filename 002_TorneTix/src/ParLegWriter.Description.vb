' Turns an AutoCAD polyline into a written legal description by filling text templates held in
' VarDic, one template per call. Poly2String walks the vertices in order and picks either the line
' template or one of the curve templates (tangent, compound, reverse, non-tangent) from each bulge
' and the geometry of the call before it. It then replaces bracketed tokens with formatted
' bearings, distances, curve data and point descriptions, plus station and offset when an
' alignment is selected in AliLst. With PriBnd set it also builds a traverse listing of the same
' calls and sends it to the clipboard or to an RW5 file beside the drawing. When PrcClo is also
' set, it computes a closure from the rounded calls and shows it in CloLyo; DesCol supplies the
' named points a line call can report as passed.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

Imports System.IO

Imports TorneTix.Alignments
Imports TorneTix.MapDefault
Imports TorneTix.SupExtEditor
Imports TorneTix.SupGenConvert
Imports TorneTix.SupGenDouble
Imports TorneTix.SupGenFormat
Imports TorneTix.SupGenMath
Imports TorneTix.SupGenSystem
Imports TorneTix.SupExtStrings

Imports Section = Autodesk.AutoCAD.DatabaseServices.Section

Partial Public Class ParLegWriter
	Inherits System.Windows.Forms.Form

	''' <summary>
	''' Panel that receives the closure figures; it is enabled only when PrcClo is set, and its
	''' layout is resumed after ClosureFill runs.
	''' </summary>
	Friend WithEvents CloLyo As TableLayoutPanel

	''' <summary>
	''' Described points, each with LocEas, LocNor and DesStr; the [PassPnts] token reads them to
	''' list the points lying on a line call.
	''' </summary>
	Private DesCol As List(Of PntDesRec)
	''' <summary>
	''' Builds the whole description text from the vertices and bulges of PrcPln; when PriBnd is set
	''' it also writes the traverse and fills the closure panel as side effects.
	''' </summary>
	Private Function Poly2String(PrcPln As Polyline, Optional PriBnd As Boolean = False) As String
		Dim TotClo As String = ""
		Dim PrvBrg As String = ""
		' Number of calls plus one; for a closed polyline it is raised by one below, so the loop
		' also emits the segment back to the first vertex.
		Dim ClsNum As Integer = PrcPln.NumberOfVertices
		Dim TanFnd As Boolean
		Dim PobPnt As Point3d
		Dim TrvPnt As Point3d
		Dim PrvCen As Point3d
		Dim EndPnt As Point3d
		Dim CurEnd As Point3d
		Dim NxtEnd As Point3d
		Dim PrvBlg As Double
		Dim TanBeg As Double
		Dim SegDis As Double
		Dim TotDis As Double
		Dim PrcStr As String

		Dim BlgFac As Double
		Dim CirCntX As Double
		Dim CirCntY As Double
		' A closed polyline's first call follows its closing segment, so the last vertex, and the
		' arc centre if that segment curves, become the previous-call state for the first tangency
		' test.
		If PrcPln.Closed Then
			EndPnt = PrcPln.GetPoint3dAt(ClsNum - 1)
			PrvBlg = PrcPln.GetBulgeAt(ClsNum - 1)
			If PrvBlg <> 0 Then
				CurEnd = PrcPln.GetPoint3dAt(ClsNum - 1)
				NxtEnd = PrcPln.GetPoint3dAt(0)
				' Centre from two points and a bulge: BlgFac is the centre's offset from the chord
				' midpoint, in units of half the chord, along the left normal. Example: (0,0) to
				' (2,0) with bulge 1 gives BlgFac 0 and centre (1,0).
				BlgFac = (1 / PrvBlg - PrvBlg) * 0.5
				CirCntX = (CurEnd.X + NxtEnd.X - (NxtEnd.Y - CurEnd.Y) * BlgFac) / 2
				CirCntY = (CurEnd.Y + NxtEnd.Y + (NxtEnd.X - CurEnd.X) * BlgFac) / 2
				PrvCen = New Point3d(CirCntX, CirCntY, 0)
				TanBeg = PrvBlg
				TanFnd = True
			End If
			ClsNum += 1
		Else
			' Sentinel meaning that no previous call exists, so tangency cannot be judged for an
			' opening arc.
			EndPnt = New Point3d(-999999999, -999999999, 0)
			TanFnd = False
		End If

		PrcStr = ""
		' The opening template is filled with the first vertex's description, coordinates and,
		' when available, alignment data.
		Dim AllStr As String = CType(VarDic("BegTpl"), String)
		Dim BegPnt As Point3d = PrcPln.GetPoint3dAt(0)
		Dim DesStr As String
		If InStr(AllStr, "[PntDesc]") > 0 Then
			DesStr = ""
			DesStr = GetPointDes(BegPnt.Y, BegPnt.X, CType(VarDic("DesRad"), Double))
			AllStr = AllStr.Replace("[PntDesc]", ToCase(DesStr, CType(VarDic("DesCas"), SupExtStrings.CaseMethod)))
		End If
		AllStr = AllStr.Replace("[PntNorth]", SpecFormat(BegPnt.Y, CrdMsk, CType(VarDic("WrdCrd"), Boolean)))
		AllStr = AllStr.Replace("[PntEast]", SpecFormat(BegPnt.X, CrdMsk, CType(VarDic("WrdCrd"), Boolean)))
		Dim StaNum As Double
		Dim OffNum As Double
		If AliLst.SelectedIndex > -1 Then
			Dim AliObj As ObjectId = GetObjectId(AliLst.Text)
			If StationOffset(AliObj, BegPnt.Y, BegPnt.X, StaNum, OffNum) Then
				' Alignment text is used when the tolerance is zero or the offset is within it.
				' Example: tolerance 50 with offset -62 fails, so the braced section is handed to
				' Extract instead of being unwrapped.
				Dim GooOut As Boolean = CType(IIf(Convert.ToDouble(TolVal.Value) > 0.0 AndAlso Math.Abs(OffNum) > Convert.ToDouble(TolVal.Value), False, True), Boolean)
				If GooOut Then
					' A list entry such as "Site | Main St" yields "Main St": the text starts two
					' characters after the bar, skipping the bar and one space.
					AllStr = AllStr.Replace("[AliName]", CType(IIf(AliLst.Text.Contains("|"), AliLst.Text.Substring(AliLst.Text.IndexOf("|") + 2), AliLst.Text), String))
					' A negative offset is reported as left of the alignment.
					AllStr = AllStr.Replace("[AliSide]", CType(IIf(OffNum < 0, "left", "right"), String))
					AllStr = AllStr.Replace("[AliStation]", StaNum.ToString(MapDefault.AliStaFmt))
					AllStr = AllStr.Replace("[AliOffset]", Format(OffNum, DisMsk))
					AllStr = AllStr.Replace("{", "").Replace("}", "")
				Else
					If AllStr.Contains("{") AndAlso AllStr.Contains("}") Then AllStr = Extract(AllStr, "{", "}")
				End If
			End If
		End If
		PrcStr &= AllStr
		CurEnd = BegPnt
		If PriBnd Then
			' Starting-point record of the traverse: point 1 at the first vertex, rounded to four
			' decimals.
			TotClo = "SP,PN1,N " & Format(BegPnt.Y, "0.0000") & ",E " & Format(BegPnt.X, "0.0000") & ",EL0,--POB"
			TotDis = 0.0
			PobPnt = BegPnt
			TrvPnt = PobPnt
		End If
		' CurEnd is each call's start point and NxtEnd its end; EndPnt keeps the start of the call
		' before, for the tangency test.
		For SegInd As Integer = 1 To ClsNum - 1
			PrvBlg = PrcPln.GetBulgeAt(SegInd - 1)
			' The extra final pass of a closed polyline ends at the first vertex.
			If PrcPln.Closed And SegInd = (ClsNum - 1) Then
				NxtEnd = BegPnt
			Else
				NxtEnd = PrcPln.GetPoint3dAt(SegInd)
			End If
			If PrvBlg = 0 Then
				AllStr = CType(VarDic("LinSeg"), String)
				AllStr = AllStr.Replace("[NorAzi]", SpecDmsAng(Azimuth(CurEnd, NxtEnd), CType(VarDic("PrcAng"), Integer)))
				AllStr = AllStr.Replace("[SouAzi]", SpecDmsAng(AzimuthSouth(Azimuth(CurEnd, NxtEnd)), CType(VarDic("PrcAng"), Integer)))
				AllStr = AllStr.Replace("[Bearing]", SpecBearing(Azimuth(CurEnd, NxtEnd), CType(VarDic("PrcAng"), Integer)))
				AllStr = AllStr.Replace("[CallNum]", Format(SegInd, "0"))
				AllStr = AllStr.Replace("[CardMaj]", Cardinal(Azimuth(CurEnd, NxtEnd), False))
				AllStr = AllStr.Replace("[CardMin]", Cardinal(Azimuth(CurEnd, NxtEnd), True))
				AllStr = AllStr.Replace("[Distance]", SpecFormat(Distance(CurEnd, NxtEnd, False), DisMsk, CType(VarDic("WrdDis"), Boolean)))
				AllStr = AllStr.Replace("[DistanceW]", SpecFormat(Distance(CurEnd, NxtEnd, False), DisMsk, True))
				' 3.280839895013123 is feet per meter, so the F token multiplies the drawing
				' distance and the M token divides it.
				AllStr = AllStr.Replace("[DistanceF]", SpecFormat(Distance(CurEnd, NxtEnd, False) * 3.280839895013123, DisMsk, CType(VarDic("WrdDis"), Boolean)))
				AllStr = AllStr.Replace("[DistanceM]", SpecFormat(Distance(CurEnd, NxtEnd, False) / 3.280839895013123, DisMsk, CType(VarDic("WrdDis"), Boolean)))
				If AllStr.Contains("[PassPnts]") Then
					Dim OutStr As String = ""
					Dim InsStr As String = CType(VarDic("PasStr"), String)
					Dim AziVal As Double = Azimuth(CurEnd, NxtEnd)
					Dim DisVal As Double = Distance(CurEnd, NxtEnd, False)
					Dim DesDic As New SortedDictionary(Of Double, String)
					' A point counts as passed when its azimuth from the call's start matches the
					' call's azimuth to 1e-8 and it lies closer than the call's end. The sorted
					' keys are distances from the start, so points appear in travel order.
					For RowInd As Integer = 0 To DesCol.Count - 1
						Dim CurPnt As New Point3d(DesCol(RowInd).LocEas, DesCol(RowInd).LocNor, 0.0)
						Dim PntAzi As Double = Azimuth(CurEnd, CurPnt)
						Dim PntDis As Double = Distance(CurEnd, CurPnt, False)
						If FuzzEqual(PntAzi, AziVal, 0.00000001) AndAlso PntDis < DisVal Then
							' Two points at the same distance would collide as keys, so the later
							' one is nudged by 1e-8 until its key is unique.
							While DesDic.ContainsKey(PntDis)
								PntDis += 0.00000001
							End While
							DesDic.Add(PntDis, DesCol(RowInd).DesStr)
						End If
					Next
					' PasStr is split at its first " a ": the part before it opens the list once,
					' and the rest, stripped of ")", is repeated per point. Example: "(passing a
					' {PntDesc} at {Distance})" with two points gives "(passing a X at 12.5, a Y
					' at 40)".
					Dim ValInd As Integer = InsStr.IndexOf(" a ")
					Dim PreStr As String = InsStr.Substring(0, ValInd).Trim
					Dim PstStr As String = InsStr.Substring(ValInd).Trim.Replace(")", "")
					' With no passed points, the token is replaced with an empty string.
					If DesDic.Count > 0 Then
						OutStr = PreStr
						Dim ValCnt As Integer = 0
						For Each PntVal As KeyValuePair(Of Double, String) In DesDic
							Dim PnpStr As String = PstStr
							PnpStr = PnpStr.Replace("{Distance}", SpecFormat(PntVal.Key, DisMsk, CType(VarDic("WrdDis"), Boolean)))
							PnpStr = PnpStr.Replace("{PntDesc}", PntVal.Value)
							OutStr &= " " & PnpStr
							If DesDic.Count > 1 And ValCnt < (DesDic.Count - 1) Then OutStr &= ","
							ValCnt += 1
						Next
						If InsStr.EndsWith(")") Then OutStr &= ")"
					End If
					AllStr = AllStr.Replace("[PassPnts]", OutStr)
				End If

				If PriBnd Then
					Dim BegBrg As String
					BegBrg = FmtBearing(Azimuth(CurEnd, NxtEnd), 0, 1)
					Dim LinDis As String
					LinDis = Format(Distance(CurEnd, NxtEnd, False), DisMsk)
					Dim LinCal As String
					' Each call becomes a traverse record from point SegInd to SegInd+1, with its
					' bearing and horizontal distance.
					LinCal = "TR,OP" & Format(SegInd, "0") & ",FP" & Format(SegInd + 1, "0") & ",BR" & BegBrg & ",VA0,HD" & LinDis & ",--Line Call"
					TotClo &= vbNewLine & LinCal
					PrvBrg = FmtBearing(Azimuth(CurEnd, NxtEnd), 0, 0)
					LinDis = Format(Distance(CurEnd, NxtEnd, False), DisMsk)
					' The traverse position is advanced with the formatted bearing and the rounded
					' distance, so the closure reflects the precision the description actually
					' prints.
					SegDis = ToDouble(LinDis)
					TotDis += SegDis
					TrvPnt = PntPolar(TrvPnt, Brg2Az(PrvBrg), SegDis, Double.MinValue)
				End If

				' A line resets the curve state, so the next arc is tested against this line
				' rather than an earlier centre.
				TanBeg = 0
				TanFnd = False
			Else
				Using PrcCrv As New GenCurve(CurEnd, NxtEnd, PrvBlg)

					Dim IntFnd As Boolean = CType(VarDic("PoiChk"), Boolean)
					' TanTol is read as seconds and turned into degrees. Example: 5 gives about
					' 0.00139 degrees.
					Dim Msk As Double = CDbl(VarDic("TanTol") / 3600.0)
					If EndPnt.Y = -999999999 And EndPnt.X = -999999999 Then
						' An opening arc of an open polyline has no call before it, so the tangent
						' template is used with the word tangent replaced by a bold placeholder.
						AllStr = VarDic("CrvTan").Replace("tangent", "<b>???????</b>")
					Else
						Dim TanCen As Double
						Dim TanInt As Double
						Dim TanEnd As Double
						Dim MidTan As Boolean
						MidTan = False

						If TanFnd Then
							' When the previous call was an arc, the two centers and the shared
							' point in line (0 or 180 degrees) count as tangent.
							TanCen = Math.Abs(AngleInt(CurEnd, PrvCen, PrcCrv.CenPnt))
							For MidAng As Double = 0.0 To 360.0 Step 180.0
								If FuzzEqual(TanCen, MidAng, Msk) Then MidTan = True
							Next
						Else
							' After a line, the arc is tangent if the previous start, the shared
							' point and the arc's intersection point lie straight (when PoiChk is
							' set), or else if the radius at the shared point is square to the
							' line (90 or 270 degrees).
							If IntFnd Then
								TanInt = Math.Abs(AngleInt(CurEnd, EndPnt, PrcCrv.IntPnt))
								If FuzzEqual(TanInt, 180.0, Msk) Then MidTan = True
							End If
							If MidTan = False Then
								TanEnd = Math.Abs(AngleInt(CurEnd, EndPnt, PrcCrv.CenPnt))
								If FuzzEqual(TanEnd, 90.0, Msk) Then MidTan = True
								If FuzzEqual(TanEnd, 270.0, Msk) Then MidTan = True
							End If
						End If

						If MidTan Then
							' A tangent arc whose bulge sign differs from the previous call's is
							' written as a reverse curve. A tangent arc after another arc is
							' compound; after a line it is plain tangent.
							If SignCompare(PrvBlg, TanBeg) = False Then
								AllStr = CType(VarDic("CrvRev"), String)
							Else
								If TanFnd AndAlso MidTan Then
									AllStr = CType(VarDic("CrvCom"), String)
								Else
									AllStr = CType(VarDic("CrvTan"), String)
								End If
							End If
						Else
							AllStr = CType(VarDic("CrvNon"), String)
						End If
					End If

					AllStr = AllStr.Replace("[CallNum]", Format(SegInd, "0"))
					AllStr = AllStr.Replace("[CardMaj]", Cardinal(PrcCrv.ChdAzi, False))
					AllStr = AllStr.Replace("[CardMin]", Cardinal(PrcCrv.ChdAzi, True))
					AllStr = AllStr.Replace("[CenNorth]", SpecFormat(PrcCrv.CenPnt.Y, CrdMsk, CType(VarDic("WrdCrd"), Boolean)))
					AllStr = AllStr.Replace("[CenEast]", SpecFormat(PrcCrv.CenPnt.X, CrdMsk, CType(VarDic("WrdCrd"), Boolean)))
					AllStr = AllStr.Replace("[IntNorth]", SpecFormat(PrcCrv.IntPnt.Y, CrdMsk, CType(VarDic("WrdCrd"), Boolean)))
					AllStr = AllStr.Replace("[IntEast]", SpecFormat(PrcCrv.IntPnt.X, CrdMsk, CType(VarDic("WrdCrd"), Boolean)))
					AllStr = AllStr.Replace("[ArcLength]", SpecFormat(PrcCrv.ArcLen, DisMsk, CType(VarDic("WrdDis"), Boolean)))
					AllStr = AllStr.Replace("[ArcLengthF]", SpecFormat(PrcCrv.ArcLen * 3.280839895013123, DisMsk, CType(VarDic("WrdDis"), Boolean)))
					AllStr = AllStr.Replace("[ArcLengthM]", SpecFormat(PrcCrv.ArcLen / 3.280839895013123, DisMsk, CType(VarDic("WrdDis"), Boolean)))
					AllStr = AllStr.Replace("[ArcLengthW]", SpecFormat(PrcCrv.ArcLen, DisMsk, True))
					AllStr = AllStr.Replace("[BrgBegInt]", SpecBearing(Azimuth(PrcCrv.BegPnt, PrcCrv.IntPnt), CType(VarDic("PrcAng"), Integer)))
					AllStr = AllStr.Replace("[BrgIntEnd]", SpecBearing(Azimuth(PrcCrv.IntPnt, PrcCrv.EndPnt), CType(VarDic("PrcAng"), Integer)))
					AllStr = AllStr.Replace("[BrgCenBeg]", SpecBearing(Azimuth(PrcCrv.CenPnt, CurEnd), CType(VarDic("PrcAng"), Integer)))
					AllStr = AllStr.Replace("[BrgBegCen]", SpecBearing(Azimuth(CurEnd, PrcCrv.CenPnt), CType(VarDic("PrcAng"), Integer)))
					AllStr = AllStr.Replace("[BrgCenEnd]", SpecBearing(Azimuth(PrcCrv.CenPnt, NxtEnd), CType(VarDic("PrcAng"), Integer)))
					AllStr = AllStr.Replace("[ChordBrg]", SpecBearing(PrcCrv.ChdAzi, CType(VarDic("PrcAng"), Integer)))
					AllStr = AllStr.Replace("[ChordDis]", SpecFormat(PrcCrv.ChdDis, DisMsk, CType(VarDic("WrdDis"), Boolean)))
					AllStr = AllStr.Replace("[ChordDisF]", SpecFormat(PrcCrv.ChdDis * 3.280839895013123, DisMsk, CType(VarDic("WrdDis"), Boolean)))
					AllStr = AllStr.Replace("[ChordDisM]", SpecFormat(PrcCrv.ChdDis / 3.280839895013123, DisMsk, CType(VarDic("WrdDis"), Boolean)))
					AllStr = AllStr.Replace("[ChordNor]", SpecDmsAng(PrcCrv.ChdAzi, CType(VarDic("PrcAng"), Integer)))
					AllStr = AllStr.Replace("[ChordSou]", SpecDmsAng(AzimuthSouth(PrcCrv.ChdAzi), CType(VarDic("PrcAng"), Integer)))
					AllStr = AllStr.Replace("[ConcDir]", SpecBearing(Azimuth(PrcCrv.ArcMid, PrcCrv.CenPnt), CType(VarDic("PrcAng"), Integer)))
					AllStr = AllStr.Replace("[ConcCardMaj]", Cardinal(Azimuth(PrcCrv.ArcMid, PrcCrv.CenPnt), False))
					AllStr = AllStr.Replace("[ConcCardMin]", Cardinal(Azimuth(PrcCrv.ArcMid, PrcCrv.CenPnt), True))
					AllStr = AllStr.Replace("[External]", SpecFormat(PrcCrv.ExtDis, DisMsk, CType(VarDic("WrdDis"), Boolean)))
					AllStr = AllStr.Replace("[IntAngle]", SpecDmsAng(Rad2Deg(PrcCrv.IntAng), CType(VarDic("PrcAng"), Integer)))
					AllStr = AllStr.Replace("[MidOrd]", SpecFormat(PrcCrv.MidOrd, DisMsk, CType(VarDic("WrdDis"), Boolean)))
					AllStr = AllStr.Replace("[NorBegCen]", SpecDmsAng(Azimuth(CurEnd, PrcCrv.CenPnt), CType(VarDic("PrcAng"), Integer)))
					AllStr = AllStr.Replace("[NorCenEnd]", SpecDmsAng(Azimuth(PrcCrv.CenPnt, NxtEnd), CType(VarDic("PrcAng"), Integer)))
					AllStr = AllStr.Replace("[Radius]", SpecFormat(PrcCrv.Radius, DisMsk, CType(VarDic("WrdDis"), Boolean)))
					AllStr = AllStr.Replace("[RadiusF]", SpecFormat(PrcCrv.Radius * 3.280839895013123, DisMsk, CType(VarDic("WrdDis"), Boolean)))
					AllStr = AllStr.Replace("[RadiusM]", SpecFormat(PrcCrv.Radius / 3.280839895013123, DisMsk, CType(VarDic("WrdDis"), Boolean)))
					AllStr = AllStr.Replace("[RadiusW]", SpecFormat(PrcCrv.Radius, DisMsk, True))
					' Uses the same sign test as the reverse-curve choice.
					AllStr = AllStr.Replace("[RevNon]", CType(IIf(SignCompare(PrvBlg, TanBeg) = False, "reverse", ""), String))
					AllStr = AllStr.Replace("[SouBegCen]", SpecDmsAng(AzimuthSouth(Azimuth(CurEnd, PrcCrv.CenPnt)), CType(VarDic("PrcAng"), Integer)))
					AllStr = AllStr.Replace("[SouCenEnd]", SpecDmsAng(AzimuthSouth(Azimuth(PrcCrv.CenPnt, NxtEnd)), CType(VarDic("PrcAng"), Integer)))
					AllStr = AllStr.Replace("[Tangent]", SpecFormat(PrcCrv.TanLen, DisMsk, CType(VarDic("WrdDis"), Boolean)))
					' A negative bulge runs clockwise, which is reported as turning right.
					AllStr = AllStr.Replace("[TurningLR]", CType(IIf(PrvBlg < 0, "right", "left"), String))
					If PriBnd Then
						Dim BegBrg As String
						BegBrg = FmtBearing(Azimuth(CurEnd, NxtEnd), 0, 1)
						Dim ChdDis As String
						ChdDis = Format(Distance(CurEnd, NxtEnd, False), DisMsk)
						Dim LinCal As String
						' An arc enters the traverse as its chord, so the closure runs along
						' chords rather than arc lengths.
						LinCal = "TR,OP" & Format(SegInd, "0") & ",FP" & Format(SegInd + 1, "0") & ",BR" & BegBrg & ",VA0,HD" & ChdDis & ",--Chord Call"
						TotClo &= vbNewLine & LinCal
						PrvBrg = FmtBearing(Azimuth(CurEnd, NxtEnd), 0, 0)
						ChdDis = Format(Distance(CurEnd, NxtEnd, False), DisMsk)
						SegDis = ToDouble(ChdDis)
						TotDis += ToDouble(ChdDis)
						TrvPnt = PntPolar(TrvPnt, Brg2Az(PrvBrg), SegDis, Double.MinValue)
					End If
					' This call's centre and bulge become the previous-curve state for the next
					' call.
					PrvCen = PrcCrv.CenPnt
					TanBeg = PrvBlg
					TanFnd = True
				End Using
			End If

			' Shift the call window forward: the old start becomes EndPnt and this call's end
			' becomes the next start.
			EndPnt = CurEnd
			CurEnd = NxtEnd
			' On the closing call of a closed polyline, a non-empty EndStr replaces or extends the
			' ending wording, so the point lookup below is skipped for it.
			If SegInd = (ClsNum - 1) And PrcPln.Closed Then
				If IsValid(VarDic("EndStr").ToString) Then
					If InStr(AllStr, "[PntDesc]") > 0 Then
						AllStr = AllStr.Replace("[PntDesc]", CStr(VarDic("EndStr")))
						' EndStr already names the point, so the article before it is dropped.
						AllStr = AllStr.Replace("to a", "to")
						If CStr(VarDic("EndStr")).EndsWith(".") AndAlso AllStr.EndsWith(";") Then AllStr = AllStr.TrimEnd(";"c)
					Else
						If AllStr.EndsWith(";") Then
							If VarDic("EndStr").ToUpper.Trim.StartsWith("TO") Then AllStr = Mid(AllStr, 1, Len(AllStr) - 1) & " " & VarDic("EndStr") Else AllStr = Mid(AllStr, 1, Len(AllStr) - 1) & " to " & VarDic("EndStr")
						Else
							AllStr &= " to " & VarDic("EndStr")
						End If
					End If
					If AliLst.SelectedIndex > -1 Then
						' With an alignment selected, everything after EndStr is cut, dropping any
						' alignment wording that follows it.
						Dim PosVal As Integer = AllStr.IndexOf(VarDic("EndStr"))
						If PosVal > 0 Then
							PosVal += VarDic("EndStr").Length
							AllStr = AllStr.Substring(0, PosVal)
						End If
					End If
				End If
			End If
			' Every call fills the tokens of the point it ends at. For the closing call that is the point
			' of beginning, and its description is looked up there only when EndStr is empty.
			Dim PntPos As Point3d = CurEnd
			AllStr = AllStr.Replace("[PntNorth]", SpecFormat(PntPos.Y, CrdMsk, CType(VarDic("WrdCrd"), Boolean)))
			AllStr = AllStr.Replace("[PntEast]", SpecFormat(PntPos.X, CrdMsk, CType(VarDic("WrdCrd"), Boolean)))
			If InStr(AllStr, "[PntDesc]") > 0 Then
				Dim PntDes As String
				PntDes = GetPointDes(PntPos.Y, PntPos.X, CType(VarDic("DesRad"), Double))
				AllStr = AllStr.Replace("[PntDesc]", ToCase(PntDes, CType(VarDic("DesCas"), SupExtStrings.CaseMethod)))
			End If
			If AliLst.SelectedIndex > -1 Then
				Dim PntSta As Double
				Dim PntOff As Double
				Dim AliObj As ObjectId = GetObjectId(AliLst.Text)
				If StationOffset(AliObj, PntPos.Y, PntPos.X, PntSta, PntOff) Then
					Dim GooOut As Boolean = CType(IIf(Convert.ToDouble(TolVal.Value) > 0.0 AndAlso Math.Abs(PntOff) > Convert.ToDouble(TolVal.Value), False, True), Boolean)
					If GooOut Then
						AllStr = AllStr.Replace("[AliName]", CType(IIf(AliLst.Text.Contains("|"), AliLst.Text.Substring(AliLst.Text.IndexOf("|") + 2), AliLst.Text), String))
						AllStr = AllStr.Replace("[AliSide]", CType(IIf(PntOff < 0, "left", "right"), String))
						AllStr = AllStr.Replace("[AliStation]", Format(PntSta, AliStaFmt))
						AllStr = AllStr.Replace("[AliOffset]", Format(PntOff, DisMsk))
						AllStr = AllStr.Replace("{", "").Replace("}", "")
					Else
						If AllStr.Contains("{") AndAlso AllStr.Contains("}") Then AllStr = Extract(AllStr, "{", "}")
					End If
				End If
			End If

			' LinBrk is the number of <br> breaks placed before each call; zero joins the calls
			' with a single space.
			If VarDic("LinBrk") > 0 Then
				For SegBrk As Short = 1 To CType(VarDic("LinBrk"), Short)
					PrcStr &= "<br>"
				Next
				PrcStr &= AllStr
			Else
				PrcStr &= " " & AllStr
			End If
		Next


		If PriBnd Then
			' RawOpt 1 sends the traverse to the clipboard and RawOpt 2 writes it to an RW5 file
			' named after the active drawing; other values write nothing.
			Select Case VarDic("RawOpt")
				Case 1
					TotClo &= vbNewLine
					' A batch (PrcClo off) keeps every parcel's traverse, one after another.
					My.Computer.Clipboard.SetText(If(PrcClo, "", My.Computer.Clipboard.GetText) & TotClo)
				Case 2
					Dim RawFil As String = Path.ChangeExtension(DwgFull(ActEdt), ".RW5")
					' Without PrcClo the file is appended to, so a batch collects every parcel in
					' one file.
					Using RawWri As New StreamWriter(RawFil, Not PrcClo, System.Text.Encoding.Default)
						RawWri.WriteLine(TotClo)
						RawWri.Close()
					End Using
			End Select

			If PrcClo Then
				Dim CloVal As New List(Of String)
				' Closure values in order: north and east misclosure, its direction, its length,
				' the total traversed distance and the precision ratio.
				CloVal.Add(Math.Abs(TrvPnt.Y - PobPnt.Y).ToString("0.000000"))
				CloVal.Add(Math.Abs(TrvPnt.X - PobPnt.X).ToString("0.000000"))
				CloVal.Add(FmtDmsAng(Azimuth(TrvPnt, PobPnt), CInt(VarDic("PrcAng"))))
				Dim RawDis As Double
				RawDis = Distance(TrvPnt, PobPnt, False)
				CloVal.Add(RawDis.ToString("0.000000"))
				CloVal.Add(TotDis.ToString("0.000"))
				' Precision is total distance over misclosure. Example: 1000 over 0.02 gives
				' 1/50000; zero misclosure stays 1/Infinity, and ratios above one million show as
				' 1/1000000+.
				Dim ClsPre As String = "1/Infinity"
				If RawDis > 0.0 Then
					Dim ClsVal As Double = TotDis / RawDis
					If ClsVal > 1000000 Then ClsPre = "1/1000000+" Else ClsPre = "1/" & ClsVal.ToString("0")
				End If
				CloVal.Add(ClsPre)
				ClosureFill(CloVal)
				CloLyo.ResumeLayout()
			End If
		End If

		' Parcel tokens are filled last, so they may appear in any template.
		PrcStr = PrcStr.Replace("[ParName]", ParNam)
		PrcStr = PrcStr.Replace("[ParDesc]", ParDes)
		PrcStr = PrcStr.Replace("&nbsp;", " ")
		PrcStr = PrcStr.Replace("  ", " ")
		Dim MakeList As List(Of String)
		MakeList = CharList(PrcStr, True)
		' When a case method is set, it is applied to the entire finished text.
		If VarDic("DesCas") > 0 Then
			PrcStr = ToCase(PrcStr, CType(VarDic("DesCas"), SupExtStrings.CaseMethod))
		End If
		Dim WordList As List(Of String)
		WordList = CharList(PrcStr, True)
		' The closure panel stays usable only while closure is on.
		Me.CloLyo.Enabled = PrcClo
		DoEvents()
		Return PrcStr
	End Function

End Class
