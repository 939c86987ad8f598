' Reads points one at a time from a LAS or LAZ file through LASzip.Net. Open caches the header's
' extents, version, creation date and point count and sets a 1-based index. GetPoint and GetRecord
' each read the next point and advance that shared index, so mixing them still consumes points in
' file order. GetPoint stores the point in fields exposed by the read-only properties, while
' GetRecord returns a CloudPoint instead. Open must run first, and Close or Dispose releases the
' reader.
Imports System.Drawing
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Public Class LidarReader
Implements IDisposable

    Private Disposed As Boolean
    Private _LazObj As LASzip.Net.laszip

    Private _PntCnt As UInt32
    Private _PntInd As UInt32
    Private _CrdArr() As System.Double

    Private _FilExt As Extents3d
    Private _FilVer As Version
    Private _FltDat As Date

    Private _PntNor As System.Double
    Private _PntEas As System.Double
    Private _PntElv As System.Double
    Private _PntCla As Integer
    Private _PntInt As Short
    Private _PntCol As Color

    Public Sub GetPoint()
        ' The index runs from 1 to PointCount inclusive: with 3 points, calls 1 to 3 read and
        ' later calls change nothing.
        If _PntInd <= _PntCnt Then
            _LazObj.read_point()
            _LazObj.get_coordinates(_CrdArr)
            _PntEas = _CrdArr(0)
            _PntNor = _CrdArr(1)
            _PntElv = _CrdArr(2)
            _PntCla = _LazObj.point.classification
            ' Intensities above 1024 are divided by 1024 and rounded, so 40960 gives 40; values up
            ' to 1024 pass through unchanged.
            If _LazObj.point.intensity > 1024 Then
                _PntInt = CShort(_LazObj.point.intensity / 1024)
            Else
                _PntInt = _LazObj.point.intensity
            End If
            Dim RbgCol() As UShort = _LazObj.point.rgb
            ' If any channel exceeds 256, all three are treated as 16-bit and divided by 256:
            ' (65535, 32768, 0) becomes (256, 128, 0) after rounding.
            If RbgCol(0) > 2 ^ 8 OrElse RbgCol(1) > 2 ^ 8 OrElse RbgCol(2) > 2 ^ 8 Then
                RbgCol(0) = CUShort(RbgCol(0) / 256)
                RbgCol(1) = CUShort(RbgCol(1) / 256)
                RbgCol(2) = CUShort(RbgCol(2) / 256)
            End If
            ' Clamping catches the rounded 256 above and an unscaled channel of exactly 256, since
            ' Color.FromArgb rejects components over 255.
            RbgCol(0) = Math.Min(RbgCol(0), 255)
            RbgCol(1) = Math.Min(RbgCol(1), 255)
            RbgCol(2) = Math.Min(RbgCol(2), 255)
            _PntCol = Color.FromArgb(RbgCol(0), RbgCol(1), RbgCol(2))
            _PntInd += 1
        End If
    End Sub

    ''' <summary>
    ''' Past the last point this returns a new, unfilled CloudPoint without touching the reader.
    ''' </summary>
    Public Function GetRecord() As CloudSupport.CloudPoint
        Dim CldPnt As New CloudSupport.CloudPoint
        If _PntInd <= _PntCnt Then
            _LazObj.read_point()
            _LazObj.get_coordinates(_CrdArr)
            CldPnt.X = _CrdArr(0)
            CldPnt.Y = _CrdArr(1)
            CldPnt.Z = _CrdArr(2)
            CldPnt.C = _LazObj.point.classification
            ' Unlike GetPoint, intensity is not scaled but capped at Short.MaxValue, so 40000 is
            ' stored as 32767.
            CldPnt.I = CShort(Math.Min(CInt(_LazObj.point.intensity), CInt(Short.MaxValue)))
            Dim RbgCol() As UShort = _LazObj.point.rgb
            If RbgCol(0) > 2 ^ 8 OrElse RbgCol(1) > 2 ^ 8 OrElse RbgCol(2) > 2 ^ 8 Then
                RbgCol(0) = CUShort(RbgCol(0) / 256)
                RbgCol(1) = CUShort(RbgCol(1) / 256)
                RbgCol(2) = CUShort(RbgCol(2) / 256)
            End If
            RbgCol(0) = Math.Min(RbgCol(0), 255)
            RbgCol(1) = Math.Min(RbgCol(1), 255)
            RbgCol(2) = Math.Min(RbgCol(2), 255)

            CldPnt.R = CByte(RbgCol(0))
            CldPnt.G = CByte(RbgCol(1))
            CldPnt.B = CByte(RbgCol(2))
            _PntInd += 1
        End If
        Return CldPnt
    End Function

    ''' <summary>
    ''' These properties reflect only the last GetPoint call; GetRecord does not update them.
    ''' </summary>
    Public ReadOnly Property Classification As Integer
        Get
            Return _PntCla
        End Get
    End Property

    ''' <summary>
    ''' Closes the reader after reading. Dispose also closes it if it is still open.
    ''' </summary>
    Public Sub Close()
        _LazObj.close_reader()
        ' Dispose checks this field for Nothing, so clearing it stops a second close.
        _LazObj = Nothing
    End Sub

    Public ReadOnly Property Color As Color
        Get
            Return _PntCol
        End Get
    End Property

    Public ReadOnly Property Easting As Double
        Get
            Return _PntEas
        End Get
    End Property

    Public ReadOnly Property Elevation As Double
        Get
            Return _PntElv
        End Get
    End Property

    Public ReadOnly Property Extents As Extents3d
        Get
            Return _FilExt
        End Get
    End Property

    Public ReadOnly Property Flight As Date
        Get
            Return _FltDat
        End Get
    End Property

    Public ReadOnly Property Intensity As Short
        Get
            Return _PntInt
        End Get
    End Property

    Public ReadOnly Property Northing As Double
        Get
            Return _PntNor
        End Get
    End Property

    ''' <summary>
    ''' Caches the header's extents, version, creation date and point count. Returns False when the
    ''' file cannot be opened or the header reports no points.
    ''' </summary>
    Public Function Open(LazFil As String) As Boolean
        Dim BegPnt3d As Point3d
        Dim EndPnt3d As Point3d
        _LazObj = New LASzip.Net.laszip
        If _LazObj.open_reader(LazFil, True) <> 0 Then Return False
        BegPnt3d = New Point3d(_LazObj.header.min_x, _LazObj.header.min_y, _LazObj.header.min_z)
        EndPnt3d = New Point3d(_LazObj.header.max_x, _LazObj.header.max_y, _LazObj.header.max_z)
        _FilExt = New Extents3d(BegPnt3d, EndPnt3d)
        _FilVer = New Version(_LazObj.header.version_major, _LazObj.header.version_minor)
        ' Year 0 means no creation date and leaves Flight at the default Date; otherwise the day
        ' of year is added to January 1, so day 32 adds 31 days.
        If _LazObj.header.file_creation_year > 0 Then _FltDat = New Date(_LazObj.header.file_creation_year, 1, 1).AddDays(_LazObj.header.file_creation_day - 1)
        _PntCnt = _LazObj.header.number_of_point_records
        ' A legacy count of 0 falls back to the extended count; CUInt throws OverflowException if
        ' that exceeds the UInt32 range.
        If _PntCnt = 0 Then _PntCnt = CUInt(_LazObj.header.extended_number_of_point_records)
        ' Starting at 1 pairs with the inclusive test in GetPoint and GetRecord so exactly
        ' PointCount points are read.
        _PntInd = 1
        Return _PntCnt > 0
    End Function

    Public ReadOnly Property PointCount As UInt32
        Get
            Return _PntCnt
        End Get
    End Property

    Public ReadOnly Property Version As Version
        Get
            Return _FilVer
        End Get
    End Property

#Region " IDisposable Support"

    ''' <summary>
    ''' Only a managed dispose closes the reader, and only while it is still open.
    ''' </summary>
    Protected Overridable Sub Dispose(Disposing As Boolean)
        If Not Me.Disposed Then
            If Disposing AndAlso _LazObj IsNot Nothing Then Close()
        End If
        Me.Disposed = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
