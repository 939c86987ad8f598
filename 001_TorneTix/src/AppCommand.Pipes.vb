Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime

''' <summary>Pipe and drainage commands: structure renumbering, SWMM input file and SWMM surface.</summary>
Partial Public Module AppCommand

    <CommandMethod("C3DTools", "PipStrRen", CommandFlags.Modal)>
    Public Sub PipStrRen()
        StrCmdUtils.Rename()
    End Sub

End Module
