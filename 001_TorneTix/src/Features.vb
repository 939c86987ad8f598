Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.Civil.DatabaseServices

''' <summary>Feature line helpers: site, 3-D offsets, weeding.</summary>
Public Module Features

    ''' <summary>The name of the feature line's site ("" when siteless).</summary>
    Public Function SiteName(FeaLin As FeatureLine) As String
        If FeaLin.SiteId.IsNull Then Return ""
        Dim FeaSit As Site = FeaLin.SiteId.GetObject(OpenMode.ForRead)
        Return FeaSit.Name
    End Function

    ''' <summary>A new feature line offset by HorDis to the side of SidPnt (for a closed line: outward unless SidPnt is inside) and raised by VerDis.</summary>
    Public Function Get3dOffsets(FeaOid As ObjectId, SidPnt As Point3d, HorDis As Double, VerDis As Double) As List(Of ObjectId)
        Dim OidLst As New List(Of ObjectId)
        Dim FeaLin As FeatureLine = FeaOid.GetObject(OpenMode.ForRead)
        Dim Pts As New List(Of Point3d)
        ' Parameters are read as whole vertex numbers from 0 to EndParam. On a closed line the
        ' last parameter lands back on the first vertex, so it is dropped: a closed four-vertex
        ' line has EndParam 4 and yields parameters 0 to 3.
        For Par As Integer = 0 To CInt(FeaLin.EndParam) - If(FeaLin.Closed, 1, 0)
            Pts.Add(FeaLin.GetPointAtParameter(Par))
        Next
        If Pts.Count < 2 Then Return OidLst
        Dim Cnt As Integer = Pts.Count
        Dim SidSgn As Double
        ' The shoelace sum Are is positive for an anticlockwise ring, whose right-hand normals
        ' point outward. The ray cast flips Ins at each edge crossed to the right of SidPnt. So
        ' SidSgn is 1 for an anticlockwise ring, and each of a clockwise ring or an inside SidPnt
        ' flips it.
        If FeaLin.Closed Then
            Dim Are As Double = 0
            Dim Ins As Boolean = False
            For I As Integer = 0 To Cnt - 1
                Dim A As Point3d = Pts(I), B As Point3d = Pts((I + 1) Mod Cnt)
                Are += A.X * B.Y - B.X * A.Y
                If (A.Y > SidPnt.Y) <> (B.Y > SidPnt.Y) AndAlso SidPnt.X < (B.X - A.X) * (SidPnt.Y - A.Y) / (B.Y - A.Y) + A.X Then Ins = Not Ins
            Next
            SidSgn = If(Are > 0, 1, -1) * If(Ins, -1, 1)
        Else
            ' An open line takes its side from the first segment only. From (0,0) to (1,0) with
            ' SidPnt (0,1) the cross product is 1, so SidSgn -1 turns the right normal toward the
            ' point.
            SidSgn = If((Pts(1).X - Pts(0).X) * (SidPnt.Y - Pts(0).Y) - (Pts(1).Y - Pts(0).Y) * (SidPnt.X - Pts(0).X) > 0, -1, 1)
        End If
        Dim OfsPts As New Point3dCollection
        For I As Integer = 0 To Cnt - 1
            ' Prv and Nxt are -1 past the ends of an open line, and there both normals come from
            ' the one existing segment.
            Dim Prv As Integer = If(I > 0, I - 1, If(FeaLin.Closed, Cnt - 1, -1))
            Dim Nxt As Integer = If(I < Cnt - 1, I + 1, If(FeaLin.Closed, 0, -1))
            Dim N1 As Point2d = RightNormal(Pts(If(Prv < 0, I, Prv)), Pts(If(Prv < 0, Nxt, I)))
            Dim N2 As Point2d = RightNormal(Pts(If(Nxt < 0, Prv, I)), Pts(If(Nxt < 0, I, Nxt)))
            Dim BisX As Double = N1.X + N2.X, BisY As Double = N1.Y + N2.Y
            ' Dividing by the bisector's dot with N1 keeps the offset HorDis from both segments.
            ' On a straight run Bis is 2n and Fac is HorDis/2. At a right turn Bis·N1 is 1, so the
            ' corner lands HorDis×√2 away. The 0.1 floor caps near-reversals at about 4.5×HorDis.
            Dim Fac As Double = HorDis * SidSgn / Math.Max(0.1, BisX * N1.X + BisY * N1.Y)
            OfsPts.Add(New Point3d(Pts(I).X + BisX * Fac, Pts(I).Y + BisY * Fac, Pts(I).Z + VerDis))
        Next
        ' The offset points go into a temporary 3-D polyline in the current space so
        ' FeatureLine.Create can build from its id, and the polyline is then erased.
        Using Ply As New Polyline3d(Poly3dType.SimplePoly, OfsPts, FeaLin.Closed)
            Dim Spc As BlockTableRecord = ActDbs.CurrentSpaceId.GetObject(OpenMode.ForWrite)
            Dim PlyOid As ObjectId = Spc.AppendEntity(Ply)
            OidLst.Add(FeatureLine.Create("", PlyOid, FeaLin.SiteId))
            Ply.Erase()
        End Using
        Return OidLst
    End Function

    ''' <summary>
    ''' The unit normal is turned clockwise from A→B in plan: (0,0) to (2,0) gives (0,-1).
    ''' </summary>
    Private Function RightNormal(A As Point3d, B As Point3d) As Point2d
        Dim Len As Double = Math.Sqrt((B.X - A.X) ^ 2 + (B.Y - A.Y) ^ 2)
        Return New Point2d((B.Y - A.Y) / Len, -(B.X - A.X) / Len)
    End Function

    ''' <summary>A feature line made from an object, placed in the named site with the named style.</summary>
    Public Sub FeatureAdd(ObjOid As ObjectId, SitNam As String, StyNam As String, FeaNam As Object)
        ' Sites are matched by exact name and the last match wins. No match leaves SitOid Null,
        ' and a Nothing FeaNam becomes an empty name.
        Dim SitOid As ObjectId = ObjectId.Null
        For Each Oid As ObjectId In Autodesk.Civil.ApplicationServices.CivilApplication.ActiveDocument.GetSiteIds
            If CType(Oid.GetObject(OpenMode.ForRead), Site).Name = SitNam Then SitOid = Oid
        Next
        FeatureLine.Create(If(FeaNam, "").ToString, ObjOid, SitOid)
    End Sub

    ''' <summary>Removes polyline vertices that turn by less than AngDeg degrees and lie within WedDis of the last kept vertex, keeping segments up to MaxDis.</summary>
    Public Sub Weed(Ply As Polyline, AngDeg As Double, WedDis As Double, MaxDis As Double)
        Dim I As Integer = 1
        ' Weeding stops at three vertices. An open line never tests its end vertices, while a
        ' closed one also tests its last vertex with C wrapping to vertex 0.
        Do While I < Ply.NumberOfVertices - If(Ply.Closed, 0, 1) AndAlso Ply.NumberOfVertices > 3
            Dim A As Point2d = Ply.GetPoint2dAt(I - 1)
            Dim B As Point2d = Ply.GetPoint2dAt(I)
            Dim C As Point2d = Ply.GetPoint2dAt((I + 1) Mod Ply.NumberOfVertices)
            ' The heading change is folded into 0 to 180°: headings 170° and -170° give 20°.
            Dim Trn As Double = Math.Abs(Math.Atan2(C.Y - B.Y, C.X - B.X) - Math.Atan2(B.Y - A.Y, B.X - A.X)) * 180 / Math.PI
            If Trn > 180 Then Trn = 360 - Trn
            If Trn < AngDeg AndAlso A.GetDistanceTo(B) < WedDis AndAlso A.GetDistanceTo(C) <= MaxDis Then
                Ply.RemoveVertexAt(I)
            Else
                I += 1
            End If
        Loop
    End Sub

End Module
