Imports Acap = Autodesk.AutoCAD.ApplicationServices
Imports AcDb = Autodesk.AutoCAD.DatabaseServices
Imports AcGe = Autodesk.AutoCAD.Geometry
Imports AcInt = Autodesk.AutoCAD.Internal
Imports AeccDb = Autodesk.Civil.DatabaseServices
Imports Adsk = Autodesk

Public Module StrCmdUtils

    Public Sub Rename()

        '--------------------------------------------------------------------------------------------------------
        'Select structures..
        SetCommandHelp(ActEdt(), "")
        Dim objIds As List(Of AcDb.ObjectId) = ComPipes.StructuresSelect(ActEdt())
        Dim strCount As Integer = objIds.Count
        ' Fewer than two structures, including an empty selection, skip the method prompt and give
        ' the warning instead.
        If strCount > 1 Then
            ActEdt().WriteMessage(vbLf & "DS> Total of [" & strCount.ToString & "] structures selected.")
            '----------------------------------------------------------------------------------------------------
            'Prompt for method..
            Dim mthOptions As New Adsk.AutoCAD.EditorInput.PromptKeywordOptions(vbCrLf & "DS> Rename Method: ")
            mthOptions.Keywords.Add("Picked")
            mthOptions.Keywords.Add("Station")
            ' Default keyword comes from the stored UseMth preference under C3DTools/PipStrRen,
            ' with "Station" passed as its fallback.
            mthOptions.Keywords.Default = CStr(RegGetValue("C3DTools", "PipStrRen", "UseMth", "Station"))
            Dim mthResult As Adsk.AutoCAD.EditorInput.PromptResult = ActEdt().GetKeywords(mthOptions)
            ' Cancel or any non-OK status ends the command without starting a transaction.
            If mthResult.Status = Adsk.AutoCAD.EditorInput.PromptStatus.OK Then
                Using scope As AcDb.Transaction = ActDbs().TransactionManager.StartTransaction
                    scope.Commit()
                End Using
            End If
        Else
            EchoString(ActEdt(), "DS> Insufficient number of structures selected !!!", True)
        End If

    End Sub


End Module
