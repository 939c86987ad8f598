' Builds the keyword help lists for the template editor, holds the default legal-description
' templates and settings in VarDic, and moves those settings between VarDic, the registry and text
' files. The Tpl* button handlers act on the rich text box SetRtb. VariablesInit supplies the
' defaults. VariablesGet rebuilds VarDic from the registry and converts each stored value to the
' type of its default. VariablesPut writes VarDic back under the same registry section.
' VariablesExport and VariablesImport write and read a file of "*key*" and value line pairs, and
' VariablesImport calls VariablesGet first, so keys missing from the file keep their registry or
' default values.
Partial Public Class ParLegWriter
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' These six labels share their names with the closure keywords listed by TemplateEndCom,
    ''' [CloNor] through [CloRat].
    ''' </summary>
    Public WithEvents CloNor As System.Windows.Forms.Label
    Public WithEvents CloEas As System.Windows.Forms.Label
    Public WithEvents CloAzi As System.Windows.Forms.Label
    Public WithEvents CloDis As System.Windows.Forms.Label
    Public WithEvents CloTot As System.Windows.Forms.Label
    Public WithEvents CloRat As System.Windows.Forms.Label

    ''' <summary>
    ''' Holds a point's northing and easting with a description string, the same three items exposed
    ''' by the [PntNorth], [PntEast] and [PntDesc] keywords.
    ''' </summary>
    Private Structure PntDesRec
        Public LocNor As Double
        Public LocEas As Double
        Public DesStr As String
    End Structure

#Region "Subroutines - Template BindingSource KeyWords"
    ''' <summary>
    ''' Appends the keywords offered for the boundary templates to KeyWds, each as a bracketed token
    ''' padded with spaces and then a description. Items are only added here and the list is not
    ''' cleared.
    ''' </summary>
    Private Sub TemplateBndCom()
        KeyWds.Items.Add("[AreaSF]       Area in Square Feet")
        KeyWds.Items.Add("[AreaAC]       Area in Acres")
        KeyWds.Items.Add("[AreaSM]       Area in Square Meters")
        KeyWds.Items.Add("[AreaHE]       Area in Hectares")
        KeyWds.Items.Add("[ParName]      Parcel Name")
        KeyWds.Items.Add("[ParDesc]      Parcel Description")
    End Sub
#End Region

#Region "Subroutines - Template CurveBinding Combo"
    ''' <summary>
    ''' Appends the curve keywords. The F and M variants apply the 0.3048 metres-per-foot factor:
    ''' for example, an arc length of 100 becomes 328.08 with [ArcLengthF] and 30.48 with
    ''' [ArcLengthM].
    ''' </summary>
    Private Sub TemplateCrvCom()
        KeyWds.Items.Add("[AliName]      Alignment Name")
        KeyWds.Items.Add("[AliSide]      Alignment Side (Left/Right)")
        KeyWds.Items.Add("[AliStation]   Alignment Formatted Station")
        KeyWds.Items.Add("[AliOffset]    Alignment Offset Distance")
        KeyWds.Items.Add("[ArcLength]    Arc Length")
        KeyWds.Items.Add("[ArcLengthF]   ArcLength * (1/0.3048)")
        KeyWds.Items.Add("[ArcLengthM]   ArcLength / (1/0.3048)")
        KeyWds.Items.Add("[ArcLengthW]   Arc Length (Words)")
        KeyWds.Items.Add("[BrgCenBeg]    Bearing Radius Point to Begin")
        KeyWds.Items.Add("[BrgBegCen]    Bearing Begin to Radius Point")
        KeyWds.Items.Add("[BrgCenEnd]    Bearing Radius Point to End")
        KeyWds.Items.Add("[BrgBegInt]    Bearing Begin to Intersection (PC>PI)")
        KeyWds.Items.Add("[BrgIntEnd]    Bearing Intersection to End (PI>PC)")
        KeyWds.Items.Add("[CallNum]      Sequential Call Number")
        KeyWds.Items.Add("[CardMaj]      Cardinal Direction (4)")
        KeyWds.Items.Add("[CardMin]      Cardinal Direction (8) ")
        KeyWds.Items.Add("[CenNorth]     Center Point Northing")
        KeyWds.Items.Add("[CenEast]      Center Point Easting")
        KeyWds.Items.Add("[ChordBrg]     Chord Bearing")
        KeyWds.Items.Add("[ChordDis]     Chord Distance")
        KeyWds.Items.Add("[ChordDisF]    ChordDis * (1/0.3048)")
        KeyWds.Items.Add("[ChordDisM]    ChordDis / (1/0.3048)")
        KeyWds.Items.Add("[ChordNor]     Chord North Azimuth")
        KeyWds.Items.Add("[ChordSou]     Chord South Azimuth")
        KeyWds.Items.Add("[ConcDir]      Concave Direction")
        KeyWds.Items.Add("[ConcCardMaj]  Concave Cardinal (4)")
        KeyWds.Items.Add("[ConcCardMin]  Concave Cardinal (8)")
        KeyWds.Items.Add("[External]     External Distance")
        KeyWds.Items.Add("[IntAngle]     Interior Angle")
        KeyWds.Items.Add("[IntNorth]     Intersection Point Northing")
        KeyWds.Items.Add("[IntEast]      Intersection Point Easting")
        KeyWds.Items.Add("[MidOrd]       Middle Ordinate")
        KeyWds.Items.Add("[NorBegCen]    North Azimuth Begin to Radius Point")
        KeyWds.Items.Add("[NorCenEnd]    North Azimuth Radius Point to End")
        KeyWds.Items.Add("[ParName]      Parcel Name")
        KeyWds.Items.Add("[ParDesc]      Parcel Description")
        KeyWds.Items.Add("[PntNorth]     Point North Coordinate")
        KeyWds.Items.Add("[PntEast]      Point East Coordinate")
        KeyWds.Items.Add("[PntDesc]      Point Description")
        KeyWds.Items.Add("[Radius]       Arc Radius")
        KeyWds.Items.Add("[RadiusF]      Radius * (1/0.3048)")
        KeyWds.Items.Add("[RadiusM]      Radius / (1/0.3048)")
        KeyWds.Items.Add("[RadiusW]      Arc Radius (Words)")
        KeyWds.Items.Add("[RevNon]       Reverse / Nothing")
        KeyWds.Items.Add("[SouBegCen]    South Azimuth Begin to Radius Point")
        KeyWds.Items.Add("[SouCenEnd]    South Azimuth Radius Point to End")
        KeyWds.Items.Add("[Tangent]      Tangent Length")
        KeyWds.Items.Add("[TurningLR]    Turning Left/Right")
    End Sub
