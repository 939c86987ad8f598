' Reads and writes primitive values through BinaryReader and BinaryWriter, with control over byte
' order, repetition and fixed-width strings. Those classes always use little-endian order, so the
' read helpers take a flag that reverses the bytes to read big-endian data. The numeric write
' helpers take a repeat count that emits the same value several times. WriteInt16 and WriteInt32
' instead treat a count of -1 as a request to write the value once with its bytes reversed.
' Fixed-width text is written as raw characters padded to a width, and ReadString reads a fixed
' number of characters and cuts the result at the first NUL.
Imports System.IO
Public Module SupExtBinary

    Public Function ReadDouble(BinRed As BinaryReader, RevByt As Boolean) As Double
        If RevByt = False Then : ReadDouble = BinRed.ReadDouble
        Else
            Dim DouByt() As Byte = BinRed.ReadBytes(8)
            Array.Reverse(DouByt)
            ReadDouble = BitConverter.ToDouble(DouByt, 0)
        End If
    End Function

    Public Function ReadInt16(BinRed As BinaryReader, RevByt As Boolean) As Short
        If RevByt = False Then : ReadInt16 = BinRed.ReadInt16
        Else
            Dim ShtByt() As Byte = BinRed.ReadBytes(2)
            Array.Reverse(ShtByt)
            ReadInt16 = BitConverter.ToInt16(ShtByt, 0)
        End If
    End Function

    Public Function ReadInt32(BinRed As BinaryReader, RevByt As Boolean) As Integer
        If RevByt = False Then : ReadInt32 = BinRed.ReadInt32
        Else
            Dim IntByt() As Byte = BinRed.ReadBytes(4)
            Array.Reverse(IntByt)
            ReadInt32 = BitConverter.ToInt32(IntByt, 0)
        End If
    End Function

    Public Function ReadSingle(BinRed As BinaryReader, RevByt As Boolean) As Single
        If RevByt = False Then : ReadSingle = BinRed.ReadSingle
        Else
            Dim FltByt() As Byte = BinRed.ReadBytes(4)
            Array.Reverse(FltByt)
            ReadSingle = BitConverter.ToSingle(FltByt, 0)
        End If
    End Function

    Public Function ReadString(BinRed As BinaryReader, StrLen As Integer, Optional TrmEnd As Boolean = True) As String
        ' StrLen counts characters decoded with the reader's encoding, not bytes. With a
        ' multi-byte encoding, more than StrLen bytes may be consumed.
        ReadString = New String(BinRed.ReadChars(StrLen))
        If TrmEnd = True Then
            ' Cuts the text at the first NUL; reading "AB" followed by two NULs with StrLen 4
            ' gives "AB".
            Dim EndPos As Integer = ReadString.IndexOf(Microsoft.VisualBasic.ChrW(0))
            If EndPos > -1 Then : ReadString = ReadString.Substring(0, EndPos) : End If
        End If
    End Function

    Public Sub WriteByte(ByVal BinWrt As BinaryWriter, ByVal WrtVal As Byte, Optional ByVal RepCnt As Integer = 1)
        ' A RepCnt of 0 or less writes nothing, because the loop from 1 To 0 does not run.
        For RepIdx = 1 To RepCnt : BinWrt.Write(WrtVal) : Next
    End Sub

    Public Sub WriteDouble(ByVal BinWrt As BinaryWriter, ByVal WrtVal As Double, Optional ByVal RepCnt As Integer = 1)
        For RepIdx = 1 To RepCnt : BinWrt.Write(WrtVal) : Next
    End Sub

    Public Sub WriteInt16(ByVal BinWrt As BinaryWriter, ByVal WrtVal As Int16, Optional ByVal RepCnt As Integer = 1)
        ' A count of -1 writes once with the bytes swapped; the value 1 (bytes 01 00) is written
        ' as 00 01, giving big-endian output. Other negative counts write nothing.
        If RepCnt = -1 Then
            Dim IntByt() As Byte = BitConverter.GetBytes(WrtVal)
            Array.Reverse(IntByt)
            WrtVal = BitConverter.ToInt16(IntByt, 0)
            BinWrt.Write(WrtVal)
        Else
            For RepIdx = 1 To RepCnt : BinWrt.Write(WrtVal) : Next
        End If
    End Sub

    Public Sub WriteInt32(ByVal BinWrt As BinaryWriter, ByVal WrtVal As Int32, Optional ByVal RepCnt As Integer = 1)
        ' Same -1 rule as WriteInt16, applied to all 4 bytes.
        If RepCnt = -1 Then
            Dim IntByt() As Byte = BitConverter.GetBytes(WrtVal)
            Array.Reverse(IntByt)
            WrtVal = BitConverter.ToInt32(IntByt, 0)
            BinWrt.Write(WrtVal)
        Else
            For RepIdx = 1 To RepCnt : BinWrt.Write(WrtVal) : Next
        End If
    End Sub

    Public Sub WriteInt64(ByVal BinWrt As BinaryWriter, ByVal WrtVal As Int64, Optional ByVal RepCnt As Integer = 1)
        For RepIdx = 1 To RepCnt : BinWrt.Write(WrtVal) : Next
    End Sub

    ''' <summary>
    ''' Behaves like WriteInt16 but has no -1 byte-swap case.
    ''' </summary>
    Public Sub WriteShort(ByVal BinWrt As BinaryWriter, ByVal WrtVal As Short, Optional ByVal RepCnt As Integer = 1)
        For RepIdx = 1 To RepCnt : BinWrt.Write(WrtVal) : Next
    End Sub

    Public Sub WriteSingle(ByVal BinWrt As BinaryWriter, ByVal WrtVal As Single, Optional ByVal RepCnt As Integer = 1)
        For RepIdx = 1 To RepCnt : BinWrt.Write(WrtVal) : Next
    End Sub

    Public Sub WriteString(ByVal BinWrt As BinaryWriter, WrtStr As String, Optional TotLen As Integer = 0, Optional StrTrm As Boolean = False)
        ' A string as long as TotLen or longer is written unpadded and uncut. For "AB" with TotLen
        ' 5, the result is "AB   " when StrTrm is False and "AB  " plus a NUL when StrTrm is True,
        ' 5 characters either way.
        If TotLen > WrtStr.Length Then
            If StrTrm = False Then : WrtStr = WrtStr.PadRight(TotLen)
            Else : WrtStr = WrtStr.PadRight(TotLen - 1) & Microsoft.VisualBasic.ChrW(0) : End If
        End If
        ' Writing a char array avoids the length prefix that BinaryWriter.Write(String) adds,
        ' which keeps the field at exactly its padded width.
        BinWrt.Write(WrtStr.ToCharArray)
    End Sub

    Public Sub WriteUInt16(ByVal BinWrt As BinaryWriter, ByVal WrtVal As UInt16, Optional ByVal RepCnt As Integer = 1)
        For RepIdx = 1 To RepCnt : BinWrt.Write(WrtVal) : Next
    End Sub

    Public Sub WriteUInt32(ByVal BinWrt As BinaryWriter, ByVal WrtVal As UInt32, Optional ByVal RepCnt As Integer = 1)
        For RepIdx = 1 To RepCnt : BinWrt.Write(WrtVal) : Next
    End Sub

    Public Sub WriteUInt64(ByVal BinWrt As BinaryWriter, ByVal WrtVal As UInt64, Optional ByVal RepCnt As Integer = 1)
        For RepIdx = 1 To RepCnt : BinWrt.Write(WrtVal) : Next
    End Sub

    Public Sub WriteULong(ByVal BinWrt As BinaryWriter, ByVal WrtVal As ULong, Optional ByVal RepCnt As Integer = 1)
        For RepIdx = 1 To RepCnt : BinWrt.Write(WrtVal) : Next
    End Sub

    Public Sub WriteUShort(ByVal BinWrt As BinaryWriter, ByVal WrtVal As UShort, Optional ByVal RepCnt As Integer = 1)
        For RepIdx = 1 To RepCnt : BinWrt.Write(WrtVal) : Next
    End Sub

End Module
