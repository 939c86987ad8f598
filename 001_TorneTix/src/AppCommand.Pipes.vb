Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime

''' <summary>Pipe and drainage commands: structure renumbering, SWMM input file and SWMM surface.</summary>
Partial Public Module AppCommand

    <CommandMethod("C3DTools", "PipStrRen", CommandFlags.Modal)>
    Public Sub PipStrRen()
        ' Renumbering and SWMM input run straight from the helper modules with no arguments.
        StrCmdUtils.Rename()
    End Sub

    <CommandMethod("C3DTools", "EpaSwmInp", CommandFlags.Modal)>
    Public Sub EpaSwmInp()
        EpaSwmmCmdUtils.MakeInput()
    End Sub

    <CommandMethod("C3DTools", "EpaSwmSur", CommandFlags.Modal)>
    Public Sub EpaSwmSur()
        ' The surface screen opens as a modal dialog, so the command waits until it closes.
        Application.ShowModalDialog(New EpaSwmmSurface)
    End Sub

End Module
