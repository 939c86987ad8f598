' Editor commands that read, copy, move or strip the object data attached to drawing entities
' through EntityData, where each entity holds named tables that map field names to string values.
' Each command first prompts for what it needs (an entity, a selection set, points, keywords or
' text) and leaves on any non-OK prompt status before a transaction is opened. The work then runs
' inside one transaction on the active database, ActDbs, with prompts and messages going through
' ActEdt. Break and Explode replace an entity with new pieces in model space and carry its tables
' onto each piece. Copy and Delete transfer or clear data, and Elevate, FindValue and Highlight
' use stored values to set elevation, build a selection or highlight entities.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

Public Module ObjDataCmds

    ''' <summary>
    ''' Splits one picked curve at one or two picked points, replaces it with the resulting pieces
    ''' and gives every piece the original's object data.
    ''' </summary>
    Public Sub Break()

        SetCommandHelp(ActEdt, "")    'deactivo help en línea

        Dim eopt As PromptEntityOptions = New PromptEntityOptions(vbLf & "DS> Select Object to Break:")
        eopt.SetRejectMessage(vbLf & "DS> Selection Error !")
        Dim eres As PromptEntityResult
        eres = ActEdt.GetEntity(eopt)
        If eres.Status <> PromptStatus.OK Then Exit Sub

        Using tr As Transaction = ActDbs.TransactionManager.StartTransaction
            Dim ms As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)
            ' TryCast yields Nothing for any entity that is not a Curve, such as text or a block
            ' reference, which leads to the message in the Else branch instead of a split.
            Dim ct As Curve = TryCast(eres.ObjectId.GetObject(OpenMode.ForWrite), Curve)

            If ct IsNot Nothing Then
                Dim pp1 As PromptPointOptions = New PromptPointOptions(vbCrLf & "DS> First Break Point:")
                Dim pr1 As PromptPointResult

                pr1 = ActEdt.GetPoint(pp1)
                If pr1.Status = PromptStatus.OK Then

                    Dim pp2 As PromptPointOptions = New PromptPointOptions(vbCrLf & "DS> Second Break Point:")
                    Dim pr2 As PromptPointResult

                    pr2 = ActEdt.GetPoint(pp2)
                    If pr2.Status = PromptStatus.OK Then

                        Try
                            ' Table names are read while the original still exists; its data is
                            ' copied onto the pieces inside the loop below, and only after that is
                            ' the original erased.
                            Dim tables As List(Of String) = EntityData.GetTables(eres.ObjectId)

                            ' Each picked point is projected onto the curve, and False keeps the
                            ' projection within the curve's own extent, so a click beside the line
                            ' still breaks at the nearest spot on it.
                            Dim pt1 As Point3d = ct.GetClosestPointTo(pr1.Value, False)
                            Dim pt2 As Point3d = ct.GetClosestPointTo(pr2.Value, False)

                            Dim pc As Point3dCollection = New Point3dCollection
                            pc.Add(pt1)
                            ' Picking the same spot twice gives pt1 equal to pt2, so only one
                            ' split point is passed and the curve is cut once rather than at a
                            ' duplicated location.
                            If pt1.Equals(pt2) = False Then pc.Add(pt2)

                            Dim dbc As DBObjectCollection
                            dbc = ct.GetSplitCurves(pc)

                            If dbc.Count > 0 Then
                                '--------------------------------------------
                                '        Creando los nuevos objetos
                                '--------------------------------------------
                                ' Renuevo la información asociada
                                For Each obj As DBObject In dbc
                                    ' A piece has a usable ObjectId only after it is appended to
                                    ' model space and registered with the transaction, which
                                    ' SetData below relies on.
                                    ms.AppendEntity(obj)
                                    tr.AddNewlyCreatedDBObject(obj, True)
                                    For Each tb As String In tables
                                        ' Every table of the original is read and written whole
                                        ' onto each piece, so a line broken into two pieces ends
                                        ' up with two full copies of the data.
                                        Dim dsf As Dictionary(Of String, String) = EntityData.GetData(eres.ObjectId, tb)
                                        EntityData.SetData(obj.ObjectId, tb, dsf)
                                    Next
                                Next
                            End If

                            '--------------------------------------------
                            '      Borrando el objeto original
                            '--------------------------------------------
                            ct.Erase()
                            ct.Dispose()

                        Catch ex As Exception
                        End Try
                    End If
                End If
            Else
                EchoString(ActEdt, "DS> Selected object is not linear !!!", True)
            End If
            ' Commit is reached on every path through the Using block, including a non-curve pick
            ' or a cancelled point prompt, in which case nothing was changed.
            tr.Commit()

        End Using

    End Sub

    ''' <summary>
    ''' Copies the object data of one picked source entity onto every entity in a second selection.
    ''' </summary>
    Public Sub Copy()

        SetCommandHelp(ActEdt, "")    'deactivo help en línea

        Dim eopt As PromptEntityOptions = New PromptEntityOptions(vbLf & "DS> Select Source Object:")
        Dim eres As PromptEntityResult
        eres = ActEdt.GetEntity(eopt)
        If eres.Status <> PromptStatus.OK Then Exit Sub

        Dim src As ObjectId = eres.ObjectId
        ActEdt.WriteMessage(vbLf & "DS> Select Target Objects ...")
        Dim tlv As New List(Of TypedValue)
        ' DxfCode.Start with "*" matches any entity type, so this filter admits everything the
        ' user picks; the same filter is built in each selection command below.
        tlv.Add(New TypedValue(DxfCode.Start, "*"))
        Dim sfl As New SelectionFilter(tlv.ToArray)
        Dim sss As PromptSelectionResult = ActEdt.GetSelection(sfl)
        If sss.Status <> PromptStatus.OK Then Exit Sub

        Using tr As Transaction = ActDbs.TransactionManager.StartTransaction
            For Each obj As ObjectId In sss.Value.GetObjectIds
                EntityData.CopyData(src, obj)
            Next
            tr.Commit()
        End Using

    End Sub

    ''' <summary>
    ''' Removes every object data table from each selected entity and reports how many entities had
    ''' any.
    ''' </summary>
    Public Sub Delete()

        SetCommandHelp(ActEdt, "")    'deactivo help en línea

        ActEdt.WriteMessage(vbLf & "DS> Select Objects ...")
        Dim tlv As New List(Of TypedValue)
        tlv.Add(New TypedValue(DxfCode.Start, "*"))
        Dim sfl As New SelectionFilter(tlv.ToArray)
        Dim sss As PromptSelectionResult = ActEdt.GetSelection(sfl)
        If sss.Status <> PromptStatus.OK Then Exit Sub

        Dim c As Integer = 0
        Using tr As Transaction = ActDbs.TransactionManager.StartTransaction
            For Each obj As ObjectId In sss.Value.GetObjectIds
                Dim tables As List(Of String) = EntityData.GetTables(obj)
                For Each table As String In tables
                    Dim strs As Dictionary(Of String, String)
                    strs = EntityData.GetData(obj, table)
                    EntityData.Remove(obj, table)
                Next
                ' The count is per entity, not per table: an entity with three tables adds one,
                ' and one with none adds nothing.
                If tables.Count > 0 Then c += 1
            Next
            tr.Commit()
        End Using

        EchoString(ActEdt, "DS> Object data removed from " & c.ToString & " objects.", True)  'muestra en console

    End Sub

    ''' <summary>
    ''' Sets the elevation of selected entities from a numeric field that the user picks from a
    ''' list.
    ''' </summary>
    Public Sub Elevate()

        SetCommandHelp(ActEdt, "")   'desactivo AUTODesk Help

        ActEdt.WriteMessage(vbLf & "DS> Select Objects ...")
        Dim tlv As New List(Of TypedValue)
        tlv.Add(New TypedValue(DxfCode.Start, "*"))
        Dim sfl As New SelectionFilter(tlv.ToArray)
        Dim sss As PromptSelectionResult = ActEdt.GetSelection(sfl)
        If sss.Status <> PromptStatus.OK Then Exit Sub

        Dim c As Integer = 0

        Using tr As Transaction = ActDbs.TransactionManager.StartTransaction

            Dim ms As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)
            ' The first table name in the list returned for ObjectId.Null supplies both the field
            ' list offered to the user and the data read from every entity below.
            Dim table0 As List(Of String) = EntityData.GetTables(ObjectId.Null)
            '------------------------------------------------------------------------
            '       Escojo datos a importar
            '------------------------------------------------------------------------
            Dim fds As List(Of String) = EntityData.GetFields(table0(0))
            ' Sorting happens before the list is shown, so the numbered choices and the indexes
            ' into fds agree.
            fds.Sort()
            Dim pir As PromptIntegerResult = ListSelect(ActEdt, fds, "Enter Choice")
            If pir.Status <> PromptStatus.OK Then Exit Sub
            ' The chosen number is treated as 1-based: with sorted fields HEIGHT and NAME,
            ' entering 1 gives fds(0), HEIGHT.
            Dim fld As String = fds(pir.Value - 1)

            For Each obj As ObjectId In sss.Value.GetObjectIds
                Dim ent As Entity = obj.GetObject(OpenMode.ForWrite)
                Dim dsf As Dictionary(Of String, String) = EntityData.GetData(obj, table0(0))
                ' Entities that lack the chosen field in that table keep their elevation and are
                ' not counted.
                If dsf.ContainsKey(fld) Then
                    Dim elv As Double = ToDouble(dsf.Item(fld))
                    SetElevation(ent, elv)
                    c += 1
                End If
            Next
            tr.Commit()

            ' When no entity carried the field, nothing is echoed.
            If c > 0 Then
                EchoString(ActEdt, "DS> Total of (" & c & ") Objects Elevated.", True)
            End If

        End Using

    End Sub

    ''' <summary>
    ''' Explodes each selected entity into its components, places them in model space with the
    ''' source's object data and erases the source.
    ''' </summary>
    Public Sub Explode()

        SetCommandHelp(ActEdt, "")    'deactivo help en línea

        ActEdt.WriteMessage(vbLf & "DS> Select Objects to Explode ...")
        Dim tlv As New List(Of TypedValue)
        tlv.Add(New TypedValue(DxfCode.Start, "*"))
        Dim sfl As New SelectionFilter(tlv.ToArray)
        Dim sss As PromptSelectionResult = ActEdt.GetSelection(sfl)
        If sss.Status <> PromptStatus.OK Then Exit Sub

        Using tr As Transaction = ActDbs.TransactionManager.StartTransaction
            Dim ms As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)

            For Each obj As ObjectId In sss.Value.GetObjectIds
                Dim ent As Entity = obj.GetObject(OpenMode.ForWrite)
                ' Tables are read from the source before it is exploded and erased.
                Dim tables As List(Of String) = EntityData.GetTables(obj)
                Try
                    Dim dbc As DBObjectCollection = New DBObjectCollection
                    ' An exception raised for one entity is caught below and the loop moves on to
                    ' the next selected entity.
                    ent.Explode(dbc)
                    If dbc.Count > 0 Then

                        '--------------------------------------------
                        '        Creando los nuevos objetos
                        '--------------------------------------------
                        ' Renuevo la información asociada
                        For Each odb As DBObject In dbc
                            ' A component must be appended and registered before CopyData can
                            ' attach data to its ObjectId.
                            ms.AppendEntity(odb)
                            tr.AddNewlyCreatedDBObject(odb, True)
                            For Each tb As String In tables
                                Dim dsf As Dictionary(Of String, String) = EntityData.GetData(obj, tb)
                                EntityData.CopyData(obj, odb.ObjectId)
                            Next
                        Next
                        ' The source is erased only when at least one component was produced, so
                        ' an entity that explodes to nothing stays in place.
                        ent.Erase()
                    End If
                Catch ex As Exception
                End Try
            Next

            tr.Commit()

        End Using

    End Sub

    ''' <summary>
    ''' Selects the entities that have a field whose name matches a wildcard pattern and whose value
    ''' contains given text.
    ''' </summary>
    Public Sub FindValue()

        SetCommandHelp(ActEdt, "")    'deactivo help en línea

        ActEdt.WriteMessage(vbLf & "DS> Select Objects to Evaluate ...")
        Dim tlv As New List(Of TypedValue)
        tlv.Add(New TypedValue(DxfCode.Start, "*"))
        Dim sfl As New SelectionFilter(tlv.ToArray)
        Dim sss As PromptSelectionResult = ActEdt.GetSelection(sfl)
        If sss.Status <> PromptStatus.OK Then Exit Sub

        Dim pso As PromptStringOptions = New PromptStringOptions(vbCrLf & "DS> Field Name: ")
        ' With "*" as the default, pressing Enter makes the Like test below match every field
        ' name.
        pso.DefaultValue = "*"
        pso.UseDefaultValue = True
        Dim psr As PromptResult = ActEdt.GetString(pso)
        If psr.Status <> PromptStatus.OK Then Exit Sub
        Dim fld As String = psr.StringResult

        Dim pso1 As PromptStringOptions = New PromptStringOptions(vbCrLf & "DS> Field Value: ")
        ' Spaces are allowed so the value text can hold them instead of a space ending the input.
        pso1.AllowSpaces = True
        Dim psr1 As PromptResult = ActEdt.GetString(pso1)
        If psr1.Status <> PromptStatus.OK Then Exit Sub
        Dim val As String = psr1.StringResult

        Dim objs As New List(Of ObjectId)

        Using tr As Transaction = ActDbs.TransactionManager.StartTransaction
            Dim ms As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)

            For Each obj As ObjectId In sss.Value.GetObjectIds
                Dim tables As List(Of String) = EntityData.GetTables(obj)
                For Each table As String In tables
                    Dim strs As Dictionary(Of String, String)
                    strs = EntityData.GetData(obj, table)
                    If strs.Count > 0 Then
                        For Each kvp As KeyValuePair(Of String, String) In strs
                            Dim fn As String = kvp.Key
                            Dim fv As String = kvp.Value
                            ' Like applies Visual Basic wildcard syntax, so the pattern ELEV*
                            ' matches both ELEV and ELEVATION.
                            If fn Like psr.StringResult Then
                                ' Both the stored value and the typed text are upper-cased, so
                                ' the comparison ignores case.
                                If fv.ToUpper.Contains(psr1.StringResult.ToUpper) Then
                                    ' An entity is added once for each matching field in each
                                    ' table, so the figure echoed below counts matches, which can
                                    ' exceed the number of distinct entities.
                                    objs.Add(obj)
                                End If
                            End If
                        Next
                    End If
                Next
            Next
            tr.Commit()
        End Using

        If objs.Count > 0 Then
            ' The matched ids are handed to SetSelection after the transaction has closed.
            SetSelection(ActEdt, objs)
            EchoString(ActEdt, "DS> Total of (" & objs.Count & ") Figures Selected", True)
        Else
            EchoString(ActEdt, "DS> No Qualifying Figures Found !!!", True)
        End If

    End Sub

    ''' <summary>
    ''' Highlights entities that have object data (Present) or lack it (Absent), unhighlights the
    ''' rest and reports how many were highlighted.
    ''' </summary>
    Public Sub Highlight()

        SetCommandHelp(ActEdt, "")    'deactivo help en línea

        Dim pko As PromptKeywordOptions = New PromptKeywordOptions(vbCrLf & "DS> Highlight Objects with Object Data:")
        pko.Keywords.Add("Absent")
        pko.Keywords.Add("Present")
        ' Pressing Enter at the prompt picks Present.
        pko.Keywords.Default = "Present"
        Dim res As PromptResult = ActEdt.GetKeywords(pko)
        If res.Status <> PromptStatus.OK Then Exit Sub

        SetCommandHelp(ActEdt, "")    'deactivo help en línea

        ActEdt.WriteMessage(vbLf & "DS> Select Objects to Evaluate ...")
        Dim tlv As New List(Of TypedValue)
        tlv.Add(New TypedValue(DxfCode.Start, "*"))
        Dim sfl As New SelectionFilter(tlv.ToArray)
        Dim sss As PromptSelectionResult = ActEdt.GetSelection(sfl)
        If sss.Status <> PromptStatus.OK Then Exit Sub

        Dim c As Integer = 0

        Using tr As Transaction = ActDbs.TransactionManager.StartTransaction

            For Each obj As ObjectId In sss.Value.GetObjectIds
                ' True once a table holds data; "Absent" inverts it below.
                Dim sr As Boolean = False
                Dim tables As List(Of String) = EntityData.GetTables(obj)
                For Each table As String In tables
                    Dim strs As Dictionary(Of String, String)
                    strs = EntityData.GetData(obj, table)
                    ' A table counts only when its dictionary holds at least one field, so an
                    ' entity whose tables are all empty is treated as having no data.
                    If strs.Count > 0 Then sr = True
                Next
                If res.StringResult = "Absent" Then sr = Not sr
                ' Entities are opened for write inside the transaction so their highlight state
                ' can be changed.
                Dim ent As Entity = obj.GetObject(OpenMode.ForWrite)
                If sr Then
                    ent.Highlight()
                Else
                    ent.Unhighlight()
                End If
                ' Only highlighted entities are counted: with 5 selected and 2 holding data,
                ' Absent highlights the other 3 and c ends at 3.
                c += IIf(sr, 1, 0)
            Next

            tr.Commit()

        End Using

        EchoString(ActEdt, "DS> " & c.ToString & " Qualifying Objects Found.", True)

    End Sub

End Module
