Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Colors
Imports System.Math

''' <summary>
''' Numeric fields use -1 to mean not yet known, and BulFac uses 0. SolveGeneral fills only the
''' unknown ones, so set the given values before calling it.
''' </summary>
Public Class GenCurve : Implements IDisposable
#Region "Variables Public"
    Public BulFac As Double
    Public CrvSol As Boolean ' Is Curve Solved
    Public ArcCot As Double ' Arc Constant
    Public ArcLen As Double ' Arc Length
    Public ArcMid As Point3d ' Arc Midpoint
    Public BegAzi As Double ' Begin Azimuth
    Public BegPnt As Point3d ' Begin Point
    Public BegCen As Double ' Begin to Center
    Public CenEnd As Double ' Center to End
    Public CenPnt As Point3d ' Center Point
    Public ChdAzi As Double ' Chord Azimuth
    Public ChdDis As Double ' Chord Distance
    Public ChdMid As Point3d ' Chord Midpoint
    Public ClkWis As Boolean ' Clockwise Direction
    Public CrvDir As Double ' Curve Direction
    Public DegCrv As Double ' Degree Curve
    Public ExtDis As Double ' External Distance
    Public EndAzi As Double ' End Azimuth
    Public EndPnt As Point3d ' End Point
    Public IntAng As Double ' Interior Angle
    Public IntPnt As Point3d ' Intersection Point
    Public MidOrd As Double ' Mid Ordinate
    Public PtsSol As Boolean ' Are Points solved
    Public Radius As Double ' Radius
    Public SecAre As Double ' Sector Area
    Public SegAre As Double ' Segment Area
    Public TanLen As Double ' Tangent Length
    Public TotDeg As Double ' Total Degrees
#End Region

#Region "Variables Private"
    Private Disposed As Boolean = False
#End Region


#Region "Subroutine Dispose Pr"
    Protected Overridable Sub Dispose(Disposing As Boolean)

        If Not Me.Disposed Then

            If Disposing Then

            End If

        End If

        Me.Disposed = True

    End Sub

#End Region

#Region "Subroutine Dispose Pu"
    Public Sub Dispose() Implements IDisposable.Dispose

        Dispose(True)

        GC.SuppressFinalize(Me)

    End Sub
#End Region

#Region "Subroutine Initialize Variables"
    Private Sub InitVars()

        ArcCot = -1

        ArcLen = -1

        BegAzi = -1

        BegCen = -1

        CenEnd = -1

        BulFac = 0

        ChdAzi = -1

        ChdDis = -1

        ClkWis = False

        CrvSol = False

        DegCrv = -1

        EndAzi = -1

        ExtDis = -1

        IntAng = -1

        MidOrd = -1

        PtsSol = False

        SecAre = -1

        SegAre = -1

        Radius = -1

        TanLen = -1

        TotDeg = -1

    End Sub
#End Region


#Region "Constructor"
    Public Sub New()

        InitVars()

    End Sub
#End Region

