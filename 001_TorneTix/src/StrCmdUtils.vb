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
                RegPutValue("C3DTools", "PipStrRen", "UseMth", mthResult.StringResult)
                Using scope As AcDb.Transaction = ActDbs().TransactionManager.StartTransaction
                    ' Picked keeps the order of selection; Station orders along each network's
                    ' reference alignment.
                    Dim strObjs As List(Of AeccDb.Structure) = objIds.Select(Function(O) CType(O.GetObject(AcDb.OpenMode.ForWrite), AeccDb.Structure)).ToList
                    If mthResult.StringResult = "Station" Then strObjs = strObjs.OrderBy(Function(S) StationOf(S)).ToList
                    ' Numbering starts at the lowest number among the names (1 when none has one);
                    ' each name keeps its text before the number.
                    Dim strNums As List(Of Integer) = strObjs.Select(Function(S) NumberOf(S.Name)).Where(Function(N) N >= 0).ToList
                    Dim strNum As Integer = If(strNums.Count > 0, strNums.Min, 1)
                    For Each strObj As AeccDb.Structure In strObjs
                        strObj.Name = strObj.Name.TrimEnd("0123456789".ToCharArray) & strNum.ToString
                        strNum += 1
                    Next
                    scope.Commit()
                End Using
            End If
        Else
            EchoString(ActEdt(), "DS> Insufficient number of structures selected !!!", True)
        End If

    End Sub

    ''' <summary>The number that ends the name (-1 when it ends in none).</summary>
    Private Function NumberOf(ByVal StrNam As String) As Integer
        Dim numTxt As String = StrNam.Substring(StrNam.TrimEnd("0123456789".ToCharArray).Length)
        Return If(numTxt = "", -1, CInt(numTxt))
    End Function

    ''' <summary>The station of the structure along its network's reference alignment (0 without one; the nearer end's off its ends).</summary>
    Private Function StationOf(ByVal StrObj As AeccDb.Structure) As Double
        Dim netObj As AeccDb.Network = StrObj.NetworkId.GetObject(AcDb.OpenMode.ForRead)
        If netObj.ReferenceAlignmentId.IsNull Then Return 0
        Dim aliObj As AeccDb.Alignment = netObj.ReferenceAlignmentId.GetObject(AcDb.OpenMode.ForRead)
        Dim staVal As Double = 0, offVal As Double = 0
        Try
            aliObj.StationOffset(StrObj.Location.X, StrObj.Location.Y, staVal, offVal)
        Catch ex As Adsk.AutoCAD.Runtime.Exception
            ' Off either end of the alignment: the station of the nearer end.
            staVal = If(StrObj.Location.DistanceTo(aliObj.StartPoint) <= StrObj.Location.DistanceTo(aliObj.EndPoint), aliObj.StartingStation, aliObj.EndingStation)
        End Try
        Return staVal
    End Function


End Module
