Imports Autodesk.AutoCAD.Runtime
Imports AcApp = Autodesk.AutoCAD.ApplicationServices.Application

''' <summary>
''' Entity data commands: the ObjDataCmds jobs and the screens that read and write XD, OD and PS data.
''' </summary>
Partial Public Module AppCommand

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
        ObjDataCmds.FindValue()
    End Sub

    <CommandMethod("C3DTools", "ObjDatHil", CommandFlags.Modal)>
    Public Sub ObjDatHil()
        ObjDataCmds.Highlight()
    End Sub

    <CommandMethod("C3DTools", "ObjDatCon", CommandFlags.Modal)>
    Public Sub ObjDatCon()
        AcApp.ShowModalDialog(New ObjDataCont)
    End Sub

    <CommandMethod("C3DTools", "ObjDatLab", CommandFlags.Modal)>
    Public Sub ObjDatLab()
        AcApp.ShowModalDialog(New ObjDataLabel)
    End Sub

    <CommandMethod("C3DTools", "ObjDatPrp", CommandFlags.Modal)>
    Public Sub ObjDatPrp()
        AcApp.ShowModalDialog(New ObjDataProp)
    End Sub

    <CommandMethod("C3DTools", "ObjDatGrd", CommandFlags.Modal)>
    Public Sub ObjDatGrd()
        AcApp.ShowModalDialog(New ObjGridEdit)
    End Sub

End Module
