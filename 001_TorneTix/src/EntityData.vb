' Reads, writes, prepares and removes attribute data on drawing entities from three sources:
' extended data under one registered application, Map object data tables, and AEC property sets.
' Each source is chosen by a key whose first two letters are XD, OD or PS and whose text from the
' fourth character on names the table. GetTables builds such keys for one entity or for the whole
' drawing. GetData turns one source on an entity into a name-to-text dictionary, and SetData
' writes such a dictionary back, so CopyData simply chains the three. DataTable gathers one key
' over many entities into a DataTable with a leading _ObjectID_ column, and GetFields lists column
' names. Objects are opened through ObjectId.GetObject, so these functions rely on a transaction
' being open when they are called.
Imports Autodesk
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

Public Module EntityData

    ''' <summary>
    ''' Registered application name under which all extended data here is read and written; the XD
    ''' keys produced by GetTables carry this same name.
    ''' </summary>
    Private XdaNam As String = "DSMW_XDATA"

    ''' <summary>
    ''' Copies every data source found on the source entity onto the target. GetTables(SrcOid)
    ''' yields keys such as "OD¦Parcels", and each key is read with GetData and written with
    ''' SetData. The result is True whatever the SetData calls return. For OD the target's records
    ''' in that table are replaced by one record; for PS the values land only in a target property
    ''' set of the same name.
    ''' </summary>
    Public Function CopyData(SrcOid As ObjectId, TarOid As ObjectId) As Boolean

        Dim TblPfxLst As List(Of String) = GetTables(SrcOid)

        For Each TblPfx As String In TblPfxLst
            Dim DatDic As Dictionary(Of String, String) = GetData(SrcOid, TblPfx)
            SetData(TarOid, TblPfx, DatDic)
        Next

        Return True

    End Function

    ''' <summary>
    ''' Builds an in-memory table for one key across the given entities. The table starts with an
    ''' _ObjectID_ column holding each entity's ObjectId so rows can be mapped back to entities. Key
    ''' "PS¦Doors" gives prefix "PS" and name "Doors"; a key shorter than three characters makes
    ''' Substring throw. An unrecognised prefix returns a table with only the _ObjectID_ column and
    ''' no rows.
    ''' </summary>
    Function DataTable(DatKey As String, OidLst As List(Of ObjectId)) As Data.DataTable

        Dim DatTbl As New Data.DataTable
        Dim DatPfx As String = DatKey.Substring(0, 2)
        Dim DatNam As String = DatKey.Substring(3)

        DatTbl.Columns.Add("_ObjectID_", GetType(ObjectId))

        If DatPfx = "XD" Then

            ' Extended data columns are only discovered while reading, so rows first go into a
            ' clone that has the same _ObjectID_ column and String columns added on demand. DatTbl
            ' is then replaced by what SupExtDataTable.FieldAnalyze returns for that clone.
            Dim Tmp As Data.DataTable = DatTbl.Clone

            For Each Oid As ObjectId In OidLst
                Dim Ent As Entity = Oid.GetObject(OpenMode.ForRead)
                ' Entities with no extended data for XdaNam get no row at all, unlike the PS
                ' branch, which adds a row for every entity.
                If (Not Ent.GetXDataForApplication(XdaNam) Is Nothing) Then
                    Dim TypeVal() As TypedValue = Ent.GetXDataForApplication(XdaNam).AsArray
                    If TypeVal.Length > 0 Then
                        Dim NewRow As Data.DataRow = Tmp.Rows.Add
                        NewRow("_ObjectID_") = Oid
                        For Each Val As TypedValue In TypeVal
                            If Val.TypeCode = DxfCode.ExtendedDataAsciiString Then
                                Dim ValStr As String = Val.Value
                                ' Each string is split at its first "¦", so "Width¦2.5" gives
                                ' column Width with value "2.5". SepIdx > 0 skips strings without
                                ' the separator and strings that start with it (an empty name). A
                                ' value that itself contains "¦" keeps it. A name repeated on one
                                ' entity overwrites the earlier value in that row.
                                Dim SepIdx As Integer = ValStr.IndexOf("¦")
                                If SepIdx > 0 Then
                                    Dim ColNam As String = ValStr.Substring(0, SepIdx)
                                    Dim ValTxt As String = ValStr.Substring(SepIdx + 1)
                                    If (Not Tmp.Columns.Contains(ColNam)) Then Tmp.Columns.Add(ColNam, GetType(String))
                                    NewRow(ColNam) = ValTxt
                                End If
                            End If
                        Next
                    End If
                End If
            Next

            DatTbl = SupExtDataTable.FieldAnalyze(Tmp)
            DatTbl.TableName = DatNam
            Tmp.Clear()

        ElseIf DatPfx = "OD" Then 'ObjectData will connect us with some of the fields in the table

            Dim col As Integer 'specifies what column we are looking at

            ' The count given here matches the single ProgressBump made per entity in the loop
            ' below.
            SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Extracting", OidLst.Count)

            ' The table is looked up by name among the active Map project's object data tables.
            ' Its field definitions decide the columns, and point fields are held as text. A field
            ' of a type not listed below gets no column.
            Dim objTable As Autodesk.Gis.Map.ObjectData.Table = Autodesk.Gis.Map.HostMapApplicationServices.Application.ActiveProject.ODTables(DatNam)
            Dim fieldDef As Autodesk.Gis.Map.ObjectData.FieldDefinitions = objTable.FieldDefinitions

            For col = 0 To fieldDef.Count - 1
                Dim fieldD As Autodesk.Gis.Map.ObjectData.FieldDefinition = fieldDef.Item(col)
                Select Case fieldD.Type
                    Case Autodesk.Gis.Map.Constants.DataType.Character
                        DatTbl.Columns.Add(fieldD.Name, GetType(String))
                    Case Autodesk.Gis.Map.Constants.DataType.Integer
                        DatTbl.Columns.Add(fieldD.Name, GetType(Integer))
                    Case Autodesk.Gis.Map.Constants.DataType.Point
                        DatTbl.Columns.Add(fieldD.Name, GetType(String))
                    Case Autodesk.Gis.Map.Constants.DataType.Real
                        DatTbl.Columns.Add(fieldD.Name, GetType(Double))
                    Case Autodesk.Gis.Map.Constants.DataType.UnknownType
                        DatTbl.Columns.Add(fieldD.Name, GetType(String))
                End Select
            Next

            For Each Oid As ObjectId In OidLst
                ' Records of this table attached to the entity are opened with the most access
                ' available; they are read only here.
                Dim records As Autodesk.Gis.Map.ObjectData.Records = objTable.GetObjectTableRecords(0, Oid, Autodesk.Gis.Map.Constants.OpenMode.OpenMaxAvailable, True)

                ' Entities without a record in this table get no row.
                If (records.Count > 0) Then
                    Dim rowActual As Data.DataRow = DatTbl.Rows.Add
                    rowActual("_ObjectID_") = Oid
                    For Each record As Autodesk.Gis.Map.ObjectData.Record In records
                        ' Values are matched to field definitions by position i, so each record's
                        ' order follows the table's field order. With several records on one
                        ' entity, later records write over the same row's columns, so the last
                        ' record's values remain.
                        For i As Integer = 0 To record.Count - 1
                            Dim mapValue As Autodesk.Gis.Map.Utilities.MapValue = record.Item(i)
                            Dim FldDef As Autodesk.Gis.Map.ObjectData.FieldDefinition = fieldDef.Item(i)
                            ' There is no case for the unknown type, so such columns stay DBNull.
                            Select Case mapValue.Type
                                Case Autodesk.Gis.Map.Constants.DataType.Character
                                    rowActual(FldDef.Name) = mapValue.StrValue 'as a string
                                Case Autodesk.Gis.Map.Constants.DataType.Integer
                                    rowActual(FldDef.Name) = mapValue.Int32Value 'as an integer
                                Case Autodesk.Gis.Map.Constants.DataType.Point
                                    ' A point is stored as its ToString text with the parentheses
                                    ' removed, so text such as "(1,2,0)" becomes "1,2,0".
                                    rowActual(FldDef.Name) = mapValue.Point.ToString.Replace("(", "").Replace(")", "")
                                Case Autodesk.Gis.Map.Constants.DataType.Real
                                    rowActual(FldDef.Name) = mapValue.DoubleValue.ToString 'as a double
                            End Select 'the 'end select' ends the value extraction
                        Next
                    Next
                End If
                ' Records is disposed explicitly for each entity instead of through a Using block.
                records.Dispose()
                SupExtEditor.ProgressBump(SupExtEditor.ActEdt)
            Next 'the 'next ' continues counting in 'Records
            SupExtEditor.ProgressStop(SupExtEditor.ActEdt)

            DatTbl.TableName = DatNam

        ElseIf DatPfx = "PS" Then

            ' The property set definition is looked up by name in the active database's dictionary
            ' of definitions. Types other than text, integer, real and true/false become String
            ' columns.
            Dim DicID As ObjectId = New Aec.PropertyData.DatabaseServices.DictionaryPropertySetDefinitions(SupExtDatabase.ActDbs).GetAt(DatNam)
            Dim PrpSetDef As Aec.PropertyData.DatabaseServices.PropertySetDefinition = DicID.GetObject(OpenMode.ForRead)

            For Each PropDef As Aec.PropertyData.DatabaseServices.PropertyDefinition In PrpSetDef.Definitions
                'Put public properties of our object here.
                Select Case PropDef.DataType
                    Case Aec.PropertyData.DataType.Text : DatTbl.Columns.Add(PropDef.Name, GetType(String))
                    Case Aec.PropertyData.DataType.Integer : DatTbl.Columns.Add(PropDef.Name, GetType(Integer))
                    Case Aec.PropertyData.DataType.Real : DatTbl.Columns.Add(PropDef.Name, GetType(Double))
                    Case Aec.PropertyData.DataType.TrueFalse : DatTbl.Columns.Add(PropDef.Name, GetType(Boolean))
                    Case Else : DatTbl.Columns.Add(PropDef.Name, GetType(String))
                End Select
            Next

            For Each objId As ObjectId In OidLst

                Dim dbo As Entity = objId.GetObject(OpenMode.ForRead)
                ' Every entity gets a row, even one with no matching property set; that row's
                ' property columns then stay DBNull.
                Dim DatRowActual As System.Data.DataRow = DatTbl.Rows.Add

                DatRowActual("_ObjectID_") = objId

                ' Only the property set named DatNam is written.
                For Each Psdid As ObjectId In Aec.PropertyData.DatabaseServices.PropertyDataServices.GetPropertySets(dbo)
                    Dim ps As Aec.PropertyData.DatabaseServices.PropertySet = Psdid.GetObject(OpenMode.ForRead)
                    Dim psdId2 As ObjectId = ps.PropertySetDefinition
                    Dim psd As Aec.PropertyData.DatabaseServices.PropertySetDefinition = psdId2.GetObject(OpenMode.ForRead)
                    If psd.Name <> DatNam Then Continue For
                    Dim psdc As Aec.PropertyData.DatabaseServices.PropertySetDataCollection = ps.PropertySetData

                    ' Data items are paired with definitions by index iCnt, so both collections
                    ' are taken to be in the same order. Each value is assigned as its GetData
                    ' ToString text, and the column's type is applied on assignment.
                    For iCnt As Integer = 0 To psdc.Count - 1
                        Dim propdef = psd.Definitions(iCnt)
                        Dim propval As String = psdc(iCnt).GetData.ToString
                        DatRowActual.Item(propdef.Name) = propval
                    Next
                Next
            Next

            DatTbl.TableName = DatNam

        End If

        Return DatTbl

    End Function

    ''' <summary>
    ''' Returns one entity's values for a key as a dictionary whose names ignore case, the form
    ''' SetData accepts. An entity without data for the key yields an empty dictionary. The entity
    ''' is only opened for read.
    ''' </summary>
    Function GetData(EntOid As ObjectId, DatKey As String) As Dictionary(Of String, String)

        Dim PrpDic As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim Ent As Entity = EntOid.GetObject(OpenMode.ForRead)

        Dim DatPfx As String = DatKey.Substring(0, 2)
        Dim DatNam As String = DatKey.Substring(3)

        If DatPfx = "XD" Then

            ' The "name¦value" parsing matches DataTable, but here the first occurrence of a name
            ' wins, so "A¦1" followed by "a¦2" yields A = "1".
            If Not Ent.GetXDataForApplication(XdaNam) Is Nothing Then
                Dim TypeVal() As TypedValue = Ent.GetXDataForApplication(XdaNam).AsArray
                If TypeVal.Length > 0 Then
                    For Each Val As TypedValue In TypeVal
                        If Val.TypeCode = DxfCode.ExtendedDataAsciiString Then
                            Dim ValStr As String = Val.Value
                            Dim SepIdx As Integer = ValStr.IndexOf("¦")
                            If SepIdx > 0 Then
                                Dim ColNam As String = ValStr.Substring(0, SepIdx)
                                Dim ValTxt As String = ValStr.Substring(SepIdx + 1)
                                If (Not PrpDic.ContainsKey(ColNam)) Then PrpDic.Add(ColNam, ValTxt)
                            End If
                        End If
                    Next
                End If
            End If

        ElseIf DatPfx = "OD" Then 'ObjectData will connect us with some of the fields in the table

            ' The table and the entity's records are opened in one Using and disposed together
            ' when reading ends.
            Using MapApp As Autodesk.Gis.Map.MapApplication = Autodesk.Gis.Map.HostMapApplicationServices.Application, _
            Table As Autodesk.Gis.Map.ObjectData.Table = MapApp.ActiveProject.ODTables(DatNam), _
            Records As Autodesk.Gis.Map.ObjectData.Records = Table.GetObjectTableRecords(0, EntOid, Autodesk.Gis.Map.Constants.OpenMode.OpenMaxAvailable, True)

                If (Records.Count > 0) Then

                    Using FieldDefin As Autodesk.Gis.Map.ObjectData.FieldDefinitions = Table.FieldDefinitions
                        Dim typeName As String
                        For Each Rec As Autodesk.Gis.Map.ObjectData.Record In Records
                            For i As Integer = 0 To Rec.Count - 1
                                ' typeName is reset for every field, so a value of unknown type is
                                ' stored as an empty string rather than the previous field's text.
                                typeName = ""
                                Dim MapVal As Autodesk.Gis.Map.Utilities.MapValue = Rec(i)
                                Using FieldDefin2 As Autodesk.Gis.Map.ObjectData.FieldDefinition = FieldDefin(i)
                                    Select Case MapVal.Type
                                        Case Autodesk.Gis.Map.Constants.DataType.Character
                                            typeName = MapVal.StrValue 'as a string
                                        Case Autodesk.Gis.Map.Constants.DataType.Integer
                                            Dim pVal As Integer = MapVal.Int32Value 'as an integer
                                            typeName = pVal.ToString
                                        Case Autodesk.Gis.Map.Constants.DataType.Point
                                            ' Point text here comes from SupExtPoint3d.ToStringXYZ
                                            ' rather than the parenthesis stripping used in
                                            ' DataTable.
                                            typeName = SupExtPoint3d.ToStringXYZ(MapVal.Point, "")
                                        Case Autodesk.Gis.Map.Constants.DataType.Real
                                            Dim pVal As Double = MapVal.DoubleValue 'as a double
                                            typeName = pVal.ToString
                                    End Select 'the 'end select' ends the value extraction
                                    ' Unlike the XD branch, a field name already in PrpDic is
                                    ' overwritten, so with several records of this table the
                                    ' last record's value wins.
                                    PrpDic(FieldDefin2.Name) = typeName
                                End Using
                            Next
                        Next
                    End Using
                End If
            End Using

        ElseIf DatPfx = "PS" Then

            ' Every property set on the entity is read, whatever its definition name. For a property
            ' name repeated across sets, ignoring case, the first value is kept.
            For Each Psdid As ObjectId In Aec.PropertyData.DatabaseServices.PropertyDataServices.GetPropertySets(Ent)

                Dim ps As Aec.PropertyData.DatabaseServices.PropertySet = Psdid.GetObject(OpenMode.ForRead)
                Dim psdId2 As ObjectId = ps.PropertySetDefinition
                Dim psd As Aec.PropertyData.DatabaseServices.PropertySetDefinition = psdId2.GetObject(OpenMode.ForRead)
                Dim psdc As Aec.PropertyData.DatabaseServices.PropertySetDataCollection = ps.PropertySetData

                ' Definitions and data are paired by index, as in DataTable.
                For iCnt As Integer = 0 To psdc.Count - 1
                    Dim propdef = psd.Definitions(iCnt)
                    Dim propval As String = psdc(iCnt).GetData.ToString
                    If Not PrpDic.ContainsKey(propdef.Name) Then PrpDic.Add(propdef.Name, propval)
                Next

            Next

        End If

        Return PrpDic

    End Function

    ''' <summary>
    ''' Lists column names for a key in order of first appearance. For OD and PS the names come from
    ''' the table or property set definition. For XD they come from the names found in the extended
    ''' data of every entity in the drawing. For PS the names are added without a duplicate check.
    ''' </summary>
    Function GetFields(DatKey As String) As List(Of String)

        Dim FldLst As New List(Of String)
        Dim DatPfx As String = DatKey.Substring(0, 2)
        Dim DatNam As String = DatKey.Substring(3)

        If DatPfx = "XD" Then

            ' The filter selects every entity carrying extended data under the key's name part;
            ' that same name is then used to read each entity's data.
            Dim TypVal As New List(Of TypedValue)
            TypVal.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, DatNam))

            Dim Sel As PromptSelectionResult = SupExtEditor.ActEdt.SelectAll(New SelectionFilter(TypVal.ToArray))

            ' SelectAll leaves Value as Nothing when no entity matches, which gives an empty list.
            If (Not Sel.Value Is Nothing) Then

                For Each Oid As ObjectId In Sel.Value.GetObjectIds
                    Dim TypeVal() As TypedValue = Oid.GetObject(OpenMode.ForRead).GetXDataForApplication(DatNam).AsArray
                    If TypeVal.Length > 0 Then
                        For Each Val As TypedValue In TypeVal
                            If Val.TypeCode = DxfCode.ExtendedDataAsciiString Then
                                Dim ValStr As String = Val.Value
                                Dim SepIdx As Integer = ValStr.IndexOf("¦")
                                If SepIdx > 0 Then
                                    Dim ColNam As String = ValStr.Substring(0, SepIdx)
                                    ' List.Contains compares case-sensitively, unlike the
                                    ' dictionaries in GetData, so "Width" and "width" are listed
                                    ' as two fields.
                                    If (Not FldLst.Contains(ColNam)) Then FldLst.Add(ColNam)
                                End If
                            End If
                        Next
                    End If
                Next
            End If

        ElseIf DatPfx = "OD" Then

            Using MapApp As Autodesk.Gis.Map.MapApplication = Autodesk.Gis.Map.HostMapApplicationServices.Application, _
            Table As Autodesk.Gis.Map.ObjectData.Table = MapApp.ActiveProject.ODTables(DatNam), _
            Fields As Autodesk.Gis.Map.ObjectData.FieldDefinitions = Table.FieldDefinitions

                For j As Integer = 0 To Fields.Count - 1
                    Using FieldD As Autodesk.Gis.Map.ObjectData.FieldDefinition = Fields.Item(j)
                        ' Fields with a null name are skipped, and a name is listed only once.
                        If (FieldD.Name IsNot Nothing) Then 'makes sure there is actually a name there
                            If Not FldLst.Contains(FieldD.Name) Then FldLst.Add(FieldD.Name)
                        End If
                    End Using
                Next

            End Using

        ElseIf DatPfx = "PS" Then

            ' Looked up in the same definitions dictionary as the PS branch of DataTable.
            Dim dicID As ObjectId = New Aec.PropertyData.DatabaseServices.DictionaryPropertySetDefinitions(SupExtDatabase.ActDbs).GetAt(DatNam)
            Dim ps As Aec.PropertyData.DatabaseServices.PropertySetDefinition = dicID.GetObject(OpenMode.ForRead)

            For Each PropDef As Aec.PropertyData.DatabaseServices.PropertyDefinition In ps.Definitions
                'Put public properties of our object here.
                FldLst.Add(PropDef.Name)
            Next

        End If

        Return FldLst

    End Function

    ''' <summary>
    ''' Lists keys of the form "XD¦name", "OD¦name" and "PS¦name", in that order. With a valid
    ''' EntOid only sources present on that entity are listed. With an invalid id such as
    ''' ObjectId.Null the drawing-wide list is built: XD if any entity carries it, every OD table,
    ''' and every property set definition name in use.
    ''' </summary>
    Function GetTables(EntOid As ObjectId) As List(Of String)

        Dim TblLst As New List(Of String)

        Dim RegAppTbl As RegAppTable = SupExtDatabase.ActDbs.RegAppTableId.GetObject(OpenMode.ForRead)
        ' Without XdaNam in the RegApp table no entity can carry its extended data, so both XD
        ' checks are skipped.
        If RegAppTbl.Has(XdaNam) Then
            'Check to see if any entity has XData
            If (EntOid.IsValid) Then 'We are evaluating only an entity
                If (Not EntOid.GetObject(OpenMode.ForRead).GetXDataForApplication(XdaNam) Is Nothing) Then
                    TblLst.Add("XD¦" & XdaNam)
                End If
            Else 'We are evaluating all of the entities
                Dim TypVal As New List(Of TypedValue)
                TypVal.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, XdaNam))
                ' One matching entity anywhere in the drawing is enough to list the XD key.
                Dim Sel As PromptSelectionResult = SupExtEditor.ActEdt.SelectAll(New SelectionFilter(TypVal.ToArray))
                If (Not Sel.Value Is Nothing) Then
                    TblLst.Add("XD¦" & XdaNam)
                End If
            End If
        End If

        'Then we get the names of the tables inside Map3D: ObjectData
        Using Map3D As Autodesk.Gis.Map.MapApplication = Autodesk.Gis.Map.HostMapApplicationServices.Application
            Dim TblNam As System.Collections.Specialized.StringCollection = Map3D.ActiveProject.ODTables.GetTableNames
            ' In the drawing-wide case every table name is listed, whether or not any entity has
            ' records in it.
            If Not EntOid.IsValid Then
                'We are interested in getting all of the tables
                For Each Nam As String In TblNam
                    TblLst.Add("OD¦" & Nam)
                Next
            Else
                'We are only interested in the entity
                For Each Nam As String In TblNam
                    ' A table is listed for the entity only when it has at least one record there;
                    ' each Records object is disposed after the count check.
                    Using Recs As Autodesk.Gis.Map.ObjectData.Records = Map3D.ActiveProject.ODTables(Nam).GetObjectTableRecords(0, EntOid, Autodesk.Gis.Map.Constants.OpenMode.OpenMaxAvailable, True)
                        If (Recs.Count > 0) Then
                            TblLst.Add("OD¦" & Nam)
                        End If
                    End Using
                Next
            End If
        End Using

        'Finally we get the PropertySet Definitions
        If Not EntOid.IsValid Then
            For Each Nam As String In (New Aec.PropertyData.DatabaseServices.DictionaryPropertySetDefinitions(SupExtDatabase.ActDbs).NamesInUse)
                TblLst.Add("PS¦" & Nam)
            Next
        Else
            Dim Ent As Entity = EntOid.GetObject(OpenMode.ForRead)
            For Each Psdid As ObjectId In Aec.PropertyData.DatabaseServices.PropertyDataServices.GetPropertySets(Ent)

                Dim PrpDic As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                Dim ps As Aec.PropertyData.DatabaseServices.PropertySet = Psdid.GetObject(OpenMode.ForRead)
                Dim PsdId2 As ObjectId = ps.PropertySetDefinition
                Dim psd As Aec.PropertyData.DatabaseServices.PropertySetDefinition = PsdId2.GetObject(OpenMode.ForRead)
                Dim PscDat As Aec.PropertyData.DatabaseServices.PropertySetDataCollection = ps.PropertySetData
                For iCnt As Integer = 0 To PscDat.Count - 1
                    Dim PRpDef As Aec.PropertyData.DatabaseServices.PropertyDefinition = psd.Definitions(iCnt)
                    Dim PrpVal As String = PscDat(iCnt).GetData.ToString
                    PrpDic.Add(PRpDef.Name, PrpVal)
                Next
                ' The definition name of each attached property set is listed with no duplicate
                ' check.
                TblLst.Add("PS¦" & psd.Name)

            Next
        End If

        Return TblLst

    End Function

    ''' <summary>
    ''' Prepares an entity to hold data for a key without overwriting data already there. For XD, an
    ''' entity with no XdaNam extended data gets one empty "name¦" entry per field from GetFields.
    ''' For OD, an initialised record is attached when none exists. For PS, the named set is added
    ''' only if the entity has no property sets. The result is True only when XD data was written.
    ''' </summary>
    Function Initialize(EntOid As ObjectId, DatKey As String) As Boolean

        Dim Result As Boolean = False
        Dim Ent As Entity = EntOid.GetObject(OpenMode.ForWrite)
        Dim DatPfx As String = DatKey.Substring(0, 2)
        Dim DatNam As String = DatKey.Substring(3)

        If DatPfx = "XD" Then

            If Ent.GetXDataForApplication(XdaNam) Is Nothing Then
                ' The application name must be in the RegApp table before extended data under it
                ' can be assigned.
                SupExtDatabase.RegAppAdd(SupExtDatabase.ActDbs, XdaNam)
                Dim FldLst As List(Of String) = GetFields(DatKey)
                Using Rb As New ResultBuffer(New TypedValue(DxfCode.ExtendedDataRegAppName, XdaNam))
                    For Each Nam As String In FldLst
                        ' A field "Width" becomes "Width¦", which GetData reads back as Width = ""
                        ' because the separator follows a non-empty name.
                        Dim ColNam As String = Nam & "¦" 'Add an empty value using the name appended with a separator
                        Rb.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, ColNam))
                    Next
                    If Not Ent.IsWriteEnabled Then Ent.UpgradeOpen() 'Agregado 29 de Agosto 2019
                    ' Assigning XData replaces only the data of the application named in the
                    ' buffer; other applications' data on the entity is kept.
                    Ent.XData = Rb 'Add data for all columns
                    Result = True
                End Using
            End If

        ElseIf DatPfx = "OD" Then

            Using MapApp As Autodesk.Gis.Map.MapApplication = Autodesk.Gis.Map.HostMapApplicationServices.Application,
            Table As Autodesk.Gis.Map.ObjectData.Table = MapApp.ActiveProject.ODTables(DatNam),
            Records As Autodesk.Gis.Map.ObjectData.Records = Table.GetObjectTableRecords(0, EntOid, Autodesk.Gis.Map.Constants.OpenMode.OpenForWrite, True)
                ' A second call finds the record and adds nothing, so repeated initialisation does
                ' not duplicate records.
                If Records.Count = 0 Then 'checks to see if the record is there
                    'there is nothing here, we will create a record
                    Using rec As Autodesk.Gis.Map.ObjectData.Record = Autodesk.Gis.Map.ObjectData.Record.Create
                        ' InitRecord gives the new record the table's field layout and default
                        ' values before AddRecord attaches it to the entity.
                        Table.InitRecord(rec)
                        Table.AddRecord(rec, EntOid)
                    End Using
                End If
            End Using

        ElseIf DatPfx = "PS" Then

            'Antes de asignar la propiedad corresponiente vamos a verificar que exista la definición de dicha propiedad en la base de datos
            'Now before assigning the property, we need to verify that the Property Definition exists in the Database.
            Dim Dic As New Aec.PropertyData.DatabaseServices.DictionaryPropertySetDefinitions(SupExtDatabase.ActDbs)
            ' Nothing is added when no definition has this name.
            If Dic.Has(DatNam, SupExtEditor.ActTrn) = True Then

                'Get the Id of the Property set Definition with the name stored in the variable PropertySetDefinitionName
                Dim PsdId As ObjectId = Dic.GetAt(DatNam)

                ' The check counts any property set, so an entity that already carries a different
                ' set does not get this one.
                If (Aec.PropertyData.DatabaseServices.PropertyDataServices.GetPropertySets(Ent).Count = 0) Then
                    'creando las extension properties
                    Aec.PropertyData.DatabaseServices.PropertyDataServices.AddPropertySet(Ent, PsdId)
                End If

            End If

        End If

        Return Result

    End Function

    ''' <summary>
    ''' Removes data for a key from an entity. For XD, the XdaNam data is reduced to the bare
    ''' application name, which drops all its fields, and the result is True. For OD, every record
    ''' of the named table on the entity is removed, and the result is True only if records existed.
    ''' For PS, every property set on the entity is erased, not only the named one, and the result
    ''' is False.
    ''' </summary>
    Function Remove(EntOid As ObjectId, DatKey As String) As Boolean

        Dim Result As Boolean = False
        Dim DatPfx As String = DatKey.Substring(0, 2)
        Dim DatNam As String = DatKey.Substring(3)

        Dim Ent As Entity = EntOid.GetObject(OpenMode.ForWrite)

        If DatPfx = "XD" Then

            ' A buffer holding only the application name entry clears that application's extended
            ' data while leaving other applications' data in place.
            Ent.XData = New ResultBuffer(New TypedValue(DxfCode.ExtendedDataRegAppName, XdaNam))
            Result = True

        ElseIf DatPfx = "OD" Then

            Dim Recs As Autodesk.Gis.Map.ObjectData.Records = Autodesk.Gis.Map.HostMapApplicationServices.Application.ActiveProject.ODTables(DatNam).GetObjectTableRecords(0, Ent.ObjectId, Autodesk.Gis.Map.Constants.OpenMode.OpenForWrite, True)
            If Recs.Count > 0 Then
                ' Each pass moves the records' iterator, and RemoveRecord deletes the record at
                ' its current position, so the loop removes them one after another.
                For Each Rec As Autodesk.Gis.Map.ObjectData.Record In Recs
                    Recs.RemoveRecord()
                Next
                Result = True
            End If
            Recs.Dispose()

        ElseIf DatPfx = "PS" Then

            For Each Psdid As ObjectId In Aec.PropertyData.DatabaseServices.PropertyDataServices.GetPropertySets(Ent)
                DirectCast(Psdid.GetObject(OpenMode.ForWrite), Aec.PropertyData.DatabaseServices.PropertySet).Erase()
            Next

            Result = False

        End If

        Return Result

    End Function

    ''' <summary>
    ''' Writes a name-to-text dictionary to an entity for a key, the reverse of GetData. For XD, all
    ''' XdaNam data is replaced by one "name¦value" string per entry, in dictionary order. For OD,
    ''' existing records in the table are deleted and one new record is attached. For PS, matching
    ''' names are written into the set with that definition name. Returns True for the three known
    ''' prefixes and False otherwise.
    ''' </summary>
    Function SetData(EntOid As ObjectId, DatKey As String, DatDic As Dictionary(Of String, String)) As Boolean

        Dim Result As Boolean = False
        Dim DatPfx As String = DatKey.Substring(0, 2)
        Dim DatNam As String = DatKey.Substring(3)

        Dim Ent As Entity = EntOid.GetObject(OpenMode.ForWrite)

        If DatPfx = "XD" Then

            SupExtDatabase.RegAppAdd(SupExtDatabase.ActDbs, XdaNam)
            Using Rb As New ResultBuffer(New TypedValue(DxfCode.ExtendedDataRegAppName, XdaNam))
                For Each Cla As KeyValuePair(Of String, String) In DatDic
                    ' A pair ("Width", "2.5") becomes "Width¦2.5". An empty dictionary leaves only
                    ' the application name, which clears the entity's data for XdaNam, and names
                    ' missing from the dictionary are not kept.
                    Dim Texto As String = Cla.Key & "¦" & Cla.Value
                    Rb.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, Texto))
                Next
                If Not Ent.IsWriteEnabled Then Ent.UpgradeOpen() 'Agregado 29 de Agosto 2019
                Ent.XData = Rb 'Add data for all columns
                Result = True
            End Using

        ElseIf DatPfx = "OD" Then

            Using MapApp As Autodesk.Gis.Map.MapApplication = Autodesk.Gis.Map.HostMapApplicationServices.Application,
            Table As Autodesk.Gis.Map.ObjectData.Table = MapApp.ActiveProject.ODTables(DatNam),
            Records As Autodesk.Gis.Map.ObjectData.Records = Table.GetObjectTableRecords(0, EntOid, Autodesk.Gis.Map.Constants.OpenMode.OpenForWrite, True)

                ' Old records are deleted first so the entity ends up with exactly one record of
                ' this table.
                If Records.Count > 0 Then
                    For Each record In Records
                        Records.RemoveRecord()
                    Next
                End If

                'So in this section, if there is no Object Data, or we have cleared all the data, then we get to add through here
                Using Rec As Autodesk.Gis.Map.ObjectData.Record = Autodesk.Gis.Map.ObjectData.Record.Create
                    ' InitRecord gives every field its default, so fields missing from DatDic, or
                    ' whose value is Nothing, keep that default.
                    Table.InitRecord(Rec)
                    Using FieldDefinitions As Autodesk.Gis.Map.ObjectData.FieldDefinitions = Table.FieldDefinitions
                        ' Record values and field definitions are matched by index i.
                        For i As Integer = 0 To Rec.Count - 1
                            Dim mapValue As Autodesk.Gis.Map.Utilities.MapValue = Rec(i)
                            Using FieldDefin As Autodesk.Gis.Map.ObjectData.FieldDefinition = FieldDefinitions(i)
                                Dim FieldName As String = FieldDefin.Name
                                If (FieldName IsNot Nothing) Then 'makes sure there is actually a name there
                                    ' The lookup follows the dictionary's own comparer;
                                    ' dictionaries from GetData ignore case, so a key "WIDTH"
                                    ' matches a field named Width.
                                    If DatDic.ContainsKey(FieldName) Then
                                        Dim FieldValue As String = DatDic(FieldName)
                                        If (FieldValue Is Nothing) Then 'we will just simply skip it in this case
                                        Else
                                            Select Case mapValue.Type
                                                Case Autodesk.Gis.Map.Constants.DataType.Character
                                                    mapValue.Assign(FieldValue) 'as a string
                                                Case Autodesk.Gis.Map.Constants.DataType.Integer
                                                    ' Turning text into numbers and points is left to
                                                    ' the SupExtStrings and SupExtPoint3d helpers, so
                                                    ' text such as "42" is assigned to an Integer field
                                                    ' as 42.
                                                    Dim pVal As Integer = SupExtStrings.ToInteger(FieldValue)
                                                    mapValue.Assign(pVal) 'as an integer
                                                Case Autodesk.Gis.Map.Constants.DataType.Point
                                                    Dim pVal As Autodesk.AutoCAD.Geometry.Point3d = Nothing
                                                    SupExtPoint3d.SetByString(pVal, FieldValue)
                                                    mapValue.Assign(pVal) 'as a point
                                                Case Autodesk.Gis.Map.Constants.DataType.Real
                                                    Dim pVal As Double = SupExtStrings.ToDouble(FieldValue)
                                                    mapValue.Assign(pVal) 'as a double
                                            End Select 'the 'end select' ends the value extraction
                                        End If
                                    End If
                                End If
                            End Using
                        Next
                    End Using
                    ' The record is attached even when no dictionary name matched a field, which
                    ' leaves an all-default record on the entity.
                    Table.AddRecord(Rec, EntOid) 'sets a link between the object
                End Using

                Result = True

            End Using

        ElseIf DatPfx = "PS" Then

            'Antes de asignar la propiedad corresponiente vamos a verificar que exista la definición de dicha propiedad en la base de datos
            'Now before assigning the property, we need to verify that the Property Definition exists in the Database.
            Dim Dic As New Aec.PropertyData.DatabaseServices.DictionaryPropertySetDefinitions(SupExtDatabase.ActDbs)
            If Dic.Has(DatNam, SupExtEditor.ActTrn) = True Then

                'Get the Id of the Property set Definition with the name stored in the variable PropertySetDefinitionName
                Dim PsdId As ObjectId = Dic.GetAt(DatNam)

                ' Same rule as in Initialize: the named set is only added when the entity has no
                ' property sets at all.
                If (Aec.PropertyData.DatabaseServices.PropertyDataServices.GetPropertySets(Ent).Count = 0) Then
                    'creando las extension properties
                    Aec.PropertyData.DatabaseServices.PropertyDataServices.AddPropertySet(Ent, PsdId)
                End If

            End If

            ' Only sets whose definition name equals DatNam are written; each set and its
            ' definition are opened for write.
            For Each Psdid As ObjectId In Aec.PropertyData.DatabaseServices.PropertyDataServices.GetPropertySets(Ent)

                Dim ps As Aec.PropertyData.DatabaseServices.PropertySet = Psdid.GetObject(OpenMode.ForWrite)

                Dim PsdId2 As ObjectId = ps.PropertySetDefinition
                Dim psd As Aec.PropertyData.DatabaseServices.PropertySetDefinition = PsdId2.GetObject(OpenMode.ForWrite)

                If psd.Name = DatNam Then

                    Dim psdc As Aec.PropertyData.DatabaseServices.PropertySetDataCollection = ps.PropertySetData

                    ' Definitions and data are paired by index. Dictionary names not defined in
                    ' the set are ignored, and properties of types not listed below keep their
                    ' current value.
                    For iCnt As Integer = 0 To psdc.Count - 1
                        Dim PrpDef As Aec.PropertyData.DatabaseServices.PropertyDefinition = psd.Definitions(iCnt)
                        If (DatDic.ContainsKey(PrpDef.Name)) Then
                            Dim DatVal As Aec.PropertyData.DatabaseServices.PropertySetData = psdc(iCnt)
                            Dim Value As String = DatDic(PrpDef.Name)
                            'aquí debo preguntar el tipo de datos esperado
                            Select Case PrpDef.DataType
                                Case Aec.PropertyData.DataType.TrueFalse
                                    DatVal.SetData(SupExtStrings.ToBoolean(Value))
                                Case Aec.PropertyData.DataType.Integer
                                    DatVal.SetData(SupExtStrings.ToInteger(Value))
                                Case Aec.PropertyData.DataType.Real
                                    DatVal.SetData(SupExtStrings.ToDouble(Value))
                                Case Aec.PropertyData.DataType.Text
                                    DatVal.SetData(Value)
                            End Select
                        End If
                    Next

                End If

            Next

            ' True whether or not the definition exists or any property was actually written.
            Result = True

        End If

        Return Result

    End Function

End Module
