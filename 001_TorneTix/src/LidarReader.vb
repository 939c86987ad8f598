Option Explicit On
Option Strict On
Option Infer Off

Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Imports System.IO
Imports System.Drawing

Imports LASzip.Net
Imports System.ComponentModel

''' <summary>
''' Reads one LAS or LAZ file through LASzip. Open must succeed before GetPoint or GetRecord is
''' called. Each of those calls advances one record, and the per-point properties hold only the
''' values from the latest GetPoint.
''' </summary>
Public Class LidarReader

  Implements IDisposable
  <EditorBrowsable(EditorBrowsableState.Never)>
  <DebuggerBrowsable(DebuggerBrowsableState.Never)> Private Disposed As Boolean = False

  <DebuggerBrowsable(DebuggerBrowsableState.Never)> Private _LazObj As LASzip.Net.laszip = Nothing  ' Default -> null
  <DebuggerBrowsable(DebuggerBrowsableState.Never)> Private _PntCnt As UInt32 = 0                   ' Default -> 0
  <DebuggerBrowsable(DebuggerBrowsableState.Never)> Private _PntInd As UInt32 = 0                   ' Current -> 1
  <DebuggerBrowsable(DebuggerBrowsableState.Never)> Private _CrdArr() As Double = {0, 0, 0}         ' Default -> {0,0,0}
  <DebuggerBrowsable(DebuggerBrowsableState.Never)> Private _FilExt As New Extents3d                ' Default -> null

  <DebuggerBrowsable(DebuggerBrowsableState.Never)> Private _FilVer As Version                      ' Default -> null
  <DebuggerBrowsable(DebuggerBrowsableState.Never)> Private _FltDat As DateTime                     ' Default -> null

  ''' <summary>
  ''' These members are filled only by GetPoint. GetRecord returns its values in the structure and
  ''' leaves these members untouched, so after a GetRecord call the properties still show the last
  ''' point read by GetPoint.
  ''' </summary>
  <DebuggerBrowsable(DebuggerBrowsableState.Never)> Private _PntNor As Double = 0                   ' Default -> 0
  <DebuggerBrowsable(DebuggerBrowsableState.Never)> Private _PntEas As Double = 0                   ' Default -> 0
  <DebuggerBrowsable(DebuggerBrowsableState.Never)> Private _PntElv As Double = 0                   ' Default -> 0
  <DebuggerBrowsable(DebuggerBrowsableState.Never)> Private _PntCla As Int32 = 0                    ' Default -> 0
  <DebuggerBrowsable(DebuggerBrowsableState.Never)> Private _PntInt As Int16 = 0                    ' Default -> 0
  <DebuggerBrowsable(DebuggerBrowsableState.Never)> Private _PntCol As Color                        ' Default -> null

  '
  ' Store current point information
  '
  '   The point information is stored for fetch using the associated attributes
  '   of the local members for the point information.  These values are the
  '   Northing, Easting, Elevation, Classification, Intensity, and Color.
  '
  Public Sub GetPoint()
    '
    ' If the current index is less than the overall count, then read the next
    ' point and convert the necessary values.
    '
    If _PntInd <= _PntCnt Then
      ' The index runs from 1 to PointCount, so the <= test reads exactly PointCount records.
      ' Later calls return without reading and leave the previous values in place. read_point
      ' must come before get_coordinates, which reports the record just read.
      _LazObj.read_point()
      _LazObj.get_coordinates(_CrdArr)
      '
      ' Get the point coordinate value
      '
      _PntEas = _CrdArr(0)
      ' Index 1 (Y) is the northing and index 2 (Z) is the elevation. Index 0 (X) above is the
      ' easting.
      _PntNor = _CrdArr(1)
      _PntElv = _CrdArr(2)
      '
      ' Getn the clssification value
      '
      _PntCla = _LazObj.point.classification
      '
      ' Get the intensity value
      '
      If _LazObj.point.intensity > 1024 Then
        ' Intensities above 1024 are divided by 1024 and rounded by CShort, so the largest
        ' 16-bit value, 65535, becomes 64 and the result always fits Int16. Values up to 1024
        ' pass through unchanged.
        _PntInt = CShort(_LazObj.point.intensity / 1024)
      Else
        _PntInt = CShort(_LazObj.point.intensity)
      End If
      '
      ' Get the RGB color value and test the value for being scaled to greater
      ' than one byte values (0-255).
      '
      Dim RgbArr() As UShort = _LazObj.point.rgb
      ' If any channel exceeds 256, the colour is treated as 16-bit and all three channels are
      ' divided by 256 together, which keeps their ratio. For example, (65535, 32768, 0) becomes
      ' (256, 128, 0).
      If RgbArr(0) > 256 OrElse RgbArr(1) > 256 OrElse RgbArr(2) > 256 Then
        RgbArr(0) = CUShort(RgbArr(0) / 256)
        RgbArr(1) = CUShort(RgbArr(1) / 256)
        RgbArr(2) = CUShort(RgbArr(2) / 256)
      End If
      ' CUShort rounds 65535/256 = 255.996 up to 256, and an unscaled channel can be exactly
      ' 256, so each channel is clamped to 255. Color.FromArgb throws ArgumentException for
      ' values outside 0 to 255.
      RgbArr(0) = CUShort(Math.Min(RgbArr(0), 255))
      RgbArr(1) = CUShort(Math.Min(RgbArr(1), 255))
      RgbArr(2) = CUShort(Math.Min(RgbArr(2), 255))
      _PntCol = Color.FromArgb(RgbArr(0), RgbArr(1), RgbArr(2))
      '
      ' Increment the point index for the next point in the file.
      '
      _PntInd += CUInt(1)
    End If

  End Sub

  '
  ' Store current point information
  '
  '   The point information is stored in a CloudPoint structure used to store the
  '   collection of points in cloud storage and fetched as a structure
  '
  Public Function GetRecord() As CloudSupport.CloudPoint
    '
    ' Set the information structure to default values
    '
    Dim PntInf As New CloudSupport.CloudPoint
    '
    ' If the current index is less than the overall count, then read the next
    ' point and convert the necessary values.
    '
    If _PntInd <= _PntCnt Then
      ' This uses the same record advance and bounds as GetPoint. Past the last record, the
      ' structure is returned exactly as New created it.
      _LazObj.read_point()
      _LazObj.get_coordinates(_CrdArr)
      '
      ' Get the point coordinate value
      '
      PntInf.X = _CrdArr(0)
      PntInf.Y = _CrdArr(1)
      PntInf.Z = _CrdArr(2)
      '
      ' Getn the clssification value
      '
      PntInf.C = CByte(_LazObj.point.classification)
      '
      ' Get the intensity value
      '
      PntInf.I = CShort(Math.Min(CInt(_LazObj.point.intensity), CInt(Short.MaxValue)))
      '
      ' Get the RGB color value and test the value for being scaled to greater
      ' than one byte values (0-255).
      '
      Dim RgbArr() As UShort = _LazObj.point.rgb
      ' This uses the same 16-bit scaling and clamping as GetPoint. After the clamp, each
      ' channel fits the CByte conversions below.
      If RgbArr(0) > 256 OrElse RgbArr(1) > 256 OrElse RgbArr(2) > 256 Then
        RgbArr(0) = CUShort(RgbArr(0) / 256)
        RgbArr(1) = CUShort(RgbArr(1) / 256)
        RgbArr(2) = CUShort(RgbArr(2) / 256)
      End If
      RgbArr(0) = CUShort(Math.Min(RgbArr(0), 255))
      RgbArr(1) = CUShort(Math.Min(RgbArr(1), 255))
      RgbArr(2) = CUShort(Math.Min(RgbArr(2), 255))
      PntInf.R = CByte(RgbArr(0))
      PntInf.G = CByte(RgbArr(1))
      PntInf.B = CByte(RgbArr(2))
      '
      ' Increment the point index for the next point in the file.
      '
      _PntInd += CUInt(1)
    End If

    Return PntInf

  End Function

  '
  ' Return the Lidar point classification
  '
  '   This value is the currently stored classification value from the most
  '   recent call to the GetPoint method.  No classification value is returned
  '   prior to a call to the GetPoint or GetRecord method where it is set in the
  '   body of the call, or after the call to the Close method.
  '
  Public ReadOnly Property Classification As Int32
    Get
      Return _PntCla
    End Get
  End Property
  '
  ' Close the LAZ file after an open method
  '
  '   The Close method closes the file associated with the LAZ converter objet
  '   and cleans up the local elements required for opening the file.  Once the
  '   command is called, the file can no longer be read and all of the point
  '   information is invalid.  Specifically the GetPoint, IsValid, and GetRecord
  '   methods will fail after the Close method is issued.
  '
  Public Sub Close()

    ' Because the object is set to Nothing, a second Close raises NullReferenceException. So
    ' does any later GetPoint or GetRecord while records remain. A new Open creates a fresh
    ' reader.
    _LazObj.close_reader()
    _LazObj = Nothing

  End Sub
  '
  ' Return the color of the lidar point
  '
  '   This value is the currently stored color value from the most recent call
  '   to the GetPoint method. No color value is returned ptior to a call to the
  '   GetPoint or GetRecord method where it is set in the  body of the call, or
  '   after the call to the Close method
  '
  Public ReadOnly Property Color As Color
    Get
      Return _PntCol
    End Get
  End Property
  '
  ' Return the Easting of the current point
  '
  '   This value is the currently stored easting value from the most recent call
  '   to the GetPoint method. No easting value is returned prior to a call to
  '   the GetPoint or GetRecord method where it is set in the body of the call,
  '   or after the call to the Close method.
  '
  Public ReadOnly Property Easting As Double
    Get
      Return _PntEas
    End Get
  End Property
  '
  ' Return the Elevation of the current point
  '
  '   This value is the currently stored elevation value from the most recent
  '   call to the GetPoint method. No elevation value is returned prior to a
  '   call to the GetPoint or GetRecord method where it is set in the body of
  '   the call, or after the call to the Close method.
  '
  Public ReadOnly Property Elevation As Double
    Get
      Return _PntElv
    End Get
  End Property
  '
  ' Return the files extents
  '
  Public ReadOnly Property Extents As Extents3d
    Get
      Return _FilExt
    End Get
  End Property
  '
  ' Return the files flight date
  '
  Public ReadOnly Property Flight As DateTime
    Get
      Return _FltDat
    End Get
  End Property
  '
  ' Return the intensity of the lidar point
  '
  '   This value is the currently stored intensity value from the most recent
  '   call to the GetPoint method. No intensity value is returned prior to a
  '   call to the GetPoint or GetRecord method where it is set in the body of
  '   the call, or after the call to the Close method.
  '
  Public ReadOnly Property Intensity As Int16
    Get
      Return _PntInt
    End Get
  End Property

  ''' <summary>
  ''' This is the Y coordinate of the record read by the latest GetPoint, and it is 0 before the
  ''' first call.
  ''' </summary>
  Public ReadOnly Property Northing As Double
    Get
      Return _PntNor
    End Get
  End Property

  Public Function Open(ByVal LazFil As String) As Boolean
    '
    ' Return true if the file has points, otherwise return false
    '
    Dim LowPnt As New Point3d(), TopPnt As New Point3d()
    '
    ' Open the file for reading.
    '
    _LazObj = New laszip
    Dim IsCmp As Boolean = True
    ' The reader is left open whether Open returns True or False, so Close is needed in both
    ' cases.
    If _LazObj.open_reader(LazFil, IsCmp) <> 0 Then Return False
    '
    ' Set the extents for the file.  The extents are computed from the header
    ' supplied within the file and read at load.  This should allow for faster
    ' analysis of the extents as well.
    '
    LowPnt = New Point3d(_LazObj.header.min_x, _LazObj.header.min_y, _LazObj.header.min_z)
    TopPnt = New Point3d(_LazObj.header.max_x, _LazObj.header.max_y, _LazObj.header.max_z)
    _FilExt = New Extents3d(LowPnt, TopPnt)
    '
    ' Set the version of the file
    '
    _FilVer = New Version(_LazObj.header.version_major, _LazObj.header.version_minor)
    '
    ' Set the flight date of the file
    '
    If _LazObj.header.file_creation_year > 0 Then
      ' A creation year of zero means the header carries no date, and Flight then keeps the
      ' DateTime default. Otherwise the day of year, counted from 1, is applied to January 1 of that year.
      _FltDat = New DateTime(_LazObj.header.file_creation_year, 1, 1)
      _FltDat = _FltDat.AddDays(_LazObj.header.file_creation_day - 1)
    End If
    '
    ' Set the number of point records available within the file.  This is required
    ' to test the number of points available and return a failure if a file has
    ' no records.
    '
    _PntCnt = CUInt(_LazObj.header.number_of_point_records)
    ' LAS 1.4 files may leave the legacy 32-bit count at zero and store the count only in the
    ' extended field. CUInt throws OverflowException if that count exceeds UInt32.MaxValue.
    If _PntCnt = 0 Then _PntCnt = CUInt(_LazObj.header.extended_number_of_point_records)
    '
    ' Set the starting index to 1
    '
    _PntInd = 1
    '
    ' Return a success if the count of point records is non-zero.
    '
    Return _PntCnt > 0

  End Function
  '
  ' Return the number of points available within the opened LiDar file
  '
  Public ReadOnly Property PointCount As UInt32
    Get
      Return _PntCnt
    End Get
  End Property

  ''' <summary>
  ''' This holds the header major and minor version from the latest Open, and is Nothing before
  ''' Open.
  ''' </summary>
  Public ReadOnly Property Version As Version
    Get
      Return _FilVer
    End Get
  End Property

  Protected Overridable Overloads Sub Dispose(ByVal Disposing As Boolean)
    If Not Disposed Then
      If Disposing AndAlso _LazObj IsNot Nothing Then Close()
    End If
    Disposed = True
  End Sub

  Public Overloads Sub Dispose() Implements IDisposable.Dispose
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub
End Class

