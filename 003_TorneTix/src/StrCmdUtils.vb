' Runs a structure rename command: it collects structures from the active editor and ends early
' unless more than one was picked. It then asks for a rename method, Picked or Station, whose
' default comes from RegGetValue. Once a keyword is accepted, it opens and commits a transaction
' on ActDbs.
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports AcadApp = Autodesk.AutoCAD.ApplicationServices.Application
Imports AcGe = Autodesk.AutoCAD.Geometry
Imports AcGi = Autodesk.AutoCAD.GraphicsInterface

Public Module StrCmdUtils
    Sub Rename()
        Call SetCommandHelp(ActEdt, "")

        Dim MySelection As List(Of ObjectId) = StructuresSelect(ActEdt)

        ' With a single picked structure, control falls to the Else branch and the command ends.
        If MySelection.Count > 1 Then
            ActEdt.WriteMessage(vbLf & "DS> Total of [" & MySelection.Count.ToString & "] structures selected.")
        Else
            Call EchoString(ActEdt, "DS> Insufficient number of structures selected !!!", True)
            Exit Sub
        End If

        Dim MyRenameMethod As PromptKeywordOptions =
                                                New PromptKeywordOptions(vbCrLf & "DS> Rename Method: ")

        MyRenameMethod.Keywords.Add("Picked")
        MyRenameMethod.Keywords.Add("Station")
        ' The stored UseMth value, with "Station" passed as the last argument, sets the default
        ' keyword offered.
        MyRenameMethod.Keywords.Default = RegGetValue("C3DTools", "PipStrRen", "UseMth", "Station")

        Dim PromptResult As PromptResult = ActEdt.GetKeywords(MyRenameMethod)
        ' Cancelling the keyword prompt exits before any transaction starts.
        If PromptResult.Status <> PromptStatus.OK Then Exit Sub

        Using ActTrn As Transaction = ActDbs.TransactionManager.StartTransaction
            ActTrn.Commit()
        End Using

    End Sub

End Module
