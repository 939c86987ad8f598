Imports System.Runtime.CompilerServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Public Module SupExtPoint3d
    ''' <summary>How Centroid places its point.</summary>
    Public Enum CentroidMethod
        AlwaysInside = 1
    End Enum

    ''' <summary>"x,y,z", each number in the format given ("" for the plain number).</summary>
    <Extension()>
    Public Function ToStringXYZ(ByVal PntVal As Point3d, ByVal FmtStr As String) As String
        Return PntVal.X.ToString(FmtStr) & "," & PntVal.Y.ToString(FmtStr) & "," & PntVal.Z.ToString(FmtStr)
    End Function

    ''' <summary>Reads "x,y[,z]" (as ToStringXYZ writes it) into the point; other text leaves it as is.</summary>
    Public Sub SetByString(ByRef PntVal As Point3d, ByVal PntStr As String)
        Dim PrtArr() As String = Split(PntStr & "", ",")
        Dim CrdVal(2) As Double
        If PrtArr.Length < 2 Or PrtArr.Length > 3 Then Exit Sub
        For PrtIdx As Integer = 0 To PrtArr.Length - 1
            If Not Double.TryParse(PrtArr(PrtIdx).Trim, CrdVal(PrtIdx)) Then Exit Sub
        Next
        PntVal = New Point3d(CrdVal(0), CrdVal(1), CrdVal(2))
    End Sub

    ''' <summary>The box around the points (empty for none).</summary>
    Public Function Extents(ByVal PntLst As List(Of Point3d)) As Extents3d
        Dim RetExt As New Extents3d
        For Each PntVal As Point3d In PntLst
            RetExt.AddPoint(PntVal)
        Next
        Return RetExt
    End Function

    ''' <summary>Removes repeated points in place, keeping the first; ChkElv False compares plan position only.</summary>
    Public Sub PurgeDups(ByRef PntLst As List(Of Point3d), ByVal ChkElv As Boolean)
        Dim SeeSet As New HashSet(Of String)
        Dim RetLst As New List(Of Point3d)
        For Each PntVal As Point3d In PntLst
            If SeeSet.Add(PntVal.X & "|" & PntVal.Y & IIf(ChkElv, "|" & PntVal.Z, "")) Then RetLst.Add(PntVal)
        Next
        PntLst.Clear()
        PntLst.AddRange(RetLst)
    End Sub

    ''' <summary>Removes the points of zero elevation (no data) in place.</summary>
    Public Sub PurgeZero(ByRef PntLst As List(Of Point3d))
        PntLst.RemoveAll(Function(PntVal) PntVal.Z = 0)
    End Sub

    ''' <summary>Scales the point, taken as a vector, to length 1 (a zero vector stays).</summary>
    Public Sub Normalize(ByRef PntVal As Point3d)
        Dim VecLen As Double = Math.Sqrt(PntVal.X ^ 2 + PntVal.Y ^ 2 + PntVal.Z ^ 2)
        If VecLen > 0 Then PntVal = New Point3d(PntVal.X / VecLen, PntVal.Y / VecLen, PntVal.Z / VecLen)
    End Sub

    ''' <summary>Side of the line BegPnt-EndPnt the point lies on in plan: 1 left, -1 right, 0 on it.</summary>
    Public Function WhichSide(ByVal PntVal As Point3d, ByVal BegPnt As Point3d, ByVal EndPnt As Point3d) As Integer
        Return Math.Sign((EndPnt.X - BegPnt.X) * (PntVal.Y - BegPnt.Y) - (EndPnt.Y - BegPnt.Y) * (PntVal.X - BegPnt.X))
    End Function

    ''' <summary>The list with the closing point (ClsLst True: last equals first) or without it (False); Tolerance in plan.</summary>
    Public Function Closed(ByVal PntLst As List(Of Point3d), ByVal ClsLst As Boolean, ByVal TolVal As Double) As List(Of Point3d)
        Dim RetLst As New List(Of Point3d)(PntLst)
        If RetLst.Count < 2 Then Return RetLst
        Dim IsClos As Boolean = DistanceTo(RetLst(0), RetLst(RetLst.Count - 1), False) <= TolVal
        If ClsLst And Not IsClos Then RetLst.Add(RetLst(0))
        If Not ClsLst And IsClos Then RetLst.RemoveAt(RetLst.Count - 1)
        Return RetLst
    End Function

    ''' <summary>Whether the point lies inside the polygon of the points, in plan.</summary>
    Public Function Encloses(ByVal PntLst As List(Of Point3d), ByVal PntVal As Point3d) As Boolean
        Dim IsIn As Boolean = False
        Dim PrvIdx As Integer = PntLst.Count - 1
        For CurIdx As Integer = 0 To PntLst.Count - 1
            Dim PntCur As Point3d = PntLst(CurIdx), PntPrv As Point3d = PntLst(PrvIdx)
            If (PntCur.Y > PntVal.Y) <> (PntPrv.Y > PntVal.Y) AndAlso
                PntVal.X < (PntPrv.X - PntCur.X) * (PntVal.Y - PntCur.Y) / (PntPrv.Y - PntCur.Y) + PntCur.X Then IsIn = Not IsIn
            PrvIdx = CurIdx
        Next
        Return IsIn
    End Function

    ''' <summary>Whether the points run clockwise in plan (negative signed area).</summary>
    Public Function Clockwise(ByVal PntLst As List(Of Point3d)) As Boolean
        Return Area(PntLst) < 0
    End Function

    ''' <summary>Signed plan area of the polygon of the points (positive counter-clockwise).</summary>
    Public Function Area(ByVal PntLst As List(Of Point3d)) As Double
        Dim SumVal As Double = 0
        For CurIdx As Integer = 0 To PntLst.Count - 1
            Dim PntNxt As Point3d = PntLst((CurIdx + 1) Mod PntLst.Count)
            SumVal += PntLst(CurIdx).X * PntNxt.Y - PntNxt.X * PntLst(CurIdx).Y
        Next
        Return SumVal / 2
    End Function

    ''' <summary>Distance between two points, in plan when Use3d is False.</summary>
    <Extension()>
    Public Function DistanceTo(ByVal BegPnt As Point3d, ByVal EndPnt As Point3d, ByVal Use3d As Boolean) As Double
        Return Math.Sqrt((EndPnt.X - BegPnt.X) ^ 2 + (EndPnt.Y - BegPnt.Y) ^ 2 + IIf(Use3d, (EndPnt.Z - BegPnt.Z) ^ 2, 0))
    End Function

    ''' <summary>The point half way to another.</summary>
    <Extension()>
    Public Function HalfWayTo(ByVal BegPnt As Point3d, ByVal EndPnt As Point3d) As Point3d
        Return New Point3d((BegPnt.X + EndPnt.X) / 2, (BegPnt.Y + EndPnt.Y) / 2, (BegPnt.Z + EndPnt.Z) / 2)
    End Function

    ''' <summary>Sets the elevation of the point.</summary>
    <Extension()>
    Public Sub SetElevAbsolute(ByRef PntVal As Point3d, ByVal ElvVal As Double)
        PntVal = New Point3d(PntVal.X, PntVal.Y, ElvVal)
    End Sub

    ''' <summary>The point at the elevation given.</summary>
    <Extension()>
    Public Function Flattened(ByVal PntVal As Point3d, ByVal ElvVal As Double) As Point3d
        Return New Point3d(PntVal.X, PntVal.Y, ElvVal)
    End Function

    ''' <summary>The point in plan.</summary>
    <Extension()>
    Public Function To2D(ByVal PntVal As Point3d) As Point2d
        Return New Point2d(PntVal.X, PntVal.Y)
    End Function

    ''' <summary>False for a point with a coordinate that is not a finite number.</summary>
    <Extension()>
    Public Function IsValid(ByVal PntVal As Point3d) As Boolean
        Return Not (Double.IsNaN(PntVal.X + PntVal.Y + PntVal.Z) Or Double.IsInfinity(PntVal.X + PntVal.Y + PntVal.Z))
    End Function

    Public Function North(ByVal PntVal As Point3d, ByVal DisVal As Double) As Point3d
        Return New Point3d(PntVal.X, PntVal.Y + DisVal, PntVal.Z)
    End Function

    Public Function South(ByVal PntVal As Point3d, ByVal DisVal As Double) As Point3d
        Return New Point3d(PntVal.X, PntVal.Y - DisVal, PntVal.Z)
    End Function

    Public Function East(ByVal PntVal As Point3d, ByVal DisVal As Double) As Point3d
        Return New Point3d(PntVal.X + DisVal, PntVal.Y, PntVal.Z)
    End Function

    Public Function West(ByVal PntVal As Point3d, ByVal DisVal As Double) As Point3d
        Return New Point3d(PntVal.X - DisVal, PntVal.Y, PntVal.Z)
    End Function

    ''' <summary>
    ''' The centre of the points' polygon (area centroid); with AlwaysInside a point outside the polygon is moved
    ''' to the middle of the widest inside stretch of the horizontal line through it.
    ''' </summary>
    <Extension()>
    Public Function Centroid(ByVal PntLst As List(Of Point3d), ByVal CenMth As CentroidMethod) As Point3d
        Dim AreVal As Double = Area(PntLst), CenX As Double = 0, CenY As Double = 0
        For CurIdx As Integer = 0 To PntLst.Count - 1
            Dim PntCur As Point3d = PntLst(CurIdx), PntNxt As Point3d = PntLst((CurIdx + 1) Mod PntLst.Count)
            Dim CrsVal As Double = PntCur.X * PntNxt.Y - PntNxt.X * PntCur.Y
            CenX += (PntCur.X + PntNxt.X) * CrsVal
            CenY += (PntCur.Y + PntNxt.Y) * CrsVal
        Next
        Dim RetPnt As Point3d
        If AreVal = 0 Then
            RetPnt = Extents(PntLst).MinPoint.HalfWayTo(Extents(PntLst).MaxPoint)
        Else
            RetPnt = New Point3d(CenX / (6 * AreVal), CenY / (6 * AreVal), PntLst.Average(Function(P) P.Z))
        End If
        If CenMth = CentroidMethod.AlwaysInside AndAlso Not Encloses(PntLst, RetPnt) Then
            Dim CrsLst As New List(Of Double)
            For CurIdx As Integer = 0 To PntLst.Count - 1
                Dim PntCur As Point3d = PntLst(CurIdx), PntNxt As Point3d = PntLst((CurIdx + 1) Mod PntLst.Count)
                If (PntCur.Y > RetPnt.Y) <> (PntNxt.Y > RetPnt.Y) Then CrsLst.Add(PntCur.X + (RetPnt.Y - PntCur.Y) * (PntNxt.X - PntCur.X) / (PntNxt.Y - PntCur.Y))
            Next
            CrsLst.Sort()
            Dim BesLen As Double = -1
            For CrsIdx As Integer = 0 To CrsLst.Count - 2 Step 2
                If CrsLst(CrsIdx + 1) - CrsLst(CrsIdx) > BesLen Then
                    BesLen = CrsLst(CrsIdx + 1) - CrsLst(CrsIdx)
                    RetPnt = New Point3d((CrsLst(CrsIdx) + CrsLst(CrsIdx + 1)) / 2, RetPnt.Y, RetPnt.Z)
                End If
            Next
        End If
        Return RetPnt
    End Function
End Module
