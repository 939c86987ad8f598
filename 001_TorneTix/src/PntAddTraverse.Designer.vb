<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class PntAddTraverse

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then components.Dispose()
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    Friend WithEvents TopBar As ToolStrip
    Friend WithEvents TbrNew, TbrOpn, TbrSav, TbrCut, TbrCpy, TbrPst, TbrExl, TbrWrd, TbrTbl, TbrPrt, TbrHlp As ToolStripButton
    Friend WithEvents RowAdd, RowIns, RowDel, RowMup, RowMdn, CalCrd As ToolStripButton
    Friend WithEvents TbrVue As ToolStripDropDownButton
    Friend WithEvents ColBsp, ColVer, ColIns, ColRod, ColNor, ColEas, ColElv, ColDes, PrcEnt, AutRow, ShoCom As ToolStripMenuItem
    Friend WithEvents TabCon As TabControl
    Friend WithEvents TabTrv, TabClo, TabPlt As TabPage
    Friend WithEvents WrkGrd, CloGrd As DataGridView
    Friend WithEvents RecTog As DataGridViewCheckBoxColumn
    Friend WithEvents ShtCod, CloPnt As DataGridViewTextBoxColumn
    Friend WithEvents CloAdd, CloIns, CloDel, CloClr, CloCal As Button
    Friend WithEvents BegNum, EndNum, CmpNum, EndFor, CmpFor As TextBox
    Friend WithEvents CloNor, CloEas, CloElv, CloAzi, CloErr, CloDis, CloRat, CloAng As TextBox
    Friend WithEvents PltTrp, PltTrl, PltSsp, PltSsl As CheckBox
    Friend WithEvents PltTp1, PltTl1, PltTl2, PltSp1, PltSl1, PltSl2 As ComboBox
    Friend WithEvents DisScl As TextBox

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        TopBar = New ToolStrip With {.Name = "TopBar"}
        Dim MakBtn = Function(Nam As String, Txt As String) New ToolStripButton(Txt) With {.Name = Nam, .DisplayStyle = ToolStripItemDisplayStyle.Text}
        Dim MakChk = Function(Nam As String, Txt As String) New ToolStripMenuItem(Txt) With {.Name = Nam, .CheckOnClick = True}
        TbrNew = MakBtn("TbrNew", "New") : TbrOpn = MakBtn("TbrOpn", "Open") : TbrSav = MakBtn("TbrSav", "Save")
        TbrCut = MakBtn("TbrCut", "Cut") : TbrCpy = MakBtn("TbrCpy", "Copy") : TbrPst = MakBtn("TbrPst", "Paste")
        TbrExl = MakBtn("TbrExl", "Excel") : TbrWrd = MakBtn("TbrWrd", "Word") : TbrTbl = MakBtn("TbrTbl", "Table")
        TbrPrt = MakBtn("TbrPrt", "Print") : TbrHlp = MakBtn("TbrHlp", "Help")
        RowAdd = MakBtn("RowAdd", "Add Row") : RowIns = MakBtn("RowIns", "Insert Row") : RowDel = MakBtn("RowDel", "Delete Row")
        RowMup = MakBtn("RowMup", "Move Up") : RowMdn = MakBtn("RowMdn", "Move Down") : CalCrd = MakBtn("CalCrd", "Calculate")
        ColBsp = MakChk("ColBsp", "Backsight") : ColVer = MakChk("ColVer", "Vertical Angle") : ColIns = MakChk("ColIns", "Instrument Height")
        ColRod = MakChk("ColRod", "Rod Height") : ColNor = MakChk("ColNor", "Northing") : ColEas = MakChk("ColEas", "Easting")
        ColElv = MakChk("ColElv", "Elevation") : ColDes = MakChk("ColDes", "Description")
        PrcEnt = MakChk("PrcEnt", "Calculate On Entry") : AutRow = MakChk("AutRow", "Auto Row") : ShoCom = MakChk("ShoCom", "Show Comments")
        TbrVue = New ToolStripDropDownButton("View") With {.Name = "TbrVue"}
        TbrVue.DropDownItems.AddRange({ColBsp, ColVer, ColIns, ColRod, ColNor, ColEas, ColElv, ColDes, New ToolStripSeparator, PrcEnt, AutRow, ShoCom})
        TopBar.Items.AddRange({TbrNew, TbrOpn, TbrSav, New ToolStripSeparator, TbrCut, TbrCpy, TbrPst, New ToolStripSeparator, RowAdd, RowIns, RowDel, RowMup, RowMdn,
                               New ToolStripSeparator, CalCrd, TbrVue, New ToolStripSeparator, TbrExl, TbrWrd, TbrTbl, TbrPrt, TbrHlp})

        ' Traverse grid: the column order is the .drd field order.
        WrkGrd = New DataGridView With {.Name = "WrkGrd", .Dock = DockStyle.Fill, .AllowUserToAddRows = True}
        RecTog = New DataGridViewCheckBoxColumn With {.Name = "RecTog", .HeaderText = "Use", .Width = 35}
        ShtCod = New DataGridViewTextBoxColumn With {.Name = "ShtCod", .HeaderText = "Code", .Width = 45}
        BakPnt = New DataGridViewTextBoxColumn With {.Name = "BakPnt", .HeaderText = "Backsight"}
        HorAng = New DataGridViewTextBoxColumn With {.Name = "HorAng", .HeaderText = "Angle Right"}
        VerAng = New DataGridViewTextBoxColumn With {.Name = "VerAng", .HeaderText = "Zenith"}
        SlpDis = New DataGridViewTextBoxColumn With {.Name = "SlpDis", .HeaderText = "Slope Dist"}
        InsHgt = New DataGridViewTextBoxColumn With {.Name = "InsHgt", .HeaderText = "Inst Hgt"}
        RodHgt = New DataGridViewTextBoxColumn With {.Name = "RodHgt", .HeaderText = "Rod Hgt"}
        StoPnt = New DataGridViewTextBoxColumn With {.Name = "StoPnt", .HeaderText = "Point"}
        RawNor = New DataGridViewTextBoxColumn With {.Name = "RawNor", .HeaderText = "Northing"}
        RawEas = New DataGridViewTextBoxColumn With {.Name = "RawEas", .HeaderText = "Easting"}
        RawElv = New DataGridViewTextBoxColumn With {.Name = "RawElv", .HeaderText = "Elevation"}
        BalNor = New DataGridViewTextBoxColumn With {.Name = "BalNor", .HeaderText = "Bal Northing", .Visible = False}
        BalEas = New DataGridViewTextBoxColumn With {.Name = "BalEas", .HeaderText = "Bal Easting", .Visible = False}
        BalElv = New DataGridViewTextBoxColumn With {.Name = "BalElv", .HeaderText = "Bal Elevation", .Visible = False}
        PntDes = New DataGridViewTextBoxColumn With {.Name = "PntDes", .HeaderText = "Description", .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill}
        WrkGrd.Columns.AddRange({RecTog, ShtCod, BakPnt, HorAng, VerAng, SlpDis, InsHgt, RodHgt, StoPnt, RawNor, RawEas, RawElv, BalNor, BalEas, BalElv, PntDes})
        TabTrv = New TabPage("Traverse") With {.Name = "TabTrv"}
        TabTrv.Controls.Add(WrkGrd)

        ' Closure: the path points, the begin/end/compare points and the results.
        TabClo = New TabPage("Closure") With {.Name = "TabClo"}
        CloGrd = New DataGridView With {.Name = "CloGrd", .Location = New Point(6, 6), .Size = New Size(160, 330), .RowHeadersVisible = False}
        CloPnt = New DataGridViewTextBoxColumn With {.Name = "CloPnt", .HeaderText = "Path Point", .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill}
        CloGrd.Columns.Add(CloPnt)
        TabClo.Controls.Add(CloGrd)
        Dim ButTop As Integer = 6
        For Each NewBut As Button In {New Button With {.Name = "CloAdd", .Text = "Add"}, New Button With {.Name = "CloIns", .Text = "Insert"},
                                      New Button With {.Name = "CloDel", .Text = "Delete"}, New Button With {.Name = "CloClr", .Text = "Clear"},
                                      New Button With {.Name = "CloCal", .Text = "Calculate"}}
            NewBut.SetBounds(172, ButTop, 75, 25) : ButTop += 30
            TabClo.Controls.Add(NewBut)
        Next
        CloAdd = TabClo.Controls("CloAdd") : CloIns = TabClo.Controls("CloIns") : CloDel = TabClo.Controls("CloDel")
        CloClr = TabClo.Controls("CloClr") : CloCal = TabClo.Controls("CloCal")
        Dim FldTop As Integer = 6
        Dim MakFld = Function(Nam As String, Txt As String, RdOnly As Boolean) As TextBox
                         TabClo.Controls.Add(New Label With {.Text = Txt, .Location = New Point(260, FldTop + 3), .AutoSize = True})
                         Dim NewFld As New TextBox With {.Name = Nam, .Location = New Point(370, FldTop), .Width = 120, .ReadOnly = RdOnly}
                         TabClo.Controls.Add(NewFld) : FldTop += 26
                         Return NewFld
                     End Function
        BegNum = MakFld("BegNum", "Begin Point", False) : EndNum = MakFld("EndNum", "End Point", False) : CmpNum = MakFld("CmpNum", "Compare Point", False)
        EndFor = MakFld("EndFor", "End Foresight", False) : CmpFor = MakFld("CmpFor", "Compare Foresight", False)
        CloNor = MakFld("CloNor", "Error North", True) : CloEas = MakFld("CloEas", "Error East", True) : CloElv = MakFld("CloElv", "Error Elevation", True)
        CloAzi = MakFld("CloAzi", "Error Azimuth", True) : CloErr = MakFld("CloErr", "Error Distance", True) : CloDis = MakFld("CloDis", "Path Length", True)
        CloRat = MakFld("CloRat", "Precision", True) : CloAng = MakFld("CloAng", "Angular Error", True)

        ' Plot settings: layers and linetypes of traverse and side-shot points and lines, distance scale.
        TabPlt = New TabPage("Plot") With {.Name = "TabPlt"}
        Dim PltTop As Integer = 6
        Dim MakRow = Function(ChkNam As String, Txt As String, CmbNam As String) As CheckBox
                         Dim NewChk As New CheckBox With {.Name = ChkNam, .Text = Txt, .Location = New Point(6, PltTop), .Width = 150}
                         TabPlt.Controls.Add(NewChk)
                         TabPlt.Controls.Add(New ComboBox With {.Name = CmbNam, .Location = New Point(160, PltTop), .Width = 150})
                         PltTop += 28
                         Return NewChk
                     End Function
        PltTrp = MakRow("PltTrp", "Traverse Points", "PltTp1") : PltTrl = MakRow("PltTrl", "Traverse Lines", "PltTl1")
        PltSsp = MakRow("PltSsp", "Side Shot Points", "PltSp1") : PltSsl = MakRow("PltSsl", "Side Shot Lines", "PltSl1")
        PltTp1 = TabPlt.Controls("PltTp1") : PltTl1 = TabPlt.Controls("PltTl1") : PltSp1 = TabPlt.Controls("PltSp1") : PltSl1 = TabPlt.Controls("PltSl1")
        PltTl2 = New ComboBox With {.Name = "PltTl2", .Location = New Point(316, 34), .Width = 120}
        PltSl2 = New ComboBox With {.Name = "PltSl2", .Location = New Point(316, 90), .Width = 120}
        TabPlt.Controls.Add(PltTl2) : TabPlt.Controls.Add(PltSl2)
        TabPlt.Controls.Add(New Label With {.Text = "Distance Scale", .Location = New Point(6, PltTop + 3), .AutoSize = True})
        DisScl = New TextBox With {.Name = "DisScl", .Location = New Point(160, PltTop), .Width = 80}
        TabPlt.Controls.Add(DisScl)

        TabCon = New TabControl With {.Name = "TabCon", .Dock = DockStyle.Fill}
        TabCon.TabPages.AddRange({TabTrv, TabClo, TabPlt})
        ClientSize = New Size(900, 420)
        Controls.Add(TabCon)
        Controls.Add(TopBar)
        Name = "PntAddTraverse"
        StartPosition = FormStartPosition.CenterScreen

        AddHandler Load, AddressOf MainForm_Load
        AddHandler FormClosing, AddressOf MainForm_FormClosing
        AddHandler KeyDown, AddressOf MainForm_KeyDown
        For Each ColItm As ToolStripMenuItem In {ColBsp, ColVer, ColIns, ColRod, ColNor, ColEas, ColElv, ColDes}
            AddHandler ColItm.Click, AddressOf MenuReact
        Next
        AddHandler ShoCom.Click, AddressOf ShoCom_Click
        AddHandler CalCrd.Click, AddressOf CalCrd_Click
        AddHandler RowAdd.Click, AddressOf RowAdd_Click
        AddHandler RowDel.Click, AddressOf RowDel_Click
        AddHandler RowIns.Click, AddressOf RowIns_Click
        AddHandler RowMdn.Click, AddressOf RowMdn_Click
        AddHandler RowMup.Click, AddressOf RowMup_Click
        AddHandler TbrNew.Click, AddressOf TbrNew_Click
        AddHandler TbrOpn.Click, AddressOf TbrOpn_Click
        AddHandler TbrSav.Click, AddressOf TbrSav_Click
        AddHandler TbrCut.Click, AddressOf TbrCut_Click
        AddHandler TbrCpy.Click, AddressOf TbrCpy_Click
        AddHandler TbrPst.Click, AddressOf TbrPst_Click
        AddHandler TbrExl.Click, AddressOf TbrExl_Click
        AddHandler TbrWrd.Click, AddressOf TbrWrd_Click
        AddHandler TbrTbl.Click, AddressOf TbrTbl_Click
        AddHandler TbrPrt.Click, AddressOf TbrPrt_Click
        AddHandler TbrHlp.Click, AddressOf TbrHlp_Click
        AddHandler WrkGrd.CurrentCellDirtyStateChanged, AddressOf WrkGrd_CurrentCellDirtyStateChanged
        AddHandler WrkGrd.DefaultValuesNeeded, AddressOf WrkGrd_DefaultValuesNeeded
        AddHandler WrkGrd.RowValidating, AddressOf WrkGrd_RowValidating
        AddHandler CloAdd.Click, AddressOf CloAdd_Click
        AddHandler CloIns.Click, AddressOf CloIns_Click
        AddHandler CloDel.Click, AddressOf CloDel_Click
        AddHandler CloClr.Click, AddressOf CloClr_Click
        AddHandler CloCal.Click, AddressOf CloCal_Click
    End Sub

End Class
