Imports Autodesk.AutoCAD.Geometry
Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports Autodesk.AutoCAD.DatabaseServices
Imports BitMiracle.LibTiff.Classic

''' <summary>
''' Holds one regular elevation grid and fills it from a raster file whose format is picked by
''' extension in Import. The grid is kept in shared private fields: row and column counts, cell
''' sizes, node extents, a null marker and a Double(,) indexed (row, column). Each Import branch
''' parses a header into those fields and shifts min and max by half a cell. Unless only the header
''' is wanted, it then fills the array and sets the valid flag, and a shared tail derives the
''' elevation range if the format left it unset. The Points indexers, WritePoints, GridNodePnt and
''' GetLinkData rebuild coordinates as origin plus index times cell size; the first three skip no
''' checks, while Points and WritePoints do nothing until the valid flag is set. Import does not
''' clear fields first, so anything a format leaves unset keeps the value an earlier call or setter
''' gave it.
''' </summary>
Public Class GridFile

#Region " Public Properties "
    ''' <summary>
    ''' Like every setter in this region, this only stores the value: nothing rescales the extents
    ''' or reallocates the elevation array, so a caller who changes cell sizes, counts or corner
    ''' points must keep them consistent with Elevations.
    ''' </summary>
    Public Property CellHeight As Double
        Get
            Return _CelHgt
        End Get
        Set(value As Double)
            _CelHgt = value
        End Set
    End Property
    Public Property CellWidth As Double
        Get
            Return _CelWid
        End Get
        Set(value As Double)
            _CelWid = value
        End Set
    End Property
    Public Property ColumnCount As Integer
        Get
            Return _NumCol
        End Get
        Set(value As Integer)
            _NumCol = value
        End Set
    End Property
    Public Property Creator As String
        Get
            Return _CreNam
        End Get
        Set(value As String)
            _CreNam = value
        End Set
    End Property
    Public Property DateTime As DateTime
        Get
            Return _DatTim
        End Get
        Set(value As DateTime)
            _DatTim = value
        End Set
    End Property
    Public Property Description As String
        Get
            Return _DesStr
        End Get
        Set(value As String)
            _DesStr = value
        End Set
    End Property
    Public Property EchoOutput As Boolean
        Get
            Return _EchRes
        End Get
        Set(value As Boolean)
            _EchRes = value
        End Set
    End Property
    ''' <summary>
    ''' The getter hands out the array object itself, so writes through it change this grid; every
    ''' reader in the class indexes it as (row, column).
    ''' </summary>
    Public Property Elevations As Double(,)
        Get
            Return _ElvDat
        End Get
        Set(value As Double(,))
            _ElvDat = value
        End Set
    End Property
    Public Property ElevUnits As Integer
        Get
            Return _VerUni
        End Get
        Set(value As Integer)
            _VerUni = value
        End Set
    End Property
    ''' <summary>
    ''' Reports an empty Extents3d only when min X, min Y, max X and max Y all still hold their
    ''' initial sentinels. Double.MinValue is the negative of Double.MaxValue, so Math.Abs catches
    ''' both the max and the min sentinels. A fresh instance therefore yields the empty extents; any
    ''' other state builds the extents from the stored min and max as they are, and Z is not
    ''' examined.
    ''' </summary>
    Public ReadOnly Property Extents As Extents3d
        Get
            Dim pExtMin As Point3d = New Point3d(_MinEas, _MinNor, _MinElv)
            Dim pExtMax As Point3d = New Point3d(_MaxEas, _MaxNor, _MaxElv)
            If Math.Abs(pExtMin.X).Equals(Double.MaxValue) Then
                If Math.Abs(pExtMin.Y).Equals(Double.MaxValue) Then
                    If Math.Abs(pExtMax.X).Equals(Double.MaxValue) Then
                        If Math.Abs(pExtMax.Y).Equals(Double.MaxValue) Then
                            Return New Extents3d
                        End If
                    End If
                End If
            End If
            Return New Extents3d(pExtMin, pExtMax)
        End Get
    End Property
    ''' <summary>
    ''' Import branches set this to True when they finish; nothing in the class sets it back to
    ''' False.
    ''' </summary>
    Public ReadOnly Property IsValid As Boolean
        Get
            Return _ValSur
        End Get
    End Property
    ''' <summary>
    ''' The setters overwrite the node extents including the elevation bounds, which the range
    ''' rebuild at the end of Import checks against the sentinels.
    ''' </summary>
    Public Property MinPoint As Point3d
        Get
            Return New Point3d(_MinEas, _MinNor, _MinElv)
        End Get
        Set(value As Point3d)
            _MinEas = value.X
            _MinNor = value.Y
            _MinElv = value.Z
        End Set
    End Property
    Public Property MaxPoint As Point3d
        Get
            Return New Point3d(_MaxEas, _MaxNor, _MaxElv)
        End Get
        Set(value As Point3d)
            _MaxEas = value.X
            _MaxNor = value.Y
            _MaxElv = value.Z
        End Set
    End Property
    ''' <summary>
    ''' Cells equal to this value are skipped by the point readers, by WritePoints and by the range
    ''' scan in Import; most import branches overwrite it from the file or with a fixed default.
    ''' </summary>
    Public Property NullValue As Double
        Get
            Return _NulVal
        End Get
        Set(value As Double)
            _NulVal = value
        End Set
    End Property
    Public Property PlanUnits As Integer
        Get
            Return _HorUni
        End Get
        Set(value As Integer)
            _HorUni = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the nodes whose X and Y fall inside LimExt with inclusive bounds, skipping null
    ''' cells; the Z of LimExt is ignored. For example, MinNor 1000.5 and CelHgt 2 put row 3 at Y
    ''' 1006.5, which is kept only if LimExt's Y range covers it. The row test comes before the
    ''' column loop, so rows outside the window cost no column work.
    ''' </summary>
    Default Public ReadOnly Property Points(LimExt As Extents3d) As List(Of Point3d)
        Get
            ' The array may still be Nothing before a successful import, so the valid flag guards
            ' every access and an empty list is returned instead.
            If _ValSur Then
                Dim outLst As New List(Of Point3d)
                For rowInd As UInteger = 0 To CUInt(_NumRow - 1)
                    Dim nYval As Double = _MinNor + (rowInd * _CelHgt)
                    If nYval >= LimExt.MinPoint.Y And nYval <= LimExt.MaxPoint.Y Then
                        For colInd As UInteger = 0 To CUInt(_NumCol - 1)
                            Dim nXval As Double = _MinEas + (colInd * _CelWid)
                            If nXval >= LimExt.MinPoint.X And nXval <= LimExt.MaxPoint.X Then
                                If Not _ElvDat(rowInd, colInd) = _NulVal Then
                                    outLst.Add(New Point3d(nXval, nYval, _ElvDat(rowInd, colInd)))
                                End If
                            End If
                        Next
                    End If
                Next
                Return outLst
            End If
            Return New List(Of Point3d)
        End Get
    End Property
    ''' <summary>
    ''' Thins the grid by taking every StpVal-th row and column, starting from index 0. A 5 × 5 grid
    ''' with StpVal 2 visits rows and columns 0, 2 and 4, so it yields at most 9 points, fewer where
    ''' cells hold the null value.
    ''' </summary>
    Default Public ReadOnly Property Points(StpVal As Integer) As List(Of Point3d)
        Get
            If _ValSur Then
                Dim outLst As New List(Of Point3d)
                For rowInd As UInteger = 0 To CUInt(_NumRow - 1) Step StpVal
                    Dim nYval As Double = _MinNor + (rowInd * _CelHgt)
                    For colInd As UInteger = 0 To CUInt(_NumCol - 1) Step StpVal
                        If Not _ElvDat(rowInd, colInd) = _NulVal Then
                            Dim nXval As Double = _MinEas + (colInd * _CelWid)
                            outLst.Add(New Point3d(nXval, nYval, _ElvDat(rowInd, colInd)))
                        End If
                    Next
                Next
                Return outLst
            End If
            Return New List(Of Point3d)
        End Get
    End Property
    Public Property ProjectCode As String
        Get
            Return _PrjCod
        End Get
        Set(value As String)
            _PrjCod = value
        End Set
    End Property
    Public Property Rotation As Double
        Get
            Return _RotAng
        End Get
        Set(value As Double)
            _RotAng = value
        End Set
    End Property
    Public Property RowCount As Integer
        Get
            Return _NumRow
        End Get
        Set(value As Integer)
            _NumRow = value
        End Set
    End Property
#End Region

#Region " Private Declarations "
    ''' <summary>
    ''' Cell sizes are the spacing between node centres; every coordinate formula here multiplies
    ''' them by a row or column index.
    ''' </summary>
    Private _CelHgt As Double = 0.0
    Private _CelWid As Double = 0.0
    Private _CreNam As String = ""
    ''' <summary>
    ''' Captured when the instance is created; only the header-record import replaces it.
    ''' </summary>
    Private _DatTim As DateTime = Now
    Private _DesStr As String = ""
    ''' <summary>
    ''' Stored and exposed through EchoOutput; no method in the class reads it.
    ''' </summary>
    Private _EchRes As Boolean = True
    Private _ElvDat As Double(,) = Nothing
    Private _HorUni As Integer = 0
    ''' <summary>
    ''' Extents start as inverted sentinels, with max at Double.MinValue and min at Double.MaxValue.
    ''' Because of this, the first UpdateExtents call replaces both bounds, Extents can detect a box
    ''' that was never set, and Import can tell whether a format supplied an elevation range.
    ''' </summary>
    Private _MaxEas As Double = Double.MinValue
    Private _MaxElv As Double = Double.MinValue
    Private _MaxNor As Double = Double.MinValue
    Private _MinEas As Double = Double.MaxValue
    Private _MinElv As Double = Double.MaxValue
    Private _MinNor As Double = Double.MaxValue
    ''' <summary>
    ''' This is the default null marker; formats that carry no null value of their own leave this or
    ''' whatever an earlier import set.
    ''' </summary>
    Private _NulVal As Double = -32767.0
    Private _NumCol As Integer = 0
    Private _NumRow As Integer = 0
    Private _PrjCod As String = ""
    ''' <summary>
    ''' Stored from the file and exposed through Rotation; the node coordinate formulas in this
    ''' class use only the origin and the cell size.
    ''' </summary>
    Private _RotAng As Double = 0.0
    ''' <summary>
    ''' Set by Import branches once they finish; it gates Points and WritePoints.
    ''' </summary>
    Private _ValSur As Boolean = False
    Private _VerUni As Integer = 0
#End Region

#Region " Class Methods "
    ''' <summary>
    ''' Appends grid nodes to PntLst and index triangles over them to TriLst. The lists are filled
    ''' in place, not replaced, so a caller can pass lists that already hold entries.
    ''' </summary>
    Public Sub GetLinkData(ByRef PntLst As List(Of Point3d), ByRef TriLst As List(Of TinSupport.TinTriangle))
        ' Maps each grid cell to its index in PntLst, or to -1 for a null cell, so the triangles
        ' can refer to shared vertices.
        Dim IdxLst(_NumRow - 1, _NumCol - 1) As Integer
        ' The outer loop walks the array's first index (rows) and the inner loop the second
        ' (columns), despite the variable names. Each index is taken from PntLst.Count right after
        ' the Add, so points appended to a list that already holds entries get indices valid for
        ' the whole list.
        For colInd As Long = 0 To _NumRow - 1
            Dim nYval As Double = _MinNor + (colInd * _CelHgt)
            For rowInd As Long = 0 To _NumCol - 1
                Dim nXval As Double = _MinEas + (rowInd * _CelWid)
                If Not _ElvDat(colInd, rowInd) = _NulVal Then
                    PntLst.Add(New Point3d(nXval, nYval, _ElvDat(colInd, rowInd)))
                    IdxLst(colInd, rowInd) = PntLst.Count - 1
                Else
                    IdxLst(colInd, rowInd) = -1
                End If
            Next
        Next
        ' The progress range is _NumRow steps, while the bump below runs once per row of quads,
        ' which is one fewer.
        SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Building Tin: ", _NumRow)
        ' Each pass looks at one 2 × 2 block of nodes: corner 1 at (r, c), corner 2 at (r+1, c),
        ' corner 3 at (r+1, c+1) and corner 4 at (r, c+1).
        For colIdx As UInteger = 0 To CUInt(_NumRow - 2)
            For rowIdx As UInteger = 0 To CUInt(_NumCol - 2)
                Dim IdVal1 As Integer = IdxLst(colIdx + 0, rowIdx + 0)
                Dim IdVal2 As Integer = IdxLst(colIdx + 1, rowIdx + 0)
                Dim IdVal3 As Integer = IdxLst(colIdx + 1, rowIdx + 1)
                Dim IdVal4 As Integer = IdxLst(colIdx + 0, rowIdx + 1)
                Dim lPt1 As Boolean = IIf(IdVal1 > -1, True, False)
                Dim lPt2 As Boolean = IIf(IdVal2 > -1, True, False)
                Dim lPt3 As Boolean = IIf(IdVal3 > -1, True, False)
                Dim lPt4 As Boolean = IIf(IdVal4 > -1, True, False)
                Dim lTri1, lTri2, lTri3, lTri4 As Boolean
                lTri1 = False : lTri2 = False : lTri3 = False : lTri4 = False
                ' With all four corners present, the block is split along the 1–3 diagonal into
                ' triangles 1-2-3 and 1-3-4. With exactly three present, exactly one of the four
                ' tests below matches, and its triangle uses those three corners. With two or
                ' fewer present, none match and the block becomes a hole. For example, a 3 × 3
                ' grid with no null cells gives 9 points and 8 triangles.
                If lPt1 And lPt2 And lPt3 And lPt4 Then
                    lTri1 = True : lTri2 = True
                Else
                    If lPt1 And lPt2 And lPt3 Then lTri1 = True
                    If lPt1 And lPt3 And lPt4 Then lTri2 = True
                    If lPt1 And lPt2 And lPt4 Then lTri3 = True
                    If lPt2 And lPt3 And lPt4 Then lTri4 = True
                End If
                If lTri1 Then
                    Dim TinTri As New TinSupport.TinTriangle
                    TinTri.Id1 = IdVal1 : TinTri.Id2 = IdVal2 : TinTri.Id3 = IdVal3
                    TriLst.Add(TinTri)
                End If
                If lTri2 Then
                    Dim TinTri As New TinSupport.TinTriangle
                    TinTri.Id1 = IdVal1 : TinTri.Id2 = IdVal3 : TinTri.Id3 = IdVal4
                    TriLst.Add(TinTri)
                End If
                If lTri3 Then
                    Dim TinTri As New TinSupport.TinTriangle
                    TinTri.Id1 = IdVal1 : TinTri.Id2 = IdVal2 : TinTri.Id3 = IdVal4
                    TriLst.Add(TinTri)
                End If
                If lTri4 Then
                    Dim TinTri As New TinSupport.TinTriangle
                    TinTri.Id1 = IdVal2 : TinTri.Id2 = IdVal3 : TinTri.Id3 = IdVal4
                    TriLst.Add(TinTri)
                End If
            Next
            SupExtEditor.ProgressBump(SupExtEditor.ActEdt)
        Next
        SupExtEditor.ProgressStop(SupExtEditor.ActEdt)
    End Sub
    Public Sub Import(ByVal FilNam As String, Optional HdrOnl As Boolean = False)
        ' Every parse below uses the en-US culture, so the string-to-number conversions read '.'
        ' as the decimal separator; the caller's culture is saved here and restored as the
        ' method's last step.
        Dim PrvCul As CultureInfo = Thread.CurrentThread.CurrentCulture
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
        ' The branch is chosen from the upper-cased extension alone; a file's contents are checked
        ' only where a branch tests a signature of its own.
        Dim Extent As String = Path.GetExtension(FilNam).ToUpper
        Select Case Extent
            Case ".ADF" '** ESRI Arc Grid File (ArcView)
                Dim ErrTxt As String = ""
                ' This branch reads four fixed companion files from the same folder as the given
                ' file.
                Dim AdfPth As String = Path.GetDirectoryName(FilNam) & "\"
                Dim dblBnd As String = AdfPth & "dblbnd.adf"
                Dim hdrNam As String = AdfPth & "hdr.adf"
                Dim tilNam As String = AdfPth & "w001001x.adf"
                Dim staNam As String = AdfPth & "sta.adf"
                ' Each missing file overwrites ErrTxt, so the message names the last missing file
                ' in check order.
                If Not File.Exists(dblBnd) Then
                    ErrTxt = "Boundary File Not Found!"
                End If
                If Not File.Exists(hdrNam) Then
                    ErrTxt = "Header Data File Not Found!"
                End If
                If Not File.Exists(tilNam) Then
                    ErrTxt = "Tile Index File Not Found!"
                End If
                If Not File.Exists(staNam) Then
                    ErrTxt = "Statistics File Not Found!"
                End If
                If SupExtStrings.IsInvalid(ErrTxt) Then
                    _PrjCod = Project.FindProjection(FilNam)
                    Dim DatTyp, ColCnt, RowCnt, AdfCnt, LstInd As Integer
                    'Read Header Data
                    Using binReadr As New BinaryReader(File.Open(hdrNam, FileMode.Open, FileAccess.Read))
                        Dim HdrStr As String = New String(binReadr.ReadChars(8))
                        binReadr.BaseStream.Seek(8, SeekOrigin.Current)
                        DatTyp = SupExtBinary.ReadInt32(binReadr, True)
                        binReadr.BaseStream.Seek(236, SeekOrigin.Current)
                        _CelWid = SupExtBinary.ReadDouble(binReadr, True)
                        _CelHgt = SupExtBinary.ReadDouble(binReadr, True)
                        binReadr.BaseStream.Seek(16, SeekOrigin.Current)
                        ColCnt = SupExtBinary.ReadInt32(binReadr, True)
                        RowCnt = SupExtBinary.ReadInt32(binReadr, True)
                        AdfCnt = SupExtBinary.ReadInt32(binReadr, True)
                        binReadr.BaseStream.Seek(4, SeekOrigin.Current)
                        LstInd = SupExtBinary.ReadInt32(binReadr, True)
                        binReadr.Close()
                    End Using
                    'Read Boundary Index File
                    Using binReadr As New BinaryReader(File.Open(dblBnd, FileMode.Open, FileAccess.Read))
                        _MinEas = SupExtBinary.ReadDouble(binReadr, True)
                        _MinNor = SupExtBinary.ReadDouble(binReadr, True)
                        _MaxEas = SupExtBinary.ReadDouble(binReadr, True)
                        _MaxNor = SupExtBinary.ReadDouble(binReadr, True)
                        binReadr.Close()
                    End Using
                    ' The counts come from the boundary box divided by the cell size and rounded
                    ' by CInt; for example, a 1000-unit span with 10-unit cells gives 100 columns.
                    _NumCol = CInt((_MaxEas - _MinEas) / _CelWid)
                    _NumRow = CInt((_MaxNor - _MinNor) / _CelHgt)
                    'Read Elevation Statistics
                    Using binReadr As New BinaryReader(File.Open(staNam, FileMode.Open, FileAccess.Read))
                        ' These bounds from the statistics file are used after reading to blank
                        ' cells that fall outside them.
                        _MinElv = SupExtBinary.ReadDouble(binReadr, True)
                        _MaxElv = SupExtBinary.ReadDouble(binReadr, True)
                        binReadr.Close()
                    End Using
                    ' Min and max are shifted by half a cell so that origin plus index times cell
                    ' size lands on cell centres, as in the other branches.
                    _MinNor += (_CelHgt * 0.5) : _MaxNor += (_CelHgt * 0.5)
                    _MinEas += (_CelWid * 0.5) : _MaxEas += (_CelWid * 0.5)
                    If Not HdrOnl Then
                        ' Only data type 2 is decoded; any other type echoes an unsupported-format
                        ' message and leaves the valid flag as it was.
                        If DatTyp = 2 Then
                            ' Pre-filling with the null value means cells that no tile covers stay
                            ' null.
                            ResetElevData(_NulVal)
                            Dim RelLst As New Dictionary(Of Integer, Integer)
                            'Read Tile Index
                            Using binReadr As New BinaryReader(File.Open(tilNam, FileMode.Open, FileAccess.Read))
                                Dim TilStr As String = New String(binReadr.ReadChars(8))
                                binReadr.BaseStream.Seek(16, SeekOrigin.Current)
                                Dim TilVal As Integer = SupExtBinary.ReadInt32(binReadr, True)
                                binReadr.BaseStream.Seek(72, SeekOrigin.Current)
                                While binReadr.BaseStream.Position < binReadr.BaseStream.Length
                                    Dim RecOff As Integer = SupExtBinary.ReadInt32(binReadr, True)
                                    Dim RecLen As Integer = SupExtBinary.ReadInt32(binReadr, True)
                                    If RecLen > 0 Then RelLst.Add(RecOff * 2, RecLen * 2)
                                End While
                                binReadr.Close()
                            End Using
                            ' TilLst turns the dictionary keys into a list that ColInd consumes in
                            ' sequence, one entry per tile visited.
                            Dim TilLst As New List(Of Integer)
                            For Each kvp In RelLst
                                TilLst.Add(kvp.Key)
                            Next
                            Using binReadr As New BinaryReader(File.Open(FilNam, FileMode.Open, FileAccess.Read))
                                binReadr.BaseStream.Seek(0, SeekOrigin.Begin)
                                Dim TilStr As String = New String(binReadr.ReadChars(8))
                                binReadr.BaseStream.Seek(16, SeekOrigin.Current)
                                Dim TilVal As Integer = SupExtBinary.ReadInt32(binReadr, True)
                                binReadr.BaseStream.Seek(72, SeekOrigin.Current)
                                Dim ColInd As Integer = 0
                                ' ColTil is the number of tiles across: a column count equal to
                                ' the tile width gives 1; otherwise it is integer division plus
                                ' one, so 1000 columns with 256-wide tiles give 3 + 1 = 4. ColSiz,
                                ' the number of tile rows, is the count of non-empty tiles divided
                                ' by ColTil.
                                Dim ColTil As Integer = IIf(_NumCol = AdfCnt, 1, ((_NumCol \ AdfCnt) + 1))
                                Dim ColSiz As Integer = (RelLst.Count \ ColTil)
                                Dim NxtVal As Single = 0.0 '*** Elevation Value
                                SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Extracting: ", ColSiz)
                                For Tvr As Integer = 0 To ColSiz - 1
                                    Dim TilRow As Integer = (Tvr * LstInd)
                                    For Thr As Integer = 0 To ColTil - 1
                                        Dim TilCol As Integer = (Thr * AdfCnt)
                                        ' Each tile is read from its doubled offset plus 2 bytes,
                                        ' as LstInd rows of AdfCnt four-byte values. Each value is
                                        ' byte-reversed before BitConverter.ToSingle.
                                        binReadr.BaseStream.Seek(TilLst(ColInd) + 2, SeekOrigin.Begin)
                                        For Fvr As Integer = 0 To LstInd - 1
                                            Dim RowVal As Integer = TilRow + Fvr
                                            ' Tile rows below the grid are not read at all, which
                                            ' does not matter because the next tile starts with a
                                            ' seek. Columns past the right edge are still read to
                                            ' keep the stream aligned within the row, but they are
                                            ' not stored.
                                            If RowVal < _NumRow Then
                                                For Fhr As Integer = 0 To AdfCnt - 1
                                                    Dim ColVal As Integer = TilCol + Fhr
                                                    Dim mBytes As Byte() = binReadr.ReadBytes(4)
                                                    Array.Reverse(mBytes)
                                                    NxtVal = BitConverter.ToSingle(mBytes, 0)
                                                    ' File row 0 is stored in the last array row, so
                                                    ' array row 0 is the southernmost, which matches Y =
                                                    ' origin + row × cell height.
                                                    If ColVal < _NumCol Then _ElvDat(_NumRow - RowVal - 1, ColVal) = NxtVal
                                                Next
                                            End If
                                        Next
                                        ColInd += 1
                                    Next
                                    SupExtEditor.ProgressBump(SupExtEditor.ActEdt)
                                Next
                                SupExtEditor.ProgressStop(SupExtEditor.ActEdt)
                                binReadr.Close()
                            End Using
                            'Remove any value outside the recorded elevation range
                            For RowIdx As Integer = 0 To _NumRow - 1
                                For ColIdx As Integer = 0 To _NumCol - 1
                                    Dim nVal As Double = _ElvDat(RowIdx, ColIdx)
                                    If nVal < _MinElv OrElse nVal > _MaxElv Then _ElvDat(RowIdx, ColIdx) = _NulVal
                                Next
                            Next
                            _ValSur = True
                        Else
                            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Unsupported Integer File Format !!!", True)
                        End If
                    End If
                Else
                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Error: " & ErrTxt, True)
                End If
            Case ".ASC" '** ESRI ASCII/ArcView/Vertical Mapper
                Using sR As New StreamReader(FilNam)
                    Dim MinX As Double = 0.0, MinY As Double = 0.0
                    ' Exactly six header lines are read. Each is passed through StripDouble, has
                    ' commas turned into periods, and is split on single spaces into a keyword
                    ' token and a value token, so a header with another line count would shift the
                    ' data rows.
                    For cnt = 1 To 6
                        Dim strLin As String = SupExtStrings.StripDouble(sR.ReadLine.Trim).Replace(",", ".")
                        Dim strVal As List(Of String) = New List(Of String)(strLin.Split(" "c))
                        Select Case strVal(0).ToLower
                            Case "ncols"
                                _NumCol = strVal(1).ToInteger
                            Case "nrows"
                                _NumRow = strVal(1).ToInteger
                            Case "xllcenter"
                                MinX = strVal(1).ToDouble
                            Case "yllcenter"
                                MinY = strVal(1).ToDouble
                            Case "xllcorner"
                                _MinEas = strVal(1).ToDouble
                            Case "yllcorner"
                                _MinNor = strVal(1).ToDouble
                            Case "cellsize"
                                _CelWid = strVal(1).ToDouble
                                _CelHgt = strVal(1).ToDouble
                            Case "nodata_value"
                                _NulVal = strVal(1).ToDouble
                        End Select
                    Next
                    ' A centre-referenced origin is turned into a corner by subtracting half a
                    ' cell, but only when both centre values are non-zero; for example, xllcenter
                    ' 505 with cellsize 10 gives a corner of 500.
                    If Not (MinX = 0.0) And Not (MinY = 0.0) Then
                        _MinEas = MinX - (_CelWid / 2.0)
                        _MinNor = MinY - (_CelHgt / 2.0)
                    End If
                    ' Max is the last node, (count − 1) cells from the origin. After the half-cell
                    ' shift, a corner of 500 with cell size 10 and 4 columns gives MinEas 505 and
                    ' MaxEas 535.
                    _MaxNor = _MinNor + (_CelHgt * (_NumRow - 1))
                    _MaxEas = _MinEas + (_CelWid * (_NumCol - 1))
                    _MinNor += (_CelHgt * 0.5) : _MaxNor += (_CelHgt * 0.5)
                    _MinEas += (_CelWid * 0.5) : _MaxEas += (_CelWid * 0.5)
                    If Not HdrOnl Then
                        Dim strLin As String = ""
                        Dim strVal As New List(Of String)
                        _ElvDat = New Double(_NumRow - 1, _NumCol - 1) {}
                        ' Data lines run from north to south, so the first line fills the highest
                        ' row index; each line must carry at least _NumCol tokens.
                        For rowIdx As Integer = _NumRow - 1 To 0 Step -1
                            strLin = SupExtStrings.StripDouble(sR.ReadLine.Trim).Replace(",", ".")
                            strVal = New List(Of String)(strLin.Split(" "c))
                            For colIdx As Integer = 0 To _NumCol - 1
                                _ElvDat(rowIdx, colIdx) = strVal(colIdx).ToDouble
                            Next
                        Next
                    End If
                    sR.Close()
                    ' The valid flag is set for a header-only read as well.
                    _ValSur = True
                End Using
            Case ".BT" '** Binary Terrain File (ER-Mapper-BT File Fmt)
                Using binReadr As New BinaryReader(File.Open(FilNam, FileMode.Open, FileAccess.Read))
                    Dim ElvCnt As Integer = 0
                    Dim ElvScl As Single = 1.0
                    ' The signature is the first 7 characters and the version the next 3. The body
                    ' runs only when the signature matches; otherwise no field is touched.
                    Dim BaseNam As String = New String(binReadr.ReadChars(7))
                    Dim BaseVer As String = New String(binReadr.ReadChars(3))
                    If BaseNam = "binterr" Then
                        ' BinaryReader reads little-endian values, and the header fields are taken
                        ' in file order.
                        _NumCol = CLng(binReadr.ReadInt32)
                        _NumRow = CLng(binReadr.ReadInt32)
                        Dim DatTyp As Int16 = binReadr.ReadInt16
                        Dim XYspcs As Int16 = binReadr.ReadInt16
                        Dim XYunts As Int16 = binReadr.ReadInt16
                        Dim UtmZon As Int16 = binReadr.ReadInt16
                        Dim DatGrd As Int16 = binReadr.ReadInt16
                        _MinEas = binReadr.ReadDouble
                        _MaxEas = binReadr.ReadDouble
                        _MinNor = binReadr.ReadDouble
                        _MaxNor = binReadr.ReadDouble
                        _MinElv = Double.MaxValue
                        _MaxElv = Double.MinValue
                        ' Optional header fields depend on the version text: above 1.1 an Int16
                        ' count is read, and above 1.2 a Single scale factor is read and applied
                        ' to every elevation.
                        If BaseVer.ToSingle > 1.1 Then ElvCnt = binReadr.ReadInt16
                        If BaseVer.ToSingle > 1.2 Then ElvScl = binReadr.ReadSingle
                        ' Cell size is the node span divided by the number of intervals; for
                        ' example, MinEas 0, MaxEas 100 and 11 columns give 10.
                        _CelWid = (_MaxEas - _MinEas) / (_NumCol - 1)
                        _CelHgt = (_MaxNor - _MinNor) / (_NumRow - 1)
                        _MinNor += (_CelHgt * 0.5) : _MaxNor += (_CelHgt * 0.5)
                        _MinEas += (_CelWid * 0.5) : _MaxEas += (_CelWid * 0.5)
                        If Not HdrOnl Then
                            Dim NewElv As Double = 0.0
                            ' Elevations start at byte 256. The outer loop is the column and the
                            ' inner loop advances the row index, so the file is taken column by
                            ' column.
                            binReadr.BaseStream.Seek(256, SeekOrigin.Begin)
                            _ElvDat = New Double(_NumRow - 1, _NumCol - 1) {}
                            For ColInd As UInteger = 0 To CUInt(_NumCol - 1)
                                For RowInd As UInteger = 0 To CUInt(_NumRow - 1)
                                    ' Only two sample layouts are decoded: Single samples when
                                    ' XYspcs is 1 and DatTyp is 4, and Int16 samples when XYspcs
                                    ' is 0 and DatTyp is 2.
                                    If XYspcs = 1 And DatTyp = 4 Then
                                        NewElv = binReadr.ReadSingle * ElvScl
                                    ElseIf XYspcs = 0 And DatTyp = 2 Then
                                        NewElv = binReadr.ReadInt16 * ElvScl
                                    End If
                                    _ElvDat(RowInd, ColInd) = NewElv
                                    ' The range is tracked while reading, after being reset above,
                                    ' so the range scan at the end of Import is skipped for this
                                    ' format when data is read.
                                    _MinElv = Math.Min(NewElv, _MinElv)
                                    _MaxElv = Math.Max(NewElv, _MaxElv)
                                Next
                            Next
                        End If
                        ' The null value is set after reading and no cell is compared with it
                        ' here, so only later readers treat -32768 as null.
                        _NulVal = -32768.0
                        ' _PrjCod receives DatGrd as text only when it is above 100; otherwise it
                        ' is empty.
                        _PrjCod = IIf(DatGrd > 100, DatGrd.ToString, "")
                        ' Choose is 1-based, so code 0 maps to Degrees and code 3 to US Survey
                        ' Feet; a code outside that range gives Nothing, and the description ends
                        ' after its label.
                        _DesStr = "Horz Units: " & Choose(XYunts + 1, "Degrees", "Meters", "International Feet", "US Survey Feet")
                        _ValSur = True
                    End If
                    binReadr.Close()
                End Using
            Case ".DT0", ".DT1" '** Digital Terrain Elevation Data
                ' This branch uses legacy VB file number 1, so no other code may hold that number
                ' open while it runs.
                FileOpen(1, FilNam, Microsoft.VisualBasic.OpenMode.Binary)
                Dim strVal As String = InputString(1, 3)
                If strVal = "UHL" Then
                    ' Seek(1, 1) returns to the first byte, so the 80-byte block read next
                    ' includes the three signature characters.
                    Seek(1, 1)
                    strVal = InputString(1, 80) '** Reserved
                    strVal = InputString(1, 648) '** Header Data
                    ' Latitude and longitude are fixed-width degree, minute and second digits at
                    ' fixed positions in the 648-character block. They are rebuilt as a D°M'S"
                    ' string for Dms2DD, and a trailing W on the longitude negates it.
                    Dim strLty As String = Mid(strVal, 186, 9) '** Latitude
                    Dim strLgy As String = Mid(strVal, 195, 10) '** Longitude
                    _MinNor = SupGenConvert.Dms2DD(Mid(strLty, 1, 2) & "°" & Mid(strLty, 3, 2) & "'" & Mid(strLty, 5, 2) & Chr(34))
                    _MinEas = SupGenConvert.Dms2DD(Mid(strLgy, 1, 3) & "°" & Mid(strLgy, 4, 2) & "'" & Mid(strLgy, 6, 2) & Chr(34))
                    If Right(UCase(strLgy), 1) = "W" Then _MinEas = -_MinEas
                    ' Row and column counts are 4-digit fields at fixed positions; the column
                    ' records begin after a further 2700 characters.
                    _NumRow = CInt(Mid(strVal, 282, 4))
                    _NumCol = CInt(Mid(strVal, 286, 4))
                    strVal = InputString(1, 2700) '** Reserved
                    ' Cell size is fixed per extension rather than read from the file.
                    Select Case Path.GetExtension(FilNam).ToUpper
                        Case ".DT0"
                            _CelWid = 1000.0
                            _CelHgt = 1000.0
                        Case ".DT1"
                            _CelWid = 100.0
                            _CelHgt = 100.0
                        Case ".DT2"
                            _CelWid = 30.0
                            _CelHgt = 30.0
                    End Select
                    _MaxEas = _MinEas + (_CelWid * CDbl(_NumCol - 1))
                    _MaxNor = _MinNor + (_CelHgt * CDbl(_NumRow - 1))
                    _MinNor += (_CelHgt * 0.5) : _MaxNor += (_CelHgt * 0.5)
                    _MinEas += (_CelWid * 0.5) : _MaxEas += (_CelWid * 0.5)
                    If Not HdrOnl Then
                        _ElvDat = New Double(_NumRow - 1, _NumCol - 1) {}
                        ' Each column record begins with a sentinel byte of 170; the first record
                        ' without it ends reading and leaves the remaining columns at 0.
                        For iC As Long = 0 To _NumCol - 1 '** Column Data Records
                            Dim Sentinel As String = InputString(1, 1)
                            If Asc(Sentinel) <> 170 Then Exit For

                            Dim strRec As String = InputString(1, 3) '** Data Record #
                            Dim iRow, iCol As Short
                            Dim intVal As Int16
                            ' FileGet with position -1 reads at the current position. The column
                            ' index and count are consumed to advance the stream, but the loops
                            ' use their own counters.
                            FileGet(1, iCol, -1) '** Column Index #
                            FileGet(1, iRow, -1) '** Number of Elevations in Column
                            For iR As Long = 1 To _NumRow
                                FileGet(1, intVal, -1)
                                ' Each sample is byte-swapped: it is masked to 16 bits, passed
                                ' through EndianInt32 and shifted down by 16. A negative result is
                                ' treated as sign and magnitude, keeping the low 15 bits as the
                                ' magnitude. The first sample of a record goes to row 0.
                                intVal = CShort(SupGenConvert.EndianInt32(intVal And &HFFFF) >> 16)
                                If intVal < 0 Then intVal = -(intVal And &H7FFF)
                                _ElvDat(iR - 1, iC) = intVal
                            Next
                            ' The 4-byte checksum is read to reach the next record; it is not
                            ' verified.
                            Dim strChk As String = InputString(1, 4) '** Checksum
                        Next
                    End If
                End If
                FileClose(1)
                _ValSur = True
            Case ".E00" ' USGS ASCII GRID
                Using sR As New StreamReader(FilNam, System.Text.Encoding.Default)
                    'Read Header Line
                    Dim hdrStr As String = sR.ReadLine
                    Dim hdrTyp As String = hdrStr.Substring(0, 6)
                    ' Only a file whose first six characters match the export signature is parsed;
                    ' the rest of that file is then scanned line by line for GRD and PRJ sections.
                    If hdrTyp = "EXP  0" Then
                        While sR.Peek >= 0
                            Dim strLin As String = sR.ReadLine
                            If strLin.StartsWith("GRD") Then
                                ' Matrix Row Column Total  Signif
                                ' Type    Size Size  Values Digts   Origin      Cell  Size   Start  End
                                Dim matStr As String = sR.ReadLine
                                ' The line after GRD is fixed-width: columns in characters 1–10,
                                ' rows in 11–20, a one-character type at 21 and the null value
                                ' from 22 onward. The next two lines, holding the cell sizes and
                                ' the origin, are split the same way at character 22.
                                _NumCol = matStr.Substring(1, 10).ToInteger
                                _NumRow = matStr.Substring(11, 10).ToInteger
                                Dim matTyp As Int16 = matStr.Substring(21, 1).ToInteger
                                _NulVal = matStr.Substring(22).ToDouble
                                Dim cSize As String = sR.ReadLine
                                _CelWid = cSize.Substring(1, 21).ToDouble
                                _CelHgt = cSize.Substring(22).ToDouble
                                Dim cStrt As String = sR.ReadLine
                                _MinEas = cStrt.Substring(1, 21).ToDouble
                                _MinNor = cStrt.Substring(22).ToDouble
                                ' The fourth line is read only to move past it.
                                Dim cPair As String = sR.ReadLine
                                _MaxEas = _MinEas + (_CelWid * (_NumCol - 1))
                                _MaxNor = _MinNor + (_CelHgt * (_NumRow - 1))
                                _MinNor += (_CelHgt * 0.5) : _MaxNor += (_CelHgt * 0.5)
                                _MinEas += (_CelWid * 0.5) : _MaxEas += (_CelWid * 0.5)
                                If Not HdrOnl Then
                                    _ElvDat = New Double(_NumRow - 1, _NumCol - 1) {}
                                    For melCnt = 0 To _NumRow - 1
                                        For nelCnt = 0 To _NumCol - 1
                                            _ElvDat(melCnt, nelCnt) = _NulVal
                                        Next
                                    Next
                                    Dim inData As Boolean = False
                                    Dim dataRcd As System.Text.StringBuilder = New System.Text.StringBuilder(65535)
                                    ' All data lines up to the EOG line are joined without
                                    ' separators, split on single spaces and copied in row-major
                                    ' order with row 0 first.
                                    While sR.Peek >= 0
                                        Dim datLin As String = sR.ReadLine
                                        If datLin.StartsWith("EOG") Then Exit While
                                        dataRcd.Append(datLin)
                                    End While
                                    Dim datStr As String = dataRcd.ToString.Trim
                                    Dim elvLst As New List(Of String)(datStr.Split(" "c))
                                    dataRcd = Nothing : datStr = Nothing
                                    Dim elvInd As Integer = 0
                                    For melCnt = 0 To _NumRow - 1
                                        For nelCnt = 0 To _NumCol - 1
                                            _ElvDat(melCnt, nelCnt) = elvLst(elvInd).ToDouble
                                            elvInd += 1
                                        Next
                                    Next
                                End If
                            ElseIf strLin.StartsWith("PRJ") Then
                                Dim sPrjTxt As String = "" '** Assemble Projection Text (EOP = End Of Projection Line)
                                While sR.Peek >= 0
                                    Dim strPrj As String = sR.ReadLine
                                    If strPrj.StartsWith("EOP") Then Exit While
                                    ' The projection text keeps only lines with exactly two tokens
                                    ' whose second token has no '.', joining those second tokens
                                    ' with spaces; '~' lines are skipped.
                                    If Not strPrj.Equals("~") Then
                                        strPrj = SupExtStrings.StripDouble(strPrj)
                                        Dim prjLst As New List(Of String)(strPrj.Split(" "c))
                                        If prjLst.Count = 2 AndAlso Not prjLst(1).Contains(".") Then
                                            sPrjTxt &= IIf(sPrjTxt.IsValid, " ", "") & prjLst(1)
                                        End If
                                    End If
                                End While
                                ' The evaluated projection also becomes the description.
                                _PrjCod = Project.EvaluatePrjString(sPrjTxt)
                                _DesStr = _PrjCod
                            End If
                        End While
                    End If
                    sR.Close()
                End Using
                _ValSur = True
            Case ".FLT"
                ' The header is the companion file with the same base name and the extension .hdr.
                Dim mHdr As String = Path.ChangeExtension(FilNam, ".hdr")
                If File.Exists(mHdr) Then
                    Dim msBF As String = "LSBFIRST"
                    Dim dblX As Double = 0.0, dblY As Double = 0.0
                    Using sR As New StreamReader(mHdr, System.Text.Encoding.Default)
                        While sR.Peek >= 0
                            ' Header lines are keyword and value pairs; the string values are
                            ' assigned to numeric fields by implicit conversion, under the en-US
                            ' culture set at the start.
                            Dim strLin As String = SupExtStrings.StripDouble(sR.ReadLine)
                            Dim strVal As List(Of String) = New List(Of String)(strLin.Split(" "c))
                            Select Case strVal(0).ToLower
                                Case "ncols"
                                    _NumCol = strVal(1)
                                Case "nrows"
                                    _NumRow = strVal(1)
                                Case "xllcenter"
                                    dblX = strVal(1)
                                Case "yllcenter"
                                    dblY = strVal(1)
                                Case "xllcorner"
                                    _MinEas = strVal(1)
                                Case "yllcorner"
                                    _MinNor = strVal(1)
                                Case "cellsize"
                                    _CelWid = strVal(1)
                                    _CelHgt = strVal(1)
                                Case "nodata_value"
                                    _NulVal = strVal(1)
                                Case "byteorder"
                                    ' Any byte order other than LSBFIRST sends each Single through
                                    ' EndianSingle before use.
                                    msBF = strVal(1).ToUpper
                            End Select
                        End While
                        sR.Close()
                    End Using
                    If Not (dblX = 0.0) And Not (dblY = 0.0) Then
                        _MinEas = dblX - (_CelWid / 2.0)
                        _MinNor = dblY - (_CelHgt / 2.0)
                    End If
                    _MaxEas = _MinEas + (_CelWid * (_NumCol - 1))
                    _MaxNor = _MinNor + (_CelHgt * (_NumRow - 1))
                    _MinNor += (_CelHgt * 0.5) : _MaxNor += (_CelHgt * 0.5)
                    _MinEas += (_CelWid * 0.5) : _MaxEas += (_CelWid * 0.5)
                    If Not HdrOnl Then
                        Dim blnLsb As Boolean = IIf(msBF = "LSBFIRST", True, False)
                        _ElvDat = New Double(_NumRow - 1, _NumCol - 1) {}
                        Using binReadr As New BinaryReader(File.Open(FilNam, FileMode.Open, FileAccess.Read))
                            ' Rows are stored north first, so the loop fills the array from the
                            ' highest row index down.
                            For rowInd As Long = _NumRow - 1 To 0 Step -1
                                For colInd As Long = 0 To _NumCol - 1
                                    Dim iVal As Single = binReadr.ReadSingle
                                    If Not blnLsb Then iVal = SupGenConvert.EndianSingle(iVal)
                                    If iVal = _NulVal Then
                                        _ElvDat(rowInd, colInd) = _NulVal
                                    Else
                                        _ElvDat(rowInd, colInd) = SupExtSingle.ToDouble(iVal)
                                    End If
                                Next
                            Next
                            binReadr.Close()
                        End Using
                        ' The valid flag is set only when data is read, so a header-only read of
                        ' this format leaves IsValid unchanged.
                        _ValSur = True
                    End If
                Else
                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Companion Header File (*.HDR) Missing !!!", True)
                End If  '** If File.Exists(mHdr)
            Case ".GRD"
                FileOpen(1, FilNam, Microsoft.VisualBasic.OpenMode.Input)
                ' Only the first line is read to pick the sub-format. A line starting with DS
                ' selects by its first four characters upper-cased; anything else is treated as
                ' the headerless CSAG layout.
                Dim strVal As String = LineInput(1).Trim
                FileClose(1)
                Dim GrdTyp As String = IIf(Mid(strVal, 1, 2) = "DS", UCase(Mid(strVal, 1, 4)), "CSAG")
                Select Case GrdTyp
                    '*** DSAA ASCII CHARACTER GRID
                    Case "DSAA"
                        FileOpen(1, FilNam, Microsoft.VisualBasic.OpenMode.Input)
                        Dim matStr As String = ""
                        ' The whole file is flattened into one space-separated token list. Token 0
                        ' is the tag, 1 the column count, 2 the row count, 3–4 X min and max, 5–6
                        ' Y min and max, 7–8 Z min and max, and the grid values start at token 9.
                        While Not EOF(1)
                            strVal = LineInput(1).Trim
                            If strVal.IsValid Then
                                strVal = strVal.Replace(vbLf, " ")
                                strVal = strVal.Replace(vbCr, " ")
                                strVal = SupExtStrings.StripDouble(strVal)
                                matStr &= " " & strVal
                            End If
                        End While
                        FileClose(1)
                        Dim numLst() As String = matStr.Trim.Split(" "c)
                        _MinEas = numLst(3).ToDouble : _MinNor = numLst(5).ToDouble
                        _MaxEas = numLst(4).ToDouble : _MaxNor = numLst(6).ToDouble
                        _MinElv = numLst(7).ToDouble : _MaxElv = numLst(8).ToDouble
                        _NumRow = CLng(numLst(2)) : _NumCol = CLng(numLst(1))
                        ' Cell size is the node span over the number of intervals; for example, X
                        ' from 0 to 90 over 10 columns gives 10.
                        _CelWid = (_MaxEas - _MinEas) / (_NumCol - 1)
                        _CelHgt = (_MaxNor - _MinNor) / (_NumRow - 1)
                        _NulVal = -32767

                        _MinNor += (_CelHgt * 0.5) : _MaxNor += (_CelHgt * 0.5)
                        _MinEas += (_CelWid * 0.5) : _MaxEas += (_CelWid * 0.5)
                        If Not HdrOnl Then
                            ' strInd starts at 8 and is incremented before each read, so the first
                            ' value taken is token 9. Values fill rows from index 0, and any value
                            ' outside the header's Z range becomes null.
                            Dim strInd As Long = 8
                            _ElvDat = New Double(_NumRow - 1, _NumCol - 1) {}
                            For rowInd As Long = 1 To _NumRow
                                For colInd As Long = 1 To _NumCol
                                    strInd += 1
                                    Dim nVal As Double = numLst(strInd).ToDouble
                                    If nVal < _MinElv Or nVal > _MaxElv Then
                                        _ElvDat(rowInd - 1, colInd - 1) = _NulVal
                                    Else
                                        _ElvDat(rowInd - 1, colInd - 1) = nVal
                                    End If
                                Next
                            Next
                        End If  '** If Not HdrOnl
                        _ValSur = True
                    '*** DSBB (Surfer 6) BINARY ELEVATION MODEL
                    '    BINARY GRD FILE FORMAT (Surfer 6 Format Style)
                    ' *Header Layout:
                    '   Four Bytes:      A 4 byte identifier: "DSBB"
                    '   Two Bytes:       Number of columns in grid (NX), short integer
                    '   Two Bytes:       Number of rows in grid (NY), short integer
                    '   Eight Bytes:     X coordinate of lower-left (west-most) node in grid (XLo), double
                    '   Eight Bytes:     X coordinate of upper-right (east-most) node in Grid (Xhi), double
                    '   Eight Bytes:     Y coordinate of lower-left (south-most) node in Grid (YLo), double
                    '   Eight Bytes:     Y coordinate of upper-right (north-most) node in Grid (Yhi), double
                    '   Eight Bytes:     Minimum Z value, double
                    '   Eight Bytes:     Maximum Z value, double
                    '     *This part is followed immediately by the gridded floating point Elevation data.  The order of 
                    '     the gridded data is as follows: data are ordered in columns beginning at the west side to the 
                    '     east, and within the columns data are ordered from south to north. 
                    '     Each Z value is represented by one 4-byte,floating point number in IEEE format.
                    '     Blanked nodes should be assigned a Z-value greater than 1.70141E+38.
                    Case "DSBB"
                        Using binReadr As New BinaryReader(File.Open(FilNam, FileMode.Open, FileAccess.Read))
                            Dim HdrStr As String = New String(binReadr.ReadChars(4)) '** Header Identifier (Position = 0)
                            ' Counts are stored as Int16 and widened on assignment.
                            _NumCol = CLng(binReadr.ReadInt16)
                            _NumRow = CLng(binReadr.ReadInt16)
                            _MinEas = binReadr.ReadDouble
                            _MaxEas = binReadr.ReadDouble
                            _MinNor = binReadr.ReadDouble
                            _MaxNor = binReadr.ReadDouble
                            _MinElv = binReadr.ReadDouble
                            _MaxElv = binReadr.ReadDouble
                            _CelWid = (_MaxEas - _MinEas) / (_NumCol - 1)
                            _CelHgt = (_MaxNor - _MinNor) / (_NumRow - 1)
                            _MinNor += (_CelHgt * 0.5) : _MaxNor += (_CelHgt * 0.5)
                            _MinEas += (_CelWid * 0.5) : _MaxEas += (_CelWid * 0.5)
                            If Not HdrOnl Then
                                _ElvDat = New Double(_NumRow - 1, _NumCol - 1) {}
                                For rowInd As UInteger = 0 To CUInt(_NumRow - 1)
                                    For colInd As UInteger = 0 To CUInt(_NumCol - 1)
                                        Dim nVal As Single = binReadr.ReadSingle
                                        ' Blanked nodes carry a very large value, so they fail
                                        ' this range test and become the current null value, which
                                        ' this branch does not set.
                                        If nVal < _MinElv Or nVal > _MaxElv Then
                                            _ElvDat(rowInd, colInd) = _NulVal
                                        Else
                                            _ElvDat(rowInd, colInd) = SupExtSingle.ToDouble(nVal)
                                        End If
                                    Next
                                Next
                            End If
                            binReadr.Close()
                        End Using
                        _ValSur = True
                    Case "DSRB"
                    ' * SURFER 7 Format
                    '    Four Bytes:      A 4 byte identifier: "DSRB"
                    '    Four Bytes:      A 4 byte integer denoting the size, in bytes, of the usable section
                    '                     of this header.  This will be an even integer - typically 4.
                    '    4 Bytes:         A 4 byte integer denoting the size, in bytes, of the entire header
                    '    Data header blocks:  Each block made of two parts:
                    '       A. Four Bytes:   A 4 byte identifier, say "GRID", "DATA", "ROAM", "FEAT", etc., 
                    '                        which denotes the type of data block to follow.
                    '       B. Four Bytes:   A 4 byte integer denoting the size, in bytes, of this data block
                    '       C. Data Block:   The data block itself, denoted to be a certain byte size in part 2.
                    '          The last Data Header block should be "FTLR" - which means "Filter and Lookup Records".
                    '
                    '- Grid (Describes the geographical information of the file) (Ord = 1)
                    '   Width   Data Type   Description
                    '   4         long         Number of Y-Rows in grid (numRows)
                    '   4         long         Number of X-Columns in grid (numCols)
                    '   8         double       Minimum X or Easting value in geographical space
                    '   8         double       Minimum Y or Northing value in geographical space
                    '   8         double       X (Easting) separation between grid nodes
                    '   8         double       Y (Northing) separation between grid nodes
                    '   8         double       Minimum value of data set
                    '   8         double       Maximum value of data set
                    '   8         double       Grid Rotation, measured in radians negative clockwise from the X axis. Most
                    '                          grids have no rotation, and there is a zero value here.
                    '   8         double       Any data in the grid equal to this value should be considered "blanked".
                    '- Data Block (The elevation values for the grid) (Ord = 2)
                    '                          The data are ordered into rows beginning at the top,
                    '                          and within the rows from west to east.
                        Using binReadr As New BinaryReader(File.Open(FilNam, FileMode.Open, FileAccess.Read))
                            ' The loop walks the tagged blocks, each starting with an Int32 tag
                            ' and an Int32 length; the tag is turned into hex text for matching.
                            ' Unknown blocks are skipped by their length. The loop ends at FTLR,
                            ' at a DATA block that reaches the end of the file, or at DATA in a
                            ' header-only read.
                            Dim GrdFnd As Boolean = False
                            While (Not GrdFnd)
                                Dim HdrStr As Integer = binReadr.ReadInt32 '** Data Header Identifier Record
                                Dim HdrLen As Integer = binReadr.ReadInt32 '** Data Header Block Length Record
                                Dim HdrNam As String = Hex(HdrStr)
                                Select Case HdrNam
                                    Case "42525344" '** DSRB (Usable section of the Binary Header)
                                        ' The single Int32 payload of the DSRB block is consumed
                                        ' and ignored.
                                        Dim HdrVal As Integer = binReadr.ReadInt32
                                    Case "44495247" '** Grid Header (GRID)
                                        _NumRow = binReadr.ReadInt32
                                        _NumCol = binReadr.ReadInt32
                                        _MinEas = binReadr.ReadDouble
                                        _MinNor = binReadr.ReadDouble
                                        _CelWid = binReadr.ReadDouble
                                        _CelHgt = binReadr.ReadDouble
                                        _MinElv = binReadr.ReadDouble
                                        _MaxElv = binReadr.ReadDouble
                                        _RotAng = binReadr.ReadDouble
                                        _NulVal = binReadr.ReadDouble
                                        ' Max here spans the full count of cells, not count − 1
                                        ' intervals.
                                        _MaxNor = _MinNor + (_CelHgt * _NumRow)
                                        _MaxEas = _MinEas + (_CelWid * _NumCol)
                                        ' A positive blank value (the format's large positive
                                        ' marker) is replaced by -32767, and the DATA block gives
                                        ' that value to every cell outside the Z range.
                                        If _NulVal > 0 Then _NulVal = -32767
                                        _MinNor += (_CelHgt * 0.5) : _MaxNor += (_CelHgt * 0.5)
                                        _MinEas += (_CelWid * 0.5) : _MaxEas += (_CelWid * 0.5)
                                    Case "41544144" '** Reads Data Block (DATA)
                                        If Not HdrOnl Then
                                            _ElvDat = New Double(_NumRow - 1, _NumCol - 1) {}
                                            ' Doubles are read row by row into increasing row
                                            ' index, with no north-to-south flip.
                                            For rowInd As Long = 0 To _NumRow - 1
                                                For colInd As Long = 0 To _NumCol - 1
                                                    Dim nVal As Double = binReadr.ReadDouble
                                                    If nVal < _MinElv Or nVal > _MaxElv Then
                                                        _ElvDat(rowInd, colInd) = _NulVal
                                                    Else
                                                        _ElvDat(rowInd, colInd) = nVal
                                                    End If
                                                Next
                                            Next
                                            If binReadr.BaseStream.Position >= binReadr.BaseStream.Length Then
                                                GrdFnd = True
                                            End If
                                        Else
                                            GrdFnd = True
                                        End If
                                    Case "49544C46" '** Filter and Lookup Records (FTLR)
                                        GrdFnd = True
                                    Case Else
                                        binReadr.BaseStream.Seek(HdrLen, SeekOrigin.Current)
                                End Select
                            End While
                            binReadr.Close()
                        End Using
                        _ValSur = True
                    Case "CSAG" '** No Fixed Header Type
                        Using sR As New StreamReader(FilNam, System.Text.Encoding.Default)
                            ' The header is six lines of one value each: min northing, min
                            ' easting, max northing, max easting, then the interval counts for
                            ' rows and columns.
                            _MinNor = sR.ReadLine.ToDouble
                            _MinEas = sR.ReadLine.ToDouble
                            _MaxNor = sR.ReadLine.ToDouble
                            _MaxEas = sR.ReadLine.ToDouble
                            _NumRow = sR.ReadLine.ToInteger
                            _NumCol = sR.ReadLine.ToInteger
                            ' Cell size is the span over the intervals, and the counts are then
                            ' raised by one to count nodes; for example, northing 0 to 100 with 10
                            ' rows gives CelHgt 10 and 11 rows. No half-cell shift is applied in
                            ' this branch.
                            _CelHgt = (_MaxNor - _MinNor) / SupExtInteger.ToDouble(_NumRow)
                            _CelWid = (_MaxEas - _MinEas) / SupExtInteger.ToDouble(_NumCol)
                            _NumRow += 1
                            _NumCol += 1
                            _NulVal = -32767
                            If Not HdrOnl Then
                                Dim elvStr As String = ""
                                _ElvDat = New Double(_NumRow, _NumCol) {}
                                For rowInd As Integer = 0 To _NumRow - 1
                                    For colInd As Integer = 0 To _NumCol - 1
                                        ' There is one value per line, and the literal N marks a
                                        ' null cell.
                                        elvStr = sR.ReadLine.Trim
                                        If elvStr = "N" Then
                                            _ElvDat(rowInd, colInd) = _NulVal
                                        Else
                                            _ElvDat(rowInd, colInd) = elvStr.ToDouble
                                        End If
                                    Next
                                Next
                            End If
                            sR.Close()
                        End Using
                        _ValSur = True
                End Select
            Case ".GXF"
                Using sR As New StreamReader(FilNam, System.Text.Encoding.Default)
                    'GENERIC GRID EXCHANGE FORMAT (GXF)
                    While sR.Peek >= 0
                        ' Each recognised keyword line is followed by a line holding its value;
                        ' Val reads the leading number, so a non-numeric value gives 0.
                        Dim tagStr As String = sR.ReadLine.Trim
                        Select Case tagStr.ToUpper
                            Case "#DUMMY" 'Supposedly descibes Null or No Fixed Value for the Data
                                _NulVal = Val(sR.ReadLine.Trim) 'Can be a # or a String
                            Case "#POINTS"
                                _NumCol = CInt(Val(sR.ReadLine.Trim))
                            Case "#PTSEPARATION" 'X Separation
                                _CelWid = Val(sR.ReadLine.Trim)
                            Case "#ROTATION" 'Rotation Angle in Degrees (Relative to X-Axis)
                                _RotAng = Val(sR.ReadLine.Trim)
                            Case "#ROWS"
                                _NumRow = CInt(Val(sR.ReadLine.Trim))
                            Case "#RWSEPARATION"
                                _CelHgt = Val(sR.ReadLine.Trim)
                            Case "#TITLE"
                                _DesStr = sR.ReadLine.Trim
                            Case "#XORIGIN"
                                _MinEas = Val(sR.ReadLine.Trim)
                            Case "#YORIGIN"
                                _MinNor = Val(sR.ReadLine.Trim)
                            Case "#ZMINIMUM"
                                _MinElv = Val(sR.ReadLine.Trim)
                            Case "#ZMAXIMUM"
                                _MaxElv = Val(sR.ReadLine.Trim)
                            ' The extents are computed when #GRID is reached, so the spacing,
                            ' count and origin keywords must appear before it; max spans the full
                            ' count of cells.
                            Case "#GRID"
                                _MaxNor = _MinNor + (_CelHgt * _NumRow)
                                _MaxEas = _MinEas + (_CelWid * _NumCol)
                                _MinNor += (_CelHgt * 0.5) : _MaxNor += (_CelHgt * 0.5)
                                _MinEas += (_CelWid * 0.5) : _MaxEas += (_CelWid * 0.5)
                                If Not HdrOnl Then
                                    Dim colInd As Integer = 0, rowInd As Integer = 0
                                    _ElvDat = New Double(_NumRow - 1, _NumCol - 1) {}
                                    ' Values may wrap across lines: tokens fill the current row
                                    ' starting at colInd, and the row advances only when the
                                    ' column count lands exactly on _NumCol. Row 0 is the first
                                    ' row in the file.
                                    While sR.Peek >= 0
                                        'Floating Point Data Values are Arranged in n 
                                        'Columns or Fixed Fields of 12 Characters Each
                                        Dim nxtLin As String = sR.ReadLine
                                        Dim nxtLst As New List(Of String)(nxtLin.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries))
                                        For iCnt = 0 To nxtLst.Count - 1
                                            _ElvDat(rowInd, colInd + iCnt) = Val(nxtLst(iCnt))
                                        Next
                                        colInd += nxtLst.Count
                                        If colInd = _NumCol Then
                                            rowInd += 1 : colInd = 0
                                        End If
                                    End While
                                End If
                        End Select
                    End While
                    sR.Close()
                End Using
                _ValSur = True
            Case ".MSG" '** MapWorks Grid
                ' Files of 200 bytes or less are skipped, and every field stays as it was.
                If FileLen(FilNam) > 200 Then
                    Dim iFile As Integer = FreeFile()
                    Dim mHdr As GridSupport.GridHeader = Nothing
                    FileOpen(iFile, FilNam, Microsoft.VisualBasic.OpenMode.Binary)
                    ' FileGet reads the header structure in VB binary record layout, and every
                    ' header field is then copied over.
                    FileGet(iFile, mHdr)
                    _CelHgt = mHdr.CelHgt : _CelWid = mHdr.CelWid
                    _CreNam = mHdr.CreNam : _DatTim = mHdr.DatTim
                    _DesStr = mHdr.DesStr : _MaxEas = mHdr.EasMax
                    _MinEas = mHdr.EasMin : _MaxElv = mHdr.ElvMax
                    _MinElv = mHdr.ElvMin : _MaxNor = mHdr.NorMax
                    _MinNor = mHdr.NorMin : _NulVal = mHdr.NulVal
                    _NumCol = mHdr.NumCol : _NumRow = mHdr.NumRow
                    _PrjCod = mHdr.PrjCod : _RotAng = mHdr.Rotate
                    ' The elevation array is read only when the header string matches the expected
                    ' signature; FileGet fills the pre-sized array from the current position.
                    If Not HdrOnl AndAlso mHdr.HdrStr = "MapWorks Surface Grid" Then
                        _ElvDat = New Double(_NumRow - 1, _NumCol - 1) {}
                        FileGet(iFile, _ElvDat)
                    End If
                    FileClose(iFile)
                    _ValSur = True
                End If
            Case ".SDAT" '** SAGA BINARY FORMAT - SGRD FILE CONTAINS HEADER (ASCII) - SDAT FILE CONTAINS DATA
                ' The header is the .sgrd file with the same base name.
                Dim mHdr As String = Path.ChangeExtension(FilNam, ".sgrd")
                If File.Exists(mHdr) Then
                    Dim nxtVal As Single = 0.0
                    Dim msBF As String = "FALSE" '** DEFAULT - LITTLE ENDIAN
                    Using sR As New StreamReader(mHdr, System.Text.Encoding.Default)
                        While sR.Peek >= 0
                            ' Header lines are key=value pairs after spaces and tabs are removed;
                            ' keys are compared upper-cased and trimmed.
                            Dim RawStr As String = SupExtStrings.StripSpaces(sR.ReadLine)
                            Dim Cleaned As String = RawStr.Replace(vbTab, "")
                            Dim strVal As List(Of String) = New List(Of String)(Cleaned.Split("="c))
                            Select Case strVal(0).ToUpper.Trim
                                Case "CELLCOUNT_X"
                                    _NumCol = strVal(1)
                                Case "CELLCOUNT_Y"
                                    _NumRow = strVal(1)
                                Case "POSITION_XMIN"
                                    _MinEas = strVal(1)
                                Case "POSITION_YMIN"
                                    _MinNor = strVal(1)
                                Case "CELLSIZE"
                                    _CelWid = strVal(1)
                                    _CelHgt = strVal(1)
                                Case "NODATA_VALUE"
                                    _NulVal = strVal(1)
                                Case "BYTEORDER_BIG"
                                    msBF = strVal(1).ToUpper
                            End Select
                        End While
                        sR.Close()
                    End Using
                    _MaxEas = _MinEas + (_CelWid * (_NumCol - 1))
                    _MaxNor = _MinNor + (_CelHgt * (_NumRow - 1))
                    _MinNor += (_CelHgt * 0.5) : _MaxNor += (_CelHgt * 0.5)
                    _MinEas += (_CelWid * 0.5) : _MaxEas += (_CelWid * 0.5)
                    If Not HdrOnl Then
                        ' A byte order of FALSE means little-endian values are used as read; any
                        ' other value swaps each Single through EndianSingle.
                        Dim blnLsb As Boolean = IIf(msBF = "FALSE", True, False)
                        _ElvDat = New Double(_NumRow - 1, _NumCol - 1) {}
                        Using binReadr As New BinaryReader(File.Open(FilNam, FileMode.Open, FileAccess.Read))
                            ' Rows are filled from index 0 upward in file order, without the flip
                            ' that the .FLT reader applies.
                            For rowInd As Long = 0 To _NumRow - 1
                                For colInd As Long = 0 To _NumCol - 1
                                    nxtVal = binReadr.ReadSingle
                                    If Not blnLsb Then nxtVal = SupGenConvert.EndianSingle(nxtVal)
                                    If nxtVal = _NulVal Then
                                        _ElvDat(rowInd, colInd) = _NulVal
                                    Else
                                        _ElvDat(rowInd, colInd) = SupExtSingle.ToDouble(nxtVal)
                                    End If
                                Next
                            Next
                            binReadr.Close()
                        End Using
                        _ValSur = True
                    End If
                Else
                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Companion Header File (*.SDAT) Missing !!!", True)
                End If  '** If File.Exists(mHdr)
            Case ".TIF"
                Dim byTst(4) As Byte
                Using binReadr As New BinaryReader(File.Open(FilNam, FileMode.Open, FileAccess.Read))
                    byTst = binReadr.ReadBytes(4)
                    binReadr.Close()
                End Using
                ' The Int16 at offset 2 is the TIFF version word, read in machine byte order. The
                ' file is opened only when this word is between 42 and 43, and the data reader
                ' below branches on it.
                Dim shfTyp As Int16 = BitConverter.ToInt16(byTst, 2)
                If SupExtInteger.Between(shfTyp, 42, 43) Then
                    Using Tiff As Tiff = Tiff.Open(FilNam, "r")
                        Dim iTg As FieldValue() = Nothing
                        ' The projection comes from the GeoTIFF ASCII parameters when they are
                        ' present and evaluate to a valid code. Otherwise the key directory is
                        ' read as Int16 values, and the first positive entry is taken as an EPSG
                        ' code, checking index 15, then 31, then 27 when there are exactly 28
                        ' entries.
                        iTg = Tiff.GetField(TiffTag.GEOTIFF_GEOASCIIPARAMSTAG)
                        If Not iTg Is Nothing Then
                            Dim sPrj As String = Text.Encoding.ASCII.GetString(iTg(1).GetBytes)
                            _PrjCod = Project.EvaluatePrjString(sPrj)
                        End If
                        If SupExtStrings.IsInvalid(_PrjCod) Then
                            iTg = Tiff.GetField(TiffTag.GEOTIFF_GEOKEYDIRECTORYTAG)
                            If Not iTg Is Nothing Then
                                Dim byA() As Byte = iTg(1).GetBytes
                                Dim iLst As New List(Of Short)()
                                For iA As Integer = 0 To byA.Length - 1 Step 2
                                    iLst.Add(BitConverter.ToInt16(byA, iA))
                                Next
                                Dim epsg As Integer = 0
                                If epsg = 0 And iLst.Count >= 15 Then If iLst(15) > 0 Then epsg = iLst(15)
                                If epsg = 0 And iLst.Count >= 31 Then If iLst(31) > 0 Then epsg = iLst(31)
                                If epsg = 0 And iLst.Count = 28 Then If iLst(27) > 0 Then epsg = iLst(27)
                                If epsg > 0 Then _PrjCod = Project.FindAliasFromEpsg(epsg)
                            End If
                        End If
                        iTg = Tiff.GetField(TiffTag.SOFTWARE)
                        If Not iTg Is Nothing Then _CreNam = Text.Encoding.ASCII.GetString(iTg(0).GetBytes)
                        iTg = Tiff.GetField(TiffTag.IMAGEDESCRIPTION) 'NOTE: MSG MAPS ALWAYS WRITE THIS TAG THIS WAY
                        If Not iTg Is Nothing Then _DesStr = Text.Encoding.ASCII.GetString(iTg(0).GetBytes)
                        Dim startRow As Integer

                        ' The pixel scale gives the X and Y cell sizes as absolute values. The tie
                        ' point's doubles at bytes 24 and 32 are the model X and Y that serve as
                        ' the west and north edges.
                        Dim iTh As FieldValue() = Tiff.GetField(TiffTag.GEOTIFF_MODELPIXELSCALETAG) 'ModelPixelScaleTag = 33550
                        Dim iTt As FieldValue() = Tiff.GetField(TiffTag.GEOTIFF_MODELTIEPOINTTAG) 'ModelTiePointTag = 33922
                        Dim bTh() As Byte = iTh(1).GetBytes
                        _CelWid = Math.Abs(BitConverter.ToDouble(bTh, 0))
                        _CelHgt = Math.Abs(BitConverter.ToDouble(bTh, 8) * -1)
                        Dim bTt() As Byte = iTt(1).GetBytes
                        Dim iX As Double = BitConverter.ToDouble(bTt, 24)
                        Dim iY As Double = BitConverter.ToDouble(bTt, 32)

                        startRow = 0
                        _NumCol = Tiff.GetField(TiffTag.IMAGEWIDTH)(0).ToInt()
                        _NumRow = Tiff.GetField(TiffTag.IMAGELENGTH)(0).ToInt()
                        _MinEas = iX
                        _MaxNor = iY
                        ' The extents span the full count of cells from that corner. The inward
                        ' half-cell shift then puts min and max on the first and last cell
                        ' centres; for example, X 1000, cell 10 and 100 columns give MinEas 1005
                        ' and MaxEas 1995.
                        _MaxEas = _MinEas + (_CelWid * _NumCol)
                        _MinNor = _MaxNor - (_CelHgt * _NumRow)
                        '*** ADD HALF OF THE CELL SPACING SO POINT IS AT THE CENTER FOR THE CELL
                        _MinNor += (_CelHgt * 0.5) : _MaxNor -= (_CelHgt * 0.5)
                        _MinEas += (_CelWid * 0.5) : _MaxEas -= (_CelWid * 0.5)

                        Dim fstRow As Integer, lstRow As Integer = 0
                        If Not HdrOnl Then
                            ' The null value starts at -9999 and is lowered to the smallest real
                            ' sample seen, and NaN cells later take that value; for example,
                            ' samples -32767 and 12.5 make -32767 the null value.
                            _NulVal = -9999.0
                            _ElvDat = New Double(_NumRow, _NumCol) {}
                            Select Case shfTyp
                                Case 42 '** SINGLE FLOAT (TYPICALLY A GRID FILE SAVED FROM MapWorks)
                                    Dim nVal As Single = 0.0
                                    ' Scanlines are read top first and stored from the last array
                                    ' row down, with each 4-byte Single giving one column.
                                    Dim scanByt As Byte() = New Byte(Tiff.ScanlineSize - 1) {}
                                    While (fstRow < _NumRow)
                                        Tiff.ReadScanline(scanByt, fstRow)
                                        Dim iSiz As Integer = 0, iPos As Integer = 0
                                        While iSiz < scanByt.Length
                                            nVal = BitConverter.ToSingle(scanByt, iSiz)
                                            If Not Single.IsNaN(nVal) Then
                                                _ElvDat(_NumRow - (fstRow + 1), iPos) = nVal
                                                _NulVal = Math.Min(_NulVal, nVal)
                                            Else
                                                _ElvDat(_NumRow - (fstRow + 1), iPos) = Double.NaN
                                            End If
                                            iSiz += 4 : iPos += 1
                                        End While
                                        fstRow += 1
                                    End While
                                Case 43 '** DEM FILE
                                    Dim iBos As FieldValue() = Tiff.GetField(TiffTag.TILEBYTECOUNTS)
                                    Dim iBw() As Long = iBos(0).TolongArray()
                                    Dim iBi As FieldValue() = Tiff.GetField(TiffTag.BITSPERSAMPLE)
                                    Dim bpp As Integer = CInt(iBi(0).ToInt / 8)
                                    ' Tile dimensions default to 256 when the tile tags are
                                    ' absent.
                                    Dim iTileWidth As Integer = 256, iTileHeight As Integer = 256
                                    Dim iTilTile As FieldValue() = Tiff.GetField(TiffTag.TILEWIDTH)
                                    Dim iTilLngt As FieldValue() = Tiff.GetField(TiffTag.TILELENGTH)
                                    If Not iTilTile Is Nothing Then iTileWidth = iTilTile(0).ToInt()
                                    If Not iTilLngt Is Nothing Then iTileHeight = iTilLngt(0).ToInt()
                                    Dim fillcols As Integer = CInt(_NumCol / iTileWidth)
                                    Dim leftover As Integer = _NumCol - (fillcols * iTileWidth)
                                    If leftover > 0 Then fillcols += 1
                                    Dim fillrows As Integer = CInt(_NumRow / iTileHeight)
                                    Dim leftoverrows As Integer = _NumRow - (fillrows * iTileHeight)
                                    If leftoverrows > 0 Then fillrows += 1
                                    Dim nBit As Integer = Tiff.TileSize
                                    Dim nByt(nBit) As Byte

                                    Dim nVal As Single = 0.0
                                    If Not HdrOnl Then
                                        Dim iRow As Integer
                                        Dim iCol As Integer
                                        Dim cntX As Integer
                                        Dim cntY As Integer
                                        iCol = 0
                                        While (iCol < _NumCol)
                                            iRow = 0
                                            While (iRow < _NumRow)
                                                nByt = New Byte(nBit) {}
                                                ' Each tile buffer is row-major, with iTileWidth
                                                ' Singles per tile row. Cells past the right or
                                                ' bottom edge of the grid are skipped, and rows are
                                                ' flipped as in the scanline reader.
                                                Tiff.ReadTile(nByt, 0, iCol, iRow, 0, 0)
                                                ' convert buffer to doubles and bump it into Surface
                                                For cntX = 0 To iTileHeight - 1
                                                    Dim curRow As Integer = iRow + cntX
                                                    If curRow > _NumRow - 1 Then Exit For
                                                    For cntY = 0 To iTileWidth - 1
                                                        Dim curCol As Integer = iCol + cntY
                                                        If curCol > _NumCol - 1 Then Exit For
                                                        nVal = BitConverter.ToSingle(nByt, ((cntX * iTileWidth) + cntY) * 4)
                                                        _ElvDat(_NumRow - (curRow + 1), curCol) = SupExtSingle.ToDouble(nVal)
                                                        If Not Single.IsNaN(nVal) Then _NulVal = Math.Min(_NulVal, nVal)
                                                    Next
                                                Next
                                                iRow = iRow + iTileHeight
                                            End While
                                            iCol = iCol + iTileWidth
                                        End While
                                    End If
                            End Select
                            ' NaN cells left by either reader take the final null value.
                            For rIdx As Integer = 0 To _NumRow - 1
                                For cIdx As Integer = 0 To _NumCol - 1
                                    If Double.IsNaN(_ElvDat(rIdx, cIdx)) Then _ElvDat(rIdx, cIdx) = _NulVal
                                Next
                            Next
                        End If
                        Tiff.Close()
                    End Using
                    _ValSur = True
                End If
            Case Else
                ' Any other extension is converted into a temporary ASCII grid by a helper
                ' executable. The helper is unpacked from SupportExec.bin into the temp folder,
                ' and its output is imported recursively with full data.
                Dim zipExe As String = Path.GetTempPath & "DemZip.exe"
                Dim tmpFil As String = Path.GetTempPath & "tempfile.asc"
                Dim zipFil As String = My.Application.Info.DirectoryPath & "\SupportExec.bin"
                GenCompression.DecompressFile(zipFil, Path.GetFileName(zipExe), Path.GetTempPath)
                File.Delete(tmpFil)
                Using iProc As New Process
                    With iProc
                        .StartInfo.UseShellExecute = False
                        .StartInfo.RedirectStandardOutput = True
                        .StartInfo.CreateNoWindow = True
                        .StartInfo.Arguments = "-i " & FilNam.InQuotes("""") & " -o " & tmpFil.InQuotes("""")
                        .StartInfo.FileName = zipExe
                        .Start()
                        ' Standard output is drained before WaitForExit so the redirected pipe
                        ' cannot fill up and block the helper.
                        .StandardOutput.ReadToEnd()
                        .WaitForExit()
                    End With
                End Using
                ' The temporary grid and the helper are deleted whether or not the conversion
                ' produced output.
                If File.Exists(tmpFil) Then Import(tmpFil, False)
                File.Delete(tmpFil)
                File.Delete(zipExe)
        End Select
        ' If data was loaded but the format left either elevation bound at its sentinel, the range
        ' is rebuilt from the non-null cells, and a grid with no such cells gets 0 and 0. In every
        ' other case, a bound still at its sentinel becomes 0, so a header-only read does not
        ' report Double.MaxValue or Double.MinValue.
        If _ValSur And Not HdrOnl Then
            If _MinElv = Double.MaxValue Or _MaxElv = Double.MinValue Then
                _MinElv = Double.MaxValue : _MaxElv = Double.MinValue
                For RowInd As UInteger = 0 To CUInt(_NumRow - 1)
                    For ColInd As UInteger = 0 To CUInt(_NumCol - 1)
                        Dim NxtVal As Double = _ElvDat(RowInd, ColInd)
                        If Not NxtVal = _NulVal Then
                            _MaxElv = Math.Max(_MaxElv, NxtVal)
                            _MinElv = Math.Min(_MinElv, NxtVal)
                        End If
                    Next
                Next
                If _MinElv = Double.MaxValue Or _MaxElv = Double.MinValue Then
                    _MinElv = 0 : _MaxElv = 0
                End If
            End If
        Else
            If _MinElv = Double.MaxValue Then _MinElv = 0
            If _MaxElv = Double.MinValue Then _MaxElv = 0
        End If
        Thread.CurrentThread.CurrentCulture = PrvCul
    End Sub
    ''' <summary>
    ''' Registers the model tie point (six doubles) and pixel scale (three doubles) as custom fields
    ''' with the TIFF library, so that they can be read as tagged values.
    ''' </summary>
    Private Sub TagExtender(ByVal tiff As Tiff)
        'Tag TiffTag.MODELTILEPOINTTAG
        'Tag TiffTag.MODELPIXELSCALETAG
        Dim tagsXtnd() As TiffFieldInfo = {
        New TiffFieldInfo(TiffTag.GEOTIFF_MODELTIEPOINTTAG, 6, 6, TiffType.DOUBLE, FieldBit.Custom, False, True, "MODELTILEPOINTTAG"),
        New TiffFieldInfo(TiffTag.GEOTIFF_MODELPIXELSCALETAG, 3, 3, TiffType.DOUBLE, FieldBit.Custom, False, True, "MODELPIXELSCALETAG")}
        tiff.MergeFieldInfo(tagsXtnd, tagsXtnd.Length)
    End Sub
    ''' <summary>
    ''' Computes a node from its indices with the same origin-plus-index-times-cell-size rule as the
    ''' point readers; MinEas 505, CelWid 10 and column 3 give X 535. There is no null or validity
    ''' check, so a null cell returns the null value as Z, and the indices must lie inside the
    ''' array.
    ''' </summary>
    Public Function GridNodePnt(ByVal RowInd As Long, ByVal ColInd As Long) As Point3d
        Dim nxtEas As Double = _MinEas + (ColInd * _CelWid)
        Dim nxtNor As Double = _MinNor + (RowInd * _CelHgt)
        Dim nxtElv As Double = _ElvDat(RowInd, ColInd)
        Return New Point3d(nxtEas, nxtNor, nxtElv)
    End Function
    ''' <summary>
    ''' Grows the stored bounding box to include a point; starting from the initial sentinels, the
    ''' first point becomes both the min and the max on each axis.
    ''' </summary>
    Private Sub UpdateExtents(ByVal AddPnt As Point3d)
        _MinNor = Math.Min(_MinNor, AddPnt.Y) : _MaxNor = Math.Max(_MaxNor, AddPnt.Y)
        _MinEas = Math.Min(_MinEas, AddPnt.X) : _MaxEas = Math.Max(_MaxEas, AddPnt.X)
        _MinElv = Math.Min(_MinElv, AddPnt.Z) : _MaxElv = Math.Max(_MaxElv, AddPnt.Z)
    End Sub
    ''' <summary>
    ''' Writes a headerless binary stream of X, Y, Z Double triples, one per non-null node, in
    ''' row-major order from row 0. FileMode.Create replaces an existing file, and nothing is
    ''' written until an import has set the valid flag.
    ''' </summary>
    Public Overloads Sub WritePoints(ByVal FilNam As String)
        If _ValSur Then
            Using binWriter As BinaryWriter = New BinaryWriter(File.Open(FilNam, FileMode.Create))
                For rowInd As UInteger = 0 To CUInt(_NumRow - 1)
                    Dim nYval As Double = _MinNor + (rowInd * _CelHgt)
                    For colInd As UInteger = 0 To CUInt(_NumCol - 1)
                        If Not _ElvDat(rowInd, colInd) = _NulVal Then
                            Dim nXVal As Double = _MinEas + (colInd * _CelWid)
                            SupExtBinary.WriteDouble(binWriter, nXVal, 1)
                            SupExtBinary.WriteDouble(binWriter, nYval, 1)
                            SupExtBinary.WriteDouble(binWriter, _ElvDat(rowInd, colInd), 1)
                        End If
                    Next
                Next
                binWriter.Close()
            End Using
        End If
    End Sub
    ''' <summary>
    ''' Allocates a fresh array from the current counts and fills every cell, so the counts must be
    ''' set first; the ADF reader uses this to pre-fill the grid with the null value.
    ''' </summary>
    Public Sub ResetElevData(ByVal SetVal As Double)
        _ElvDat = New Double(_NumRow - 1, _NumCol - 1) {}
        For rowIdx As Integer = 0 To _NumRow - 1
            For colIdx As Integer = 0 To _NumCol - 1
                _ElvDat(rowIdx, colIdx) = SetVal
            Next
        Next
    End Sub
    ''' <summary>
    ''' Stores both bounds as given, without checking or reordering them; Extents, MinPoint and
    ''' MaxPoint report them.
    ''' </summary>
    Public Sub SetElevRange(ByVal MinElv As Double, MaxElv As Double)
        _MinElv = MinElv
        _MaxElv = MaxElv
    End Sub
#End Region

End Class
