' Converts survey angles between quadrant bearings, degree-minute-second text and decimal degrees,
' and adds small helpers for byte order, integer narrowing and reading point text. The bearing
' readers strip the direction part, pass the rest to Dms2DD and map the quadrant onto an azimuth.
' Both DMS formatters call Dd2DmsData, which returns the padded parts in a DmsData. The module
' keeps no state, so calls may come in any order.
Imports System.Math
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.IO.MemoryStream
Imports System.Drawing.Bitmap
Imports System.Drawing.Imaging
Imports System.Drawing
Imports System.Security.Cryptography
Imports System.IO.Compression
Imports System.Reflection
Imports System
Imports Microsoft.VisualBasic
Imports Autodesk.AutoCAD.Geometry

Public Module SupGenConvert


#Region "Function Brg 2 Az"
''' <summary>
''' Turns a bearing such as "N 45 30 00 E" into an azimuth. The first and last characters give "NE",
''' the inner text becomes "453000", and Dms2DD reads it as 45.5. NE returns 45.5, while SE would
''' return 134.5; any other letter pair returns 0.
''' </summary>
Public Function Brg2Az(ByVal BrgStr As String) As Double

    BrgStr = BrgStr.Trim.ToUpper

    Dim HdrDir As String = BrgStr.Substring(0, 1) & BrgStr.Substring(BrgStr.Length - 1, 1)

    BrgStr = BrgStr.Replace(" ", "")

    BrgStr = BrgStr.Substring(1, BrgStr.Length - 2)

    Dim DecAng As Double = Dms2DD(BrgStr)

    Select Case HdrDir

        Case "NE"

            Return Abs(DecAng)

        Case "SE"

            Return 180.0R - Abs(DecAng)

        Case "SW"

            Return 180.0R + Abs(DecAng)

        Case "NW"

            Return 360.0R - Abs(DecAng)

        Case Else

            Return 0.0R

    End Select

End Function
#End Region

#Region "Functions Quadrant Bearing 2 Az"
''' <summary>
''' Works like Brg2Az, but a leading digit 1 to 4 names the quadrant. For "2 45.3000" the rest is
''' "45.3000", which Dms2DD reads as 45.5, and quadrant 2 returns 180 - 45.5 = 134.5.
''' </summary>
Public Function BrgQua2Az(ByVal BrgStr As String) As Double

    Dim HdrDir As String = BrgStr.Substring(0, 1)

    BrgStr = BrgStr.Replace(" ", "")

    BrgStr = BrgStr.Substring(1, BrgStr.Length - 1)

    Dim DecAng As Double = Dms2DD(BrgStr)

    Select Case HdrDir

        Case "1"

            Return Abs(DecAng)

        Case "2"

            Return 180.0R - Abs(DecAng)

        Case "3"

            Return 180.0R + Abs(DecAng)

        Case "4"

            Return 360.0R - Abs(DecAng)

        Case Else

            Return 0.0R

    End Select

End Function
#End Region

#Region "Subroutine Byte Array 2 Double"
''' <summary>
''' Reads consecutive 8-byte doubles in BitConverter's machine byte order; trailing bytes short of 8
''' are ignored, so 20 bytes yield 2 values.
''' </summary>
Public Function ByteArrayToDoubles(ByVal SrcDat As Byte()) As List(Of Double)

    Dim DatPos As Integer = 0

    Dim DatVar As Double = Nothing

    ByteArrayToDoubles = New List(Of Double)

    For LopInt = 0 To SrcDat.Length \ 8 - 1

        DatVar = BitConverter.ToDouble(SrcDat, DatPos + 0)

        ByteArrayToDoubles.Add(DatVar)

        DatPos += 8

    Next

End Function
#End Region

#Region "Function 16 Bit Integer"
''' <summary>
''' Goes through Integer first, so CInt rounding applies, and a value outside the Short range fails
''' at the narrowing step.
''' </summary>
Public Function CInt16(ByVal PrcVal As Object) As Short

    Dim PrcInt As Integer = CInt(PrcVal)

    Return CType(PrcInt, Short)

End Function
#End Region

#Region "Function 32 Bit Integer"
Public Function CInt32(ByVal PrcVal As Object) As Integer

    Return CInt(PrcVal)

End Function
#End Region

#Region "Function 64 Bit Integer"
Public Function CInt64(ByVal PrcVal As Object) As Long

    Return CLng(PrcVal)

End Function
#End Region

#Region "Function Dec 2 DMS"
''' <summary>
''' Joins degrees, a dot, then minutes and seconds run together, so 45.5 becomes "45.3000". The sign
''' of DecVal is dropped.
''' </summary>
Public Function Dec2Dms(ByVal DecVal As Double, Optional ByVal NumDec As Integer = 0) As String

    Dim CnvDat As DmsData = Dd2DmsData(DecVal, NumDec)

    Dim DegVal = CnvDat.Degrees

    Dim MinVal = CnvDat.Minutes

    Dim SecVal = CnvDat.Seconds

    Return DegVal & "." & MinVal & SecVal

End Function
#End Region

#Region "Function Decimal 2 DMS"
Public Function Dd2Dms(ByVal DecVal As Double, Optional ByVal NumDec As Integer = 0) As String

    Dim CnvDat As DmsData = Dd2DmsData(DecVal, NumDec)

    Dim DegVal = CnvDat.Degrees

    Dim MinVal = CnvDat.Minutes

    Dim SecVal = CnvDat.Seconds

    If DecVal >= 0 Then

        Return DegVal & ChrW(176) & MinVal & "'" & SecVal & Chr(34)

    Else

        Return "-" & DegVal & ChrW(176) & MinVal & "'" & SecVal & Chr(34)

    End If

End Function
#End Region

#Region "Function Decimal 2 DMS Data"
''' <summary>
''' Splits the absolute value into whole degrees, minutes and seconds, returned as padded text. With
''' NumDec 0, seconds round half up and carry upward: 12.99999 gives 12, 59 and 59.964, which rounds
''' to 60 and becomes 13, 00, 00.
''' </summary>
Public Function Dd2DmsData(ByVal DecVal As Double, Optional ByVal NumDec As Integer = 0) As DmsData
    DecVal = Abs(DecVal)

    Dim Degvar As String

    Dim MinVar As String

    Dim SecVar As String

    Dim SecInt As Integer

    Dim SecVal As Double

    Dim MinInt As Integer

    Dim MinVal As Double

    Dim DegInt As Integer

    DegInt = Fix(DecVal)

    MinVal = (DecVal - DegInt) * 60.0#

    MinInt = Fix(MinVal)

    SecVal = (MinVal - MinInt) * 60.0#

    SecInt = Fix(SecVal)

    If NumDec = 0 AndAlso SecVal - SecInt >= 0.5 Then SecInt = SecInt + 1

    If NumDec = 0 Then

        If SecInt = 60 Then

            SecInt = 0

            MinInt = MinInt + 1

            If MinInt = 60 Then

                MinInt = 0

                DegInt = DegInt + 1

            End If

        End If

    Else

        If Math.Round(SecVal, NumDec) >= 60 And MinInt < 60 Then

            MinInt = MinInt + 1

            SecInt = 0

            SecVal = 0

        End If

        If MinInt = 60 And DegInt < 360 Then

            DegInt = DegInt + 1

            MinInt = 0

            MinVal = 0

        End If

    End If

    ' Degrees below 100 pad to two digits and minutes always do. Seconds with decimals keep NumDec
    ' places behind a two-digit whole part, e.g. "05.25" for NumDec 2.
    Degvar = IIf(DegInt < 100, Right("0" & DegInt, 2), Format(DegInt, "0"))

    MinVar = Right("0" & MinInt, 2)

    If NumDec = 0 Then

        SecVar = Right("0" & Format(SecInt, "0"), 2)

    Else

        Dim FmtStr As String = "0." & StrDup(NumDec, "0")

        SecVar = Right("0" & Format(SecVal, FmtStr), 2 + NumDec + 1)

    End If

    Dd2DmsData.Degrees = Degvar

    Dd2DmsData.Minutes = MinVar

    Dd2DmsData.Seconds = SecVar

