''' <summary>
''' The options page's settings: the MapDefault values its controls name, loaded when the dialog shows it and stored on OK;
''' and the names it calls that stand in several helper modules (BC30562).
''' </summary>
Partial Public Class CivOptions

    Private Shared Function IsValid(ChkStr As String) As Boolean
        Return SupExtStrings.IsValid(ChkStr)
    End Function

    ''' <summary>Shows the stored values (the Options dialog calls it as it opens, before any page is shown).</summary>
    Public Sub LoadOptions()
        DynUpd.Checked = MapDefault.GenDynUpd
        UseAzi.Checked = MapDefault.GenUseAzi
        PlnLtp.Checked = MapDefault.DisPlnLtp
        UseNam.Checked = MapDefault.PntUseNam
        StaTxt.Text = MapDefault.AliStaTpl
        OfsTxt.Text = MapDefault.AliOfsTpl
        FmtTxt.Text = MapDefault.AliStaFmt
        MidOrd.Value = MapDefault.GenMidOrd
        DecTol.Value = MapDefault.PntDecTol
        SymFol.Text = MapDefault.GenSymFol
        WebFol.Text = MapDefault.GenWebFol
    End Sub

    ''' <summary>The Options dialog's OK: stores the page's values.</summary>
    Public Sub SaveOptions()
        MapDefault.GenDynUpd = DynUpd.Checked
        MapDefault.GenUseAzi = UseAzi.Checked
        MapDefault.DisPlnLtp = PlnLtp.Checked
        MapDefault.PntUseNam = UseNam.Checked
        MapDefault.AliStaTpl = StaTxt.Text
        MapDefault.AliOfsTpl = OfsTxt.Text
        MapDefault.AliStaFmt = FmtTxt.Text
        MapDefault.GenMidOrd = MidOrd.Value
        MapDefault.PntDecTol = DecTol.Value
        MapDefault.GenSymFol = SymFol.Text
        MapDefault.GenWebFol = WebFol.Text
    End Sub

End Class
