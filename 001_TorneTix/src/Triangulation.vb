Imports Autodesk.AutoCAD.Geometry

''' <summary>A surface triangle.</summary>
Public Class Triangle
    Public P1 As Point3d
    Public P2 As Point3d
    Public P3 As Point3d

    Public Sub New(A As Point3d, B As Point3d, C As Point3d)
        P1 = A : P2 = B : P3 = C
    End Sub

    ''' <summary>Plan area.</summary>
    Public ReadOnly Property Area As Double
        Get
            Return Math.Abs((P2.X - P1.X) * (P3.Y - P1.Y) - (P3.X - P1.X) * (P2.Y - P1.Y)) / 2
        End Get
    End Property
End Class

''' <summary>Volume results of two matching triangle lists.</summary>
Public Module Triangulation
    Public Structure VolResults
        Public TotAre As Double
        Public CutVol As Double
        Public FilVol As Double
    End Structure
End Module

''' <summary>Triangle lists cut at a level: Maximized keeps the surface below it, Flattened is the level itself.</summary>
Public Module TriangleList

    ''' <summary>The triangles split at the level, with the parts above it lowered onto it.</summary>
    Public Function Maximized(TriLst As List(Of Triangle), Level As Double) As List(Of Triangle)
        Return SplitAt(TriLst, Level, False)
    End Function

    ''' <summary>The same pieces as Maximized, all at the level.</summary>
    Public Function Flattened(TriLst As List(Of Triangle), Level As Double) As List(Of Triangle)
        Return SplitAt(TriLst, Level, True)
    End Function

    Private Function SplitAt(TriLst As List(Of Triangle), Level As Double, AllFlat As Boolean) As List(Of Triangle)
        Dim OutLst As New List(Of Triangle)
        For Each Tri As Triangle In TriLst
            Dim Pts() As Point3d = {Tri.P1, Tri.P2, Tri.P3}
            For Each Below As Boolean In {True, False}
                Dim Pol As New List(Of Point3d)
                For I As Integer = 0 To 2
                    Dim A As Point3d = Pts(I)
                    Dim B As Point3d = Pts((I + 1) Mod 3)
                    If If(Below, A.Z <= Level, A.Z >= Level) Then Pol.Add(A)
                    If (A.Z < Level AndAlso B.Z > Level) OrElse (A.Z > Level AndAlso B.Z < Level) Then
                        Dim K As Double = (Level - A.Z) / (B.Z - A.Z)
                        Pol.Add(New Point3d(A.X + (B.X - A.X) * K, A.Y + (B.Y - A.Y) * K, Level))
                    End If
                Next
                For I As Integer = 1 To Pol.Count - 2
                    Dim Pnt() As Point3d = {Pol(0), Pol(I), Pol(I + 1)}
                    For J As Integer = 0 To 2
                        If AllFlat OrElse Not Below Then Pnt(J) = New Point3d(Pnt(J).X, Pnt(J).Y, Level)
                    Next
                    OutLst.Add(New Triangle(Pnt(0), Pnt(1), Pnt(2)))
                Next
            Next
        Next
        Return OutLst
    End Function

    ''' <summary>Fill (second above first) and cut between matching pieces (each piece lies on one side); the area where they differ when asked.</summary>
    Public Function Volumes(FirLst As List(Of Triangle), SecLst As List(Of Triangle), AreUse As Boolean) As Triangulation.VolResults
        Dim VolRes As New Triangulation.VolResults
        For I As Integer = 0 To Math.Min(FirLst.Count, SecLst.Count) - 1
            Dim Are As Double = FirLst(I).Area
            Dim Dif() As Double = {SecLst(I).P1.Z - FirLst(I).P1.Z, SecLst(I).P2.Z - FirLst(I).P2.Z, SecLst(I).P3.Z - FirLst(I).P3.Z}
            Dim Vol As Double = Are * (Dif(0) + Dif(1) + Dif(2)) / 3
            If Vol >= 0 Then VolRes.FilVol += Vol Else VolRes.CutVol -= Vol
            If AreUse AndAlso Dif.Max > 0.000000001 Then VolRes.TotAre += Are
        Next
        Return VolRes
    End Function

End Module
