#Region "Imported Namespaces"

Imports System.IO
Imports System.Text
Imports Autodesk.AutoCAD.DatabaseServices

#End Region

''' <summary>
''' Dictionary helpers. The file readers and writers all use Encoding.Default, the system ANSI code
''' page, so non-ASCII text reads back the same only under the same code page.
''' </summary>
Public Module SupExtDictionary

    '-------------------------------------------------------------------------------
    'Name: KeyArray
    '
    'Gets The Dictionary Keys And Returns It As An Array
    '-------------------------------------------------------------------------------
    Public Function KeyArray(ByVal PrcDic As IDictionary) As String()
        ' Keys come out in the dictionary's own enumeration order. The array is a copy, so later
        ' changes to the dictionary do not show in it.
        Return (New List(Of String)(PrcDic.Keys)).ToArray
    End Function

    '-------------------------------------------------------------------------------
    'Name: KeyList
    '
    'Gets The Dictionary Keys And Returns It As A List Of String
    'This was originally designed for a Dictionary(Of String, String) but
    'I made it IDictionary so most anything can use it.
    '-------------------------------------------------------------------------------
    Public Function KeyList(ByVal PrcDic As IDictionary) As List(Of String)
        ' This returns a copy of the keys, not a live view. ClearValues depends on that: it
        ' assigns values while looping over this list, and doing so while enumerating PrcDic.Keys
        ' itself would throw InvalidOperationException.
        Return New List(Of String)(PrcDic.Keys)
    End Function

    '-------------------------------------------------------------------------------
    'Name: Record
    '
    'OBJECTIVE: TO RETRIEVE A SPECIFIC RECORD FROM A DICTIONARY BASED ON INDEX
    'PARAMETERS: IDictionary Object, Index Number
    'RETURNS: RECORD AS OBJECT
    ''-------------------------------------------------------------------------------
    Public Function Record(ByVal PrcDic As IDictionary, IndVal As Integer) As Object
        'declare to hold the found object
        Dim EnuObj As IEnumerator
        'get the enumerator
        EnuObj = PrcDic.GetEnumerator
        'find the specified record
        For I = 0 To IndVal
            'get the next record
            EnuObj.MoveNext()
        Next
        ' The loop calls MoveNext IndVal + 1 times, so the index is zero-based and 0 gives the
        ' first entry. What comes back is the whole entry, key and value, not only the value.
        Return EnuObj.Current
    End Function

    '-------------------------------------------------------------------------------
    'Name: Rename
    '
    'OBJECTIVE: TO CHANGE THE KEY VALUE OF THE SPECIFIED RECORD IN A DICTIONARY
    'PARAMETERS: IDictionary Object, Old Key, New Key
    'RETURNS: TRUE ON SUCCESS, FALSE ON FAILURE
    '-------------------------------------------------------------------------------
    Public Function Rename(ByVal PrcDic As IDictionary,
                           ByVal OldKey As String,
                           ByVal NewKey As String) As Boolean

        'RETURN VALUE
        Rename = False

        'ENSURE OLD KEY EXISTS
        If Not PrcDic.Contains(OldKey) Then Exit Function

        'ENSURE NEW KEY DOES NOT EXIST
        If PrcDic.Contains(NewKey) Then Exit Function

        'ADD ITEM WITH NEW KEY AND COPY OF VALUE
        PrcDic.Add(NewKey, PrcDic.Item(OldKey))

        'REMOVE ITEM WITH OLD KEY
        PrcDic.Remove(OldKey)

        'RETURN VALUE
        Rename = True

    End Function

    '-------------------------------------------------------------------------------
    'Name: ToDictionary
    '
    'Converts A SortedDictionary Into Dictionary For Sorted Dictionary Of Key String(Of ObjectId)
    '-------------------------------------------------------------------------------
    Public Function ToDictionary(ByVal PrcDic As SortedDictionary(Of String, ObjectId)) As Dictionary(Of String, ObjectId)

        'DECLARE TO READ IN FROM THE DICTIONARY
        Dim ChkDic As New Dictionary(Of String, ObjectId)
        ' Entries are copied in the sorted dictionary's ascending key order. Keys are already
        ' unique there, so the Add calls below cannot hit a duplicate.
        Dim DstEnu As SortedDictionary(Of String, ObjectId).Enumerator
        'GET THE ENUMERATOR
        DstEnu = PrcDic.GetEnumerator
        'LOOP THROUGH AND GET ALL VALUES
        While DstEnu.MoveNext
            ' The new dictionary uses the default comparer, whatever comparer the source used.
            ChkDic.Add(DstEnu.Current.Key, DstEnu.Current.Value)
        End While
        'DISPOSE THE ENUMERATOR
        DstEnu.Dispose()
        'RETURN THE VALUE
        Return ChkDic

    End Function

    '-------------------------------------------------------------------------------
    'Name: ToList
    '
    'Gets The Dictionary Values And Returns It As A List Of ObjectId
    '-------------------------------------------------------------------------------
    Public Function ToList(ByVal PrcDic As Dictionary(Of String, ObjectId)) As List(Of ObjectId)

        'DECLARE TO READ IN FROM THE DICTIONARY
        Dim ChkLst As New List(Of ObjectId)
        ' Only values are kept. Keys are dropped and repeated values are not merged.
        Dim DicEnu As Dictionary(Of String, ObjectId).Enumerator
        'GET THE ENUMERATOR
        DicEnu = PrcDic.GetEnumerator
        'LOOP THROUGH AND GET ALL VALUES
        While DicEnu.MoveNext
            ChkLst.Add(DicEnu.Current.Value)
        End While
        'DISPOSE THE ENUMERATOR
        DicEnu.Dispose()
        'RETURN THE VALUE
        Return ChkLst

    End Function

    '-------------------------------------------------------------------------------
    'Name: ClearValues
    '
    'Clears Out The Values In A Dictionary Of String - String
    '-------------------------------------------------------------------------------
    Public Sub ClearValues(ByVal PrcDic As Dictionary(Of String, String))

        'LOOP THROUGH JUST THE KEYS TO CLEAR THE VALUE ASSOCIATED WITH EACH KEY
        For Each DicKey As String In KeyList(PrcDic)
            ' Keys stay and every value becomes an empty string rather than Nothing. TryGetValue
            ' then returns "" for these keys, not its default.
            PrcDic(DicKey) = ""
        Next

    End Sub

    '-------------------------------------------------------------------------------
    'Name: ToDictionary
    '
    'Converts A SortedDictionary Into Dictionary For Sorted Dictionary Of Key String(Of String)
    '-------------------------------------------------------------------------------
    Public Function ToDictionary(ByVal PrcDic As SortedDictionary(Of String, String)) As Dictionary(Of String, String)

        'DECLARE TO READ IN FROM THE DICTIONARY
        Dim ChkDic As New Dictionary(Of String, String)
        ' Same copy as the ObjectId overload: ascending key order, unique keys, and the default
        ' comparer in the result.
        Dim DstEnu As SortedDictionary(Of String, String).Enumerator
        'GET THE ENUMERATOR
        DstEnu = PrcDic.GetEnumerator
        'LOOP THROUGH AND GET ALL VALUES
        While DstEnu.MoveNext
            ChkDic.Add(DstEnu.Current.Key, DstEnu.Current.Value)
        End While
        'DISPOSE THE ENUMERATOR
        DstEnu.Dispose()
        'RETURN THE VALUE
        Return ChkDic

    End Function

    '-------------------------------------------------------------------------------
    'Name: ReadCsvFile
    '
    'Reads Value In From A Comma Delimited File Into A Dictionary Of String - String
    'The First Value In Each Line Is The Key And Second Is The Value
    'Each Line Is Forced Into Upper Case If Specified
    '-------------------------------------------------------------------------------
    Public Sub ReadCsvFile(ByVal PrcDic As Dictionary(Of String, String),
                           ByVal FilNam As String,
                           Optional ByVal ConUpp As Boolean = False)

        'ENSURE A FILE EXISTS WITH THAT NAME
        If Not File.Exists(FilNam) Then Exit Sub
        'READ IN FROM THE FILE
        Using SR As New IO.StreamReader(FilNam, Encoding.Default)
            'READ IN UNTIL THE END OF THE FILE IS REACHED
            Do While SR.Peek >= 0
                'READ IN THE CURRENT LINE
                Dim LinStr As New List(Of String)
                ' When ConUpp is set the whole line is upper-cased before splitting, so keys and
                ' values both change case. ToUpper follows the current culture.
                If ConUpp Then
                    LinStr.AddRange(SR.ReadLine.ToUpper.Split(","c))
                Else
                    ' Only the first two comma-separated fields are used. Text after a second
                    ' comma is dropped, and quotes get no special meaning. Lines without a comma
                    ' are skipped, and a key already in PrcDic keeps its value. Existing entries
                    ' are never cleared, so repeated calls merge files.
                    LinStr.AddRange(SR.ReadLine.Split(","c))
                End If
                'ADD THE VALUE TO THE DICTIONARY IF THE KEY ISN'T IN THERE ALREADY
                If LinStr.Count > 1 AndAlso Not PrcDic.ContainsKey(LinStr(0)) Then PrcDic.Add(LinStr(0), LinStr(1))
            Loop
            'CLOSE THE READER
            SR.Close()
        End Using

    End Sub

    '-------------------------------------------------------------------------------
    'Name: ReadIniFile
    '
    'Reads Values In From An INI File Into A Dictionary Of String - String
    'The Key Line Is The Key And The Next Line Is The Value
    'The Header Is Compared Without Regard To Case
    'Requires A [LABEL] As The First Line Of The File
    '-------------------------------------------------------------------------------
    Public Sub ReadIniFile(ByVal PrcDic As Dictionary(Of String, String),
                           ByVal FilNam As String,
                           ByVal ReqHdr As String)

        'ENSURE A FILE EXISTS WITH THAT NAME
        If Not IO.File.Exists(FilNam) Then Exit Sub
        'READ IN FROM THE FILE
        Using SR As New IO.StreamReader(FilNam, Encoding.Default)
            'ENSURE THE REQUIRED HEADER VALUE IS PRESENT
            If Not SR.ReadLine.ToUpper.Equals(ReqHdr.ToUpper) Then Exit Sub
            'READ IN UNTIL THE END OF THE FILE IS REACHED
            Do Until SR.EndOfStream
                'READ IN THE CURRENT LINE
                Dim KeyStr As String = SR.ReadLine
                ' Lines after the header are read as a key and then its value, matching
                ' WriteIniFile, so a value containing a line break shifts every later pair. The
                ' end is tested before each pair, so a trailing key without a value line is
                ' stored with Nothing. The header match ignores case, but keys are stored exactly
                ' as read, and a key already present keeps its old value.
                Dim ValStr As String = SR.ReadLine
                'ADD THE VALUE TO THE DICTIONARY IF THE KEY ISN'T IN THERE ALREADY
                If Not PrcDic.ContainsKey(KeyStr) Then PrcDic.Add(KeyStr, ValStr)
            Loop
            'CLOSE THE READER
            SR.Close()
        End Using

    End Sub

    '-------------------------------------------------------------------------------
    'Name: TryGetValue
    '
    'Tries To Get A Value From Dictionary. If The Key DNE Then Returns
    'Default Return Value, If Not Found, In Which Case It Returns Empty String
    '-------------------------------------------------------------------------------
    Public Function TryGetValue(ByVal PrcDic As Dictionary(Of String, String),
                                ByVal FndKey As String,
                                Optional ByVal DefRet As String = "") As String

        'SET THE RETURN VALUE TO DEFAULT
        TryGetValue = DefRet

        'ENSURES THE KEY EXISTS
        If PrcDic.ContainsKey(FndKey) Then Return PrcDic(FndKey)

    End Function

    '-------------------------------------------------------------------------------
    'Name: TrySetValue
    '
    'Tries To Set A Value In Dictionary. It Adds KeyNam If It DNE, Updates If It Does
    '-------------------------------------------------------------------------------
    Public Sub TrySetValue(ByVal PrcDic As Dictionary(Of String, String),
                           ByVal KeyNam As Object,
                           ByVal SetVal As Object)

        'ADD IT IF IT DNE OTHERWISE JUST SET IT
        If Not PrcDic.ContainsKey(KeyNam) Then PrcDic.Add(KeyNam, SetVal) Else PrcDic(KeyNam) = SetVal

    End Sub

    '-------------------------------------------------------------------------------
    'Name: WriteCsvFile
    '
    'Writes Values From A Dictionary Of String - String To A Comma Delimited File.
    'Each Key And Its Value Are Written On One Line Separated By A Comma.
    '-------------------------------------------------------------------------------
    Public Sub WriteCsvFile(ByVal PrcDic As Dictionary(Of String, String),
                            ByVal FilNam As String)

        'EXIT IF NOTHING TO WRITE
        If PrcDic.Count <= 0 Then Exit Sub
        'DELETE THE FILE IF IT EXISTS
        File.Delete(FilNam)
        'WRITE OUT TO FILE
        Using SW As New IO.StreamWriter(FilNam, False, Encoding.Default)
            'DECLARE TO READ FROM THE DICTIONARY
            Dim DicEnu As Dictionary(Of String, String).Enumerator
            'GET THE ENUMERATOR
            DicEnu = PrcDic.GetEnumerator
            'LOOP THROUGH AND WRITE ALL VALUES
            While DicEnu.MoveNext
                ' No quoting or escaping is done, so a key containing a comma, or any text with a
                ' line break, will not read back the same through ReadCsvFile. An empty dictionary
                ' returns before the delete above and leaves any old file in place.
                SW.WriteLine(String.Format("{0},{1}", DicEnu.Current.Key, DicEnu.Current.Value))
            End While
            'DISPOSE THE ENUMERATOR
            DicEnu.Dispose()
            'CLOSE THE WRITER
            SW.Close()
        End Using

    End Sub

    '-------------------------------------------------------------------------------
    'Name: WriteIniFile
    '
    'Writes Values From A Dictionary Of String - String To An INI File.
    'The Key Is Written To Line And The Value Is The Next Line.
    '-------------------------------------------------------------------------------
    Public Sub WriteIniFile(ByVal PrcDic As Dictionary(Of String, String),
                            ByVal FilNam As String,
                            ByVal ReqHdr As String)

        'EXIT IF NOTHING TO WRITE
        If PrcDic.Count <= 0 Then Exit Sub
        'DELETE THE FILE IF IT EXISTS
        File.Delete(FilNam)
        'WRITE OUT TO FILE
        Using SW As New IO.StreamWriter(FilNam, False, Encoding.Default)
            'WRITE OUT THE REQUIRED HEADER
            If IsValid(ReqHdr) Then SW.WriteLine(ReqHdr)
            'DECLARE TO READ FROM THE DICTIONARY
            Dim DicEnu As Dictionary(Of String, String).Enumerator
            'GET THE ENUMERATOR
            DicEnu = PrcDic.GetEnumerator
            'LOOP THROUGH AND WRITE ALL VALUES
            While DicEnu.MoveNext
                ' One line holds the key and the next its value, which is the pairing ReadIniFile
                ' expects. ReadIniFile always treats the first line as the header. If
                ' IsValid(ReqHdr) failed and no header was written, the first key would be taken
                ' for the header.
                SW.WriteLine(DicEnu.Current.Key)
                SW.WriteLine(DicEnu.Current.Value)
            End While
            'DISPOSE THE ENUMERATOR
            DicEnu.Dispose()
            'CLOSE THE WRITER
            SW.Close()
        End Using

    End Sub

End Module