#Region "Constructor Define by Bulge Factor"
    ''' <summary>
    ''' Bulge b = tan(Δ/4), so Δ = 4·atan|b| and R = (c/2)/sin(Δ/2). For example, b = 1 with c =
    ''' 10 gives Δ = π and R = 5. A zero bulge is a straight segment and leaves the curve
    ''' unsolved.
    ''' </summary>
    Public Sub New(ByVal ChdBeg As Point3d, ByVal ChdEnd As Point3d, ByVal UseBul As Double)

        InitVars()

        BegPnt = ChdBeg

        EndPnt = ChdEnd

        BulFac = UseBul

        ChdDis = Distance(BegPnt, EndPnt, False)

        If BulFac = 0 Then

            Return

        Else

            IntAng = Atan(Abs(BulFac)) * 4

            Radius = Abs((ChdDis / 2.0) / Sin(Atan(Abs(BulFac)) * 2))

            SolveGeneral()

            SolvePoints()

        End If

    End Sub
#End Region

#Region "Constructor with Two points and Curve Point Bulge"
    ''' <summary>
    ''' The center is where the perpendicular bisectors of the two sub-chords meet. The 5-unit
    ''' offset only fixes a direction. If neither side yields a solution, the curve stays
    ''' unsolved.
    ''' </summary>
    Public Sub New(ByVal ChdBeg As Point3d, ByVal CrvPnt As Point3d, ByVal ChdEnd As Point3d)

        InitVars()

        BegPnt = ChdBeg

        EndPnt = ChdEnd

        Dim ArcBeg As Point3d = PntPolar(BegPnt, Azimuth(BegPnt, CrvPnt), Distance(BegPnt, CrvPnt, False) / 2, Double.MinValue)

        Dim ArcEnd As Point3d = PntPolar(CrvPnt, Azimuth(CrvPnt, EndPnt), Distance(CrvPnt, EndPnt, False) / 2, Double.MinValue)

        Dim BegLftPnt As Point3d = PntPolar(ArcBeg, Azimuth(BegPnt, CrvPnt) + 90, 5, Double.MinValue)

        Dim BegRgtPnt As Point3d = PntPolar(ArcBeg, Azimuth(BegPnt, CrvPnt) + 270, 5, Double.MinValue)

        Dim EndLftPnt As Point3d = PntPolar(ArcEnd, Azimuth(CrvPnt, EndPnt) + 90, 5, Double.MinValue)

        Dim EndRgtPnt As Point3d = PntPolar(ArcEnd, Azimuth(CrvPnt, EndPnt) + 270, 5, Double.MinValue)

        Dim SolCod As Integer = PntIntDirDir(ArcBeg, BegRgtPnt, ArcEnd, EndRgtPnt, CenPnt)

        If SolCod = 0 Then

            ' Try on opposite sides of chord

            SolCod = PntIntDirDir(ArcBeg, BegLftPnt, ArcEnd, EndLftPnt, CenPnt)

        End If

        If SolCod > 0 Then

            ' Center Solved, solve general stuff.

            CenPnt.SetElevAbsolute(0.0R)

            Dim TstLst As New List(Of Point3d)({BegPnt, CrvPnt, EndPnt})

            ClkWis = Clockwise(TstLst)

            IntAng = Deg2Rad(Angle3P(CenPnt, BegPnt, EndPnt, ClkWis))

            ' Averaging both distances spreads any rounding in the found center.
            Radius = (Distance(CenPnt, BegPnt, False) + Distance(CenPnt, EndPnt, False)) / 2.0

            SolveGeneral()

            ' The clockwise sign is applied after SolveGeneral and before SolvePoints, which
            ' uses the sign of BulFac to pick the side of the chord for the center.
            If ClkWis Then BulFac = 0.0R - BulFac

            SolvePoints()

        End If

    End Sub
#End Region

