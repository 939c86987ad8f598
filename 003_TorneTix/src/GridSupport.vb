''' <summary>
''' Keeps one table of grid file formats, each flagged for whether it can be imported and whether it
''' can be exported, and builds dialog filter lists from it. A chosen filter string is mapped to a
''' numeric output option, with three different *.grd formats told apart by text. The module also
''' defines the fixed-length header record and identifying text for MapWorks Surface Grid files.
''' </summary>
Public Module GridSupport


    ''' <summary>
    ''' Builds a new table on every call, keyed by the filter description, so callers never share or
    ''' change it. The first flag marks import support and the second marks export support; for
    ''' example, "*.e00" is (True, False), so it is import only. The two *.grd entries need distinct
    ''' descriptions because adding a duplicate key throws.
    ''' </summary>
    Private Function GrdFiltDict() As SortedDictionary(Of String, BooleanPair)
        GrdFiltDict = New SortedDictionary(Of String, BooleanPair)
        With GrdFiltDict
            .Add("Carlson SurvCADD Grid (*.grd)", New BooleanPair(True, True))
            .Add("Comma Separate ASCII (*.csv)", New BooleanPair(False, True))
            .Add("Drawing Exchange File (*.dxf)", New BooleanPair(False, True))
            .Add("ENVI Raster Band Interleaved (*.bil)", New BooleanPair(True, True))
            .Add("Erdas Imagine Raster Image (*.img)", New BooleanPair(True, True))
            .Add("ESRI ArcInfo Interchange File (*.e00)", New BooleanPair(True, False))
            .Add("ESRI ArcView Ascii Grid (*.asc)", New BooleanPair(True, True))
            .Add("ESRI ArcView Grid Float (*.flt)", New BooleanPair(True, True))
            .Add("ESRI ArcGrid Floating Point (w001001.adf)", New BooleanPair(True, False))
            .Add("GeoReferenced Tagged Image Format (*.tif)", New BooleanPair(True, True))
            .Add("Grid Exchange File (*.gxf)", New BooleanPair(True, True))
            .Add("MapWorks Surface Grid (*.msg)", New BooleanPair(True, True))
            .Add("NGA Digital Terrain Elev Level 0 (*.dt0)", New BooleanPair(True, False))
            .Add("NGA Digital Terrain Elev Level 1 (*.dt1)", New BooleanPair(True, False))
            .Add("NGA Digital Terrain Elev Level 2 (*.dt2)", New BooleanPair(True, False))
            .Add("SAGA Binary Grid (*.sdat)", New BooleanPair(True, True))
            .Add("Surfer Ascii/Binary Grid (*.grd)", New BooleanPair(True, True))
            .Add("USGS Digital Elevation Model (*.dem)", New BooleanPair(True, False))
            .Add("VTP Binary Terrain (*.bt)", New BooleanPair(True, True))
        End With
    End Function

    ''' <summary>
    ''' Keeps every format whose import flag is set. The list comes out in key order, as read from
    ''' the sorted table and sorted again.
    ''' </summary>
    Public Function GrdImportFilters() As List(Of String)
        Dim K As KeyValuePair(Of String, BooleanPair)

        GrdImportFilters = New List(Of String)
        For Each K In GrdFiltDict()
            If K.Value.Item1 Then
                GrdImportFilters.Add(K.Key)
            End If
        Next
        GrdImportFilters.Sort()
    End Function

    ''' <summary>
    ''' Keeps every format whose export flag is set, in the table's key order.
    ''' </summary>
    Public Function GrdExportFilters() As List(Of String)
        Dim K As KeyValuePair(Of String, BooleanPair)

        GrdExportFilters = New List(Of String)
        For Each K In GrdFiltDict()
            If K.Value.Item2 Then
                GrdExportFilters.Add(K.Key)
            End If
        Next
    End Function

    ''' <summary>
    ''' Matching ignores case. "Surfer Ascii/Binary Grid (*.grd)" contains "*.GRD" and "ASCII" but
    ''' not "CARLSON", so it gives 2. A string without "*.grd" gives 0, and any other *.grd string
    ''' gives 3.
    ''' </summary>
    Public Function GrdOutputOption(ByVal FltStr As String) As Integer
        GrdOutputOption = 0
        If FltStr.ToUpper.Contains("*.GRD") Then
            If FltStr.ToUpper.Contains("CARLSON") Then
                GrdOutputOption = 1
            ElseIf FltStr.ToUpper.Contains("ASCII") Then
                GrdOutputOption = 2
            Else
                GrdOutputOption = 3
            End If
        End If
    End Function

    ''' <summary>
    ''' This text is exactly 21 characters long, the same as the fixed width of HdrStr. It also
    ''' begins the MapWorks filter description.
    ''' </summary>
    Public Const GrdIds As String = "MapWorks Surface Grid"

    ''' <summary>
    ''' The VBFixedString widths keep each string field a set length when the record is read or
    ''' written with VB file I/O.
    ''' </summary>
    Public Structure GridHeader
        <VBFixedString(21)> Public HdrStr As String  'Header string "MapWorks Surface Grid"
        Public HdrVer As Short          'Header version number
        <VBFixedString(80)> Public DesStr As String  'User description
        Public PrjCod As Integer        'Project Code
        <VBFixedString(30)> Public CreNam As String  'Creator Name
        Public DatTim As Date           'Creation Date and Time
        Public EasMin As Double         'Minimum Easting
        Public NorMin As Double         'Minimum Northing
        Public EasMax As Double         'Maximum Easting
        Public NorMax As Double         'Maximum Northing
        Public ElvMin As Double         'Minimum Elevation
        Public ElvMax As Double         'Maximum Elevation
        Public NumRow As Integer        'Number of rows
        Public NumCol As Integer        'Number of columns
        Public CelWid As Double         'Cell width (Easting) in meters
        Public CelHgt As Double         'Cell height (Northing) in meters
        Public Rotate As Double         'Rotation (degrees) about NorthWest corner
        Public NulVal As Double         'NULL value
    End Structure

End Module
