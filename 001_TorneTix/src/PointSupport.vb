' Lists the point file formats offered for import and export, and reads or writes survey points
' through PointFile. PntFiltDict is the one table of formats: each filter description maps to a
' pair whose first flag marks import support and whose second marks export support.
' PntImportFilters and PntExportFilters each filter that table by one flag. PntFileRead and
' PntFileWrite hand a file name to a new PointFile and move the point list in or out.
Imports Autodesk.AutoCAD.Geometry

Public Module PointSupport

#Region "Point File Methods"

    ''' <summary>
    ''' Built anew on each call. Keys are the full filter descriptions, so the two formats that both
    ''' use *.crd remain separate entries with their own flags.
    ''' </summary>
    Private Function PntFiltDict() As Dictionary(Of String, SupExtBoolean.BooleanPair)

        Return New Dictionary(Of String, SupExtBoolean.BooleanPair) From {
            {"AASHTO SDMS Calculated File (*.cal)", New SupExtBoolean.BooleanPair(True, True)},
            {"ASCII Data File (*.dat)", New SupExtBoolean.BooleanPair(True, True)},
            {"ASCII Text File (*.asc)", New SupExtBoolean.BooleanPair(True, True)},
            {"ASCII Text File (*.txt)", New SupExtBoolean.BooleanPair(True, True)},
            {"AGT ProCogo File (*.cgo)", New SupExtBoolean.BooleanPair(True, False)},
            {"AGT ProCogo Database (*.cgx)", New SupExtBoolean.BooleanPair(True, False)},
            {"Autodesk Land Desktop Database (*.mdb)", New SupExtBoolean.BooleanPair(True, False)},
            {"Autodesk Uploadable File (*.auf)", New SupExtBoolean.BooleanPair(True, True)},
            {"Carlson Survey/SurvCADD File (*.crd)", New SupExtBoolean.BooleanPair(True, True)},
            {"C&G Survey Coordinates (*.crd)", New SupExtBoolean.BooleanPair(True, False)},
            {"Comma Separated Values (*.csv)", New SupExtBoolean.BooleanPair(True, False)},
            {"CivilSoft Coordinates (*.pro)", New SupExtBoolean.BooleanPair(True, True)},
            {"dBase Database File (*.dbf)", New SupExtBoolean.BooleanPair(False, True)},
            {"Drawing Exchange File (*.dxf)", New SupExtBoolean.BooleanPair(False, True)},
            {"Drawing Script File (*.scr)", New SupExtBoolean.BooleanPair(False, True)},
            {"ESRI Shape File (*.shp)", New SupExtBoolean.BooleanPair(False, True)},
            {"Extensible Markup Language (*.xml)", New SupExtBoolean.BooleanPair(False, True)},
            {"Leica GSI Coordinates (*.gsi)", New SupExtBoolean.BooleanPair(True, False)},
            {"Microsoft Excel OpenXML Spreadsheet (*.xlsx)", New SupExtBoolean.BooleanPair(True, True)},
            {"MinePro Loop Coordinates (*.lup)", New SupExtBoolean.BooleanPair(True, False)},
            {"Simplicity Point File (*.zak)", New SupExtBoolean.BooleanPair(True, False)},
            {"Trimble JOB XML Export (*.jxl)", New SupExtBoolean.BooleanPair(True, False)},
            {"Tripod Data Systems CR5 File (*.cr5)", New SupExtBoolean.BooleanPair(True, True)},
            {"Tripod Data Systems TDS File (*.tds)", New SupExtBoolean.BooleanPair(True, False)}
        }

    End Function

    ''' <summary>
    ''' Returns the descriptions whose import flag (Item1) is True, sorted alphabetically; e.g. "AGT
    ''' ProCogo File (*.cgo)" is included but "dBase Database File (*.dbf)" is not.
    ''' </summary>
    Public Function PntImportFilters() As List(Of String)

        Dim FltStr As List(Of String) = New List(Of String)
        For Each FltKvp As KeyValuePair(Of String, SupExtBoolean.BooleanPair) In PntFiltDict()
            If FltKvp.Value.Item1 = True Then FltStr.Add(FltKvp.Key)
        Next

        FltStr.Sort()
        Return FltStr

    End Function

    ''' <summary>
    ''' Returns the descriptions whose export flag (Item2) is True, unsorted, so they come out in
    ''' the dictionary's enumeration order rather than alphabetically.
    ''' </summary>
    Public Function PntExportFilters() As List(Of String)

        Dim FltStr As List(Of String) = New List(Of String)
        For Each FltKvp As KeyValuePair(Of String, SupExtBoolean.BooleanPair) In PntFiltDict()
            If FltKvp.Value.Item2 = True Then FltStr.Add(FltKvp.Key)
        Next

        Return FltStr

    End Function

    ''' <summary>
    ''' Returns the points PointFile loaded, or an empty list when IsValid reports False after
    ''' Import.
    ''' </summary>
    Public Function PntFileRead(ByVal FilNam As String) As List(Of SurveyPoint)

        '  Read points from a point file.
        '  Procedures: PointFile.Import.
        ' --------------------------------

        Dim PntLst As List(Of SurveyPoint) = New List(Of SurveyPoint)
        Dim PntFil As PointFile = New PointFile

        PntFil.Import(FilNam)
        If PntFil.IsValid = True Then PntLst = PntFil.SurveyPoints
        PntFil = Nothing

        Return PntLst

    End Function

    ''' <summary>
    ''' Hands the caller's list to a new PointFile and returns whatever Export reports; PntLst is
    ''' passed ByRef but is only read here, never reassigned.
    ''' </summary>
    Public Function PntFileWrite(ByVal FilNam As String, ByRef PntLst As List(Of SurveyPoint)) As Boolean

        '  Write points to a point file.
        '  Procedures: PointFile.Export.
        ' -------------------------------

        Dim Reply As Boolean = False

        Dim PntFil As PointFile = New PointFile
        PntFil.SurveyPoints = PntLst

        Reply = PntFil.Export(FilNam)

        Return Reply

    End Function

#End Region

End Module
