Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput

Partial Public Module AppSupport

    ''' <summary>Decimal places of point values; MapDefault.PntDecTol keeps it in step with the registry.</summary>
    Public AppPntDec As Integer = MapDefault.PntDecTol

    ''' <summary>The host product's name (system variable PRODUCT).</summary>
    Public Function ProductName(ByVal EdtObj As Editor) As String
        Return CStr(Application.GetSystemVariable("PRODUCT"))
    End Function

    ''' <summary>A registry value name kept apart for metric drawings (INSUNITS 4 to 6), whose templates differ.</summary>
    Public Function InsUniNam(ByVal ValNam As String) As String
        Dim InsUni As Integer = CInt(Application.GetSystemVariable("INSUNITS"))
        Return If(InsUni >= UnitsValue.Millimeters AndAlso InsUni <= UnitsValue.Meters, ValNam & "Met", ValNam)
    End Function

End Module
