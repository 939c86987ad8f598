' Builds a labelled grid of lines in an alternate coordinate system and stores it in the drawing
' as an anonymous block whose reference carries the settings as XData. SysNam_Validated decides
' whether the chosen system is projected or geographic and sets LatLon, which IntVal_Validating,
' CrdPik_Click and BuildGrids all depend on. CrdPik_Click turns a window picked in drawing
' coordinates into rounded alternate-system corners. TbrSav_Click then rebuilds the block through
' BuildGrids and stamps the settings, and TbrOpn_Click reads them back for editing. BlkOid, RefOid
' and WinPik carry that link between opening and saving, and TbrNew_Click clears them.
#Region "Imports"

Imports System.ComponentModel
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

#End Region 'Imports

Public Class PrjAltGrid

#Region "Private Fields"

    ''' <summary>
    ''' Registered application name for the grid's XData; it is item 0 of the buffer, so
    ''' TbrOpn_Click reads the stored values from index 1 onward.
    ''' </summary>
    Private AidNam As String = "DSCS_ALTGRID"
    ''' <summary>
    ''' Drawing options shown in PrpGrd; BuildGrids reads them, and they are persisted on close and
    ''' written into each saved block's XData.
    ''' </summary>
    Private AltSet As New AltSetClass
    Private AltSys As String = AppSupport.AppAltSys
    ''' <summary>
    ''' Block definition of the grid being edited; Null makes TbrSav_Click create a new anonymous
    ''' block, otherwise that definition is emptied and rebuilt.
    ''' </summary>
    Private BlkOid As ObjectId = ObjectId.Null
    ''' <summary>
    ''' Block reference of the grid being edited; Null makes TbrSav_Click insert a new reference in
    ''' model space.
    ''' </summary>
    Private RefOid As ObjectId = ObjectId.Null
    ''' <summary>
    ''' Drawing's own coordinate system, captured once when the form is created; CrdPik_Click
    ''' projects from it and BuildGrids projects back into it.
    ''' </summary>
    Private DwgSys As String = DwgCodeGet()
    ''' <summary>
    ''' True while the selected system is geographic; SysNam_Validated sets it, and it switches
    ''' interval units, number formats, 5-second snapping and the latitude/longitude labels.
    ''' </summary>
    Private LatLon As Boolean = True
    Private ObjKey As String = "PrjAltGrd"
    ''' <summary>
    ''' True once a window is available, either picked or read from a block's XData; TbrSav_Click
    ''' refuses to build without it.
    ''' </summary>
    Private WinPik As Boolean = False
    Private IsInit As Boolean = True

#End Region 'Private Fields

#Region "Public Constructors"

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

#End Region 'Public Constructors

