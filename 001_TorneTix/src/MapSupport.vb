Option Explicit On
Option Infer Off
Option Strict On

Imports System.IO
Imports System.Text
Imports System.Drawing

Imports System.Xml
Imports System.Reflection

Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports System.Windows.Forms

Public Module MapSupport
  '
  ' Return a list of filters supported by the import command structure
  '
  Private Function MapFiltDict() As SortedDictionary(Of String, SupExtBoolean.BooleanPair)

    ' Each key is the file-dialog filter text, with multiple extensions separated by semicolons.
    ' Item1 marks import support and Item2 marks export support. Add throws ArgumentException on
    ' a duplicate key, so every description must be unique.
    Dim MapImp As New SortedDictionary(Of String, SupExtBoolean.BooleanPair)
    '
    ' Bring in the filters from the GDAL Assist since most of the commands
    ' that are used for the AutoCAD 2.0 read and write program are also
    ' available with the GDAL Assist.
    '
    MapImp.Add("Autodesk Breakline File (*.flt)", New SupExtBoolean.BooleanPair(True, True))
    MapImp.Add("Carlson SurvCADD Polyline File (*.pln)", New SupExtBoolean.BooleanPair(True, True))
    MapImp.Add("ContourGPS Export File (*.csv)", New SupExtBoolean.BooleanPair(True, False))
    MapImp.Add("ESRI Generate Polyline File (*.ung;*.lf)", New SupExtBoolean.BooleanPair(True, True))
    MapImp.Add("ESRI Shape File (*.shp)", New SupExtBoolean.BooleanPair(True, True))
    MapImp.Add("GeoJSON Open Standard (*.geojson)", New SupExtBoolean.BooleanPair(True, True))
    MapImp.Add("Geography Markup Language Format (*.gml)", New SupExtBoolean.BooleanPair(True, True))
    MapImp.Add("Golden Software Blanking/Boundary (*.bln)", New SupExtBoolean.BooleanPair(True, True))
    MapImp.Add("GPS Exchange Format (*.gpx)", New SupExtBoolean.BooleanPair(True, True))
    MapImp.Add("Keyhole Markup Language (*.kml;*.kmz)", New SupExtBoolean.BooleanPair(True, False))
    MapImp.Add("LandXML Industry Consortium (*.xml)", New SupExtBoolean.BooleanPair(True, False))
    MapImp.Add("MapInfo Data Interchange Format (*.mif)", New SupExtBoolean.BooleanPair(True, False))
    MapImp.Add("MapInfo Data Primary Format (*.tab)", New SupExtBoolean.BooleanPair(True, False))
    MapImp.Add("Moss/MX Genio String Format (*.gen;*.inp;*.mos)", New SupExtBoolean.BooleanPair(True, True))
    MapImp.Add("Norwegian SOSI Spatial Info (*.sos)", New SupExtBoolean.BooleanPair(True, False))
    MapImp.Add("NovaPoint Survey Data File (*.kof)", New SupExtBoolean.BooleanPair(True, False))
    MapImp.Add("NovaPoint TenTable Ascii File (*.tit)", New SupExtBoolean.BooleanPair(True, False))
    MapImp.Add("Open Street Maps Files (*.osm)", New SupExtBoolean.BooleanPair(True, True))
    MapImp.Add("Ordnance Survey MasterMap Zip (*.gz)", New SupExtBoolean.BooleanPair(True, False))
    MapImp.Add("USGS Digital Line Graph (*.dlg;*.opt)", New SupExtBoolean.BooleanPair(True, False))

    ' These two import-only entries appear only while a debugger is attached.
    If Debugger.IsAttached Then

      MapImp.Add("NovaPoint Point Ascii File (*.lin)", New SupExtBoolean.BooleanPair(True, False))
      MapImp.Add("NovaPoint Horz Alignment Ascii (*.nyl)", New SupExtBoolean.BooleanPair(True, False))

    End If

    Dim Exe As String = AppSupport.AppGdlExi
    '
    ' Return the completed filter list, along with usage information
    '
    Return MapImp

  End Function

  '
  ' Return the list of import filters
  '
  Public Function MapImportFilters() As List(Of String)

    Dim MapImp As New List(Of String)
    '
    ' Iterate throough the public filters and add the ook
    '
    For Each Itm As KeyValuePair(Of String, SupExtBoolean.BooleanPair) In MapFiltDict()
      ' Only entries flagged for import are listed.
      If Itm.Value.Item1 Then MapImp.Add(Itm.Key)
    Next
    '
    ' Return a sorted list of filters
    '
    MapImp.Sort()
    Return MapImp

  End Function

  ''' <summary>
  ''' This lists only entries whose Item2 flag is set, in the dictionary's key order. The list is
  ''' rebuilt from MapFiltDict on every call.
  ''' </summary>
  Public Function MapExportFilters() As List(Of String)

    Dim MapImp As New List(Of String)
    '
    ' Iterate throough the public filters and add the ook
    '
    For Each Itm As KeyValuePair(Of String, SupExtBoolean.BooleanPair) In MapFiltDict()
      If Itm.Value.Item2 Then MapImp.Add(Itm.Key)
    Next
    '
    ' Return the list of filters
    '
    Return MapImp

  End Function

End Module
