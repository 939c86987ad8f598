' Reads, replaces and removes the object data records that the active Map project attaches to
' drawing entities, across every table the project defines. Each routine for one entity walks the
' names from GetTableNames and queries that table's records for the given ObjectId, so its result
' gathers data from all tables. ObjDataPut takes the same List(Of Record) shape that ObjDataGet
' returns and routes each record back to its table by name, ignoring case. ObjDataTable and
' ObjDataDict flatten records into a DataTable or a string dictionary. No state is kept between
' calls; each one fetches the host Map application again.
Imports System.Data
Imports Autodesk.Gis.Map
Imports Autodesk.Gis.Map.ObjectData
Imports Autodesk.Gis.Map.Constants
Imports Autodesk.Gis.Map.Utilities
Imports ObjectId = Autodesk.AutoCAD.DatabaseServices.ObjectId
Imports BlockTableRecord = Autodesk.AutoCAD.DatabaseServices.BlockTableRecord

Public Module ObjDataSupp
    '===================================================================
    '   记录表数据 : 删除一个图元的所有数据
    Public Function ObjDataDel(EntOid As ObjectId) As Boolean
        '---------------------------------------------------------
        Dim BnOk As Boolean = False ' 返回标志
        '---------------------------------------------------------
        Dim MapApp As MapApplication = HostMapApplicationServices.Application
        '---------------------------------------------------------
        For Each OdaTbn As String In MapApp.ActiveProject.ODTables.GetTableNames
            '---------------------------------------------------------
            Dim RecCol As Records = MapApp.ActiveProject. _
                ODTables(OdaTbn).GetObjectTableRecords(0, EntOid, OpenMode.OpenForWrite, True)
            ' Records are opened for write here because RemoveRecord needs them writable; an
            ' entity with no data in this table is skipped without changing the flag.
            If RecCol.Count > 0 Then
                '---------------------------------------------------------
                For Each OdaRec As Record In RecCol
                    ' RemoveRecord is called on the collection, not on OdaRec, once for each
                    ' record the enumeration yields.
                    RecCol.RemoveRecord()
                Next
                '---------------------------------------------------------
                BnOk = True
            End If
            ' Each table's collection is disposed before the next table is queried, so
            ' write-opened records do not stay open across the loop.
            RecCol.Dispose()
        Next
        '---------------------------------------------------------
        Return BnOk
    End Function

    '===================================================================
    '   记录表数据 : 获取一个图元的所有数据
    Public Function ObjDataGet(EntOid As ObjectId) As List(Of Record)
        '---------------------------------------------------------
        Dim RecLst As New List(Of Record) ' 返回记录集
        '---------------------------------------------------------
        Dim MapApp As MapApplication = HostMapApplicationServices.Application
        '---------------------------------------------------------
        For Each OdaTbn As String In MapApp.ActiveProject.ODTables.GetTableNames
            '---------------------------------------------------------
            Dim RecCol As Records = MapApp.ActiveProject. _
                ODTables(OdaTbn).GetObjectTableRecords(0, EntOid, OpenMode.OpenForRead, True)
            ' Opened read-only, so the list gathers records from every table in the order
            ' GetTableNames gives; an entity with data in two tables yields records from both.
            If RecCol.Count > 0 Then
                For Each OdaRec As Record In RecCol
                    ' Each record keeps its TableName, which ObjDataPut later uses to send it back
                    ' to the matching table.
                    RecLst.Add(OdaRec)
                Next
            End If
        Next
        '---------------------------------------------------------
        Return RecLst
    End Function

    '===================================================================
    '   记录表数据 : 设置一个图元的所有数据
    Public Function ObjDataPut(EntOid As ObjectId, RecCol As List(Of Record)) As Boolean
        '---------------------------------------------------------
        Dim BnOk As Boolean = False ' 返回标志
        '---------------------------------------------------------
        Dim MapApp As MapApplication = HostMapApplicationServices.Application
        '---------------------------------------------------------
        For Each OdaTbn As String In MapApp.ActiveProject.ODTables.GetTableNames
            ' 删除旧记录
            Dim OdaTable As Table = MapApp.ActiveProject.ODTables(OdaTbn)
            ' Existing data is replaced rather than merged: all records the entity has in this
            ' table are removed before the supplied ones are added.
            Dim RecTemp As Records = OdaTable.GetObjectTableRecords(0, EntOid, OpenMode.OpenForWrite, True)
            If RecTemp.Count > 0 Then
                For Each OdaRec As Record In RecTemp
                    RecTemp.RemoveRecord()
                Next
                BnOk = True
            End If
            ' Released before AddRecord runs, so the old write-opened records are closed while the
            ' new ones are attached.
            RecTemp.Dispose()
            ' 添加新记录
            For Each OdaRec As Record In RecCol
                ' Both names are upper-cased, so a record whose TableName is "parcels" goes to
                ' table "PARCELS"; a record that matches no table is added nowhere.
                If OdaRec.TableName.ToUpper = OdaTbn.ToUpper Then
                    OdaTable.AddRecord(OdaRec, EntOid)
                End If
            Next
            ' This runs for every table, so the result is True whenever the project defines at
            ' least one table and False only when it defines none.
            BnOk = True
        Next
        '---------------------------------------------------------
        Return BnOk
    End Function

    '===================================================================
    '   记录表数据 : 获取一个表所有数据
    Public Function ObjDataTable(OdaTbn As String) As DataTable
        '---------------------------------------------------------
        Dim DatTbl As New DataTable
        '---------------------------------------------------------
        Dim MapApp As MapApplication = HostMapApplicationServices.Application
        '---------------------------------------------------------
        ' 1. 设置表的结构
        Dim FldDef As Autodesk.Gis.Map.ObjectData.FieldDefinitions = MapApp.ActiveProject.ODTables(OdaTbn).FieldDefinitions
        ' Columns follow the table's field order. Point and UnknownType fields become String
        ' columns, and a field type not listed adds no column.
        For i As Integer = 0 To FldDef.Count - 1
            Dim FldTmp As Autodesk.Gis.Map.ObjectData.FieldDefinition = FldDef.Item(i)
            With DatTbl
                Select Case FldTmp.Type
                    Case DataType.Character
                        .Columns.Add(FldTmp.Name, GetType(String))
                    Case DataType.Integer
                        .Columns.Add(FldTmp.Name, GetType(Integer))
                    Case DataType.Point
                        .Columns.Add(FldTmp.Name, GetType(String))
                    Case DataType.Real
                        .Columns.Add(FldTmp.Name, GetType(Double))
                    Case DataType.UnknownType
                        .Columns.Add(FldTmp.Name, GetType(String))
                End Select
            End With
        Next
        '2. 设置表的数据
        Dim ObjBrn As BlockTableRecord = ModelSpace(ActDbs, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
        ' Records are fetched for each entity in model space. Rows are then filtered below
        ' by table name, compared case-insensitively.
        For Each EntId As ObjectId In ObjBrn
        ' Unlike the per-table queries, this fetches the entity's records from all tables in one
        ' call, which is why the TableName test below is needed.
        Dim RecCol As Records = MapApp.ActiveProject.ODTables.GetObjectRecords(0&, EntId, (OpenMode.OpenForRead), False)
        If RecCol.Count > 0 Then
            '---------------------------------------------------------
            For Each OdaRec As Record In RecCol
                '---------------------------------------------------------
                If OdaRec.TableName.ToUpper = OdaTbn.ToUpper Then
                    '---------------------------------------------------------
                    Dim DtRow As DataRow = DatTbl.Rows.Add()
                    '---------------------------------------------------------
                    For i As Integer = 0 To OdaRec.Count - 1
                        '---------------------------------------------------------
                        Dim RecVal As MapValue = OdaRec.Item(i)
                        ' The field definition is taken by position from the requested table, so
                        ' value i of a record is written to the column named after field i.
                        Dim FldDf As Autodesk.Gis.Map.ObjectData.FieldDefinition = FldDef.Item(i)
                        '---------------------------------------------------------
                        Select Case RecVal.Type
                            ' Point values are not written, so their String columns stay DBNull in
                            ' each added row; other unlisted types are left DBNull too.
                            Case DataType.Point
                            Case DataType.Character
                                DtRow.Item(FldDf.Name) = RecVal.StrValue
                            Case DataType.Integer
                                DtRow.Item(FldDf.Name) = RecVal.Int32Value
                            Case DataType.Real
                                DtRow.Item(FldDf.Name) = RecVal.DoubleValue
                        End Select
                    Next
                End If
                '---------------------------------------------------------
            Next
        End If
        ' Disposed once per entity, whether or not any of its records matched the table.
        RecCol.Dispose()
        Next
        '---------------------------------------------------------
        Return DatTbl
    End Function

    '===================================================================
    '   记录表数据 : 获取一个图元的所有数据的字典
    Public Function ObjDataDict(EntOid As ObjectId) As Dictionary(Of String, String)
        '-------------------------------------------------------------
        Dim ObjDict As New Dictionary(Of String, String)
        '-------------------------------------------------------------
        Dim MapApp As MapApplication = HostMapApplicationServices.Application
        '-------------------------------------------------------------
        For Each OdaTbn As String In MapApp.ActiveProject.ODTables.GetTableNames
            '---------------------------------------------------------
            Dim OdaTab As Table = MapApp.ActiveProject.ODTables(OdaTbn)
            ' Each key is "table|field", for example "Parcels|Area". With two records from the same
            ' table on one entity, a repeated key takes the value of the later record.
            Dim OdaRecs As Records = OdaTab.GetObjectTableRecords(0, EntOid, OpenMode.OpenForRead, True)
            If OdaRecs.Count > 0 Then
                ' Field definitions are read once per table and indexed by position, pairing value
                ' i of each record with field i.
                Dim OdaFds As Autodesk.Gis.Map.ObjectData.FieldDefinitions = OdaTab.FieldDefinitions
                For Each OdaRec As Record In OdaRecs
                    For i As Integer = 0 To OdaRec.Count - 1
                        Dim RecVal As MapValue = OdaRec.Item(i)
                        Dim RecFld As Autodesk.Gis.Map.ObjectData.FieldDefinition = OdaFds.Item(i)
                        Select Case RecVal.Type
                            Case Autodesk.Gis.Map.Constants.DataType.Character
                                ObjDict(OdaTbn & "|" & RecFld.Name) = RecVal.StrValue
                            Case Autodesk.Gis.Map.Constants.DataType.Integer
                                ObjDict(OdaTbn & "|" & RecFld.Name) = RecVal.Int32Value.ToString
                            Case Autodesk.Gis.Map.Constants.DataType.Point
                                ' Unlike ObjDataTable, point values are kept here as text built by
                                ' ToStringXYZ; value types not listed in this Select Case add no
                                ' key.
                                ObjDict(OdaTbn & "|" & RecFld.Name) = ToStringXYZ(RecVal.Point, "")
                            Case Autodesk.Gis.Map.Constants.DataType.Real
                                ' Integer and Real values are converted with ToString under the
                                ' current culture, so a real such as 1.5 may read "1,5" where the
                                ' comma is the decimal separator.
                                ObjDict(OdaTbn & "|" & RecFld.Name) = RecVal.DoubleValue.ToString
                        End Select
                    Next
                Next
            End If
        Next
        '----------------------------------------------------
        Return ObjDict
        '----------------------------------------------------
    End Function

    '===================================================================
    '   记录表数据 : 获取现存的表清单
    Public Function ObjDataTables() As List(Of String)
        '---------------------------------------------------------
        Dim OdaTbl As New List(Of String)
        '---------------------------------------------------------
        Dim mapApp As MapApplication = HostMapApplicationServices.Application
        ' Names are copied into a new list in the order GetTableNames returns them; a project with
        ' no tables yields an empty list.
        For Each OdaTN As String In mapApp.ActiveProject.ODTables.GetTableNames
            OdaTbl.Add(OdaTN)
        Next
        '-----------------------------------
        Return OdaTbl
    End Function
End Module
