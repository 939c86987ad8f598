' Helpers for Civil 3D pipe networks, plus two value types that carry network data for import and
' export. NetworkCreate drives the main path. It adds a named network, creates each NetStructure
' through StructureAdd2D and records the new ids by structure name. It then resolves each
' NetPipe's start and end structure names to those ids before PipeAdd2D, and moves every created
' part onto a layer named after the network. The other functions do four jobs: they look up
' networks and part families, let the user pick pipes or structures (mapping profile-view parts
' back to their model parts), and derive pipe end elevations and arc geometry from a Pipe's
' centerline Z, heights and radius. Functions that do not start their own transaction rely on one
' already open for ObjectId.GetObject.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.DatabaseServices.Styles
Imports Entity = Autodesk.AutoCAD.DatabaseServices.Entity
Imports DBObject = Autodesk.AutoCAD.DatabaseServices.DBObject


Module ComPipes

#Region "Network Methods"

    ''' <summary>
    ''' Creates an empty network with the given name in the active Civil 3D document and returns its
    ''' id; NetworkCreate calls it first so that every structure and pipe it adds can be attached to
    ''' that id.
    ''' </summary>
    Public Function NetworkAdd(ByVal NetNam As String) As ObjectId

        '  Add a pipe network to the active Civil3D document.
        ' ----------------------------------------------------

        Dim CurDoc As CivilDocument = CivilApplication.ActiveDocument
        Dim NetOid As ObjectId = Network.Create(CurDoc, NetNam)

        Return NetOid

    End Function

    ''' <summary>
    ''' Builds a whole network from parsed data, with StrDic keyed by structure name and PipDic
    ''' keyed by pipe name; StrSty and PipSty are passed on to StructureAdd2D and PipeAdd2D.
    ''' Structures must be created before pipes, because each pipe finds its end structures by name
    ''' in StrDic3. The network id is returned even when some pipes could not be created.
    ''' </summary>
    Public Function NetworkCreate(ByVal NetNam As String, ByVal StrDic As Dictionary(Of String, NetStructure),
                                  ByVal PipDic As Dictionary(Of String, NetPipe),
                                  ByVal StrSty As ObjectId, ByVal PipSty As ObjectId) As ObjectId

        '  Create a pipe network at the origin of the drawing.
        ' -----------------------------------------------------

        '  Add the new pipe network to the drawing database.
        ' ---------------------------------------------------

        Dim NetOid As ObjectId = NetworkAdd(NetNam)

        ' With pipes but no structures, collects the elevations of all pipe ends grouped by 2D
        ' location, so ends that meet at one point share a list; e.g. two pipes ending at (10,5)
        ' with elevations 99.2 and 99.4 give the entry (10,5) -> {99.2, 99.4}.
        If StrDic.Count = 0 And PipDic.Count > 0 Then

            Dim StrDic2 As Dictionary(Of Point2d, List(Of Double)) = New Dictionary(Of Point2d, List(Of Double))

            For Each PipKvp As KeyValuePair(Of String, NetPipe) In PipDic

                Dim PipStr As NetPipe = PipKvp.Value

                '  Elevations for the start of the pipe.
                ' --------------------------------------

                If Not StrDic2.ContainsKey(PipStr.BegPnt) Then
                    StrDic2.Add(PipStr.BegPnt, New List(Of Double) From {PipStr.BegElv})
                Else
                    StrDic2(PipStr.BegPnt).Add(PipStr.BegElv)
                End If

                '  Elevations for the end of the pipe.
                ' --------------------------------------------

                If Not StrDic2.ContainsKey(PipStr.EndPnt) Then
                    StrDic2.Add(PipStr.EndPnt, New List(Of Double) From {PipStr.EndElv})
                Else
                    StrDic2(PipStr.EndPnt).Add(PipStr.EndElv)
                End If

            Next

            StructureNull()
            For Each StrKvp As KeyValuePair(Of Point2d, List(Of Double)) In StrDic2

            Next

        End If


        '  Add the structures and pipes to a layer named as the network.
        ' ---------------------------------------------------------------

        Dim Cur As Database = ActDbs()
        ' Every part created below is moved onto this layer, which has the same name as the
        ' network.
        Dim LayOid As ObjectId = LayerAdd(Cur, NetNam, -1)

        Dim StrDBO As DBObject
        Dim StrEnt As Entity
        Dim StrId1 As ObjectId

        ' StrDic3 maps each structure name to the id of the structure just created, and pipes use
        ' it to find their ends; PipDic3 maps pipe name to id, and holds only the pipes whose
        ' creation returned a valid id.
        Dim StrDic3 As Dictionary(Of String, ObjectId) = New Dictionary(Of String, ObjectId)
        Dim PipDic3 As Dictionary(Of String, ObjectId) = New Dictionary(Of String, ObjectId)

        For Each StrKvp As KeyValuePair(Of String, NetStructure) In StrDic

            Dim StrObj As NetStructure = StrKvp.Value
            ' The id returned by StructureAdd2D is opened for write only to change its layer; this
            ' GetObject needs a transaction already open by the caller.
            StrId1 = StructureAdd2D(NetOid, StrObj, StrSty)

            StrDBO = StrId1.GetObject(OpenMode.ForWrite)
            StrEnt = DirectCast(StrDBO, Entity)
            StrEnt.LayerId = LayOid

            ' NetStructure is a value type, so StrObj is a copy and this assignment leaves the
            ' entry in StrDic unchanged; the id is kept through StrDic3 instead.
            StrObj.StrOid = StrEnt.ObjectId
            ' Add throws on a repeated StrNam, so structure names must be unique across StrDic.
            StrDic3.Add(StrObj.StrNam, StrEnt.ObjectId)

        Next

        ' Second pass: all structure ids are in StrDic3 by now, so pipes can be linked to them by
        ' name.
        For Each PipKvp As KeyValuePair(Of String, NetPipe) In PipDic

            '  Set the start and end structure ObjectIds.
            '  Pipe geometry not changed by structure changes.
            ' ------------------------------------------------

            Dim PipObj As NetPipe = PipKvp.Value

            ' A start or end name is resolved only when IsValid accepts it; an accepted name that
            ' is not a key of StrDic3 makes Item throw KeyNotFoundException and stops the whole
            ' build. BegOid and EndOid are set on the local copy PipObj, which is the value
            ' PipeAdd2D receives.
            If IsValid(PipObj.BegStr) Then
                PipObj.BegOid = StrDic3.Item(PipObj.BegStr)
            End If
            If IsValid(PipObj.EndStr) Then
                PipObj.EndOid = StrDic3.Item(PipObj.EndStr)
            End If

            Dim PipOid As ObjectId = PipeAdd2D(NetOid, PipObj, PipSty)

            ' When a pipe's creation returns an invalid id, the pipe gets no layer and no PipDic3
            ' entry, and the loop moves on to the next pipe.
            If PipOid.IsValid Then

                Dim PipDBO As DBObject = PipOid.GetObject(OpenMode.ForWrite)
                Dim PipEnt As Entity = DirectCast(PipDBO, Entity)
                PipEnt.LayerId = LayOid

                PipObj.PipOid = PipEnt.ObjectId
                ' Add throws if two created pipes share the same PipNam.
                PipDic3.Add(PipObj.PipNam, PipEnt.ObjectId)

            End If

        Next

        ' MoveToTop receives the structure name and id pairs only when at least one structure and
        ' one pipe were created.
        If StrDic3.Count > 0 AndAlso PipDic3.Count > 0 Then MoveToTop(ActSpc, StrDic3.ToList)

        Return NetOid

    End Function

    ''' <summary>
    ''' Maps each pipe network name in the active document to its ObjectId; a repeated network name
    ''' makes Add throw. GetObject here needs a transaction already open by the caller.
    ''' </summary>
    Public Function NetworkDictionary() As Dictionary(Of String, ObjectId)

        '  Build a dictionary of pipe network objects.
        '  Procedures: ComPipes.NetworkCreate,
        ' -------------------------------------------

        Dim NetDic As Dictionary(Of String, ObjectId) = New Dictionary(Of String, ObjectId)
        Dim CurDoc As CivilDocument = CivilApplication.ActiveDocument
        Dim NetIds As ObjectIdCollection = CurDoc.GetPipeNetworkIds

        For Each NetOid As ObjectId In NetIds

            Dim CurNet As Network = NetOid.GetObject(OpenMode.ForRead)
            NetDic.Add(CurNet.Name, NetOid)

        Next

        Return NetDic

    End Function

    ''' <summary>
    ''' Reads the network's GeometricExtents through an id opened for read, which needs a
    ''' transaction already open.
    ''' </summary>
    Public Function NetworkExtents(ByVal NetOid As ObjectId) As Extents3d

        '  Returns an extent for a network object.
        '  Procedures: None.
        ' --------------------------------------------

        Dim CurExt As Extents3d = New Extents3d
        Dim NetObj As Network = NetOid.GetObject(OpenMode.ForRead)

        CurExt = NetObj.GeometricExtents
        Return CurExt

    End Function

    ''' <summary>
    ''' Lists the part families of every parts list in the drawing under the key
    ''' "PartsListName:FamilyName"; ParOpt 0 selects pipe families and 1 structure families. For
    ''' example, family "Concrete Pipe" in list "Standard" gives the key "Standard:Concrete Pipe". A
    ''' family name repeated within one list makes Add throw.
    ''' </summary>
    Public Function NetworkStyles(ByVal ParOpt As Integer) As Dictionary(Of String, ObjectId)

        '  Build a dictionary of pipeline style objects.
        '  Procedures: None.
        ' ----------------------------------------------

        Dim PipDic As New Dictionary(Of String, ObjectId)

        Dim CurOpt As DomainType
        If ParOpt = 0 Then
            CurOpt = DomainType.Pipe
        ElseIf ParOpt = 1 Then
            CurOpt = DomainType.Structure
        End If

        Dim PipSet As PartsListCollection = CivilApplication.ActiveDocument.Styles.PartsListSet

        For Each PipId As ObjectId In PipSet

            Dim PipLst As PartsList = PipId.GetObject(OpenMode.ForRead)

            For Each PtsId As ObjectId In PipLst.GetPartFamilyIdsByDomain(CurOpt)

                Dim PipFam As PartFamily = PtsId.GetObject(OpenMode.ForRead)
                PipDic.Add(PipLst.Name & ":" & PipFam.Name, PtsId)

            Next

        Next

        Return PipDic

    End Function

#End Region

#Region "Pipe Methods"

    ''' <summary>
    ''' Prompts through ActEdt for a selection limited by DXF name, and returns the ids of the pipes
    ''' among the picked objects; a cancelled or empty prompt returns an empty list.
    ''' </summary>
    Public Function PipesSelect(ByVal CurEdt As Editor) As List(Of ObjectId)

        '  Returns a list of pipe ObjectIds.
        '  Procedures: None.
        ' -----------------------------------------

        Dim PipLst As List(Of ObjectId) = New List(Of ObjectId)
        Dim TypVls As List(Of TypedValue) = New List(Of TypedValue)
        ' The DXF start filter is a comma-separated list of entity names, so it admits
        ' profile-view parts of any kind; the type test below keeps only pipes.
        TypVls.Add(New TypedValue(CInt(DxfCode.Start), "AECC_PIPE,AECC_GRAPH_PROFILE_NETWORK_PART"))

        Dim FltTyp As SelectionFilter = New SelectionFilter(TypVls.ToArray)
        Dim SelRes As PromptSelectionResult = ActEdt.GetSelection(FltTyp)

        If SelRes.Status = PromptStatus.OK Then

            Using OpnTrn As Transaction = ActDbs.TransactionManager.StartTransaction

                For Each SelObj As ObjectId In SelRes.Value.GetObjectIds

                    Dim PipEnt As Entity = SelObj.GetObject(OpenMode.ForRead)
                    ' A part picked in a profile view is swapped for the model part it stands for,
                    ' so picking a pipe in plan or in profile leads to the same id.
                    If TypeOf PipEnt Is ProfileViewPart Then
                        Dim PvpEnt As ProfileViewPart = PipEnt
                        PipEnt = PvpEnt.ModelPartId.GetObject(OpenMode.ForRead)
                    End If

                    If TypeOf PipEnt Is Pipe Then
                        CheckAdd(PipLst, PipEnt.ObjectId)
                    End If

                Next

                ' Commit closes a transaction in which objects were only read.
                OpnTrn.Commit()

            End Using

        End If

        Return PipLst

    End Function

#End Region

#Region "Pipe Properties"

    ''' <summary>
    ''' Arc length along a curved pipe, from its 2D center-to-center chord c and radius R, computed
    ''' as 2R·ArcSin(c/(2R)); a radius of 0 or less is treated as straight and returns the chord
    ''' itself. If ArcSin returns radians, R = 10 and c = 10 give 20 × 0.5236 ≈ 10.47.
    ''' </summary>
    Public Function ArcLength(ByVal PipObj As Pipe) As Double

        '  Calculates the arc length for a pipe.
        '  Procedures: SupGenMath.ArcSin.
        ' ---------------------------------------

        Dim ArcLen As Double = 0

        If PipObj.Radius > 0 Then
            ArcLen = 2.0 * PipObj.Radius * SupGenMath.ArcSin(PipObj.Length2DCenterToCenter / (2.0 * PipObj.Radius))
        Else
            ArcLen = PipObj.Length2DCenterToCenter
        End If

        Return ArcLen

    End Function

    ''' <summary>
    ''' Polyline-style bulge tan(θ/4), where θ = arc length / radius is the angle the curved pipe
    ''' sweeps; a straight pipe (radius 0 or less) returns 0. With R = 10 and c = 10, θ ≈ 1.047 and
    ''' the bulge is tan(0.2618) ≈ 0.268.
    ''' </summary>
    Public Function Bulge(ByVal PipObj As Pipe) As Double

        '  Calculates the bulge for a pipe.
        '  Procedures: ComPipes.ArcLength.
        ' ------------------------------------

        Dim PipBlg As Double = 0

        If PipObj.Radius > 0 Then
            PipBlg = Math.Tan(ArcLength(PipObj) / PipObj.Radius * 0.25)
        End If

        Return PipBlg

    End Function

    ''' <summary>
    ''' Picks one end elevation. BegEnd "B" means the start and any other value the end. MthCod
    ''' selects "T" outer top, "O" obvert, "C" centerline Z, "I" invert or "B" outer bottom; any
    ''' other code returns 0. IIf evaluates both of its branches before choosing, so both end
    ''' functions run on every call.
    ''' </summary>
    Public Function Elevation(ByVal PipObj As Pipe, ByVal BegEnd As String,
                               Optional ByVal MthCod As String = "C") As Double

        '  Returns the elevation for a Pipe end.
        '  Procedures: ComPipes.EndBottom.
        ' -------------------------------------

        Dim OspElv As Double = 0

        Select Case MthCod

            Case "T"
                OspElv = IIf(BegEnd = "B", StartTop(PipObj), EndTop(PipObj))

            Case "O"
                OspElv = IIf(BegEnd = "B", StartObvert(PipObj), EndObvert(PipObj))

            Case "C"
                OspElv = IIf(BegEnd = "B", PipObj.StartPoint.Z, PipObj.EndPoint.Z)

            Case "I"
                OspElv = IIf(BegEnd = "B", StartInvert(PipObj), EndInvert(PipObj))

            Case "B"
                OspElv = IIf(BegEnd = "B", StartBottom(PipObj), EndBottom(PipObj))

        End Select

        Return OspElv

    End Function

    Public Function MidPoint(ByVal PipObj As Pipe) As Point3d

        '  Returns the midpoint of a pipe.
        '  Procedures: None.
        ' ---------------------------------

        Return PipObj.GetPointAtParam(0.5)

    End Function

    ''' <summary>
    ''' Start point then end point, each carrying the pipe's centerline Z.
    ''' </summary>
    Public Function Points(ByVal PipObj As Pipe) As List(Of Point3d)

        '  Returns a list of points for a pipe.
        '  Procedures: None.
        ' ------------------------------------------

        Dim PipPts As List(Of Point3d) = New List(Of Point3d)

        PipPts.Add(PipObj.StartPoint)
        PipPts.Add(PipObj.EndPoint)

        Return PipPts

    End Function

