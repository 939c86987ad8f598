Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

' One home for the helper names that stand in several modules (BC30562).
Partial Public Class PntFileImport
    ''' <summary>
    ''' Each wrapper passes its arguments unchanged to the matching shared module, so parsing and
    ''' results for empty or malformed text follow SupExtStrings.
    ''' </summary>
    Private Shared Function ToInteger(ByVal PrcStr As String) As Integer
        Return SupExtStrings.ToInteger(PrcStr)
    End Function
    Private Shared Function ToDouble(ByVal PrcStr As String) As Double
        Return SupExtStrings.ToDouble(PrcStr)
    End Function
    ''' <summary>
    ''' PlnOnl goes through untouched to SupExtExtents3d.Encloses, which decides what it changes in
    ''' the test.
    ''' </summary>
    Private Shared Function Encloses(ByVal ExtVal As Extents3d, ByVal PntVal As Point3d, ByVal PlnOnl As Boolean) As Boolean
        Return SupExtExtents3d.Encloses(ExtVal, PntVal, PlnOnl)
    End Function
    ''' <summary>
    ''' All styling comes from SupExtControls.SetDark, applied to the given control.
    ''' </summary>
    Private Shared Sub SetDark(ByVal Ctl As Control)
        SupExtControls.SetDark(Ctl)
    End Sub
End Class