#Region "Private Methods"

    ''' <summary>
    ''' Lets the user drag a window in drawing coordinates, projects it into the alternate system
    ''' and writes the rounded extents into the four corner boxes. The interval is revalidated first
    ''' because the rounding uses it.
    ''' </summary>
    Private Sub CrdPik_Click(sender As Object, e As EventArgs) Handles CrdPik.Click

        ' Lets Check Inetrval Value
        IntVal_Validating(Nothing, Nothing)

        ' Tag holds the interval in alternate-system units (degrees when geographic); zero means
        ' nothing valid was entered.
        If CDbl(IntVal.Tag) > 0 Then

            'Hide form
            FormHide(ActEdt, Me, False)

            'Get Enclosing Points
            Dim PtOps As New PromptPointOptions(vbLf & "DS> Target Lower Left:")
            Dim PtRes As PromptPointResult = ActEdt.GetPoint(PtOps)

            If PtRes.Status = PromptStatus.OK Then

                ' Setting BasePoint draws a rubber-band rectangle from the first point while the
                ' second corner is picked.
                Dim CnrOps As New PromptCornerOptions(vbLf & "DS> Target Upper Right:", PtRes.Value) With {.BasePoint = PtRes.Value}
                Dim CnrRes As PromptPointResult = ActEdt.GetCorner(CnrOps)

                If CnrRes.Status = PromptStatus.OK Then

                    'Convert to SysNam
                    Using Prj As New ProjectX(DwgSys, SysNam.Text)

                        'Transform Extents
                        Dim TgtExt As New Extents3d
                        TgtExt.AddPoint(PtRes.Value)
                        TgtExt.AddPoint(CnrRes.Value)
                        Prj.TransformExtents(TgtExt)

                        'Get X&Y
                        Dim MnxVal As Double = RoundBy(TgtExt.MinPoint.X, 0 - CDbl(IntVal.Tag))
                        ' Minimum corners pass the interval negated and maximum corners pass it
                        ' unchanged; only that sign differs between the two pairs of RoundBy
                        ' calls.
                        Dim MnyVal As Double = RoundBy(TgtExt.MinPoint.Y, 0 - CDbl(IntVal.Tag))
                        Dim MxxVal As Double = RoundBy(TgtExt.MaxPoint.X, 0 + CDbl(IntVal.Tag))
                        Dim MxyVal As Double = RoundBy(TgtExt.MaxPoint.Y, 0 + CDbl(IntVal.Tag))

                        ' Geographic values are decimal degrees, so eight places are kept; one
                        ' 5-second step is 5/3600 = 0.00138889 degrees.
                        Dim DmyStr As String = IIf(LatLon = False, "0.00", "0.00000000")

                        LowEas.Text = Format(MnxVal, DmyStr)
                        LowNor.Text = Format(MnyVal, DmyStr)
                        HghEas.Text = Format(MxxVal, DmyStr)
                        HghNor.Text = Format(MxyVal, DmyStr)

                    End Using

                    ' Set only when both corners were given; a cancelled prompt leaves any earlier
                    ' window in force.
                    WinPik = True

                End If

            End If

            ' The form comes back whether the prompts succeeded or were cancelled.
            FormShow(ActEdt, Me, False)

        Else

            MsgBox("Interval Not Set", vbExclamation, Me.Text)

        End If

    End Sub

    Private Sub IntVal_SelectedIndexChanged(sender As Object, e As EventArgs) Handles IntVal.SelectedIndexChanged

        ' Lets Check Inetrval Value
        IntVal_Validating(Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' Converts the interval text into a number kept in IntVal.Tag. Projected systems use the value
    ''' as entered, so "100.0" gives 100. Geographic systems read seconds, strip any "s" and divide
    ''' by 3600, so "30" gives 0.0083333 degrees. Invalid text leaves 0, which CrdPik_Click and
    ''' TbrSav_Click treat as unset. It is also called directly with Nothing arguments, so it must
    ''' not use sender or e.
    ''' </summary>
    Private Sub IntVal_Validating(sender As Object, e As CancelEventArgs) Handles IntVal.Validating

        IntVal.Tag = 0.0

        If IsValid(IntVal.Text) Then

            'Set.Tag
            If LatLon = False Then

                IntVal.Tag = ToDouble(IntVal.Text)

            Else

                ' The division relies on Visual Basic converting the remaining string to a number.
                IntVal.Tag = IntVal.Text.Replace("s", "") / 3600

            End If

        End If

        'Set UpDown Increments 
        LowNor.Increment = IntVal.Tag
        ' The up/down boxes step by one grid interval.
        HghNor.Increment = IntVal.Tag
        LowEas.Increment = IntVal.Tag
        HghEas.Increment = IntVal.Tag

    End Sub

    ''' <summary>
    ''' In geographic mode the label beside the east box shows the value as formatted longitude. In
    ''' projected mode the label is hidden, because LatLon is False.
    ''' </summary>
    Private Sub HghEas_ValueChanged(sender As Object, e As EventArgs) Handles HghEas.ValueChanged

        If LatLon Then LabRgt.Text = FmtLongitude(HghEas.Value, 0)
        LabRgt.Visible = LatLon

    End Sub

    ''' <summary>
    ''' Same as the east box, but the top label shows latitude.
    ''' </summary>
    Private Sub HghNor_ValueChanged(sender As Object, e As EventArgs) Handles HghNor.ValueChanged

        If LatLon Then LabTop.Text = FmtLatitude(HghNor.Value, 0)
        LabTop.Visible = LatLon

    End Sub

    Private Sub LowEas_ValueChanged(sender As Object, e As EventArgs) Handles LowEas.ValueChanged

        If LatLon Then LabLft.Text = FmtLongitude(LowEas.Value, 0)
        LabLft.Visible = LatLon

    End Sub

    Private Sub LowNor_ValueChanged(sender As Object, e As EventArgs) Handles LowNor.ValueChanged

        If LatLon Then LabBot.Text = FmtLatitude(LowNor.Value, 0)
        LabBot.Visible = LatLon

    End Sub

    ''' <summary>
    ''' Persists the system name, the interval text and every AltSet option under ObjKey for Load
    ''' and TbrNew_Click to restore. Corner values and the picked window are not saved.
    ''' </summary>
    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

        'Save Properties
        RegPutValue("C3DTools", ObjKey, "SysNam", SysNam.Text)
        RegPutValue("C3DTools", ObjKey, "IntVal", IntVal.Text)
        RegPutValue("C3DTools", ObjKey, "CrdLft", AltSet.CrdLft)
        RegPutValue("C3DTools", ObjKey, "CrdRgt", AltSet.CrdRgt)
        RegPutValue("C3DTools", ObjKey, "CrdTop", AltSet.CrdTop)
        RegPutValue("C3DTools", ObjKey, "CrdBot", AltSet.CrdBot)
        RegPutValue("C3DTools", ObjKey, "CrdRot", AltSet.CrdRot)
        RegPutValue("C3DTools", ObjKey, "DrwCol", AltSet.DrwCol)
        RegPutValue("C3DTools", ObjKey, "DrwTic", AltSet.DrwTic)
        RegPutValue("C3DTools", ObjKey, "LayNam", AltSet.LayNam)
        RegPutValue("C3DTools", ObjKey, "LayLok", AltSet.LayLok)
        RegPutValue("C3DTools", ObjKey, "TicSiz", AltSet.TicSiz)
        RegPutValue("C3DTools", ObjKey, "TxtSiz", AltSet.TxtSiz)

    End Sub

    Private Sub MainForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown

        If e.KeyCode = Keys.Escape Then Me.Close()

    End Sub

    ''' <summary>
    ''' Restores the last saved settings, using defaults when nothing is stored; the tic size
    ''' defaults to 1.5 times the drawing's text size.
    ''' </summary>
    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load

        'Set Theme
        If DarkTheme(ActEdt) Then SetDark(Me)

        'Set Properties
        SysNam.Text = RegGetValue("C3DTools", ObjKey, "SysNam", AltSys)
        IntVal.Text = RegGetValue("C3DTools", ObjKey, "IntVal", "")
        AltSet.CrdLft = RegGetValue("C3DTools", ObjKey, "CrdLft", True)
        AltSet.CrdRgt = RegGetValue("C3DTools", ObjKey, "CrdRgt", True)
        AltSet.CrdTop = RegGetValue("C3DTools", ObjKey, "CrdTop", True)
        AltSet.CrdBot = RegGetValue("C3DTools", ObjKey, "CrdBot", True)
        AltSet.CrdRot = RegGetValue("C3DTools", ObjKey, "CrdRot", False)
        AltSet.DrwCol = RegGetValue("C3DTools", ObjKey, "DrwCol", 0)
        AltSet.DrwTic = RegGetValue("C3DTools", ObjKey, "DrwTic", False)
        AltSet.LayNam = RegGetValue("C3DTools", ObjKey, "LayNam", "ALTPROJGRIDS")
        AltSet.LayLok = RegGetValue("C3DTools", ObjKey, "LayLok", True)
        AltSet.TicSiz = RegGetValue("C3DTools", ObjKey, "TicSiz", TextSize(ActEdt) * 1.5)
        AltSet.TxtSiz = RegGetValue("C3DTools", ObjKey, "TxtSiz", TextSize(ActEdt))

        'Lets Check existing values
        If IsValid(SysNam.Text) Then

            ' The system is validated before the interval so that LatLon is known when the text is
            ' converted as seconds or as linear units.
            SysNam_Validated(Nothing, Nothing)
            IntVal_Validating(Nothing, Nothing)

        End If

        PrpGrd.SelectedObject = AltSet

        'Set KeyPreview for Form.KeyDown
        KeyPreview = True
        ' Tag is reset here, but CrdPik_Click revalidates the interval before using it.
        IntVal.Tag = 0.0

        'Set Form Mode
        If My.Application.Info.DirectoryPath.Contains(".bundle") Then

            'Turn Off SysNam
            SysNam.ReadOnly = True

        End If

        BlkOid = ObjectId.Null
        RefOid = ObjectId.Null

        IsInit = False

    End Sub

    Private Sub MainForm_Shown(sender As Object, e As EventArgs) Handles Me.Shown

        ' The F4 and Esc keys are sent to the property grid only under the dark theme, after the
        ' form is visible.
        If DarkTheme(ActEdt) Then
            PrpGrd.Focus()
            SendKeys.SendWait("{F4}{Esc}")
        End If

    End Sub

    ''' <summary>
    ''' Assigning Text does not raise Validated, so the handler is called explicitly; an invalid
    ''' result from SelectSystem leaves the current system untouched.
    ''' </summary>
    Private Sub SrcSel_Click(sender As Object, e As EventArgs) Handles SysSel.Click

        Dim Fnd As String = SelectSystem(SysNam.Text)

        If IsValid(Fnd) Then

            SysNam.Text = Fnd
            SysNam_Validated(Nothing, Nothing)

        End If

    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click

        ShowHelp(ActEdt, ObjKey)

    End Sub

    ''' <summary>
    ''' Resolves the typed system and reconfigures the form for it. Numeric text is taken as an EPSG
    ''' code and replaced with its alias. A valid record normalises the name to AutCod and switches
    ''' between projected mode and geographic mode. Projected mode uses metre-style intervals, 0
    ''' decimals and the system's unit. Geographic mode uses intervals in seconds and 8 decimals. An
    ''' unrecognised name changes nothing, while empty text clears the info boxes and disables
    ''' CrdFrm.
    ''' </summary>
    Private Sub SysNam_Validated(sender As Object, e As EventArgs) Handles SysNam.Validated

        If IsValid(SysNam.Text) Then

            If IsNumeric(SysNam.Text) Then SysNam.Text = FindAliasFromEpsg(CInt(SysNam.Text))

            Dim SysDat As PrjDatRec = SystemDetails(SysNam.Text)

            If SysDat.ValRes Then

                'Update Boxes
                SysNam.Text = SysDat.AutCod
                SysDes.Text = SysDat.DesStr

                ' The interval choices are replaced so that only values suited to the new system
                ' type are offered.
                IntVal.Items.Clear()

                'Are we projected?
                If SysDat.SysTyp = "P" Then

                    SysTyp.Text = "Projected (Plane)"
                    IntVal.Items.AddRange({"10.0", "25.0", "50.0", "100.0", "200.0", "500.0", "1000.0"})

                    'Set Decimals
                    LowNor.DecimalPlaces = 0
                    HghNor.DecimalPlaces = 0
                    LowEas.DecimalPlaces = 0
                    HghEas.DecimalPlaces = 0

                    'Set UOM
                    SysUni.Text = UnitName(SysDat.UniVal)
                    LatLon = False

                Else

                    SysTyp.Text = "GeoGraphic (Lat/Long)"
                    IntVal.Items.AddRange({"5", "10", "15", "20", "30", "60"})

                    'Set Decimals
                    LowNor.DecimalPlaces = 8
                    HghNor.DecimalPlaces = 8
                    LowEas.DecimalPlaces = 8
                    HghEas.DecimalPlaces = 8

                    'Set UOM
                    SysUni.Text = "Seconds"
                    LatLon = True

                End If

                ' The unit and the reference system are appended to the description when they
                ' exist.
                If IsValid(SysUni.Text) Then SysDes.Text &= " " & ToCase(SysUni.Text, CaseMethod.Title)
                If IsValid(SysDat.SysRef) Then SysDes.Text &= " / " & SysDat.SysRef

                'Lets Turn on CrdFrm
                CrdFrm.Enabled = True

            End If

        Else

            'Clear SysInf
            SysDes.Text = ""
            SysTyp.Text = ""
            SysUni.Text = ""

            'Turn off CrdFrm
            CrdFrm.Enabled = False

        End If

    End Sub

    ''' <summary>
    ''' Reloads the last saved settings rather than fixed defaults. It then drops the link to any
    ''' opened block, so the next save creates a new block and reference. WinPik is cleared, so a
    ''' new window must be picked.
    ''' </summary>
    Private Sub TbrNew_Click(sender As Object, e As EventArgs) Handles TbrNew.Click

        'Reset Properties
        SysNam.Text = RegGetValue("C3DTools", ObjKey, "SysNam", AltSys)
        IntVal.Text = RegGetValue("C3DTools", ObjKey, "IntVal", "")
        AltSet.CrdLft = RegGetValue("C3DTools", ObjKey, "CrdLft", True)
        AltSet.CrdRgt = RegGetValue("C3DTools", ObjKey, "CrdRgt", True)
        AltSet.CrdTop = RegGetValue("C3DTools", ObjKey, "CrdTop", True)
        AltSet.CrdBot = RegGetValue("C3DTools", ObjKey, "CrdBot", True)
        AltSet.CrdRot = RegGetValue("C3DTools", ObjKey, "CrdRot", False)
        AltSet.DrwCol = RegGetValue("C3DTools", ObjKey, "DrwCol", 0)
        AltSet.DrwTic = RegGetValue("C3DTools", ObjKey, "DrwTic", False)
        AltSet.LayNam = RegGetValue("C3DTools", ObjKey, "LayNam", "ALTPROJGRIDS")
        AltSet.LayLok = RegGetValue("C3DTools", ObjKey, "LayLok", True)
        AltSet.TicSiz = RegGetValue("C3DTools", ObjKey, "TicSiz", TextSize(ActEdt) * 1.5)
        AltSet.TxtSiz = RegGetValue("C3DTools", ObjKey, "TxtSiz", TextSize(ActEdt))

        'Cleanup Local Things
        IntVal.Tag = 0.0
        WinPik = False
        BlkOid = ObjectId.Null
        RefOid = ObjectId.Null

    End Sub

    ''' <summary>
    ''' Lets the user pick a block reference and, when it carries XData under AidNam, restores every
    ''' setting from it. Indexes follow the order TbrSav_Click writes: 1 version, 2 system, 3 to 6
    ''' low north, low east, high north and high east, 7 interval text, 8 to 18 the AltSet options.
    ''' The block is then linked, so a save rebuilds it in place.
    ''' </summary>
    Private Sub TbrOpn_Click(sender As Object, e As EventArgs) Handles TbrOpn.Click

        'Hide Form
        FormHide(ActEdt, Me, False)

        'Get Entity
        Dim EntOps As New PromptEntityOptions(vbLf & "DS> Select Alternate Grid:")
        EntOps.SetRejectMessage(vbLf & "DS> Selection Error !")
        ' Picks on locked layers are allowed because saved grids may sit on a layer locked through
        ' LayLok.
        EntOps.AllowObjectOnLockedLayer = True
        EntOps.AddAllowedClass(GetType(BlockReference), True)
        Dim EntRes As PromptEntityResult = ActEdt.GetEntity(EntOps)

        If EntRes.Status = PromptStatus.OK Then

            Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction()

                ' The third argument opens the entity even when its layer is locked.
                Dim TmpEnt As Entity = EntRes.ObjectId.GetObject(OpenMode.ForWrite, False, True)

                'Check for XData
                If TmpEnt.XData IsNot Nothing Then

                    ' The assignment is valid because the prompt only accepts BlockReference
                    ' objects.
                    Dim AltBlk As BlockReference = TmpEnt
                    Dim XDatBuf As ResultBuffer = AltBlk.GetXDataForApplication(AidNam)
                    Dim XDatArr As Array = If(XDatBuf Is Nothing, New TypedValue() {}, XDatBuf.AsArray)

                    If XDatArr.Length > 0 Then

                        SysNam.Text = CStr(CType(XDatArr(2), TypedValue).Value)
                        ' The system is validated before the corners are filled so that LatLon and
                        ' the decimal places are already set for the values being assigned.
                        SysNam_Validated(Nothing, Nothing)
                        LowNor.Text = CStr(CType(XDatArr(3), TypedValue).Value)
                        LowEas.Text = CStr(CType(XDatArr(4), TypedValue).Value)
                        HghNor.Text = CStr(CType(XDatArr(5), TypedValue).Value)
                        HghEas.Text = CStr(CType(XDatArr(6), TypedValue).Value)
                        IntVal.Text = CStr(CType(XDatArr(7), TypedValue).Value)
                        AltSet.CrdLft = CBool(CType(XDatArr(8), TypedValue).Value)
                        AltSet.CrdRgt = CBool(CType(XDatArr(9), TypedValue).Value)
                        AltSet.CrdTop = CBool(CType(XDatArr(10), TypedValue).Value)
                        AltSet.CrdBot = CBool(CType(XDatArr(11), TypedValue).Value)
                        AltSet.CrdRot = CBool(CType(XDatArr(12), TypedValue).Value)
                        AltSet.DrwCol = CInt(CType(XDatArr(13), TypedValue).Value)
                        AltSet.DrwTic = CBool(CType(XDatArr(14), TypedValue).Value)
                        AltSet.LayNam = CStr(CType(XDatArr(15), TypedValue).Value)
                        AltSet.LayLok = CBool(CType(XDatArr(16), TypedValue).Value)
                        AltSet.TicSiz = CDbl(CType(XDatArr(17), TypedValue).Value)
                        AltSet.TxtSiz = CDbl(CType(XDatArr(18), TypedValue).Value)

                        ' The interval text is converted only after LatLon reflects the restored
                        ' system.
                        IntVal_Validating(Nothing, Nothing)

                        ' Storing both IDs makes TbrSav_Click empty and refill this definition and
                        ' reuse this reference instead of creating new ones.
                        BlkOid = AltBlk.BlockTableRecord
                        RefOid = AltBlk.ObjectId
                        WinPik = True
                        EchoString(ActEdt, vbLf & "DS> Block (" & AltBlk.Name & ") Opened.", True)

                    End If

                End If

                ' The transaction is committed even when no XData is found, although nothing was
                ' changed then.
                Trans.Commit()

            End Using

        End If

        FormShow(ActEdt, Me, False)

    End Sub

    ''' <summary>
    ''' Requires a system, a positive interval and a window, in that order. The corner boxes give
    ''' the build points, with X as easting and Y as northing. One transaction then prepares the
    ''' layer, gets or creates the anonymous block, rebuilds its contents, creates a reference if
    ''' needed and writes the XData.
    ''' </summary>
    Private Sub TbrSav_Click(sender As Object, e As EventArgs) Handles TbrSav.Click

        If IsValid(SysNam.Text) Then

            If CDbl(IntVal.Tag) <= 0 Then MsgBox("Interval Not Set", vbExclamation, Me.Text) : Return

            If WinPik = True Then

                Dim LleVal As New Point3d(ToDouble(LowEas.Text), ToDouble(LowNor.Text), 0)
                Dim UreVal As New Point3d(ToDouble(HghEas.Text), ToDouble(HghNor.Text), 0)

                Using Trans As Transaction = ActDbs.TransactionManager.StartTransaction

                    'Open MS
                    Dim MspRec As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)

                    'Deal with Layer
                    Dim AltLay As LayerTableRecord = ActDbs.LayerAdd(AltSet.LayNam, -1).GetObject(OpenMode.ForWrite)
                    ' The lock state is applied to the layer even when it already existed.
                    AltLay.IsLocked = AltSet.LayLok

                    'Manage Alternate Block Definition
                    Dim AltDeflayer As BlockTableRecord = Nothing

                    'Create New Block
                    If BlkOid.IsNull Then

                        'Create New Anonymous Block
                        BlkOid = ActDbs.BlockAddAnon.ObjectId
                        AltDeflayer = BlkOid.GetObject(OpenMode.ForWrite, False, True)

                    Else

                        'Open Anon Block
                        AltDeflayer = BlkOid.GetObject(OpenMode.ForWrite, False, True)
                        ' The existing definition is emptied so that the rebuild replaces the old
                        ' grid rather than adding to it.
                        AltDeflayer.EmptyContents(Nothing)

                    End If

                    BuildGrids(AltDeflayer, LleVal, UreVal, IntVal.Tag)

                    'Make New Reference
                    Dim AltRefLay As BlockReference = Nothing

                    If RefOid.IsNull Then

                        ' The reference is inserted at the origin with default scale and rotation,
                        ' so contents built in drawing coordinates appear at their true positions.
                        AltRefLay = New BlockReference(Point3d.Origin, BlkOid)
                        AltRefLay.SetDatabaseDefaults()
                        AltRefLay.LayerId = ActDbs.LayerAdd(AltSet.LayNam, -1)

                        'Save Block
                        MspRec.AppendEntity(AltRefLay)
                        Trans.AddNewlyCreatedDBObject(AltRefLay, True)

                    Else

                        'Open Block
                        AltRefLay = RefOid.GetObject(OpenMode.ForWrite, False, True)

                    End If

                    'Create/Test For RegApp
                    ActDbs.RegAppAdd(AidNam)

                    'Set XDatas
                    Dim XDatVal As ResultBuffer = New ResultBuffer
                    ' The item order here is the layout that TbrOpn_Click reads by index, so both
                    ' must change together. Booleans are stored as 16-bit integers and read back
                    ' with CBool.
                    XDatVal.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, AidNam))
                    XDatVal.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, "1.0"))
                    XDatVal.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, SysNam.Text))
                    XDatVal.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, LowNor.Text))
                    XDatVal.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, LowEas.Text))
                    XDatVal.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, HghNor.Text))
                    XDatVal.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, HghEas.Text))
                    XDatVal.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, IntVal.Text))
                    XDatVal.Add(New TypedValue(DxfCode.ExtendedDataInteger16, AltSet.CrdLft.ToInteger))
                    XDatVal.Add(New TypedValue(DxfCode.ExtendedDataInteger16, AltSet.CrdRgt.ToInteger))
                    XDatVal.Add(New TypedValue(DxfCode.ExtendedDataInteger16, AltSet.CrdTop.ToInteger))
                    XDatVal.Add(New TypedValue(DxfCode.ExtendedDataInteger16, AltSet.CrdBot.ToInteger))
                    XDatVal.Add(New TypedValue(DxfCode.ExtendedDataInteger16, AltSet.CrdRot.ToInteger))
                    XDatVal.Add(New TypedValue(DxfCode.ExtendedDataInteger16, AltSet.DrwCol))
                    XDatVal.Add(New TypedValue(DxfCode.ExtendedDataInteger16, AltSet.DrwTic.ToInteger))
                    XDatVal.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, AltSet.LayNam))
                    XDatVal.Add(New TypedValue(DxfCode.ExtendedDataInteger16, AltSet.LayLok.ToInteger))
                    XDatVal.Add(New TypedValue(DxfCode.ExtendedDataReal, AltSet.TicSiz))
                    XDatVal.Add(New TypedValue(DxfCode.ExtendedDataReal, AltSet.TxtSiz))
                    AltRefLay.XData = XDatVal

                    'Commit Trans
                    Trans.Commit()

                    EchoString(ActEdt, vbLf & "DS> Block (" & AltRefLay.Name & ") Saved.", True)

                End Using

                ' The display is regenerated after the commit so that the rebuilt block definition
                ' is redrawn.
                ActEdt.Regen()

            Else

                MsgBox("No Coordinate Window Picked", vbExclamation + vbOKOnly, Me.Text)

            End If

        Else

            MsgBox("No Alternate System Assigned", vbExclamation + vbOKOnly, Me.Text)

        End If

    End Sub


    ''' <summary>
    ''' Draws the grid into BlkDef from two alternate-system corners in either order, since min and
    ''' max are taken per axis. Each northing becomes a polyline through the projected points where
    ''' it crosses every easting, and each easting likewise through every northing. Curved projected
    ''' lines are therefore followed only at those nodes. Interior lines may instead be drawn as
    ''' tics, and end labels are added per AltSet.
    ''' </summary>
    Public Sub BuildGrids(ByRef BlkDef As BlockTableRecord, ByVal LlcPnt As Point3d, ByVal UrcPnt As Point3d, ByVal GrdInt As Double)

        Dim GrdTxt As String = ""
        Dim TmpP0, TmpP1 As Point3d

        Dim SthVal As Double = Math.Min(LlcPnt.Y, UrcPnt.Y)
        Dim WstVal As Double = Math.Min(LlcPnt.X, UrcPnt.X)
        Dim NthVal As Double = Math.Max(LlcPnt.Y, UrcPnt.Y)
        Dim EstVal As Double = Math.Max(LlcPnt.X, UrcPnt.X)

        'Snap to 5 seconds
        If LatLon Then

            ' For example, a 45.12345 degree edge divided by the 5-second step is 32488.88; CInt
            ' gives 32489, which yields 45.1236111 degrees, or 45°07'25". CInt rounds to the
            ' nearest whole number.
            Dim SndInc As Double = 5 / 3600

            SthVal = CInt(SthVal / SndInc) * SndInc
            WstVal = CInt(WstVal / SndInc) * SndInc
            NthVal = CInt(NthVal / SndInc) * SndInc
            EstVal = CInt(EstVal / SndInc) * SndInc

            'Resnap GrdInt to 5 Seconds
            GrdInt = Math.Max(1, CInt(GrdInt / SndInc)) * SndInc

        End If

        'Get Northing List
        Dim YAxLst As New List(Of Double)
        ' Stepping a Double can stop short of the north edge. The edge is added so the outer line
        ' can sit on the boundary even when the range is not a whole number of intervals. For
        ' example, 1000 to 1230 at 100 steps gives 1000, 1100 and 1200, and then 1230 is added.
        ' A last step within a rounding error of the edge is the edge (no second line).
        For SthNrg As Double = SthVal To NthVal Step GrdInt
            YAxLst.Add(SthNrg)
        Next
        If NthVal - YAxLst.Last > GrdInt / 1000 Then YAxLst.Add(NthVal)

        'Get Easting List
        Dim XAxLst As New List(Of Double)
        ' Eastings are built the same way as northings, and the east edge is appended when the
        ' range is not a whole number of intervals.
        For WstEas As Double = WstVal To EstVal Step GrdInt
            XAxLst.Add(WstEas)
        Next
        If EstVal - XAxLst.Last > GrdInt / 1000 Then XAxLst.Add(EstVal)

        ' The projection runs from the alternate system back into the drawing system, the reverse
        ' of CrdPik_Click.
        Using PrjSys As New ProjectX(SysNam.Text, DwgSys)

            'Draw North/South Grids
            For Each GrdNrg As Double In YAxLst

                'Reset LinePnts
                Dim GrdLin As New List(Of Point3d)
                ' Projected labels use thousands separators and no decimals, so 1234567 prints as
                ' "1,234,567" in an English culture.
                GrdTxt = CStr(IIf(LatLon, FmtLatitude(GrdNrg, 0), GrdNrg.ToString("N0")))

                For Each GrdEas As Double In XAxLst
                    TmpP0 = New Point3d(GrdEas, GrdNrg, 0)
                    PrjSys.TransformPoint(TmpP0)
                    GrdLin.Add(TmpP0)
                Next

                ' Only interior lines may become tics; the south and north lines are always solid,
                ' so they form the frame.
                If AltSet.DrwTic And GrdNrg > SthVal And GrdNrg < NthVal Then

                    'Draw Tics
                    Dim GrdPntCnt As Integer = 0
                    ' Every tic is rotated about its own node by the angle between the line's
                    ' first and last points. The first node's tic is a single segment from East,
                    ' the last node's a single segment from West, and interior nodes get segments
                    ' on both sides.
                    Dim GrdPntAng As Double = AngleMath(GrdLin(0), GrdLin(GrdLin.Count - 1))
                    For Each GrdPnt As Point3d In GrdLin

                        If GrdPntCnt = 0 Then

                            TmpP0 = GrdPnt
                            TmpP1 = East(GrdPnt, AltSet.TicSiz)

                        ElseIf GrdPntCnt = GrdLin.Count - 1 Then

                            TmpP0 = West(GrdPnt, AltSet.TicSiz)
                            TmpP1 = GrdPnt

                        Else

                            TmpP0 = West(GrdPnt, AltSet.TicSiz)
                            TmpP1 = East(GrdPnt, AltSet.TicSiz)

                        End If

                        Dim Tic As Autodesk.AutoCAD.DatabaseServices.Line = AddLine(BlkDef, TmpP0, TmpP1).GetObject(OpenMode.ForWrite)
                        Tic.TransformBy(Matrix3d.Rotation(GrdPntAng, New Vector3d(0, 0, 1), GrdPnt))
                        Tic.ColorIndex = AltSet.DrwCol

                        GrdPntCnt += 1

                    Next

                Else

                    'Draw Centerline
                    Dim Clr As Polyline
                    ' Without tics, the whole line is one lightweight polyline through the
                    ' projected nodes.
                    Clr = AddLwPolyline(BlkDef, GrdLin, Nothing)
                    Clr.ColorIndex = AltSet.DrwCol

                End If

                ' The left label goes at the first node, on the west edge: a leader TxtSiz long,
                ' then text at twice TxtSiz, right-attached so it ends toward the grid.
                If AltSet.CrdLft Then

                    'Draw Left Label Line
                    Dim Tic As Autodesk.AutoCAD.DatabaseServices.Line = AddLine(BlkDef, GrdLin(0), West(GrdLin(0), AltSet.TxtSiz)).GetObject(OpenMode.ForWrite)
                    Tic.ColorIndex = AltSet.DrwCol

                    'Draw Left Label Text
                    Dim lbl As MText = AddMtext(BlkDef, West(GrdLin(0), AltSet.TxtSiz * 2), 0, AttachmentPoint.MiddleRight, GrdTxt).GetObject(OpenMode.ForWrite)
                    lbl.ColorIndex = AltSet.DrwCol
                    lbl.TextHeight = AltSet.TxtSiz

                End If

                ' The right label goes at the last node, on the east edge, left-attached so the
                ' text starts at the leader's end.
                If AltSet.CrdRgt Then

                    'Draw Right Label Line
                    Dim Tic As Autodesk.AutoCAD.DatabaseServices.Line = AddLine(BlkDef, GrdLin(GrdLin.Count - 1), East(GrdLin(GrdLin.Count - 1), AltSet.TxtSiz)).GetObject(OpenMode.ForWrite)
                    Tic.ColorIndex = AltSet.DrwCol

                    Dim lbl As MText = AddMtext(BlkDef, East(GrdLin(GrdLin.Count - 1), AltSet.TxtSiz * 2), 0, AttachmentPoint.MiddleLeft, GrdTxt).GetObject(OpenMode.ForWrite)
                    lbl.ColorIndex = AltSet.DrwCol
                    lbl.TextHeight = AltSet.TxtSiz

                End If

            Next

            'Draw East/West Grids
            For Each GrdEas As Double In XAxLst

                'Reset LinePnts
                Dim GrdLin As New List(Of Point3d)
                GrdTxt = CStr(IIf(LatLon, FmtLongitude(GrdEas, 0), GrdEas.ToString("N0")))

                'Build Grid Line
                For Each GrdNrg As Double In YAxLst
                    TmpP0 = New Point3d(GrdEas, GrdNrg, 0)
                    PrjSys.TransformPoint(TmpP0)
                    GrdLin.Add(TmpP0)
                Next

                ' Tics again apply only to interior lines, so the west and east edges always close
                ' the frame.
                If AltSet.DrwTic And GrdEas > WstVal And GrdEas < EstVal Then

                    'Draw Tics
                    Dim GrdPntCnt As Integer = 0
                    Dim GrdPntAng As Double = AngleMath(GrdLin(0), GrdLin(GrdLin.Count - 1))
                    For Each GrdPnt As Point3d In GrdLin

                        If GrdPntCnt = 0 Then

                            TmpP0 = GrdPnt
                            TmpP1 = East(GrdPnt, AltSet.TicSiz)

                        ElseIf GrdPntCnt = GrdLin.Count - 1 Then

                            TmpP0 = West(GrdPnt, AltSet.TicSiz)
                            TmpP1 = GrdPnt

                        Else

                            TmpP0 = West(GrdPnt, AltSet.TicSiz)
                            TmpP1 = East(GrdPnt, AltSet.TicSiz)

                        End If

                        Dim Tic As Autodesk.AutoCAD.DatabaseServices.Line = AddLine(BlkDef, TmpP0, TmpP1).GetObject(OpenMode.ForWrite)
                        Tic.TransformBy(Matrix3d.Rotation(GrdPntAng, New Vector3d(0, 0, 1), GrdPnt))
                        Tic.ColorIndex = AltSet.DrwCol

                        GrdPntCnt += 1

                    Next

                Else

                    'Draw Centerline
                    Dim Clr As Polyline
                    Clr = AddLwPolyline(BlkDef, GrdLin, Nothing)
                    Clr.ColorIndex = AltSet.DrwCol

                End If

                ' The bottom label goes at the first node, which is the southmost point of the
                ' line.
                If AltSet.CrdBot Then

                    'Draw Bot Label Line
                    Dim Tic As Autodesk.AutoCAD.DatabaseServices.Line = AddLine(BlkDef, GrdLin(0), South(GrdLin(0), AltSet.TxtSiz)).GetObject(OpenMode.ForWrite)
                    Tic.ColorIndex = AltSet.DrwCol

                    Dim lbl As MText = Nothing

                    ' Unrotated text is centred below the leader. The rotated form passes a
                    ' non-zero rotation with right attachment, so the text ends at the leader.
                    If AltSet.CrdRot = False Then

                        'Creat Straight Text
                        lbl = AddMtext(BlkDef, South(GrdLin(0), AltSet.TxtSiz * 2), 0, AttachmentPoint.TopCenter, GrdTxt).GetObject(OpenMode.ForWrite)

                    Else

                        'Creat Vertical Text
                        lbl = AddMtext(BlkDef, South(GrdLin(0), AltSet.TxtSiz * 2), DivideBy(Math.PI, 2), AttachmentPoint.MiddleRight, GrdTxt).GetObject(OpenMode.ForWrite)

                    End If

                    lbl.ColorIndex = AltSet.DrwCol
                    lbl.TextHeight = AltSet.TxtSiz

                End If

                ' The top label goes at the last node, which is the northmost point; the rotated
                ' form uses left attachment so the text starts at the leader.
                If AltSet.CrdTop Then

                    'Draw Top Label Line
                    Dim Tic As Autodesk.AutoCAD.DatabaseServices.Line = AddLine(BlkDef, GrdLin(GrdLin.Count - 1), North(GrdLin(GrdLin.Count - 1), AltSet.TxtSiz)).GetObject(OpenMode.ForWrite)
                    Tic.ColorIndex = AltSet.DrwCol

                    Dim lbl As MText = Nothing

                    If AltSet.CrdRot = False Then

                        'Creat Straight Text
                        lbl = AddMtext(BlkDef, North(GrdLin(GrdLin.Count - 1), AltSet.TxtSiz * 2), 0, AttachmentPoint.BottomCenter, GrdTxt).GetObject(OpenMode.ForWrite)

                    Else

                        'Creat Verticle Text
                        lbl = AddMtext(BlkDef, North(GrdLin(GrdLin.Count - 1), AltSet.TxtSiz * 2), DivideBy(Math.PI, 2), AttachmentPoint.MiddleLeft, GrdTxt).GetObject(OpenMode.ForWrite)

                    End If

                    lbl.ColorIndex = AltSet.DrwCol
                    lbl.TextHeight = AltSet.TxtSiz

                End If

            Next

        End Using

    End Sub

#End Region 'Private Methods

End Class
