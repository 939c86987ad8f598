' Collects lidar points in a temporary comma-separated text file and packs it into a LAZ file with
' a command-line tool. Callers set the current point's values with the Set methods, then AddPoint
' writes one line from them. HasIntensity and HasColor choose the columns and should stay fixed
' while points are added, because SaveAs builds the tool's parse string from the same flags.
' SaveAs closes the text file, runs the tool and removes temporary files; Abort discards the text
' file instead.
Imports System.Drawing
Imports System.Globalization
Imports System.IO
Imports System.Text
Public Class LidarWriter
Implements IDisposable

    Private Disposed As Boolean = False
    Private _TmpFil As String = ""
    Private _HasCol As Boolean = False
    Private _HasInt As Boolean = False
    Private _TarStr As StreamWriter = Nothing
    Private _PntCnt As UInt32 = 0
    Private _PntNor As Double = 0.0
    Private _PntEas As Double = 0.0
    Private _PntElv As Double = 0.0
    Private _PntCla As Integer = 0
    Private _PntInt As Short = 0
    Private _PntCol As Color
    Private _CmdEch As Boolean = True
    Private _BegTim As New Date

    Public Sub Abort()
        ' Abort closes and deletes the text file without producing a LAZ file, so the writer
        ' cannot be used after it.
        _TarStr.Close()
        _TarStr.Dispose()
        System.IO.File.Delete(_TmpFil)
    End Sub

    Public Sub New()
        ' CommandEcho starts True and can only be changed after construction, so this start
        ' message is always echoed.
        _BegTim = Now()
        ' Format N gives 32 hex digits with no hyphens, so each writer gets its own temp file.
        _TmpFil = IO.Path.GetTempPath & Guid.NewGuid().ToString("N") & ".txt"
        _TarStr = New StreamWriter(_TmpFil, False, Encoding.Default)
        If _CmdEch Then
            Call EchoString(ActEdt, "DS> Storing Lidar Points ... ", False)
            Call DoEvents()
        End If
    End Sub

    Public Sub AddPoint()
        ' Values persist between calls, so anything not set again repeats from the previous point,
        ' and an unset color writes 0,0,0. Invariant culture keeps the decimal point a period so
        ' commas only separate fields. With both flags, easting 100.5, northing 200.25, elevation
        ' 10, intensity 30, class 2 and color (10,20,30) give 100.5,200.25,10,30,2,10,20,30.
        If _HasInt = False AndAlso _HasCol = False Then
            Call _TarStr.WriteLine(String.Format(CultureInfo.InvariantCulture, "{0},{1},{2},{3}", _PntEas, _PntNor, _PntElv, _PntCla))
        ElseIf _HasInt = False AndAlso _HasCol = True Then
            Call _TarStr.WriteLine(String.Format(CultureInfo.InvariantCulture, "{0},{1},{2},{3},{4},{5},{6}", _PntEas, _PntNor, _PntElv, _PntCla, _PntCol.R, _PntCol.G, _PntCol.B))
        ElseIf _HasInt = True AndAlso _HasCol = False Then
            Call _TarStr.WriteLine(String.Format(CultureInfo.InvariantCulture, "{0},{1},{2},{3},{4}", _PntEas, _PntNor, _PntElv, _PntInt, _PntCla))
        ElseIf _HasInt = True AndAlso _HasCol = True Then
            Call _TarStr.WriteLine(String.Format(CultureInfo.InvariantCulture, "{0},{1},{2},{3},{4},{5},{6},{7}", _PntEas, _PntNor, _PntElv, _PntInt, _PntCla, _PntCol.R, _PntCol.G, _PntCol.B))
        End If
        _PntCnt = _PntCnt + 1
    End Sub

    Public Property CommandEcho As Boolean
        Get
            Return _CmdEch
        End Get
        Set(value As Boolean)
            _CmdEch = value
        End Set
    End Property

    Public Property HasColor As Boolean
        Get
            Return _HasCol
        End Get
        Set(value As Boolean)
            _HasCol = value
        End Set
    End Property

    Public Property HasIntensity As Boolean
        Get
            Return _HasInt
        End Get
        Set(value As Boolean)
            _HasInt = value
        End Set
    End Property

    Public ReadOnly Property PointCount As UInt32
        Get
            Return _PntCnt
        End Get
    End Property

    Public Overloads Sub SetClass(PntCla As Integer)
        _PntCla = PntCla
    End Sub

    Public Overloads Sub SetColor(PntCol As Color)
        _PntCol = PntCol
    End Sub

    Public Overloads Sub SetColor(R As Integer, G As Integer, B As Integer)
        ' Alpha is fixed at 255; FromArgb throws if any component lies outside 0 to 255.
        _PntCol = Color.FromArgb(255, R, G, B)
    End Sub

    Public Sub SetElevation(SetElv As Double)
        _PntElv = SetElv
    End Sub

    Public Sub SetIntensity(PntInt As Short)
        _PntInt = PntInt
    End Sub

    Public Overloads Sub SetPoint(PntEas As Double, PntNor As Double, PntElv As Double)
        _PntNor = PntNor
        _PntEas = PntEas
        _PntElv = PntElv
    End Sub

    Public Function SaveAs(LazFil As String) As Boolean
        Dim AscStr As String
        Dim BexExe As String
        Dim ComStr As String
        Dim SrtTim As Date

        ' Closing flushes every buffered line before the tool reads the file, and AddPoint cannot
        ' be used afterwards.
        _TarStr.Close()
        _TarStr.Dispose()
        If _CmdEch Then
            Call EchoString(ActEdt, "DS> Storing Lidar Points ... " & Now().Subtract(_BegTim).TotalSeconds.ToString("0.0000 Seconds"), True)
            Call DoEvents()
        End If

        ' The old target is removed first so the final existence check reports this run's output,
        ' not a leftover file.
        IO.File.Delete(LazFil)

        SrtTim = Now()
        ' The parse string follows AddPoint's column order, intensity before class: both flags
        ' give xyzicRGB, neither gives xyzc.
        ComStr = CStr(IIf(_HasInt, "xyzic", "xyzc"))
        If _HasCol Then ComStr &= "RGB"
        If _CmdEch Then
            Call EchoString(ActEdt, "DS> Packing LAZ File ... ", False)
            Call DoEvents()
        End If

        ' start by decompressing the laslaz support executable
        BexExe = Path.GetTempPath & "LasZipCli.exe"
        AscStr = My.Application.Info.DirectoryPath & "\SupportExec.bin"
        ' decompress the support executables
        Call DecompressFile(AscStr, System.IO.Path.GetFileName(BexExe), IO.Path.GetTempPath)

        Using ComExe As Process = New Process
            With ComExe
                .StartInfo.UseShellExecute = False
                .StartInfo.RedirectStandardOutput = True
                .StartInfo.CreateNoWindow = True
                .StartInfo.Arguments = "-i " & InQuotes(_TmpFil, """") & " -o " & InQuotes(LazFil, """") & " -iparse " & ComStr
                .StartInfo.FileName = BexExe
                .Start()
                ' Output is read to the end before waiting so the tool cannot block on a full
                ' pipe.
                .StandardOutput.ReadToEnd()
                .WaitForExit()
            End With
        End Using

        If _CmdEch Then
            Call EchoString(ActEdt, "DS> Packing LAZ File ... " & Now().Subtract(SrtTim).TotalSeconds.ToString("0.0000 Seconds"), True)
            Call DoEvents()
        End If
        IO.File.Delete(_TmpFil)
        ' also delete the executable
        IO.File.Delete(BexExe)

        ' Success is judged only by the target file existing; the tool's exit code is not read.
        Return IO.File.Exists(LazFil)

    End Function

#Region " IDisposable Support"
    Protected Overridable Sub Dispose(ByVal Disposing As Boolean)
        If Not Me.Disposed Then
            If Disposing AndAlso _TarStr IsNot Nothing Then
                _TarStr.Dispose()
            End If
        End If
        Me.Disposed = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