#End Region

#Region "Subroutines - Template EndingStringFinal Combo"
    ''' <summary>
    ''' Appends the keywords for the closing string: closure values, process date and time, drawing
    ''' name and path, and parcel fields.
    ''' </summary>
    Private Sub TemplateEndCom()
        KeyWds.Items.Add("[CloNor]       Closure North Difference")
        KeyWds.Items.Add("[CloEas]       Closure East Difference")
        KeyWds.Items.Add("[CloAzi]       Closing Azimuth")
        KeyWds.Items.Add("[CloDis]       Closure Error Distance")
        KeyWds.Items.Add("[CloTot]       Closure Total Distance")
        KeyWds.Items.Add("[CloRat]       Closure Ratio")
        KeyWds.Items.Add("[Date]         Process Date Short Format")
        KeyWds.Items.Add("[DateLong]     Process Date Long Format")
        KeyWds.Items.Add("[DwgName]      Active Drawing Name")
        KeyWds.Items.Add("[DwgPath]      Active Drawing Path")
        KeyWds.Items.Add("[ParName]      Parcel Name")
        KeyWds.Items.Add("[ParDesc]      Parcel Description")
        KeyWds.Items.Add("[Time]         Process Time Short Format")
        KeyWds.Items.Add("[TimeLong]     Process Time Long Format")
    End Sub
#End Region

#Region "Subroutiness - VariablesExport"
    ''' <summary>
    ''' Overwrites FilNam in UTF-8 with two lines per setting: the key wrapped in asterisks, then
    ''' the value. VariablesImport reads back this same layout.
    ''' </summary>
    Public Sub VariablesExport(ByVal FilNam As String)
        Using Writer = New System.IO.StreamWriter(FilNam, False, System.Text.Encoding.UTF8)
            For Each Pair In VarDic
                Writer.WriteLine("*" & Pair.Key & "*")
                Writer.WriteLine(VarDic.Item(Pair.Key))
            Next
            Writer.Close()
        End Using
    End Sub
#End Region

