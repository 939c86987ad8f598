Option Strict On

Imports System.IO

''' <summary>
''' Unpacks a LAZ command-line tool from the application folder into the temp folder, runs it once
''' to convert SrcFil into TarFil with the -compatible switch, and deletes the tool when the run has
''' finished.
''' </summary>
Public Module LidarConverter
	'
	'
	Public Sub ProcessFile(ByVal SrcFil As String, ByVal TarFil As String)
		Dim _TmpExe As String = Path.GetTempPath() & "LasZipCli.exe"
		Dim _SrcExe As String = My.Application.Info.DirectoryPath & "\" & "SupportExec.bin"
		' DecompressFile gets the file name and the temp folder separately; together they form
		' _TmpExe, the path that is run and then deleted.
		DecompressFile(_SrcExe, Path.GetFileName(_TmpExe), Path.GetTempPath())
		'
		'
		Using _LasCli As New Process
			'
			'
			With _LasCli
				'
				'
				.StartInfo.UseShellExecute = False
				.StartInfo.RedirectStandardOutput = True
				.StartInfo.CreateNoWindow = True
				'
				'
				.StartInfo.Arguments = "-i " & SrcFil.InQuotes("""") & " -compatible -o " & TarFil.InQuotes("""")
				.StartInfo.FileName = _TmpExe
				'
				'
				.Start()
				' The output is read to its end before WaitForExit, so the child process cannot
				' stall on a full output pipe while this thread waits.
				.StandardOutput.ReadToEnd()
				.WaitForExit()
				'
				'
			End With
			'
			'
		End Using
		File.Delete(_TmpExe)
	End Sub
End Module
