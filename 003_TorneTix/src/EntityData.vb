' Reads, writes, lists, tabulates, seeds, removes and copies attribute data attached to drawing
' entities, across three stores: AutoCAD extended data, Map object data tables and AEC property
' sets. Every public function takes a data key whose first two characters pick the store ("XD",
' "OD" or "PS"), whose third character is a separator, and whose remainder names the application,
' table or property set definition. GetTables builds keys in that form, and CopyData passes them
' back into GetData and SetData. Extended data is kept as one ASCII string per field, in the form
' name¦value, under the application name held in the module field. Objects are opened through
' ObjectId.GetObject, so a transaction must already be active.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

Imports Autodesk.Gis.Map
Imports Autodesk.Gis.Map.Constants
Imports Autodesk.Gis.Map.ObjectData
Imports Autodesk.Gis.Map.Utilities

Imports Autodesk.Aec.PropertyData.DatabaseServices

''' <summary>
''' Holds no state besides the application name below; each call reads the drawing afresh, so
''' results reflect the database at that moment.
''' </summary>
Public Module EntityData

    ''' <summary>
    ''' Application name under which GetData, SetData, Initialize, Remove and GetTables read and
    ''' write extended data, registered in the drawing before any write. DataTable and GetFields
    ''' instead use the name from the key, so they match it only for the key "XD¦DSMW_XDATA". Inside
    ''' the splitting loops a local variable of the same name shadows this field.
    ''' </summary>
    Private XdaNam As String = "DSMW_XDATA"

    ''' <summary>Copy data</summary>
    ''' <param name="SrcOid">Source entity object ID</param>
    ''' <param name="TarOid">Target entity object ID</param>
    ''' <returns>Success flag</returns>
    ''' <remarks>Active transaction required</remarks>
    Public Function CopyData(ByVal SrcOid As ObjectId, ByVal TarOid As ObjectId) As Boolean

        ' Set only after every key has been copied; an exception from GetData or SetData leaves
        ' the loop and propagates instead of producing False.
        Dim Suc As Boolean = False

        ' Only keys present on the source are copied: extended data under the module's application
        ' name, object data tables holding records for the source, and the property sets attached
        ' to it.
        Dim SrcTaks As List(Of String) = GetTables(SrcOid)

        For Each Tab As String In SrcTaks

            Dim Dat As Dictionary(Of String, String) = GetData(SrcOid, Tab)

            ' SetData replaces the target's data for the same key: extended data is rewritten,
            ' object data records are deleted and recreated, and matching property values are
            ' overwritten. Data the target holds under keys the source lacks stays as is.
            SetData(TarOid, Tab, Dat)


        Next

        Suc = True

        Return Suc

    End Function

    ''' <summary>Build data table of entity data</summary>
    ''' <param name="DatKey">Data key (TYPE¦NAME)</param>
    ''' <param name="OidLst">Entity object ID's</param>
    ''' <returns>Data table</returns>
    Public Function DataTable(ByVal DatKey As String,
                              ByVal OidLst As List(Of ObjectId)) As DataTable

        Dim DatTab As New DataTable

        ' Key layout is two type characters, one separator, then the name: "OD¦Parcels" gives Typ
        ' "OD" and Nam "Parcels". A key shorter than three characters makes Substring throw.
        Dim Typ As String = DatKey.Substring(0, 2)
        Dim Nam As String = DatKey.Substring(3)

        ' The object ID column comes first in every branch so each row can be traced back to its
        ' entity; for an unknown type it is the only column, the table has no rows and it keeps no
        ' name.
        DatTab.Columns.Add("_ObjectID_", GetType(ObjectId))

        Select Case Typ

            Case "XD"   ' Extended data

                ' Clone copies only the schema, so the working table starts with the object ID
                ' column alone and gains a string column the first time any entity uses a field
                ' name.
                Dim TmpTab As DataTable = DatTab.Clone

                For Each Oid As ObjectId In OidLst

                    Dim Ent As Entity = Oid.GetObject()

                    ' Reads extended data under the name taken from the key; entities without it,
                    ' or with an empty buffer, get no row.
                    Dim XdaTyp = Ent.GetXDataForApplication(Nam)

                    If XdaTyp IsNot Nothing Then

                        Dim Vla As Array = Ent.GetXDataForApplication(Nam).AsArray()

                        If Vla.Length > 0 Then
                            Dim Rec As DataRow
                            Rec = TmpTab.Rows.Add()
                            Rec("_ObjectID_") = Oid

                            For Each Val As TypedValue In Vla
                                If Val.TypeCode = DxfCode.ExtendedDataAsciiString Then
                                    Dim XdaVal As String = CStr(Val.Value)
                                    ' Each string splits at its first separator, so "Owner¦Smith"
                                    ' fills column Owner with Smith, while a string whose
                                    ' separator is missing or at position 0 is skipped.
                                    Dim Id As Integer = XdaVal.IndexOf("¦")
                                    If Id > 0 Then
                                        Dim XdaNam As String = XdaVal.Substring(0, Id)
                                        Dim FldVal As String = XdaVal.Substring(Id + 1)

                                        ' An entity lacking a field that another entity has leaves
                                        ' that cell DBNull.
                                        If Not TmpTab.Columns.Contains(XdaNam) Then
                                            TmpTab.Columns.Add(XdaNam, GetType(String))
                                        End If
                                        Rec(XdaNam) = FldVal
                                    End If
                                End If
                            Next
                        End If
                    End If

                Next

                ' The collected table is passed to FieldAnalyze and its result becomes the
                ' returned table, named after the application.
                DatTab = SupExtDataTable.FieldAnalyze(TmpTab)
                DatTab.TableName = Nam
                TmpTab.Clear()

            Case "OD"   ' Object Data

                ' The progress bar is sized to the entity count and bumped once per entity,
                ' including those without records, so it runs to the end as the loop finishes.
                SupExtEditor.ProgressInit(SupExtEditor.ActEdt, "Extracting", OidLst.Count)

                Dim MapApp As Autodesk.Gis.Map.MapApplication = Autodesk.Gis.Map.HostMapApplicationServices.Application

                Dim OdTab As ObjectData.Table = MapApp.ActiveProject.ODTables(Nam)

                Dim Flds As FieldDefinitions = OdTab.FieldDefinitions
                ' Column types follow the field definitions: character, point and unknown fields
                ' become String, integer fields Integer and real fields Double.
                For ElmIdx As Integer = 0 To Flds.Count - 1
                    Dim FldDef As FieldDefinition = Flds(ElmIdx)
                    Select Case FldDef.Type
                        Case DataType.Character
                            DatTab.Columns.Add(FldDef.Name, GetType(String))
                        Case DataType.Integer
                            DatTab.Columns.Add(FldDef.Name, GetType(Integer))
                        Case DataType.Point
                            DatTab.Columns.Add(FldDef.Name, GetType(String))
                        Case DataType.Real
                            DatTab.Columns.Add(FldDef.Name, GetType(Double))
                        Case DataType.UnknownType
                            DatTab.Columns.Add(FldDef.Name, GetType(String))
                    End Select
                Next

                For Each Oid As ObjectId In OidLst

                    ' Records are opened for notify only, for reading. An entity with no record in
                    ' this table gets no row.
                    Using Recs As ObjectData.Records = OdTab.GetObjectTableRecords(0, Oid, Autodesk.Gis.Map.Constants.OpenMode.OpenForNotify, True)
                    If Recs.Count > 0 Then

                        Dim Rec As DataRow
                        Rec = DatTab.Rows.Add()
                        Rec("_ObjectID_") = Oid

                        ' Values pair with field definitions by position, so value i fills the
                        ' column of definition i. When an entity has several records in the table,
                        ' all of them write into the same row and the last one wins.
                        For Each ODR As ObjectData.Record In Recs
                            For ValIdx As Integer = 0 To ODR.Count - 1
                                Dim Val As MapValue = ODR(ValIdx)
                                Dim Fld As FieldDefinition = Flds(ValIdx)
                                Select Case Val.Type
                                    Case DataType.Character
                                        Rec(Fld.Name) = Val.StrValue
                                    Case DataType.Integer
                                        Rec(Fld.Name) = Val.Int32Value
                                    ' Point text loses its parentheses, so "(1,2,3)" is stored as
                                    ' "1,2,3". Values of unknown type are not written and stay
                                    ' DBNull.
                                    Case DataType.Point
                                        Rec(Fld.Name) = Val.Point.ToString.Replace("(", "").Replace(")", "")
                                    Case DataType.Real
                                        Rec(Fld.Name) = Val.DoubleValue.ToString
                                End Select
                            Next
                        Next

                    End If
                    End Using

                    SupExtEditor.ProgressBump(SupExtEditor.ActEdt)

                Next

                SupExtEditor.ProgressStop(SupExtEditor.ActEdt)

                DatTab.TableName = Nam

            Case "PS"   ' Property Sets

                ' Columns come from the definition's own properties, so each property gets a
                ' column even if no entity sets it; true/false properties become Boolean and types
                ' not listed become String.
                Dim PsDefDct As New DictionaryPropertySetDefinitions(SupExtDatabase.ActDbs)
                Dim PsDefId As ObjectId = PsDefDct.GetAt(Nam)
                Dim PsDef As PropertySetDefinition = PsDefId.GetObject

                For Each Def As PropertyDefinition In PsDef.Definitions
                    Select Case Def.DataType
                        Case Autodesk.Aec.PropertyData.DataType.Text
                            DatTab.Columns.Add(Def.Name, GetType(String))
                        Case Autodesk.Aec.PropertyData.DataType.Integer
                            DatTab.Columns.Add(Def.Name, GetType(Integer))
                        Case Autodesk.Aec.PropertyData.DataType.Real
                            DatTab.Columns.Add(Def.Name, GetType(Double))
                        Case Autodesk.Aec.PropertyData.DataType.TrueFalse
                            DatTab.Columns.Add(Def.Name, GetType(Boolean))
                        Case Else
                            DatTab.Columns.Add(Def.Name, GetType(String))
                    End Select
                Next

                ' Unlike the other branches, every entity gets a row, even one that carries no set
                ' of this definition; its property cells then stay DBNull.
                For Each Oid As ObjectId In OidLst

                    Dim Ent As Entity = Oid.GetObject()

                    Dim Rec As DataRow
                    Rec = DatTab.Rows.Add()
                    Rec("_ObjectID_") = Oid

                    For Each PsId As ObjectId In PropertyDataServices.GetPropertySets(Ent)

                        Dim PsoDef As PropertySet = PsId.GetObject()

                        Dim PsdDefId As ObjectId = PsoDef.PropertySetDefinition
                        Dim PsdDef As PropertySetDefinition = PsdDefId.GetObject()
                        Dim PsdSet As PropertySetDataCollection = PsoDef.PropertySetData

                        ' Only sets whose definition carries the key's name are read; other sets
                        ' on the same entity are skipped.
                        If PsdDef.Name = Nam Then
                            ' Data items pair with definitions by index, which relies on both
                            ' collections listing properties in the same order. Each value is
                            ' written as its ToString text.
                            For PsIdx As Integer = 0 To PsdSet.Count - 1
                                Dim PdObj = PsdDef.Definitions(PsIdx)
                                Dim PsDat As PropertySetData = PsdSet(PsIdx)
                                Dim ValStr As String = PsDat.GetData.ToString
                                Rec(PdObj.Name) = ValStr
                            Next
                        End If

                    Next

                Next

                DatTab.TableName = Nam

            Case Else

        End Select

        Return DatTab

    End Function

    ''' <summary>Get data</summary>
    ''' <param name="EntOid">Entity object ID</param>
    ''' <param name="DatKey">Data key (TYPE¦NAME)</param>
    ''' <returns>Data dictionary</returns>
    Public Function GetData(ByVal EntOid As ObjectId,
                            ByVal DatKey As String) As Dictionary(Of String, String)

        ' Keys ignore case, so field names that differ only in case count as one. SetData looks
        ' values up through this same comparer when handed this dictionary.
        Dim Dic As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Dim Ent As Entity = EntOid.GetObject()

        Dim Typ As String = DatKey.Substring(0, 2)
        Dim Nam As String = DatKey.Substring(3)

        Select Case Typ
            Case "XD"   ' Extended data

                ' Reads under the module field's application name whatever name the key carries,
                ' so any "XD¦..." key returns the same fields.
                Dim XdaTyp = Ent.GetXDataForApplication(XdaNam)

                If XdaTyp IsNot Nothing Then

                    Dim Vla As Array = Ent.GetXDataForApplication(XdaNam).AsArray()

                    If Vla.Length > 0 Then
                        For Each Val As TypedValue In Vla
                            If Val.TypeCode = DxfCode.ExtendedDataAsciiString Then
                                Dim XdaVal As String = CStr(Val.Value)
                                Dim Id As Integer = XdaVal.IndexOf("¦")
                                ' The first occurrence of a name keeps its value and later ones
                                ' are ignored. A value may contain the separator itself, since
                                ' only the first one splits.
                                If Id > 0 Then
                                    Dim XdaNam As String = XdaVal.Substring(0, Id)
                                    Dim FldVal As String = XdaVal.Substring(Id + 1)

                                    If Not Dic.ContainsKey(XdaNam) Then
                                        Dic.Add(XdaNam, FldVal)
                                    End If

                                End If
                            End If
                        Next
                    End If

                End If

            Case "OD"   ' Object Data

                ' The entity's records in this table are opened for notify, for reading only.
                Using MapApp As MapApplication = HostMapApplicationServices.Application

                    Using OdTab As ObjectData.Table = MapApp.ActiveProject.ODTables(Nam)
                        Using ODRs As ObjectData.Records = OdTab.GetObjectTableRecords(0, EntOid, Autodesk.Gis.Map.Constants.OpenMode.OpenForNotify, True)
                            If ODRs.Count > 0 Then
                                Using Flds As FieldDefinitions = OdTab.FieldDefinitions
                                    Dim Ele As String
                                    For Each Rec As ObjectData.Record In ODRs
                                        ' Value i pairs with field definition i. Unknown-typed
                                        ' values become empty strings, and because the assignment
                                        ' overwrites, a field repeated across several records ends
                                        ' with the last record's value.
                                        For ValIdx As Integer = 0 To Rec.Count - 1
                                            Ele = ""
                                            Dim Val As MapValue = Rec(ValIdx)
                                            Using Fld As FieldDefinition = Flds(ValIdx)
                                                Select Case Val.Type
                                                    Case DataType.Character
                                                        Ele = Val.StrValue
                                                    Case DataType.Integer
                                                        Ele = Val.Int32Value.ToString
                                                    Case DataType.Point
                                                        ' Point values go through SupExtPoint3d.ToStringXYZ;
                                                        ' SetData parses point text back with
                                                        ' SupExtPoint3d.SetByString.
                                                        Ele = SupExtPoint3d.ToStringXYZ(Val.Point, "")
                                                    Case DataType.Real
                                                        Ele = Val.DoubleValue.ToString
                                                End Select

                                                Dic(Fld.Name) = Ele
                                            End Using

                                        Next

                                    Next
                                End Using
                            End If
                        End Using
                    End Using

                End Using

            Case "PS"   ' Property Sets

                ' Merges every property set attached to the entity, not only the one the key
                ' names; when two sets share a property name, the set returned first keeps its
                ' value.
                For Each PsDefId As ObjectId In PropertyDataServices.GetPropertySets(Ent)
                    Dim PsoDef As PropertySet = PsDefId.GetObject()

                    Dim PsdDefId As ObjectId = PsoDef.PropertySetDefinition
                    Dim PsdDef As PropertySetDefinition = PsdDefId.GetObject()
                    Dim PsdSet As PropertySetDataCollection = PsoDef.PropertySetData

                    For PsIdx As Integer = 0 To PsdSet.Count - 1
                        ' Definitions and data items pair by index, as in DataTable.
                        Dim PdObj = PsdDef.Definitions(PsIdx)
                        Dim PsDat As PropertySetData = PsdSet(PsIdx)
                        Dim ValStr As String = PsDat.GetData.ToString
                        If Not Dic.ContainsKey(PdObj.Name) Then
                            Dic.Add(PdObj.Name, ValStr)
                        End If

                    Next

                Next

            Case Else

        End Select

        Return Dic

    End Function

    ''' <summary>Get data fields</summary>
    ''' <param name="DatKey">Data key (TYPE¦NAME)</param>
    ''' <returns>Data fields list</returns>
    Public Function GetFields(ByVal DatKey As String) As List(Of String)

        ' Field names come back in order of first appearance; the XD and OD branches drop
        ' duplicates, while the PS branch lists the definition's properties unchecked.
        Dim Lst As New List(Of String)

        Dim Typ As String = DatKey.Substring(0, 2)
        Dim Nam As String = DatKey.Substring(3)

        Select Case Typ
            Case "XD"   ' Extended data

                Dim XDa As New List(Of TypedValue)
                XDa.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, Nam))
                Dim SelFtr As New SelectionFilter(XDa.ToArray)

                ' Scans the whole drawing for entities with extended data under the key's
                ' application name, so the result is the union of field names used on any of them.
                ' When nothing matches, Value is Nothing and the list stays empty.
                Dim SelRes As PromptSelectionResult = SupExtEditor.ActEdt.SelectAll(New SelectionFilter(XDa.ToArray))
                If SelRes.Value IsNot Nothing Then
                    For Each oid In SelRes.Value.GetObjectIds
                        Dim Ent As Entity = oid.GetObject()
                        Dim Vla As Array = Ent.GetXDataForApplication(Nam).AsArray()

                        If Vla.Length > 0 Then
                            For Each Val As TypedValue In Vla
                                If Val.TypeCode = DxfCode.ExtendedDataAsciiString Then
                                    Dim XdaVal As String = CStr(Val.Value)
                                    ' Only the part before the first separator counts as a field
                                    ' name; Initialize uses this list to seed new entities.
                                    Dim Id As Integer = XdaVal.IndexOf("¦")
                                    If Id > 0 Then
                                        Dim XdaNam As String = XdaVal.Substring(0, Id)
                                        If Not Lst.Contains(XdaNam) Then
                                            Lst.Add(XdaNam)
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    Next
                End If

            Case "OD"   ' Object Data

                Using MapApp As MapApplication = HostMapApplicationServices.Application

                    Using OdTab As ObjectData.Table = MapApp.ActiveProject.ODTables(Nam)

                        ' Lists the table schema, so fields appear even if no entity has records;
                        ' names that are Nothing are skipped.
                        Using Flds As FieldDefinitions = OdTab.FieldDefinitions
                            For FldIdx As Integer = 0 To Flds.Count - 1

                                Using OdFld As FieldDefinition = Flds(FldIdx)
                                    If OdFld.Name IsNot Nothing Then
                                        If Not Lst.Contains(OdFld.Name) Then
                                            Lst.Add(OdFld.Name)
                                        End If
                                    End If
                                End Using

                            Next
                        End Using

                    End Using

                End Using

            Case "PS"   ' Property Sets

                ' Lists every property of the definition named by the key.
                Dim PsDefDct As New DictionaryPropertySetDefinitions(SupExtDatabase.ActDbs)
                Dim PsDefId As ObjectId = PsDefDct.GetAt(Nam)
                Dim PsDef As PropertySetDefinition = PsDefId.GetObject

                For Each Def As PropertyDefinition In PsDef.Definitions
                    Lst.Add(Def.Name)
                Next

            Case Else

        End Select

        Return Lst

    End Function

    ''' <summary>Get data tables</summary>
    ''' <param name="EntOid">Entity object ID</param>
    ''' <returns>Data keys (TYPE¦NAME) list</returns>
    Public Function GetTables(ByVal EntOid As ObjectId) As List(Of String)

        ' Keys are appended in a fixed order: extended data, then object data, then property sets.
        Dim Rtn As New List(Of String)

        Dim RaTb As RegAppTable = SupExtDatabase.ActDbs.RegAppTableId.GetObject()

        ' No extended data key is listed unless the module's application name is registered in the
        ' drawing.
        If RaTb.Has(XdaNam) Then

            ' An invalid ID, such as ObjectId.Null, makes each section report what the whole
            ' drawing offers instead of what one entity carries.
            If EntOid.IsValid = False Then

                Dim XDa As New List(Of TypedValue)
                XDa.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, XdaNam))
                Dim SelFtr As New SelectionFilter(XDa.ToArray)

                ' One match anywhere in the drawing is enough to list the key; Value is Nothing
                ' when nothing matches.
                Dim SelRes As PromptSelectionResult = SupExtEditor.ActEdt.SelectAll(New SelectionFilter(XDa.ToArray))
                If SelRes.Value IsNot Nothing Then
                    Rtn.Add("XD¦" & XdaNam)
                End If

            Else

                Dim Ent As Entity = EntOid.GetObject()
                Dim XdaTyp = Ent.GetXDataForApplication(XdaNam)

                If XdaTyp IsNot Nothing Then
                    Rtn.Add("XD¦" & XdaNam)
                End If

            End If

        End If

        ' + Object Data

        Using MapApp As MapApplication = HostMapApplicationServices.Application

            ' Table names come from the active Map project.
            Dim ODList As System.Collections.Specialized.StringCollection = MapApp.ActiveProject.ODTables.GetTableNames

            ' Without an entity every table is listed, even an empty one; with an entity only
            ' tables that hold at least one record for it are listed.
            If EntOid.IsValid = False Then

                For Each ODNam As String In ODList
                    Rtn.Add("OD¦" & ODNam)
                Next

            Else

                For Each ODNam As String In ODList

                    Dim OdTab As ObjectData.Table = MapApp.ActiveProject.ODTables(ODNam)
                    Using OdRecs As ObjectData.Records = OdTab.GetObjectTableRecords(0, EntOid, Autodesk.Gis.Map.Constants.OpenMode.OpenForNotify, True)
                        If OdRecs.Count > 0 Then
                            Rtn.Add("OD¦" & ODNam)
                        End If
                    End Using

                Next

            End If

        End Using

        ' + Property Sets

        If EntOid.IsValid = False Then

            ' Without an entity the names come from the definitions the drawing reports in use;
            ' with one, from the definitions of the sets attached to it.
            Dim ColDefDict As New Autodesk.Aec.PropertyData.DatabaseServices.DictionaryPropertySetDefinitions(SupExtDatabase.ActDbs)

            For Each ColDefNam As String In ColDefDict.NamesInUse
                Rtn.Add("PS¦" & ColDefNam)
            Next

        Else

            Dim Ent As Entity = EntOid.GetObject
            For Each PsDefId As ObjectId In PropertyDataServices.GetPropertySets(Ent)

                Dim Dic As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

                Dim PsoDef As PropertySet = PsDefId.GetObject()

                Dim PsdDefId As ObjectId = PsoDef.PropertySetDefinition
                Dim PsdDef As PropertySetDefinition = PsdDefId.GetObject()
                Dim PsdSet As PropertySetDataCollection = PsoDef.PropertySetData

                For PsIdx As Integer = 0 To PsdSet.Count - 1
                    Dim PdObj As PropertyDefinition = PsdDef.Definitions(PsIdx)
                    Dim PsDat As PropertySetData = PsdSet(PsIdx)
                    Dim ValStr As String = PsDat.GetData.ToString
                    Dic.Add(PdObj.Name, ValStr)
                Next

                ' One key is added for each attached set, named after that set's definition.
                Rtn.Add("PS¦" & CType(PsdDef, Autodesk.Aec.DatabaseServices.DictionaryRecord).Name)

            Next

        End If

        Return Rtn

    End Function

    ''' <summary>Initialize data</summary>
    ''' <param name="EntOid">Entity object ID</param>
    ''' <param name="DatKey">Data key (TYPE¦NAME)</param>
    ''' <returns>Success flag</returns>
    ''' <remarks>Active transaction required</remarks>
    Public Function Initialize(ByVal EntOid As ObjectId,
                               ByVal DatKey As String) As Boolean

        ' Only the extended data branch sets this flag, so OD and PS return False even when they
        ' attach data.
        Dim Suc As Boolean = False

        ' Opened for write up front because every branch may change the entity.
        Dim Ent As Entity = EntOid.GetObject(Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)

        Dim Typ As String = DatKey.Substring(0, 2)
        Dim Nam As String = DatKey.Substring(3)

        Select Case Typ
            Case "XD"   ' Extended data

                ' An entity that already has the module's extended data is left untouched.
                Dim XdaTyp = Ent.GetXDataForApplication(XdaNam)

                If XdaTyp Is Nothing Then

                    ' The application name must be registered before extended data can be attached
                    ' under it.
                    SupExtDatabase.RegAppAdd(SupExtDatabase.ActDbs, XdaNam)

                    ' Seeds the entity with every field name found on any entity under the key's
                    ' application name, each with an empty value: field X is written as "X¦",
                    ' which GetData reads back as X with an empty string.
                    Dim Fields As List(Of String) = GetFields(DatKey)
                    Using rb As New ResultBuffer()
                        rb.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, XdaNam))

                        For Each Field As String In Fields
                            Dim V As String = Field & "¦"
                            rb.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, V))
                        Next

                        ' The entity is already open for write, so the upgrade is only a guard.
                        ' Assigning XData replaces this application's data on the entity.
                        If Not Ent.IsWriteEnabled Then Ent.UpgradeOpen()
                        Ent.XData = rb

                        Suc = True
                    End Using
                End If

            Case "OD"   ' Object Data

                Dim MapApp As MapApplication = HostMapApplicationServices.Application

                Using OdTab As ObjectData.Table = MapApp.ActiveProject.ODTables(Nam)
                    Using ODRs As ObjectData.Records = OdTab.GetObjectTableRecords(0, EntOid, Autodesk.Gis.Map.Constants.OpenMode.OpenForWrite, True)
                        ' A record is added only when the entity has none in this table; it
                        ' carries the defaults InitRecord fills in.
                        If ODRs.Count = 0 Then
                            Using Rec As ObjectData.Record = ObjectData.Record.Create
                                OdTab.InitRecord(Rec)
                                OdTab.AddRecord(Rec, EntOid)
                            End Using
                        End If
                    End Using
                End Using

            Case "PS"   ' Property Sets

                Dim PsDefDct As New Autodesk.Aec.PropertyData.DatabaseServices.DictionaryPropertySetDefinitions(SupExtDatabase.ActDbs)
                ' Nothing happens unless the drawing defines the named set. A set is added only
                ' when the entity has no property sets at all, so a set of another definition
                ' blocks this.
                If PsDefDct.Has(Nam, SupExtEditor.ActTrn) Then
                    Dim PsDefId As ObjectId = PsDefDct.GetAt(Nam)
                    Dim PsdIds As ObjectIdCollection = PropertyDataServices.GetPropertySets(Ent)
                    If PsdIds.Count = 0 Then
                        PropertyDataServices.AddPropertySet(Ent, PsDefId)
                    End If
                End If

            Case Else

        End Select

        Return Suc

    End Function

    ''' <summary>Remove data</summary>
    ''' <param name="EntOid">Entity object ID</param>
    ''' <param name="DatKey">Data key (TYPE¦NAME)</param>
    ''' <returns>Success flag</returns>
    ''' <remarks>Active transaction required</remarks>
    Public Function Remove(ByVal EntOid As ObjectId,
                           ByVal DatKey As String) As Boolean

        Dim Suc As Boolean = False

        Dim Typ As String = DatKey.Substring(0, 2)
        Dim Nam As String = DatKey.Substring(3)

        ' Opened for write, since every branch changes the entity or objects attached to it.
        Dim Ent As Entity = EntOid.GetObject(Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)

        Select Case Typ
            Case "XD"   ' Extended data

                ' A buffer holding only the application name clears that application's extended
                ' data from the entity; the key's name is not used.
                Ent.XData = New ResultBuffer(New TypedValue() {New TypedValue(DxfCode.ExtendedDataRegAppName, XdaNam)})
                Suc = True

            Case "OD"   ' Object Data

                Dim MapApp As MapApplication = Autodesk.Gis.Map.HostMapApplicationServices.Application

                Using OdTab As ObjectData.Table = MapApp.ActiveProject.ODTables(Nam)

                    ' Opened for write so records can be removed. Suc is set only when records
                    ' existed, so an entity without any returns False.
                    Using ODRs As ObjectData.Records = OdTab.GetObjectTableRecords(0, Ent.ObjectId, Autodesk.Gis.Map.Constants.OpenMode.OpenForWrite, True)
                        If ODRs.Count > 0 Then
                            Dim RecEnu As IEnumerator = ODRs.GetEnumerator()
                            While RecEnu.MoveNext()
                                ODRs.RemoveRecord()
                            End While
                            Suc = True
                        End If
                    End Using
                End Using

            Case "PS"   ' Property Sets

                ' Erases every property set on the entity whatever its definition, and this branch
                ' returns False even after erasing.
                For Each PsDefId As ObjectId In PropertyDataServices.GetPropertySets(Ent)
                    Dim PsoDef As PropertySet = PsDefId.GetObject(Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
                    PsoDef.Erase()
                Next

                Suc = False

            Case Else

        End Select

        Return Suc

    End Function

    ''' <summary>Set data</summary>
    ''' <param name="EntOid">Entity object ID</param>
    ''' <param name="DatKey">Data key (TYPE¦NAME)</param>
    ''' <param name="DatDic">Data dictionary</param>
    ''' <returns>Success flag</returns>
    ''' <remarks>Active transaction required</remarks>
    Public Function SetData(ByVal EntOid As ObjectId,
                            ByVal DatKey As String,
                            ByVal DatDic As Dictionary(Of String, String)) As Boolean

        ' XD and OD return True once written, PS returns True even when no set matched the key's
        ' name, and unknown types return False.
        Dim Suc As Boolean = False

        Dim Typ As String = DatKey.Substring(0, 2)
        Dim Nam As String = DatKey.Substring(3)

        Dim Ent As Entity = EntOid.GetObject(Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)

        Select Case Typ
            Case "XD"   ' Extended data

                SupExtDatabase.RegAppAdd(SupExtDatabase.ActDbs, XdaNam)
                Using Xda As New ResultBuffer()
                    Xda.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, XdaNam))
                    ' The buffer is rebuilt from the dictionary alone, so fields missing from it
                    ' are dropped, and an empty dictionary leaves only the application name, which
                    ' clears the data. Names must not contain the separator but values may: the
                    ' pair ("A", "B¦C") is stored as "A¦B¦C" and reads back the same, since
                    ' reading splits at the first separator.
                    For Each kvp As KeyValuePair(Of String, String) In DatDic
                        Dim XdaVal As String = kvp.Key & "¦" & kvp.Value
                        Xda.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, XdaVal))
                    Next

                    If Not Ent.IsWriteEnabled Then Ent.UpgradeOpen()
                    Ent.XData = Xda
                    Suc = True
                End Using

            Case "OD"   ' Object Data

                Using MapApp As MapApplication = Autodesk.Gis.Map.HostMapApplicationServices.Application

                    Using OdTab As ObjectData.Table = MapApp.ActiveProject.ODTables(Nam)

                        Using ODRs As ObjectData.Records = OdTab.GetObjectTableRecords(0, EntOid, Autodesk.Gis.Map.Constants.OpenMode.OpenForWrite, True)

                            ' Existing records in this table are deleted first, so the entity ends
                            ' with exactly one record.
                            If ODRs.Count > 0 Then
                                Dim RecEnu As IEnumerator = ODRs.GetEnumerator()
                                While RecEnu.MoveNext()
                                    ODRs.RemoveRecord()
                                End While
                            End If

                            Using Rec As ObjectData.Record = ObjectData.Record.Create

                                ' InitRecord fills in the table defaults, which fields missing
                                ' from the dictionary, holding Nothing or of unknown type keep.
                                OdTab.InitRecord(Rec)

                                Using Flds As FieldDefinitions = OdTab.FieldDefinitions
                                    ' Values pair with field definitions by position and are
                                    ' looked up by field name through the dictionary's own
                                    ' comparer, which ignores case for dictionaries from GetData.
                                    For ValIdx As Integer = 0 To Rec.Count - 1

                                        Dim Val As MapValue = Rec(ValIdx)
                                        Using Fld As FieldDefinition = Flds(ValIdx)

                                            If Fld.Name IsNot Nothing Then
                                                If DatDic.ContainsKey(Fld.Name) Then
                                                    Dim ValStr As String = DatDic(Fld.Name)
                                                    If ValStr IsNot Nothing Then
                                                        Select Case Val.Type
                                                            Case DataType.Character
                                                                Val.Assign(ValStr)
                                                            Case DataType.Integer
                                                                Val.Assign(ValStr.ToInteger)
                                                            Case DataType.Point
                                                                ' Point text is parsed into Pnt by
                                                                ' SupExtPoint3d.SetByString before it is assigned.
                                                                Dim Pnt As Point3d = Nothing
                                                                SupExtPoint3d.SetByString(Pnt, ValStr)
                                                                Val.Assign(Pnt)
                                                            Case DataType.Real
                                                                Val.Assign(ValStr.ToDouble)
                                                        End Select
                                                    End If
                                                End If
                                            End If

                                        End Using

                                    Next

                                End Using

                                ' The record is attached only after every value has been set.
                                OdTab.AddRecord(Rec, EntOid)

                            End Using
                        End Using
                    End Using

                End Using

                Suc = True

            Case "PS"   ' Property Sets

                Dim PsDefDct As New Autodesk.Aec.PropertyData.DatabaseServices.DictionaryPropertySetDefinitions(SupExtDatabase.ActDbs)
                ' A set of the named definition is added only when the entity has no property sets
                ' at all.
                If PsDefDct.Has(Nam, SupExtEditor.ActTrn) Then
                    Dim PsDefId As ObjectId = PsDefDct.GetAt(Nam)
                    Dim PsdIds As ObjectIdCollection = PropertyDataServices.GetPropertySets(Ent)
                    If PsdIds.Count = 0 Then
                        PropertyDataServices.AddPropertySet(Ent, PsDefId)
                    End If
                End If

                ' Writes only into sets whose definition name equals the key's name; other sets
                ' stay unchanged.
                For Each PsDefId As ObjectId In PropertyDataServices.GetPropertySets(Ent)
                    Dim PsoDef As PropertySet = PsDefId.GetObject(Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)

                    Dim PsdDefId As ObjectId = PsoDef.PropertySetDefinition
                    Dim PsdDef As PropertySetDefinition = PsdDefId.GetObject(Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)

                    If PsdDef.Name = Nam Then
                        Dim PsdSet As PropertySetDataCollection = PsoDef.PropertySetData

                        ' Definitions and data items pair by index. Dictionary entries with no
                        ' matching property are ignored, and properties of types other than the
                        ' four handled keep their current values.
                        For PsIdx As Integer = 0 To PsdSet.Count - 1
                            Dim PdObj As PropertyDefinition = PsdDef.Definitions(PsIdx)

                            If DatDic.ContainsKey(PdObj.Name) Then
                                Dim PsDat As PropertySetData = PsdSet(PsIdx)
                                Dim ValStr As String = DatDic(PdObj.Name)

                                Select Case PdObj.DataType
                                    Case Autodesk.Aec.PropertyData.DataType.TrueFalse
                                        PsDat.SetData(ValStr.ToBoolean)
                                    Case Autodesk.Aec.PropertyData.DataType.Integer
                                        PsDat.SetData(ValStr.ToInteger)
                                    Case Autodesk.Aec.PropertyData.DataType.Real
                                        PsDat.SetData(ValStr.ToDouble)
                                    Case Autodesk.Aec.PropertyData.DataType.Text
                                        PsDat.SetData(ValStr)
                                End Select

                            End If

                        Next
                    End If
                Next

                Suc = True

            Case Else

        End Select

        Return Suc

    End Function

End Module
