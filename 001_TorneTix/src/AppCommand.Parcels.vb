Imports Autodesk.AutoCAD.Runtime

''' <summary>
''' Commands of the parcel screens.
''' </summary>
Partial Public Module AppCommand

    <CommandMethod("C3DTools", "ParLegWrt", CommandFlags.Modal)>
    Public Sub ParLegWrt()
        Autodesk.AutoCAD.ApplicationServices.Application.ShowModalDialog(New ParLegWriter)
    End Sub

End Module
