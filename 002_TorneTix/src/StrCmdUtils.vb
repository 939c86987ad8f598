' Asks the user to select structures and, when more than one is chosen, reports the count and
' prompts for a rename method, Picked or Station, whose default keyword is read from a stored
' registry setting.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

Public Module StrCmdUtils

    Sub Rename()
        SupExtEditor.SetCommandHelp(SupExtEditor.ActEdt(), "")

        Dim colIds = ComPipes.StructuresSelect(SupExtEditor.ActEdt())

        ' Zero or one selected structure falls through to the warning below, so only two or more
        ' reach the method prompt.
        If colIds.Count > 1 Then
            SupExtEditor.ActEdt.WriteMessage(vbLf & "DS> Total of [" & colIds.Count.ToString & "] structures selected.")

            Dim pKeyOpts As PromptKeywordOptions

            pKeyOpts = New PromptKeywordOptions(vbCrLf & "DS> Rename Method: ")
            pKeyOpts.Keywords.Add("Picked")
            pKeyOpts.Keywords.Add("Station")

            ' Fetch the current default from the registry:
            Dim crMode = SupExtRegistry.RegGetValue("C3DTools", "PipStrRen", "UseMth", "Station")
            ' The stored value becomes the prompt's default keyword.
            pKeyOpts.Keywords.Default = CStr(crMode)

            '... and the prompt:
            Dim pKeyRes As PromptResult = SupExtEditor.ActEdt.GetKeywords(pKeyOpts)

            ' Cancelling, or any other non-OK result, ends the command before a transaction is
            ' opened.
            If pKeyRes.Status <> PromptStatus.OK Then
                Exit Sub
            Else
                Using midTrns As Transaction = SupExtDatabase.ActDbs.TransactionManager.StartTransaction()

                    midTrns.Commit()
                End Using
            End If
        Else
            SupExtEditor.EchoString(SupExtEditor.ActEdt, "DS> Insufficient number of structures selected !!!", True)
        End If
    End Sub

End Module
