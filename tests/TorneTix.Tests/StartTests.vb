''' <summary>P1: the host loads the plug-in, Initialize runs and the commands are registered.</summary>
Public Class StartTests
    <Fact>
    Public Sub PluginStartsAndRegistersCommands()
        Using Run As New HostRun("Line 100 StartPoint=0,0,0 EndPoint=10,0,0")
            Assert.Contains("Initialized TorneTix.AppStart", Run.Output)
            Dim Registered As String() = Run.Output.Split({vbLf}, StringSplitOptions.None).First(Function(L) L.StartsWith("Commands:")).Split(" "c)
            Assert.Contains("ProExtOpt", Registered)
            Assert.Contains("ProGenPln", Registered)
            Assert.Empty(Run.Errors)
        End Using
    End Sub
End Class
