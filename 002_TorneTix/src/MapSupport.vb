' Supplies the lists of map file formats offered for import and export, each entry being a display
' label that includes its file patterns. A single private table pairs each label with two flags.
' The import list takes entries whose first flag is set and sorts them, while the export list
' takes those whose second flag is set. Two further formats are added only while a debugger is
' attached.
Option Strict On

Imports System.Text

Public Module MapSupport


	''' <summary>
	''' Add throws on a repeated label, so each label must be unique; the first flag of each pair
	''' marks import and the second export, as the two public functions read them.
	''' </summary>
	Private Function MapFiltDict() As SortedDictionary(Of String, BooleanPair)
		Dim _RetDic As New SortedDictionary(Of String, BooleanPair)
		If True Then _RetDic.Add("Autodesk Breakline File (*.flt)", New BooleanPair(True, True))
		If True Then _RetDic.Add("Carlson SurvCADD Polyline File (*.pln)", New BooleanPair(True, True))
		If True Then _RetDic.Add("ContourGPS Export File (*.csv)", New BooleanPair(True, False))
		If True Then _RetDic.Add("ESRI Generate Polyline File (*.ung;*.lf)", New BooleanPair(True, True))
		If True Then _RetDic.Add("ESRI Shape File (*.shp)", New BooleanPair(True, True))
		If True Then _RetDic.Add("GeoJSON Open Standard (*.geojson)", New BooleanPair(True, True))
		If True Then _RetDic.Add("Geography Markup Language Format (*.gml)", New BooleanPair(True, True))
		If True Then _RetDic.Add("Golden Software Blanking/Boundary (*.bln)", New BooleanPair(True, True))
		If True Then _RetDic.Add("GPS Exchange Format (*.gpx)", New BooleanPair(True, True))
		' Entries whose second flag is False, such as this one, are offered for import only.
		If True Then _RetDic.Add("Keyhole Markup Language (*.kml;*.kmz)", New BooleanPair(True, False))
		If True Then _RetDic.Add("LandXML Industry Consortium (*.xml)", New BooleanPair(True, False))
		If True Then _RetDic.Add("MapInfo Data Interchange Format (*.mif)", New BooleanPair(True, False))
		If True Then _RetDic.Add("MapInfo Data Primary Format (*.tab)", New BooleanPair(True, False))
		If True Then _RetDic.Add("Moss/MX Genio String Format (*.gen;*.inp;*.mos)", New BooleanPair(True, True))
		If True Then _RetDic.Add("Norwegian SOSI Spatial Info (*.sos)", New BooleanPair(True, False))
		If True Then _RetDic.Add("NovaPoint Survey Data File (*.kof)", New BooleanPair(True, False))
		If True Then _RetDic.Add("NovaPoint TenTable Ascii File (*.tit)", New BooleanPair(True, False))
		If True Then _RetDic.Add("Open Street Maps Files (*.osm)", New BooleanPair(True, True))
		If True Then _RetDic.Add("Ordnance Survey MasterMap Zip (*.gz)", New BooleanPair(True, False))
		If True Then _RetDic.Add("USGS Digital Line Graph (*.dlg;*.opt)", New BooleanPair(True, False))
		'
		'
		If Diagnostics.Debugger.IsAttached Then _RetDic.Add("NovaPoint Point Ascii File (*.lin)", New BooleanPair(True, False))
		If Diagnostics.Debugger.IsAttached Then _RetDic.Add("NovaPoint Horz Alignment Ascii (*.nyl)", New BooleanPair(True, False))
		'
		'
		If AppGdlExi Then
		End If
		'
		'
		Return _RetDic
	End Function
	'
	'
	Public Function MapImportFilters() As List(Of String)
		Dim _RetVar As New List(Of String)
		' Each call rebuilds the table, so the debugger check is evaluated anew every time a list
		' is requested.
		For Each MapKvp As KeyValuePair(Of String, BooleanPair) In MapFiltDict()
			If MapKvp.Value.Item1 Then _RetVar.Add(MapKvp.Key)
		Next
		' The dictionary already yields labels in default string order, so this sort applies the
		' same ordering again.
		_RetVar.Sort()
		Return _RetVar
	End Function
	'
	Public Function MapExportFilters() As List(Of String)
		Dim _RetVar As New List(Of String)
		For Each MapKvp As KeyValuePair(Of String, BooleanPair) In MapFiltDict()
			If MapKvp.Value.Item2 Then _RetVar.Add(MapKvp.Key)
		Next
		' The export list keeps the dictionary's key order without a further sort.
		Return _RetVar
	End Function
End Module
