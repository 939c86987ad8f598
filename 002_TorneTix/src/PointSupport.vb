' Holds a fixed table of point-file formats, each with an import flag and an export flag, and
' derives import and export filter lists from it. The same module also reads and writes lists of
' SurveyPoint by passing them through a PointFile object. Each filter function builds a fresh
' table on every call. A read that PointFile does not mark valid returns an empty list.
Imports C3D = Autodesk.Civil.DatabaseServices

Public Module PointSupport
    Private Function PntFiltDict() As Dictionary(Of String, SupExtBoolean.BooleanPair)
        ' Dictionary.Add throws on a repeated key, so every description must differ. The two
        ' "(*.crd)" formats work because their descriptions differ.
        Dim DctRet As New Dictionary(Of String, SupExtBoolean.BooleanPair)
        'Key is Filter name+extension Item1 is Import Item 2 is Export
        DctRet.Add("AASHTO SDMS Calculated File (*.cal)", New SupExtBoolean.BooleanPair(True, True))
        DctRet.Add("ASCII Data File (*.dat)", New SupExtBoolean.BooleanPair(True, True))
        DctRet.Add("ASCII Text File (*.asc)", New SupExtBoolean.BooleanPair(True, True))
        DctRet.Add("ASCII Text File (*.txt)", New SupExtBoolean.BooleanPair(True, True))
        DctRet.Add("AGT ProCogo File (*.cgo)", New SupExtBoolean.BooleanPair(True, False))
        DctRet.Add("AGT ProCogo Database (*.cgx)", New SupExtBoolean.BooleanPair(True, False))
        DctRet.Add("Autodesk Land Desktop Database (*.mdb)", New SupExtBoolean.BooleanPair(True, False))
        DctRet.Add("Autodesk Uploadable File (*.auf)", New SupExtBoolean.BooleanPair(True, True))
        DctRet.Add("Carlson Survey/SurvCADD File (*.crd)", New SupExtBoolean.BooleanPair(True, True))
        DctRet.Add("C&G Survey Coordinates (*.crd)", New SupExtBoolean.BooleanPair(True, False))
        DctRet.Add("Comma Separated Values (*.csv)", New SupExtBoolean.BooleanPair(True, False))
        DctRet.Add("CivilSoft Coordinates (*.pro)", New SupExtBoolean.BooleanPair(True, True))
        DctRet.Add("dBase Database File (*.dbf)", New SupExtBoolean.BooleanPair(False, True))
        DctRet.Add("Drawing Exchange File (*.dxf)", New SupExtBoolean.BooleanPair(False, True))
        DctRet.Add("Drawing Script File (*.scr)", New SupExtBoolean.BooleanPair(False, True))
        DctRet.Add("ESRI Shape File (*.shp)", New SupExtBoolean.BooleanPair(False, True))
        DctRet.Add("Extensible Markup Language (*.xml)", New SupExtBoolean.BooleanPair(False, True))
        DctRet.Add("Leica GSI Coordinates (*.gsi)", New SupExtBoolean.BooleanPair(True, False))
        DctRet.Add("Microsoft Excel OpenXML Spreadsheet (*.xlsx)", New SupExtBoolean.BooleanPair(True, True))
        DctRet.Add("MinePro Loop Coordinates (*.lup)", New SupExtBoolean.BooleanPair(True, False))
        DctRet.Add("Simplicity Point File (*.zak)", New SupExtBoolean.BooleanPair(True, False))
        DctRet.Add("Trimble JOB XML Export (*.jxl)", New SupExtBoolean.BooleanPair(True, False))
        DctRet.Add("Tripod Data Systems CR5 File (*.cr5)", New SupExtBoolean.BooleanPair(True, True))
        DctRet.Add("Tripod Data Systems TDS File (*.tds)", New SupExtBoolean.BooleanPair(True, False))
        Return DctRet
    End Function
    Public Function PntImportFilters() As List(Of String)
        Dim LstRet As New List(Of String)
        For Each kvp As KeyValuePair(Of String, SupExtBoolean.BooleanPair) In PntFiltDict()
            ' Item1 is the import flag, so entries such as the dBase format (False, True) are left
            ' out here.
            If kvp.Value.Item1 Then
                LstRet.Add(kvp.Key)
            End If
        Next
        ' Import names are sorted alphabetically; "AASHTO..." comes before "AGT...", because
        ' ordinal position 3 compares 'S' with 'T'.
        LstRet.Sort()
        Return LstRet
    End Function
    Public Function PntExportFilters() As List(Of String)
        Dim LstRet As New List(Of String)
        For Each kvp As KeyValuePair(Of String, SupExtBoolean.BooleanPair) In PntFiltDict()
            ' Item2 is the export flag; e.g. the Leica GSI entry (True, False) is skipped.
            If kvp.Value.Item2 Then
                LstRet.Add(kvp.Key)
            End If
        Next
        ' No Sort here, so export names keep the order the dictionary enumerates.
        Return LstRet
    End Function

    Public Function PntFileRead(ByVal FilNam As String) As List(Of SurveyPoint)
        ' Stays empty unless the import is valid, so a failed read gives the caller an empty list.
        Dim IrtRet As New List(Of SurveyPoint)
        Dim T3F As New PointFile
        T3F.Import(FilNam)
        If T3F.IsValid Then
            IrtRet = T3F.SurveyPoints
        End If
        T3F = Nothing
        Return IrtRet
    End Function
    Public Function PntFileWrite(ByVal FilNam As String, ByRef PntLst As List(Of SurveyPoint)) As Boolean
        Dim BlnRet As Boolean = False
        Dim T3F As New PointFile
        ' PointFile receives the caller's list reference; Export then works on it.
        T3F.SurveyPoints = PntLst

        ' The result is whatever Boolean Export reports; BlnRet's False default is always
        ' overwritten.
        BlnRet = T3F.Export(FilNam)

        T3F = Nothing

        Return BlnRet
    End Function

End Module
