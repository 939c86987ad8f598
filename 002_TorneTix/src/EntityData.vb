' Reads, writes, copies and removes attribute data on drawing entities in three stores: extended
' data under one registered application name, Map object data tables, and AEC property sets. Every
' public function takes a key made of a two-letter type code, one separator character and a name.
' Characters 0–1 pick the store ("XD", "OD" or "PS"), and the text from index 3 on names the
' application, table or property set definition. GetTables produces these keys, and GetData and
' SetData exchange a case-insensitive field-to-string dictionary for one key. CopyData chains
' those three, while DataTable and GetFields work across many entities. Objects are opened with
' ObjectId.GetObject, so callers need an open transaction on the active database. Option Strict
' Off lets late-bound members such as FldDef.Name and implicit string conversions compile.
Option Strict Off
Imports System.Collections.Specialized
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.Gis.Map
Imports Autodesk.Gis.Map.ObjectData
Imports Autodesk.Gis.Map.Utilities
Imports MapConstants = Autodesk.Gis.Map.Constants
Imports Autodesk.Aec.PropertyData.DatabaseServices

Public Module EntityData

    ''' <summary>
    ''' Registered application name under which this module's extended data is stored; each entry is
    ''' an ASCII string "field¦value", for example "Owner¦Smith".
    ''' </summary>
    Private XdaNam As String = "DSMW_XDATA"

    'Copies all datastructures from the source to the target
    Public Function CopyData(ByVal SrcOid As ObjectId, ByVal TarOid As ObjectId) As Boolean

        Dim bCopyData As Boolean = False

        'Determn all tables (OD/XD/PS) linked with the source
        Dim sDatKeys As List(Of String) = GetTables(SrcOid)

        ' With a valid source id, GetTables returns keys only for stores that hold data on the
        ' source, so the target receives XD, OD and PS data in that order and nothing for empty
        ' stores. SetData replaces the target's XdaNam entries and its records in each OD table,
        ' so this overwrites rather than merges.
        For Each sDatKey As String In sDatKeys

            'Get the dictionary with key/value pairs
            Dim DatDic As Dictionary(Of String, String) = GetData(SrcOid, sDatKey)

            'Set the dictionary with key/value pairs
            SetData(TarOid, sDatKey, DatDic)

        Next sDatKey

        ' The flag is set once the loop ends, whatever each SetData call returned.
        bCopyData = True

        Return bCopyData

    End Function

    'Creates data table from OD or XD information
    Public Function DataTable(ByVal DatKey As String, _
                              ByVal OidLst As List(Of ObjectId)) As System.Data.DataTable

        'Initiate table
        Dim dTbl As System.Data.DataTable = New System.Data.DataTable()

        'Determine type
        Dim DatTyp As String = DatKey.Substring(0, 2)
        ' For a key such as "OD¦Parcels" this gives DatTyp "OD" and DatNam "Parcels". The
        ' character at index 2 is skipped whatever it is, and a key shorter than three characters
        ' makes Substring throw.
        Dim DatNam As String = DatKey.Substring(3)

        'Add field for objectid
        dTbl.Columns.Add("_ObjectID_", GetType(ObjectId))

        'Analyse data type
        Select Case DatTyp

            ' XD columns are not known in advance. Rows are built in a clone that starts with only
            ' the _ObjectID_ column and gains a String column the first time any entity shows a
            ' new field name.
            Case "XD"

                'Analyse fields
                Dim dTblXD As System.Data.DataTable = dTbl.Clone()

                'Extract data
                For Each Oid In OidLst

                    'Get the entity
                    Dim Ent As Entity = Oid.GetObject(0)

                    'Get xdata
                    Dim ResBuff1 As Object = Ent.GetXDataForApplication(XdaNam)
                    ' Entities without extended data under XdaNam get no row, so the table can
                    ' have fewer rows than OidLst has ids.
                    If ResBuff1 Is Nothing Then Continue For

                    'Get all data into an array
                    Dim ArrOld As Array = Ent.GetXDataForApplication(XdaNam).AsArray()

                    'Fill if possible
                    If ArrOld.Length > 0 Then

                        'Add new row
                        Dim DatRow As DataRow = dTblXD.Rows.Add()

                        'Add field for objectid
                        DatRow.Item("_ObjectID_") = Oid

                        'Check if field exists
                        For Each ObjDatVal As Object In ArrOld

                            'Convert value
                            Dim ArrDatVal As TypedValue = CType(ObjDatVal, TypedValue)

                            'Only string
                            If ArrDatVal.TypeCode = DxfCode.ExtendedDataAsciiString Then

                                'Get field and value
                                Dim ArrDatStr As String = ArrDatVal.Value
                                ' The entry is split at the first separator only: "Owner¦Smith"
                                ' gives field "Owner" and value "Smith", and "Note¦a¦b" gives
                                ' value "a¦b". DatPos > 0 skips strings without a separator (-1)
                                ' and strings that start with one, which would have an empty field
                                ' name.
                                Dim DatPos As Integer = ArrDatStr.IndexOf("¦")
                                If DatPos > 0 Then

                                    'Extract data
                                    Dim ArrDatFld As String = ArrDatStr.Substring(0, DatPos)
                                    Dim ArrDatVar As String = ArrDatStr.Substring(DatPos + 1)

                                    'Add field if necessary
                                    If dTblXD.Columns.Contains(ArrDatFld) = False Then dTblXD.Columns.Add(ArrDatFld, GetType(String))

                                    'Add value
                                    DatRow.Item(ArrDatFld) = ArrDatVar

                                End If

                            End If

                        Next

                    End If

                Next

                'Validate fields
                dTbl = SupExtDataTable.FieldAnalyze(dTblXD)
                ' dTbl now refers to the table returned by FieldAnalyze, so the name is set on
                ' that result, and the working table dTblXD is emptied afterwards.
                dTbl.TableName = DatNam

                'Clear data
                dTblXD.Clear()

            ' Unlike XD, the OD columns come from the table definition before any object is read,
            ' so a field appears even when no object holds a value for it. Progress is bumped once
            ' per id in OidLst.
            Case "OD"

                'Set progress editor
                SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Extracting", OidLst.Count)

                'Copy all data into one table
                Dim MapApp As MapApplication = HostMapApplicationServices.Application

                'Get the table and field definitions
                Dim ODTab As Autodesk.Gis.Map.ObjectData.Table = MapApp.ActiveProject.ODTables(DatNam)
                Dim ODFlds As Autodesk.Gis.Map.ObjectData.FieldDefinitions = ODTab.FieldDefinitions

                'Set fields for table
                For i As Integer = 0 To ODFlds.Count - 1
                    ' Character, Point and UnknownType fields become String columns, Integer
                    ' fields become Integer columns and Real fields become Double columns; a field
                    ' of any other type gets no column.
                    Dim ODFld As FieldDefinition = ODFlds.Item(i)
                    Select Case ODFld.Type
                        Case MapConstants.DataType.Character
                            dTbl.Columns.Add(ODFld.Name, GetType(String))
                        Case MapConstants.DataType.Integer
                            dTbl.Columns.Add(ODFld.Name, GetType(Integer))
                        Case MapConstants.DataType.Point
                            dTbl.Columns.Add(ODFld.Name, GetType(String))
                        Case MapConstants.DataType.Real
                            dTbl.Columns.Add(ODFld.Name, GetType(Double))
                        Case MapConstants.DataType.UnknownType
                            dTbl.Columns.Add(ODFld.Name, GetType(String))
                    End Select
                Next

                'Copy data per object
                For Each Oid In OidLst

                    'Get all records in the table by object id
                    Dim ODRecs As Records = ODTab.GetObjectTableRecords(0, Oid, MapConstants.OpenMode.OpenForRead, True)
                    ' Only objects with at least one record get a row. When an object has several
                    ' records, the same row is overwritten field by field, so the last record read
                    ' wins.
                    If ODRecs.Count > 0 Then

                        'Add new row
                        Dim TarRow As DataRow = dTbl.Rows.Add()

                        'Add field for objectid
                        TarRow.Item("_ObjectID_") = Oid

                        'Get field values
                        For Each ODRec As Record In ODRecs
                            ' Record values are matched to field definitions by index, so value
                            ' ODFldNum is written under the name of definition ODFldNum. Values
                            ' whose type is none of the four handled ones are not written and stay
                            ' DBNull.
                            For ODFldNum As Integer = 0 To ODRec.Count - 1
                                Dim ODFldVal As MapValue = ODRec.Item(ODFldNum)
                                Dim ODFld As FieldDefinition = ODFlds.Item(ODFldNum)
                                Select Case ODFldVal.Type
                                    Case MapConstants.DataType.Character
                                        TarRow(ODFld.Name) = ODFldVal.StrValue
                                    Case MapConstants.DataType.Integer
                                        TarRow(ODFld.Name) = ODFldVal.Int32Value
                                    Case MapConstants.DataType.Point
                                        TarRow(ODFld.Name) = ODFldVal.Point.ToString.Replace("(", "").Replace(")", "")
                                    Case MapConstants.DataType.Real
                                        TarRow(ODFld.Name) = ODFldVal.DoubleValue.ToString()
                                End Select
                            Next
                        Next
                    End If
                    ' Records are released here for each object because this block does not wrap
                    ' them in Using.
                    ODRecs.Dispose()

                    'Bump up progress editor
                    SupExtEditor.ProgressBump(SupExtEditor.ActEdt)

                Next

                'Stop progress editor
                SupExtEditor.ProgressStop(SupExtEditor.ActEdt)

                'Validate fields
                dTbl.TableName = DatNam

            ' PS columns come from the named property set definition. Every object in OidLst gets
            ' a row, and one without that property set has only _ObjectID_ filled.
            Case "PS"

                'Analyse fields
                Dim PsDic As DictionaryPropertySetDefinitions = New DictionaryPropertySetDefinitions(SupExtDatabase.ActDbs())
                ' The definition is looked up by DatNam in the property set definition dictionary
                ' of the active database.
                Dim PscId As ObjectId = PsDic.GetAt(DatNam)
                Dim PscDef As PropertySetDefinition = PscId.GetObject(OpenMode.ForRead)
                ' Text, Integer, Real and TrueFalse properties get typed columns, others a text column.
                For Each PscItm As PropertyDefinition In PscDef.Definitions
                    Select Case PscItm.DataType
                        Case Autodesk.Aec.PropertyData.DataType.Text
                            dTbl.Columns.Add(PscItm.Name, GetType(String))
                        Case Autodesk.Aec.PropertyData.DataType.Integer
                            dTbl.Columns.Add(PscItm.Name, GetType(Integer))
                        Case Autodesk.Aec.PropertyData.DataType.Real
                            dTbl.Columns.Add(PscItm.Name, GetType(Double))
                        Case Autodesk.Aec.PropertyData.DataType.TrueFalse
                            dTbl.Columns.Add(PscItm.Name, GetType(Boolean))
                        Case Else
                            dTbl.Columns.Add(PscItm.Name, GetType(String))
                    End Select
                Next

                'Copy data per object
                For Each Oid In OidLst

                    'Get object
                    Dim Ent As Entity = Oid.GetObject(OpenMode.ForRead)

                    'Add new row
                    Dim TarRow As DataRow = dTbl.Rows.Add()

                    'Add field for objectid
                    TarRow.Item("_ObjectID_") = Oid

                    'Get all defined property sets of the object entity
                    For Each PssOid As ObjectId In PropertyDataServices.GetPropertySets(Ent)

                        'Get property set, properties and values
                        Dim Pss As PropertySet = PssOid.GetObject(OpenMode.ForRead)
                        ' Only property sets built from the definition named DatNam feed this row;
                        ' any other set on the same entity is skipped.
                        Dim PssDefId As ObjectId = Pss.PropertySetDefinition
                        Dim PssDef As PropertySetDefinition = PssDefId.GetObject(OpenMode.ForRead)
                        If PssDef.Name <> DatNam Then Continue For
                        Dim PscDat As PropertySetDataCollection = Pss.PropertySetData

                        'Convert to dictionary
                        For i As Integer = 0 To PscDat.Count - 1
                            ' Definitions and data are paired by index i, and each value is turned
                            ' into text with ToString before it is stored in the typed column.
                            Dim FldDef As Object = PssDef.Definitions(i)
                            Dim FldDat = PscDat.Item(i)
                            Dim FldVal As String = FldDat.GetData.ToString
                            TarRow.Item(FldDef.Name) = FldVal
                        Next

                    Next

                Next

                'Validate fields
                dTbl.TableName = DatNam

        End Select

        'Return table
        Return dTbl
    End Function

    'Retreives key/value from extended data
    Public Function GetData(ByVal EntOid As ObjectId, _
                            ByVal DatKey As String) As Dictionary(Of String, String)

        'Initiate data dictionary
        Dim DatDic As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        'Get the object
        Dim Ent As Entity
        Ent = EntOid.GetObject(OpenMode.ForRead)

        'Determine type
        Dim DatTyp As String = DatKey.Substring(0, 2)
        ' Same key layout as in DataTable. For XD keys DatNam is not used here, and entries are
        ' always read from XdaNam.
        Dim DatNam As String = DatKey.Substring(3)

        'Analyse data type
        Select Case DatTyp

            Case "XD"

                'Get xdata
                Dim ResBuff1 As Object = Ent.GetXDataForApplication(XdaNam)
                ' Without extended data under XdaNam, the result is an empty dictionary rather
                ' than Nothing.
                If ResBuff1 Is Nothing Then Exit Select

                'Get all data into an array
                Dim ArrOld As Array = Ent.GetXDataForApplication(XdaNam).AsArray()

                'Fill if possible
                If ArrOld.Length > 0 Then
                    For Each ObjDatVal As Object In ArrOld

                        'Convert value
                        Dim ArrDatVal As TypedValue = CType(ObjDatVal, TypedValue)

                        'Only string
                        If ArrDatVal.TypeCode = DxfCode.ExtendedDataAsciiString Then

                            'Get field and value
                            Dim ArrDatStr As String = ArrDatVal.Value
                            Dim DatPos As Integer = ArrDatStr.IndexOf("¦")
                            ' Same split as in DataTable. Because the dictionary ignores case, a
                            ' later entry whose field name differs only in case from an earlier
                            ' one is dropped, so the first value wins.
                            If DatPos > 0 Then

                                'Extract data
                                Dim ArrDatFld As String = ArrDatStr.Substring(0, DatPos)
                                Dim ArrDatVar As String = ArrDatStr.Substring(DatPos + 1)

                                'Add if new
                                If DatDic.ContainsKey(ArrDatFld) = False Then DatDic.Add(ArrDatFld, ArrDatVar)

                            End If

                        End If

                    Next
                End If

            ' Every field of every record for this entity is turned into a string keyed by the OD
            ' field name.
            Case "OD"

                'Extracts all data per OD structure
                Using MapApp As MapApplication = HostMapApplicationServices.Application
                    Using ODTab As Autodesk.Gis.Map.ObjectData.Table = MapApp.ActiveProject.ODTables(DatNam)
                        Using ODRecs As Records = ODTab.GetObjectTableRecords(0, EntOid, MapConstants.OpenMode.OpenForRead, True)
                            If ODRecs.Count > 0 Then
                                Using ODFlds As Autodesk.Gis.Map.ObjectData.FieldDefinitions = ODTab.FieldDefinitions
                                    For Each ODRec As Record In ODRecs
                                        For ODFldNum As Integer = 0 To ODRec.Count - 1
                                            ' A value whose type is none of the four handled ones
                                            ' is stored as an empty string.
                                            Dim ValStr As String = ""
                                            Dim ODFldVal As MapValue = ODRec.Item(ODFldNum)
                                            Using ODFld As FieldDefinition = ODFlds.Item(ODFldNum)
                                                Select Case ODFldVal.Type
                                                    Case MapConstants.DataType.Character
                                                        ValStr = ODFldVal.StrValue
                                                    Case MapConstants.DataType.Integer
                                                        ValStr = ODFldVal.Int32Value.ToString
                                                    Case MapConstants.DataType.Point
                                                        ' Point text here comes from
                                                        ' SupExtPoint3d.ToStringXYZ, whereas DataTable
                                                        ' strips the parentheses from the point's ToString
                                                        ' text.
                                                        ValStr = SupExtPoint3d.ToStringXYZ(ODFldVal.Point, "")
                                                    Case MapConstants.DataType.Real
                                                        ValStr = ODFldVal.DoubleValue.ToString()
                                                End Select
                                                ' With more than one record in this table, a
                                                ' later record's value replaces an earlier one.
                                                DatDic(ODFld.Name) = ValStr
                                            End Using
                                        Next
                                    Next
                                End Using
                            End If
                        End Using
                    End Using
                End Using

            Case "PS"

                'Get all defined property sets of the object entity
                For Each PssOid As ObjectId In PropertyDataServices.GetPropertySets(Ent)

                    'Get property set, properties and values
                    Dim Pss As PropertySet = PssOid.GetObject(OpenMode.ForRead)
                    Dim PscId = Pss.PropertySetDefinition
                    Dim PscDef As PropertySetDefinition = PscId.GetObject(OpenMode.ForRead)
                    Dim PscDat As PropertySetDataCollection = Pss.PropertySetData

                    'Convert to dictionary
                    For i As Integer = 0 To PscDat.Count - 1
                        ' The i-th definition is paired with the i-th data item by position.
                        ' FldDef is typed Object, so Name is resolved at run time.
                        Dim FldDef As Object = PscDef.Definitions.Item(i)
                        Dim FldDat = PscDat.Item(i)
                        Dim FldVal As String = FldDat.GetData.ToString
                        ' Values from every attached property set go into one dictionary. For the same
                        ' property name in two sets the first value is kept.
                        If DatDic.ContainsKey(FldDef.Name) = False Then DatDic.Add(FldDef.Name, FldVal)
                    Next

                Next

        End Select

        'Return data-dictionary
        Return DatDic

    End Function

    'Gets all datafields starting at XD key
    Public Function GetFields(ByVal DatKey As String) As List(Of String)

        'Initiate list
        Dim DatLst As List(Of String) = New List(Of String)

        'Determine type
        Dim DatTyp As String = DatKey.Substring(0, 2)
        ' Field names are collected without reading a single given entity: XD scans the whole
        ' drawing, while OD and PS read the table or set definition.
        Dim DatNam As String = DatKey.Substring(3)

        Select Case DatTyp

            Case "XD"

                'Create filter
                Dim flt As List(Of TypedValue) = New List(Of TypedValue)
                ' The XD filter uses DatNam as the application name. For keys built by GetTables
                ' ("XD¦" & XdaNam), that selects the same entities the rest of the module writes
                ' to.
                flt.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, DatNam))
                Dim fltsel As New SelectionFilter(flt.ToArray)

                'Retrieve the whole selection-set
                Dim SelSet As PromptSelectionResult = SupExtEditor.ActEdt.SelectAll(New SelectionFilter(flt.ToArray))

                'Get data form first found
                If Not SelSet.Value Is Nothing Then

                    'Process all found entities
                    For Each OidCrn As ObjectId In SelSet.Value.GetObjectIds()

                        'Get entity
                        Dim Ent As Entity = OidCrn.GetObject(OpenMode.ForRead)

                        'Get all data into an array
                        Dim ArrOld As Array = Ent.GetXDataForApplication(DatNam).AsArray()

                        'Fill if possible
                        If ArrOld.Length > 0 Then
                            ' The result is the union of field names over all selected entities,
                            ' in order of first appearance. For example, entity A with Owner and
                            ' Area and entity B with Area and Use give Owner, Area, Use.
                            ' List.Contains compares with case, so names differing only in case
                            ' are listed separately.
                            For Each ObjDatVal As Object In ArrOld

                                'Convert value
                                Dim ArrDatVal As TypedValue = CType(ObjDatVal, TypedValue)

                                'Only string
                                If ArrDatVal.TypeCode = DxfCode.ExtendedDataAsciiString Then

                                    'Get field and value
                                    Dim ArrDatStr As String = ArrDatVal.Value
                                    Dim DatPos As Integer = ArrDatStr.IndexOf("¦")
                                    If DatPos > 0 Then

                                        'Extract data
                                        Dim ArrDatFld As String = ArrDatStr.Substring(0, DatPos)
                                        If DatLst.Contains(ArrDatFld) = False Then DatLst.Add(ArrDatFld)

                                    End If

                                End If

                            Next
                        End If

                    Next

                End If

                'Extract all data per OD structure
            Case "OD"

                'Copy all data into one table
                Using MapApp As MapApplication = HostMapApplicationServices.Application

                    'Get the table and field definitions
                    Using ODTab As Autodesk.Gis.Map.ObjectData.Table = MapApp.ActiveProject.ODTables(DatNam)
                        ' OD names come from the table definition in index order. Null names are
                        ' skipped and repeated names are kept out.
                        Using ODFlds As Autodesk.Gis.Map.ObjectData.FieldDefinitions = ODTab.FieldDefinitions

                            'Set fields for table
                            For i As Integer = 0 To ODFlds.Count - 1
                                Using ODFld As FieldDefinition = ODFlds.Item(i)
                                    If ODFld.Name Is Nothing = False Then
                                        If DatLst.Contains(ODFld.Name) = False Then DatLst.Add(ODFld.Name)
                                    End If
                                End Using
                            Next

                        End Using
                    End Using
                End Using

            Case "PS"

                'Analyse fields
                Dim PsDic As DictionaryPropertySetDefinitions = New DictionaryPropertySetDefinitions(SupExtDatabase.ActDbs())
                Dim PscId As ObjectId = PsDic.GetAt(DatNam)
                Dim PscDef As PropertySetDefinition = PscId.GetObject(OpenMode.ForRead)
                ' PS names are added in the definition's order without a duplicate check.
                For Each PscItm As PropertyDefinition In PscDef.Definitions
                    DatLst.Add(PscItm.Name)
                Next

        End Select

        ' For an unknown type code the list comes back empty.
        Return DatLst

    End Function

    'Retreives all data structures linked with the entity
    Public Function GetTables(ByVal EntOid As ObjectId) As List(Of String)

        'Initiate list
        Dim DatLst As List(Of String) = New List(Of String)

        'Check XD
        Dim Dbs As Database = SupExtDatabase.ActDbs()
        ' With an invalid id, such as ObjectId.Null, the keys describe the drawing as a whole;
        ' with a valid id, only stores holding data on that entity are listed. Keys are added in
        ' the order XD, OD, PS. The XD key is considered only when XdaNam is registered in the
        ' database's RegApp table.
        Dim XdaDic As RegAppTable = Dbs.RegAppTableId.GetObject(OpenMode.ForRead)
        If XdaDic.Has(XdaNam) = True Then

            'If no entity is provided, check if XDA in the entities is being used
            If EntOid.IsValid = False Then

                'Create filter
                Dim flt As List(Of TypedValue) = New List(Of TypedValue)
                ' SelectAll with a filter on the application name returns a null Value when no
                ' entity matches, so the XD key is added only when at least one entity carries
                ' that data.
                flt.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, XdaNam))
                Dim fltsel As New SelectionFilter(flt.ToArray)

                'Retrieve the whole selection-set
                Dim SelSet As PromptSelectionResult = SupExtEditor.ActEdt.SelectAll(New SelectionFilter(flt.ToArray))

                'Add key if found
                If Not SelSet.Value Is Nothing Then DatLst.Add("XD¦" & XdaNam)

            Else

                'Get the entity
                Dim Ent As Entity = EntOid.GetObject(OpenMode.ForRead)

                'Get xdata
                Dim ResBuff1 As Object = Ent.GetXDataForApplication(XdaNam)
                ' Any XdaNam entry on the entity counts, even one holding only empty field values.
                If ResBuff1 Is Nothing = False Then DatLst.Add("XD¦" & XdaNam)

            End If

        End If

        'Copy all data into one table
        Using MapApp As MapApplication = HostMapApplicationServices.Application

            'Process all OD tables
            Dim ODTabs As StringCollection = MapApp.ActiveProject.ODTables.GetTableNames

            'Add all tables if no object is selected
            If EntOid.IsValid = False Then
                ' Without an entity, every OD table of the active project is listed, whether or
                ' not any object has records in it.
                For Each DatNam As String In ODTabs
                    DatLst.Add("OD¦" & DatNam)
                Next
            Else

                'Add table if data is found
                For Each DatNam As String In ODTabs
                    Dim ODTab As Autodesk.Gis.Map.ObjectData.Table = MapApp.ActiveProject.ODTables(DatNam)
                    Using ODRecs As Records = ODTab.GetObjectTableRecords(0, EntOid, MapConstants.OpenMode.OpenForRead, True)
                        ' A table is listed only when it holds at least one record for this
                        ' entity.
                        If ODRecs.Count > 0 Then DatLst.Add("OD¦" & DatNam)
                    End Using
                Next
            End If

        End Using

        'Analyse fields
        If EntOid.IsValid = False Then

            ' Without an entity, PS keys come from the definition dictionary's NamesInUse; with
            ' one, they come from the sets actually attached to it.
            Dim PsDic As DictionaryPropertySetDefinitions = New DictionaryPropertySetDefinitions(SupExtDatabase.ActDbs())
            For Each PscNam As String In PsDic.NamesInUse
                DatLst.Add("PS¦" & PscNam)
            Next

            'Check each entity if table is linked
        Else

            'Get the entity
            Dim Ent As Entity = EntOid.GetObject(OpenMode.ForRead)

            'Get all defined property sets of the object entity
            For Each PssOid As ObjectId In PropertyDataServices.GetPropertySets(Ent)

                'Get property set, properties and values
                Dim Pss As PropertySet = PssOid.GetObject(OpenMode.ForRead)
                Dim FldDic As Dictionary(Of String, String) = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                Dim PscId As ObjectId = Pss.PropertySetDefinition
                Dim PscDef As PropertySetDefinition = PscId.GetObject(OpenMode.ForRead)
                Dim PscDat As PropertySetDataCollection = Pss.PropertySetData

                'Convert to dictionary
                For i As Integer = 0 To PscDat.Count - 1
                    Dim FldDef As PropertyDefinition = PscDef.Definitions(i)
                    Dim FldDat = PscDat.Item(i)
                    Dim FldVal As String = FldDat.GetData.ToString
                    FldDic.Add(FldDef.Name, FldVal)
                Next

                ' One PS key is added for each attached set, using the name of its definition.
                DatLst.Add("PS¦" & PscDef.Name)

            Next

        End If

        'Return table list
        Return DatLst

    End Function

    'Initializes the XData for the entity
    Public Function Initialize(ByVal EntOid As ObjectId, _
                               ByVal DatKey As String) As Boolean

        'Set return value
        Dim bInit As Boolean = False

        'Get the object
        Dim Ent As Entity
        ' Initialize adds an empty structure only when the entity has none yet for the store, so
        ' existing data is left as it is.
        Ent = EntOid.GetObject(OpenMode.ForWrite)

        'Determine type
        Dim DatTyp As String = DatKey.Substring(0, 2)
        Dim DatNam As String = DatKey.Substring(3)

        'Analyse data type
        Select Case DatTyp

            Case "XD"

                'Validate if XDa has been set-up
                Dim ResBuff1 As Object = Ent.GetXDataForApplication(XdaNam)
                ' Only an entity without XdaNam data is initialised here. This is the only branch
                ' that sets the return value to True; OD and PS leave it False even when they
                ' attach something.
                If ResBuff1 Is Nothing = True Then

                    'Add DXAD if nedessary
                    SupExtDatabase.RegAppAdd(SupExtDatabase.ActDbs(), XdaNam)

                    'Create empty dictionary
                    Dim XdaLst As List(Of String) = GetFields(DatKey)

                    'Add record
                    Using XdaDat As ResultBuffer = New ResultBuffer()
                        ' Extended data must begin with the registered application name, which is
                        ' why RegAppAdd runs first. Then each field name GetFields finds anywhere
                        ' in the drawing is added with an empty value.
                        XdaDat.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, XdaNam))

                        'Add empty fields
                        For Each XdaFld As String In XdaLst
                            ' A field "Owner" becomes "Owner¦". GetData and DataTable still read
                            ' it, because the separator lies past index 0, and they yield an empty
                            ' string value.
                            Dim XdaVar As String = XdaFld & "¦" & ""
                            XdaDat.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, XdaVar))
                        Next

                        'Update xdata
                        If Ent.IsWriteEnabled = False Then Ent.UpgradeOpen()
                        Ent.XData = XdaDat

                        'Set flag
                        bInit = True
                    End Using

                End If

            Case "OD"

                'Add OD if necessary
                Using MapApp As MapApplication = HostMapApplicationServices.Application
                    Using ODTab As Autodesk.Gis.Map.ObjectData.Table = MapApp.ActiveProject.ODTables(DatNam)
                        Using ODRecs As Records = ODTab.GetObjectTableRecords(0, EntOid, MapConstants.OpenMode.OpenForWrite, True)
                            ' A record is added only when the entity has none in this table.
                            ' InitRecord prepares the new record from the table before AddRecord
                            ' attaches it to the entity.
                            If ODRecs.Count = 0 Then
                                Using Rec As Record = Autodesk.Gis.Map.ObjectData.Record.Create()
                                    ODTab.InitRecord(Rec)
                                    ODTab.AddRecord(Rec, EntOid)
                                End Using
                            End If
                        End Using
                    End Using
                End Using

            Case "PS"

                'Add PsDat if necessary
                Dim PscDic As DictionaryPropertySetDefinitions = New DictionaryPropertySetDefinitions(SupExtDatabase.ActDbs())
                ' The definition is attached only when it exists in the dictionary and the entity
                ' has no property set at all; an entity that already carries any set is left
                ' unchanged.
                If PscDic.Has(DatNam, SupExtEditor.ActTrn) = True Then

                    'Retrieve propertyset
                    Dim PscId As ObjectId = PscDic.GetAt(DatNam)

                    'Attach propertyset if necessary
                    Dim PssGet As ObjectIdCollection = PropertyDataServices.GetPropertySets(Ent)
                    If PssGet.Count = 0 Then PropertyDataServices.AddPropertySet(Ent, PscId)

                End If

        End Select

        'Return value
        Return bInit

    End Function

    'Clears the extended data
    Public Function Remove(ByVal EntOid As ObjectId, _
                           ByVal DatKey As String) As Boolean

        'Set return value
        Dim bRemove As Boolean = False

        'Determine type
        Dim DatTyp As String = DatKey.Substring(0, 2)
        ' The key is parsed and the entity opened for write before the store type is checked, for
        ' every type code.
        Dim DatNam As String = DatKey.Substring(3)

        'Get the object
        Dim Ent As Entity
        Ent = EntOid.GetObject(OpenMode.ForWrite)

        'Analyse data type
        Select Case DatTyp

            ' A buffer holding only the application name removes the field entries stored under
            ' XdaNam on this entity. This branch reports True even when there was nothing to
            ' remove.
            Case "XD"

                'Validate if XDa has been set-up
                Ent.XData = New ResultBuffer(New TypedValue() {(New TypedValue(DxfCode.ExtendedDataRegAppName, XdaNam))})

                'Set flag
                bRemove = True

                'Extracts all data per OD structure
            Case "OD"
                ' The enumerator is advanced once per record and RemoveRecord is called at each
                ' step, so the loop runs as many times as the entity has records in this table.
                ' The flag becomes True only when there was at least one.
                Dim MapApp As MapApplication = HostMapApplicationServices.Application
                Dim ODTab As Autodesk.Gis.Map.ObjectData.Table = MapApp.ActiveProject.ODTables(DatNam)
                Dim ODRecs As Records = ODTab.GetObjectTableRecords(0, Ent.ObjectId, MapConstants.OpenMode.OpenForWrite, True)
                If ODRecs.Count > 0 Then
                    Dim ODEnum As IEnumerator = ODRecs.GetEnumerator()
                    While ODEnum.MoveNext()
                        ODRecs.RemoveRecord()
                    End While
                    bRemove = True
                End If
                ODRecs.Dispose()

            ' Every property set attached to the entity is erased, whatever its definition name,
            ' so DatNam plays no part here; the flag stays False.
            Case "PS"

                'Get all defined property sets of the object entity
                For Each PssOid As ObjectId In PropertyDataServices.GetPropertySets(Ent)

                    'Erase the PropertySet 
                    Dim Pss As PropertySet = PssOid.GetObject(OpenMode.ForWrite)
                    Pss.Erase()

                Next

                'Set flag
                bRemove = False

        End Select

        'Return value
        Return bRemove

    End Function

    'Sets key/value in extended data
    Public Function SetData(ByVal EntOid As ObjectId, _
                            ByVal DatKey As String, _
                            ByVal DatDic As Dictionary(Of String, String)) As Boolean

        'Set return value
        Dim bSet As Boolean = False

        'Determine type
        Dim DatTyp As String = DatKey.Substring(0, 2)
        Dim DatNam As String = DatKey.Substring(3)

        'Get the object
        Dim Ent As Entity
        ' SetData replaces rather than merges for XD and OD: fields missing from DatDic are lost
        ' from the XdaNam entries, or keep the value InitRecord gave the new OD record. For PS
        ' only the properties named in DatDic are written.
        Ent = EntOid.GetObject(OpenMode.ForWrite)

        'Analyse data type
        Select Case DatTyp

            Case "XD"

                'Initialize data
                Dim DurDat As Database = SupExtDatabase.ActDbs()
                ' Registering XdaNam here lets SetData work on an entity or drawing where
                ' Initialize never ran.
                SupExtDatabase.RegAppAdd(DurDat, XdaNam)

                'Create new buffer
                Using ResBuf As ResultBuffer = New ResultBuffer()
                    ResBuf.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, XdaNam))

                    'Add information
                    For Each datvar As KeyValuePair(Of String, String) In DatDic
                        ' One ASCII entry is written per dictionary pair, in the dictionary's
                        ' enumeration order; key "Area" with value "12.5" gives "Area¦12.5". A key
                        ' containing the separator would not read back unchanged, because readers
                        ' split at the first one.
                        Dim VarStr As String = datvar.Key & "¦" & datvar.Value
                        ResBuf.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, VarStr))
                    Next

                    'Upgrade directory entity
                    If Ent.IsWriteEnabled = False Then Ent.UpgradeOpen()
                    ' The whole XdaNam entry on the entity is replaced by the new buffer.
                    Ent.XData = ResBuf

                    'Set flag
                    bSet = True
                End Using

            Case "OD"

                'Update all OD-information
                Using MapApp As MapApplication = HostMapApplicationServices.Application
                    Using ODTab As Autodesk.Gis.Map.ObjectData.Table = MapApp.ActiveProject.ODTables(DatNam)
                        Using ODRecs As Records = ODTab.GetObjectTableRecords(0, EntOid, MapConstants.OpenMode.OpenForWrite, True)

                            'Remove all records if necessary
                            If ODRecs.Count > 0 Then
                                ' Existing records in this table are removed first, so afterwards
                                ' the entity carries only the single record built below.
                                Dim ODEnum As IEnumerator = ODRecs.GetEnumerator()
                                While ODEnum.MoveNext()
                                    ODRecs.RemoveRecord()
                                End While
                            End If

                            'Insert new record
                            Using ODRec As Record = Autodesk.Gis.Map.ObjectData.Record.Create()
                                ODTab.InitRecord(ODRec)
                                Using ODFlds As Autodesk.Gis.Map.ObjectData.FieldDefinitions = ODTab.FieldDefinitions
                                    ' Record values and field definitions are paired by index. A
                                    ' value is written only when DatDic holds the field name with
                                    ' a non-null string, converted to the slot's type through
                                    ' SupExtStrings or SupExtPoint3d; otherwise the InitRecord
                                    ' value stays.
                                    For ODFldNum As Integer = 0 To (ODRec.Count - 1)
                                        Dim ODFldVal As MapValue = ODRec.Item(ODFldNum)
                                        Using ODFld As FieldDefinition = ODFlds.Item(ODFldNum)
                                            If ODFld.Name Is Nothing = False Then
                                                If DatDic.ContainsKey(ODFld.Name) = True Then
                                                    Dim VarStr As String = DatDic.Item(ODFld.Name)
                                                    If VarStr Is Nothing = False Then
                                                        Select Case ODFldVal.Type
                                                            Case MapConstants.DataType.Character
                                                                ODFldVal.Assign(VarStr)
                                                            Case MapConstants.DataType.Integer
                                                                ODFldVal.Assign(SupExtStrings.ToInteger(VarStr))
                                                            Case MapConstants.DataType.Point
                                                                Dim DatPnt As Point3d = New Point3d
                                                                SupExtPoint3d.SetByString(DatPnt, VarStr)
                                                                ODFldVal.Assign(DatPnt)
                                                            Case MapConstants.DataType.Real
                                                                ODFldVal.Assign(SupExtStrings.ToDouble(VarStr))
                                                        End Select
                                                    End If
                                                End If
                                            End If
                                        End Using
                                    Next
                                End Using
                                ' The record is attached to the entity only after all its fields
                                ' are filled.
                                ODTab.AddRecord(ODRec, EntOid)
                            End Using
                        End Using
                    End Using
                End Using

                'Set flag
                bSet = True

            Case "PS"

                'Create propertyset
                Dim PscDic As DictionaryPropertySetDefinitions = New DictionaryPropertySetDefinitions(SupExtDatabase.ActDbs())
                ' As in Initialize, the definition is attached only when the entity carries no
                ' property set at all.
                If PscDic.Has(DatNam, SupExtEditor.ActTrn) = True Then

                    'Retrieve propertyset
                    Dim PscId As ObjectId = PscDic.GetAt(DatNam)

                    'Attach propertyset if necessary
                    Dim PssGet As ObjectIdCollection = PropertyDataServices.GetPropertySets(Ent)
                    If PssGet.Count = 0 Then PropertyDataServices.AddPropertySet(Ent, PscId)

                End If

                'Write data into propertyset
                For Each PssOid As ObjectId In PropertyDataServices.GetPropertySets(Ent)

                    'Get property set, properties and values
                    Dim Pss As PropertySet = PssOid.GetObject(OpenMode.ForWrite)
                    Dim PscId = Pss.PropertySetDefinition
                    Dim Psc As PropertySetDefinition = PscId.GetObject(OpenMode.ForWrite)

                    'Write into propertyset
                    If Psc.Name = DatNam Then
                        ' Only sets built from the definition named DatNam are written. If the
                        ' entity already carried a different set, the DatNam set was not attached
                        ' above, and this loop writes nothing.
                        Dim PscDat As PropertySetDataCollection = Pss.PropertySetData
                        For i As Integer = 0 To PscDat.Count - 1
                            Dim FldDef As PropertyDefinition = Psc.Definitions(i)
                            If DatDic.ContainsKey(FldDef.Name) = True Then
                                Dim FldDat As PropertySetData = PscDat.Item(i)
                                Dim DatVal As String = DatDic.Item(FldDef.Name)
                                ' Text values are written as given, while TrueFalse, Integer and
                                ' Real values go through the SupExtStrings converters. Properties
                                ' of any other data type are left untouched.
                                Select Case FldDef.DataType
                                    Case Autodesk.Aec.PropertyData.DataType.TrueFalse
                                        FldDat.SetData(SupExtStrings.ToBoolean(DatVal))
                                    Case Autodesk.Aec.PropertyData.DataType.Integer
                                        FldDat.SetData(SupExtStrings.ToInteger(DatVal))
                                    Case Autodesk.Aec.PropertyData.DataType.Real
                                        FldDat.SetData(SupExtStrings.ToDouble(DatVal))
                                    Case Autodesk.Aec.PropertyData.DataType.Text
                                        FldDat.SetData(DatVal)
                                End Select
                            End If
                        Next
                    End If

                Next

                'Set flag
                bSet = True

        End Select

        'Return value
        Return bSet

    End Function

End Module
