Imports Autodesk.AutoCAD.Runtime

''' <summary>
''' Entity data commands: the ObjDataCmds jobs on XD, OD and PS data.
''' </summary>
Partial Public Module AppCommand

    ''' <summary>
    ''' These commands pass no selection or options, so ObjDataCmds has to gather whatever input
    ''' each job needs.
    ''' </summary>
    <CommandMethod("C3DTools", "ObjDatBrk", CommandFlags.Modal)>
    Public Sub ObjDatBrk()
        ObjDataCmds.Break()
    End Sub

    <CommandMethod("C3DTools", "ObjDatCpy", CommandFlags.Modal)>
    Public Sub ObjDatCpy()
        ObjDataCmds.Copy()
    End Sub

    <CommandMethod("C3DTools", "ObjDatDel", CommandFlags.Modal)>
    Public Sub ObjDatDel()
        ObjDataCmds.Delete()
    End Sub

    <CommandMethod("C3DTools", "ObjDatElv", CommandFlags.Modal)>
    Public Sub ObjDatElv()
        ObjDataCmds.Elevate()
    End Sub

    <CommandMethod("C3DTools", "ObjDatExp", CommandFlags.Modal)>
    Public Sub ObjDatExp()
        ObjDataCmds.Explode()
    End Sub

    <CommandMethod("C3DTools", "ObjDatFnd", CommandFlags.Modal)>
    Public Sub ObjDatFnd()
        ' FindValue and Highlight run under the same Modal flag, so neither can be called from
        ' inside another command's prompt.
        ObjDataCmds.FindValue()
    End Sub

    <CommandMethod("C3DTools", "ObjDatHil", CommandFlags.Modal)>
    Public Sub ObjDatHil()
        ' The handler returns straight after the call; AppCommand keeps no state between these
        ' jobs.
        ObjDataCmds.Highlight()
    End Sub

End Module