#Region "Subroutiness - VariablesGet"
    ''' <summary>
    ''' Rebuilds VarDic from the registry. Each default from VariablesInit serves both as the
    ''' fallback value and as the type the stored text is converted back to.
    ''' </summary>
    Private Sub VariablesGet()
        VarDic.Clear()
        VariablesInit()
        ' The defaults are copied out first because VarDic is cleared and refilled in the loop
        ' below, which cannot happen while VarDic itself is being enumerated.
        Dim VarTmp As New Dictionary(Of String, Object)
        For Each Pair In VarDic
            VarTmp.Add(Pair.Key, Pair.Value)
        Next
        VarDic.Clear()
        For Each Pair In VarTmp
            ' Reduces the default's full type name to its last dotted segment so it can be
            ' compared with short names such as "Int32". BrgSec's default is a Char, which reaches
            ' Case Else and is stored back as a String.
            Dim Key As String = SplitLast(VarTmp.Item(Pair.Key).GetType.ToString, ".")
            Dim Str As String = CStr(RegGetValue("C3DTools", "LegWrtCfg", Pair.Key, VarTmp.Item(Pair.Key)))
            ' The tokens [Azimuth] and [ChordAzi] are rewritten to [NorAzi] and [ChordNor] in
            ' every stored value before conversion.
            Str = Str.Replace("[Azimuth]", "[NorAzi]")
            Str = Str.Replace("[ChordAzi]", "[ChordNor]")
            Select Case Key
                Case "Boolean" : VarDic.Add(Pair.Key, ToBoolean(Str.Trim))
                Case "Double" : VarDic.Add(Pair.Key, ToDouble(Str.Trim))
                Case "Int32" : VarDic.Add(Pair.Key, ToInteger(Str.Trim))
                ' Template strings are kept on one line, so each CRLF becomes a single space: "a"
                ' CRLF "b" becomes "a b".
                Case "String" : VarDic.Add(Pair.Key, Str.Replace(vbCrLf, " "))
                Case Else : VarDic.Add(Pair.Key, Str)
            End Select
        Next
    End Sub
#End Region

#Region "Subroutiness - VariablesImport"
    ''' <summary>
    ''' Loads settings from a file written by VariablesExport. The registry values are loaded first,
    ''' and only keys present both in the file and in VarDic are overwritten.
    ''' </summary>
    Private Sub VariablesImport(ByVal FilNam As String)
        VariablesGet()
        Dim FulStr As String = System.IO.File.ReadAllText(FilNam, System.Text.Encoding.UTF8)
        ' CRLF is turned into the "¦" character before splitting, so each CRLF-terminated line
        ' becomes one list item.
        Dim StrArr As New List(Of String)(FulStr.Replace(vbCrLf, "¦").Split("¦"c))
        Dim IntMax As Integer = StrArr.Count
        ' Even indexes hold keys and the following odd indexes hold values. With lines "*DesRad*",
        ' "7.5" and a trailing empty item (count 3), index 0 sets DesRad to 7.5, and at index 2
        ' the guard 3 < 3 fails, so the trailing item is skipped.
        For Ind As Integer = 0 To IntMax Step 2
            If (Ind + 1) < StrArr.Count Then
                ' Trimming and removing every asterisk turns "*DesRad*" into the dictionary key
                ' DesRad.
                Dim Key As String = StrArr.Item(Ind + 0).Trim.Replace("*", "")
                Dim Str As String = StrArr.Item(Ind + 1)
                Str = Str.Replace("[Azimuth]", "[NorAzi]")
                Str = Str.Replace("[ChordAzi]", "[ChordNor]")
                ' Unknown keys are ignored. A known key's new value is converted to the type of
                ' the value it already holds.
                If VarDic.ContainsKey(Key) Then
                    Select Case SplitLast(VarDic.Item(Key).GetType.ToString, ".")
                        Case "Boolean" : VarDic.Item(Key) = ToBoolean(Str.Trim)
                        Case "Double" : VarDic.Item(Key) = ToDouble(Str.Trim)
                        Case "Int32" : VarDic.Item(Key) = ToInteger(Str.Trim)
                        ' Any lone CR or LF left in a string value is removed, with no space put
                        ' in its place.
                        Case "String" : Str = ReplaceAll(Str, vbCr, "") : Str = ReplaceAll(Str, vbLf, "") : VarDic.Item(Key) = Str
                        Case Else : VarDic.Item(Key) = Str
                    End Select
                End If
            End If
        Next
    End Sub
#End Region