''' <summary>
''' Each AddPoint writes one comma-separated line to a text file in the temp folder. SaveAs then
''' passes that file to LasZipCli.exe with an -iparse string that describes the columns. Set
''' HasColor and HasIntensity before the first AddPoint and leave them unchanged until SaveAs.
''' Each line's columns follow the flags at AddPoint time, while the parse string follows them at
''' save time.
''' </summary>
Public Class LidarWriter
  '
  ' The LIDAR Writer class has the ability to store a collection of points into
  ' a file that is encoded as a LAZ file.  LAZ files are a lossy storage method
  ' which compress LiDar files archival purposes.  The class allows for both
  ' color and intensity to be stored in the file directly within the LAZ file
  '
  ' Process Flow
  '
  '   Use the class reference to create a new instance within the class and set
  '   the point information to be used in the class.  Once the point information
  '   is added use the AddPoint method to add the point to local storage.  Once
  '   all points have been stored use the SaveAs method to write the final
  '   information to the file.  It is critical to not that once a point has been
  '   added the points just store in temporary file.  The temporary file only
  '   becomes a LAZ file once the save command is issued and only then are the
  '   points available for use.  Once a save command is issued the class is
  '   functionally useless and the only method of adding points to a new LAZ
  '   formatted file is to issue the New command to create a new instance of
  '   the class.
  '
  Implements IDisposable
  <EditorBrowsable(EditorBrowsableState.Never)>
  <DebuggerBrowsable(DebuggerBrowsableState.Never)> Private Disposed As Boolean = False

  <DebuggerBrowsable(DebuggerBrowsableState.Never)> Private _TmpFil As String = ""
  <DebuggerBrowsable(DebuggerBrowsableState.Never)> Private _HasCol As Boolean = False
  <DebuggerBrowsable(DebuggerBrowsableState.Never)> Private _HasInt As Boolean = False
  <DebuggerBrowsable(DebuggerBrowsableState.Never)> Private _TarStr As StreamWriter = Nothing
  <DebuggerBrowsable(DebuggerBrowsableState.Never)> Private _PntCnt As UInt32 = 0
  <DebuggerBrowsable(DebuggerBrowsableState.Never)> Private _PntNor As Double = 0
  <DebuggerBrowsable(DebuggerBrowsableState.Never)> Private _PntEas As Double = 0
  <DebuggerBrowsable(DebuggerBrowsableState.Never)> Private _PntElv As Double = 0
  <DebuggerBrowsable(DebuggerBrowsableState.Never)> Private _PntCla As Int32 = 0
  <DebuggerBrowsable(DebuggerBrowsableState.Never)> Private _PntInt As Int16 = 0
  <DebuggerBrowsable(DebuggerBrowsableState.Never)> Private _PntCol As Color
  <DebuggerBrowsable(DebuggerBrowsableState.Never)> Private _CmdEch As Boolean = True
  <DebuggerBrowsable(DebuggerBrowsableState.Never)> Private _BegTim As DateTime = Nothing

  '
  ' Abort an export operation
  '
  '   An abort operation inside the class closes and removes all storage objects
  '   and exists the class unchanged.  The instance of the class can still be
  '   used to write another LazFil
  '
  Public Sub Abort()
    '
    ' Clean up the storage stream and remove the file.
    '
    _TarStr.Close()
    ' The stream is closed before File.Delete because the open handle would keep the temporary
    ' file from being deleted. After Abort, AddPoint throws ObjectDisposedException on this
    ' instance.
    _TarStr.Dispose()
    File.Delete(_TmpFil)

  End Sub
  '
  ' The LiDar writer class requires no user initialization.
  '
  Public Sub New()

    ' SaveAs echoes the time since this moment, so that timing covers every AddPoint call as
    ' well as closing the stream.
    _BegTim = Now

    _TmpFil = Path.GetTempPath() & "tempfile" & Guid.NewGuid().ToString("N") & ".txt"
    ' Append is False, so an existing file at this path is truncated. Encoding.Default is the
    ' system ANSI code page.
    _TarStr = New StreamWriter(_TmpFil, False, System.Text.Encoding.Default)
    '
    ' Print to the output device
    '
    If _CmdEch Then
      SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Storing Lidar Points ... ", False)
      SupGenSystem.DoEvents()
    End If

  End Sub
  '
  ' Add a point to the Lidar writer class
  '
  '   The method adds the point values currently set in the system to the
  '   storage file in preparation for encoding and compressing into a LAZ
  '   formatted file.  If color or intensity values are present in depending on
  '   the read values for those attributes.  Wwhen enabled for the operation
  '   these values can play a role in the creation of a composite image from
  '   the LAZ file that is generated by the
  '
  Public Sub AddPoint()
    '
    ' Based on the presence of a intesity or color value add the necessary
    ' information to the open text stream in the file
    '
    If Not _HasInt AndAlso Not _HasCol Then
      ' Column order must match the -iparse string built in SaveAs. Without intensity the order
      ' is x,y,z,c; with intensity it is x,y,z,i,c, so intensity comes before classification.
      ' Colour adds R,G,B at the end. Any value not set since the previous AddPoint is written
      ' again unchanged.
      _TarStr.WriteLine(String.Format(Globalization.CultureInfo.InvariantCulture, "{0},{1},{2},{3}",
                                      _PntEas,
                                      _PntNor,
                                      _PntElv,
                                      _PntCla))
    ElseIf Not _HasInt AndAlso _HasCol Then
      _TarStr.WriteLine(String.Format(Globalization.CultureInfo.InvariantCulture, "{0},{1},{2},{3},{4},{5},{6}",
                                      _PntEas,
                                      _PntNor,
                                      _PntElv,
                                      _PntCla,
                                      _PntCol.R,
                                      _PntCol.G,
                                      _PntCol.B))
    ElseIf _HasInt AndAlso Not _HasCol Then
      _TarStr.WriteLine(String.Format(Globalization.CultureInfo.InvariantCulture, "{0},{1},{2},{3},{4}",
                                      _PntEas,
                                      _PntNor,
                                      _PntElv,
                                      _PntInt,
                                      _PntCla))
    ElseIf _HasInt AndAlso _HasCol Then
      _TarStr.WriteLine(String.Format(Globalization.CultureInfo.InvariantCulture, "{0},{1},{2},{3},{4},{5},{6},{7}",
                                      _PntEas,
                                      _PntNor,
                                      _PntElv,
                                      _PntInt,
                                      _PntCla,
                                      _PntCol.R,
                                      _PntCol.G,
                                      _PntCol.B))
    End If
    '
    ' Increment the point counter
    '
    _PntCnt += CUInt(1)

  End Sub
  '
  ' Property defining the ability to use the command echo within the opertaion
  '
  Public Property CommandEcho As Boolean
    Get
      Return _CmdEch
    End Get
    Set(PropVal As Boolean)
      _CmdEch = PropVal
    End Set
  End Property
  '
  ' Property defining the ability to write a color to the file
  '
  Public Property HasColor As Boolean
    Get
      Return _HasCol
    End Get
    Set(PropVal As Boolean)
      _HasCol = PropVal
    End Set
  End Property
  '
  ' Property defining the ability to write an intensity to the file
  '
  Public Property HasIntensity As Boolean
    Get
      Return _HasInt
    End Get
    Set(PropVal As Boolean)
      _HasInt = PropVal
    End Set
  End Property
  '
  ' Return a count of the number of points that have been created for the
  ' current file.  The count is incremented within the call to the AddPoint
  ' method, so any use of that method will increase the count of points by one.
  '
  Public ReadOnly Property PointCount As UInt32
    Get
      Return _PntCnt
    End Get
  End Property
  '
  ' Set the classification for the current point record
  '
  Public Sub SetClass(ByVal PntCla As Int32)
    '
    ' Set the classification in the local storage enviornment.  No validity
    ' tests are completed either 
    '
    _PntCla = PntCla

  End Sub
  '
  ' Set the color value for a color record associated with the point file
  '
  Public Sub SetColor(ByVal PntCol As Color)

    _PntCol = PntCol

  End Sub
  '
  ' Set the color value for a color record associated with the point file based
  ' on the red, green, and blue integer values.  No validity tests are performed
  ' in the class storage
  '
  Public Sub SetColor(ByVal R As Integer, ByVal G As Integer, ByVal B As Integer)

    ' Alpha is fixed at 255. Color.FromArgb throws ArgumentException if R, G or B is outside 0
    ' to 255.
    _PntCol = Color.FromArgb(255, R, G, B)

  End Sub
  '
  ' Set the elevation vlaue for the current point record
  '
  Public Sub SetElevation(ByVal SetElv As Double)

    _PntElv = SetElv

  End Sub
  '
  ' Set the intensity value for the current point record
  '
  Public Sub SetIntensity(ByVal PntInt As Short)

    _PntInt = PntInt

  End Sub
  '
  ' Set the northing and easting values for the next point in the file
  '
  Public Sub SetPoint(ByVal PntEas As Double, ByVal PntNor As Double, ByVal PntElv As Double)

    ' The arguments come in the order easting, northing, elevation, which matches the x, y, z
    ' columns written by AddPoint.
    _PntNor = PntNor
    _PntEas = PntEas
    _PntElv = PntElv

  End Sub
  '
  ' Write the file containing the Lidar Points to a LAZ file.  The file has
  ' been compressed from the temporary storage file using the classes routines
  ' into a formatted LAZ file.  This command closes the temporary file and
  ' creates a zipped version of it as a LAZ file for use in all LAZ formatted
  ' processing applications.
  '
  Public Function SaveAs(ByVal LazFil As String) As Boolean
    '
    ' If the supplied file exists, then delete the file to prepare for data
    ' insert from the temporary file.
    '
    _TarStr.Close()
    ' Closing flushes buffered lines and releases the file so the tool reads every point. This
    ' must happen before the tool starts.
    _TarStr.Dispose()
    '
    ' Print to the output device
    '
    If _CmdEch Then
      ' This is the number of seconds since construction, with four decimals; for example, 2.5
      ' becomes "2.5000 Seconds".
      SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Storing Lidar Points ... " & Now.Subtract(_BegTim).TotalSeconds.ToString("0.0000 Seconds"), True)
      SupGenSystem.DoEvents()
    End If

    ' File.Delete does not throw when the file is missing. Removing any old output first means
    ' the File.Exists result at the end reflects only this run.
    File.Delete(LazFil)
    '
    ' Use the LasZipCli.exe file unpacked into the current temporary folder.
    ' This assumes that the packed support file is in the installation
    ' directory for the current version of the application.
    '
    Dim StrTim As DateTime = Now
    ' With both intensity and colour on, this gives "xyzicRGB"; with neither, it gives "xyzc".
    Dim ParStr As String = CStr(IIf(_HasInt, "xyzic", "xyzc"))
    If _HasCol Then ParStr = ParStr & "RGB"
    '
    ' Print to the output device
    '
    If _CmdEch Then
      SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Packing LAZ File ... ", False)
      SupGenSystem.DoEvents()
    End If

    Dim LazCli As String = Path.GetTempPath() & "LasZipCli.exe"
    GenCompression.DecompressFile(My.Application.Info.DirectoryPath & "\SupportExec.bin",
                                  Path.GetFileName(LazCli),
                                  Path.GetTempPath())
    '
    ' Run the compression tool on the temporary file and wait for it to finish.
    '
    Using LazPrc As New Process
      With LazPrc
        ' UseShellExecute must be False for output redirection to work and for CreateNoWindow to
        ' take effect.
        .StartInfo.UseShellExecute = False
        .StartInfo.RedirectStandardOutput = True
        .StartInfo.CreateNoWindow = True
        .StartInfo.Arguments = "-i " & SupExtStrings.InQuotes(_TmpFil, """") &
                               " -o " & SupExtStrings.InQuotes(LazFil, """") &
                               " -iparse " & ParStr
        .StartInfo.FileName = LazCli
        .Start()
        .StandardOutput.ReadToEnd()
        ' WaitForExit blocks until the tool ends, so the temporary input and the executable are
        ' not deleted while in use. The exit code is not read, and success is judged only by
        ' whether the output file exists.
        .WaitForExit()
      End With
    End Using
    '
    ' Print to the output device
    '
    If _CmdEch Then
      SupExtEditor.EchoString(SupExtEditor.ActEdt(), "DS> Packing LAZ File ... " & Now.Subtract(StrTim).TotalSeconds.ToString("0.0000 Seconds"), True)
      SupGenSystem.DoEvents()
    End If

    File.Delete(_TmpFil)
    File.Delete(LazCli)

    Return File.Exists(LazFil)

  End Function

  Protected Overridable Overloads Sub Dispose(ByVal Disposing As Boolean)
    If Not Disposed Then
      If Disposing AndAlso _TarStr IsNot Nothing Then _TarStr.Dispose()
    End If
    Disposed = True
  End Sub

  Public Overloads Sub Dispose() Implements IDisposable.Dispose
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub

End Class

Public Module LidarConverter
  '
  ' Code the LiDar file to a LAZ file using a Command executable command
  ' called LASzip.Exe to create a compressed LAZ formatted file.  The file must
  ' contain both a file (*.LAS) and an output file. The output file is coded 
  '
  '       LasZipCli.Exe –i test.las –compatible –o test.laz
  '
  ' The LAS/Z Documentation at rapidlasso provides the necessary options for
  ' command line execution.
  '
  '   -i inputfile 
  '   -o outputfile 
  '   -stdin
  '   -stdout
  '   –piped character
  '   –iparse char_set
  '   –oparse char_set
  '   -h
  '   - compatible
  '
  '========================================================================================
  '
  ' "C:\Program Files (x86)\rapidlasso\LAStools\bin\laszip.exe" –i test.las –compatible –o output.laz
  '
  Public Sub ProcessFile(ByVal SrcFil As String, ByVal TarFil As String)
    '
    ' Unpack the compression tool into the temporary folder.
    '
    Dim LazExe As String = Path.GetTempPath() & "LasZipCli.exe"
    GenCompression.DecompressFile(My.Application.Info.DirectoryPath & "\SupportExec.bin",
                                  Path.GetFileName(LazExe),
                                  Path.GetTempPath())
    '
    ' Run the compression tool on the source file and wait for it to finish.
    '
    Using LazPrc As New Process
      With LazPrc
        .StartInfo.UseShellExecute = False
        .StartInfo.RedirectStandardOutput = True
        .StartInfo.CreateNoWindow = True
        .StartInfo.Arguments = "-i " & SupExtStrings.InQuotes(SrcFil, """") & " -compatible -o " & SupExtStrings.InQuotes(TarFil, """")
        .StartInfo.FileName = LazExe
        .Start()
        .StandardOutput.ReadToEnd()
        .WaitForExit()
      End With
    End Using
    ' The executable is deleted only after WaitForExit returns, because a running executable
    ' cannot be deleted.
    File.Delete(LazExe)

  End Sub

End Module
