' Reads, replaces, deletes and tabulates AutoCAD Map object data on drawing entities, using the
' object data tables of the active Map project. Each per-entity function walks every table name in
' the project, gets that table's records for the entity, and then acts on them. Nothing is cached
' between calls, so each call sees the project's current tables. Records from ObjDataGet have the
' shape ObjDataPut expects, and ObjDataPut attaches each one to the table whose name matches,
' ignoring case. ObjDataTable builds one DataTable for a single object data table by scanning
' every entity in model space.
Imports System.Collections.Generic
Imports System.Data
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.DatabaseServices

Imports ODT = Autodesk.Gis.Map.ObjectData
Imports Autodesk.Gis.Map

Public Module ObjDataSupp
    ''' <summary>
    ''' Delete record(s) from the given entity
    ''' </summary>
    Public Function ObjDataDel(EntOid As ObjectId) As Boolean
        ' Becomes True as soon as any table holds at least one record for the entity, and stays
        ' False if the entity has no object data at all.
        Dim ReVal As Boolean = False
        Dim mapApp As MapApplication = HostMapApplicationServices.Application
        Dim tbnc As System.Collections.Specialized.StringCollection = mapApp.ActiveProject.ODTables.GetTableNames()

        ' loop through the table names
        For Each ost As String In tbnc
            Dim tbl As ODT.Table = mapApp.ActiveProject.ODTables(ost)
            ' The records are opened for write because they are removed in place below.
            Dim recs As ODT.Records = tbl.GetObjectTableRecords(0, EntOid, Constants.OpenMode.OpenForWrite, True)
            If recs.Count > 0 Then
                ' loop through the objdata records
                Dim ie As IEnumerator = recs.GetEnumerator()
                ' RemoveRecord is called once for each enumerated record, so the number of
                ' removals equals the number of records found for this table.
                Do While ie.MoveNext()
                    recs.RemoveRecord()
                Loop
                ReVal = True
            End If
            ' The write-opened records of each table are disposed before the next table is opened.
            recs.Dispose()
        Next
        Return ReVal
    End Function

    ''' <summary>
    ''' Get Records from the given entity
    ''' </summary>
    Public Function ObjDataGet(EntOid As ObjectId) As List(Of ODT.Record)
        ' Records are gathered table by table in project order. The list is empty when the entity
        ' carries no object data.
        Dim ReVal As New List(Of ODT.Record)
        Dim mapApp As MapApplication = HostMapApplicationServices.Application
        Dim tbnc As System.Collections.Specialized.StringCollection = mapApp.ActiveProject.ODTables.GetTableNames()

        ' loop through the table names
        For Each ost As String In tbnc
            Dim tbl As ODT.Table = mapApp.ActiveProject.ODTables(ost)
            ' The records are opened for read only, and they are added to the result without being
            ' disposed here.
            Dim recs As ODT.Records = tbl.GetObjectTableRecords(0, EntOid, Constants.OpenMode.OpenForRead, True)
            If recs.Count > 0 Then
                For Each rec As ODT.Record In recs
                    ReVal.Add(rec)
                Next
            End If
        Next
        Return ReVal
    End Function

    ''' <summary>
    ''' Put Records to the given entity
    ''' </summary>
    Public Function ObjDataPut(EntOid As ObjectId, RecCol As List(Of ODT.Record)) As Boolean
        Dim ReVal As Boolean = False
        Dim mapApp As MapApplication = HostMapApplicationServices.Application
        Dim tbnc As System.Collections.Specialized.StringCollection = mapApp.ActiveProject.ODTables.GetTableNames()

        ' loop through the table names
        For Each ost As String In tbnc
            Dim tbl As ODT.Table = mapApp.ActiveProject.ODTables(ost)
            ' The existing records of this table are cleared first, so Put replaces the entity's
            ' data in each table instead of adding to it.
            Dim recs As ODT.Records = tbl.GetObjectTableRecords(0, EntOid, Constants.OpenMode.OpenForWrite, True)
            If recs.Count > 0 Then
                ' loop through the objdata records
                Dim ie As IEnumerator = recs.GetEnumerator()
                Do While ie.MoveNext()
                    recs.RemoveRecord()
                Loop
                ReVal = True
            End If
            recs.Dispose()

            For Each rec As ODT.Record In RecCol
                ' Table names are compared in upper case. For example, a record with TableName
                ' "Parcels" is added to table "PARCELS". A record whose table name matches no
                ' project table is never added.
                If rec.TableName.ToUpper = ost.ToUpper Then
                    tbl.AddRecord(rec, EntOid)
                End If
            Next
            ' This is set for every table visited, so the function returns True whenever the
            ' project has at least one table, and False only when it has none.
            ReVal = True
        Next
        Return ReVal
    End Function

    ''' <summary>
    ''' Return: the Object Data  table from Active DB Model Space
    ''' </summary>
    Public Function ObjDataTable(OdaTbn As String) As System.Data.DataTable
        Dim t As System.Data.DataTable = New System.Data.DataTable()

        Dim mapApp As MapApplication = HostMapApplicationServices.Application
        Dim tbl As ODT.Table = mapApp.ActiveProject.ODTables(OdaTbn)
        Dim flds As ODT.FieldDefinitions = tbl.FieldDefinitions
        ' Columns follow the order of the field definitions. A field whose type matches none of
        ' the cases below gets no column.
        For i As Integer = 0 To flds.Count - 1
            Dim ofd = flds(i)
            Select Case ofd.Type
                Case Constants.DataType.Character
                    t.Columns.Add(ofd.Name, GetType(String))
                Case Constants.DataType.Integer
                    t.Columns.Add(ofd.Name, GetType(Integer))
                Case Constants.DataType.Point
                    t.Columns.Add(ofd.Name, GetType(String))
                Case Constants.DataType.Real
                    t.Columns.Add(ofd.Name, GetType(Double))
                Case Constants.DataType.UnknownType
                    t.Columns.Add(ofd.Name, GetType(String))
            End Select
        Next

        ' Model space of the active database is opened for read; its entities are only inspected.
        Dim acBlkRec As BlockTableRecord = SupExtDatabase.ModelSpace(SupExtDatabase.ActDbs(), OpenMode.ForRead)
        ' These records are read for the ObjectId of each entity in model space and then filtered by
        ' table name, ignoring case.
        For Each entId As ObjectId In acBlkRec
        Dim recs As ODT.Records = mapApp.ActiveProject.ODTables.GetObjectRecords(0, entId, Constants.OpenMode.OpenForRead, False)
        If recs.Count > 0 Then
            For Each rec As ODT.Record In recs
                If rec.TableName.ToUpper = OdaTbn.ToUpper Then
                    ' Values are written by position: value j is stored under the name of field
                    ' definition j, which relies on the record's value order matching the table's
                    ' field order.
                    Dim r As DataRow = t.Rows.Add()
                    For j As Integer = 0 To rec.Count - 1
                        Dim mv = rec(j)
                        Dim ofd = flds(j)
                        ' The branch is chosen by the value's own type. Point values fall into an
                        ' empty case, so their string column stays DBNull.
                        Select Case mv.Type
                            Case Constants.DataType.Character
                                r(ofd.Name) = mv.StrValue
                            Case Constants.DataType.Integer
                                r(ofd.Name) = mv.Int32Value
                            Case Constants.DataType.Point
                            Case Constants.DataType.Real
                                r(ofd.Name) = mv.DoubleValue
                        End Select
                    Next
                End If
            Next
        End If
        Next

        Return t
    End Function

    ''' <summary>
    ''' Return: ObjDataDictionary table from the given entity
    ''' </summary>
    Public Function ObjDataDict(EntOid As ObjectId) As Dictionary(Of String, String)
        ' Keys take the form "table|field", for example "ROADS|WIDTH". When one table has several
        ' records for the entity, later records overwrite earlier ones, so each key keeps the last
        ' record's value.
        Dim t As New Dictionary(Of String, String)

        Dim mapApp As MapApplication = HostMapApplicationServices.Application
        Dim tbnc As System.Collections.Specialized.StringCollection = mapApp.ActiveProject.ODTables.GetTableNames()

        ' loop through the table names
        For Each ost As String In tbnc
            Dim tbl As ODT.Table = mapApp.ActiveProject.ODTables(ost)
            Dim recs As ODT.Records = tbl.GetObjectTableRecords(0, EntOid, Constants.OpenMode.OpenForRead, True)
            If recs.Count > 0 Then
                Dim flds As ODT.FieldDefinitions = tbl.FieldDefinitions
                ' loop through the objdata records
                For Each rec As ODT.Record In recs
                    For i As Integer = 0 To rec.Count - 1
                        Dim mv = rec(i)
                        ' Field definition i names value i, the same positional pairing that
                        ' ObjDataTable uses.
                        Dim fdn = flds(i)
                        Select Case mv.Type
                            Case Constants.DataType.Character
                                t(ost + "|" + fdn.Name) = mv.StrValue
                            Case Constants.DataType.Integer
                                t(ost + "|" + fdn.Name) = mv.Int32Value.ToString
                            Case Constants.DataType.Point
                                t(ost + "|" + fdn.Name) = mv.Point.ToStringXYZ("")
                            Case Constants.DataType.Real
                                t(ost + "|" + fdn.Name) = mv.DoubleValue.ToString
                        End Select
                    Next
                Next
            End If
        Next
        Return t
    End Function

    ''' <summary>
    ''' Return: the objdata table names from the ACTIVE project
    ''' </summary>
    Public Function ObjDataTables() As List(Of String)
        ' The names are copied from the StringCollection into a new list in the same order.
        Dim t As New List(Of String)
        Dim mapApp As MapApplication = HostMapApplicationServices.Application
        Dim tbnc As System.Collections.Specialized.StringCollection = mapApp.ActiveProject.ODTables.GetTableNames()
        For Each nt As String In tbnc
            t.Add(nt)
        Next
        Return t
    End Function
End Module
