Imports Autodesk.AutoCAD.Runtime

Partial Public Module AppCommand

    ' Lidar commands: the Subs of SurLidarUtils.

    <CommandMethod("C3DTools", "SurLidPad", CommandFlags.Modal)>
    Public Sub SurLidPad()
        ' Each command in this part forwards straight to SurLidarUtils with no arguments, so any
        ' prompting, file choice or selection for the lidar step has to happen inside that call.
        SurLidarUtils.BuildingPads()
    End Sub

    ''' <summary>
    ''' Registered under the C3DTools group; CommandFlags.Modal keeps the host from starting it
    ''' while another command is active, so it cannot be run transparently from a prompt.
    ''' </summary>
    <CommandMethod("C3DTools", "SurLidGnd", CommandFlags.Modal)>
    Public Sub SurLidGnd()
        SurLidarUtils.ClassGround()
    End Sub

    ''' <summary>
    ''' The global name in the attribute is what users type at the command line; the Sub's own name
    ''' is not seen by the host.
    ''' </summary>
    <CommandMethod("C3DTools", "SurLidClr", CommandFlags.Modal)>
    Public Sub SurLidClr()
        SurLidarUtils.ColorByImage()
    End Sub

    <CommandMethod("C3DTools", "SurLidCom", CommandFlags.Modal)>
    Public Sub SurLidCom()
        SurLidarUtils.CombineFiles()
    End Sub

    <CommandMethod("C3DTools", "SurLidCnv", CommandFlags.Modal)>
    Public Sub SurLidCnv()
        SurLidarUtils.ConvertFiles()
    End Sub

    <CommandMethod("C3DTools", "SurLidCrp", CommandFlags.Modal)>
    Public Sub SurLidCrp()
        SurLidarUtils.CropBoundary()
    End Sub

    <CommandMethod("C3DTools", "SurLidDwg", CommandFlags.Modal)>
    Public Sub SurLidDwg()
        SurLidarUtils.DrawingMake()
    End Sub

    <CommandMethod("C3DTools", "SurLidTil", CommandFlags.Modal)>
    Public Sub SurLidTil()
        SurLidarUtils.DrawTiles()
    End Sub

    <CommandMethod("C3DTools", "SurLidLst", CommandFlags.Modal)>
    Public Sub SurLidLst()
        ' Nothing is returned or checked after the call, so results and errors reach the user only
        ' through SurLidarUtils itself or the host.
        SurLidarUtils.ListReport()
    End Sub

    <CommandMethod("C3DTools", "SurLidPlt", CommandFlags.Modal)>
    Public Sub SurLidPlt()
        SurLidarUtils.PlotPoints()
    End Sub

    <CommandMethod("C3DTools", "SurLidPrj", CommandFlags.Modal)>
    Public Sub SurLidPrj()
        SurLidarUtils.ProjectTo()
    End Sub

    <CommandMethod("C3DTools", "SurLidRot", CommandFlags.Modal)>
    Public Sub SurLidRot()
        SurLidarUtils.Rotate()
    End Sub

    <CommandMethod("C3DTools", "SurLidScl", CommandFlags.Modal)>
    Public Sub SurLidScl()
        SurLidarUtils.Scale()
    End Sub

    <CommandMethod("C3DTools", "SurLidSpl", CommandFlags.Modal)>
    Public Sub SurLidSpl()
        ' Splitting uses the same plain pattern: the handler holds no state of its own between
        ' runs.
        SurLidarUtils.SplitFile()
    End Sub

End Module
