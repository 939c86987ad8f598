Imports Autodesk.AutoCAD.ApplicationServices.Core

Public Module SupGenUnits
    ''' <summary>Metres in one unit of an INSUNITS code (1 for unknown codes).</summary>
    Private Function Metres(ByVal UniCod As Integer) As Double
        If UniCod = -1 Then UniCod = Application.GetSystemVariable("INSUNITS")
        Select Case UniCod
            Case 1 : Return 0.0254
            Case 2 : Return 0.3048
            Case 3 : Return 1609.344
            Case 4 : Return 0.001
            Case 5 : Return 0.01
            Case 7 : Return 1000.0
            Case 10 : Return 0.9144
            Case 21 : Return 1200.0 / 3937.0
            Case Else : Return 1.0
        End Select
    End Function

    ''' <summary>Target units in one source unit (INSUNITS codes; -1 = the drawing's units).</summary>
    Public Function UnitScale(ByVal SrcUni As Integer, ByVal TarUni As Integer) As Double
        Return Metres(SrcUni) / Metres(TarUni)
    End Function
End Module
