''' <summary>The host loads the plug-in, Initialize runs and every command of the jobs is registered.</summary>
Public Class StartTests
    ''' <summary>
    ''' The command names of each job. Extra commands the host registers do not fail the test.
    ''' </summary>
    Private Shared ReadOnly JobCommands As String() = {
        "_-TORRERO_FIGLABINF", "_-TORRERO_FIGVTXLIN", "SurElvLab", "FeaEdtCmd", "SurDelPts", "SurQueDbs", "ProExtOpt", "ProGenPln",
        "PipStrRen", "EpaSwmInp", "ObjDatBrk", "ObjDatCpy", "ObjDatDel", "ObjDatElv", "ObjDatExp", "ObjDatFnd", "ObjDatHil",
        "SurLidPad", "SurLidGnd", "SurLidClr", "SurLidCom", "SurLidCnv", "SurLidCrp", "SurLidDwg", "SurLidTil", "SurLidLst",
        "SurLidPlt", "SurLidPrj", "SurLidRot", "SurLidScl", "SurLidSpl",
        "CivObjRep", "EpaSwmSur", "ObjDatCon", "ObjDatLab", "ObjDatPrp", "ObjDatGrd", "PrjDwgSys", "ProStaElv", "SurMasPts",
        "SurPndDes", "SurIncVol", "ImgThmRev", "MapPub", "PntAddTrv", "ParLegWrt", "PntDesKey", "PntFilImp", "GeoBorImp",
        "ImgWmsGet", "PrjAltGrd", "PrjCurTrk", "SelVueSel"}

    <Fact>
    Public Sub PluginStartsAndRegistersEveryJobCommand()
        Using Run As New HostRun("Line 100 StartPoint=0,0,0 EndPoint=10,0,0")
            Assert.Contains("Initialized TorneTix.AppStart", Run.Output)
            ' The host prints the registered names on one space-separated line starting with
            ' "Commands:". Only the first such line is read, and its label becomes one more item
            ' that matches no job.
            Dim Registered As String() = Run.Output.Split({vbLf}, StringSplitOptions.None).First(Function(L) L.StartsWith("Commands:")).Split(" "c)
            ' Except yields the listed names missing from the registered set, which must be none.
            Assert.Empty(JobCommands.Except(Registered))
            Assert.Empty(Run.Errors)
        End Using
    End Sub
End Class
