' Shared helpers for a Windows Forms program: backing up files, building file dialog filter
' strings, checking local paths or HTTP URLs for existence, locks and timestamps, converting
' between absolute and relative paths, and reading a few system facts. ExtFilters calls ExtString
' for its combined first entry, and both take each entry's extensions from the text between its
' last "(" and last ")". The module keeps no state, but the HTTP branches make live web requests.
Imports System.Globalization
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Windows.Forms

Public Module SupGenSystem

    Public Sub DoEvents()
        Application.DoEvents()
    End Sub

    Public Function DecimalCharacter() As String
        ' Follows the current culture, so it returns "," where decimals are written with a comma.
        Return CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
    End Function

    ''' <summary>
    ''' The backup sits beside the file with its extension swapped, so "data.txt" becomes
    ''' "data.bak". With RetExi set, an existing backup is kept, which preserves the first copy. A
    ''' missing source does nothing.
    ''' </summary>
    Public Sub BackupFile(ByVal FilNam As String, Optional ByVal RetExi As Boolean = False)
        Dim BakNam As String = IO.Path.ChangeExtension(FilNam, ".bak")
        If IO.File.Exists(FilNam) Then
            Dim DoBak As Boolean = True
            If RetExi Then
                DoBak = Not IO.File.Exists(BakNam)
            End If
            If DoBak Then IO.File.Copy(FilNam, BakNam, True)
        End If
    End Sub

    Public Function ExtContains(ByVal PrcLst As List(Of String), ByVal ChkExt As String) As Boolean
        Dim RetVal As Boolean = False
        For Each ExtStr As String In PrcLst
            ' Matching ignores case and must end at the closing parenthesis, so "Text Files
            ' (*.txt)" matches "*.TXT" or ".txt".
            If ExtStr.ToUpper.EndsWith(ChkExt.ToUpper & ")") Then
                RetVal = True
                Exit For
            End If
        Next
        Return RetVal
    End Function

    Public Function ExtFilters(ByVal PrcLst As List(Of String)) As String
        Dim RetVal As String = ""
        Dim StrIdx As Integer
        Dim EndIdx As Integer
        ' For {"Text (*.txt)", "CSV (*.csv)"} the result is "All Supported
        ' Formats|*.txt;*.csv|Text (*.txt)|*.txt|CSV (*.csv)|*.csv" once the trailing "|" is
        ' trimmed.
        Dim ExtFlt As String = "All Supported Formats|" & SupGenSystem.ExtString(PrcLst) & "|"

        For Each LocStr In PrcLst
            StrIdx = LocStr.LastIndexOf("(")
            EndIdx = LocStr.LastIndexOf(")")
            ' An entry with no parentheses gives -1 for both indexes and a length of -1, so
            ' Substring throws.
            RetVal = LocStr.Substring(StrIdx + 1, EndIdx - StrIdx - 1)
            ExtFlt &= LocStr & "|" & RetVal & "|"
        Next
        'Clean up last filter connector
        ExtFlt = Mid(ExtFlt, 1, Len(ExtFlt) - 1)
        Return ExtFlt
    End Function

    Public Function ExtString(ByVal UseLst As List(Of String)) As String
        Dim RetVal As String = ""
        Dim StrIdx As Integer
        Dim EndIdx As Integer
        Dim UseExt As String = ""
        For Each LocStr In UseLst
            StrIdx = LocStr.LastIndexOf("(")
            EndIdx = LocStr.LastIndexOf(")")
            RetVal = LocStr.Substring(StrIdx + 1, EndIdx - StrIdx - 1)
            ' The semicolon goes in only once SupExtStrings.IsValid accepts the text built so far,
            ' so no separator comes before the first extension.
            UseExt = CStr(UseExt & IIf(SupExtStrings.IsValid(UseExt), ";", ""))
            UseExt &= RetVal
        Next
        Return UseExt
    End Function

    Public Function FileInUse(ByVal ChkFil As String) As Boolean
        Dim RetVal As Boolean = False
        ' Text starting with "HTTP", including "HTTPS", is never reported as in use.
        If ChkFil.ToUpper.StartsWith("HTTP") Then
        Else
            If IO.File.Exists(ChkFil) Then
                Try
                    'Trap file not accessible exception
                    Using FilStr As System.IO.FileStream = IO.File.Open(ChkFil, System.IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.None)
                        FilStr.Close()
                    End Using
                Catch ex As Exception
                    ' Any failure to open the file exclusively for read and write counts as in
                    ' use, including denied access. A missing file returns False.
                    RetVal = True
                End Try
            End If
        End If
        Return RetVal
    End Function

    Public Function FileNameIsValid(ByVal ChkFil As String) As Boolean
        Dim RetVal As Boolean = False
        If SupExtStrings.IsValid(ChkFil) Then
            Dim HasIssue As Boolean = False
            ' Only characters from GetInvalidPathChars are checked, so separators such as "\" and
            ' ":" pass.
            For Each InvChr As Char In IO.Path.GetInvalidPathChars
                'Locate invalid character in current file name
                If InStr(ChkFil, CStr(InvChr)) > 0 Then
                    HasIssue = True
                    Exit For
                End If
            Next
            RetVal = Not HasIssue
        End If
        Return RetVal
    End Function

    Public Function FileNameAppended(ByVal OrgFil As String, ByVal AppStr As String, Optional ByVal NewExt As String = "") As String
        ' "C:\data\report.txt" with AppStr "_old" gives "C:\data\report_old.txt". NewExt is
        ' appended as given, so it needs its own dot.
        Dim NamStr As String = IO.Path.GetDirectoryName(OrgFil) & "\" & IO.Path.GetFileNameWithoutExtension(OrgFil)
        If SupExtStrings.IsValid(NewExt) Then
            Return NamStr & AppStr & NewExt
        Else
            Return NamStr & AppStr & IO.Path.GetExtension(OrgFil)
        End If
    End Function

    Public Function FileExists(ByVal ChkFil As String) As Boolean
        Dim RetVal As Boolean = False
        If ChkFil.ToUpper.StartsWith("HTTP") Then
            Dim PriURI As New Uri(ChkFil)
            Dim HWebRequest As HttpWebRequest = CType(HttpWebRequest.Create(PriURI), HttpWebRequest)
            ' GetResponse throws WebException for error statuses such as 404, so those reach the
            ' caller rather than returning False.
            Dim HWebResponse As HttpWebResponse = CType(HWebRequest.GetResponse(), HttpWebResponse)
            If HWebResponse.StatusCode = HttpStatusCode.OK Then
                RetVal = True
            End If
            HWebResponse.Close()
        Else
            RetVal = IO.File.Exists(ChkFil)
        End If
        Return RetVal
    End Function

    Public Function FileTime(ByVal ChkFil As String) As String
        Dim RetVal As String = ""
        If ChkFil.ToUpper.StartsWith("HTTP") Then
            Dim PriURI As New Uri(ChkFil)
            Dim HWebRequest As HttpWebRequest = CType(HttpWebRequest.Create(PriURI), HttpWebRequest)
            Dim HWebResponse As HttpWebResponse = CType(HWebRequest.GetResponse(), HttpWebResponse)
            If HWebResponse.StatusCode = HttpStatusCode.OK Then
                ' Both branches format the time with the current culture's date settings.
                RetVal = CStr(HWebResponse.LastModified)
            End If
            HWebResponse.Close()
        Else
            RetVal = IO.File.GetLastWriteTime(ChkFil).ToString
        End If
        Return RetVal
    End Function

    Public Function GetRelativePath(ByVal PriPth As String, ByVal SecPth As String) As String
        Dim RetPth = SecPth
        'Assign preferred paths
        If Not String.IsNullOrEmpty(PriPth) Then
            If Not String.IsNullOrEmpty(SecPth) Then
                ' Both paths must be absolute, or the Uri constructor throws.
                Dim PriUri = New Uri(PriPth)
                Dim SecUri = New Uri(SecPth)
                'Compatible scheme
                If PriUri.Scheme.Equals(SecUri.Scheme) Then
                    ' The base is a file, so the result is relative to its folder. "C:\proj\a.ttx"
                    ' and "C:\proj\img\b.png" give "img\b.png". Empty input or mismatched schemes
                    ' return SecPth unchanged.
                    Dim RelUri = PriUri.MakeRelativeUri(SecUri)
                    ' Unescaping turns sequences such as "%20" back into spaces before the slashes
                    ' are flipped.
                    RetPth = System.Uri.UnescapeDataString(RelUri.ToString()).Replace("/", "\")
                End If
            End If
        End If
        Return RetPth
    End Function


    ''' <summary>
    ''' Does the reverse of GetRelativePath, resolving RelNam against BasNam's folder.
    ''' "C:\proj\a.ttx" with "..\x.png" gives "C:\x.png". Any failure returns an empty string.
    ''' </summary>
    Public Function GetRelativeRev(ByVal BasNam As String, ByVal RelNam As String) As String
        Dim RetVal As String = ""
        Dim RelPth As String = IO.Path.GetDirectoryName(BasNam)
        RelPth = CStr(RelPth & IIf(RelPth.EndsWith("\"), "", "\"))
        Try
            RetVal = IO.Path.GetFullPath(RelPth & RelNam)
        Catch ex As Exception
            'Do nothing
        End Try
        Return RetVal
    End Function

    Public Function IsRelativeName(ByVal ChkNam As String) As Boolean
        Dim RetVal As Boolean = False
        ' Names starting with a dot, or having no drive colon and no leading "\\", count as
        ' relative. Names with a colon count only when GetDirectoryName finds no folder part.
        If ChkNam.StartsWith(".") Then
            RetVal = True
        ElseIf Not ChkNam.Contains(":") Then
            If Not ChkNam.StartsWith("\\") Then
                RetVal = True
            End If
        ElseIf IO.Path.GetDirectoryName(ChkNam) = "" Then
            RetVal = True
        End If
        Return RetVal
    End Function

    Public Function GetMacAddress() As String
        Try
            Dim RetVal As New List(Of String)
            Dim AllNicLst As NetworkInterface() = NetworkInterface.GetAllNetworkInterfaces()
            For Each NicLoc In AllNicLst
                Select Case NicLoc.NetworkInterfaceType
                    ' Loopback, PPP and tunnel interfaces are skipped, as are empty addresses and
                    ' the one listed value.
                    Case NetworkInterfaceType.Loopback, NetworkInterfaceType.Ppp, NetworkInterfaceType.Tunnel
                        'Exclude these interfaces
                    Case Else
                        'Add valid interfaces
                        If Not NicLoc.GetPhysicalAddress.ToString = String.Empty Then
                            If Not NicLoc.GetPhysicalAddress.ToString() = "00000000000000E0" Then
                                RetVal.Add(NicLoc.GetPhysicalAddress.ToString)
                            End If
                        End If
                End Select
            Next
            'Sort potential addresses
            RetVal.Sort()
            Return RetVal(0)
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    Public Function SystemBits() As Integer
        ' IntPtr is 4 or 8 bytes, giving 32 or 64 for the running process.
        Return Runtime.InteropServices.Marshal.SizeOf(GetType(IntPtr)) * 8
    End Function

    Public Function ToSingle(ByVal SysVer As Version) As Single
        ' The minor number is divided by 10, so 4.5 gives 4.5, while 1.12 adds 1.2 and gives 2.2.
        Return CSng(SysVer.Major + (SysVer.Minor / 10))
    End Function

End Module