End Function
#End Region

#Region "Function Degree Minute 2 Decimal Degree"
''' <summary>
''' Reads "DD.MMmm" text: "45.305" splits into "45" and "30.5", giving 45 + 30.5/60 = 45.508333. The
''' part after the dot needs at least two digits, and a leading minus subtracts the minutes.
''' </summary>
Public Function Dm2DD(ByVal DegMin As String) As Double

    Dm2DD = 0

    Dim DegMinLst As List(Of String) = New List(Of String)(DegMin.Split("."))

    Dim MinStr As String

    Dim DegStr As String

    DegStr = DegMinLst.Item(0)

    MinStr = DegMinLst.Item(1).Substring(0, 2) & "." & DegMinLst.Item(1).Substring(2)

    If DegStr.StartsWith("-") Then

        Dm2DD = ToDouble(DegStr) - (ToDouble(MinStr) / 60)

    Else

        Dm2DD = ToDouble(DegStr) + (ToDouble(MinStr) / 60)

    End If

End Function
#End Region

#Region "Function Deg Min Sec 2 Decimal Degree"
''' <summary>
''' Accepts degree-symbol text, dotted text or plain digits, and unread parts default to "00".
''' Spaces and the letters N, E, S and W are removed first. An uppercase W or S in the original text
''' then makes the result negative.
''' </summary>
Public Function Dms2DD(ByVal DegMinSec As String) As Double

    Dms2DD = 0

    Dim DegVal As String = "00"

    Dim MinVal As String = "00"

    Dim SecVal As String = "00"

    Dim TmpStr As String = DegMinSec.ToUpper

    Dim ClnLst As New List(Of String)({" ", "N", "E", "S", "W"})

    For Each LopStr As String In ClnLst

        TmpStr = TmpStr.Replace(LopStr, "")

    Next

    '001°00'00"
    '001.00.00

    If TmpStr.Contains(ChrW(176)) Then

        Dim DegPos As Integer = TmpStr.IndexOf(ChrW(176))

        DegVal = TmpStr.Substring(0, DegPos)

        Dim MinPos As Integer = TmpStr.IndexOf("'")

        If MinPos > 0 Then

            MinVal = TmpStr.Substring(DegPos + 1, MinPos - DegPos - 1)

            Dim SecPos As Integer = TmpStr.IndexOf(Chr(34))

            If SecPos > 0 Then

                SecVal = TmpStr.Substring(MinPos + 1, SecPos - MinPos - 1)

            End If

        End If

    ElseIf TmpStr.Contains(".") Then

        Dim DegPos As Integer = TmpStr.IndexOf(".")

        ' A dot within the first three characters, or four after a minus, ends the degrees, so
        ' "45.3015" reads as 45, 30 and 15. Otherwise the text is taken as compact DDMMSS, so
        ' "453015.5" reads as 45, 30 and 15.5.
        If DegPos <= 3 OrElse (TmpStr.StartsWith("-") AndAlso DegPos = 4) Then

            DegVal = TmpStr.Substring(0, DegPos)

            If TmpStr.Length > DegPos + 2 Then MinVal = TmpStr.Substring(DegPos + 1, 2)

            If TmpStr.Length > DegPos + 4 Then SecVal = TmpStr.Substring(DegPos + 3)

        Else

            DegVal = TmpStr.Substring(0, 2)

            MinVal = TmpStr.Substring(2, 2)

            SecVal = TmpStr.Substring(4)

        End If

    Else

        ' Without separators, only two- or three-digit degrees or six-digit DDMMSS text are read;
        ' any other length keeps the defaults and returns 0.
        Select Case TmpStr.Length

            Case 2, 3

                DegVal = TmpStr

                MinVal = "00"

                SecVal = "00"

            Case 6

                DegVal = TmpStr.Substring(0, 2)

                MinVal = TmpStr.Substring(2, 2)

                SecVal = TmpStr.Substring(4)

        End Select

    End If

    ' Seconds longer than two digits get a dot after the first two, so "1525" means 15.25 seconds.
    If SecVal.Length > 2 Then

        If Not SecVal.Contains(".") Then SecVal = SecVal.Substring(0, 2) & "." & SecVal.Substring(2)

    End If

    If DegVal.StartsWith("-") Then

        Dms2DD = ToDouble(DegVal) - (ToDouble(MinVal) / 60.0#) - (ToDouble(SecVal) / (60.0# * 60.0#))

    Else

        Dms2DD = ToDouble(DegVal) + (ToDouble(MinVal) / 60.0#) + (ToDouble(SecVal) / (60.0# * 60.0#))

    End If

    If DegMinSec.Contains("W") Or DegMinSec.Contains("S") Then

        If Dms2DD > 0 Then Dms2DD = 0.0R - Dms2DD

    End If


End Function
#End Region

#Region "Functions Endian Functions"
Public Function EndianDouble(ByVal CnvDbl As Double) As Double

    ' Dump the double numbers into bytes, then copy them
    ' to a new array in descending order, then back onto a double.

    Dim Bytes As Byte() = BitConverter.GetBytes(CnvDbl)

    ' Reversing the bytes swaps little- and big-endian order, so two calls restore the input.
    Array.Reverse(Bytes)

    Return BitConverter.ToDouble(Bytes, 0)

End Function

Public Function EndianInt32(ByVal CnvVal As Integer) As Integer

    Dim Bytes As Byte() = BitConverter.GetBytes(CnvVal)

    Array.Reverse(Bytes)

    Return BitConverter.ToInt32(Bytes, 0)

End Function

Public Function EndianInteger(ByVal PrcInt As Integer) As Integer

    Dim Bytes As Byte() = BitConverter.GetBytes(PrcInt)

    Array.Reverse(Bytes)

    Return BitConverter.ToInt32(Bytes, 0)

End Function

Public Function EndianSingle(ByVal PrcSng As Single) As Single

    Dim Bytes As Byte() = BitConverter.GetBytes(PrcSng)

    Array.Reverse(Bytes)

    Return BitConverter.ToSingle(Bytes, 0)

End Function
#End Region

#Region "Function Radian 2 Degree"
Public Function Rad2Deg(ByVal InVal As Double) As Double

    If InVal = 0.0R Then Return 0.0R

    Return (InVal / PI) * 180.0R

End Function
#End Region

#Region "Function String 2 Point 3D"
''' <summary>
''' Removes brackets, splits on a comma if present or else a space, and reads two or three numbers;
''' a missing third leaves Z at 0. With "NE" or "NEZ" the first value goes to Y, so "100,200" gives
''' (200, 100, 0). An unknown PntOrd or text without a delimiter returns the default point.
''' </summary>
Public Function Str2P3D(ByVal PntStr As String, Optional ByVal PntOrd As String = "XYZ") As Point3d

    Str2P3D = New Point3d

    PntStr = PntStr.Trim

    PntStr = PntStr.Replace("(", "")

    PntStr = PntStr.Replace(")", "")

    PntStr = StripDouble(PntStr)

    Dim PntDel As String = ""

    If PntStr.Contains(",") Then

        PntDel = ","

    ElseIf PntStr.Contains(" ") Then

        PntDel = " "

    End If

    If PntDel.IsValid Then

        Dim SepLst As New List(Of String)(PntStr.Split(PntDel))

        Dim OneVal As Double = ToDouble(SepLst(0))

        Dim TwoVal As Double = ToDouble(SepLst(1))

        Dim ElvVal As Double = 0.0R

        If SepLst.Count = 3 Then

            ElvVal = ToDouble(SepLst(2))

        End If

        If PntOrd = "XYZ" Then

            Str2P3D = New Point3d(OneVal, TwoVal, ElvVal)

        ElseIf PntOrd = "NE" Then

            Str2P3D = New Point3d(TwoVal, OneVal, ElvVal)

        ElseIf PntOrd = "NEZ" Then

            Str2P3D = New Point3d(TwoVal, OneVal, ElvVal)

        End If

    End If

End Function
#End Region

#Region "Structure Dms Data"
''' <summary>
''' Holds one angle's degrees, minutes and seconds as padded text, filled by Dd2DmsData.
''' </summary>
Public Structure DmsData
    Public Degrees As String

    Public Minutes As String

    Public Seconds As String
End Structure
#End Region

End Module
