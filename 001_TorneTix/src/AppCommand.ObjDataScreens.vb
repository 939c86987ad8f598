Imports Autodesk.AutoCAD.Runtime
Imports AcApp = Autodesk.AutoCAD.ApplicationServices.Application

''' <summary>
''' Entity data screens: the commands that open ObjDataCont, ObjDataLabel, ObjDataProp and ObjGridEdit.
''' </summary>
Partial Public Module AppCommand

    ''' <summary>
    ''' Each command builds a new form and shows it through the host's ShowModalDialog, which holds
    ''' the command until the form closes.
    ''' </summary>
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

    ''' <summary>
    ''' The grid editor opens the same way; the form instance is not kept, so the next run builds
    ''' another one.
    ''' </summary>
    <CommandMethod("C3DTools", "ObjDatGrd", CommandFlags.Modal)>
    Public Sub ObjDatGrd()
        AcApp.ShowModalDialog(New ObjGridEdit)
    End Sub

End Module
