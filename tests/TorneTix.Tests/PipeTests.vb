Imports System.Text.RegularExpressions

''' <summary>C9 PipStrRen, C10 EpaSwmInp and S2 EpaSwmSur.</summary>
Public Class PipeTests
    ''' <summary>A network along alignment 20 (west to east) with structures at stations 80, 10 and 50.</summary>
    Private Const Network As String =
        "Alignment 20 Name=Main Pts=[0,0,0;100,0,0]" & vbLf &
        "Network 10 Name=Storm ReferenceAlignmentId=20" & vbLf &
        "Structure 31 Name=MH-7 NetworkId=10 Location=80,5,0" & vbLf &
        "Structure 32 Name=MH-3 NetworkId=10 Location=10,-5,0" & vbLf &
        "Structure 33 Name=CB12 NetworkId=10 Location=50,2,0"

    Private Shared Function Names(ByVal Run As HostRun) As String
        Return String.Join(" ", Regex.Matches(Run.Drawing(), "(?m)^Structure (\w+) .*?Name=(\S+)").Cast(Of Match).
                           OrderBy(Function(M) M.Groups(1).Value).Select(Function(M) M.Groups(2).Value))
    End Function

    <Fact>
    Public Sub RenameNumbersStructuresInPickedOrderFromTheLowestNumber()
        Using Run As New HostRun(Network, "command PipStrRen", "> 33 31 32", "> Picked")
            Assert.Empty(Run.Errors)
            Assert.Equal("MH-4 MH-5 CB3", Names(Run))
        End Using
    End Sub

    <Fact>
    Public Sub RenameByStationFollowsTheReferenceAlignment()
        Using Run As New HostRun(Network, "command PipStrRen", "> 33 31 32", "> Station")
            Assert.Equal("MH-5 MH-3 CB4", Names(Run))
        End Using
    End Sub

    <Fact>
    Public Sub RenameOfASingleStructureWarnsAndChangesNothing()
        Using Run As New HostRun(Network, "command PipStrRen", "> 31")
            Assert.Contains("Insufficient number of structures selected", Run.Output)
            Assert.Equal("MH-7 MH-3 CB12", Names(Run))
        End Using
    End Sub
End Class