#Region "Constructor Make a Curve from Partial Info"
    ''' <summary>
    ''' Angles are in degrees and lengths in drawing units. No points are set, so only the
    ''' scalar values are solved. An unknown code leaves every value at -1.
    ''' </summary>
    Public Sub New(ByVal PrcMth As String, ByVal PrmOne As Double, ByVal PrmTwo As Double)

        InitVars()

        Select Case PrcMth

            Case "BC"

                ' 1. Bulge 2. Chord

                BulFac = PrmOne

                ChdDis = PrmTwo

                If BulFac = 0 Then

                    Exit Sub

                Else

                    IntAng = Atan(Abs(BulFac)) * 4

                    Radius = Abs((ChdDis / 2.0) / Sin(Atan(Abs(BulFac)) * 2))

                    SolveGeneral()

                End If

            Case "CD"

                ' Chord/Angle 1. Chord 2. Interior Angle (degrees)

                ChdDis = PrmOne

                IntAng = Deg2Rad(PrmTwo)

                ' For example, chord 10 with 60° gives R = 10.
                Radius = ChdDis / (2 * Sin(IntAng / 2))

                SolveGeneral()

            Case "CR"

                'Chord/Radius 1. Chord 2. Radius

                ChdDis = PrmOne

                Radius = PrmTwo

                ' ChdDis must not exceed 2R, since half the central angle is taken from c/2R.
                ArcLen = (2 * Radius) * (ArcSin(ChdDis / (2 * Radius)))

                IntAng = ArcLen / Radius

                SolveGeneral()

            Case "DR"

                ' IntAng/Radius 1. Interior Angle (degrees) 2. Radius

                IntAng = Deg2Rad(PrmOne)

                Radius = PrmTwo

                SolveGeneral()

            Case "DL"

                ' Angle/Arc 1. Interior Angle (degrees) 2. Arc Length

                IntAng = Deg2Rad(PrmOne)

                ArcLen = PrmTwo

                Radius = ArcLen / IntAng

                SolveGeneral()

            Case "DT"

                ' Angle/Tangent 1. Interior Angle (degrees) 2. Tangent Length

                IntAng = Deg2Rad(PrmOne)

                TanLen = PrmTwo

                ' Uses tan(Δ/2) = T/R, so 90° with tangent 50 gives R = 50.
                Radius = TanLen / (Sin(IntAng / 2) / Cos(IntAng / 2))

                SolveGeneral()

            Case "LR"

                ' Arc/Radius 1. Arc Length 2. Radius

                ArcLen = PrmOne

                Radius = PrmTwo

                IntAng = ArcLen / Radius

                SolveGeneral()

            Case "RT"

                ' Radius/Tangent 1. Radius 2. Tangent Length

                Radius = PrmOne

                TanLen = PrmTwo

                IntAng = 2 * Atan(TanLen / Radius)

                SolveGeneral()

            Case Else

        End Select

    End Sub
#End Region

#Region "Function SolveAlong"
    ''' <summary>
    ''' Returns an empty list until SolvePoints has run. Points start one step past BegAzi, and
    ''' the end point is not guaranteed to be included.
    ''' </summary>
    Public Function SolveAlong(DesMio As Double) As List(Of Point3d)

        SolveAlong = New List(Of Point3d)

        If PtsSol Then

            Dim AliStp = Rad2Deg(2 * ArcCosine((Radius - DesMio) / Radius))

            ' EndAzi is unwrapped so the loop runs in the arc's direction. The field keeps the
            ' changed value, which can lie outside 0 to 360 after the call.
            If ClkWis Then

                ' Ensure End Angle is Greater Than Beg Angle

                If EndAzi < BegAzi Then

                    EndAzi += 360.0R

                End If

            Else

                If EndAzi > BegAzi Then

                    EndAzi += -360.0R

                End If

                ' A negative step walks counter-clockwise arcs downward in azimuth.
                AliStp = 0.0R - AliStp

            End If

            For TstAzi As Double = BegAzi + AliStp To EndAzi Step AliStp

                SolveAlong.Add(PntPolar(CenPnt, TstAzi, Radius, Double.MinValue))

            Next

        End If

    End Function
#End Region

#Region "Subroutine Solve General"
    ''' <summary>
    ''' Needs IntAng in radians and Radius. Each value is derived only while it still holds its
    ''' unknown marker, so supplied values take precedence.
    ''' </summary>
    Public Sub SolveGeneral()
        '-1. Parameter(s)
        '- None
        '- Results
        '- None
        '* Remarks
        '- Some crude attempts have been made to negate extreme precision warning.
        '* Known Issues and Warnings
        '- Uses crude estimates on a single curve.

