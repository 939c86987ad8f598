''' <summary>
''' Each format maps to a pair of flags: the first says whether it can be imported, the second
''' whether it can be exported.
''' </summary>
Public Module GridSupport

    ''' <summary>
    ''' Smart Import/Export Dialog Support
    ''' Item1 index = Import Ok?
    ''' Item2 index = Export Ok?
    ''' </summary>
    Private Function GrdFiltDict() As SortedDictionary(Of String, SupExtBoolean.BooleanPair)
        ' The dictionary is rebuilt on every call, and its keys come out in default
        ' string-comparer order.
        Dim dict As New SortedDictionary(Of String, SupExtBoolean.BooleanPair)

        ' Add throws on a duplicate key. The Carlson and Surfer filters share *.grd and differ
        ' only in their text, which GrdOutputOption relies on.
        dict.Add("Carlson SurvCADD Grid (*.grd)", New SupExtBoolean.BooleanPair(True, True))
        ' Export only; its text contains "ASCII" but not "*.grd", so GrdOutputOption returns 0
        ' for it.
        dict.Add("Comma Separate ASCII (*.csv)", New SupExtBoolean.BooleanPair(False, True))
        dict.Add("Drawing Exchange File (*.dxf)", New SupExtBoolean.BooleanPair(False, True))
        dict.Add("ENVI Raster Band Interleaved (*.bil)", New SupExtBoolean.BooleanPair(True, True))
        dict.Add("Erdas Imagine Raster Image (*.img)", New SupExtBoolean.BooleanPair(True, True))
        ' Import only, like the other (True, False) entries.
        dict.Add("ESRI ArcInfo Interchange File (*.e00)", New SupExtBoolean.BooleanPair(True, False))
        dict.Add("ESRI ArcView Ascii Grid (*.asc)", New SupExtBoolean.BooleanPair(True, True))
        dict.Add("ESRI ArcView Grid Float (*.flt)", New SupExtBoolean.BooleanPair(True, True))
        dict.Add("ESRI ArcGrid Floating Point (w001001.adf)", New SupExtBoolean.BooleanPair(True, False))
        dict.Add("GeoReferenced Tagged Image Format (*.tif)", New SupExtBoolean.BooleanPair(True, True))
        dict.Add("Grid Exchange File (*.gxf)", New SupExtBoolean.BooleanPair(True, True))
        dict.Add("MapWorks Surface Grid (*.msg)", New SupExtBoolean.BooleanPair(True, True))
        dict.Add("NGA Digital Terrain Elev Level 0 (*.dt0)", New SupExtBoolean.BooleanPair(True, False))
        dict.Add("NGA Digital Terrain Elev Level 1 (*.dt1)", New SupExtBoolean.BooleanPair(True, False))
        dict.Add("NGA Digital Terrain Elev Level 2 (*.dt2)", New SupExtBoolean.BooleanPair(True, False))
        dict.Add("SAGA Binary Grid (*.sdat)", New SupExtBoolean.BooleanPair(True, True))
        dict.Add("Surfer Ascii/Binary Grid (*.grd)", New SupExtBoolean.BooleanPair(True, True))
        dict.Add("USGS Digital Elevation Model (*.dem)", New SupExtBoolean.BooleanPair(True, False))
        dict.Add("VTP Binary Terrain (*.bt)", New SupExtBoolean.BooleanPair(True, True))

        Return dict
    End Function

    Public Function GrdImportFilters() As List(Of String)
        Dim xil As New List(Of String)
        For Each pair As KeyValuePair(Of String, SupExtBoolean.BooleanPair) In GrdFiltDict()
            If pair.Value.Item1 Then xil.Add(pair.Key)
        Next
        ' List.Sort uses the same default comparer as the dictionary, so the order matches the
        ' export list.
        xil.Sort()
        Return xil
    End Function

    Public Function GrdExportFilters() As List(Of String)
        Dim xol As New List(Of String)
        For Each pair As KeyValuePair(Of String, SupExtBoolean.BooleanPair) In GrdFiltDict()
            If pair.Value.Item2 Then xol.Add(pair.Key)
        Next
        ' Not resorted; it keeps the dictionary's key order.
        Return xol
    End Function

    Public Function GrdOutputOption(FltStr As String) As Integer

        'Object: Return Output Option For Save File Dialog Operations

        '1 = NewCarlsonGrid; 2 = OldCarlsonGrid; 3 = NotCarlsonGrid; 0 = NotGridType

        Dim outTyp As Integer = 0
        ' The *.GRD test comes first, so non-grid filters that mention Carlson or ASCII still
        ' return 0. A null FltStr throws here.
        If FltStr.ToUpper.Contains("*.GRD") Then
            ' Carlson is tested before ASCII. The Carlson filter gives 1, and the Surfer
            ' "Ascii/Binary" filter gives 2.
            If FltStr.ToUpper.Contains("CARLSON") Then
                outTyp = 1
            ElseIf FltStr.ToUpper.Contains("ASCII") Then
                outTyp = 2
            Else
                ' A *.grd filter with neither word gives 3.
                outTyp = 3
            End If
        End If
        Return outTyp

    End Function


#Region "Carlson Grid Tools"

    ''' <summary>
    ''' Carlson Grid Header
    ''' </summary>
    Public Structure GridHeader

        ''' <summary>
        ''' Carlson Grid Header Identifier
        ''' </summary>
        <VBFixedString(21)> Public HdrStr As String

        ''' <summary>
        ''' Header Version Number
        ''' </summary>
        Public HdrVer As Short

        ''' <summary>
        ''' Grid Description
        ''' </summary>
        <VBFixedString(80)> Public DesStr As String

        ''' <summary>
        ''' Projection Code
        ''' </summary>
        Public PrjCod As Integer

        ''' <summary>
        ''' Grid Creator Program and Version Number
        ''' </summary>
        <VBFixedString(30)> Public CreNam As String

        ''' <summary>
        ''' Date and Time Grid Created 
        ''' </summary>
        Public DatTim As DateTime

        ''' <summary>
        ''' Grid Minimum Eastings
        ''' </summary>
        Public EasMin As Double

        ''' <summary>
        ''' Grid Minimum Northings
        ''' </summary>
        Public NorMin As Double

        ''' <summary>
        ''' Grid Maximum Eastings
        ''' </summary>
        Public EasMax As Double

        ''' <summary>
        ''' Grid Maximum Northings
        ''' </summary>
        Public NorMax As Double

        ''' <summary>
        ''' Minimum Elevation
        ''' </summary>
        Public ElvMin As Double

        ''' <summary>
        ''' Maximum Elevation
        ''' </summary>
        Public ElvMax As Double

        ''' <summary>
        ''' Number of Rows in the Grid
        ''' </summary>
        Public NumRow As Integer

        ''' <summary>
        ''' Number of Columns in the Grid
        ''' </summary>
        Public NumCol As Integer

        ''' <summary>
        ''' Cell Widths Eastings
        ''' </summary>
        Public CelWid As Double

        ''' <summary>
        ''' Cell Widths Northings
        ''' </summary>
        Public CelHgt As Double

        ''' <summary>
        ''' Grid Rotation Angle
        ''' </summary>
        Public Rotate As Double

        ''' <summary>
        ''' Grid Null Marker at Empty Cell Value
        ''' </summary>
        Public NulVal As Double

    End Structure

    ''' <summary>
    ''' This equals the MapWorks filter text without its "(*.msg)" suffix.
    ''' </summary>
    Public Const GrdIds As String = "MapWorks Surface Grid"

#End Region 'Carlson Grid Tools

End Module
