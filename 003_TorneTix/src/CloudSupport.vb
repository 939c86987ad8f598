''' <summary>
''' Provides point-cloud helpers: a point record, a table of file-dialog format names with import
''' and export flags, text for LAS classification codes, extraction of the class bits, and
''' conversion of point colour. CldImportFilters and CldExportFilters both rebuild the table through
''' CldFiltDict on each call and keep names by its first or second flag. ClassValue yields 0 to 31,
''' and any value from it above 18 becomes "Undefined Class" in CldClassString.
''' </summary>
Public Module CloudSupport
    ''' <summary>
    ''' Members carry explicit values 0 to 5, so stored or compared integers keep their meaning if
    ''' members are reordered.
    ''' </summary>
    Public Enum FactorMode
        None = 0
        Add = 1
        Subtract = 2
        Multiply = 3
        Divide = 4
        Invert = 5
    End Enum

    Public Structure CloudPoint
        Public S As Byte
        Public X As Double
        Public Y As Double
        Public Z As Double
        Public I As Short
        Public C As Short
        Public R As Byte
        Public G As Byte
        Public B As Byte

        Public Sub New(ClsVal As Short, NorVal As Double, EasVal As Double, ElvVal As Double)

            ' A default or parameterless CloudPoint keeps S at 0, so S = 1 marks points built
            ' here; I, R, G and B stay 0.
            S = 1
            C = ClsVal
            ' Arguments arrive northing first, but X holds easting and Y northing, so callers must
            ' not pass X, Y in order.
            X = EasVal
            Y = NorVal
            Z = ElvVal

        End Sub

    End Structure

    ''' <summary>
    ''' The key is the dialog label; Item1 allows import and Item2 allows export. E57 and PCG are
    ''' import-only, and every other format allows both.
    ''' </summary>
    Private Function CldFiltDict() As SortedDictionary(Of String, SupExtBoolean.BooleanPair)

        Dim RetVal As New SortedDictionary(Of String, SupExtBoolean.BooleanPair)

        RetVal.Add("ASTM E57 Point Cloud (*.e57)", New SupExtBoolean.BooleanPair(True, False))
        RetVal.Add("Autodesk Point Cloud File (*.pcg)", New SupExtBoolean.BooleanPair(True, False))
        RetVal.Add("Comma Separated X,Y,Z Values (*.csv)", New SupExtBoolean.BooleanPair(True, True))
        RetVal.Add("Generic XYZ Mass Points (*.xyz)", New SupExtBoolean.BooleanPair(True, True))
        RetVal.Add("Generic XYZc Mass Points (*.xyzc)", New SupExtBoolean.BooleanPair(True, True))
        RetVal.Add("Generic XYZi Mass Points (*.xyzi)", New SupExtBoolean.BooleanPair(True, True))
        RetVal.Add("Leica Cyclone Point Scan (*.pts)", New SupExtBoolean.BooleanPair(True, True))
        RetVal.Add("Lidar Light Detection And Ranging (*.las)", New SupExtBoolean.BooleanPair(True, True))
        RetVal.Add("LasZip Compressed Lidar (*.laz)", New SupExtBoolean.BooleanPair(True, True))
        RetVal.Add("Mass Points Binary (*.mpb)", New SupExtBoolean.BooleanPair(True, True))
        RetVal.Add("Point Cloud Data Ascii (*.pcd)", New SupExtBoolean.BooleanPair(True, True))
        RetVal.Add("Topcon Point Cloud File (*.cl3)", New SupExtBoolean.BooleanPair(True, True))

        Return RetVal

    End Function

    Public Function CldImportFilters() As List(Of String)

        Dim RetVal As New List(Of String)

        For Each fltKVP As KeyValuePair(Of String, SupExtBoolean.BooleanPair) In CldFiltDict()

            If fltKVP.Value.Item1 Then RetVal.Add(fltKVP.Key)

        Next

        RetVal.Sort()

        Return RetVal

    End Function

    Public Function CldExportFilters() As List(Of String)

        Dim RetVal As New List(Of String)

        For Each fltKVP As KeyValuePair(Of String, SupExtBoolean.BooleanPair) In CldFiltDict()

            If fltKVP.Value.Item2 Then RetVal.Add(fltKVP.Key)

        Next

        ' No sort is applied here; the order is the SortedDictionary's key order.
        Return RetVal

    End Function

    ''' <summary>
    ''' Codes 0 to 18 follow the LAS point classification table; any other byte gives "Undefined
    ''' Class".
    ''' </summary>
    Public Function CldClassString(ClaNum As Byte) As String

        Dim RetVal As String = ""

        Select Case ClaNum

            Case 0
                RetVal = "Created, never classified"

            Case 1
                RetVal = "Unclassified"

            Case 2
                RetVal = "Ground"

            Case 3
                RetVal = "Low vegetation"

            Case 4
                RetVal = "Medium vegetation"

            Case 5
                RetVal = "High vegetation"

            Case 6
                RetVal = "Buildings"

            Case 7
                RetVal = "Low point"

            Case 8
                RetVal = "Model key point"

            Case 9
                RetVal = "Water"

            Case 10
                RetVal = "Rail"

            Case 11
                RetVal = "Road Surface"

            Case 12
                RetVal = "Reserved"

            Case 13
                RetVal = "Wire - Guard (Shield)"

            Case 14
                RetVal = "Wire - Conductor (Phase)"

            Case 15
                RetVal = "Transmission Tower"

            Case 16
                RetVal = "Wire-Structure Connector (Insulator)"

            Case 17
                RetVal = "Bridge Deck"

            Case 18
                RetVal = "High Noise"

            Case Else
                RetVal = "Undefined Class"

        End Select

        Return RetVal

    End Function

    Public Function ClassValue(BitCod As Byte) As Byte

        Dim RetVal As Byte = 0
        ' BitArray index 0 is the least significant bit of the byte.
        Dim BitArr As New BitArray(New Byte() {BitCod})

        ' Only bits 0 to 4 are summed, like BitCod And 31. The upper three bits, which LAS point
        ' formats 0 to 5 use as flags, are dropped. For example, 194 (bits 1, 6 and 7) returns 2.
        If BitArr(0) Then RetVal += 1
        If BitArr(1) Then RetVal += 2
        If BitArr(2) Then RetVal += 4
        If BitArr(3) Then RetVal += 8
        If BitArr(4) Then RetVal += 16

        Return RetVal

    End Function

    ''' <summary>
    ''' The point is passed ByRef to avoid copying the structure and is not modified.
    ''' </summary>
    Public Function CloudColor(ByRef ChkRec As CloudPoint) As Color

        ' Alpha is fixed at 255, so the colour is always opaque.
        Return Color.FromArgb(255, ChkRec.R, ChkRec.G, ChkRec.B)

    End Function

End Module
