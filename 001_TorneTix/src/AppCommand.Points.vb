Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime

' The point and survey screens.
Partial Public Module AppCommand

    <CommandMethod("C3DTools", "PntFilImp", CommandFlags.Modal)>
    Public Sub PntFilImp()
        Application.ShowModalDialog(New PntFileImport)
    End Sub

End Module
