Imports Autodesk.AutoCAD.DatabaseServices

Partial Public Module SupExtDatabase
    ''' <summary>The file version a version keyword ("2000" .. "2018") names; the newest for any other text.</summary>
    Public Function DwgVersEnum(ByVal VerTxt As String) As DwgVersion
        Select Case VerTxt
            Case "2000" : Return DwgVersion.AC1015
            Case "2004" : Return DwgVersion.AC1018
            Case "2007" : Return DwgVersion.AC1021
            Case "2010" : Return DwgVersion.AC1024
            Case "2013" : Return DwgVersion.AC1027
            Case Else : Return DwgVersion.AC1032
        End Select
    End Function

    ''' <summary>Sets the drawing's saved view to show all of its model space.</summary>
    Public Sub ZoomExtents(ByVal DbsObj As Database)
        DbsObj.UpdateExt(True)
        Dim ExtMin As Autodesk.AutoCAD.Geometry.Point3d = DbsObj.Extmin : Dim ExtMax As Autodesk.AutoCAD.Geometry.Point3d = DbsObj.Extmax
        If ExtMin.X > ExtMax.X Then Exit Sub
        DbsObj.Variables("VIEWCTR") = New Autodesk.AutoCAD.Geometry.Point3d((ExtMin.X + ExtMax.X) / 2, (ExtMin.Y + ExtMax.Y) / 2, 0)
        DbsObj.Variables("VIEWSIZE") = Math.Max(ExtMax.Y - ExtMin.Y, 1.0)
    End Sub
End Module
