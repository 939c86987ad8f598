' Compresses and expands files with System.IO.Compression: gzip for single files, zip for whole
' folders or single archive entries. Each routine opens and disposes its own streams or archive,
' so there is no shared state and no required call order. Gzip compression reads the whole source
' into memory before writing. Gzip expansion copies through a fixed buffer in a loop.
Imports System
Imports System.IO
Imports System.IO.Compression
Imports Microsoft.VisualBasic

Public Module GenCompression

#Region "Subroutine Compress Bz2"
Public Sub CompressBz2(ByVal SrcFil As String, ByVal TarZip As String)

End Sub
#End Region

#Region "Subroutine Compress Gzip"
Public Sub CompressGzip(ByVal SrcFil As String, ByVal TarZip As String)

    Using SrcStrm As FileStream = File.OpenRead(SrcFil)

        Using TarStrm As FileStream = File.Create(TarZip)

            ' The buffer holds the whole source file, so its length must fit in an Int32 for CInt.
            Dim SrcByt As Byte() = New Byte(CInt(SrcStrm.Length - 1)) {}

            SrcStrm.Read(SrcByt, 0, SrcByt.Length)

            ' This Using block ends before the outer ones, so GZipStream writes its trailing data
            ' into TarStrm while that stream is still open.
            Using CmpStrm As GZipStream = New GZipStream(TarStrm, CompressionMode.Compress)

                CmpStrm.Write(SrcByt, 0, SrcByt.Length)

            End Using

            SrcStrm.Close()
            TarStrm.Close()

        End Using

    End Using

End Sub
#End Region

#Region "Subroutine Compress Zip"
Public Sub CompressZip(ByVal SrcFol As String, ByVal TarZip As String)

    ' CreateFromDirectory fails when the target already exists, so any old archive is removed
    ' first; deleting a missing file does nothing.
    File.Delete(TarZip)

    ZipFile.CreateFromDirectory(SrcFol, TarZip, CompressionLevel.Optimal, False)

End Sub
#End Region

#Region "Subroutine Decompress Bz2"
Public Sub DecompressBz2(ByVal SrcFil As String, ByVal TarFil As String)

End Sub
#End Region

#Region "Subroutine Decompress Gzip"
Public Sub DecompressGzip(ByVal SrcFil As String, ByVal TarFil As String)

    Using SrcStrm As FileStream = New FileStream(SrcFil, FileMode.Open)

        Using TarStrm As FileStream = New FileStream(TarFil, FileMode.Create)

            ' The buffer is one more than five times the compressed length; the loop keeps
            ' reading, so output larger than the buffer is still copied whole.
            Dim SrcByt As Byte() = New Byte(FileLen(SrcFil) * 5) {}

            Using DeCmpStrm As GZipStream = New GZipStream(SrcStrm, CompressionMode.Decompress, False)

                Dim CurBytLen As Integer = DeCmpStrm.Read(SrcByt, 0, SrcByt.Length)

                Do While CurBytLen > 0

                    TarStrm.Write(SrcByt, 0, CurBytLen)

                    CurBytLen = DeCmpStrm.Read(SrcByt, 0, SrcByt.Length)

                Loop

            End Using

            SrcStrm.Close()
            TarStrm.Close()

        End Using

    End Using

End Sub
#End Region

#Region "Subroutine Decompress Zip"
Public Sub DecompressZip(ByVal SrcZip As String, ByVal TarFol As String)

    ZipFile.ExtractToDirectory(SrcZip, TarFol)

End Sub
#End Region

#Region "Function Decompress File"
Public Function DecompressFile(ByVal SrcZip As String, ByVal EmbFil As String, ByVal TarFol As String) As Boolean

    ' TarFol is joined by plain concatenation, so it must end with a path separator. Deleting any
    ' earlier copy makes the final existence check reflect this call only.
    File.Delete(TarFol & Path.GetFileName(EmbFil))

    Using ZipArc As ZipArchive = ZipFile.OpenRead(SrcZip)

        For Each ZipEnt As ZipArchiveEntry In ZipArc.Entries

            ' Both paths are uppercased and forward slashes become backslashes, so "Data/a.txt"
            ' matches "DATA\A.TXT".
            If ZipEnt.FullName.ToUpper.Replace("/", "\") = EmbFil.ToUpper.Replace("/", "\") Then

                ZipFileExtensions.ExtractToFile(ZipEnt, TarFol & Path.GetFileName(EmbFil), True)

                Exit For

            End If

        Next

    End Using

    DecompressFile = File.Exists(TarFol & Path.GetFileName(EmbFil))

End Function
#End Region

#Region "Function Folder Contents"
Public Function FolderContents(ByVal SrcZip As String) As List(Of String)

    FolderContents = New List(Of String)

    Using ZipArc As ZipArchive = ZipFile.OpenRead(SrcZip)

        For Each ZipEnt As ZipArchiveEntry In ZipArc.Entries

            FolderContents.Add(ZipEnt.FullName)

        Next

    End Using

End Function
#End Region


End Module
