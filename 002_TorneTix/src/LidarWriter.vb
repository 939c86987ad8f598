' Collects lidar points one at a time as comma-separated lines in a temporary text file, then
' hands that file to an external command-line packer to produce a LAZ file. The caller sets
' HasIntensity and HasColor, then for each point calls the Set methods followed by AddPoint.
' SaveAs closes the text file, builds a parse string matching the column layout, runs the packer
' and deletes the temporary files, while Abort discards the text file instead. Both flags must
' stay unchanged from the first AddPoint through SaveAs, because each line's columns and the parse
' string are built from them.
Option Strict On

Public Class LidarWriter
	Implements IDisposable
	Private Disposed As Boolean = False
	'
	'
	Public Sub Abort()
		_TarStr.Close()
		_TarStr.Dispose()
		' Closing the stream first releases its handle on the temporary file so the delete is not
		' blocked.
		IO.File.Delete(_TmpFil)
	End Sub
	'
	Private _TmpFil As String = ""
	Private _HasCol As Boolean = False
	Private _HasInt As Boolean = False
	Private _TarStr As IO.StreamWriter = Nothing
	'
	Public Sub New()
		_BegTim = Now
		_TmpFil = IO.Path.GetTempPath() & "tempfile.txt"
		'
		'
		_TarStr = New IO.StreamWriter(_TmpFil, False, System.Text.Encoding.Default)
		' Field initializers run before this body, so _CmdEch is still True here and this start
		' message always appears; setting CommandEcho later only affects later messages.
		If _CmdEch Then EchoString(ActEdt, "DS> Storing Lidar Points ... ", False) : DoEvents()
	End Sub
	'
	Private _PntCnt As UInt32 = CUInt(0)
	''' <summary>
	''' Writes whatever point values are currently held; values persist between calls, so any value
	''' not set again is reused from the previous point, e.g. the class stays until SetClass is
	''' called again.
	''' </summary>
	Public Sub AddPoint()
		If _HasInt = False AndAlso _HasCol = False Then
			_TarStr.WriteLine(FormattableString.Invariant($"{_PntEas},{_PntNor},{_PntElv},{_PntCla}"))
		ElseIf _HasInt = False AndAlso _HasCol = True Then
			_TarStr.WriteLine(FormattableString.Invariant($"{_PntEas},{_PntNor},{_PntElv},{_PntCla},{_PntCol.R},{_PntCol.G},{_PntCol.B}"))
		ElseIf _HasInt = True AndAlso _HasCol = False Then
			' The mask widens the signed Int16 to Integer and keeps the low 16 bits, so a stored
			' -1 is written as 65535 and intensities above 32767 pass through unchanged.
			_TarStr.WriteLine(FormattableString.Invariant($"{_PntEas},{_PntNor},{_PntElv},{_PntInt And &HFFFF},{_PntCla}"))
		ElseIf _HasInt = True AndAlso _HasCol = True Then
			_TarStr.WriteLine(FormattableString.Invariant($"{_PntEas},{_PntNor},{_PntElv},{_PntInt And &HFFFF},{_PntCla},{_PntCol.R},{_PntCol.G},{_PntCol.B}"))
		End If
		_PntCnt += CUInt(1)
	End Sub
	'
	Private _BegTim As Date = Nothing
	Private _CmdEch As Boolean = True
	'
	Public Property CommandEcho As Boolean
		Get
			Return _CmdEch
		End Get
		Set(ByVal Echo As Boolean)
			_CmdEch = Echo
		End Set
	End Property
	'
	Public Property HasColor As Boolean
		Get
			Return _HasCol
		End Get
		Set(ByVal SetVal As Boolean)
			_HasCol = SetVal
		End Set
	End Property
	'
	Public Property HasIntensity As Boolean
		Get
			Return _HasInt
		End Get
		Set(ByVal SetVal As Boolean)
			_HasInt = SetVal
		End Set
	End Property
	'


	Public ReadOnly Property PointCount As UInt32
		Get
			Return _PntCnt
		End Get
	End Property
	'
	Private _PntNor As Double = 0.0
	Private _PntEas As Double = 0.0
	Private _PntElv As Double = 0.0
	Private _PntCla As Integer = 0
	Private _PntInt As Int16 = 0%
	Private _PntCol As Drawing.Color
	'
	Public Sub SetClass(ByVal PntCla As Integer)
		_PntCla = PntCla
	End Sub
	'
	Public Sub SetColor(ByVal PntCol As Drawing.Color)
		_PntCol = PntCol
	End Sub
	'
	Public Sub SetColor(ByVal R As Integer, ByVal G As Integer, ByVal B As Integer)
		_PntCol = Drawing.Color.FromArgb(255, R, G, B)
	End Sub
	'
	Public Sub SetElevation(ByVal SetElv As Double)
		_PntElv = SetElv
	End Sub
	'
	Public Sub SetIntensity(ByVal PntInt As Int16)
		_PntInt = PntInt
	End Sub
	'
	Public Overloads Sub SetPoint(ByVal PntEas As Double, ByVal PntNor As Double, ByVal PntElv As Double)
		_PntNor = PntNor
		_PntEas = PntEas
		_PntElv = PntElv
	End Sub
	'
	Public Function SaveAs(ByVal LazFil As String) As Boolean
		' Closing flushes every buffered line so the packer reads the complete file; AddPoint
		' cannot be used after this.
		_TarStr.Close() : _TarStr.Dispose()
		' Elapsed time is measured from construction, e.g. 2.5 seconds is echoed as "2.5000
		' Seconds".
		If _CmdEch Then EchoString(ActEdt, "DS> Storing Lidar Points ... " & Now.Subtract(_BegTim).TotalSeconds.ToString("0.0000 Seconds"), True) : DoEvents()
		'
		'
		IO.File.Delete(LazFil)
		Dim _SrcTim As Date = Now
		' The parse letters name the columns in the order AddPoint writes them; with both flags
		' set the string is xyzicRGB for east, north, elevation, intensity, class, R, G, B.
		Dim _LasInp As String = CStr(IIf(_HasInt, "xyzic", "xyzc"))
		If _HasCol Then _LasInp &= "RGB"
		If _CmdEch Then EchoString(ActEdt, "DS> Packing LAZ File ... ", False) : DoEvents()
		'
		'
		Dim _TmpExe As String = IO.Path.GetTempPath() & "LasZipCli.exe"
		Dim _SrcExe As String = My.Application.Info.DirectoryPath & "\" & "SupportExec.bin"
		DecompressFile(_SrcExe, IO.Path.GetFileName(_TmpExe), IO.Path.GetTempPath())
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
				.StartInfo.Arguments = "-i " & _TmpFil.InQuotes("""") & " -o " & LazFil.InQuotes("""") & " -iparse " & _LasInp
				.StartInfo.FileName = _TmpExe
				'
				'
				.Start()
				' Reading all output before waiting keeps the child process from blocking on a
				' full redirected output pipe.
				.StandardOutput.ReadToEnd()
				.WaitForExit()
				'
				'
			End With
			'
			'
		End Using
		If _CmdEch Then EchoString(ActEdt, "DS> Packing LAZ File ... " & Now.Subtract(_SrcTim).TotalSeconds.ToString("0.0000 Seconds"), True) : DoEvents()
		'
		'
		IO.File.Delete(_TmpFil)
		IO.File.Delete(_TmpExe)
		Return IO.File.Exists(LazFil)
	End Function
	'
	'
	Protected Overridable Sub Dispose(ByVal Disposing As Boolean)
		If Not Disposed Then
			If Disposing Then
				If _TarStr IsNot Nothing Then _TarStr.Dispose()
				'
				'
			End If
			'
			'
		End If
		'
		'
		Disposed = True
	End Sub
	Public Sub Dispose() Implements IDisposable.Dispose
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub
End Class
