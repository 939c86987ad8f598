''' <summary>
''' Keeps the grid file formats this program knows and whether each can be imported, exported or
''' both, then derives file-dialog filter lists from that table. Both list functions rebuild the
''' table on each call and read only its flags, so a format is added or switched by editing the
''' table alone. GrdOutputOption turns a chosen filter label back into a code that tells the three
''' *.grd variants apart. GridHeader holds the header fields of a grid, with fixed-width strings.
''' </summary>
Public Module GridSupport
    ''' <summary>
    ''' Exactly 21 characters, the same width as GridHeader.HdrStr.
    ''' </summary>
    Public Const GrdIds As String = "MapWorks Surface Grid"

    ''' <summary>
    ''' Item1 is read as "can import" and Item2 as "can export". Keys must be unique because Add
    ''' throws on a duplicate, which is why the two *.grd formats carry different labels.
    ''' </summary>
    Private Function GrdFiltDict() As SortedDictionary(Of String, SupExtBoolean.BooleanPair)
        Dim Fltr As New SortedDictionary(Of String, SupExtBoolean.BooleanPair)
        Fltr.Add("Carlson SurvCADD Grid (*.grd)", New SupExtBoolean.BooleanPair(True, True))
        Fltr.Add("Comma Separate ASCII (*.csv)", New SupExtBoolean.BooleanPair(False, True))
        Fltr.Add("Drawing Exchange File (*.dxf)", New SupExtBoolean.BooleanPair(False, True))
        Fltr.Add("ENVI Raster Band Interleaved (*.bil)", New SupExtBoolean.BooleanPair(True, True))
        Fltr.Add("Erdas Imagine Raster Image (*.img)", New SupExtBoolean.BooleanPair(True, True))
        Fltr.Add("ESRI ArcInfo Interchange File (*.e00)", New SupExtBoolean.BooleanPair(True, False))
        Fltr.Add("ESRI ArcView Ascii Grid (*.asc)", New SupExtBoolean.BooleanPair(True, True))
        Fltr.Add("ESRI ArcView Grid Float (*.flt)", New SupExtBoolean.BooleanPair(True, True))
        Fltr.Add("ESRI ArcGrid Floating Point (w001001.adf)", New SupExtBoolean.BooleanPair(True, False))
        Fltr.Add("GeoReferenced Tagged Image Format (*.tif)", New SupExtBoolean.BooleanPair(True, True))
        Fltr.Add("Grid Exchange File (*.gxf)", New SupExtBoolean.BooleanPair(True, True))
        Fltr.Add("MapWorks Surface Grid (*.msg)", New SupExtBoolean.BooleanPair(True, True))
        Fltr.Add("NGA Digital Terrain Elev Level 0 (*.dt0)", New SupExtBoolean.BooleanPair(True, False))
        Fltr.Add("NGA Digital Terrain Elev Level 1 (*.dt1)", New SupExtBoolean.BooleanPair(True, False))
        Fltr.Add("NGA Digital Terrain Elev Level 2 (*.dt2)", New SupExtBoolean.BooleanPair(True, False))
        Fltr.Add("SAGA Binary Grid (*.sdat)", New SupExtBoolean.BooleanPair(True, True))
        Fltr.Add("Surfer Ascii/Binary Grid (*.grd)", New SupExtBoolean.BooleanPair(True, True))
        Fltr.Add("USGS Digital Elevation Model (*.dem)", New SupExtBoolean.BooleanPair(True, False))
        Fltr.Add("VTP Binary Terrain (*.bt)", New SupExtBoolean.BooleanPair(True, True))
        Return Fltr
    End Function
    Public Function GrdImportFilters() As List(Of String)
        Dim Fltr As New List(Of String)
        For Each Kvp As KeyValuePair(Of String, SupExtBoolean.BooleanPair) In GrdFiltDict()
            ' Example: the ESRI interchange (*.e00) entry has Item1 True, so it appears here but
            ' not among the export filters.
            If Kvp.Value.Item1 Then Fltr.Add(Kvp.Key)
        Next
        Fltr.Sort()
        Return Fltr
    End Function

    Public Function GrdExportFilters() As List(Of String)
        Dim Fltr As New List(Of String)
        For Each Kvp As KeyValuePair(Of String, SupExtBoolean.BooleanPair) In GrdFiltDict()
            If Kvp.Value.Item2 Then Fltr.Add(Kvp.Key)
        Next
        ' No Sort here, so the order is the SortedDictionary's own key order.
        Return Fltr
    End Function

    ''' <summary>
    ''' Returns 0 for any label that does not name *.grd. The tests use ToUpper, so case does not
    ''' matter.
    ''' </summary>
    Public Function GrdOutputOption(FltStr As String) As Integer
        Dim OptInt As Integer = 0
        If FltStr.ToUpper.Contains("*.GRD") Then
            If FltStr.ToUpper.Contains("CARLSON") Then
                OptInt = 1
            ElseIf FltStr.ToUpper.Contains("ASCII") Then
                OptInt = 2
            Else
                OptInt = 3
            End If
        End If
        Return OptInt
    End Function
    ''' <summary>
    ''' VBFixedString sets the string widths that VB's FilePut and FileGet use, which gives the
    ''' record a fixed byte layout.
    ''' </summary>
    Public Structure GridHeader
        <VBFixedString(21)> Public HdrStr As String
        Public HdrVer As Short
        <VBFixedString(80)> Public DesStr As String
        Public PrjCod As Integer
        <VBFixedString(30)> Public CreNam As String
        Public DatTim As Date
        Public EasMin As Double
        Public NorMin As Double
        Public EasMax As Double
        Public NorMax As Double
        Public ElvMin As Double
        Public ElvMax As Double
        Public NumRow As Integer
        Public NumCol As Integer
        Public CelWid As Double
        Public CelHgt As Double
        Public Rotate As Double
        Public NulVal As Double
    End Structure
End Module
