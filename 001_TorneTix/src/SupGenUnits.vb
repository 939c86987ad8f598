Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices

Public Module SupGenUnits
    ''' <summary>Metres in one unit of an INSUNITS code (1 for unknown codes).</summary>
    Private Function Metres(ByVal UniCod As Integer) As Double
        If UniCod = -1 Then UniCod = Application.GetSystemVariable("INSUNITS")
        Select Case UniCod
            Case UnitsValue.Inches : Return 0.0254
            Case UnitsValue.Feet : Return 0.3048
            Case UnitsValue.Miles : Return 1609.344
            Case UnitsValue.Millimeters : Return 0.001
            Case UnitsValue.Centimeters : Return 0.01
            Case UnitsValue.Kilometers : Return 1000.0
            Case UnitsValue.Yards : Return 0.9144
            Case UnitsValue.USSurveyFeet : Return 1200.0 / 3937.0
            Case Else : Return 1.0
        End Select
    End Function

    ''' <summary>Target units in one source unit (INSUNITS codes; -1 = the drawing's units).</summary>
    Public Function UnitScale(ByVal SrcUni As Integer, ByVal TarUni As Integer) As Double
        Return Metres(SrcUni) / Metres(TarUni)
    End Function
End Module
