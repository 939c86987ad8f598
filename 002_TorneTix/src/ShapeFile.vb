Imports System.IO
Imports TorneTix.SupExtBinary
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

Public Class ShapeFile
    Implements IDisposable
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Number of records indexed by Open or appended by WritePoint and WritePoints.
    ''' </summary>
    Public ReadOnly Property Count As UInteger
        Get
            Return _PosLst.Count
        End Get
    End Property
    ''' <summary>
    ''' Must be called before the first WriteData, which writes the column header once from _FldLst.
    ''' Names are padded to 11 bytes, so they must be at most 11 characters, and only the first
    ''' character of FldTyp reaches the header.
    ''' </summary>
    Public Sub AddField(FldNam As String, FldTyp As String, FldLen As Integer, Optional FldDec As Integer = 0)
        Dim DatFld As New SupExtDataTable.DataField
        DatFld.FldNam = FldNam
        DatFld.FldTyp = FldTyp.Substring(0)
        DatFld.FldLen = FldLen
        DatFld.FldDec = FldDec
        _FldLst.Add(DatFld)
    End Sub
    ''' <summary>
    ''' Existing .shp and .dbf files are deleted first because FileMode.CreateNew fails on an
    ''' existing file. Only Point and Polygon set the shape code (1 or 5, or 11 or 15 with
    ''' elevation); any other type leaves the previous code.
    ''' </summary>
    Public Sub Create(ShpFil As String, ShpTyp As ShapeSupport.ShapeType, Optional UseElv As Boolean = False)
        File.Delete(ShpFil)
        _ShpStr = New FileStream(ShpFil, FileMode.CreateNew, FileAccess.ReadWrite)
        _ShpWrt = New BinaryWriter(_ShpStr)
        ' Reserves the 100-byte header with zeros; Dispose seeks back and fills it in once the
        ' final length and extents are known.
        WriteByte(_ShpWrt, 0, 100)
        Select Case ShpTyp
            Case ShapeSupport.ShapeType.Point
                _ShpTyp = IIf(UseElv, 11, 1)
            Case ShapeSupport.ShapeType.Polygon
                _ShpTyp = IIf(UseElv, 15, 5)
        End Select
        Dim DbfFil As String = Path.ChangeExtension(_ShpStr.Name, ".dbf")
        File.Delete(DbfFil)
        _DbfStr = New FileStream(DbfFil, FileMode.CreateNew, FileAccess.ReadWrite)
        _DbfWrt = New BinaryWriter(_DbfStr)
        ' Writes the version byte, three fixed header bytes and a zero record count at offset 4,
        ' which Dispose overwrites. The stream is left at offset 8, where the first WriteData
        ' continues the header.
        WriteByte(_DbfWrt, 3, 1)
        WriteString(_DbfWrt, Chr("&H75"), 0, False)
        WriteString(_DbfWrt, Chr("&H08"), 0, False)
        WriteString(_DbfWrt, Chr("&H1D"), 0, False)
        WriteInt32(_DbfWrt, 0, 1)
    End Sub
    ''' <summary>
    ''' The .shp header must be written while _ShpWrt is still open. WriteIndex runs after that,
    ''' from the final _PosLst, _ConLst and _ExtBox, and the lists are cleared only at the end.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(Disposing As Boolean)
        If Not _Disposed Then
            If Disposing Then
                If _ShpRed IsNot Nothing Then
                    _ShpRed.Close()
                    _ShpRed = Nothing
                End If
                If _ShpWrt IsNot Nothing Then
                    _ShpStr.Seek(0, SeekOrigin.Begin)
                    ' File code 9994, five unused integers, then at offset 24 the file length in
                    ' 16-bit words. The -1 fields are the ones the shapefile format stores
                    ' big-endian. Example: a 228-byte file stores 114.
                    WriteInt32(_ShpWrt, 9994, -1)
                    WriteInt32(_ShpWrt, 0, 5)
                    WriteInt32(_ShpWrt, _ShpStr.Length \ 2, -1)
                    WriteInt32(_ShpWrt, 1000, 1)
                    WriteInt32(_ShpWrt, _ShpTyp, 1)
                    WriteDouble(_ShpWrt, _ExtBox.MinPoint.X, 1) ' Min/Max X values
                    WriteDouble(_ShpWrt, _ExtBox.MinPoint.Y, 1) ' Min/Max Y values
                    WriteDouble(_ShpWrt, _ExtBox.MaxPoint.X, 1)
                    WriteDouble(_ShpWrt, _ExtBox.MaxPoint.Y, 1)
                    WriteDouble(_ShpWrt, _ExtBox.MinPoint.Z, 1) ' Min/Max Z values
                    WriteDouble(_ShpWrt, _ExtBox.MaxPoint.Z, 1)
                    WriteDouble(_ShpWrt, 0.0, 1) ' Min/Max M value  (no Measure)
                    WriteDouble(_ShpWrt, 0.0, 1) '   ... just leave at 0.0 for now
                    _ShpWrt.Close()
                    _ShpWrt = Nothing
                    WriteIndex()
                End If
                If _ShpStr IsNot Nothing Then
                    _ShpStr.Close()
                    _ShpStr = Nothing
                End If
                If _DbfRed IsNot Nothing Then
                    _DbfRed.Close()
                    _DbfRed = Nothing
                End If
                If _DbfWrt IsNot Nothing Then
                    ' Writes the 0x1A end marker, then sets the record count at offset 4 from
                    ' _CurInd, which counts shapes and not rows. One WriteData per written shape
                    ' keeps the .dbf and .shp in step.
                    WriteByte(_DbfWrt, 26, 1)
                    _DbfStr.Seek(4, SeekOrigin.Begin)
                    WriteInt32(_DbfWrt, _CurInd, 1)
                    _DbfWrt.Close()
                    _DbfWrt = Nothing
                End If
                If _DbfStr IsNot Nothing Then
                    _DbfStr.Close()
                    _DbfStr = Nothing
                End If
                _PosLst.Clear()
                _ConLst.Clear()
            End If
        End If
        _Disposed = True
    End Sub
    Public Property EchoCmds As Boolean
        Get
            Return _EchoCmds
        End Get
        Set(value As Boolean)
            _EchoCmds = value
        End Set
    End Property
    Public ReadOnly Property ErrorList As List(Of String)
        Get
            Return _ErrLst
        End Get
    End Property
    ''' <summary>
    ''' Setting this replaces the accumulated box that Dispose and WriteIndex write into both
    ''' headers.
    ''' </summary>
    Public Property Extents As Extents3d
        Get
            Return _ExtBox
        End Get
        Set(value As Extents3d)
            _ExtBox = value
        End Set
    End Property
    Public ReadOnly Property FieldList As List(Of SupExtDataTable.DataField)
        Get
            Return _FldLst
        End Get
    End Property
    ''' <summary>
    ''' Does nothing if the file is missing, and builds no index if the first big-endian integer is
    ''' not 9994; in both cases Count stays 0.
    ''' </summary>
    Public Sub Open(ShpFil As String)
        If File.Exists(ShpFil) Then
            _ShpStr = New FileStream(ShpFil, FileMode.Open, FileAccess.Read, FileShare.Read)
            _ShpRed = New BinaryReader(_ShpStr)
            Dim FilCod As Integer = ReadInt32(_ShpRed, True)
            If FilCod = 9994 Then
                _ShpRed.BaseStream.Seek(24, SeekOrigin.Begin)
                ' The header stores the length in 16-bit words; doubling it gives the byte offset
                ' where the record loop stops.
                Dim LenFil As Integer = ReadInt32(_ShpRed, True) * 2
                _ShpRed.BaseStream.Seek(32, SeekOrigin.Begin)
                _ShpTyp = _ShpRed.ReadInt32
                Dim MinX As Double = _ShpRed.ReadDouble
                Dim MinY As Double = _ShpRed.ReadDouble
                Dim MaxX As Double = _ShpRed.ReadDouble
                Dim MaxY As Double = _ShpRed.ReadDouble
                Dim Min0 As Double = _ShpRed.ReadDouble
                Dim Max0 As Double = _ShpRed.ReadDouble
                ' When both the X and Y bound pairs are small (e.g. MinX -10 and MaxX 20 sum to
                ' 30), the tolerance passed to SupExtPoint3d.Closed drops from 1e-8 to 1e-15.
                If Math.Abs(MinX) + Math.Abs(MaxX) < 360 Then
                    If Math.Abs(MinY) + Math.Abs(MaxY) < 360 Then
                        _ErrDis = 0.000000000000001
                    End If
                End If
                ' These codes carry no Z, so the header Z range is forced to 0.0 for the extents.
                If FlatTypes.Contains(_ShpTyp) Then
                    Min0 = 0.0 : Max0 = 0.0
                End If
                Dim MinPnt As New Point3d(MinX, MinY, Min0)
                Dim MaxPnt As New Point3d(MaxX, MaxY, Max0)
                _ExtBox = New Extents3d
                _ExtBox.AddPoint(MinPnt)
                _ExtBox.AddPoint(MaxPnt)
                ' Skipping the M range leaves the stream at byte 100, where the first record
                ' header begins.
                _ShpRed.ReadDouble() ' Min Max M
                _ShpRed.ReadDouble()
                Dim DatTime As DateTime = Now
                If EchoCmds Then
                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Building Index ... ", False)
                    SupGenSystem.DoEvents()
                End If
                Dim RecInd As Integer = 1
                ' Every record is indexed in file order, whatever number it stores.
                Do Until _ShpStr.Position >= LenFil
                    Dim RndNum As Integer = ReadInt32(_ShpRed, True)
                    ' The content length is stored in words and converted to bytes here.
                    Dim ConLen As Integer = ReadInt32(_ShpRed, True) * 2
                    ' In read mode each position points 4 bytes into the content, past the
                    ' shape-type integer, and each length is in bytes. For example, a header at
                    ' byte 100 stores 112. The write methods instead store record-header offsets
                    ' and lengths in words, as WriteIndex needs.
                    _PosLst.Add(_ShpStr.Position + 4)
                    _ConLst.Add(ConLen)
                    _ShpStr.Seek(ConLen, SeekOrigin.Current)
                    RecInd += 1
                Loop
                If EchoCmds Then
                    SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Building Index ... " & Now.Subtract(DatTime).TotalSeconds.ToString("0.0000 Seconds"), True)
                    SupGenSystem.DoEvents()
                End If
                Dim DbfFil As String = Path.ChangeExtension(ShpFil, ".dbf")
                If File.Exists(DbfFil) Then
                    ' FileShare.ReadWrite lets other handles open the .dbf for writing while this
                    ' reader holds it.
                    _DbfStr = New FileStream(DbfFil, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                    _DbfRed = New BinaryReader(_DbfStr)
                    _DbfStr.Seek(4, SeekOrigin.Begin)
                    ' Reads the record count (unused), header length and record length at offsets
                    ' 4, 8 and 10. The 20-byte skip then lands on the first field descriptor at
                    ' offset 32.
                    Dim RecCnt As Integer = _DbfRed.ReadUInt32
                    Dim DatOrg As Short = _DbfRed.ReadUInt16
                    _RecLen = _DbfRed.ReadUInt16
                    _DbfStr.Seek(20, SeekOrigin.Current)
                    ' The header length is 32 bytes plus 32 per field plus one terminator byte.
                    ' Example: 97 gives 97 \ 32 - 1 = 2 fields.
                    Dim FldCnt As Integer = DatOrg \ 32 - 1
                    For I As Integer = 1 To FldCnt
                        Dim DatFld As New SupExtDataTable.DataField
                        DatFld.FldNam = ReadString(_DbfRed, 11, True)
                        DatFld.FldTyp = ReadString(_DbfRed, 1, True)
                        ' Each descriptor is 32 bytes: 11 for the name, 1 for the type, 4 skipped,
                        ' then length, decimals and 14 skipped.
                        _DbfStr.Seek(4, SeekOrigin.Current)
                        DatFld.FldLen = _DbfRed.ReadByte
                        DatFld.FldDec = _DbfRed.ReadByte
                        _DbfStr.Seek(14, SeekOrigin.Current)
                        _FldLst.Add(DatFld)
                    Next
                    _DbfStr.Seek(1, SeekOrigin.Current)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns the values of a zero-based record keyed by field name, or an empty dictionary if no
    ''' .dbf was opened.
    ''' </summary>
    Public Function ReadData(RecInd As Integer) As Dictionary(Of String, String)
        Dim ColVal As New Dictionary(Of String, String)
        If _DbfRed IsNot Nothing Then
            ' Rebuilds the header length from the field count, relying on the 32-bytes-per-field
            ' layout. Example: with 2 fields and 16-byte records, record 3 starts at 32 + 64 + 48
            ' + 1 = 145.
            Dim RecPos As Long = 32 + (_FldLst.Count * 32) + (RecInd * _RecLen) + 1
            _DbfStr.Seek(RecPos, SeekOrigin.Begin)
            Dim RecCon As Byte() = _DbfRed.ReadBytes(_RecLen)
            Dim FldDat As String = ""
            ' Starts at 1 because byte 0 of each record is the deletion flag.
            Dim FldBeg As Integer = 1
            For Each DatFld As SupExtDataTable.DataField In _FldLst
                FldDat = System.Text.Encoding.UTF8.GetString(RecCon, FldBeg, DatFld.FldLen).Trim
                If DatFld.FldTyp = "F" Then
                    ' Float values stored in exponent form are re-parsed and reformatted through
                    ' Double.ToString.
                    If FldDat.ToUpper.Contains("E+") Then
                        FldDat = SupExtStrings.ToDouble(FldDat).ToString
                    End If
                End If
                ' When two fields share a name, only the first value is kept.
                If Not ColVal.ContainsKey(DatFld.FldNam) Then ColVal.Add(DatFld.FldNam, FldDat)
                FldBeg += DatFld.FldLen
            Next
        End If
        Return ColVal
    End Function
    ''' <summary>
    ''' Positions built by Open already skip the shape type, so X is read directly. Codes other than
    ''' 1, 21 and 11 return the default Point3d.
    ''' </summary>
    Public Function ReadPoint(PntInd As Integer) As Point3d
        _ShpRed.BaseStream.Seek(_PosLst(PntInd), SeekOrigin.Begin)
        Dim PntLoc As Point3d
        If _ShpTyp = 1 Or _ShpTyp = 21 Then
            Dim LocX As Double = _ShpRed.ReadDouble
            Dim LocY As Double = _ShpRed.ReadDouble
            PntLoc = New Point3d(LocX, LocY, 0.0)
        ElseIf _ShpTyp = 11 Then
            Dim LocX As Double = _ShpRed.ReadDouble
            Dim LocY As Double = _ShpRed.ReadDouble
            Dim LocZ As Double = _ShpRed.ReadDouble
            PntLoc = New Point3d(LocX, LocY, LocZ)
        End If
        Return PntLoc
    End Function
    ''' <summary>
    ''' Returns one vertex list per part. Bad counts are appended to ErrorList and give fewer or no
    ''' parts instead of an exception.
    ''' </summary>
    Public Function ReadPoints(RecInd As Integer) As List(Of List(Of Point3d))
        Dim DatLst As New List(Of List(Of Point3d))
        _ShpRed.BaseStream.Seek(_PosLst(RecInd), SeekOrigin.Begin)
        ' Skips the record's 32-byte bounding box to reach the part and vertex counts.
        _ShpRed.BaseStream.Seek(32, SeekOrigin.Current)
        Dim CntPrt As Integer = _ShpRed.ReadInt32
        Dim CntVrt As Integer = _ShpRed.ReadInt32
        ' Each XY pair takes 16 bytes, so a count above the content length \ 16 cannot fit; a
        ' 128-byte record allows at most 8 vertices.
        If CntVrt < 0 OrElse CntVrt > _ConLst(RecInd) \ 16 Then
            _ErrLst.Add("Record: (" & RecInd & ") Number of Points (" & CntVrt & ")")
        ElseIf CntPrt < 129 Then
            Dim IndPrt As New List(Of Integer)
            Dim PntY As New List(Of Double)
            Dim PntX As New List(Of Double)
            Dim PntZ As New List(Of Double)
            For I As Integer = 0 To CntPrt - 1
                IndPrt.Add(_ShpRed.ReadInt32)
            Next
            For I As Integer = 0 To CntVrt - 1
                PntX.Add(_ShpRed.ReadDouble)
                PntY.Add(_ShpRed.ReadDouble)
            Next
            ' Codes 10, 13 and 15 skip the 16-byte Z range before the Z values; every other code
            ' gets Z of 0.0.
            If _ShpTyp = 10 Or _ShpTyp = 13 Or _ShpTyp = 15 Then
                _ShpRed.BaseStream.Seek(16, SeekOrigin.Current)
                For I As Integer = 0 To CntVrt - 1
                    PntZ.Add(_ShpRed.ReadDouble)
                Next
            Else
                For I As Integer = 0 To CntVrt - 1
                    PntZ.Add(0.0)
                Next
            End If
            ' A part runs from its start index to the next part's start, or to the vertex count
            ' for the last part. For example, starts {0, 5} with 9 vertices give parts of 5 and 4.
            ' Out-of-range or reversed indices give a count of 0, and parts with fewer than two
            ' vertices are dropped.
            For PrtInd As Integer = 0 To CntPrt - 1
                Dim PrtCnt As Integer = 0
                Dim PrtSrt As Integer = IndPrt(PrtInd)
                Dim PrtEnd As Integer = CntVrt
                If PrtInd < CntPrt - 1 Then
                    PrtEnd = IndPrt(PrtInd + 1)
                End If
                If PrtSrt >= 0 AndAlso PrtEnd <= CntVrt AndAlso PrtSrt <= PrtEnd Then
                    PrtCnt = PrtEnd - PrtSrt
                End If
                If PrtCnt > 1 Then
                    Dim VrtLst As New List(Of Point3d)
                    For VrtInd As Integer = 0 To PrtCnt - 1
                        Dim LocX As Double = PntX(PrtSrt + VrtInd)
                        Dim LocY As Double = PntY(PrtSrt + VrtInd)
                        Dim LocZ As Double = PntZ(PrtSrt + VrtInd)
                        VrtLst.Add(New Point3d(LocX, LocY, LocZ))
                    Next
                    ' The closed flag is True only for polygon codes, and the tolerance is the one
                    ' chosen in Open; other codes are added unchanged.
                    Select Case _ShpTyp
                        Case 3, 13, 23 ' Polyline
                            VrtLst = SupExtPoint3d.Closed(VrtLst, False, _ErrDis)
                        Case 5, 15, 25 ' Polygon
                            VrtLst = SupExtPoint3d.Closed(VrtLst, True, _ErrDis)
                    End Select
                    DatLst.Add(VrtLst)
                End If
            Next
        Else
            _ErrLst.Add("Record: (" & RecInd & ") Number of Parts (" & CntPrt & ")")
        End If
        Return DatLst
    End Function
    ''' <summary>
    ''' The codes 1/11/21, 3/13/23 and 5/15/25 each map to one family; any other code, including
    ''' those listed without a return, gives Null. The setter stores the enum's integer value
    ''' directly as the code.
    ''' </summary>
    Public Overloads Property Type As ShapeSupport.ShapeType
        Get
            Select Case _ShpTyp
                Case 1, 11, 21 : Return ShapeSupport.ShapeType.Point
                Case 3, 13, 23 : Return ShapeSupport.ShapeType.Polyline
                Case 5, 15, 25 : Return ShapeSupport.ShapeType.Polygon
                Case 2, 4, 12, 14, 22, 24
            End Select
            Return ShapeSupport.ShapeType.Null
        End Get
        Set(ShpTyp As ShapeSupport.ShapeType)
            _ShpTyp = CInt(ShpTyp)
        End Set
    End Property
    Public Overloads ReadOnly Property FileCode As Integer
        Get
            Return _ShpTyp
        End Get
    End Property
    ''' <summary>
    ''' Appends one attribute row. The first call also writes the rest of the .dbf header from the
    ''' current _FldLst, so fields added later are not included.
    ''' </summary>
    Public Sub WriteData(DatDic As Dictionary(Of String, String))
        If Not _DbfHed Then
            ' Header length is 32 + 32 per field + 1 terminator. Record length is the sum of field
            ' widths plus one deletion-flag byte; widths 10 and 5 give 16.
            WriteInt16(_DbfWrt, _FldLst.Count * 32 + 33, 1)
            For Each DatFld As SupExtDataTable.DataField In _FldLst
                _RecLen += DatFld.FldLen
            Next
            _RecLen += 1
            WriteInt16(_DbfWrt, _RecLen, 1)
            WriteByte(_DbfWrt, 0, 20)
            For Each DatFld As SupExtDataTable.DataField In _FldLst
                WriteString(_DbfWrt, DatFld.FldNam & StrDup(11 - DatFld.FldNam.Length, Chr(0)), 0, False)
                WriteString(_DbfWrt, DatFld.FldTyp.Substring(0, 1), 0, False)
                WriteByte(_DbfWrt, 0, 4)
                WriteByte(_DbfWrt, DatFld.FldLen, 1)
                WriteByte(_DbfWrt, DatFld.FldDec, 1)
                WriteByte(_DbfWrt, 0, 14)
            Next
            WriteString(_DbfWrt, Chr("&H0D"), 0, False)
            _DbfHed = True
        End If
        Dim DatRec As String = ""
        ' Values are appended in the dictionary's order, with names matched case-insensitively, so
        ' columns line up only if the caller supplies every field in field order. Keys with no
        ' matching field add nothing.
        For Each KvpDat As KeyValuePair(Of String, String) In DatDic
            For Each DatFld As SupExtDataTable.DataField In _FldLst
                If KvpDat.Key.ToUpper = DatFld.FldNam.ToUpper Then
                    Dim ColVal As String = ""
                    ' C is trimmed, F is rounded to FldDec places ("3.14159" with 2 gives "3.14"),
                    ' L keeps its first character and N is parsed as an integer.
                    Select Case DatFld.FldTyp
                        Case "C" : ColVal = KvpDat.Value.Trim
                        Case "F"
                            Dim DblVal As Double = SupExtStrings.ToDouble(KvpDat.Value.Trim)
                            ColVal = DblVal.ToString("F" & DatFld.FldDec)
                        Case "L" : ColVal = Left(KvpDat.Value, 1)
                        Case "N"
                            Dim IntVal As Integer = SupExtStrings.ToInteger(KvpDat.Value.Trim)
                            ColVal = IntVal.ToString
                        Case Else : ColVal = KvpDat.Value.Trim : Dim DecLen As Integer = 0
                    End Select
                    ' Wider values are cut. Shorter ones are space-padded on the right for C and
                    ' on the left otherwise; 42 in a 5-wide N field becomes "   42".
                    If ColVal.Length > DatFld.FldLen Then
                        ColVal = ColVal.Substring(0, DatFld.FldLen)
                    ElseIf ColVal.Length < DatFld.FldLen Then
                        Dim DatPad As String = StrDup(DatFld.FldLen - ColVal.Length, " ")
                        ColVal = IIf(DatFld.FldTyp = "C", ColVal & DatPad, DatPad & ColVal)
                    End If
                    DatRec &= ColVal
                    Exit For
                End If
            Next
        Next
        ' Writes the blank deletion flag, then the row with _RecLen - 1 as its length.
        WriteString(_DbfWrt, " ", 0, False)
        WriteString(_DbfWrt, DatRec, _RecLen - 1, False)
    End Sub
    ''' <summary>
    ''' Writes the .shx from the write-mode lists, which hold record-header byte offsets and content
    ''' lengths in words.
    ''' </summary>
    Public Sub WriteIndex()
        Dim ShxFil As String = Path.ChangeExtension(_ShpStr.Name, ".shx")
        File.Delete(ShxFil)
        Dim ShxWrt As New BinaryWriter(File.Open(ShxFil, FileMode.Create))
        WriteInt32(ShxWrt, 9994, -1)
        For I As Integer = 1 To 5
            WriteInt32(ShxWrt, 0, 1)
        Next
        ' Placeholder for the file length at offset 24, patched after all entries are written.
        WriteInt32(ShxWrt, 0, 1)
        WriteInt32(ShxWrt, 1000, 1)
        WriteInt32(ShxWrt, _ShpTyp, 1)
        WriteDouble(ShxWrt, _ExtBox.MinPoint.X, 1) ' Min/Max X values
        WriteDouble(ShxWrt, _ExtBox.MinPoint.Y, 1) ' Min/Max Y values
        WriteDouble(ShxWrt, _ExtBox.MaxPoint.X, 1)
        WriteDouble(ShxWrt, _ExtBox.MaxPoint.Y, 1)
        WriteDouble(ShxWrt, _ExtBox.MinPoint.Z, 1) ' Min/Max Z values
        WriteDouble(ShxWrt, _ExtBox.MaxPoint.Z, 1)
        WriteDouble(ShxWrt, 0.0, 1) ' Min/Max M value  (no Measure)
        WriteDouble(ShxWrt, 0.0, 1)
        For I As Integer = 0 To _ConLst.Count - 1
            ' Each 8-byte entry is the offset in words and the content length, both big-endian.
            WriteInt32(ShxWrt, _PosLst(I) \ 2, -1)
            WriteInt32(ShxWrt, _ConLst(I), -1)
        Next
        ' Total length in words is 100 header bytes plus 8 per record; 3 records give 124 bytes,
        ' stored as 62.
        ShxWrt.BaseStream.Seek(24, SeekOrigin.Begin)
        ShxWrt.Write(SupGenConvert.EndianInteger(ShxWrt.BaseStream.Length \ 2))
        ShxWrt.Close()
    End Sub
    ''' <summary>
    ''' _CurInd becomes the record's 1-based number, and the record's start offset is stored for
    ''' WriteIndex.
    ''' </summary>
    Public Sub WritePoint(PntLoc As Point3d)
        _CurInd += 1
        _PosLst.Add(_ShpStr.Position)
        WriteInt32(_ShpWrt, _CurInd, -1)
        If _ShpTyp = 1 Or _ShpTyp = 21 Then
            ' 10 words is 20 bytes (type plus X and Y); 14 words is 28 bytes (type plus X, Y and
            ' Z). Other codes write only the record number.
            WriteInt32(_ShpWrt, 10, -1)
            WriteInt32(_ShpWrt, _ShpTyp, 1)
            WriteDouble(_ShpWrt, PntLoc.X, 1)
            WriteDouble(_ShpWrt, PntLoc.Y, 1)
            _ConLst.Add(10)
        ElseIf _ShpTyp = 11 Then
            WriteInt32(_ShpWrt, 14, -1)
            WriteInt32(_ShpWrt, _ShpTyp, 1)
            WriteDouble(_ShpWrt, PntLoc.X, 1)
            WriteDouble(_ShpWrt, PntLoc.Y, 1)
            WriteDouble(_ShpWrt, PntLoc.Z, 1)
            _ConLst.Add(14)
        End If
        _ExtBox.AddPoint(PntLoc)
    End Sub
    ''' <summary>
    ''' Writes all parts as one record. Part starts are the running vertex count, and the record's
    ''' box is merged into the file extents.
    ''' </summary>
    Public Sub WritePoints(DatLst As List(Of List(Of Point3d)))
        Dim CurCnt As Integer = 0
        Dim DatExt As New Extents3d
        Dim IndPrt As New List(Of Integer)
        Dim VrtLst As New List(Of Point3d)
        For Each PrtLst As List(Of Point3d) In DatLst
            IndPrt.Add(CurCnt)
            For Each PntLoc As Point3d In PrtLst
                DatExt.AddPoint(PntLoc)
                VrtLst.Add(PntLoc)
                CurCnt += 1
            Next
        Next
        _CurInd += 1
        _PosLst.Add(_ShpStr.Position)
        WriteInt32(_ShpWrt, _CurInd, -1)
        Dim ConLen As Integer = 0
        Select Case _ShpTyp
            ' Content bytes halved: 44 fixed bytes, 4 per part and 16 per XY pair; code 15 adds 32
            ' fixed bytes for the Z and M ranges and 16 per vertex. A 5-vertex ring under code 5
            ' is 128 bytes, stored as 64. Other codes store 0.
            Case 5 : ConLen = CInt((44 + IndPrt.Count * 4 + VrtLst.Count * 16) / 2)
            Case 15 : ConLen = CInt((76 + IndPrt.Count * 4 + VrtLst.Count * 32) / 2)
        End Select
        WriteInt32(_ShpWrt, ConLen, -1)
        WriteInt32(_ShpWrt, _ShpTyp, 1)
        WriteDouble(_ShpWrt, DatExt.MinPoint.X, 1)
        WriteDouble(_ShpWrt, DatExt.MinPoint.Y, 1)
        WriteDouble(_ShpWrt, DatExt.MaxPoint.X, 1)
        WriteDouble(_ShpWrt, DatExt.MaxPoint.Y, 1)
        WriteInt32(_ShpWrt, IndPrt.Count, 1)
        WriteInt32(_ShpWrt, VrtLst.Count, 1)
        For Each IndVrt As Integer In IndPrt
            WriteInt32(_ShpWrt, IndVrt, 1)
        Next
        For I As Integer = 0 To VrtLst.Count - 1
            _ShpWrt.Write(VrtLst(I).X)
            _ShpWrt.Write(VrtLst(I).Y)
        Next
        If _ShpTyp = 15 Then
            WriteDouble(_ShpWrt, DatExt.MinPoint.Z, 1)
            WriteDouble(_ShpWrt, DatExt.MaxPoint.Z, 1)
            For I As Integer = 0 To VrtLst.Count - 1
                _ShpWrt.Write(VrtLst(I).Z)
            Next
            ' The M range and every M value are written as 0.0.
            WriteDouble(_ShpWrt, 0.0, 1)
            WriteDouble(_ShpWrt, 0.0, 1)
            For I As Integer = 0 To VrtLst.Count - 1
                _ShpWrt.Write(0.0)
            Next
        End If
        _ConLst.Add(ConLen)
        _ExtBox.AddExtents(DatExt)
    End Sub
    ''' <summary>
    ''' Shape codes without Z, used by Open to zero the header Z range.
    ''' </summary>
    Private Function FlatTypes() As List(Of Integer)
        Return New List(Of Integer) From {1, 3, 5, 5}
    End Function
    Private _ShpTyp As Integer = 0
    Private _ExtBox As Extents3d = New Extents3d
    Private _DbfHed As Boolean = False
    ''' <summary>
    ''' Tolerance passed to SupExtPoint3d.Closed; Open lowers it for small extents.
    ''' </summary>
    Private _ErrDis As Double = 0.00000001
    Private _ErrLst As List(Of String) = New List(Of String)
    Private _FldLst As List(Of SupExtDataTable.DataField) = New List(Of SupExtDataTable.DataField)
    ''' <summary>
    ''' Length of one .dbf row including the deletion flag, read in Open or summed in the first
    ''' WriteData.
    ''' </summary>
    Private _RecLen As Integer = 0
    ''' <summary>
    ''' Last record number written, which Dispose also stores as the .dbf record count.
    ''' </summary>
    Private _CurInd As UInteger = 0
    Private _SysCod As UInteger = 0
    Private _ShpStr As FileStream = Nothing
    Private _ShpRed As BinaryReader = Nothing
    Private _ShpWrt As BinaryWriter = Nothing
    Private _DbfStr As FileStream = Nothing
    Private _DbfRed As BinaryReader = Nothing
    Private _DbfWrt As BinaryWriter = Nothing
    ''' <summary>
    ''' Per-record .shp offsets: content start when reading, record header when writing.
    ''' </summary>
    Private _PosLst As List(Of Integer) = New List(Of Integer)
    ''' <summary>
    ''' Per-record content lengths: bytes when reading, 16-bit words when writing.
    ''' </summary>
    Private _ConLst As List(Of Integer) = New List(Of Integer)
    Private _EchoCmds As Boolean = True
#Region " IDisposable Support "
    Private _Disposed As Boolean = False
    Private Sub IDisposable_Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
