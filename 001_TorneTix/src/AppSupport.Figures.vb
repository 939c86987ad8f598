Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.GraphicsInterface

Partial Public Module AppSupport
    ''' <summary>
    ''' The figure-label overrule that _-TORRERO_FIGLABINF registers, sets up and turns on and off.
    ''' </summary>
    Public AppOvrObj As New FigLabelOverrule
End Module

''' <summary>
''' Draws labels on arcs, lines, faces, polylines, 3D polylines and feature lines: segment colour by slope,
''' segment labels (downhill arrow, grade, distance) and vertex ticks with station and elevation.
''' </summary>
Public Class FigLabelOverrule
    Inherits DrawableOverrule

    ''' <summary>
    ''' PrcActTog gates all extra drawing: while it is False, WorldDraw returns right after the
    ''' entity's own graphics.
    ''' </summary>
    Public PrcActTog, PrcArcObj, PrcLinObj, PrcFacObj, PrcPlnObj, PrcPl3Obj, PrcFeaObj, PrcRefObj As Boolean
    ''' <summary>
    ''' DrwSegCol colours each segment by slope and also needs a non-empty DrwSlpDic; DrwSegLbl
    ''' turns segment text on, and the Arr, Grd and Dis flags pick its parts.
    ''' </summary>
    Public DrwSegCol, DrwSegLbl, DrwSegArr, DrwSegGrd, DrwSegDis As Boolean
    ''' <summary>
    ''' DrwVtxLbl gates the tick, the station/elevation text and the high/low circles alike.
    ''' </summary>
    Public DrwVtxLbl, DrwVtxTic, DrwVtxSta, DrwVtxElv, DrwVtxLhl As Boolean
    ''' <summary>
    ''' Segments shorter than this in plan are neither coloured nor labelled, but they still add to
    ''' the station.
    ''' </summary>
    Public PrmMinLen As Double
    ''' <summary>
    ''' Keys are compared with the absolute grade as a ratio (rise over plan run), so 0.05 means 5%.
    ''' </summary>
    Public DrwSlpDic As New Dictionary(Of Double, Drawing.Color)

    Public Overrides Function WorldDraw(drawable As Drawable, wd As WorldDraw) As Boolean
        ' The base drawing comes first so the entity itself still shows; its result is passed back
        ' unchanged.
        Dim CurRes As Boolean = MyBase.WorldDraw(drawable, wd)
        If PrcActTog = False Then Return CurRes
        ' TryCast gives Nothing for a non-entity, and Vertices then returns an empty list, which
        ' the next check turns away.
        Dim CurPts As List(Of Point3d) = Vertices(TryCast(drawable, Entity))
        If CurPts.Count < 2 Then Return CurRes

        'text height from the mean segment length
        Dim CurLen As Double = 0
        For i As Integer = 1 To CurPts.Count - 1
            CurLen += Flat(CurPts(i - 1)).DistanceTo(Flat(CurPts(i)))
        Next
        ' Text height is the mean plan segment length over 20, with 0.01 as a floor: segments of
        ' 40 and 60 give a mean of 50 and a height of 2.5.
        Dim CurHgt As Double = Math.Max(CurLen / (CurPts.Count - 1) / 20.0, 0.01)

        Dim CurSta As Double = 0
        For i As Integer = 0 To CurPts.Count - 1
            Dim CurPnt As Point3d = CurPts(i)
            If i > 0 Then
                Dim CurBeg As Point3d = CurPts(i - 1)
                Dim CurDis As Double = Flat(CurBeg).DistanceTo(Flat(CurPnt))
                ' CurDis > 0 keeps the grade division away from zero-length plan segments, such as
                ' purely vertical ones.
                If CurDis > 0 AndAlso CurDis >= PrmMinLen Then
                    ' A rise of 0.5 over 25 gives 0.02, which is shown as "2.00%".
                    Dim CurGrd As Double = (CurPnt.Z - CurBeg.Z) / CurDis
                    If DrwSegCol AndAlso DrwSlpDic IsNot Nothing AndAlso DrwSlpDic.Count > 0 Then
                        Dim CurClr As Drawing.Color = SlopeColor(Math.Abs(CurGrd))
                        wd.SubEntityTraits.TrueColor = New Autodesk.AutoCAD.Colors.EntityColor(CurClr.R, CurClr.G, CurClr.B)
                        wd.Geometry.WorldLine(CurBeg, CurPnt)
                        ' The slope colour is set only around this one line; the reset keeps it
                        ' from carrying into the later text, tick and circle calls.
                        wd.SubEntityTraits.TrueColor = Nothing
                    End If
                    If DrwSegLbl Then
                        Dim CurTxt As New List(Of String)
                        ' The text runs from the start vertex to the end vertex, so "-->" points
                        ' toward a lower end and "<--" points back toward a lower start; flat
                        ' segments get no arrow.
                        If DrwSegArr AndAlso CurGrd <> 0 Then CurTxt.Add(If(CurGrd < 0, "-->", "<--"))
                        If DrwSegGrd Then CurTxt.Add(Format(CurGrd * 100.0, "0.00") & "%")
                        If DrwSegDis Then CurTxt.Add(Format(CurDis, "0.00"))
                        If CurTxt.Count > 0 Then
                            Dim CurMid As New Point3d((CurBeg.X + CurPnt.X) / 2, (CurBeg.Y + CurPnt.Y) / 2, (CurBeg.Z + CurPnt.Z) / 2)
                            ' The label lies along the segment at its 3D midpoint, for example
                            ' "--> -1.25% 40.00".
                            wd.Geometry.Text(CurMid, Vector3d.ZAxis, CurBeg.GetVectorTo(CurPnt), CurHgt, 1.0, 0.0, String.Join(" ", CurTxt))
                        End If
                    End If
                End If
                ' The station grows even for skipped short segments, so it stays the true plan
                ' distance from the first vertex.
                CurSta += CurDis
            End If
            If DrwVtxLbl Then
                If DrwVtxTic Then
                    ' The tick is a 45° diagonal through the vertex, CurHgt·√2 long.
                    Dim CurTic As New Vector3d(CurHgt / 2, CurHgt / 2, 0)
                    wd.Geometry.WorldLine(CurPnt - CurTic, CurPnt + CurTic)
                End If
                Dim CurTxt As New List(Of String)
                If DrwVtxSta Then CurTxt.Add(Format(CurSta, "0.00"))
                If DrwVtxElv Then CurTxt.Add(Format(CurPnt.Z, "0.00"))
                ' Horizontal text is set one height right of and below the vertex, for example
                ' "100.00 / 12.35".
                If CurTxt.Count > 0 Then wd.Geometry.Text(CurPnt + New Vector3d(CurHgt, -CurHgt, 0), Vector3d.ZAxis, Vector3d.XAxis, CurHgt, 1.0, 0.0, String.Join(" / ", CurTxt))
                'local high and low points
                If DrwVtxLhl AndAlso i > 0 AndAlso i < CurPts.Count - 1 Then
                    ' A sign change between the incoming and outgoing rise marks a peak or a sag;
                    ' a zero on either side does not count, and the end vertices are skipped
                    ' because they lack a neighbour.
                    Dim CurDn As Double = CurPnt.Z - CurPts(i - 1).Z, CurUp As Double = CurPts(i + 1).Z - CurPnt.Z
                    If (CurDn > 0 AndAlso CurUp < 0) OrElse (CurDn < 0 AndAlso CurUp > 0) Then wd.Geometry.Circle(CurPnt, CurHgt, Vector3d.ZAxis)
                End If
            End If
        Next
        Return CurRes
    End Function

    'colour of the largest slope step at or below the slope (the first step below all)
    Private Function SlopeColor(slope As Double) As Drawing.Color
        ' The search starts from the smallest key so slopes below every step still get a colour;
        ' with keys 0.02, 0.05 and 0.10, a slope of 0.07 takes 0.05 and a slope of 0.01 takes
        ' 0.02.
        Dim CurKey As Double = DrwSlpDic.Keys.Min
        For Each CurVal As Double In DrwSlpDic.Keys
            If CurVal <= slope AndAlso CurVal > CurKey Then CurKey = CurVal
        Next
        ' Keys.Min throws on an empty dictionary; WorldDraw calls this only when Count > 0.
        Return DrwSlpDic(CurKey)
    End Function

    ''' <summary>
    ''' Dropping Z makes every distance and grade run a plan length.
    ''' </summary>
    Private Shared Function Flat(pnt As Point3d) As Point3d
        Return New Point3d(pnt.X, pnt.Y, 0)
    End Function

    'vertices of the figure types the overrule is registered for
    Private Shared Function Vertices(ent As Entity) As List(Of Point3d)
        Dim CurPts As New List(Of Point3d)
        If TypeOf ent Is Autodesk.Civil.DatabaseServices.FeatureLine Then
            ' AllPoints includes the feature line's elevation points as well as its PI points, so
            ' each one becomes a vertex.
            For Each CurPnt As Point3d In CType(ent, Autodesk.Civil.DatabaseServices.FeatureLine).GetPoints(Autodesk.Civil.FeatureLinePointType.AllPoints)
                CurPts.Add(CurPnt)
            Next
        ElseIf TypeOf ent Is Face Then
            For i As Short = 0 To 3
                Dim CurPnt As Point3d = CType(ent, Face).GetVertexAt(i)
                ' A triangular face repeats its last corner; only a point equal to the previous
                ' one is dropped, so a triangle yields three points.
                If CurPts.Count = 0 OrElse Not CurPnt.IsEqualTo(CurPts(CurPts.Count - 1)) Then CurPts.Add(CurPnt)
            Next
        ElseIf TypeOf ent Is Line OrElse TypeOf ent Is Arc Then
            ' An arc gives just its two ends, so it is labelled as one straight chord.
            CurPts.Add(CType(ent, Curve).StartPoint)
            CurPts.Add(CType(ent, Curve).EndPoint)
        ElseIf TypeOf ent Is Curve Then
            Dim CurCrv As Curve = CType(ent, Curve)
            ' For polylines and 3D polylines the whole-number parameters fall on the vertices; on
            ' a closed polyline EndParam reaches the first vertex again, so the closing segment is
            ' included.
            For i As Integer = CInt(CurCrv.StartParam) To CInt(Math.Floor(CurCrv.EndParam))
                CurPts.Add(CurCrv.GetPointAtParameter(i))
            Next
        End If
        Return CurPts
    End Function
End Class
