Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime

''' <summary>
''' The plug-in's start: the host creates this class when it loads TorneTix.dll and calls Initialize.
''' </summary>
Public Class AppStart
    Implements IExtensionApplication

    ''' <summary>
    ''' Sets up what the commands read from AppSupport before the first command runs.
    ''' </summary>
    Public Sub Initialize() Implements IExtensionApplication.Initialize
        RemoveHandler Application.DisplayingOptionDialog, AddressOf AppCommand.CivOptionsTab
        AddHandler Application.DisplayingOptionDialog, AddressOf AppCommand.CivOptionsTab
    End Sub

    Public Sub Terminate() Implements IExtensionApplication.Terminate
    End Sub

End Class

''' <summary>
''' The commands of the plug-in, each under the key its code already uses (registry section or form ObjKey);
''' the other parts of this module (AppCommand.*.vb) hold the commands of one area each.
''' </summary>
Partial Public Module AppCommand

    <CommandMethod("C3DTools", "ProExtOpt", CommandFlags.Modal)>
    Public Sub ProExtOpt()
        ProCmdUtils.ExportFile()
    End Sub

    <CommandMethod("C3DTools", "ProGenPln", CommandFlags.Modal)>
    Public Sub ProGenPln()
        ProCmdUtils.GenCommands()
    End Sub

End Module
