Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.Civil.DatabaseServices

''' <summary>
''' Slope that a surface slope label shows, in percent.
''' </summary>
Partial Public Module Surfaces

    ''' <summary>
    ''' Two-point labels: grade from Location to Location2; one-point labels: steepest grade at Location.
    ''' Rounded to DecPlc places when DecPlc is not negative.
    ''' </summary>
    Public Function SlopeOf(ByVal Surf As Surface, ByVal Lbl As SurfaceSlopeLabel, ByVal DecPlc As Integer) As Double
        Dim P1 As Point2d = Lbl.Location
        Dim Slp As Double
        If Lbl.SlopeLabelType = SurfaceSlopeLabelType.TwoPoint Then
            Dim P2 As Point2d = Lbl.Location2
            Slp = (Surf.FindElevationAtXY(P2.X, P2.Y) - Surf.FindElevationAtXY(P1.X, P1.Y)) / P1.GetDistanceTo(P2) * 100
        Else
            Const H As Double = 0.5
            Dim Gx As Double = (Surf.FindElevationAtXY(P1.X + H, P1.Y) - Surf.FindElevationAtXY(P1.X - H, P1.Y)) / (2 * H)
            Dim Gy As Double = (Surf.FindElevationAtXY(P1.X, P1.Y + H) - Surf.FindElevationAtXY(P1.X, P1.Y - H)) / (2 * H)
            Slp = Math.Sqrt(Gx * Gx + Gy * Gy) * 100
        End If
        Return If(DecPlc < 0, Slp, Math.Round(Slp, DecPlc))
    End Function

End Module
