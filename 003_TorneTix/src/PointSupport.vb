''' <summary>
''' Maps point-file format descriptions to import and export capability flags, and wraps a PointFile
''' object to read or write lists of survey points. Both filter functions rebuild the same table on
''' each call and keep only the entries whose matching flag is set. The import list is sorted
''' alphabetically, while the export list is left in the order the dictionary enumerates it. Reading
''' yields an empty list when the imported file is not valid, and writing reports whatever Export
''' returns.
''' </summary>
Public Module PointSupport

    ''' <summary>
    ''' Each key is a dialog-style description with its extension in parentheses. Item1 of the pair
    ''' marks import support and Item2 marks export support. Keys must be distinct because
    ''' Dictionary.Add throws on a duplicate, which is why the two *.crd formats use different
    ''' descriptions.
    ''' </summary>
    Private Function PntFiltDict() As Dictionary(Of String, SupExtBoolean.BooleanPair)
        Dim Dct As New Dictionary(Of String, SupExtBoolean.BooleanPair)
        Dct.Add("AASHTO SDMS Calculated File (*.cal)", New SupExtBoolean.BooleanPair(True, True))
        Dct.Add("ASCII Data File (*.dat)", New SupExtBoolean.BooleanPair(True, True))
        Dct.Add("ASCII Text File (*.asc)", New SupExtBoolean.BooleanPair(True, True))
        Dct.Add("ASCII Text File (*.txt)", New SupExtBoolean.BooleanPair(True, True))
        Dct.Add("AGT ProCogo File (*.cgo)", New SupExtBoolean.BooleanPair(True, False))
        Dct.Add("AGT ProCogo Database (*.cgx)", New SupExtBoolean.BooleanPair(True, False))
        Dct.Add("Autodesk Land Desktop Database (*.mdb)", New SupExtBoolean.BooleanPair(True, False))
        Dct.Add("Autodesk Uploadable File (*.auf)", New SupExtBoolean.BooleanPair(True, True))
        Dct.Add("Carlson Survey/SurvCADD File (*.crd)", New SupExtBoolean.BooleanPair(True, True))
        Dct.Add("C&G Survey Coordinates (*.crd)", New SupExtBoolean.BooleanPair(True, False))
        Dct.Add("Comma Separated Values (*.csv)", New SupExtBoolean.BooleanPair(True, False))
        Dct.Add("CivilSoft Coordinates (*.pro)", New SupExtBoolean.BooleanPair(True, True))
        Dct.Add("dBase Database File (*.dbf)", New SupExtBoolean.BooleanPair(False, True))
        Dct.Add("Drawing Exchange File (*.dxf)", New SupExtBoolean.BooleanPair(False, True))
        Dct.Add("Drawing Script File (*.scr)", New SupExtBoolean.BooleanPair(False, True))
        Dct.Add("ESRI Shape File (*.shp)", New SupExtBoolean.BooleanPair(False, True))
        Dct.Add("Extensible Markup Language (*.xml)", New SupExtBoolean.BooleanPair(False, True))
        Dct.Add("Leica GSI Coordinates (*.gsi)", New SupExtBoolean.BooleanPair(True, False))
        Dct.Add("Microsoft Excel OpenXML Spreadsheet (*.xlsx)", New SupExtBoolean.BooleanPair(True, True))
        Dct.Add("MinePro Loop Coordinates (*.lup)", New SupExtBoolean.BooleanPair(True, False))
        Dct.Add("Simplicity Point File (*.zak)", New SupExtBoolean.BooleanPair(True, False))
        Dct.Add("Trimble JOB XML Export (*.jxl)", New SupExtBoolean.BooleanPair(True, False))
        Dct.Add("Tripod Data Systems CR5 File (*.cr5)", New SupExtBoolean.BooleanPair(True, True))
        Dct.Add("Tripod Data Systems TDS File (*.tds)", New SupExtBoolean.BooleanPair(True, False))
        Return Dct
    End Function

    Public Function PntImportFilters() As List(Of String)
        Dim TypLst As New List(Of String)
        For Each Kvp As KeyValuePair(Of String, SupExtBoolean.BooleanPair) In PntFiltDict()
            If Kvp.Value.Item1 Then
                TypLst.Add(Kvp.Key)
            End If
        Next
        ' Sorting means the import list is ordered by description, not by table order; for
        ' example, "AGT ProCogo File" comes before "ASCII Data File".
        TypLst.Sort()
        Return TypLst
    End Function

    Public Function PntExportFilters() As List(Of String)
        Dim TypLst As New List(Of String)
        For Each Kvp As KeyValuePair(Of String, SupExtBoolean.BooleanPair) In PntFiltDict()
            ' No sort is applied after this loop, unlike the import list.
            If Kvp.Value.Item2 Then
                TypLst.Add(Kvp.Key)
            End If
        Next
        Return TypLst
    End Function

    Public Function PntFileRead(ByVal FilNam As String) As List(Of SurveyPoint)
        Dim PntFil As PointFile
        Dim PntLst As New List(Of SurveyPoint)
        PntFil = New PointFile
        PntFil.Import(FilNam)
        ' When Import leaves the file invalid, the caller gets the empty list created above, never
        ' Nothing.
        If PntFil.IsValid Then
            PntLst = PntFil.SurveyPoints
        End If
        PntFil = Nothing
        Return PntLst
    End Function

    Public Function PntFileWrite(ByVal FilNam As String, ByRef PntLst As List(Of SurveyPoint)) As Boolean
        Dim PntFil As PointFile
        Dim RetBln As Boolean = False
        PntFil = New PointFile
        PntFil.SurveyPoints = PntLst
        ' This code never reassigns PntLst, so the caller's variable still refers to the same list
        ' after the call.
        RetBln = PntFil.Export(FilNam)
        PntFil = Nothing
        Return RetBln
    End Function

End Module
