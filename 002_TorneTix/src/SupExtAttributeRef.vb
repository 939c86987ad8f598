' Finds the attribute definition behind an attribute reference, reaches the reference's owning
' insert, and rewrites placeholder field codes. DefinitionId and Definition follow the same path:
' they open the owner as a BlockReference, open its block table record, and scan its entities for
' an AttributeDefinition whose tag matches, stopping at the first hit. Every object is opened with
' ObjectId.GetObject, so callers must have a transaction running.
Imports Autodesk.AutoCAD.DatabaseServices
Public Module SupExtAttributeRef

    Public Function DefinitionId(ByRef AttRef As AttributeReference) As ObjectId
        ' Stays ObjectId.Null when the block has no attribute definitions or when no tag matches.
        DefinitionId = ObjectId.Null
        Dim ParIns As BlockReference = CType(AttRef.OwnerId.GetObject(OpenMode.ForRead), BlockReference)
        Dim BlkDef As BlockTableRecord = CType(ParIns.BlockTableRecord.GetObject(OpenMode.ForRead), BlockTableRecord)
        If BlkDef.HasAttributeDefinitions = True Then
            For Each Eid As ObjectId In BlkDef
                Dim Eobj As Entity = CType(Eid.GetObject(OpenMode.ForRead), Entity)
                If TypeOf Eobj Is AttributeDefinition Then
                    Dim AttDef As AttributeDefinition = CType(Eobj, AttributeDefinition)
                    ' The True argument makes the comparison ignore case, so the tag "NAME"
                    ' matches "name".
                    If String.Compare(AttDef.Tag, AttRef.Tag, True) = 0 Then
                        DefinitionId = AttDef.ObjectId
                        Exit For
                    End If
                End If

            Next
        End If
    End Function

    Public Function Definition(ByRef AttRef As AttributeReference) As AttributeDefinition
        ' Stays Nothing when no definition matches, so callers must test for it.
        Definition = Nothing
        Dim ParIns As BlockReference = CType(AttRef.OwnerId.GetObject(OpenMode.ForRead), BlockReference)
        Dim BlkDef As BlockTableRecord = CType(ParIns.BlockTableRecord.GetObject(OpenMode.ForRead), BlockTableRecord)
        If BlkDef.HasAttributeDefinitions = True Then
            For Each Eid As ObjectId In BlkDef
                Dim Eobj As Entity = CType(Eid.GetObject(OpenMode.ForRead), Entity)
                If TypeOf Eobj Is AttributeDefinition Then
                    Dim AttDef As AttributeDefinition = CType(Eobj, AttributeDefinition)
                    If String.Compare(AttDef.Tag, AttRef.Tag, True) = 0 Then
                        Definition = AttDef
                        Exit For
                    End If
                End If

            Next
        End If
    End Function

    ''' <summary>
    ''' Replaces the token "?BlockRefId" in each child field's code with the text form of InsOid,
    ''' then re-evaluates the child so the field resolves against that insert. Only the children are
    ''' rewritten, not the top field. The field is opened ForWrite, so the transaction must allow
    ''' writing.
    ''' </summary>
    Public Sub FieldUpdate(ByRef AttRef As AttributeReference, InsOid As ObjectId)
        If AttRef.HasFields = True Then
            Dim BlkIdStr As String = SupExtObjectId.AsString(InsOid)
            Dim FldId As ObjectId = AttRef.GetField
            Dim FldObj As Field = CType(FldId.GetObject(OpenMode.ForWrite), Field)
            Dim Fldchl() As Field = FldObj.GetChildren
            For Each Child As Field In Fldchl
                Dim FldCod As String = Child.GetFieldCode
                FldCod = FldCod.Replace("?BlockRefId", BlkIdStr)
                Child.SetFieldCode(FldCod)
                Child.Evaluate()
            Next
        End If
    End Sub

    Public Function ParentInsert(ByRef AttRef As AttributeReference, Optional OpnMod As OpenMode = OpenMode.ForRead) As BlockReference
        ' CType throws if the owner is not a BlockReference; OpnMod lets callers open the insert
        ' for writing.
        ParentInsert = CType(AttRef.OwnerId.GetObject(OpnMod), BlockReference)
    End Function

End Module
