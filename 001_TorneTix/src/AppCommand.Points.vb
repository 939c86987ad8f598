Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime

' The point and survey screens.
Partial Public Module AppCommand

    ''' <summary>
    ''' All four commands open a new form through the host's ShowModalDialog, which holds the
    ''' command until the form closes.
    ''' </summary>
    <CommandMethod("C3DTools", "PntFilImp", CommandFlags.Modal)>
    Public Sub PntFilImp()
        Application.ShowModalDialog(New PntFileImport)
    End Sub

    <CommandMethod("C3DTools", "PntDesKey", CommandFlags.Modal)>
    Public Sub PntDesKey()
        Application.ShowModalDialog(New PntDescKeys)
    End Sub

    <CommandMethod("C3DTools", "PntAddTrv", CommandFlags.Modal)>
    Public Sub PntAddTrv()
        Application.ShowModalDialog(New PntAddTraverse)
    End Sub

    ''' <summary>
    ''' The bore import follows the same modal pattern; the form instance is dropped once it closes.
    ''' </summary>
    <CommandMethod("C3DTools", "GeoBorImp", CommandFlags.Modal)>
    Public Sub GeoBorImp()
        Application.ShowModalDialog(New GeoBoreImport)
    End Sub

End Module
