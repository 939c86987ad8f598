Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime

''' <summary>Surface commands: vertex thinning and the civil object, pond and stage/storage screens.</summary>
Partial Public Module AppCommand

    <CommandMethod("C3DTools", "SurDelPts", CommandFlags.Modal)>
    Public Sub SurDelPts()
        ' Vertex thinning runs in SurCmdUtils with no arguments; any selection happens there.
        SurCmdUtils.DeletePoints()
    End Sub

    <CommandMethod("C3DTools", "CivObjRep", CommandFlags.Modal)>
    Public Sub CivObjRep()
        ' The replace, pond and stage/storage screens each open a new form modally, so the command
        ' ends only when its form closes.
        Application.ShowModalDialog(New CivObjReplace)
    End Sub

    <CommandMethod("C3DTools", "SurPndDes", CommandFlags.Modal)>
    Public Sub SurPndDes()
        Application.ShowModalDialog(New SurPondDesign)
    End Sub

    <CommandMethod("C3DTools", "SurIncVol", CommandFlags.Modal)>
    Public Sub SurIncVol()
        Application.ShowModalDialog(New SurVolumeIncr)
    End Sub

End Module