#Region "Subroutine Solve General - Necessary"

        ' Solve Bulge Factor

        If BulFac = 0 Then

            BulFac = Tan(IntAng / 4)

        End If

        ' Solve Interior angle

        If IntAng < 0 Then

            IntAng = Atan(Abs(BulFac)) * 4

        End If

        ' Solve Arc length

        If ArcLen < 0 Then

            ArcLen = IntAng * Radius

        End If

        ' Solve Chord Distance

        If ChdDis < 0 Then

            ChdDis = 2.0# * Radius * Sin(IntAng / 2.0#)

        End If

        ' Solve Tangent Length

        If TanLen < 0 Then

            TanLen = Abs(Sin(IntAng / 2.0#) / Cos(IntAng / 2.0#) * Radius)

        End If

        ' Solve Mid Ordinate

        If MidOrd < 0 Then

            MidOrd = Radius * (1.0# - Cos(IntAng / 2.0#))

        End If

        ' Solve External Distance

        If ExtDis < 0 Then

            ' At Δ = π the tangents are parallel and cos(Δ/2) is 0, so the external distance
            ' is set to 0 instead of dividing by zero.
            If FuzzEqual(IntAng, PI, 0.00000001R) Then

                ExtDis = 0.0R

            Else

                ExtDis = Radius * (1 / Cos(IntAng / 2.0#) - 1)

            End If

        End If

        ' Solve Cotangent

        If ArcCot < 0 Then

            ' (1/b − b)/2 equals cot(Δ/2). For example, Δ = 90° gives b = 0.4142 and a result
            ' of 1.0.
            ArcCot = (1.0# / BulFac - BulFac) / 2.0#

        End If

        ' Solve Total Degrees

        If TotDeg < 0 Then

            TotDeg = Rad2Deg(IntAng)

        End If

#End Region

#Region "Subroutine Solve General - Secondary"

        ' Sector area R²Δ/2 and segment area R²(Δ − sinΔ)/2 are recomputed on every call,
        ' unlike the values above.
        SecAre = Abs(Radius * Radius * IntAng / 2)

        SegAre = Abs(Radius * Radius * (IntAng - Sin(IntAng)) / 2)

        ' Arc definition: the angle subtending 100 units of arc, so R = 100 gives 57.2958°.
        DegCrv = Rad2Deg(100 / Radius)

        CrvSol = True

#End Region

    End Sub
#End Region

#Region "Subroutine Define by Chord and Bulge Fator"
    ''' <summary>
    ''' Needs BegPnt, EndPnt and the SolveGeneral results. ChdDis is recomputed from the points.
    ''' </summary>
    Public Sub SolvePoints()

        ' Note the chord information should be solved.

        ChdAzi = Azimuth(BegPnt, EndPnt)

        ChdDis = BegPnt.DistanceTo(EndPnt, False)

        ChdMid = BegPnt.HalfWayTo(EndPnt)

        ' Solve Center Point from the Chord Mid Point.

        If BulFac > 0 Then

            ' R − MidOrd equals R·cos(Δ/2), the distance from chord midpoint to center. For
            ' example, R = 10 with 60° gives 8.660.
            CenPnt = PntPolar(ChdMid, Azimuth(BegPnt, EndPnt) + 270, Radius - MidOrd, Double.MinValue)

        Else

            CenPnt = PntPolar(ChdMid, Azimuth(BegPnt, EndPnt) + 90, Radius - MidOrd, Double.MinValue)

        End If

        ' Past 180° the center lies on the arc's side of the chord, so the direction to the
        ' arc midpoint runs from the chord midpoint through the center.
        If IntAng <= PI Then

            CrvDir = Azimuth(CenPnt, ChdMid)

        Else

            CrvDir = Azimuth(ChdMid, CenPnt)

        End If

        ' The intersection point lies along this same direction, at R plus the external
        ' distance.
        ArcMid = PntPolar(CenPnt, CrvDir, Radius, Double.MinValue)

        ' Solve Intersection Point

        IntPnt = PntPolar(CenPnt, CrvDir, ExtDis + Radius, Double.MinValue)

        ' Solve Azimuth from Center to Begin Pnt.

        BegAzi = Azimuth(CenPnt, BegPnt)

        ' Solve Azimuth from Center to End Point

        EndAzi = Azimuth(CenPnt, EndPnt)

        ' Solve Begin Azi from Begin Point to Center Point

        BegCen = Azimuth(BegPnt, CenPnt)

        ' Solve End Azimuth from Center to End Point

        CenEnd = Azimuth(CenPnt, EndPnt)

        ' Determine whether the chord points run clockwise

        Dim TstLst As New List(Of Point3d)({BegPnt, ArcMid, EndPnt})

        ' Recomputed from the solved arc midpoint, replacing any earlier value.
        ClkWis = Clockwise(TstLst)

        PtsSol = True

    End Sub
#End Region


End Class
