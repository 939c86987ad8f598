Imports Autodesk.AutoCAD.Geometry

Public Module SupExtSolid2d
    ''' <summary>
    '''     Indicates if the object represents a triangle.
    ''' </summary>
    ''' <param name="SolObj">Solid Object</param>
    ''' <returns>Boolean</returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function IsTriangle(SolObj As Autodesk.AutoCAD.DatabaseServices.Solid) As Boolean
        ' A triangle means exactly three distinct points among the four stored corners. A
        ' quadrilateral gives four.
        Return UniquePoints(SolObj).Count = 3
    End Function

    ''' <summary>
    '''     Returns the Corners of a Solid2d
    ''' </summary>
    ''' <param name="SolObj">2d Solid Object</param>
    ''' <returns>A list of corners as Autodesk.AutoCAD.Geometry.Point3d.</returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetCorners(SolObj As Autodesk.AutoCAD.DatabaseServices.Solid) As List(Of Autodesk.AutoCAD.Geometry.Point3d)
        Dim PntLst As List(Of Autodesk.AutoCAD.Geometry.Point3d) = New List(Of Autodesk.AutoCAD.Geometry.Point3d)()
        ' A Solid stores its corners in zigzag order, so reading 0, 1, 3, 2 returns them in
        ' order around the outline. SetCorners applies the same swap back, and the two must
        ' stay mirrored.
        PntLst.Add(SolObj.GetPointAt(0))
        PntLst.Add(SolObj.GetPointAt(1))
        PntLst.Add(SolObj.GetPointAt(3))
        PntLst.Add(SolObj.GetPointAt(2))
        Return PntLst
    End Function

    ''' <summary>
    '''     Sets the corners of a Solid2d
    ''' </summary>
    ''' <param name="SolObj">2d Solid Object</param>
    ''' <param name="PntLst">List of Autodesk.AutoCAD.Geometry.Point3d</param>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub SetCorners(SolObj As Autodesk.AutoCAD.DatabaseServices.Solid, ByVal PntLst As List(Of Point3d))
        ' PntLst needs at least four points, or indexing throws. For a triangle, repeat the
        ' last corner.
        SolObj.SetPointAt(0, PntLst(0))
        SolObj.SetPointAt(1, PntLst(1))
        SolObj.SetPointAt(2, PntLst(3))
        SolObj.SetPointAt(3, PntLst(2))
    End Sub

    ''' <summary>
    '''     Returns the unique corner points of the object.
    ''' </summary>
    ''' <param name="SolObj">Solid Object</param>
    ''' <returns>A list of unique points as Autodesk.AutoCAD.Geometry.Point3d.</returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function UniquePoints(SolObj As Autodesk.AutoCAD.DatabaseServices.Solid) As List(Of Autodesk.AutoCAD.Geometry.Point3d)
        Dim PntLst As List(Of Autodesk.AutoCAD.Geometry.Point3d) = New List(Of Autodesk.AutoCAD.Geometry.Point3d)()

        For PntIdx As Integer = 0 To 3
            PntLst.Add(SolObj.GetPointAt(CShort(PntIdx)))
        Next

        ' The list is returned as is afterwards, so duplicates are expected to be removed in
        ' place.
        SupExtPoint3d.PurgeDups(PntLst, False)
        Return PntLst
    End Function
End Module
