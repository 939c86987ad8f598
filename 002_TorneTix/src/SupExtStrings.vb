Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Text

Public Module SupExtStrings

    Private TruLst As New List(Of String)({"1", "Y", "T", "TRUE", "ENABLED"})

    ''' <summary>
    ''' Replaces occurrence in string at position
    ''' </summary>
    ''' <param name="Prc">Processing string</param>
    ''' <param name="Fnd">String to replace</param>
    ''' <param name="Rep">Replacement string</param>
    ''' <param name="Typ">Type of replacement (Left, Mid, Right, Whole)</param>
    Public Function StrRepPos(ByVal Prc As String, ByVal Fnd As String, ByVal Rep As String, ByVal Typ As String) As String
        Dim Buf As String : Buf = Prc

        Select Case Typ
            Case "Left" : If UCase(Mid(Prc, 1, Len(Fnd))) = UCase(Fnd) Then Buf = Rep & Right(Prc, Len(Prc) - Len(Fnd))
            Case "Mid"
                Dim Ind As Integer : Ind = InStr(UCase(Prc), UCase(Fnd))
                If Ind > 0 Then Buf = Mid(Prc, 1, Ind - 1) & Rep & Right(Prc, Len(Prc) - Ind - Len(Fnd) + 1)
            Case "Right" : If UCase(Right(Prc, Len(Fnd))) = UCase(Fnd) Then Buf = Mid(Prc, 1, Len(Prc) - Len(Fnd)) & Rep
            Case "Whole" : If UCase(Prc) = UCase(Fnd) Then Buf = Rep
        End Select

        Return Buf
    End Function

    ''' <summary>
    ''' Returns the total of Ascii codes
    ''' </summary>
    Public Function AsciiTotal(ByVal ChrStr As String) As Integer
        Dim Asc2 As Integer = 0

        For idx As Integer = 0 To ChrStr.Length - 1
            Asc2 += Asc(ChrStr.Substring(idx, 1))
        Next

        Return Asc2
    End Function

    ''' <summary>
    ''' Replaces control characters with blank
    ''' </summary>
    Public Function BlankSpecial(ByVal OrgStr As String) As String
        Dim PrcStr As String = ""

        For idx As Integer = 1 To OrgStr.Length
            Dim ValStr As String = OrgStr.Substring(idx - 1, 1)
            Dim ValAsc As Integer = Asc(ValStr)
            If (ValAsc >= 32 AndAlso ValAsc <= 126) Then
                PrcStr &= ValStr
            Else
                PrcStr &= " "
            End If
        Next

        Return PrcStr
    End Function

    ''' <summary>
    ''' Returns list of characters from string
    ''' </summary>
    Public Function CharList(ByVal PrcStr As String, Optional ByVal AscCod As Boolean = False) As List(Of String)
        Dim ValLst As New List(Of String)
        For idx As Integer = 1 To PrcStr.Length
            Dim ValStr As String = PrcStr.Substring(idx - 1, 1)
            If AscCod Then ValStr &= "(" & Asc(ValStr).ToString & ")"
            ValLst.Add(ValStr)
        Next
        Return ValLst
    End Function

    ''' <summary>
    ''' Returns number of occurrences of a character
    ''' </summary>
    ''' <param name="SrcStr">Source string</param>
    ''' <param name="FndStr">String to find</param>
    ''' <returns>Number of occurrences</returns>
    Public Function CharOccurs(ByVal SrcStr As String, ByVal FndStr As String) As Integer
        Dim Count As Integer = 0

        For Ind As Integer = 1 To SrcStr.Length
            Dim ChkCha As String = Mid(SrcStr, Ind, 1)
            If ChkCha.ToUpper = FndStr.ToUpper Then Count += 1
        Next

        Return Count
    End Function

    ''' <summary>
    ''' Compares two strings at specific value
    ''' </summary>
    ''' <param name="PriStr">Primary string</param>
    ''' <param name="SecStr">First string</param>
    ''' <param name="FacSym">Comparison symbol</param>
    ''' <returns>OK if comparison is correct</returns>
    Public Function CompareAt(ByVal PriStr As String, ByVal SecStr As String, ByVal FacSym As String) As Boolean
        Dim IsTru As Boolean = True

        If IsNumeric(PriStr) And IsNumeric(SecStr) Then
            Dim PriVal As Double = CDbl(PriStr)
            Dim SecVal As Double = CDbl(SecStr)
            Dim Resval As Double = Math.Abs(PriVal - SecVal)

            Select Case FacSym
                Case "=" : If Resval > 0.00000001 Then IsTru = False
                Case "<" : If PriVal >= SecVal Then IsTru = False
                Case "<=" : If PriVal > SecVal Then IsTru = False
                Case ">" : If PriVal <= SecVal Then IsTru = False
                Case ">=" : If PriVal < SecVal Then IsTru = False
                Case "<>" : If Resval < 0.00000001 Then IsTru = False
                Case "*" : If InStr(1, PriStr, SecStr, vbTextCompare) = 0 Then IsTru = False
            End Select
        Else
            Select Case FacSym
                Case "=" : If Not StrComp(PriStr, SecStr, vbTextCompare) = 0 Then IsTru = False
                Case "<" : If StrComp(PriStr, SecStr, vbTextCompare) > -1 Then IsTru = False
                Case "<=" : If StrComp(PriStr, SecStr, vbTextCompare) > 0 Then IsTru = False
                Case ">" : If StrComp(PriStr, SecStr, vbTextCompare) < 1 Then IsTru = False
                Case ">=" : If StrComp(PriStr, SecStr, vbTextCompare) < 0 Then IsTru = False
                Case "<>" : If StrComp(PriStr, SecStr, vbTextCompare) = 0 Then IsTru = False
                Case "*" : If InStr(1, PriStr, SecStr, vbTextCompare) = 0 Then IsTru = False
            End Select
        End If

        Return IsTru
    End Function

    ''' <summary>
    ''' Compresses string
    ''' </summary>
    ''' <param name="OrgStr">Original string</param>
    ''' <returns>Compressed version</returns>
    Public Function Compressed(ByVal OrgStr As String) As String
        Dim ByeAry() As Byte = Encoding.Unicode.GetBytes(OrgStr)
        Dim StrStr As New MemoryStream

        Using CmpStr As New GZipStream(StrStr, CompressionMode.Compress, True)
            CmpStr.Write(ByeAry, 0, ByeAry.Length)
        End Using

        StrStr.Position = 0

        Dim TmpAry(StrStr.Length - 1) As Byte
        StrStr.Read(TmpAry, 0, TmpAry.Length)

        Dim RslAry(TmpAry.Length + 3) As Byte
        Buffer.BlockCopy(TmpAry, 0, RslAry, 4, TmpAry.Length)
        Buffer.BlockCopy(BitConverter.GetBytes(ByeAry.Length), 0, RslAry, 0, 4)

        Return Convert.ToBase64String(RslAry)
    End Function

    ''' <summary>
    ''' Replaces substring if contained (case insensitive check)
    ''' </summary>
    ''' <param name="PrcStr">Processing string</param>
    ''' <param name="FndStr">Find string</param>
    ''' <param name="RepStr">Replace string</param>
    Public Sub ContainsReplace(ByRef PrcStr As String, ByVal FndStr As String, ByVal RepStr As String)

        Dim BakStr As String = PrcStr.ToUpper

        If BakStr.Contains(FndStr.ToUpper) Then
            PrcStr = Microsoft.VisualBasic.Strings.Replace(PrcStr, FndStr, RepStr, 1, -1, CompareMethod.Text)
        End If

    End Sub

    ''' <summary>
    ''' Decompresses string
    ''' </summary>
    ''' <param name="ComStr">Compressed string</param>
    ''' <returns>Original string</returns>
    Public Function Decompressed(ByVal ComStr As String) As String
        Dim CmpAry() As Byte = Convert.FromBase64String(ComStr)

        Using SrcStm As New MemoryStream
            Dim LenVal As Integer = BitConverter.ToInt32(CmpAry, 0)
            SrcStm.Write(CmpAry, 4, CmpAry.Length - 4)

            Dim OriAry(LenVal - 1) As Byte
            SrcStm.Position = 0
            Using Uncompressed As New GZipStream(SrcStm, CompressionMode.Decompress)
                Dim RedTot As Integer = 0
                Do While RedTot < OriAry.Length
                    Dim RedCnt As Integer = Uncompressed.Read(OriAry, RedTot, OriAry.Length - RedTot)
                    If RedCnt = 0 Then Exit Do
                    RedTot += RedCnt
                Loop
            End Using

            Return Encoding.Unicode.GetString(OriAry, 0, OriAry.Length)
        End Using
    End Function

    ''' <summary>
    ''' Decrypts string
    ''' </summary>
    ''' <param name="EncStr">Encrypted string</param>
    ''' <param name="KeyStr">Encyption key string</param>
    ''' <returns>Decrypted string</returns>
    Public Function Decrypted(ByVal EncStr As String, ByVal KeyStr As String) As String
        Dim PrcStr As String

        Try
            Dim CypAry() As Byte = System.Convert.FromBase64String(EncStr)
            Dim PwdAry() As Byte = System.Text.UTF8Encoding.UTF8.GetBytes(GetHash(KeyStr))
            Dim SalAry() As Byte = {&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0}
            Dim DecAry(CypAry.Length - 1) As Byte
            Dim Aes As RijndaelManaged = New RijndaelManaged

            Dim MemStr As MemoryStream = New MemoryStream(CypAry)
            Dim DecTrf As ICryptoTransform = Aes.CreateDecryptor(PwdAry, SalAry)
            Dim CrpStr As CryptoStream = New CryptoStream(MemStr, DecTrf, CryptoStreamMode.Read)
            CrpStr.Read(DecAry, 0, DecAry.Length)
            MemStr.Close() : CrpStr.Close()

            Dim StrRes As String = System.Text.UTF8Encoding.UTF8.GetString(DecAry)
            PrcStr = StrRes.Replace(vbNullChar, "")
        Catch
            PrcStr = ""
        End Try

        Return PrcStr
    End Function

    ''' <summary>
    ''' Returns length of decimal part
    ''' </summary>
    ''' <param name="ChkStr">Checking tring</param>
    ''' <returns>Length of decimal part</returns>
    Public Function DecLength(ByVal ChkStr As String) As Integer
        Dim Cnt As Integer = 0

        If IsNumeric(ChkStr) Then
            If ChkStr.Contains(SupGenSystem.DecimalCharacter) Then
                Dim DecStr As String = ChkStr.Substring(ChkStr.IndexOf(SupGenSystem.DecimalCharacter) + 1)
                Cnt = DecStr.Length
            End If
        End If

        Return Cnt
    End Function

    ''' <summary>
    ''' Returns string delimiter
    ''' </summary>
    Public Function Delimiter(ByVal ChkStr As String) As String
        Dim SplLst As New List(Of String)({vbTab, ",", " "})

        For Each Spl As String In SplLst
            If ChkStr.Contains(Spl) Then Return Spl
        Next

        Throw New Exception("No delimiter found !")
    End Function

    ''' <summary>
    ''' Encrypts string
    ''' </summary>
    ''' <param name="TxtStr">Plain text string</param>
    ''' <param name="KeyStr">Encyption key string</param>
    ''' <returns>Encrypted string</returns>
    Public Function Encrypted(ByVal TxtStr As String, ByVal KeyStr As String) As String
        Dim CypStr As String

        Try
            Dim PrcStr As String = TxtStr.Replace(vbNullChar, "")
            Dim SrcAry() As Byte = System.Text.Encoding.UTF8.GetBytes(TxtStr)
            Dim PwdAry() As Byte = System.Text.UTF8Encoding.UTF8.GetBytes(GetHash(KeyStr))
            Dim SalAry() As Byte = {&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0}
            Dim EncAry() As Byte
            Dim AesRij As RijndaelManaged = New RijndaelManaged

            Dim DatStr As MemoryStream = New MemoryStream()
            Dim EncTrf As ICryptoTransform = AesRij.CreateEncryptor(PwdAry, SalAry)
            Dim CrpStr As CryptoStream = New CryptoStream(DatStr, EncTrf, CryptoStreamMode.Write)
            CrpStr.Write(SrcAry, 0, SrcAry.Length)
            CrpStr.FlushFinalBlock() : EncAry = DatStr.ToArray

            Dim CrtStr As String = System.Convert.ToBase64String(EncAry)
            DatStr.Close() : CrpStr.Close()

            CypStr = CrtStr
        Catch
            CypStr = ""
        End Try

        Return CypStr
    End Function

    ''' <summary>
    ''' Extracts string
    ''' </summary>
    ''' <param name="PrcStr">Processing string</param>
    ''' <param name="BegStr">Begin string</param>
    ''' <param name="EndStr">End string</param>
    ''' <returns>Extracted string</returns>
    Public Function Extract(ByVal PrcStr As String, ByVal BegStr As String, ByVal EndStr As String) As String
        Dim ResStr As String = ""
        Dim SttInd As Integer = PrcStr.IndexOf(BegStr)

        If SttInd > -1 Then
            Dim BegLen As Integer = BegStr.Length
            Dim EndInd As Integer = PrcStr.IndexOf(EndStr, SttInd + BegLen)

            If EndInd > 0 Then ResStr = PrcStr.Substring(SttInd + BegLen, EndInd - SttInd - BegLen)
        End If

        Return ResStr
    End Function

    ''' <summary>
    ''' Extracts string list
    ''' </summary>
    ''' <param name="PrcStr">Processing string</param>
    ''' <param name="BegStr">Begin string</param>
    ''' <param name="EndStr">End string</param>
    ''' <returns>Extracted string list</returns>
    Public Function ExtractList(ByVal PrcStr As String, ByVal BegStr As String, ByVal EndStr As String) As List(Of String)
        Dim StrLst As New List(Of String)
        Dim SttInd As Integer = 0
        Dim FinInd As Integer = 0
        Dim BegLen As Integer = BegStr.Length

        Do While SttInd > -1
            SttInd = PrcStr.IndexOf(BegStr, SttInd)
            If SttInd > -1 Then
                FinInd = PrcStr.IndexOf(EndStr, SttInd + BegLen)
                If FinInd > -1 Then
                    StrLst.Add(PrcStr.Substring(SttInd + BegLen, FinInd - SttInd - BegLen))
                    SttInd += BegLen
                Else
                    Exit Do
                End If
            End If
        Loop

        Return StrLst
    End Function

    ''' <summary>
    ''' Checks special characters
    ''' </summary>
    Public Function HasSpecial(ByVal OrgStr As String) As Boolean
        Dim IsSpe As Boolean = False

        Dim SpeLst As New List(Of String)({".", ",", "<", ">", ":", "?", Chr(34), "/",
          "{", "[", "}", "]", "`", "~", "!", "@", "#", "$",
          "%", "^", "&", "*", "(", ")", "_", "-", "+", "=",
          "|", " ", "\", "°", "'", Chr(34)})
        For Each Spe As String In SpeLst
            If OrgStr.Contains(Spe) Then IsSpe = True : Exit For
        Next

        Return IsSpe
    End Function

    ''' <summary>
    ''' Returns string in quotes
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function InQuotes(ByVal PrcStr As String, Optional ByVal UseStr As String = """") As String
        Return UseStr & PrcStr & UseStr
    End Function

    ''' <summary>
    ''' Returns string in spaces
    ''' </summary>
    Public Function InSpaces(ByVal PrcStr As String) As String
        Return Chr(32) & PrcStr & Chr(32)
    End Function

    ''' <summary>
    ''' Returns is string is blank
    ''' </summary>
    Public Function IsBlank(ByVal PrcStr As String) As Boolean
        Return String.IsNullOrEmpty(PrcStr)
    End Function

    Public Function IsInvalid(ByVal PrcStr As String) As Boolean
        Return String.IsNullOrEmpty(PrcStr)
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function IsValid(ByVal PrcStr As String) As Boolean
        Return Not String.IsNullOrEmpty(PrcStr)
    End Function

    ''' <summary>
    ''' Returns left number of characters in string
    ''' </summary>
    ''' <param name="PrcStr">Processing string</param>
    ''' <param name="StrLen">Length to extract</param>
    ''' <returns>String - automatically add spaces if it has to</returns>
    Public Function LeftSet(ByVal PrcStr As String, ByVal StrLen As Integer, Optional ByVal PadChr As String = " ") As String
        If IsValid(PadChr) Then PrcStr &= StrDup(StrLen, PadChr)
        Return Left(PrcStr, StrLen)
    End Function

    ''' <summary>
    ''' Is in array
    ''' </summary>
    Public Function Member(ByVal PrcStr As String, ByVal PrcArr As String()) As Boolean
        Dim IsIns As Boolean = False
        Dim Ind01 As Long = LBound(PrcArr)
        Dim Ind02 As Long = UBound(PrcArr)

        For idx As Long = Ind01 To Ind02
            If UCase(PrcArr(idx)) = UCase(PrcStr) Then IsIns = True : Exit For
        Next

        Return IsIns
    End Function

    ''' <summary>
    ''' Returns only the numbers
    ''' </summary>
    ''' <param name="OrgStr">Original string</param>
    ''' <returns>Only numbers - Replace all other characters with blank</returns>
    Public Function Numbers(ByVal OrgStr As String) As String
        Dim ValStr As String = ""
        Dim DecStr As String = SupGenSystem.DecimalCharacter

        If OrgStr.Contains(DecStr) Then
            Dim DecInd As Integer = OrgStr.IndexOf(DecStr), IdxIni As Integer, IdxEnd As Integer
            If DecInd >= 0 Then
                For IdxIni = DecInd - 1 To 0 Step -1
                    If Not IsNumeric(OrgStr.Substring(IdxIni, 1)) Then Exit For
                Next
                For IdxEnd = DecInd + 1 To OrgStr.Length - 1
                    If Not IsNumeric(OrgStr.Substring(IdxEnd, 1)) Then Exit For
                Next
            End If
            ValStr = OrgStr.Substring(IdxIni + 1, IdxEnd - IdxIni - 1)
            If Not IdxIni < 0 Then
                If OrgStr.Substring(IdxIni, 1) = "-" Then ValStr = "-" & ValStr
            End If
        Else
            Dim ValLst As New List(Of String)({"0", "1", "2", "3", "4", "5", "6", "7", "8", "9", "-"})
            For idx As Integer = 1 To OrgStr.Length
                Dim ValChr As String = OrgStr.Substring(idx - 1, 1)
                If ValLst.Contains(ValChr) Then ValStr &= ValChr
            Next
        End If

        Return ValStr
    End Function

    ''' <summary>
    ''' Returns right number of characters in string
    ''' </summary>
    ''' <param name="PrcStr">Processing string</param>
    ''' <param name="StrLen">Length to extract</param>
    ''' <returns>String - automatically add spaces if it has to</returns>
    Public Function Right(ByVal PrcStr As String, ByVal StrLen As Integer, Optional ByVal PadChr As String = "") As String
        If IsValid(PadChr) Then PrcStr = StrDup(StrLen, PadChr) & PrcStr
        Return Microsoft.VisualBasic.Strings.Right(PrcStr, StrLen)
    End Function

    ''' <summary>
    ''' Removes between string
    ''' </summary>
    ''' <param name="PrcStr">Processing string</param>
    ''' <param name="BegStr">Begin string</param>
    ''' <param name="EndStr">End string</param>
    ''' <returns>String with removed block</returns>
    Public Function Remove(ByVal PrcStr As String, ByVal BegStr As String, ByVal EndStr As String, Optional ByVal RemPrm As Boolean = False) As String
        Dim ModStr As String = PrcStr.Clone

        If IsValid(EndStr) Then
            Dim SttInd As Integer = ModStr.IndexOf(BegStr)
            Do While SttInd > -1
                Dim FinInd As Integer = ModStr.IndexOf(EndStr, SttInd)
                If FinInd > 0 Then
                    Dim TmpPs1 As Integer = IIf(RemPrm, SttInd, SttInd + BegStr.Length)
                    Dim TmpPs2 As Integer = IIf(RemPrm, FinInd + EndStr.Length, FinInd)
                    ModStr = ModStr.Substring(0, TmpPs1) & ModStr.Substring(TmpPs2)
                End If
                If FinInd > -1 AndAlso ModStr.Length > FinInd Then
                    SttInd = ModStr.IndexOf(BegStr, FinInd)
                Else
                    SttInd = -1
                End If
            Loop
        Else
            ModStr = ModStr.Replace(BegStr, "")
        End If

        Return ModStr
    End Function

    ''' <summary>
    '''  Removes between substring
    ''' </summary>
    ''' <param name="PrcStr">Processing string</param>
    ''' <param name="BegStr">Begin string</param>
    ''' <param name="MidStr">Middle string</param>
    ''' <param name="EndStr">End string</param>
    ''' <returns>String with removed substring</returns>
    Public Function Remove(ByVal PrcStr As String, ByVal BegStr As String, ByVal MidStr As String, ByVal EndStr As String) As String
        Dim SttPos As Integer, FinPos As Integer, NewPos As Integer

        If IsValid(MidStr) Then
            Do While InStr(PrcStr, BegStr) <> 0
                SttPos = InStr(PrcStr, BegStr)
                FinPos = InStr(SttPos, PrcStr, EndStr)
                NewPos = InStr(SttPos, PrcStr, MidStr)
                If SttPos > 0 And FinPos > 0 Then
                    PrcStr = Mid(PrcStr, 1, SttPos - 1) & Mid(PrcStr, NewPos + 1, FinPos - NewPos - 1) & Mid(PrcStr, FinPos + 1, Len(PrcStr) - FinPos + 1)
                Else
                    Exit Do
                End If
            Loop
        Else
            Do While InStr(PrcStr, BegStr) <> 0
                SttPos = InStr(PrcStr, BegStr)
                FinPos = InStr(SttPos, PrcStr, EndStr)
                If FinPos = 0 Then Exit Do
                PrcStr = Mid(PrcStr, 1, SttPos - 1) & Mid(PrcStr, SttPos + Len(BegStr), FinPos - SttPos - Len(BegStr)) & Mid(PrcStr, FinPos + 1, Len(PrcStr) - FinPos + 1)
            Loop
        End If

        Return PrcStr
    End Function

    ''' <summary>
    ''' Replace all occurrences of find string with replace string
    ''' </summary>
    ''' <param name="OrgStr">Original string</param>
    ''' <param name="FndStr">Find string</param>
    ''' <param name="RepStr">Replace string</param>
    ''' <returns>Replaced strings</returns>
    Public Function ReplaceAll(ByVal OrgStr As String, ByVal FndStr As String, ByVal RepStr As String) As String
        Dim NewStr As String = OrgStr.Clone

        Do While NewStr.Contains(FndStr)
            NewStr = NewStr.Replace(FndStr, RepStr)
            If IsValid(RepStr) AndAlso RepStr.Contains(FndStr) Then Exit Do
        Loop

        Return NewStr
    End Function

    ''' <summary>
    ''' Remove all ocurrences in string
    ''' </summary>
    ''' <param name="OrgStr">Original string</param>
    ''' <param name="RemStr">String to remove</param>
    ''' <returns>Cleared string</returns>
    Public Function RemoveChars(ByVal OrgStr As String, ByVal RemStr As String) As String
        Dim NewStr As String = OrgStr.Clone

        For Ind As Integer = 1 To RemStr.Length
            Dim SrcCha As String = RemStr.Substring(Ind - 1, 1)
            NewStr = NewStr.Replace(SrcCha, "")
        Next

        Return NewStr
    End Function

    ''' <summary>
    ''' Returns reverse string
    ''' </summary>
    Public Sub Reverse(ByRef PrcStr As String)
        If PrcStr.Length > 1 Then
            Dim CodArr() As Char = PrcStr.ToCharArray
            System.Array.Reverse(CodArr)
            PrcStr = New String(CodArr)
        End If
    End Sub

    ''' <summary>
    ''' Returns reversed string
    ''' </summary>
    Public Function Reversed(ByVal PrcStr As String) As String
        If PrcStr.Length > 1 Then
            Dim CodArr() As Char = PrcStr.ToCharArray
            System.Array.Reverse(CodArr)
            Return New String(CodArr)
        Else
            Return PrcStr
        End If
    End Function

    ''' <summary>
    ''' Sets substring in main string from position
    ''' </summary>
    ''' <param name="PrcStr">Processing string</param>
    ''' <param name="BegPos">Beginning position</param>
    ''' <param name="StrLen">String length</param>
    ''' <param name="PutStr">String to be put</param>
    Public Sub SetMiddle(ByRef PrcStr As String, ByVal BegPos As Integer, ByVal StrLen As Integer, ByVal PutStr As String)
        If PrcStr.Length >= BegPos + StrLen - 1 Then
            Dim CodArr() As Char = PrcStr.ToCharArray
            For Ind As Integer = 0 To StrLen - 1
                CodArr(BegPos + Ind - 1) = PutStr.Substring(Ind)
            Next
            PrcStr = New String(CodArr)
        End If
    End Sub

    ''' <summary>
    ''' Search and returns split character
    ''' </summary>
    ''' <param name="ChkStr">Checking stings</param>
    ''' <returns>Split character or blank</returns>
    Public Function SplitChar(ByVal ChkStr As String) As String
        Dim SplStr As String = ""
        Dim SplLst As New List(Of String)({" ", ",", ".", "/"})

        For Each SplChr As String In SplLst
            If ChkStr.Contains(SplChr) Then SplStr = SplChr : Exit For
        Next

        Return SplStr
    End Function

    ''' <summary>
    ''' Splits string and returns the first index
    ''' </summary>
    ''' <param name="SrcStr">Source string</param>
    ''' <param name="SepChr">Separation character</param>
    ''' <returns>First indexed element or blank</returns>
    Public Function SplitFirst(ByVal SrcStr As String, Optional ByVal SepChr As String = "") As String
        If SepChr.Length = 0 Then SepChr = SplitChar(SrcStr)
        Dim WrkLst As New List(Of String)(SrcStr.Split(SepChr))
        Return WrkLst(0)
    End Function

    ''' <summary>
    ''' Splits string and returns indexed element
    ''' </summary>
    ''' <param name="SrcStr">Source string</param>
    ''' <param name="SepChr">Separation character</param>
    ''' <returns>Indexed element or blank</returns>
    Public Function SplitIndex(ByVal SrcStr As String, ByVal StrInd As Integer, Optional ByVal SepChr As String = "") As String
        If SepChr.Length = 0 Then SepChr = SplitChar(SrcStr)
        Dim WrkLst As New List(Of String)(SrcStr.Split(SepChr))
        Return WrkLst(StrInd)
    End Function

    ''' <summary>
    ''' Splits string and returns the last index
    ''' </summary>
    ''' <param name="SrcStr">Source string</param>
    ''' <param name="SepChr">Separation character</param>
    ''' <returns>Last indexed element or blank</returns>
    Public Function SplitLast(ByVal SrcStr As String, Optional ByVal SepChr As String = "") As String
        If SepChr.Length = 0 Then SepChr = SplitChar(SrcStr)
        If IsValid(SepChr) Then
            Dim WrkLst As New List(Of String)(SrcStr.Split(SepChr))
            Return WrkLst(WrkLst.Count - 1)
        Else
            Return SrcStr
        End If
    End Function

    ''' <summary>
    ''' Splits string into length element
    ''' </summary>
    ''' <param name="SrcStr">Source string</param>
    ''' <param name="SplLen">Spliter length</param>
    ''' <returns>List of elements</returns>
    Public Function SplitLength(ByVal SrcStr As String, ByVal SplLen As Integer, Optional ByVal IncBlk As Boolean = True) As List(Of String)
        Dim SpaLst As New List(Of String)

        For Ind As Integer = 0 To SrcStr.Length - 1 Step SplLen
            Dim SubStr As String = ""
            If SrcStr.Length >= Ind + SplLen Then
                SubStr = SrcStr.Substring(Ind, SplLen)
            Else
                SubStr = SrcStr.Substring(Ind)
            End If
            If IncBlk Then
                SpaLst.Add(SubStr)
            Else
                If IsValid(SubStr.Trim) Then SpaLst.Add(SubStr)
            End If
        Next

        Return SpaLst
    End Function

    ''' <summary>
    ''' Remove all alpha characters
    ''' </summary>
    ''' <param name="OrgStr">Original string</param>
    ''' <returns>Cleared string</returns>
    Public Function StripAlpha(ByVal OrgStr As String) As String
        Dim NumStr As String = ""

        For Each ValChr As Char In OrgStr
            Dim ValStr As String = ValChr
            If Asc(ValStr.ToUpper) < 65 OrElse Asc(ValStr.ToUpper) > 90 Then
                NumStr &= ValStr
            End If
        Next

        Return NumStr
    End Function

    ''' <summary>
    ''' Strip after first occurrence
    ''' </summary>
    ''' <param name="OrgStr">Original string</param>
    ''' <param name="StrChr">Character to strip from</param>
    ''' <returns>String removed after character</returns>
    Public Function StripAfter(ByVal OrgStr As String, ByVal StrChr As String) As String
        Dim NewStr As String = OrgStr.Clone

        Dim Indx As Integer = OrgStr.ToUpper.IndexOf(StrChr.ToUpper)
        If Indx > -1 Then NewStr = NewStr.Substring(0, Indx)

        Return NewStr
    End Function

    ''' <summary>
    ''' Removes every character besides numbers
    ''' </summary>
    ''' <param name="OrgStr">Original string</param>
    ''' <param name="KepPer">Tells if decimal separator should be kept</param>
    ''' <returns>Stripped string</returns>
    ''' <remarks>Add the negative sign if necessary</remarks>
    Public Function StripNonNumber(ByVal OrgStr As String, Optional ByVal KepPer As Boolean = True) As String
        Dim NumStr As String = ""

        If OrgStr.Length > 0 Then
            NumStr &= IIf(OrgStr.Substring(0, 1) = "-", "-", "")
            Dim ValLst As New List(Of String)({"0", "1", "2", "3", "4", "5", "6", "7", "8", "9"})
            If KepPer Then ValLst.Add(".")
            For idx As Integer = 1 To OrgStr.Length
                Dim ValStr As String = OrgStr.Substring(idx - 1, 1)
                If ValLst.Contains(ValStr) Then NumStr &= ValStr
            Next
            If NumStr.StartsWith(".") Then NumStr = NumStr.Substring(1)
            If NumStr.EndsWith(".") Then NumStr = NumStr.Substring(0, NumStr.Length - 1)
        End If

        Return NumStr
    End Function

    ''' <summary>
    ''' Remove all ocurrences in string
    ''' </summary>
    ''' <param name="OrgStr">Original string</param>
    ''' <param name="StrChr">Character to strip off</param>
    ''' <returns>Cleared string</returns>
    Public Function StripChar(ByVal OrgStr As String, ByVal StrChr As String) As String
        Dim NewStr As String = OrgStr.Clone

        Do While NewStr.Contains(StrChr)
            NewStr = NewStr.Replace(StrChr, "")
        Loop

        Return NewStr
    End Function

    ''' <summary>
    ''' Replaces double spaces into simple space
    ''' </summary>
    ''' <param name="OrgStr">Original string</param>
    Public Function StripDouble(ByVal OrgStr As String) As String
        Dim NewStr As String = OrgStr.Clone

        Do While NewStr.Contains(Chr(32) & Chr(32))
            NewStr = NewStr.Replace(Chr(32) & Chr(32), Chr(32))
        Loop

        Return NewStr
    End Function

    ''' <summary>
    ''' Removes ending characters from string
    ''' </summary>
    ''' <param name="OrgStr">Original string</param>
    ''' <param name="EndChr">String character</param>
    ''' <returns>String without ending characters</returns>
    Public Function StripEndingChars(ByVal OrgStr As String, ByVal EndChr As String) As String
        Dim PrcStr As String = OrgStr.Clone

        Do While PrcStr.EndsWith(EndChr)
            PrcStr = PrcStr.Substring(0, PrcStr.Length - EndChr.Length)
        Loop

        Return PrcStr
    End Function

    ''' <summary>
    ''' Strip zeros at the end of a string
    ''' </summary>
    ''' <param name="OrgStr">Original string</param>
    ''' <returns>Cleared string</returns>
    Public Function StripEndingZeros(ByVal OrgStr As String) As String
        Dim NumStr As String = OrgStr.Clone

        Do While NumStr.EndsWith("0")
            NumStr = NumStr.Substring(0, NumStr.Length - 1)
        Loop

        If NumStr.EndsWith(".") Then NumStr &= "0"

        Return NumStr
    End Function

    ''' <summary>
    ''' Strip zeros at the beginning of a string
    ''' </summary>
    ''' <param name="OrgStr">Original string</param>
    ''' <returns>Cleared string</returns>
    Public Function StripLeadingZeros(ByVal OrgStr As String) As String
        Dim NumStr As String = OrgStr.Clone

        Do While NumStr.StartsWith("0")
            NumStr = NumStr.Substring(1)
        Loop

        Return NumStr
    End Function

    ''' <summary>
    ''' Returns parts contained in string
    ''' </summary>
    ''' <param name="OrgStr">Original string</param>
    ''' <returns>Parts found</returns>
    Public Function StripParts(ByVal OrgStr As String) As StringPair
        Dim StrPrs As New StringPair
        OrgStr = StripSpecial(OrgStr.ToUpper)

        For idx As Integer = 1 To OrgStr.Length
            Dim SrcChr As String = OrgStr.Substring(idx - 1, 1)
            If Asc(SrcChr) >= 65 AndAlso Asc(SrcChr) <= 90 Then
                StrPrs.Item1 &= SrcChr
            ElseIf Asc(SrcChr) >= 48 AndAlso Asc(SrcChr) <= 57 Then
                StrPrs.Item2 &= SrcChr
            End If
        Next

        Return StrPrs
    End Function

    ''' <summary>
    ''' Remove all spaces
    ''' </summary>
    ''' <param name="OrgStr">Original string</param>
    ''' <returns>Cleared string</returns>
    Public Function StripSpaces(ByVal OrgStr As String) As String
        Dim NumStr As String = OrgStr.Clone

        Do While NumStr.Contains(" ")
            NumStr = NumStr.Replace(" ", "")
        Loop

        Return NumStr
    End Function

    ''' <summary>
    ''' Remove every character besides numbers and letters
    ''' </summary>
    ''' <param name="OrgStr">Original string</param>
    ''' <param name="KepChr">Characters to be kept</param>
    ''' <returns>Stripped string</returns>
    Public Function StripSpecial(ByVal OrgStr As String, Optional ByVal KepChr As String = "") As String
        Dim SpeLst As New List(Of String)({".", ",", "<", ">", ":", "?", Chr(34), "/",
          "{", "[", "}", "]", "`", "~", "!", "@", "#", "$",
          "%", "^", "&", "*", "(", ")", "_", "-", "+", "=",
          "|", " ", "\", "°", "'"})
        Dim NumStr As String = OrgStr.Clone

        If IsValid(KepChr) Then
            For Each SpeStr As String In SpeLst
                If Not KepChr.Contains(SpeStr) Then
                    Do While NumStr.Contains(SpeStr) : NumStr = NumStr.Replace(SpeStr, "") : Loop
                End If
            Next
        Else
            For Each SpeStr As String In SpeLst
                Do While NumStr.Contains(SpeStr) : NumStr = NumStr.Replace(SpeStr, "") : Loop
            Next
        End If

        Return NumStr
    End Function

    ''' <summary>
    ''' Strip terminator from string - Nullchars and extra spaces
    ''' </summary>
    Public Function StripTerminator(ByVal PrcStr As String) As String
        Dim NewStr As String = PrcStr.Clone
        Dim Inde01 As Integer = PrcStr.IndexOf(Chr(0))

        If Inde01 > -1 Then
            NewStr = PrcStr.Substring(0, Inde01)
        Else
            NewStr = PrcStr.Trim
        End If
        NewStr = NewStr.Replace(vbLf, "")
        NewStr = NewStr.Replace(vbCr, "")

        Return NewStr
    End Function

    ''' <summary>
    ''' Converts string to boolean
    ''' </summary>
    Public Function ToBoolean(ByVal PrcStr As String) As Boolean
        If IsValid(PrcStr) Then
            Return TruLst.Contains(PrcStr.ToUpper)
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Convert string to byte
    ''' </summary>
    Public Function ToByte(ByVal PrcStr As String) As Byte
        If IsValid(PrcStr) Then
            Return Convert.ToByte(PrcStr)
        Else
            Return 0
        End If
    End Function

    Public Enum CaseMethod
        Upper = 1
        Lower = 2
        Sentence = 3
        Title = 4
    End Enum

    ''' <summary>
    ''' Covert string to a given case
    ''' </summary>
    ''' <param name="OrgStr">Origin string</param>
    ''' <param name="UseCas">Case use</param>
    ''' <returns>String in its case</returns>
    ''' <remarks>Normal = 0, Upper = 1, Lower = 2, Sentence = 3, Title = 4</remarks>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToCase(ByRef OrgStr As String, ByVal UseCas As CaseMethod) As String
        Dim NewStr As String = ""

        Select Case UseCas
            Case CaseMethod.Upper : NewStr = OrgStr.ToUpper
            Case CaseMethod.Lower : NewStr = OrgStr.ToLower
            Case CaseMethod.Sentence : NewStr = OrgStr.Substring(0, 1).ToUpper & OrgStr.Substring(1).ToLower
            Case CaseMethod.Title : NewStr = StrConv(OrgStr, VbStrConv.ProperCase)
            Case 0 : NewStr = OrgStr
        End Select

        Return NewStr
    End Function

    ''' <summary>
    ''' Returns date time from string
    ''' </summary>
    Public Function ToDate(ByRef DatStr As String) As DateTime
        Dim YeaInt As Integer = DatStr.Substring(0, 4)
        Dim MonInt As Integer = DatStr.Substring(4, 2)
        Dim DayInt As Integer = DatStr.Substring(6, 2)
        Dim HouInt As Integer, MinInt As Integer, SecInt As Integer

        If DatStr.Length = 14 Then
            HouInt = DatStr.Substring(8, 2)
            MinInt = DatStr.Substring(10, 2)
            SecInt = DatStr.Substring(12, 2)
        End If

        Return New Date(YeaInt, MonInt, DayInt, HouInt, MinInt, SecInt)
    End Function

    ''' <summary>
    ''' Convert string to double
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToDouble(ByVal PrcStr As String) As Double
        Dim RetDbl As Double = 0
        If IsValid(PrcStr) Then
            PrcStr = PrcStr.Replace("+", "")
            If IsNumeric(PrcStr) Then RetDbl = Convert.ToDouble(PrcStr)
        End If
        Return RetDbl
    End Function

    ''' <summary>
    ''' Convert string to integer
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToInteger(ByVal PrcStr As String) As Integer
        If IsValid(PrcStr) Then
            If IsNumeric(PrcStr) Then
                Return CInt(PrcStr)
            Else
                Return 0
            End If
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Splits string to list
    ''' </summary>
    Public Function ToList(ByVal PrcStr As String, Optional ByVal SplChr As String = ",") As List(Of String)
        Return New List(Of String)(PrcStr.Split(SplChr))
    End Function

    ''' <summary>
    ''' Convert string to single
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToSingle(ByVal PrcStr As String) As Single
        Return Convert.ToSingle(PrcStr)
    End Function

    ''' <summary>
    ''' Convert slope to proper value
    ''' </summary>
    Public Function ToSlope(ByVal PrcStr As String) As Single
        Dim PrcSng As Double = 0

        If PrcStr.Contains("°") Then
            PrcSng = Math.Tan(SupGenMath.Deg2Rad(ToDouble(PrcStr.Replace("°", "")))) * 100
        ElseIf PrcStr.Contains(":") Then
            Dim PrcLst As New List(Of String)(PrcStr.Split(":"c))
            PrcSng = ToDouble(PrcLst(1)) / ToDouble(PrcLst(0)) * 100
        ElseIf PrcStr.Contains("%") Then
            PrcSng = ToDouble(PrcStr.Replace("%", ""))
        Else
            PrcSng = ToDouble(PrcStr)
        End If

        Return PrcSng
    End Function

    ''' <summary>
    ''' Trys substring in range
    ''' </summary>
    ''' <param name="PrcStr">Processing string</param>
    ''' <param name="BegInd">Begin index</param>
    ''' <param name="GetLen">Length to get</param>
    ''' <returns>Substring or blank</returns>
    Public Function TrySubString(ByVal PrcStr As String, ByVal BegInd As Integer, ByVal GetLen As Integer) As String
        Dim SubStr As String = ""

        If IsValid(PrcStr) Then
            If PrcStr.Length >= BegInd + GetLen Then
                SubStr = PrcStr.Substring(BegInd, GetLen)
            ElseIf PrcStr.Length >= BegInd Then
                SubStr = PrcStr.Substring(BegInd)
            End If
        End If

        Return SubStr
    End Function

    ''' <summary>
    ''' Removes double quotes
    ''' </summary>
    Public Function UnQuote(ByVal PrcStr As String) As String
        If PrcStr.StartsWith(Chr(34)) AndAlso PrcStr.EndsWith(Chr(34)) Then
            Return PrcStr.Substring(1, PrcStr.Length - 2)
        Else
            Return PrcStr
        End If
    End Function

    ''' <summary>
    ''' Returns number of occurrences of a word
    ''' </summary>
    Public Function WordOccurs(ByVal SrcStr As String, ByVal FndStr As String) As Integer
        Return (SrcStr.Length - SrcStr.Replace(FndStr, String.Empty).Length) / FndStr.Length
    End Function

    ''' <summary>
    ''' Check and add string
    ''' </summary>
    ''' <param name="WrkLst">Working list</param>
    ''' <param name="ChkStr">Checking string</param>
    Public Sub CheckAdd(ByRef WrkLst As List(Of String), ByVal ChkStr As String)
        If WrkLst.IndexOf(ChkStr) = -1 Then WrkLst.Add(ChkStr)
    End Sub

    ''' <summary>
    ''' Returns is string is contained int list
    ''' </summary>
    ''' <param name="WrkLst">String list</param>
    ''' <param name="FndStr">Find string</param>
    ''' <param name="ChkUpp">Check with capitalized</param>
    ''' <returns>Result</returns>
    Public Function Contains(ByVal WrkLst As List(Of String), ByVal FndStr As String, ByVal ChkUpp As Boolean) As Boolean
        If ChkUpp Then
            Dim FndUpp As String = FndStr.ToUpper
            For Each AddStr As String In WrkLst
                If AddStr.ToUpper = FndUpp Then Return True
            Next
        Else
            Return WrkLst.Contains(FndStr)
        End If
        Return False
    End Function

    ''' <summary>
    ''' Converts list to string
    ''' </summary>
    ''' <param name="WrkLst">String list</param>
    ''' <param name="SepStr">Separation string</param>
    ''' <returns>String</returns>
    Public Function Joined(ByVal WrkLst As List(Of String), Optional ByVal SepStr As String = ",") As String
        Return Join(WrkLst.ToArray, SepStr)
    End Function

    ''' <summary>
    ''' Merges list to current list
    ''' </summary>
    ''' <param name="WrkLst">Main list</param>
    ''' <param name="AddLst">List to merge</param>
    ''' <param name="AllDup">Add all duplicated value</param>
    Public Sub Merge(ByRef WrkLst As List(Of String), ByVal AddLst As List(Of String), Optional ByVal AllDup As Boolean = False)
        If AddLst.Count > 0 Then
            If Not AllDup Then
                For Each AddStr As String In AddLst
                    If Not Contains(WrkLst, AddStr, True) Then WrkLst.Add(AddStr)
                Next
            Else
                WrkLst.AddRange(AddLst.ToArray)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes all occurrences in string list
    ''' </summary>
    ''' <param name="WrkLst">Working list</param>
    ''' <param name="FndStr">Find string</param>
    Public Sub RemoveAll(ByRef WrkLst As List(Of String), ByVal FndStr As String)
        FndStr = FndStr.ToUpper
        Dim DelLst As New List(Of Integer)

        For Ind As Integer = 0 To WrkLst.Count - 1
            If WrkLst(Ind).ToUpper = FndStr Then DelLst.Add(Ind)
        Next

        DelLst.Reverse()
        For Each DelInd As Integer In DelLst
            WrkLst.RemoveAt(DelInd)
        Next
    End Sub

    ''' <summary>
    ''' Removes string duplicates in list
    ''' </summary>
    ''' <param name="WrkLst">Working list</param>
    Public Function RemoveDups(ByRef WrkLst As List(Of String)) As List(Of String)
        Dim ResLst As New List(Of String)

        For Each ChkStr As String In WrkLst
            CheckAdd(ResLst, ChkStr.Trim)
        Next

        Return ResLst
    End Function

    ''' <summary>
    ''' Replaces all occurrences in string list
    ''' </summary>
    ''' <param name="WrkLst">Working list</param>
    ''' <param name="FndStr">Find string</param>
    ''' <param name="RepStr">Replace string</param>
    Public Sub ReplaceAll(ByRef WrkLst As List(Of String), ByVal FndStr As String, ByVal RepStr As String)
        FndStr = FndStr.ToUpper
        For Ind As Integer = 0 To WrkLst.Count - 1
            If WrkLst(Ind).ToUpper = FndStr Then WrkLst(Ind) = RepStr
        Next
    End Sub

    ''' <summary>
    ''' Sorts list conserving numbers
    ''' </summary>
    ''' <param name="WrkLst">Working list</param>
    Public Sub SortNumericAlpha(ByRef WrkLst As List(Of String))
        If WrkLst.Count > 1 Then
            Dim SrtDic As New SortedDictionary(Of String, Integer)

            For ItmInd As Integer = 0 To WrkLst.Count - 1
                Dim SrtStr As String = ""
                Dim NumStr As String = ""
                Dim IsBld As Boolean = False
                Dim RefStr As String = WrkLst(ItmInd).ToUpper & Chr(32)
                For RefInd As Integer = 0 To RefStr.Length - 1
                    Dim RefChr As String = RefStr.Substring(RefInd, 1)
                    If IsNumeric(RefChr) Then
                        NumStr &= RefChr : IsBld = True
                    Else
                        If IsBld Then
                            Dim BldStr As String = StrDup(10, "0") & NumStr
                            SrtStr &= BldStr.Substring(BldStr.Length - 8) : IsBld = False : NumStr = ""
                        End If
                        SrtStr &= RefChr
                    End If
                Next
                SrtStr = SrtStr.Trim
                If Not SrtDic.ContainsKey(SrtStr) Then SrtDic.Add(SrtStr, ItmInd)
            Next

            Dim SrtLst As New List(Of String)
            For Each SrtKvp As KeyValuePair(Of String, Integer) In SrtDic
                SrtLst.Add(WrkLst(SrtKvp.Value))
            Next

            WrkLst = SrtLst
        End If
    End Sub

    ''' <summary>
    ''' Saves a list of string to a file - Always reutrn true
    ''' </summary>
    ''' <param name="WrkLst">Working list</param>
    ''' <param name="OutFil">File to save</param>
    Public Function SaveFile(ByVal WrkLst As List(Of String), ByVal OutFil As String) As Boolean
        Using OutStm As StreamWriter = New StreamWriter(OutFil, False, System.Text.Encoding.Default)
            For Each OutStr As String In WrkLst
                OutStm.WriteLine(OutStr)
            Next
            OutStm.Close()
        End Using

        Return True
    End Function

    ''' <summary>
    ''' Copies and sorts the list
    ''' </summary>
    ''' <param name="WrkLst">Working list</param>
    ''' <returns>New sorted list</returns>
    Public Function Sorted(ByVal WrkLst As List(Of String)) As List(Of String)
        Dim NewLst As New List(Of String)
        NewLst.AddRange(WrkLst.ToArray)
        NewLst.Sort()

        Return NewLst
    End Function

    ''' <summary>
    ''' Trims string list
    ''' </summary>
    ''' <param name="WrkLst">Working list</param>
    Public Function Trimmed(ByRef WrkLst As List(Of String)) As List(Of String)
        Dim ResLst As New List(Of String)

        For Each ChkStr As String In WrkLst
            ResLst.Add(ChkStr.Trim)
        Next

        Return ResLst
    End Function

    ''' <summary>
    ''' Convert string list to dictionary with default string value
    ''' </summary>
    ''' <param name="WrkLst">Working list</param>
    ''' <param name="DefStr">Default string</param>
    ''' <returns>Created dictionary</returns>
    Public Function ToDictionary(ByVal WrkLst As List(Of String), Optional ByVal DefStr As String = "") As Dictionary(Of String, String)
        Dim ResDic As New Dictionary(Of String, String)
        For Each ChkStr As String In WrkLst
            If Not ResDic.ContainsKey(ChkStr) Then ResDic.Add(ChkStr, DefStr)
        Next
        Return ResDic
    End Function

    ''' <summary>
    ''' Convert string list to double list
    ''' </summary>
    ''' <param name="WrkLst">Working list</param>
    ''' <returns>Double list</returns>
    Public Function ToDouble(ByRef WrkLst As List(Of String)) As List(Of Double)
        Dim ResLst As New List(Of Double)
        For Each ChkStr As String In WrkLst
            ResLst.Add(ToDouble(ChkStr.Trim))
        Next
        Return ResLst
    End Function

    ''' <summary>
    ''' Converts string list to upper case
    ''' </summary>
    ''' <param name="WrkLst">Working list</param>
    ''' <returns>Upper case list</returns>
    Public Function ToUpper(ByRef WrkLst As List(Of String)) As List(Of String)
        Dim ResLst As New List(Of String)

        For Each ChkStr As String In WrkLst
            ResLst.Add(ChkStr.ToUpper)
        Next

        Return ResLst
    End Function

    ''' <summary>
    ''' Returns casing in string
    ''' </summary>
    Public Function CaseString(ByVal CasNam As String) As Integer
        Dim IntCas As Integer

        Select Case CasNam.ToUpper
            Case "UPPER" : IntCas = 1
            Case "LOWER" : IntCas = 2
            Case "SENTENCE" : IntCas = 3
            Case "TITLE" : IntCas = 4
            Case Else : IntCas = 0
        End Select

        Return IntCas
    End Function

    Public Structure StringPair
        Dim Item1 As String
        Dim Item2 As String
        Public Sub New(ByVal ValOne As String, ByVal ValTwo As String)
            Me.Item1 = ValOne
            Me.Item2 = ValTwo
        End Sub
    End Structure

    ''' <summary>
    ''' Returns the MD5 hash
    ''' </summary>
    Private Function GetHash(ByVal plainText As String) As String
        Dim HshStr As String

        Try
            Dim SrcAry() As Byte = System.Text.UTF8Encoding.UTF8.GetBytes(plainText)
            Dim Md5Crp As MD5CryptoServiceProvider = New MD5CryptoServiceProvider()
            Dim Md5Byt As Byte() = Md5Crp.ComputeHash(SrcAry)
            Dim Md5Str As String = BitConverter.ToString(Md5Byt).Replace("-", "")
            HshStr = Md5Str
        Catch
            HshStr = ""
        End Try

        Return HshStr
    End Function

End Module
