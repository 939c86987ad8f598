' Converts a point-cloud file by extracting a command-line tool into the temp folder, running it
' hidden on the source and target paths, waiting, then deleting it.
Imports System.IO
Public Module LidarConverter

Public Sub ProcessFile(SrcFil As String, TarFil As String)

    Dim PakExeNam As String = Path.GetTempPath & "LasZipCli.exe"
    Dim UsrFil As String = My.Application.Info.DirectoryPath & "\SupportExec.bin"
    Call DecompressFile(UsrFil, IO.Path.GetFileName(PakExeNam), IO.Path.GetTempPath)
    Using PakExeSrc As Process = New Process
        With PakExeSrc
            .StartInfo.UseShellExecute = False
            .StartInfo.RedirectStandardOutput = True
            .StartInfo.CreateNoWindow = True
            .StartInfo.Arguments = "-i " & InQuotes(SrcFil, """") & " -compatible -o " & InQuotes(TarFil, """")
            .StartInfo.FileName = PakExeNam
            .Start()
            ' Draining redirected output before waiting keeps the child from blocking on a full
            ' pipe.
            .StandardOutput.ReadToEnd()
            .WaitForExit()
        End With
    End Using
    System.IO.File.Delete(PakExeNam)
End Sub

End Module