#End Region

#Region "Pipe Pressure"

    ''' <summary>
    ''' All end and start elevations in this region come from the centerline Z: top and bottom add
    ''' or subtract half of OuterHeight, while obvert and invert use half of InnerHeight. For
    ''' example, Z = 100, OuterHeight 0.6 and InnerHeight 0.5 give bottom 99.7, invert 99.75, obvert
    ''' 100.25 and top 100.3.
    ''' </summary>
    Public Function EndBottom(ByVal PipObj As Pipe) As Double

        '  Returns the end point bottom for a pipe.
        '  Procedures: None.
        ' -------------------------------------------

        Return PipObj.EndPoint.Z - (PipObj.OuterHeight * 0.5)

    End Function

    Public Function EndObvert(ByVal PipObj As Pipe) As Double

        '  Returns the end point top of pipe for a pipe.
        '  Procedures: None.
        ' -------------------------------------------------

        Return PipObj.EndPoint.Z + (PipObj.InnerHeight * 0.5)

    End Function

    Public Function EndInvert(ByVal PipObj As Pipe) As Double

        '  Returns the end point invert for a pipe.
        '  Procedures: None.
        ' -----------------------------------------

        Return PipObj.EndPoint.Z - (PipObj.InnerHeight * 0.5)

    End Function

    Public Function EndTop(ByVal PipObj As Pipe) As Double

        '  Returns the end point top of pipe for a pipe.
        '  Procedures: None.
        ' -------------------------------------------------

        Return PipObj.EndPoint.Z + (PipObj.OuterHeight * 0.5)

    End Function

    ''' <summary>
    ''' Start-point counterpart of EndBottom, using the same half of OuterHeight.
    ''' </summary>
    Public Function StartBottom(ByVal PipObj As Pipe) As Double

        '  Returns the starting point bottom for a pipe.
        '  Procedures: None.
        ' -------------------------------------------------

        Return PipObj.StartPoint.Z - (PipObj.OuterHeight * 0.5)

    End Function

    Public Function StartObvert(ByVal PipObj As Pipe) As Double

        '  Returns the starting point top of pipe for a pipe.
        '  Procedures: None.
        ' -------------------------------------------------

        Return PipObj.StartPoint.Z + (PipObj.InnerHeight * 0.5)

    End Function

    ''' <summary>
    ''' Start-point counterpart of EndInvert, using the same half of InnerHeight.
    ''' </summary>
    Public Function StartInvert(ByVal PipObj As Pipe) As Double

        '  Returns the starting point invert for a pipe.
        '  Procedures: None.
        ' -----------------------------------------------

        Return PipObj.StartPoint.Z - (PipObj.InnerHeight * 0.5)

    End Function

    Public Function StartTop(ByVal PipObj As Pipe) As Double

        '  Returns the starting point top of pipe for a pipe.
        '  Procedures: None.
        ' -------------------------------------------------

        Return PipObj.StartPoint.Z + (PipObj.OuterHeight * 0.5)

    End Function

