Imports Autodesk.AutoCAD.Runtime

Partial Public Module AppCommand

    ''' <summary>Feature-line elevation points: add, compare with a surface, remove.</summary>
    <CommandMethod("C3DTools", "FeaEdtCmd", CommandFlags.Modal)>
    Public Sub FeaEdtCmd()
        FeaCmdUtils.EditCommands()
    End Sub

End Module
