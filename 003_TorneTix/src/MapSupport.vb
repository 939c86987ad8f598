''' <summary>
''' Supplies the file-filter strings for map import and export dialogs. A private table, rebuilt on
''' each call, maps each dialog-style description to a pair of flags, and each public function keeps
''' the entries whose flag is set: the first for import, the second for export.
''' </summary>
Public Module MapSupport

    ''' <summary>
    ''' A SortedDictionary returns keys in sorted order, and Add throws ArgumentException on a
    ''' repeated description, so each key must be unique.
    ''' </summary>
    Private Function MapFiltDict() As SortedDictionary(Of String, BooleanPair)

        Dim MapFiltLst As New SortedDictionary(Of String, BooleanPair)

        MapFiltLst.Add("Autodesk Breakline File (*.flt)", New BooleanPair(True, True))
        MapFiltLst.Add("Carlson SurvCADD Polyline File (*.pln)", New BooleanPair(True, True))
        MapFiltLst.Add("ContourGPS Export File (*.csv)", New BooleanPair(True, False))
        MapFiltLst.Add("ESRI Generate Polyline File (*.ung;*.lf)", New BooleanPair(True, True))
        MapFiltLst.Add("ESRI Shape File (*.shp)", New BooleanPair(True, True))
        MapFiltLst.Add("GeoJSON Open Standard (*.geojson)", New BooleanPair(True, True))
        MapFiltLst.Add("Geography Markup Language Format (*.gml)", New BooleanPair(True, True))
        MapFiltLst.Add("Golden Software Blanking/Boundary (*.bln)", New BooleanPair(True, True))
        MapFiltLst.Add("GPS Exchange Format (*.gpx)", New BooleanPair(True, True))
        MapFiltLst.Add("Keyhole Markup Language (*.kml;*.kmz)", New BooleanPair(True, False))
        MapFiltLst.Add("LandXML Industry Consortium (*.xml)", New BooleanPair(True, False))
        MapFiltLst.Add("MapInfo Data Interchange Format (*.mif)", New BooleanPair(True, False))
        MapFiltLst.Add("MapInfo Data Primary Format (*.tab)", New BooleanPair(True, False))
        MapFiltLst.Add("Moss/MX Genio String Format (*.gen;*.inp;*.mos)", New BooleanPair(True, True))
        MapFiltLst.Add("Norwegian SOSI Spatial Info (*.sos)", New BooleanPair(True, False))
        MapFiltLst.Add("NovaPoint Survey Data File (*.kof)", New BooleanPair(True, False))
        MapFiltLst.Add("NovaPoint TenTable Ascii File (*.tit)", New BooleanPair(True, False))
        MapFiltLst.Add("Open Street Maps Files (*.osm)", New BooleanPair(True, True))
        MapFiltLst.Add("Ordnance Survey MasterMap Zip (*.gz)", New BooleanPair(True, False))
        MapFiltLst.Add("USGS Digital Line Graph (*.dlg;*.opt)", New BooleanPair(True, False))
        ' These two entries are added only while a debugger is attached.
        If Debugger.IsAttached Then
            MapFiltLst.Add("NovaPoint Point Ascii File (*.lin)", New BooleanPair(True, False))
            MapFiltLst.Add("NovaPoint Horz Alignment Ascii (*.nyl)", New BooleanPair(True, False))
        End If
        If AppGdlExi Then
        End If
        Return MapFiltLst

    End Function

    Public Function MapImportFilters() As Generic.List(Of String)
        Dim RetLst As New List(Of String)
        For Each FilPrp As KeyValuePair(Of String, BooleanPair) In MapFiltDict()
            ' Item1 is read as the import flag; every pair here is created with True as its first
            ' value.
            If FilPrp.Value.Item1 Then
                RetLst.Add(FilPrp.Key)
            End If
        Next
        RetLst.Sort()
        Return RetLst
    End Function

    Public Function MapExportFilters() As Generic.List(Of String)
        Dim RetLst As New List(Of String)
        For Each FilPrp As KeyValuePair(Of String, BooleanPair) In MapFiltDict()
            ' Item2 selects export entries; no sort is applied here, so they come in the
            ' dictionary's sorted key order.
            If FilPrp.Value.Item2 Then
                RetLst.Add(FilPrp.Key)
            End If
        Next
        Return RetLst
    End Function

End Module
