' Converts between Excel cell references and row and column numbers, and reads two strings from
' Excel data on the Windows clipboard. ExcelRowCol parses A1 addresses, ColumnLetter turns a
' column number into letters, and ExcelNameExpand rewrites an R1C1 range in A1 form. The functions
' share no state. ExcelClipInfo returns an empty list unless both strings pass IsValid.
Imports System.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput

Public Module GenExcelFunc
    '--------------------General Functions for Excel Manipulation -------------------

    Public Function ExcelRowCol(ByVal CelAdr As String) As SupExtInteger.IntegerPair

        'Returns the values of a Cell Address by X,Y
        CelAdr = CelAdr.ToUpper 'Force Uppercase

        Dim ColStr, RowStr As String
        ColStr = "" : RowStr = ""

        ' Only A–Z and 0–9 are kept, so "$B$12" parses the same as "B12".
        For Each tmpChr As String In CelAdr
            If Asc(tmpChr) >= 65 AndAlso Asc(tmpChr) <= 90 Then
                ColStr &= tmpChr
            ElseIf Asc(tmpChr) >= 48 AndAlso Asc(tmpChr) <= 57 Then
                RowStr &= tmpChr
            End If
        Next

        Dim intPair As New SupExtInteger.IntegerPair
        ' Item1 is the row and Item2 the column: "B12" gives 12 and 2, and "AB3" gives 3 and
        ' (1*26)+2 = 28. A column of three or more letters leaves Item2 unset.
        intPair.Item1 = SupExtStrings.ToInteger(RowStr)
        If ColStr.Length = 1 Then
            intPair.Item2 = Asc(ColStr) - 64
        ElseIf ColStr.Length = 2 Then
            intPair.Item2 = (Asc(ColStr.Substring(0, 1)) - 64) * 26 + Asc(ColStr.Substring(1, 1)) - 64
        End If

        Return intPair

    End Function

    Public Function ExcelNameExpand(ByVal RngStr As String) As String

        Dim RngUpr As String = RngStr.ToUpper
        Dim CelAdr As New List(Of String)(RngUpr.Split(":")) 'Get the Column
        ' Only an R1C1 pair such as "R3C28:R5C2" is rewritten; anything else comes back
        ' uppercased. The input must have two parts around a colon.
        If CelAdr(0).StartsWith("R") AndAlso CelAdr(0).Contains("R") Then
            If CelAdr(1).StartsWith("R") AndAlso CelAdr(1).Contains("R") Then

                Dim CelX1 As Integer = CInt(CelAdr(0).Substring(1, CelAdr(0).IndexOf("C") - 1))
                Dim CelY1 As Integer = CInt(CelAdr(0).Substring(CelAdr(0).IndexOf("C") + 1))
                Dim CelX2 As Integer = CInt(CelAdr(1).Substring(1, CelAdr(1).IndexOf("C") - 1))
                Dim CelY2 As Integer = CInt(CelAdr(1).Substring(CelAdr(1).IndexOf("C") + 1))

                ' Columns up to 26 map to one letter, and higher columns get an "A" prefix: 28
                ' becomes "AB", so "R3C28:R5C2" yields "AB3:B5".
                Dim CelA1 As String = IIf(CelY1 <= 26, Chr(64 + CelY1), "A" & Chr(64 + CelY1 - 26))
                Dim CelA2 As String = IIf(CelY2 <= 26, Chr(64 + CelY2), "A" & Chr(64 + CelY2 - 26))

                RngUpr = CelA1 & CelX1 & ":" & CelA2 & CelX2

            End If

        End If

        Return RngUpr

    End Function

    Public Function ColumnLetter(ByVal ColNum As Integer) As String

        Dim SubCol, RemCol As Integer
        Dim ColStr As String = String.Empty
        RemCol = ColNum

        Do While RemCol > 0
            ' Counts in base 26 with no zero digit. For 28, remainder 1 gives "B", then (28-1)\26
            ' = 1 gives "A", so the result is "AB". 26 gives "Z" alone, and zero or negative input
            ' returns an empty string.
            SubCol = (RemCol - 1) Mod 26
            ColStr = Chr(65 + SubCol) & ColStr
            RemCol = (RemCol - SubCol) \ 26
        Loop

        Return ColStr
    End Function

    Public Function ExcelClipInfo() As List(Of String)
        Dim ClipList As New List(Of String)
        Dim NamStr As String = ""
        Dim AdrStr As String = ""

        If Clipboard.ContainsData(DataFormats.Html) AndAlso Clipboard.ContainsData("Link Source") Then
            Dim htmlStream As IO.Stream = Clipboard.GetData("Link Source")
            Dim htmlByte(512) As Byte
            htmlStream.Read(htmlByte, 0, 512)
            Dim StrLst As New List(Of Byte)(htmlByte)

            ' Each string runs from a fixed offset up to the next zero byte.
            Dim ptStrIdx As Integer = 42
            Dim ptEndIdx As Integer = StrLst.IndexOf(0, ptStrIdx)
            NamStr = System.Text.Encoding.Default.GetString(htmlByte, ptStrIdx, ptEndIdx - ptStrIdx)

            ptStrIdx = 166
            ptEndIdx = StrLst.IndexOf(0, ptStrIdx)
            AdrStr = System.Text.Encoding.Default.GetString(htmlByte, ptStrIdx, ptEndIdx - ptStrIdx)

            If IsValid(NamStr) AndAlso IsValid(AdrStr) Then
                ClipList.Add(NamStr)
                ClipList.Add(AdrStr)
            End If

        End If

        Return ClipList

    End Function

End Module
