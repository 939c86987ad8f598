Imports Autodesk.AutoCAD.Runtime
Imports AcApp = Autodesk.AutoCAD.ApplicationServices.Application

''' <summary>
''' Entity data screens: the commands that open ObjDataCont (waits for the Civil slope labels).
''' </summary>
Partial Public Module AppCommand

    <CommandMethod("C3DTools", "ObjDatCon", CommandFlags.Modal)>
    Public Sub ObjDatCon()
        AcApp.ShowModalDialog(New ObjDataCont)
    End Sub

End Module
