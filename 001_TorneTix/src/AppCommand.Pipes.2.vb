Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime

Partial Public Module AppCommand

    <CommandMethod("C3DTools", "EpaSwmInp", CommandFlags.Modal)>
    Public Sub EpaSwmInp()
        EpaSwmmCmdUtils.MakeInput()
    End Sub

    <CommandMethod("C3DTools", "EpaSwmSur", CommandFlags.Modal)>
    Public Sub EpaSwmSur()
        Application.ShowModalDialog(New EpaSwmmSurface)
    End Sub

End Module
