Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.DatabaseServices.Styles

''' <summary>
''' Name and id lists of a civil document's point and point label styles (read through the database's
''' top transaction), and surface elevations.
''' </summary>
Public Module CivCommon

    Private Function StyleNames(ByVal StyIds As IEnumerable(Of ObjectId)) As Dictionary(Of ObjectId, String)
        Dim StyDic As New Dictionary(Of ObjectId, String)
        For Each StyOid As ObjectId In StyIds
            StyDic.Add(StyOid, CType(StyOid.GetObject(OpenMode.ForRead), StyleBase).Name)
        Next
        Return StyDic
    End Function

    ''' <summary>Point style names to ids (names compared ignoring case).</summary>
    Public Function PointStyleReference(ByVal CivDoc As CivilDocument) As Dictionary(Of String, ObjectId)
        Return StyleNames(CivDoc.Styles.PointStyles).ToDictionary(Function(k) k.Value, Function(k) k.Key, StringComparer.OrdinalIgnoreCase)
    End Function

    ''' <summary>Point label style names to ids (names compared ignoring case).</summary>
    Public Function PointLabelReference(ByVal CivDoc As CivilDocument) As Dictionary(Of String, ObjectId)
        Return StyleNames(CivDoc.Styles.LabelStyles.PointLabelStyles).ToDictionary(Function(k) k.Value, Function(k) k.Key, StringComparer.OrdinalIgnoreCase)
    End Function

    ''' <summary>Point style ids to names.</summary>
    Public Function PointStyleDictionary(ByVal CivDoc As CivilDocument) As Dictionary(Of ObjectId, String)
        Return StyleNames(CivDoc.Styles.PointStyles)
    End Function

    ''' <summary>Point label style ids to names.</summary>
    Public Function PointLabelDictionary(ByVal CivDoc As CivilDocument) As Dictionary(Of ObjectId, String)
        Return StyleNames(CivDoc.Styles.LabelStyles.PointLabelStyles)
    End Function

    ''' <summary>The surface elevation at the point's XY; -99999 where the surface does not reach.</summary>
    Public Function ElevationAt(ByVal SurObj As Autodesk.Civil.DatabaseServices.Surface, ByVal PntLoc As Autodesk.AutoCAD.Geometry.Point3d) As Double
        Try
            Return SurObj.FindElevationAtXY(PntLoc.X, PntLoc.Y)
        Catch ex As Autodesk.Civil.PointNotOnEntityException
            Return -99999.0
        End Try
    End Function

End Module