#End Region

#Region "Structure Methods"

    ''' <summary>
    ''' Searches every parts list in the drawing for a structure family named exactly "Null
    ''' Structure" and returns its id, or ObjectId.Null when no list has one.
    ''' </summary>
    Public Function StructureNull() As ObjectId

        Dim NulOid As ObjectId = ObjectId.Null

        Dim PipDoc As CivilDocument = CivilApplication.ActiveDocument
        Dim DomTyp As DomainType = DomainType.Structure

        Dim PipSet As PartsListCollection = PipDoc.Styles.PartsListSet

        For Each PipId As ObjectId In PipSet

            Dim PipLst As PartsList = PipId.GetObject(OpenMode.ForRead)

            For Each PtsId As ObjectId In PipLst.GetPartFamilyIdsByDomain(DomTyp)

                Dim PipFam As PartFamily = PtsId.GetObject(OpenMode.ForRead)
                If PipFam.Name = "Null Structure" Then
                    NulOid = PtsId
                    ' Exit For leaves only the inner loop, so later parts lists are still searched
                    ' and the last match found is the one returned.
                    Exit For
                End If

            Next

        Next

        Return NulOid

    End Function

    ''' <summary>
    ''' Same selection flow as PipesSelect, keeping structures instead of pipes; profile-view parts
    ''' are mapped back to their model parts first.
    ''' </summary>
    Public Function StructuresSelect(ByVal CurEdt As Editor) As List(Of ObjectId)

        '  Returns a list of structure ObjectIds.
        '  Procedures: None.
        ' -----------------------------------------

        Dim StrLst As List(Of ObjectId) = New List(Of ObjectId)
        Dim TypVls As List(Of TypedValue) = New List(Of TypedValue)
        TypVls.Add(New TypedValue(CInt(DxfCode.Start), "AECC_STRUCTURE,AECC_GRAPH_PROFILE_NETWORK_PART"))

        Dim FltTyp As SelectionFilter = New SelectionFilter(TypVls.ToArray)
        Dim SelRes As PromptSelectionResult = ActEdt.GetSelection(FltTyp)

        If SelRes.Status = PromptStatus.OK Then

            Using OpnTrn As Transaction = ActDbs.TransactionManager.StartTransaction

                For Each SelObj As ObjectId In SelRes.Value.GetObjectIds

                    Dim StrEnt As Entity = SelObj.GetObject(OpenMode.ForRead)
                    If TypeOf StrEnt Is ProfileViewPart Then
                        Dim PvpEnt As ProfileViewPart = StrEnt
                        StrEnt = PvpEnt.ModelPartId.GetObject(OpenMode.ForRead)
                    End If

                    ' The brackets are needed because Structure is a VB keyword; the test is
                    ' against the Civil 3D structure class.
                    If TypeOf StrEnt Is [Structure] Then
                        CheckAdd(StrLst, StrEnt.ObjectId)
                    End If

                Next

                OpnTrn.Commit()

            End Using

        End If

        Return StrLst

    End Function

