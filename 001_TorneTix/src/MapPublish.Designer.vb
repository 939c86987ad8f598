Imports Autodesk.AutoCAD.DatabaseServices

''' <summary>
''' The web-map publish wizard's controls: pages Begin (output kind and file), Geometry (layers or a selection,
''' fill, edges), Leaflet (base map and overlays), Html (page header, footer, index, fonts), Kml (file kind, image
''' links, block images) and Finish, stepped through with Back / Next.
''' </summary>
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class MapPublish

    Private ReadOnly ObjKey As String = "MapPub"
    Private ReadOnly FilKey As String = "MapPublish"
    Private OidLst As New List(Of ObjectId)
    Private KmlSet As String = ""
    Private OrgCap As String = ""
    Private DwgCod As String = ""
    Private IsInit As Boolean = True

    Friend WithEvents TabCon As TabControl
    Friend WithEvents TabBeg, TabGeo, TabLea, TabHtm, TabKml, TabFin As TabPage
    Friend WithEvents OutKml, OutLea, OutGmp, GeoUsl, GeoUsd, KmlAsc, KmlZip, KmlLnk, KmlEmb As RadioButton
    Friend WithEvents KmlPrp, KmlNod, ShoNow As CheckBox
    Friend WithEvents FilNam, GmpKey, FtrTxt, HdrTxt, KmlWid, KmlHgt As TextBox
    Friend WithEvents FilSel, GeoSel, LayAll, LayNon, GmpBro, KmlBlk, KmlImg, KmlOpn, KmlSav, KmlBro, KmlExl, KmlTbl, KmlWrd As Button
    Friend WithEvents PrgBak, PrgFor, PrgCan As Button
    Friend WithEvents GeoLay As ListBox
    Friend WithEvents KmlGrd, LeaOvl As DataGridView
    Friend WithEvents LeaBak, GmpOpt, FntNam, FntSiz, IndZom, ZomIni As ComboBox
    Friend WithEvents GmpLb1, GmpLb2, KmlWlb, KmlHlb As Label
    Friend WithEvents ColAdj, LinWid, FtrHgt, HdrHgt, IndWid As NumericUpDown
    Friend WithEvents FtrBak, FtrFor, HdrBak, HdrFor, IndBak, IndFor As Panel

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>A page: a flow of its controls, one caption label before each named control.</summary>
    Private Shared Function Page(ByVal Nam As String, ByVal Txt As String, ByVal ParamArray Ctl As Control()) As TabPage
        Dim Pag As New TabPage(Txt) With {.Name = Nam}
        Dim Flo As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .WrapContents = True, .AutoScroll = True}
        Flo.Controls.AddRange(Ctl)
        Pag.Controls.Add(Flo)
        Return Pag
    End Function

    Private Shared Function Make(Of T As {Control, New})(ByVal Nam As String, ByVal Txt As String) As T
        Return New T With {.Name = Nam, .Text = Txt, .AutoSize = Not GetType(T).IsSubclassOf(GetType(ScrollableControl)) AndAlso Not GetType(T) Is GetType(ListBox)}
    End Function

    ''' <summary>A row of options that go together (one radio button of them checked).</summary>
    Private Shared Function Group(ByVal ParamArray Ctl As Control()) As FlowLayoutPanel
        Dim Flo As New FlowLayoutPanel With {.AutoSize = True}
        Flo.Controls.AddRange(Ctl)
        Return Flo
    End Function

    Private Shared Function Swatch(ByVal Nam As String, ByVal Clr As Color) As Panel
        Return New Panel With {.Name = Nam, .BackColor = Clr, .Size = New Size(40, 20), .BorderStyle = BorderStyle.FixedSingle}
    End Function

    Private Shared Function Number(ByVal Nam As String, ByVal MinVal As Decimal, ByVal MaxVal As Decimal, ByVal DecCnt As Integer) As NumericUpDown
        Return New NumericUpDown With {.Name = Nam, .Minimum = MinVal, .Maximum = MaxVal, .DecimalPlaces = DecCnt, .Increment = If(DecCnt > 0, 0.1D, 1D)}
    End Function

    Private Sub InitializeComponent()
        OutKml = Make(Of RadioButton)("OutKml", "Google Earth (KML / KMZ)") : OutLea = Make(Of RadioButton)("OutLea", "Leaflet web page (HTML)") : OutGmp = Make(Of RadioButton)("OutGmp", "Google Maps web page (HTML)")
        GmpLb1 = Make(Of Label)("GmpLb1", "Google Maps API key") : GmpKey = New TextBox With {.Name = "GmpKey", .Width = 300} : GmpBro = Make(Of Button)("GmpBro", "Get a key...")
        GmpLb2 = Make(Of Label)("GmpLb2", "Map type") : GmpOpt = New ComboBox With {.Name = "GmpOpt", .DropDownStyle = ComboBoxStyle.DropDownList}
        GmpOpt.Items.AddRange({"roadmap", "satellite", "hybrid", "terrain"})
        FilNam = New TextBox With {.Name = "FilNam", .Width = 400} : FilSel = Make(Of Button)("FilSel", "Browse...")
        GeoUsl = Make(Of RadioButton)("GeoUsl", "Layers") : GeoUsd = Make(Of RadioButton)("GeoUsd", "Selection") : GeoSel = Make(Of Button)("GeoSel", "Select Objects <")
        GeoLay = New ListBox With {.Name = "GeoLay", .SelectionMode = SelectionMode.MultiExtended, .Size = New Size(300, 160)}
        LayAll = Make(Of Button)("LayAll", "All") : LayNon = Make(Of Button)("LayNon", "None")
        GeoFno = Make(Of RadioButton)("GeoFno", "No fill") : GeoFal = Make(Of RadioButton)("GeoFal", "Fill closed areas") : GeoFda = Make(Of RadioButton)("GeoFda", "Fill by data")
        GeoFpv = Number("GeoFpv", 0, 100, 0) : GeoFlb = Make(Of Label)("GeoFlb", "Fill opacity %") : GeoEdg = Make(Of CheckBox)("GeoEdg", "Draw edges of filled areas")
        FilFlo = New FlowLayoutPanel With {.Name = "FilFlo", .AutoSize = True}
        FilFlo.Controls.AddRange({GeoFno, GeoFal, GeoFda, GeoFlb, GeoFpv})
        ColAdj = Number("ColAdj", 0.1D, 3, 1) : LinWid = Number("LinWid", 0.1D, 20, 1)
        LeaBak = New ComboBox With {.Name = "LeaBak", .DropDownStyle = ComboBoxStyle.DropDownList, .Width = 250}
        LeaOvl = New DataGridView With {.Name = "LeaOvl", .Size = New Size(400, 120), .AllowUserToAddRows = False, .RowHeadersVisible = False}
        LeaOvl.Columns.Add(New DataGridViewCheckBoxColumn With {.Name = "OvlTog", .HeaderText = "Show"})
        LeaOvl.Columns.Add("OvlNam", "Overlay") : LeaOvl.Columns.Add("OvlUrl", "Tiles") : LeaOvl.Columns.Add("OvlZom", "Max zoom")
        ZomIni = New ComboBox With {.Name = "ZomIni"} : IndZom = New ComboBox With {.Name = "IndZom"}
        HdrTxt = New TextBox With {.Name = "HdrTxt", .Width = 400} : FtrTxt = New TextBox With {.Name = "FtrTxt", .Width = 400}
        HdrHgt = Number("HdrHgt", 0, 400, 0) : FtrHgt = Number("FtrHgt", 0, 400, 0) : IndWid = Number("IndWid", 0, 50, 0)
        HdrBak = Swatch("HdrBak", Color.SteelBlue) : HdrFor = Swatch("HdrFor", Color.White) : FtrBak = Swatch("FtrBak", Color.SteelBlue)
        FtrFor = Swatch("FtrFor", Color.White) : IndBak = Swatch("IndBak", Color.White) : IndFor = Swatch("IndFor", Color.Black)
        FntNam = New ComboBox With {.Name = "FntNam", .Width = 200} : FntSiz = New ComboBox With {.Name = "FntSiz"}
        FntSiz.Items.AddRange({"8pt", "10pt", "12pt", "14pt", "16pt"})
        KmlAsc = Make(Of RadioButton)("KmlAsc", "KML (text)") : KmlZip = Make(Of RadioButton)("KmlZip", "KMZ (zipped)")
        KmlLnk = Make(Of RadioButton)("KmlLnk", "Link block images") : KmlEmb = Make(Of RadioButton)("KmlEmb", "Embed block images")
        KmlWlb = Make(Of Label)("KmlWlb", "Width") : KmlWid = New TextBox With {.Name = "KmlWid"} : KmlHlb = Make(Of Label)("KmlHlb", "Height") : KmlHgt = New TextBox With {.Name = "KmlHgt"}
        KmlPrp = Make(Of CheckBox)("KmlPrp", "Object properties in balloons") : KmlNod = Make(Of CheckBox)("KmlNod", "Vertices as points")
        KmlGrd = New DataGridView With {.Name = "KmlGrd", .Size = New Size(500, 120)}
        KmlGrd.Columns.Add("BlkNam", "Block") : KmlGrd.Columns.Add("ImgFil", "Image") : KmlGrd.Columns.Add("ImgScl", "Scale") : KmlGrd.Columns.Add("ImgCol", "Colour")
        KmlBlk = Make(Of Button)("KmlBlk", "Block...") : KmlImg = Make(Of Button)("KmlImg", "Image...") : KmlOpn = Make(Of Button)("KmlOpn", "Open...")
        KmlSav = Make(Of Button)("KmlSav", "Save...") : KmlBro = Make(Of Button)("KmlBro", "Browser") : KmlExl = Make(Of Button)("KmlExl", "Excel")
        KmlTbl = Make(Of Button)("KmlTbl", "Table") : KmlWrd = Make(Of Button)("KmlWrd", "Word")
        ShoNow = Make(Of CheckBox)("ShoNow", "Show the file when done")
        TabBeg = Page("TabBeg", "Begin", Group(OutKml, OutLea, OutGmp), GmpLb1, GmpKey, GmpBro, GmpLb2, GmpOpt, Make(Of Label)("", "Output file"), FilNam, FilSel)
        TabGeo = Page("TabGeo", "Geometry", Group(GeoUsl, GeoUsd), GeoLay, LayAll, LayNon, GeoSel, FilFlo, GeoEdg, Make(Of Label)("", "Colour adjust"), ColAdj, Make(Of Label)("", "Line width"), LinWid)
        TabLea = Page("TabLea", "Leaflet", Make(Of Label)("", "Base map"), LeaBak, LeaOvl, Make(Of Label)("", "Initial zoom"), ZomIni)
        TabHtm = Page("TabHtm", "Html", Make(Of Label)("", "Header"), HdrTxt, HdrHgt, HdrBak, HdrFor, Make(Of Label)("", "Footer"), FtrTxt, FtrHgt, FtrBak, FtrFor,
                      Make(Of Label)("", "Index width / zoom"), IndWid, IndZom, IndBak, IndFor, Make(Of Label)("", "Font"), FntNam, FntSiz)
        TabKml = Page("TabKml", "Kml", Group(KmlAsc, KmlZip), Group(KmlLnk, KmlEmb), KmlWlb, KmlWid, KmlHlb, KmlHgt, KmlPrp, KmlNod, KmlGrd, KmlBlk, KmlImg, KmlOpn, KmlSav, KmlBro, KmlExl, KmlTbl, KmlWrd)
        TabFin = Page("TabFin", "Finish", Make(Of Label)("", "Press Finish to write the file."), ShoNow)
        TabCon = New TabControl With {.Name = "TabCon", .Dock = DockStyle.Fill}
        TabCon.TabPages.AddRange({TabBeg, TabGeo, TabLea, TabHtm, TabKml, TabFin})
        PrgBak = Make(Of Button)("PrgBak", "< Back") : PrgFor = Make(Of Button)("PrgFor", "Next >") : PrgCan = Make(Of Button)("PrgCan", "Cancel")
        PrgBak.Enabled = False
        Dim BotFlo As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 36}
        BotFlo.Controls.AddRange({PrgCan, PrgFor, PrgBak})
        Controls.Add(TabCon) : Controls.Add(BotFlo)
        ClientSize = New Size(720, 520) : Text = "Web Map Publish" : StartPosition = FormStartPosition.CenterScreen

        AddHandler PrgCan.Click, AddressOf Cancel_Click
        AddHandler PrgBak.Click, AddressOf PrgBak_Click
        AddHandler PrgFor.Click, AddressOf PrgFor_Click
        For Each Swt As Panel In {FtrBak, FtrFor, HdrBak, HdrFor, IndBak, IndFor} : AddHandler Swt.Click, AddressOf ColChg_Click : Next
        AddHandler FilSel.Click, AddressOf FilSel_Click
        AddHandler GeoSel.Click, AddressOf GeoSel_Click
        AddHandler GeoUsl.CheckedChanged, AddressOf GeoOrganizeEvent : AddHandler GeoUsd.CheckedChanged, AddressOf GeoOrganizeEvent
        AddHandler GmpBro.Click, AddressOf GmpBro_Click
        AddHandler KmlBlk.Click, AddressOf KmlBlk_Click : AddHandler KmlImg.Click, AddressOf KmlImg_Click
        AddHandler KmlBro.Click, AddressOf KmlBro_Click : AddHandler KmlExl.Click, AddressOf KmlExl_Click
        AddHandler KmlTbl.Click, AddressOf KmlTbl_Click : AddHandler KmlWrd.Click, AddressOf KmlWrd_Click
        AddHandler KmlOpn.Click, AddressOf KmlOpn_Click : AddHandler KmlSav.Click, AddressOf KmlSav_Click
        AddHandler KmlLnk.CheckedChanged, AddressOf KmlLinkOptionChange : AddHandler KmlEmb.CheckedChanged, AddressOf KmlLinkOptionChange
        AddHandler LayAll.Click, AddressOf LayAllNonClick : AddHandler LayNon.Click, AddressOf LayAllNonClick
        AddHandler LeaBak.SelectedIndexChanged, AddressOf LeaBak_SelectedIndexChanged
        AddHandler LeaOvl.CurrentCellChanged, AddressOf LeaOvl_CurrentCellChanged
        AddHandler LeaOvl.CurrentCellDirtyStateChanged, AddressOf LeaOvl_CurrentCellDirtyStateChanged
        AddHandler FormClosing, AddressOf MainForm_FormClosing
        AddHandler KeyDown, AddressOf MainForm_KeyDown
        AddHandler Load, AddressOf MainForm_Load
        For Each Opt As RadioButton In {OutKml, OutLea, OutGmp, KmlAsc, KmlZip} : AddHandler Opt.CheckedChanged, AddressOf OutOptionChanged : Next
    End Sub

End Class
