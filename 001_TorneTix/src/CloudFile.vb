Imports System.Globalization
Imports System.IO
Imports Autodesk.AutoCAD.Geometry
Imports TorneTix.CloudSupport

''' <summary>
''' A point cloud in memory, read from and written to a cloud file chosen by its extension: LAS (.las, .laz
''' written uncompressed) through LASzip, and the text formats (x y z [class or intensity], comma or blank
''' separated; .xyzc holds the class and .xyzi the intensity in the fourth column).
''' </summary>
''' <summary>The fields a cloud's points are taken with (E_xyz: every point, x y z; passed as the step of Points).</summary>
Public Enum CloudFieldEnum
    E_xyz = 1
End Enum

Public Class CloudFile
    Implements IDisposable

    Private ReadOnly _PntLst As New List(Of CloudPoint)

    Public Sub Add(ByVal CldPnt As CloudPoint)
        _PntLst.Add(CldPnt)
    End Sub

    Public Sub AddList(ByVal PntLst As List(Of Point3d))
        For Each PntPos As Point3d In PntLst
            _PntLst.Add(New CloudPoint With {.X = PntPos.X, .Y = PntPos.Y, .Z = PntPos.Z})
        Next
    End Sub

    ''' <summary>Gives every point the class.</summary>
    Public Sub SetClassValue(ByVal ClaVal As Integer)
        For PntInd As Integer = 0 To _PntLst.Count - 1
            Dim CldPnt As CloudPoint = _PntLst(PntInd)
            CldPnt.C = CShort(ClaVal)
            _PntLst(PntInd) = CldPnt
        Next
    End Sub

    ''' <summary>Every StpVal-th point as a Point3d.</summary>
    Public Function Points(Optional ByVal StpVal As Integer = 1) As List(Of Point3d)
        Dim RetLst As New List(Of Point3d)
        For PntInd As Integer = 0 To _PntLst.Count - 1 Step Math.Max(1, StpVal)
            RetLst.Add(New Point3d(_PntLst(PntInd).X, _PntLst(PntInd).Y, _PntLst(PntInd).Z))
        Next
        Return RetLst
    End Function

    ''' <summary>Reads the points of the file (HdrOnl is not used: the points are always read).</summary>
    Public Sub Import(ByVal FilNam As String, Optional ByVal HdrOnl As Boolean = False)
        Dim FilExt As String = Path.GetExtension(FilNam).ToLower
        If FilExt = ".las" OrElse FilExt = ".laz" Then
            Using LidRdr As New LidarReader
                If LidRdr.Open(FilNam) Then
                    For PntInd As UInteger = 1 To LidRdr.PointCount
                        _PntLst.Add(LidRdr.GetRecord())
                    Next
                End If
                LidRdr.Close()
            End Using
            Exit Sub
        End If
        For Each TxtLin As String In File.ReadLines(FilNam)
            Dim TxtFld As String() = TxtLin.Split(New Char() {","c, " "c, ControlChars.Tab, ";"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim NumVal(3) As Double, FldCnt As Integer = 0
            Do While FldCnt < Math.Min(4, TxtFld.Length) AndAlso Double.TryParse(TxtFld(FldCnt), NumberStyles.Float, CultureInfo.InvariantCulture, NumVal(FldCnt))
                FldCnt += 1
            Loop
            ' Lines that do not start with three numbers (headers, comments) are skipped.
            If FldCnt < 3 Then Continue For
            Dim CldPnt As New CloudPoint With {.X = NumVal(0), .Y = NumVal(1), .Z = NumVal(2)}
            If FilExt = ".xyzc" Then CldPnt.C = CShort(NumVal(3))
            If FilExt = ".xyzi" Then CldPnt.I = CShort(Math.Min(NumVal(3), Short.MaxValue))
            _PntLst.Add(CldPnt)
        Next
    End Sub

    ''' <summary>Writes the points to the file; the extension picks the format.</summary>
    Public Function Export(ByVal FilNam As String) As Boolean
        Dim FilExt As String = Path.GetExtension(FilNam).ToLower
        If FilExt = ".las" OrElse FilExt = ".laz" Then
            Dim LazObj As New LASzip.Net.laszip
            LazObj.header.point_data_format = If(_PntLst.Any(Function(p) p.R > 0 OrElse p.G > 0 OrElse p.B > 0), CByte(2), CByte(0))
            LazObj.header.x_scale_factor = 0.001 : LazObj.header.y_scale_factor = 0.001 : LazObj.header.z_scale_factor = 0.001
            If _PntLst.Count > 0 Then
                LazObj.header.x_offset = Math.Floor(_PntLst.Min(Function(p) p.X))
                LazObj.header.y_offset = Math.Floor(_PntLst.Min(Function(p) p.Y))
                LazObj.header.z_offset = Math.Floor(_PntLst.Min(Function(p) p.Z))
            End If
            If LazObj.open_writer(FilNam, True) <> 0 Then Return False
            For Each CldPnt As CloudPoint In _PntLst
                LazObj.set_coordinates(New Double() {CldPnt.X, CldPnt.Y, CldPnt.Z})
                LazObj.point.classification = CByte(CldPnt.C And 31)
                LazObj.point.intensity = CUShort(Math.Max(0, CInt(CldPnt.I)))
                LazObj.point.rgb(0) = CldPnt.R : LazObj.point.rgb(1) = CldPnt.G : LazObj.point.rgb(2) = CldPnt.B
                LazObj.write_point()
            Next
            Return LazObj.close_writer() = 0
        End If
        Using TxtWrt As New StreamWriter(FilNam, False)
            For Each CldPnt As CloudPoint In _PntLst
                Dim TxtLin As String = String.Format(CultureInfo.InvariantCulture, "{0},{1},{2}", CldPnt.X, CldPnt.Y, CldPnt.Z)
                If FilExt = ".xyzc" Then TxtLin &= "," & CldPnt.C
                If FilExt = ".xyzi" Then TxtLin &= "," & CldPnt.I
                TxtWrt.WriteLine(If(FilExt = ".csv", TxtLin, TxtLin.Replace(","c, " "c)))
            Next
        End Using
        Return True
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _PntLst.Clear()
    End Sub

End Class
