Imports System.IO
Imports System.Text

Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Imports Autodesk.Civil.DatabaseServices

Imports Microsoft.Win32

''' <summary>
''' Profile commands: ExportFile writes profile points to files, and GenCommands redraws a profile's
''' line as a polyline.
''' </summary>
Module ProCmdUtils

    #Region "Export File Command"

    ''' <summary>
    ''' Shows the current settings and a keyword menu until Proceed runs the export or the prompt is
    ''' cancelled; each option change is saved at once and returns to the menu.
    ''' </summary>
    Public Sub ExportFile()

        'set the command help per the command help manager
        SetCommandHelp(ActEdt, "")

        'get user initialization preferences
        Const sKy As String = "ProExtOpt"
        ' Preferences are kept under C3DTools and ProExtOpt; the folder defaults to the drawing's
        ' path and the type to dXf. Stored values must keep the keyword spelling, since later
        ' checks compare the strings directly.
        Dim sDirPth As String = RegGetValue("C3DTools", sKy, "FilPth", DwgPath(ActEdt)) : Dim sFilTyp As String = RegGetValue("C3DTools", sKy, "FilTyp", "dXf")
        Dim sAddBot As String = RegGetValue("C3DTools", sKy, "AddBot", "Yes") : Dim sDwgVer As String = RegGetValue("C3DTools", sKy, "DwgVer", "2010")
        ' Set only after Proceed, or when the menu prompt returns neither OK nor Keyword.
        Dim bXit As Boolean = False

        'initiate loop to export profiles' files
        While bXit = False

            'command prompt
            EchoString(ActEdt, "DS> Type: [" & sFilTyp & "], Version: [" & sDwgVer & "], Bottom: [" & sAddBot & "]", True)
            ' Printed on every pass so the effect of each option change is visible before the next
            ' choice.
            EchoString(ActEdt, "DS> Folder [" & sDirPth & "]", True)

            'present options menu
            Dim kyOpts As New PromptKeywordOptions(vbCrLf & "DS> Option:")
            kyOpts.Keywords.Add("Bottom") : kyOpts.Keywords.Add("Folder") : kyOpts.Keywords.Add("Type") : kyOpts.Keywords.Add("Version") : kyOpts.Keywords.Add("Proceed")
            ' Proceed is the default, so pressing Enter starts the export; accepting both OK and
            ' Keyword lets Enter pick that default.
            kyOpts.Keywords.Default = "Proceed" : Dim kyRes As PromptResult = ActEdt.GetKeywords(kyOpts)

            'user input
            If kyRes.Status = PromptStatus.OK Or kyRes.Status = PromptStatus.Keyword Then
                Select Case kyRes.StringResult

                    'output folder path
                    Case "Folder"

                        'get the file path
                        Using DlgFld As New System.Windows.Forms.FolderBrowserDialog

                            'set dialog properties
                            DlgFld.Description = "Select Output Folder" : DlgFld.ShowNewFolderButton = False : DlgFld.SelectedPath = sDirPth

                            'show dialog
                            Dim fsRes As System.Windows.Forms.DialogResult = DlgFld.ShowDialog
                            ' The folder changes and is saved only when the dialog returns OK. New
                            ' folders cannot be made from the dialog, so an existing one must be
                            ' picked.
                            If fsRes = System.Windows.Forms.DialogResult.OK Then sDirPth = DlgFld.SelectedPath : RegPutValue("C3DTools", sKy, "FilPth", sDirPth)

                        End Using

                        'file type
                    Case "Type"
                        Dim kyFrmt As New PromptKeywordOptions(vbCrLf & "DS> Format:")
                        kyFrmt.Keywords.Add("Csv") : kyFrmt.Keywords.Add("dXf") : kyFrmt.Keywords.Add("dWg")
                        ' The default is the saved type (FilTyp), so the choice follows the user.
                        kyFrmt.Keywords.Default = RegGetValue("C3DTools", sKy, "FilTyp", "dXf")
                        Dim kyOut As PromptResult = ActEdt.GetKeywords(kyFrmt)
                        ' The spellings Csv, dXf and dWg are compared directly when exporting; a
                        ' type that matches none of them makes Proceed write no file.
                        If kyOut.Status = PromptStatus.OK Or kyOut.Status = PromptStatus.Keyword Then sFilTyp = kyOut.StringResult : RegPutValue("C3DTools", sKy, "FilTyp", sFilTyp)

                        'add bottom to polylines
                    Case "Bottom"
                        Dim kyBot As New PromptKeywordOptions(vbCrLf & "DS> Bottom:")
                        kyBot.Keywords.Add("Yes") : kyBot.Keywords.Add("No")
                        kyBot.Keywords.Default = sAddBot
                        Dim kyBr As PromptResult = ActEdt.GetKeywords(kyBot)
                        ' Only the exact value Yes adds the bottom; any other stored value acts as
                        ' No.
                        If kyBr.Status = PromptStatus.OK Or kyBr.Status = PromptStatus.Keyword Then sAddBot = kyBr.StringResult : RegPutValue("C3DTools", sKy, "AddBot", sAddBot)

                        'drawing version
                    Case "Version"
                        Dim kyVers As New PromptKeywordOptions(vbCrLf & "DS> Version:")
                        ' Each version keyword is passed unchanged to DwgVersEnum when the file is
                        ' written.
                        kyVers.Keywords.Add("2000") : kyVers.Keywords.Add("2004") : kyVers.Keywords.Add("2007") : kyVers.Keywords.Add("2010") : kyVers.Keywords.Add("2013") : kyVers.Keywords.Add("2018")
                        ' The default is the saved version, falling back to the current version; the
                        ' choice is saved as DwgVer.
                        kyVers.Keywords.Default = RegGetValue("C3DTools", sKy, "DwgVer", sDwgVer)
                        Dim kyVer As PromptResult = ActEdt.GetKeywords(kyVers)
                        If kyVer.Status = PromptStatus.OK Or kyVer.Status = PromptStatus.Keyword Then sDwgVer = kyVer.StringResult : RegPutValue("C3DTools", sKy, "DwgVer", sDwgVer)

                        'start process
                    Case "Proceed"

                        'get the object selection
                        ActEdt.WriteMessage(vbLf & "DS> Select Profile Objects to Export ...")

                        'select filter
                        Dim fScs As PromptSelectionResult

                        'set the object selection filter
                        Dim tvDat As New List(Of TypedValue) : tvDat.Add(New TypedValue(DxfCode.Start, "AECC_PROFILE,LWPOLYLINE"))
                        ' Code 0 filters by entity type name; the comma list lets profiles and
                        ' lightweight polylines through together, and each type is handled by its
                        ' own branch below.
                        Dim ofDlg As New SelectionFilter(tvDat.ToArray) : fScs = ActEdt.GetSelection(ofDlg)

                        'proceed
                        If fScs.Status = PromptStatus.OK Then

                            'start transaction
                            Using TRANS_DB As Transaction = ActDbs.TransactionManager.StartTransaction

                                'loop through each profile
                                For Each ObjID As ObjectId In fScs.Value.GetObjectIds

                                    'get the export vector and data
                                    Dim sFile As String = "" : Dim sHdr As String = "0" : Dim dBtm As Double = 0 : Dim bXcls As Boolean = False : Dim ptDatVec As New List(Of Point2d)

                                    'check if profile or closed polyline
                                    If ObjID.ObjectClass.DxfName = "AECC_PROFILE" Then

                                        'get the profile
                                        Dim oPrfl As Profile = DirectCast(ObjID.GetObject(OpenMode.ForRead), Profile)

                                        'get the pvi collection
                                        Dim oPVIs As ProfilePVICollection = oPrfl.PVIs

                                        'loop through to populate the list
                                        For Each oPVI As ProfilePVI In oPVIs : ptDatVec.Add(New Point2d(oPVI.Station, oPVI.Elevation)) : Next

                                        'conversions
                                        Dim oAlgn As Alignment = DirectCast(oPrfl.AlignmentId.GetObject(OpenMode.ForRead), Alignment) : Dim oPrfVIds As ObjectIdCollection = oAlgn.GetProfileViewIds()
                                        If oPrfVIds.Count > 0 Then
                                            Dim oPrfV As ProfileView = DirectCast(oPrfVIds(0).GetObject(OpenMode.ForRead), ProfileView)
                                            ' The file is named after the alignment's first profile
                                            ' view and the profile, so two objects giving the same
                                            ' names write to the same path. Export needs more than two
                                            ' points; otherwise the object is reported and skipped.
                                            sFile = oPrfV.Name & "-" & oPrfl.Name : dBtm = oPrfV.ElevationMin : sHdr = oPrfl.Name
                                        Else
                                            ptDatVec.Clear()
                                        End If

                                        'check if polyline
                                    ElseIf ObjID.ObjectClass.DxfName = "LWPOLYLINE" Then

                                        'cast to polyline
                                        Dim oPln As Polyline = DirectCast(ObjID.GetObject(OpenMode.ForRead), Polyline) : bXcls = oPln.Closed

                                        'set the object selection filter
                                        Dim tvDatPv As New List(Of TypedValue) : tvDatPv.Add(New TypedValue(DxfCode.Start, "AECC_PROFILE_VIEW"))

                                        'select filter
                                        Dim fSPv As PromptSelectionResult : Dim ofDePv As New SelectionFilter(tvDatPv.ToArray) : fSPv = ActEdt.SelectAll(ofDePv)

                                        'proceed
                                        If fSPv.Status = PromptStatus.OK Then

                                            'get the first object
                                            Dim oPrfV As ProfileView = DirectCast(fSPv.Value.GetObjectIds(0).GetObject(OpenMode.ForRead), ProfileView)

                                            'check envelope
                                            If oPrfV.GeometricExtents.Encloses(oPln.GeometricExtents, False) Then

                                                'loop through each polyline vertex
                                                For nId As Integer = 0 To oPln.NumberOfVertices - 1

                                                    'point
                                                    Dim Pnt As Point2d = oPln.GetPoint2dAt(nId)

                                                    'definition points for a station and elevation
                                                    Dim dSt As Double = Double.MinValue : Dim dEl As Double = Double.MinValue

                                                    'find the station and elevation at the location
                                                    If oPrfV.FindStationAndElevationAtXY(Pnt.X, Pnt.Y, dSt, dEl) Then

                                                        'add the profile values
                                                        ptDatVec.Add(New Point2d(dSt, dEl))

                                                    End If

                                                Next

                                                'set the export values
                                                sFile = oPrfV.Name & "-" & oPln.ObjectId.AsString
                                                ' Only the first profile view returned by SelectAll
                                                ' is tried. If its extents do not enclose the
                                                ' polyline, or no vertex maps to a station and
                                                ' elevation, the list stays empty and the object is
                                                ' reported as having no points. Vertices that fail
                                                ' the mapping are dropped, so the exported list can
                                                ' be shorter than the polyline.
                                                dBtm = oPrfV.ElevationMin : sHdr = ObjID.AsString

                                            End If

                                        End If

                                    End If

                                    'set the profile points
                                    If ptDatVec.Count > 2 Then

                                        'check for file type
                                        Select Case sFilTyp

                                            'csv
                                            Case "Csv"

                                                'set a new text file
                                                Using sw As New StreamWriter(sDirPth & "\" & sFile & ".csv", False, Encoding.Default)

                                                    'write property names to file
                                                    sw.WriteLine("Station,Elevation")

                                                    'write each propertie to file, seperated by commas
                                                    For Each Pnt As Point2d In ptDatVec : sw.WriteLine(String.Format(Globalization.CultureInfo.InvariantCulture, "{0},{1}", Pnt.X, Pnt.Y)) : Next

                                                    'close dataset
                                                    sw.Close()

                                                End Using

                                                'dxf or dwg
                                            Case "dXf", "dWg"

                                                'open new database
                                                Using dwg As New Database(True, False)

                                                'check close condition
                                                If sAddBot = "Yes" Then

                                                    'add the first to last points at the profile view bottom
                                                    If bXcls = False Then
                                                        ' An open line is closed down to the profile view's
                                                        ' lowest elevation: a point is added at the last
                                                        ' station and dBtm, then one at the first station
                                                        ' and dBtm. With points (0,100), (50,105), (100,102)
                                                        ' and dBtm 90, the list gains (100,90) and (0,90). A
                                                        ' closed polyline instead repeats its first point.
                                                        ' This changes only DXF and DWG output, since CSV is
                                                        ' written in the other branch.
                                                        ptDatVec.Add(New Point2d(ptDatVec(ptDatVec.Count - 1).X, dBtm)) : ptDatVec.Add(New Point2d(ptDatVec(0).X, dBtm))

                                                        'add the first point to the last point in the vector
                                                    ElseIf bXcls = True Then

                                                        'closed polyline has been selected
                                                        ptDatVec.Add(ptDatVec(0))

                                                    End If

                                                End If

                                                ' Entities go into the new database made above, not
                                                ' the active drawing. Closed is always set at the
                                                ' end, so with Bottom set to No the last point joins
                                                ' the first directly.
                                                Using bTrans As Transaction = dwg.TransactionManager.StartTransaction

                                                    'model space
                                                    Dim bTRec As BlockTableRecord = ModelSpace(dwg, OpenMode.ForWrite)

                                                    'open a new polyline
                                                    Dim oPoly As New Polyline : oPoly.LayerId = LayerAdd(dwg, StripSpecial(sHdr, ""), -1)

                                                    'set the polyline points
                                                    For nIndx As Integer = 0 To ptDatVec.Count - 1

                                                        'add a polyline vertex
                                                        oPoly.AddVertexAt(nIndx, ptDatVec(nIndx), 0, 0, 0)

                                                    Next

                                                    'close the polyline
                                                    oPoly.Closed = True

                                                    'add the object to the drawing
                                                    bTRec.AppendEntity(oPoly) : bTrans.AddNewlyCreatedDBObject(oPoly, True) : bTrans.Commit()

                                                End Using

                                                'check file type
                                                If sFilTyp = "dXf" Then

                                                    'format in autocad version
                                                    dwg.DxfOut((sDirPth & "\" & sFile & ".dxf"), 16, DwgVersEnum(sDwgVer))

                                                    'check file type
                                                ElseIf sFilTyp = "dWg" Then

                                                    'dwg extents
                                                    ZoomExtents(dwg) : dwg.SaveAs(sDirPth & "\" & sFile & ".dwg", DwgVersEnum(sDwgVer))

                                                End If

                                                End Using

                                        End Select

                                    Else

                                        'command notification
                                        EchoString(ActEdt, "DS> Object (" & ObjID.AsString & ") No Profile Points Found !!!", True)

                                    End If

                                Next

                                'end transaction
                                TRANS_DB.Commit()

                            End Using

                        End If

                        'set loop termination
                        bXit = True

                End Select

                'termination status
            Else

                'set loop termination
                bXit = True

            End If
        End While
    End Sub

    #End Region

    #Region "Generate Command Line Commands"

    ''' <summary>
    ''' Rebuilds the selected profile's line in the active drawing's model space. The profile is
    ''' exploded, the first exploded item is taken as a block reference and exploded again, and its
    ''' Line entities are chained as the first line's start point followed by every line's end
    ''' point. The result follows the lines only when they arrive in order, each starting where the
    ''' previous one ends. The first transaction is aborted because it only reads. If no Line is
    ''' found, no vertices are added.
    ''' </summary>
    Public Sub GenCommands()

        'set the command help per the command help manager
        SetCommandHelp(ActEdt, "")

        'get user initialization preferences
        Const sKy As String = "ProGenCmd"

        'get the object selection
        Dim oSingleObjSelPrms As New PromptEntityOptions(vbLf & "Select Profile:") : oSingleObjSelPrms.SetRejectMessage(vbLf & "Invalid Object Selected") : oSingleObjSelPrms.AddAllowedClass(GetType(Profile), True)

        'object selection
        Dim oSglObjSelRes As PromptEntityResult = ActEdt.GetEntity(oSingleObjSelPrms)

        'check if the object is selected
        If oSglObjSelRes.Status = PromptStatus.OK Then

            'initialize a vector list
            Dim vxDat As New List(Of Vertex3d)

            'create a transaction
            Using TRANS_DB As Transaction = ActDbs.TransactionManager.StartTransaction

                'cast selection to profile
                Dim oPrfl As Profile = oSglObjSelRes.ObjectId.GetObject(OpenMode.ForRead)

                'explode the profile
                Dim colObjs As New DBObjectCollection : oPrfl.Explode(colObjs)

                'cast profile label to selection object
                Using oBlkOcr As BlockReference = DirectCast(colObjs.Item(0), BlockReference)

                    'explode the profile
                    Dim colObjsBlk As New DBObjectCollection : oBlkOcr.Explode(colObjsBlk)

                    'loop through each entity of the profiles
                    For Each oEnt As Autodesk.AutoCAD.DatabaseServices.Entity In colObjsBlk

                        'check the entity type
                        If TypeOf oEnt Is Line Then

                            'cast entity to line
                            Dim oLn As Line = DirectCast(oEnt, Line)

                            'add the first 
                            If vxDat.Count = 0 Then Dim vxStrt As New Vertex3d : vxStrt.Point = oLn.StartPoint : vxDat.Add(vxStrt)

                            'add the end point
                            Dim vx As New Vertex3d : vx.Point = oLn.EndPoint : vxDat.Add(vx)

                        End If
                    Next
                    For Each oObj As DBObject In colObjsBlk : oObj.Dispose() : Next

                End Using
                For nObj As Integer = 1 To colObjs.Count - 1 : colObjs.Item(nObj).Dispose() : Next

                'abort transaction
                TRANS_DB.Abort()

            End Using

            'create a transaction
            Using TRANS_DB As Transaction = ActDbs.TransactionManager.StartTransaction

                'open the model space block table record for write
                Dim bTRec As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)

                'create the polyline object and add it to the block table record and the transaction
                Using oPoly As New Polyline((vxDat.Count)) : oPoly.SetDatabaseDefaults()

                    'set the polyline points
                    For nIndx As Integer = 0 To vxDat.Count - 1

                        'add a polyline vertex
                        oPoly.AddVertexAt(nIndx, vxDat(nIndx).Point.To2D, vxDat(nIndx).Bulge, 0, 0)

                    Next

                    'add the object to the drawing
                    bTRec.AppendEntity(oPoly) : TRANS_DB.AddNewlyCreatedDBObject(oPoly, True)

                End Using

                'end transaction
                TRANS_DB.Commit()

            End Using

        End If

    End Sub

    #End Region

End Module
