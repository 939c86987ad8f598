Option Strict On

Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports TorneTix.CloudSupport

''' <summary>
''' Reads a LAS or LAZ file one point at a time. GetPoint and GetRecord share one position, so
''' mixing them skips points. Close (or Dispose) releases the reader.
''' </summary>
Public Class LidarReader
	Implements IDisposable
	Private Disposed As Boolean = False
	'
	'
	Private _LazObj As LASzip.Net.laszip = Nothing
	'
	'
	Private _PntCnt As UInt32 = CUInt(0)
	''' <summary>
	''' The read position is 1-based, because Open sets it to 1 and each read adds one. With a
	''' PointCount of 3, reads happen at positions 1, 2 and 3, and at position 4 the reader is left
	''' alone.
	''' </summary>
	Private _PntInd As UInt32 = CUInt(0)
	'
	'
	Public Sub GetPoint()
		' Open sets the index to 1, so this allows exactly PntCnt reads. Later calls change
		' nothing.
		If _PntInd <= _PntCnt Then
			Dim _CrdArr(2) As Double
			'
			'
			_LazObj.read_point()
			' get_coordinates fills the three elements with the point's X, Y and Z. These become
			' the easting, the northing and the elevation.
			_LazObj.get_coordinates(_CrdArr)
			'
			'
			_PntEas = _CrdArr(0)
			_PntNor = _CrdArr(1)
			_PntElv = _CrdArr(2)
			_PntCla = CInt(_LazObj.point.classification)
			'
			'
			' The 16-bit intensity is kept bit for bit in the Short (above 32767 as negative); LidarWriter writes it back unsigned.
			_PntInt = CShort(CInt(_LazObj.point.intensity) - If(_LazObj.point.intensity > 32767, 65536, 0))
			'
			'
			If _LazObj.point.rgb(0) > 255 OrElse _LazObj.point.rgb(1) > 255 OrElse _LazObj.point.rgb(2) > 255 Then
				' If any channel is above 255, the colour is taken as 16-bit and all three
				' channels are divided by 256, which keeps their ratio.
				_LazObj.point.rgb(0) = CUShort(_LazObj.point.rgb(0) / 256)
				_LazObj.point.rgb(1) = CUShort(_LazObj.point.rgb(1) / 256)
				_LazObj.point.rgb(2) = CUShort(_LazObj.point.rgb(2) / 256)
			End If
			'
			'
			_LazObj.point.rgb(0) = CUShort(Math.Min(_LazObj.point.rgb(0), 255))
			_LazObj.point.rgb(1) = CUShort(Math.Min(_LazObj.point.rgb(1), 255))
			_LazObj.point.rgb(2) = CUShort(Math.Min(_LazObj.point.rgb(2), 255))
			'
			'
			_PntCol = Drawing.Color.FromArgb(_LazObj.point.rgb(0), _LazObj.point.rgb(1), _LazObj.point.rgb(2))
			'
			'
			_PntInd += CUInt(1)
		End If
	End Sub
	'
	Public Function GetRecord() As CloudPoint
		' Once every point has been read, this default record is returned unchanged.
		Dim _RetVar As New CloudPoint
		'
		'
		If _PntInd <= _PntCnt Then
			Dim _CrdArr(2) As Double
			'
			'
			_LazObj.read_point()
			_LazObj.get_coordinates(_CrdArr)
			'
			'
			_RetVar.X = _CrdArr(0)
			_RetVar.Y = _CrdArr(1)
			_RetVar.Z = _CrdArr(2)
			_RetVar.C = CShort(_LazObj.point.classification)
			' The same signed mapping is used as in GetPoint. An intensity of 40000 is stored as
			' 40000 − 65536 = −25536.
			_RetVar.I = CShort(CInt(_LazObj.point.intensity) - If(_LazObj.point.intensity > 32767, 65536, 0))
			'
			'
			If _LazObj.point.rgb(0) > 256 OrElse _LazObj.point.rgb(1) > 256 OrElse _LazObj.point.rgb(2) > 256 Then
				_LazObj.point.rgb(0) = CUShort(_LazObj.point.rgb(0) / 256)
				_LazObj.point.rgb(1) = CUShort(_LazObj.point.rgb(1) / 256)
				_LazObj.point.rgb(2) = CUShort(_LazObj.point.rgb(2) / 256)
			End If
			'
			'
			_LazObj.point.rgb(0) = CUShort(Math.Min(_LazObj.point.rgb(0), 255))
			_LazObj.point.rgb(1) = CUShort(Math.Min(_LazObj.point.rgb(1), 255))
			_LazObj.point.rgb(2) = CUShort(Math.Min(_LazObj.point.rgb(2), 255))
			'
			'
			_RetVar.R = CByte(_LazObj.point.rgb(0))
			_RetVar.G = CByte(_LazObj.point.rgb(1))
			_RetVar.B = CByte(_LazObj.point.rgb(2))
			'
			'
			_PntInd += CUInt(1)
		End If
		'
		'
		Return _RetVar
	End Function
	'
	Public ReadOnly Property Classification As Integer
		Get
			Return _PntCla
		End Get
	End Property
	'
	Public Sub Close()
		' Close needs a reader that Open has created. _LazObj is set to Nothing here, so a second
		' Close without a new Open would dereference Nothing. Dispose checks for this case.
		_LazObj.close_reader()
		_LazObj = Nothing
	End Sub
	'
	Public ReadOnly Property Color As Drawing.Color
		Get
			Return _PntCol
		End Get
	End Property
	'
	Private _CrdArr(2) As Double
	''' <summary>
	''' The extents start empty, and Open adds the header's box with AddExtents. A second Open on
	''' the same instance would therefore merge both files' boxes.
	''' </summary>
	Private _FilExt As New Extents3d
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
	'
	Private _FilVer As System.Version
	Private _FltDat As Date
	Public ReadOnly Property Flight As Date
		Get
			Return _FltDat
		End Get
	End Property
	'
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
	Public Function Open(ByVal LazFil As String) As Boolean
		_LazObj = New LASzip.Net.laszip
		' A nonzero result means the file could not be opened. Open then returns False before the
		' header fields, the point count or the position are set.
		If _LazObj.open_reader(LazFil, True) <> 0 Then Return False
		'
		'
		Dim _MinPnt As New Point3d(_LazObj.header.min_x, _LazObj.header.min_y, _LazObj.header.min_z)
		Dim _MaxPnt As New Point3d(_LazObj.header.max_x, _LazObj.header.max_y, _LazObj.header.max_z)
		_FilExt.AddExtents(New Extents3d(_MinPnt, _MaxPnt))
		_FilVer = New System.Version(CInt(_LazObj.header.version_major), CInt(_LazObj.header.version_minor))
		'
		'
		If _LazObj.header.file_creation_year > 0 Then _FltDat = (New Date(CInt(_LazObj.header.file_creation_year), 1, 1)).AddDays(_LazObj.header.file_creation_day - 1)
		_PntCnt = _LazObj.header.number_of_point_records
		'
		'
		If _PntCnt = 0UI Then _PntCnt = CUInt(_LazObj.header.extended_number_of_point_records)
		_PntInd = CUInt(1)
		'
		'
		Return (_PntCnt > 0UI)
	End Function
	'
	Public ReadOnly Property PointCount As UInt32
		Get
			Return _PntCnt
		End Get
	End Property
	'
	Public ReadOnly Property Version As System.Version
		Get
			Return _FilVer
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
	'
	Protected Overridable Sub Dispose(ByVal Disposing As Boolean)
		' The Disposed flag makes sure repeated Dispose calls release the reader only once.
		If Not Disposed Then
			If Disposing Then
				If _LazObj IsNot Nothing Then Close()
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