#End Region

#Region "Part Methods"

    ''' <summary>
    ''' Combines the pipe and structure selections: one prompt whose filter admits pipes, structures
    ''' and profile-view network parts.
    ''' </summary>
    Public Function SelectParts(ByVal CurEdt As Editor) As List(Of ObjectId)

        '  Returns a list of pipe part ObjectIds.
        '  Procedures: None.
        ' -----------------------------------------

        Dim PrtLst As List(Of ObjectId) = New List(Of ObjectId)

        Dim TypVls As List(Of TypedValue) = New List(Of TypedValue)
        TypVls.Add(New TypedValue(CInt(DxfCode.Start), "AECC_PIPE,AECC_STRUCTURE,AECC_GRAPH_PROFILE_NETWORK_PART"))

        Dim FltTyp As SelectionFilter = New SelectionFilter(TypVls.ToArray)
        Dim SelRes As PromptSelectionResult = ActEdt.GetSelection(FltTyp)

        If SelRes.Status = PromptStatus.OK Then

            Using OpnTrn As Transaction = ActDbs.TransactionManager.StartTransaction

                For Each SelObj As ObjectId In SelRes.Value.GetObjectIds

                    Dim PrtObj As Entity = SelObj.GetObject(OpenMode.ForRead)
                    If TypeOf PrtObj Is ProfileViewPart Then
                        Dim PvpEnt As ProfileViewPart = PrtObj
                        PrtObj = PvpEnt.ModelPartId.GetObject(OpenMode.ForRead)
                    End If

                    ' Pipes and structures go into the same list, in the order the selection
                    ' returns them.
                    If TypeOf PrtObj Is Pipe Then
                        CheckAdd(PrtLst, PrtObj.ObjectId)
                    ElseIf TypeOf PrtObj Is [Structure] Then
                        CheckAdd(PrtLst, PrtObj.ObjectId)
                    End If

                Next

                OpnTrn.Commit()

            End Using

        End If

        Return PrtLst

    End Function

