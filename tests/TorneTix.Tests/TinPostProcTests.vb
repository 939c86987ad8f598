Imports System.IO
Imports System.IO.Compression
Imports Xunit

''' <summary>
''' Runs TinPostProc.exe as the mass-points form does: a child process given the .mpz path, with its
''' temp folder (TMP/TEMP/TMPDIR) in a new test folder that holds MPZ-site\site.mpc and site.mpi.
''' </summary>
Public Class TinPostProcTests
    Implements IDisposable

    Private ReadOnly TstDir As String = Path.Combine(Path.GetTempPath(), "TinPostProc-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly SrcFol As String = Path.Combine(TstDir, "tmp", "MPZ-site")

    ''' <summary>
    ''' XY holds shifted coordinates x0, y0, x1, y1, ... (offset 512000 / 4000000); ExtLin ends the
    ''' header. Returns the site.mpt records as "cells|sorted ids", sorted.
    ''' </summary>
    Private Function RunSite(ByVal ExtLin As String, ByVal ParamArray XY As Double()) As List(Of String)
        Directory.CreateDirectory(SrcFol)
        Dim Xs = XY.Where(Function(V, I) I Mod 2 = 0).ToArray
        Dim Ys = XY.Where(Function(V, I) I Mod 2 = 1).ToArray
        Using BinPts As New BinaryWriter(File.Create(Path.Combine(SrcFol, "site.mpc")))
            For Cnt As Integer = 0 To Xs.Length - 1
                BinPts.Write(512000 + Xs(Cnt)) : BinPts.Write(4000000 + Ys(Cnt)) : BinPts.Write(100.0)
            Next
        End Using
        File.WriteAllLines(Path.Combine(SrcFol, "site.mpi"), {"MassPoints Information Header", "PRJALI=TEST",
            "EASMIN=" & (512000 + Xs.Min), "NORMIN=" & (4000000 + Ys.Min), "EASMAX=" & (512000 + Xs.Max),
            "NORMAX=" & (4000000 + Ys.Max), "TINDIV=256", "NUMPTS=" & Xs.Length, "NUMTRI=???", ExtLin})

        Dim ExePth As String = New Uri(GetType(Global.TinPostProc.TinPostProc).Assembly.CodeBase).LocalPath
        Dim PrcInf As New ProcessStartInfo(ExePth, """" & Path.Combine(TstDir, "site.mpz") & """") With {.UseShellExecute = False}
        For Each EnvVar As String In {"TMP", "TEMP", "TMPDIR"}
            PrcInf.EnvironmentVariables(EnvVar) = Path.Combine(TstDir, "tmp")
        Next
        PrcInf.EnvironmentVariables("MONO_IOMAP") = "all"
        Using PrcRun As Process = Process.Start(PrcInf)
            Assert.True(PrcRun.WaitForExit(60000), "TinPostProc.exe did not end by itself")
        End Using

        Dim Result As New List(Of String)
        Using BinTri As New BinaryReader(File.OpenRead(Path.Combine(SrcFol, "site.mpt")))
            While BinTri.BaseStream.Position < BinTri.BaseStream.Length
                Dim Cells As String = String.Join(" ", BinTri.ReadBytes(4))
                Dim Ids As UInteger() = {BinTri.ReadUInt32, BinTri.ReadUInt32, BinTri.ReadUInt32}
                Array.Sort(Ids)
                Result.Add(Cells & "|" & String.Join(",", Ids))
            End While
        End Using
        Result.Sort()
        Return Result
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(TstDir) Then Directory.Delete(TstDir, True)
    End Sub

    <Fact>
    Public Sub DefaultMethodWritesIndexHeaderAndArchive()
        ' Square corners 0-3 and an inner point 4: four triangles round point 4.
        Dim Tris = RunSite("BNDACT=FALSE", 0, 0, 10, 0, 10, 10, 0, 10, 4, 6)
        ' Cells are min Y, min X, max Y, max X of 256 per axis (10 / 256 per cell, far edge kept at 255).
        Assert.Equal({"0 0 154 255|0,1,4", "0 0 255 102|0,3,4", "0 102 255 255|1,2,4", "154 0 255 255|2,3,4"}, Tris)
        Assert.Contains("NUMTRI=4", File.ReadAllText(Path.Combine(SrcFol, "site.mpi")))
        Using MpzZip As ZipArchive = ZipFile.OpenRead(Path.Combine(TstDir, "site.mpz"))
            Assert.Equal({"site.mpc", "site.mpi", "site.mpt"}, MpzZip.Entries.Select(Function(E) E.FullName).OrderBy(Function(N) N))
            Using HdrRdr As New StreamReader(MpzZip.GetEntry("site.mpi").Open)
                Assert.Contains("NUMTRI=4", HdrRdr.ReadToEnd)
            End Using
            Assert.Equal(64, MpzZip.GetEntry("site.mpt").Length)
        End Using
    End Sub

    <Fact>
    Public Sub StdMethodReplacesCollinearTriangle()
        ' Point 0 lies on the hull edge 1-2, so its insertion makes the collinear triangle 0-1-2,
        ' which the next point has to remove.
        Dim Tris = RunSite("TINMTH=STD", 0.05, 0, 0, 0, 0.1, 0, 1, 7)
        Assert.Equal({"0,1,3", "0,2,3"}, Tris.Select(Function(S) S.Split("|"c)(1)))
    End Sub

End Class
