Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Windows

''' <summary>
''' Commands of the coordinate-system screens.
''' </summary>
Partial Public Module AppCommand

    <CommandMethod("C3DTools", "PrjDwgSys", CommandFlags.Modal)>
    Public Sub PrjDwgSys()
        Autodesk.AutoCAD.ApplicationServices.Application.ShowModalDialog(New PrjDwgSysSet)
    End Sub

End Module