#End Region

End Module

'  Structures for network import and export.
' -------------------------------------------

Structure NetStructure

    Public StrOid As ObjectId               '  Geometric ObjectId
    Public StrNam As String                 '  PartName (structure number)
    Public StrDes As String                 '  PartDescription
    Public StrAng As Double                 '  Rotation angle
    Public StrDia As Double                 '  PartSize1 (diameter or length)
    Public StrLen As Double                 '  PartSize2 (length or height)
    Public StrWid As Double                 '  PartSize0 (width)
    Public StrMat As String                 '  Material
    Public StrThk As Double                 '  Wall thickness

    Public RimLoc As Point2d                '  Location
    Public RimElv As Double                 '  Rim Elevation
    Public SmpElv As Double                 '  Catch basin, inlet and junction box sump
    Public InvInn As Double                 '  InvertInnerElev (pressure)
    Public InvOut As Double                 '  InvertOuterElev (bottom of the structure)

    Public TypNam As String                 '  PartTypeName

    ''' <summary>
    ''' VB structures cannot declare a parameterless constructor, so this one sets the name and an
    ''' empty description; the other strings stay Nothing and the numbers 0.
    ''' </summary>
    Sub New(ByVal NewNam As String)
        StrNam = NewNam
        StrDes = ""
    End Sub

End Structure

''' <summary>
''' BegStr and EndStr hold structure names that NetworkCreate resolves to ids; BegPnt, BegElv,
''' EndPnt and EndElv give the pipe ends that are grouped by location when no structures are
''' supplied.
''' </summary>
Structure NetPipe

    Public PipOid As ObjectId               '  Geometric ObjectId
    Public PipNam As String                 '  PartName
    Public PipDes As String                 '  PartDescription
    Public BegStr As String                 '  Start structure
    Public BegOid As ObjectId               '  Start structure ObjectId
    Public EndStr As String                 '  End structure
    Public EndOid As ObjectId               '  End structure ObjectId
    Public PipSiz As Double                 '  PartSize0 (diameter)
    Public PipMat As String                 '  Material
    Public PipThk As Double                 '  Wall thickness
    Public BegPnt As Point2d
    Public BegElv As Double
    Public EndPnt As Point2d
    Public EndElv As Double
    Public TypNam As String                 '  PartTypeName

    ''' <summary>
    ''' Starts the end structure names as empty strings rather than Nothing; the other strings stay
    ''' Nothing.
    ''' </summary>
    Sub New(ByVal NewNam As String)
        PipNam = NewNam
        BegStr = ""
        EndStr = ""
    End Sub

End Structure