#Region "Subroutines - VariablesInit"
    ''' <summary>
    ''' Fills VarDic with the factory defaults. The .NET type of each default (String, Integer,
    ''' Double, Boolean or Char) decides how VariablesGet and VariablesImport convert the stored
    ''' text. Template strings mix bracketed keywords with inline &lt;b&gt; and &lt;i&gt; tags.
    ''' </summary>
    Private Sub VariablesInit()
        VarDic.Clear()
        'Template: General Strings
        VarDic.Add("RefBeg", "<b>COMMENCING</b> at a <i>[PntDesc]</i> having coordinates of <b>N:[PntNorth]</b>, <b>E:[PntEast]</b>;")
        VarDic.Add("RefEnd", "which is the <b>POINT OF BEGINNING</b>.")
        VarDic.Add("BndBeg", "Beginning at a <i>[PntDesc]</i> having coordinates of <b>N:[PntNorth]</b>, <b>E:[PntEast]</b>;")
        VarDic.Add("BndEnd", "containing <b>[AreaSF]</b> square feet or <b>[AreaAC]</b> acres.")
        'Template: Curve Strings
        VarDic.Add("CrvTan", "thence in a [CardMin] direction with a tangent curve turning to the [TurningLR] with a radius of [Radius] feet, having a chord bearing of <b>[ChordBrg]</b> and a chord distance of <b>[ChordDis]</b>, having a central angle of [IntAngle] and an arc length of [ArcLength] to a <i>[PntDesc]</i>;")
        VarDic.Add("CrvCom", "thence in a [CardMin] direction with a compound tangent curve turning to the [TurningLR] with a radius of [Radius] feet, having a chord bearing of <b>[ChordBrg]</b> and a chord distance of <b>[ChordDis]</b>, having a central angle of [IntAngle] and an arc length of [ArcLength] to a <i>[PntDesc]</i>;")
        VarDic.Add("CrvRev", "thence in a [CardMin] direction with a reverse tangent curve turning to the [TurningLR] with a radius of [Radius] feet, having a chord bearing of <b>[ChordBrg]</b> and a chord distance of <b>[ChordDis]</b>, having a central angle of [IntAngle] and an arc length of [ArcLength] to a <i>[PntDesc]</i>;")
        VarDic.Add("CrvNon", "thence in a [CardMin] direction with a [RevNon] non-tangent curve turning to the [TurningLR] with a radius of [Radius] feet, having a chord bearing of <b>[ChordBrg]</b> and a chord distance of <b>[ChordDis]</b>, having a central angle of [IntAngle] and an arc length of [ArcLength] to a <i>[PntDesc]</i>;")
        'Template: LineSegment String
        VarDic.Add("LinSeg", "thence with a bearing of <b>[Bearing]</b> a distance of <b>[Distance]</b> feet to a <i>[PntDesc]</i>;")
        'Template: Header Footer Strings
        VarDic.Add("Header", "<b>Legal Description</b>")
        VarDic.Add("Footer", "This description was generated on [Date] at [Time], based on geometry in the drawing file [DwgPath][DwgName].")
        'Bearings 
        VarDic.Add("BrgNor", "N ")
        VarDic.Add("BrgSou", "S ")
        VarDic.Add("BrgEas", " E")
        VarDic.Add("BrgWes", " W")
        VarDic.Add("BrgDeg", "°")
        VarDic.Add("BrgMin", "'")
        VarDic.Add("BrgSec", """"c)
        'Description 
        VarDic.Add("DesCas", 0)
        VarDic.Add("DesRad", 5.0)
        VarDic.Add("DesSrc", 0)
        'Process 
        VarDic.Add("PrcAng", 0)
        VarDic.Add("PrcDis", 2)
        VarDic.Add("PrcCrd", 2)
        VarDic.Add("PrcAr1", 2)
        VarDic.Add("PrcAr2", 3)
        VarDic.Add("UseCom", False)
        VarDic.Add("HunWds", False)
        VarDic.Add("LinBrk", 0)
        VarDic.Add("WrdBrg", False)
        VarDic.Add("WrdDis", False)
        VarDic.Add("WrdCrd", False)
        VarDic.Add("WrdAr1", False)
        VarDic.Add("WrdAr2", False)
        'RawFile 
        VarDic.Add("RawOpt", 0)
        'Cardinals 
        VarDic.Add("CrdNor", "northerly")
        VarDic.Add("CrdNoe", "northeasterly")
        VarDic.Add("CrdEas", "easterly")
        VarDic.Add("CrdSoe", "southeasterly")
        VarDic.Add("CrdSou", "southerly")
        VarDic.Add("CrdSow", "southwesterly")
        VarDic.Add("CrdWes", "westerly")
        VarDic.Add("CrdNow", "northwesterly")
        VarDic.Add("CrdOvr", False)
        'Other Strings 
        VarDic.Add("EndStr", "the point of beginning.")
        ' This default uses curly-brace tokens {PntDesc} and {Distance} instead of the
        ' square-bracket form.
        VarDic.Add("PasStr", "(passing through a {PntDesc} at {Distance})")
        'Tangency 
        VarDic.Add("PoiChk", False)
        ' TanTol is a Double default of 2.5, and PoiChk is a Boolean flag.
        VarDic.Add("TanTol", 2.5)
    End Sub
#End Region

#Region "Subroutines - VariablesPut"
    ''' <summary>
    ''' Writes every VarDic entry under the same "C3DTools"/"LegWrtCfg" registry section that
    ''' VariablesGet reads, so a later VariablesGet returns these values.
    ''' </summary>
    Public Sub VariablesPut()
        For Each Pair In VarDic
            RegPutValue("C3DTools", "LegWrtCfg", Pair.Key, VarDic.Item(Pair.Key))
        Next
    End Sub
#End Region

#Region "Rich Text Box Tool Strip Buttons"
    ''' <summary>
    ''' Toggles bold on the selection. SelectionFont is Nothing when the selection mixes fonts, and
    ''' in that case nothing changes.
    ''' </summary>
    Private Sub TplBld_Click(sender As System.Object, e As System.EventArgs) Handles TplBld.Click
        If SetRtb.SelectionFont IsNot Nothing Then
            Dim CurrentFont As System.Drawing.Font = SetRtb.SelectionFont
            Dim NewFontStyle As System.Drawing.FontStyle
            If SetRtb.SelectionFont.Bold Then
                NewFontStyle = FontStyle.Regular
            Else
                NewFontStyle = FontStyle.Bold
            End If
            ' The new font carries only the one style chosen above, so any other style already on
            ' the selection is not kept.
            SetRtb.SelectionFont = New Font(CurrentFont.FontFamily, CurrentFont.Size, NewFontStyle)
        End If
    End Sub

    Private Sub TplCpy_Click(sender As System.Object, e As System.EventArgs) Handles TplCpy.Click
        SetRtb.Copy()
    End Sub

    Private Sub TplCut_Click(sender As System.Object, e As System.EventArgs) Handles TplCut.Click
        SetRtb.Cut()
    End Sub

    ''' <summary>
    ''' Toggles italic in the same way as the bold button, with the same single-style result.
    ''' </summary>
    Private Sub TplIta_Click(sender As System.Object, e As System.EventArgs) Handles TplIta.Click
        If SetRtb.SelectionFont IsNot Nothing Then
            Dim CurrentFont As System.Drawing.Font = SetRtb.SelectionFont
            Dim NewFontStyle As System.Drawing.FontStyle
            If SetRtb.SelectionFont.Italic Then
                NewFontStyle = FontStyle.Regular
            Else
                NewFontStyle = FontStyle.Italic
            End If
            SetRtb.SelectionFont = New Font(CurrentFont.FontFamily, CurrentFont.Size, NewFontStyle)
        End If
    End Sub

    Private Sub TplPst_Click(sender As System.Object, e As System.EventArgs) Handles TplPst.Click
        SetRtb.Paste()
    End Sub

    ''' <summary>
    ''' Redo and undo are passed straight to the rich text box's own history.
    ''' </summary>
    Private Sub TplRdo_Click(sender As System.Object, e As System.EventArgs) Handles TplRdo.Click
        SetRtb.Redo()
    End Sub

    ''' <summary>
    ''' Despite its name, this handler toggles underline on the selection in the same way as bold
    ''' and italic.
    ''' </summary>
    Private Sub TplUnd_Click(sender As System.Object, e As System.EventArgs) Handles TplUnd.Click
        If SetRtb.SelectionFont IsNot Nothing Then
            Dim CurrentFont As System.Drawing.Font = SetRtb.SelectionFont
            Dim NewFontStyle As System.Drawing.FontStyle
            If SetRtb.SelectionFont.Underline Then
                NewFontStyle = FontStyle.Regular
            Else
                NewFontStyle = FontStyle.Underline
            End If
            SetRtb.SelectionFont = New Font(CurrentFont.FontFamily, CurrentFont.Size, NewFontStyle)
        End If
    End Sub

    Private Sub TplUdo_Click(sender As System.Object, e As System.EventArgs) Handles TplUdo.Click
        SetRtb.Undo()
    End Sub

#End Region

End Class
