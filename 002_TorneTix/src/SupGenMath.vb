Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Public Module SupGenMath
    ''' <summary>
    ''' Degrees swept about HubPnt from AngPt1 to AngPt2, in 0 to under 360. Example: azimuths 350
    ''' and 10 give 20 clockwise and 340 counterclockwise. Equal azimuths give 0.
    ''' </summary>
    Public Function Angle3P(ByVal HubPnt As Point3d, ByVal AngPt1 As Point3d, ByVal AngPt2 As Point3d, ByVal ClkWis As Boolean) As Double
        Dim AziOne As Double = SupGenMath.Azimuth(HubPnt, AngPt1)
        Dim AziTwo As Double = SupGenMath.Azimuth(HubPnt, AngPt2)
        Dim RetAng As Double

        If ClkWis Then
            If AziTwo < AziOne Then AziTwo += 360
            RetAng = AziTwo - AziOne
        Else
            If AziTwo > AziOne Then AziOne += 360
            RetAng = AziOne - AziTwo
        End If

        Angle3P = RetAng
    End Function

    ''' <summary>
    ''' Interior angle at HubPnt in degrees (0 to 180), found by the law of cosines on plan
    ''' distances. Example: hub (0,0) with (3,0) and (0,4) has sides 3, 4 and 5, so the cosine is 0
    ''' and the angle 90. Both points must differ from HubPnt, because their distances are divisors.
    ''' </summary>
    Public Function AngleInt(ByVal HubPnt As Point3d, ByVal AngPt1 As Point3d, ByVal AngPt2 As Point3d) As Double
        Dim BasDis As Double = Distance(HubPnt, AngPt2, False)
        Dim ChkDis As Double = Distance(AngPt1, AngPt2, False)
        Dim ThrDis As Double = Distance(HubPnt, AngPt1, False)
        Dim RetAng As Double = SupGenMath.ArcCosine((ChkDis ^ 2 - BasDis ^ 2 - ThrDis ^ 2) / (-2 * BasDis * ThrDis))

        Return SupGenDouble.ToDegrees(RetAng)
    End Function

    ''' <summary>
    ''' Plan angle in radians, counterclockwise from +X, in 0..2pi. Atan covers only a half turn, so
    ''' leftward points get pi added and other negative results get 2pi. Example: (0,0) to (-1,-1)
    ''' gives pi/4 + pi = 5pi/4. Identical points give 3pi/2.
    ''' </summary>
    Public Function AngleMath(ByVal BegPnt As Point3d, ByVal EndPnt As Point3d) As Double
        Dim RetAng As Double

        If BegPnt.X = EndPnt.X Then
            If BegPnt.Y < EndPnt.Y Then
                RetAng = Math.PI / 2
            Else
                RetAng = (3 / 2) * Math.PI
            End If
        Else
            RetAng = Math.Atan((EndPnt.Y - BegPnt.Y) / (EndPnt.X - BegPnt.X))
            If BegPnt.X > EndPnt.X Then
                RetAng = Math.PI + RetAng
            ElseIf RetAng < 0 Then
                RetAng = 2 * Math.PI + RetAng
            End If
        End If

        Return RetAng
    End Function

    ''' <summary>
    ''' Same rules as the Point3d overload; keep the two in step.
    ''' </summary>
    Public Function AngleMath(ByVal X1 As Double, ByVal Y1 As Double, ByVal X2 As Double, ByVal Y2 As Double) As Double
        Dim RetAng As Double = 0

        If X1 = X2 Then
            If Y1 < Y2 Then
                RetAng = Math.PI / 2
            Else
                RetAng = (3 / 2) * Math.PI
            End If
        Else
            RetAng = Math.Atan((Y2 - Y1) / (X2 - X1))
            If X1 > X2 Then
                RetAng = Math.PI + RetAng
            ElseIf RetAng < 0 Then
                RetAng = 2 * Math.PI + RetAng
            End If
        End If

        Return RetAng
    End Function

    ''' <summary>
    ''' Uses acos(x) = atan(-x / sqrt(1 - x^2)) + pi/2, where 2*atan(1) is pi/2. Inputs within 1e-8
    ''' of 1 or -1 are pulled just inside so the root is not zero, which makes the result near, not
    ''' exactly, 0 or pi. Inputs further outside -1..1 give NaN.
    ''' </summary>
    Public Function ArcCosine(ByVal InVal As Double) As Double
        If SupGenDouble.FuzzEqual(InVal, 1, 0.00000001) Then
            InVal = 0.999999999999999
        ElseIf SupGenDouble.FuzzEqual(InVal, -1, 0.00000001) Then
            InVal = -0.999999999999999
        End If
        ArcCosine = Math.Atan(-InVal / Math.Sqrt(-InVal * InVal + 1)) + 2 * Math.Atan(1)
    End Function

    Public Function ArcSin(ByVal InVal As Double) As Double
        ' At |InVal| = 1 the root is zero, and the check below replaces the division.
        Dim TanVal As Double = Math.Sqrt(-InVal * InVal + 1)
        If Math.Abs(TanVal) = 0 Then
            Return If(InVal < 0, -Math.PI / 2, Math.PI / 2)
        Else
            Return Math.Atan(InVal / TanVal)
        End If
    End Function

    ''' <summary>
    ''' Degrees clockwise from north (+Y), in 0..360; 57.2957... is 180/pi. Coincident points return
    ''' 0. Example: dx -1 and dy 1 give 90 + 45 + 180 = 315.
    ''' </summary>
    Public Function Azimuth(ByVal Point1 As Point3d, ByVal Point2 As Point3d) As Double
        Dim RetAzi As Double = 0
        Dim ChkXVal As Double = Point2.X - Point1.X
        Dim ChkYVal As Double = Point2.Y - Point1.Y

        If ChkYVal <> 0 Then
            If ChkXVal <> 0 Then
                RetAzi = (90 - (Math.Atan(ChkYVal / ChkXVal) * 57.29577951308232)) ' If the difference IS NOT ZERO in either the 'X' or Y'.
                If ChkXVal < 0 Then RetAzi = RetAzi + 180
            ElseIf ChkYVal > 0 And ChkXVal = 0 Then
                RetAzi = 0 ' If it's zero in the 'X' and bigger in the 'Y'.
            ElseIf ChkYVal < 0 And ChkXVal = 0 Then
                RetAzi = 180 ' If it's zero in the 'X' and smaller in the 'Y'.
            End If
        ElseIf ChkYVal = 0 Then
            If ChkXVal < 0 Then
                RetAzi = 270 ' If it's smaller in the 'X' and zero in the 'Y'.
            ElseIf ChkXVal > 0 Then
                RetAzi = 90 ' If it's bigger in the 'X' and zero in the 'Y'.
            End If
        End If
        Return RetAzi
    End Function

    ''' <summary>
    ''' Only one 360 is removed, so input must lie in 0..720; anything else, negatives included,
    ''' returns 0. Example: 135 gives 2pi - 45 degrees = 7pi/4.
    ''' </summary>
    Public Function Azimuth2Math(ByVal OrgAzi As Double) As Double
        Dim RetAng As Double

        If OrgAzi > 360 Then OrgAzi = OrgAzi - 360

        If OrgAzi = 0 Then
            RetAng = Math.PI / 2 - 0 * Math.PI / 180
        ElseIf OrgAzi > 0 AndAlso OrgAzi < 90 Then
            RetAng = Math.PI / 2 - Deg2Rad(OrgAzi)
        ElseIf OrgAzi = 90 Then
            RetAng = 0
        ElseIf OrgAzi > 90 AndAlso OrgAzi < 180 Then
            RetAng = Math.PI * 2 - Deg2Rad(OrgAzi - 90)
        ElseIf OrgAzi = 180 Then
            RetAng = Math.PI * 1.5
        ElseIf OrgAzi > 180 And OrgAzi < 270 Then
            RetAng = Math.PI + Deg2Rad(270 - OrgAzi)
        ElseIf OrgAzi = 270 Then
            RetAng = Math.PI
        ElseIf OrgAzi > 270 And OrgAzi < 360 Then
            RetAng = Math.PI - Deg2Rad(OrgAzi - 270)
        ElseIf OrgAzi = 360 Then
            RetAng = Math.PI / 2
        End If

        Return RetAng
    End Function

    ''' <summary>
    ''' Positive values reduce into (0, 360], so 720 gives 360. Negatives get a single 360 added, so
    ''' only -360..0 lands in range; -30 gives 330.
    ''' </summary>
    Public Function AzimuthNormal(ByVal ChkVal As Double) As Double
        If ChkVal > 0 Then
            While ChkVal > 360
                ChkVal = ChkVal - 360
            End While
        ElseIf ChkVal < 0 Then
            ChkVal = 360 - Math.Abs(ChkVal)
        End If
        Return ChkVal
    End Function

    Public Function AzimuthSouth(ByVal NorAzi As Double) As Double
        Dim RetAzi As Double = NorAzi + 180
        If RetAzi >= 360 Then
            RetAzi = RetAzi - 360
        End If

        Return RetAzi
    End Function

    ''' <summary>
    ''' ClkWis False bisects the clockwise sweep from BakPnt to ForPnt, and True the
    ''' counterclockwise one. The half angle is added to the azimuth that sweep starts from when
    ''' read clockwise. Example: BakPnt at azimuth 0 and ForPnt at 90 give 45 for False and 90 +
    ''' 270/2 = 225 for True.
    ''' </summary>
    Public Function AzimuthMiddle(ByVal HubPnt As Point3d, ByVal BakPnt As Point3d, ByVal ForPnt As Point3d, ByVal ClkWis As Boolean) As Double
        Dim RetAng As Double = -1
        Dim BakAzi As Double = Azimuth(HubPnt, BakPnt)
        Dim ForAzi As Double = Azimuth(HubPnt, ForPnt)
        Dim HalfAng As Double = Angle3P(HubPnt, BakPnt, ForPnt, Not ClkWis)

        If ClkWis Then
            RetAng = AzimuthNormal(SupGenDouble.Add(ForAzi, SupGenDouble.DivideBy(HalfAng, 2)))
        Else
            RetAng = AzimuthNormal(SupGenDouble.Add(BakAzi, SupGenDouble.DivideBy(HalfAng, 2)))
        End If

        Return RetAng
    End Function


    ''' <summary>
    ''' Angles are in radians, and the bulge is the tangent of a quarter of the counterclockwise
    ''' sweep, negated when ClkWis is set. A start above the end moves back a full turn (8*atan(1) =
    ''' 2pi). Example: start 3pi/2 and end pi/2 give sweep pi and bulge 1.
    ''' </summary>
    Public Function BulgeFromAngles(ByVal StartAngle As Double, ByVal EndAngle As Double, ByVal ClkWis As Boolean) As Double
        Dim RetBul As Double = 0
        Dim ChkAng As Double

        If StartAngle > EndAngle Then
            ChkAng = StartAngle - 8 * Math.Atan(1)
        Else
            ChkAng = StartAngle
        End If

        RetBul = Math.Tan((EndAngle - ChkAng) / 4)

        If ClkWis Then RetBul = (-RetBul)
        Return RetBul
    End Function

    Public Function Deg2Rad(ByVal InVal As Double) As Double
        If InVal = 0 Then Return 0
        Return Math.PI * (InVal / 180)
    End Function

    Public Function Distance(ByVal Point1 As Point3d, ByVal Point2 As Point3d, Optional ByVal Use3D As Boolean = False) As Double
        Dim DifX As Double = Point2.X - Point1.X
        Dim DifY As Double = Point2.Y - Point1.Y

        If Not Use3D Then
            Return Math.Sqrt(DifY * DifY + DifX * DifX)
        Else
            Dim DifZ As Double = Point2.Z - Point1.Z
            Return Math.Sqrt(DifY * DifY + DifX * DifX + DifZ * DifZ)
        End If
    End Function

    ''' <summary>
    ''' Arc length for a polyline bulge: the included angle is 4*atan|b| and the radius is half the
    ''' chord over sin(2*atan|b|). Example: chord 10 and bulge 1 give angle pi, radius 5 and length
    ''' about 15.708. A zero bulge returns the chord. A numeric third argument selects this
    ''' overload; a Boolean selects the plain distance.
    ''' </summary>
    Public Function Distance(Point1 As Point3d, ByVal Point2 As Point3d, ByVal BulFac As Double) As Double
        Dim RetDis As Double

        Dim DifX As Double = Point2.X - Point1.X
        Dim DifY As Double = Point2.Y - Point1.Y
        RetDis = Math.Sqrt(DifY * DifY + DifX * DifX)
        If BulFac <> 0 Then
            Dim IntAng As Double = Math.Atan(Math.Abs(BulFac)) * 4
            Dim BulRad As Double = Math.Abs((RetDis * 0.5) / (Math.Sin(Math.Atan(Math.Abs(BulFac)) * 2)))
            RetDis = Math.Abs(IntAng * BulRad)
        End If

        Return RetDis
    End Function

    ''' <summary>
    ''' Example: a rise of 2 over 50 in plan gives 4. A zero plan length returns 0.
    ''' </summary>
    Public Function GradePerc(ByVal BegPnt As Point3d, ByVal EndPnt As Point3d) As Double
        Dim PercGra As Double = 0
        Dim ElvDif As Double = EndPnt.Z - BegPnt.Z
        Dim HorDis As Double = Distance(BegPnt, EndPnt)

        If HorDis <> 0 Then
            PercGra = (ElvDif / HorDis) * 100
        Else
            PercGra = 0
        End If
        Return PercGra
    End Function

    ''' <summary>
    ''' Only one 2pi is added to negatives, so input must lie in -2pi..2pi; anything else returns 0.
    ''' Example: 3pi/4 gives 360 - 45 = 315.
    ''' </summary>
    Public Function Math2Azimuth(ByVal MthAng As Double) As Double
        Dim RetAng As Double

        If MthAng < 0 Then
            MthAng = 2 * Math.PI + MthAng
        End If

        If MthAng = 0 Then
            RetAng = 90 - 0 * 180 / Math.PI
        ElseIf MthAng > 0 And MthAng < Math.PI / 2 Then
            RetAng = 90 - SupGenConvert.Rad2Deg(MthAng)
        ElseIf MthAng = Math.PI / 2 Then
            RetAng = 0
        ElseIf MthAng > Math.PI / 2 And MthAng < Math.PI Then
            RetAng = 360 - (SupGenConvert.Rad2Deg(MthAng) - 90)
        ElseIf MthAng = Math.PI Then
            RetAng = 180 + (180 - 90)
        ElseIf MthAng > Math.PI And MthAng < Math.PI * (3 / 2) Then
            RetAng = 270 - (SupGenConvert.Rad2Deg(MthAng) - 180)
        ElseIf MthAng = Math.PI * (3 / 2) Then
            RetAng = 180
        ElseIf MthAng > Math.PI * (3 / 2) And MthAng < Math.PI * 2 Then
            RetAng = 180 - (SupGenConvert.Rad2Deg(MthAng) - 270)
        ElseIf MthAng = Math.PI * 2 Then
            RetAng = 90
        End If
        Return RetAng
    End Function

    Public Function AngleNormalize(ByVal ChkAng As Double)
        If ChkAng > 0 Then
            While ChkAng > 360
                ChkAng = ChkAng - 360
            End While
        ElseIf ChkAng < 0 Then
            ChkAng = 360 - Math.Abs(ChkAng)
        End If
        Return ChkAng
    End Function

    ''' <summary>
    ''' Each axis must differ by strictly less than ErrDis, which is a box test rather than a
    ''' distance. With ErrDis 0 nothing is equal.
    ''' </summary>
    Public Function PntEqual(ByVal ChkPt1 As Point3d, ByVal ChkPt2 As Point3d, ByVal ConElv As Boolean, Optional ByVal ErrDis As Double = 0.00000001) As Boolean
        Dim RetVal As Boolean

        If Math.Abs(ChkPt1.X - ChkPt2.X) < ErrDis Then
            If Math.Abs(ChkPt1.Y - ChkPt2.Y) < ErrDis Then
                If ConElv Then
                    If Math.Abs(ChkPt1.Z - ChkPt2.Z) < ErrDis Then
                        RetVal = True
                    End If
                Else
                    RetVal = True
                End If
            End If
        End If
        Return RetVal
    End Function

    ''' <summary>
    ''' An empty list leaves MinPnt at Double.MaxValue and MaxPnt at Double.MinValue.
    ''' </summary>
    Public Sub PntExtents(ByVal ChkPts As List(Of Point3d), ByRef MinPnt As Point3d, ByRef MaxPnt As Point3d)
        Dim MinX As Double = Double.MaxValue
        Dim MinY As Double = Double.MaxValue
        Dim MinZ As Double = Double.MaxValue
        Dim MaxX As Double = Double.MinValue
        Dim MaxY As Double = Double.MinValue
        Dim MaxZ As Double = Double.MinValue
        For Each ChkPt As Point3d In ChkPts
            MinX = Math.Min(MinX, ChkPt.X)
            MinY = Math.Min(MinY, ChkPt.Y)
            MinZ = Math.Min(MinZ, ChkPt.Z)
            MaxX = Math.Max(MaxX, ChkPt.X)
            MaxY = Math.Max(MaxY, ChkPt.Y)
            MaxZ = Math.Max(MaxZ, ChkPt.Z)
        Next
        MinPnt = New Point3d(MinX, MinY, MinZ)
        MaxPnt = New Point3d(MaxX, MaxY, MaxZ)
    End Sub

    Public Function PntInPoly(ByVal ChkPnt As Point3d, ByVal BndExt As Extents3d, ByVal PntLst As List(Of Point3d), Optional ByVal CntEdg As Boolean = False) As Boolean
        Dim RetVal As Boolean = False
        If SupExtExtents3d.Encloses(BndExt, ChkPnt, True) Then
            Dim ForPnt As New Point3d
            Dim IntPnt As New Point3d
            Dim InsCnt As UInteger = 0
            Dim LinSta As UInteger = 0
            Dim PntSet As New List(Of Point3d)
            ' Works on a copy, so PntLst is left as passed.
            PntSet.AddRange(PntLst)
            PntSet = SupExtPoint3d.Closed(PntSet, True, 0.00000001)
            ' Casts a horizontal ray from ChkPnt to 10 units past the right edge of the extents;
            ' an odd number of edge crossings means inside.
            ForPnt = New Point3d(BndExt.MaxPoint.X + 10, ChkPnt.Y, 0)
            ' Only consecutive entries are paired, so the closing edge is tested only if the list
            ' from Closed ends with its first point. PntSet needs at least two points, because
            ' Count - 2 must fit a UInteger.
            For Lop As UInteger = 0 To PntSet.Count - 2
                LinSta = SupGenMath.PntIntDirDir(ChkPnt, ForPnt, PntSet(Lop), PntSet(Lop + 1), IntPnt)
                ' Status 4 (a hit on an edge's end point) counts, but status 3 (a hit on its start
                ' point) does not, so a vertex shared by two edges is counted once.
                If LinSta = 1 Or LinSta = 4 Then InsCnt += 1
            Next
            If InsCnt Mod 2 = 1 Then
                RetVal = True
            ElseIf CntEdg Then
                For Each ChkPnt2 As Point3d In PntSet
                    If PntEqual(ChkPnt, ChkPnt2, False) Then
                        RetVal = True
                        Exit For
                    End If
                Next

                If Not RetVal Then
                    For Lop As UInteger = 0 To PntSet.Count - 2
                        If SupGenMath.PntIsOnLine(PntSet(Lop), PntSet(Lop + 1), ChkPnt) Then
                            RetVal = True
                            Exit For
                        End If
                    Next
                End If
            End If
        End If
        Return RetVal
    End Function

    ''' <summary>
    ''' Intersects line BasPt1-PrjPt1 with line BasPt2-PrjPt2 in plan. Z is ignored and RetPnt gets
    ''' Z 0. ua and ub are the fractions along each segment. Returns 0 when the lines are parallel
    ''' or collinear (RetPnt untouched), 1 when the hit lies strictly inside both segments, 2 when
    ''' it lies beyond either, and 3 or 4 when it falls exactly on BasPt2 or PrjPt2. A hit at ua or
    ''' ub exactly 0 or 1 that matches neither end also returns 0.
    ''' </summary>
    Public Function PntIntDirDir(ByVal BasPt1 As Point3d, ByVal PrjPt1 As Point3d, ByVal BasPt2 As Point3d, ByVal PrjPt2 As Point3d, ByRef RetPnt As Point3d) As Integer
        Dim RetSta As Integer = 0

        Dim x1 As Double = BasPt1.X
        Dim y1 As Double = BasPt1.Y
        Dim x2 As Double = PrjPt1.X
        Dim y2 As Double = PrjPt1.Y
        Dim x3 As Double = BasPt2.X
        Dim y3 As Double = BasPt2.Y
        Dim x4 As Double = PrjPt2.X
        Dim y4 As Double = PrjPt2.Y

        Dim numera As Double = (y1 - y3) * (x4 - x3) - (x1 - x3) * (y4 - y3)
        Dim numerb As Double = (y1 - y3) * (x2 - x1) - (x1 - x3) * (y2 - y1)
        Dim denom As Double = (x2 - x1) * (y4 - y3) - (y2 - y1) * (x4 - x3)

        If denom <> 0 Then
            Dim ua As Double = numera / denom
            Dim ub As Double = numerb / denom

            Dim intx As Double = x1 + ua * (x2 - x1)
            Dim inty As Double = y1 + ua * (y2 - y1)
            RetPnt = New Point3d(intx, inty, 0)

            ' Example: (0,0)-(2,0) against (1,-1)-(1,1) gives denom 4, ua 0.5 and ub 0.5, so the
            ' point is (1,0) with status 1.
            If ua > 0 AndAlso ua < 1 AndAlso ub > 0 AndAlso ub < 1 Then
                RetSta = 1
            ElseIf ua < 0 OrElse ua > 1 OrElse ub < 0 OrElse ub > 1 Then
                RetSta = 2
            ElseIf RetPnt.X = BasPt2.X AndAlso RetPnt.Y = BasPt2.Y Then
                RetSta = 3
            ElseIf RetPnt.X = PrjPt2.X AndAlso RetPnt.Y = PrjPt2.Y Then
                RetSta = 4
            End If
        End If

        Return RetSta
    End Function

    ''' <summary>
    ''' Intersects the unbounded line through LinPt1 and LinPt2 with a circle in plan. It solves
    ''' c*s^2 + i*s + t = 0 for s, the multiple of LinPt2 - LinPt1 from LinPt1. Returns 1 only for
    ''' an exactly zero discriminant, with SolPt2 set to the origin. Returns 2 otherwise, with
    ''' SolPt1 the point further along. Example: line (0,0)-(1,0) and centre (5,0), radius 2: i =
    ''' -10, t = 21, discriminant 16, points (7,0) and (3,0).
    ''' </summary>
    Public Function PntIntDirDis(ByVal LinPt1 As Point3d, ByVal LinPt2 As Point3d, ByVal CenPnt As Point3d, ByVal Radius As Double, ByRef SolPt1 As Point3d, ByRef SolPt2 As Point3d) As Integer
        Dim a As Double
        Dim b As Double
        Dim c As Double
        Dim i As Double
        Dim t As Double

        Dim dx As Double
        Dim dy As Double
        Dim Sol1 As Double

        a = LinPt2.X - LinPt1.X
        b = LinPt2.Y - LinPt1.Y
        c = a * a + b * b
        i = 2 * (a * (LinPt1.X - CenPnt.X) + (b * (LinPt1.Y - CenPnt.Y)))
        t = (LinPt1.X - CenPnt.X) * (LinPt1.X - CenPnt.X) + (LinPt1.Y - CenPnt.Y) * (LinPt1.Y - CenPnt.Y) - Radius * Radius
        Sol1 = i * i - 4 * c * t

        ' c is the squared line length, so points closer than about 0.0003 count as no line. When
        ' 0 is returned the ByRef points are left untouched.
        If c <= 0.0000001 Or Sol1 < 0 Then
            Return 0
        ElseIf Sol1 = 0 Then
            t = -i / (2 * c)
            dx = t * a
            dy = t * b
            SolPt1 = New Point3d(LinPt1.X + dx, LinPt1.Y + dy, 0)
            SolPt2 = New Point3d(0, 0, 0)
            Return 1

        Else
            t = (-i + Math.Sqrt(Sol1)) / (2 * c)
            dx = t * a
            dy = t * b
            SolPt1 = New Point3d(LinPt1.X + dx, LinPt1.Y + dy, 0)
            t = (-i - Math.Sqrt(Sol1)) / (2 * c)
            dx = t * a
            dy = t * b
            SolPt2 = New Point3d(LinPt1.X + dx, LinPt1.Y + dy, 0)
            Return 2
        End If
    End Function

    ''' <summary>
    ''' Intersects two circles in plan. Returns False, leaving the points untouched, when the
    ''' circles are apart or one lies inside the other. The centres must differ, because Bas is a
    ''' divisor. Example: (0,0) r 5 and (8,0) r 5 give A 4, H 3 and the points (4,3) and (4,-3);
    ''' SolPt1 lies to the left of PntOne to PntTwo.
    ''' </summary>
    Public Function PntIntDisDis(ByVal PntOne As Point3d, ByVal DisOne As Double, ByVal PntTwo As Point3d, ByVal DisTwo As Double, ByRef SolPt1 As Point3d, ByRef SolPt2 As Point3d) As Boolean
        Dim RetVal As Boolean = False


        Dim Bas As Double
        Dim DX As Double
        Dim DY As Double
        Dim A As Double
        Dim H As Double
        Dim Y2 As Double
        Dim X2 As Double

        Bas = Distance(PntOne, PntTwo, False)
        If Bas <= (DisOne + DisTwo) Then
            If Bas >= (Math.Abs(DisOne - DisTwo)) Then
                DX = PntTwo.X - PntOne.X
                DY = PntTwo.Y - PntOne.Y
                ' A is the distance from PntOne along the centre line to the common chord; H is
                ' half that chord.
                A = (DisOne * DisOne - DisTwo * DisTwo + Bas * Bas) / (2 * Bas)
                X2 = PntOne.X + (DX * A / Bas)
                Y2 = PntOne.Y + (DY * A / Bas)
                H = Math.Sqrt(DisOne * DisOne - A * A)
                Dim RX As Double = -DY * (H / Bas)
                Dim RY As Double = DX * (H / Bas)

                SolPt1 = New Point3d(X2 + RX, Y2 + RY, 0)
                SolPt2 = New Point3d(X2 - RX, Y2 - RY, 0)
                RetVal = True
            End If
        End If

        Return RetVal
    End Function

    ''' <summary>
    ''' The tolerance is in degrees of azimuth, so the allowed offset from the line grows with
    ''' distance from BegPnt.
    ''' </summary>
    Public Function PntIsOnLine(ByVal BegPnt As Point3d, ByVal EndPnt As Point3d, ByVal ChkPnt As Point3d, Optional ByVal AngFuz As Double = 0.01) As Boolean
        Dim RetVal As Boolean = False
        If SupGenDouble.FuzzEqual(Azimuth(BegPnt, EndPnt), Azimuth(BegPnt, ChkPnt), AngFuz) Then
            If Distance(BegPnt, ChkPnt, False) <= Distance(BegPnt, EndPnt) Then
                RetVal = True
            End If
        End If
        Return RetVal
    End Function

    ''' <summary>
    ''' Z follows the grade, and a HorDis beyond the segment extrapolates. Example: (0,0,10) to
    ''' (30,40,20) at 25 gives (15,20,15). Ends in the same plan position move HorDis up when
    ''' EndPnt.Z is higher, otherwise down.
    ''' </summary>
    Public Function PntOnLine(ByVal BegPnt As Point3d, ByVal EndPnt As Point3d, ByVal HorDis As Double) As Point3d
        If PntEqual(BegPnt, EndPnt, False, 0.00000001) Then
            Return New Point3d(BegPnt.X, BegPnt.Y, BegPnt.Z + IIf(EndPnt.Z > BegPnt.Z, HorDis, -HorDis))
        Else
            Dim LinAzi As Double = Azimuth(BegPnt, EndPnt)
            Dim LinHor As Double = Distance(BegPnt, EndPnt)
            Dim PolPnt As Point3d = PntPolar(BegPnt, LinAzi, HorDis)
            Dim TotHor As Double = Distance(BegPnt, EndPnt, False)
            Return New Point3d(PolPnt.X, PolPnt.Y, BegPnt.Z + (HorDis / TotHor) * (EndPnt.Z - BegPnt.Z))
        End If
    End Function

    ''' <summary>
    ''' The azimuth is from north, so sine gives X and cosine gives Y; azimuth 90 moves along +X.
    ''' The default SetElv keeps BegPnt.Z.
    ''' </summary>
    Public Function PntPolar(ByVal BegPnt As Point3d, ByVal UseAzi As Double, ByVal UseDis As Double, Optional ByVal SetElv As Double = Double.MinValue) As Point3d
        Dim XVal As Double
        Dim YVal As Double
        Dim ZVal As Double
        YVal = BegPnt.Y + UseDis * Math.Cos(UseAzi * (Math.PI / 180))
        XVal = BegPnt.X + UseDis * Math.Sin(UseAzi * (Math.PI / 180))
        ZVal = IIf(SetElv > Double.MinValue, SetElv, BegPnt.Z)
        Return New Point3d(XVal, YVal, ZVal)
    End Function

    ''' <summary>
    ''' The ends must differ, because the squared length is the divisor. Example: line (0,0)-(10,0)
    ''' and PrjPnt (4,3) give U -0.3 and the point (4,0).
    ''' </summary>
    Public Function PntPerpendicular(ByVal BegPnt As Point3d, ByVal EndPnt As Point3d, ByVal PrjPnt As Point3d) As Point3d
        Dim U As Double = ((EndPnt.Y - BegPnt.Y) * (PrjPnt.X - BegPnt.X) - (EndPnt.X - BegPnt.X) * (PrjPnt.Y - BegPnt.Y)) / ((EndPnt.Y - BegPnt.Y) ^ 2 + (EndPnt.X - BegPnt.X) ^ 2)
        Dim OutX As Double = PrjPnt.X - U * (EndPnt.Y - BegPnt.Y)
        Dim OutY As Double = PrjPnt.Y + U * (EndPnt.X - BegPnt.X)

        Dim HorDis As Double = Distance(BegPnt, New Point3d(OutX, OutY, 0))
        Dim TotHor As Double = Distance(BegPnt, EndPnt)
        Dim OutZ As Double = BegPnt.Z + (HorDis / TotHor) * (EndPnt.Z - BegPnt.Z)
        Return New Point3d(OutX, OutY, OutZ)
    End Function

    Public Function RayPlaneIntersect(ByVal RayPt1 As Point3d, ByVal RayPt2 As Point3d, ByVal TriPt1 As Point3d, ByVal TriPt2 As Point3d, ByVal TriPt3 As Point3d, ByRef RetPnt As Point3d) As Integer
        '---------------------------------------------------------------------------------------------------------------
        'This function uses the Sign Compare Method from the book Graphics Gems (1990). The article titled
        '- Intersection of Two Lines in Three-Space - recommends using a vector cross product.
        '
        'The return value of the function is set to the values listed below:
        '1. RetVal = 0 if line and plane are parallel, or the line segment meets the plane outside the triangle
        '2. RetVal = 1 if the line (or its extension) intersects with the triangle
        '3. RetVal = 2 if the extension of the line meets the plane outside the triangle
        '---------------------------------------------------------------------------------------------------------------

        Dim RetVal As Integer = 0

        Dim Bax As Double
        Dim Bay As Double
        Dim Baz As Double
        Dim Rdn As Double

        Dim TriNorVec As Point3d
        Dim ConLtb As Double
        Dim RayPnt2d As Double

        Dim AngSum As Double

        Dim c12 As Double                'cosines of the angles between normalize vectors
        Dim c23 As Double
        Dim c31 As Double
        'the sum of the arccosines of c12,c23,c31 must equal two_pi or 360 degress for the projected point to lie in or on the 3D triangle

        Bax = (TriPt2.Y - TriPt1.Y) * (TriPt3.Z - TriPt1.Z) - (TriPt2.Z - TriPt1.Z) * (TriPt3.Y - TriPt1.Y)
        Bay = (TriPt2.Z - TriPt1.Z) * (TriPt3.X - TriPt1.X) - (TriPt2.X - TriPt1.X) * (TriPt3.Z - TriPt1.Z)
        Baz = (TriPt2.X - TriPt1.X) * (TriPt3.Y - TriPt1.Y) - (TriPt2.Y - TriPt1.Y) * (TriPt3.X - TriPt1.X)
        ' Cross product of TriPt1 to TriPt2 and TriPt1 to TriPt3; reversing the vertex order flips
        ' its sign but not the plane.
        TriNorVec = New Point3d(Bax, Bay, Baz)  'This is the normal vector at the base line to vector definition.
        SupExtPoint3d.Normalize(TriNorVec)

        Rdn = ((TriNorVec.X * (RayPt2.X - RayPt1.X)) + (TriNorVec.Y * (RayPt2.Y - RayPt1.Y)) + (TriNorVec.Z * (RayPt2.Z - RayPt1.Z)))
        ' Rdn is the normal dotted with the ray direction; exactly zero means parallel, and RetPnt
        ' is left untouched.
        If Math.Abs(Rdn) > 0 Then
            'Using the normal vector from TriPt1 we can solve for "d" in the equation Ax + By + Cz + d = 0;
            ConLtb = -TriNorVec.X * TriPt1.X - TriNorVec.Y * TriPt1.Y - TriNorVec.Z * TriPt1.Z
            'From the general equation of a plane Ax + By + Cz + d = 0, we can find the length along the ray (the parametric value "t")
            'at which the ray intersects the plane. First we check where the ray intersects the plane assuming the plane is infinite.
            'This is done by calculating "t", the parametric value at which the ray intersects the infinite plane

            RayPnt2d = -(ConLtb + (TriNorVec.X * RayPt1.X) + (TriNorVec.Y * RayPt1.Y) + (TriNorVec.Z * RayPt1.Z)) / Rdn

            'Determine the multiplier factor that moves us out from the ray base point to where we intersect with the plane.
            'RetPnt holds coordinates of the intersection point with the plane
            Bax = RayPt1.X + (RayPnt2d * (RayPt2.X - RayPt1.X))
            Bay = RayPt1.Y + (RayPnt2d * (RayPt2.Y - RayPt1.Y))
            Baz = RayPt1.Z + (RayPnt2d * (RayPt2.Z - RayPt1.Z))

            ' Bax, Bay and Baz now hold the intersection point, which the angle-sum test reads.
            RetPnt = New Point3d(Bax, Bay, Baz)

            'Begin testing to see if the ray intersects with the plane if the ray has been extended out from the base point.
            If (RayPnt2d < 0) Or (RayPnt2d > 1) Then
                'Occurs if the plane intersects with a projection of the ray not a line segment defined by the ray.
                Dim TriHitSta As Boolean = False

                'WhichSide returns sides -1 or 1 or 0 if the point lies on the line-segment drawn between the two endpoints passed to it.
                'To avoid repetetive testing to see if the intersection point falls withing the triangle, we will run a series of tests.
                'If the return values are the same for all three tests, the point is in the triangle.
                'If one of the tests returns a zero then it lies on the edge of the triangle.
                Dim TriSidSta(2) As Integer
                TriSidSta(0) = SupExtPoint3d.WhichSide(RetPnt, TriPt1, TriPt2)
                TriSidSta(1) = SupExtPoint3d.WhichSide(RetPnt, TriPt2, TriPt3)
                TriSidSta(2) = SupExtPoint3d.WhichSide(RetPnt, TriPt3, TriPt1)

                If TriSidSta(1).Equals(TriSidSta(0)) AndAlso TriSidSta(2).Equals(TriSidSta(0)) Then
                    '(1) Occurs if the point is on the same side of all three edges
                    TriHitSta = True
                ElseIf (TriSidSta(0).Equals(0)) OrElse (TriSidSta(1).Equals(0)) OrElse (TriSidSta(2).Equals(0)) Then
                    '(2) Occurs if the point lies on an edge of the triangle
                    TriHitSta = True
                End If

                RetVal = IIf(TriHitSta, 1, 2)
            Else
                'Make normalized vectors from the intersection point with the plane to the triangle vertices
                Dim VecOne As New Point3d(TriPt1.X - Bax, TriPt1.Y - Bay, TriPt1.Z - Baz)
                SupExtPoint3d.Normalize(VecOne)
                Dim VecTwo As New Point3d(TriPt2.X - Bax, TriPt2.Y - Bay, TriPt2.Z - Baz)
                SupExtPoint3d.Normalize(VecTwo)
                Dim VecThr As New Point3d(TriPt3.X - Bax, TriPt3.Y - Bay, TriPt3.Z - Baz)
                SupExtPoint3d.Normalize(VecThr)

                c12 = VecOne.X * VecTwo.X + VecOne.Y * VecTwo.Y + VecOne.Z * VecTwo.Z
                c23 = VecTwo.X * VecThr.X + VecTwo.Y * VecThr.Y + VecTwo.Z * VecThr.Z
                c31 = VecThr.X * VecOne.X + VecThr.Y * VecOne.Y + VecThr.Z * VecOne.Z

                AngSum = (Math.Acos(Math.Max(-1.0, Math.Min(1.0, c12))) + Math.Acos(Math.Max(-1.0, Math.Min(1.0, c23))) + Math.Acos(Math.Max(-1.0, Math.Min(1.0, c31)))) * (180 / Math.PI)
                'The angles between the three vectors total 360 degress (2Pi) when the point is in the triangle
                If Math.Abs(AngSum - 360) > 0.00000001 Then
                    'The point lies outside the triangle and the ray does not intersect with the triangle
                    RetVal = 0
                Else
                    'The intersection point lies inside or on the edge of the triangle and our ray intersects with the triangle.
                    RetVal = 1
                End If
            End If
        End If

        Return RetVal
    End Function

    ''' <summary>
    ''' Zero in ValTwo matches either sign of ValOne, but zero in ValOne matches only zero, so (-2,
    ''' 0) gives True and (0, -2) gives False.
    ''' </summary>
    Public Function SignCompare(ByVal ValOne As Double, ByVal ValTwo As Double) As Boolean
        Dim RetVal As Boolean = False
        If (ValOne < 0) And (ValTwo <= 0) Then
            RetVal = True
        ElseIf (ValOne > 0) And (ValTwo >= 0) Then
            RetVal = True
        ElseIf (ValOne = 0) And (ValTwo = 0) Then
            RetVal = True
        End If
        Return RetVal
    End Function

End Module
