Public Module SupExtRichTextBox
    ''' <summary>
    '''     Standard TorneTix Find Dialog
    ''' </summary>
    ''' <param name="RtfBox">Rich Text Box Control</param>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub FindDialog(ByVal RtfBox As RichTextBox)
        Dim PrmOpt1 As String = "Enter string:"
        Dim PrmOpt2 As String = "Find String"
        Dim PrmVal As String = ""

        Dim UserVal As String = GenInputMod.InputWindow(PrmOpt1, PrmOpt2, PrmVal, _
                                                        SupGenForms.Center(SupExtEditor.WindowsRect(SupExtEditor.ActEdt())))

        If SupExtStrings.IsValid(UserVal) Then
            Dim Pos As Integer

            ' InStr is 1-based, so SelectionStart + 1 starts the search at the selection
            ' start. CompareMethod.Text ignores case, and the search does not wrap past the
            ' end.
            Pos = InStr(RtfBox.SelectionStart + 1, RtfBox.Text, UserVal, CompareMethod.Text)
            If Pos > 0 Then
                ' Pos - 1 converts back to the control's 0-based index.
                RtfBox.Select(Pos - 1, UserVal.Length)
                RtfBox.ScrollToCaret()
            Else
                MsgBox("String: '" & UserVal & "' not found.", MsgBoxStyle.Information, "Find String")
            End If
        End If
    End Sub

    ''' <summary>
    '''     Returns a Flash Control Compatible string.
    ''' </summary>
    ''' <param name="RtfBox">Rich Text Box Control</param>
    ''' <returns>Formatted String</returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetHtml(ByVal RtfBox As RichTextBox) As String
        Dim RetVal As String = ""

        If SupExtStrings.IsValid(RtfBox.Text) Then
            ' The control is disabled while the loop moves the selection one character at a
            ' time, and is enabled again after the walk.
            RtfBox.Enabled = False

            ' Save text selection.
            Dim BegPos As Integer = RtfBox.SelectionStart
            ' EndPos holds the selection length, not an end index, and is passed back as a
            ' length.
            Dim EndPos As Integer = RtfBox.SelectionLength

            Dim Html As String = "<html>"
            Dim EndFlag As Boolean = False

            RtfBox.Select(0, 1)

            ' Determine Beginning Font Settings
            Dim BegBold As Boolean = RtfBox.SelectionFont.Bold
            Dim BegItalic As Boolean = RtfBox.SelectionFont.Italic
            Dim BegFontFam As String = RtfBox.SelectionFont.FontFamily.Name
            Dim BegFontSiz As Single = RtfBox.SelectionFont.Size
            Dim BegFontClr As String = SupExtColorSys.ToHtmlRGB(RtfBox.SelectionColor)
            Dim BegFontBkg As String = SupExtColorSys.ToHtmlRGB(RtfBox.SelectionBackColor)
            Dim CmbFntTyp As String = "<font face='{0}' point-size='{1}pt' color='{2}' style=background-color:'{3}'>"
            Html &= String.Format(CmbFntTyp, New Object() {BegFontFam, BegFontSiz, BegFontClr, BegFontBkg})

            ' Next, determine if bold and italic are turned on.
            Html &= IIf(BegBold, "<b>", "")
            Html &= IIf(BegItalic, "<i>", "")

            ' Process first character.
            Html &= HtmlEscape(RtfBox.Text.Substring(0, 1))
            RtfBox.Select(0, 1)

            ' Process remaining text.
            For II As Integer = 2 To RtfBox.Text.Length
                ' Select character.
                RtfBox.Select(II - 1, 1)

                If _
                    (RtfBox.SelectionFont.FontFamily.Name <> BegFontFam) Or
                    (RtfBox.SelectionFont.Size <> BegFontSiz) Or
                    (SupExtColorSys.ToHtmlRGB(RtfBox.SelectionColor) <> BegFontClr) Or
                    (SupExtColorSys.ToHtmlRGB(RtfBox.SelectionBackColor) <> BegFontBkg) Then _
                    Html &= "</font>" &
                    String.Format(CmbFntTyp,
                                  RtfBox.SelectionFont.FontFamily.Name, RtfBox.SelectionFont.Size,
                                  SupExtColorSys.ToHtmlRGB(RtfBox.SelectionColor),
                                  SupExtColorSys.ToHtmlRGB(RtfBox.SelectionBackColor))

                ' Next, see if bold has changed.
                If RtfBox.SelectionFont.Bold <> BegBold Then _
                    Html &=
                    IIf(RtfBox.SelectionFont.Bold, "<b>", "</b>")

                ' Next, see if italic has changed.
                If RtfBox.SelectionFont.Italic <> BegItalic Then _
                    Html &=
                    IIf(RtfBox.SelectionFont.Italic, "<i>", "</i>")

                ' Special characters to check for.
                Select Case RtfBox.SelectedText
                    Case Chr(10)
                        Html &= "<br>"
                    Case Chr(13)
                        Html &= "<p>"
                    Case "&"
                        Html &= "&amp;"
                    Case "<"
                        Html &= "&lt;"
                    Case ">"
                        Html &= "&gt;"
                    Case "ø"
                        Html &= "°"
                    Case Else
                        Html &= (RtfBox.SelectedText)
                End Select

                ' Set variables to compare to next objects values.
                BegBold = RtfBox.SelectionFont.Bold
                BegItalic = RtfBox.SelectionFont.Italic
                BegFontFam = RtfBox.SelectionFont.FontFamily.Name
                BegFontSiz = RtfBox.SelectionFont.Size
                BegFontClr = SupExtColorSys.ToHtmlRGB(RtfBox.SelectionColor)
                BegFontBkg = SupExtColorSys.ToHtmlRGB(RtfBox.SelectionBackColor)
            Next II

            ' Restore text selection.
            RtfBox.Select(BegPos, EndPos)

            ' Finally, end the pending font tags.
            Html &= IIf(BegBold, "</b>", "")
            Html &= IIf(BegItalic, "</i>", "")

            Html &= "</font></html>"

            RtfBox.Enabled = True
            RtfBox.Select(BegPos, EndPos)

            RetVal = Html
        End If

        Return RetVal
    End Function

    ''' <summary>
    '''     Opens a Web Browser and Displays a Formatted String.
    ''' </summary>
    ''' <param name="RtfBox">Rich Text Box Control</param>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub SendToBrowser(ByVal RtfBox As RichTextBox)
        If SupExtStrings.IsValid(RtfBox.Text) Then
            ' The file name is fixed, so each call overwrites the previous page.
            Dim FntFilNam As String = System.IO.Path.GetTempPath & "tempfile.htm"

            System.IO.File.WriteAllText(FntFilNam, GetHtml(RtfBox))
            ' Starting a file path opens it in the program associated with .htm files.
            System.Diagnostics.Process.Start(FntFilNam)
        End If
    End Sub

    ''' <summary>
    '''     Adds an Mtext Object from Formatted Text.
    ''' </summary>
    ''' <param name="RtfBox">Rich Text Box Control</param>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub SendToMtext(ByVal RtfBox As RichTextBox)
        Dim PrnFrm As Form = Nothing

        ' The parent form is hidden and disabled only when the box has a parent, so the user
        ' can pick points in the drawing. The same test restores it at the end.
        If Not RtfBox.Parent Is Nothing Then
            PrnFrm = RtfBox.FindForm
            PrnFrm.Hide()
            PrnFrm.Enabled = False
        End If

        ' Get Insertion Point
        Dim PntOpt1 As New Autodesk.AutoCAD.EditorInput.PromptPointOptions(vbCrLf & "DS> Pick Upper Left Corner:")
        Dim PntRes1 As Autodesk.AutoCAD.EditorInput.PromptPointResult = SupExtEditor.ActEdt.GetPoint(PntOpt1)

        If PntRes1.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK Then
            ' ORTHOMODE is saved and forced on so the second point lies horizontally or
            ' vertically from the first. It is restored after the second prompt, whether or
            ' not that pick succeeded.
            Dim OptOrr As Integer = Autodesk.AutoCAD.ApplicationServices.Core.Application.GetSystemVariable("ORTHOMODE")
            Autodesk.AutoCAD.ApplicationServices.Core.Application.SetSystemVariable("ORTHOMODE", 1)

            ' Get Opposite Corner.
            Dim PntOpt2 As New Autodesk.AutoCAD.EditorInput.PromptPointOptions(vbCrLf & "DS> Second Point to determine Rotation & Width:")
            PntOpt2.UseBasePoint = True
            PntOpt2.BasePoint = PntRes1.Value
            Dim PntRes2 As Autodesk.AutoCAD.EditorInput.PromptPointResult = SupExtEditor.ActEdt.GetPoint(PntOpt2)

            If PntRes2.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK Then
                Dim AcDb As Autodesk.AutoCAD.DatabaseServices.Database = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database

                Using AcTrx As Autodesk.AutoCAD.DatabaseServices.Transaction = AcDb.TransactionManager.StartTransaction()
                    Dim AcBlkTbl As Autodesk.AutoCAD.DatabaseServices.BlockTable = DirectCast(AcDb.BlockTableId.GetObject(Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite), Autodesk.AutoCAD.DatabaseServices.BlockTable)
                    ' Writes to the current space, model or paper, whichever is active.
                    Dim AcBlkTblRec As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord = DirectCast(AcTrx.GetObject(AcDb.CurrentSpaceId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite), Autodesk.AutoCAD.DatabaseServices.BlockTableRecord)

                    Using AcMText As New Autodesk.AutoCAD.DatabaseServices.MText
                        AcMText.SetDatabaseDefaults(AcDb)
                        AcMText.Location = PntRes1.Value
                        AcMText.Attachment = Autodesk.AutoCAD.DatabaseServices.AttachmentPoint.TopLeft
                        ' Rotation and the initial width come from the two picks. The width is
                        ' replaced below once the contents are known.
                        AcMText.Rotation = SupGenMath.AngleMath(PntRes1.Value, PntRes2.Value)
                        AcMText.Width = SupExtPoint3d.DistanceTo(PntRes1.Value, PntRes2.Value, False)
                        AcMText.SetContentsRtf(RtfBox.Rtf)
                        AcBlkTblRec.AppendEntity(AcMText)
                        AcTrx.AddNewlyCreatedDBObject(AcMText, True)
                        ' Once the RTF contents are set, ActualWidth gives the width the text
                        ' needs. The frame is set 5% wider, so 40 becomes 42.
                        AcMText.Width = AcMText.ActualWidth * 1.05
                    End Using

                    ' Without Commit, the transaction is aborted on disposal and the MText is
                    ' discarded.
                    AcTrx.Commit()
                End Using
            End If

            Autodesk.AutoCAD.ApplicationServices.Core.Application.SetSystemVariable("ORTHOMODE", OptOrr)
        End If

        If Not RtfBox.Parent Is Nothing Then
            PrnFrm.Enabled = True
            PrnFrm.Show()
        End If
    End Sub

    ''' <summary>
    '''     Sets BackColor for specified character range.
    ''' </summary>
    ''' <param name="RtfBox">Rich Text Box Control</param>
    ''' <param name="BegPos">Integer Starting Position</param>
    ''' <param name="EndPos">Integer Ending Position</param>
    ''' <param name="UseCol">Color Value</param>
    <System.Runtime.CompilerServices.Extension()> _
    Public Sub SetBackColor(ByRef RtfBox As RichTextBox, ByVal BegPos As Integer, ByVal EndPos As Integer,
                            ByVal UseCol As Color)
        ' An empty or reversed range changes nothing.
        If EndPos > BegPos Then
            Dim CrrLoc As Integer = RtfBox.SelectionStart
            RtfBox.SelectionStart = BegPos
            ' The length stops one short of EndPos: BegPos 2 and EndPos 6 colour characters 2
            ' to 4.
            RtfBox.SelectionLength = (EndPos - BegPos) - 1
            RtfBox.SelectionBackColor = UseCol
            ' Only the caret start is restored. The previous selection length is not.
            RtfBox.SelectionStart = CrrLoc
        End If
    End Sub

    ''' <summary>
    '''     Clears the RichTextBox Control and Sets the new contents.  Allows for reselcting default font.
    ''' </summary>
    ''' <param name="RtfBox">Rich Text Box Control</param>
    ''' <param name="TxtStr">String Text to Set Contents</param>
    ''' <param name="SetFnt">Boolean Allowing to set Font</param>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub SetContents(ByRef RtfBox As RichTextBox, ByVal TxtStr As String, Optional ByVal SetFnt As Boolean = False)
        RtfBox.SuspendLayout()

        ' Clearing first drops the formatting of the old contents.
        RtfBox.Clear()
        ' Rebuilding the font with FontStyle.Regular drops bold, italic and other styles while
        ' keeping the name and size.
        If SetFnt Then RtfBox.Font = New Font(RtfBox.Font.Name, RtfBox.Font.Size, FontStyle.Regular)
        RtfBox.Text = TxtStr

        RtfBox.ResumeLayout()
    End Sub

    ''' <summary>
    '''     Extracts an Html string into a RichTextBox control.
    ''' </summary>
    ''' <param name="RtfBox">Rich Text Box Control</param>
    ''' <param name="HtmTxt">Html Formatted Text</param>
    ''' <returns>Boolean indicating Success</returns>
    ''' <history>
    '''     Note: The correct reference for a tab sign is "&amp#09;"
    ''' </history>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function SetHtml(ByRef RtfBox As RichTextBox, ByVal HtmTxt As String) As Boolean
        Dim RetVal As Boolean = False

        ' Text without both '<' and '>' is loaded as plain text, with the font reset to
        ' regular.
        If HtmTxt.Contains("<") AndAlso HtmTxt.Contains(">") Then
            ' Parse as collection
            Dim HtmCol As New List(Of String)
            Dim BegPos As Integer = HtmTxt.IndexOf("<", 0)

            If BegPos > 0 Then HtmCol.Add(HtmTxt.Substring(0, BegPos))

            Dim ForcedExit As Boolean = False

            Do
                Dim EndPos As Integer = HtmTxt.IndexOf(">", BegPos)

                If EndPos = -1 Then
                    HtmCol.Add(HtmTxt.Substring(BegPos))
                    Exit Do
                End If

                If EndPos > -1 Then _
                    HtmCol.Add(HtmTxt.Substring(BegPos, (EndPos - BegPos) + 1))
                BegPos = EndPos

                EndPos = HtmTxt.IndexOf("<", BegPos)
                If EndPos > -1 Then
                    ' This is the text between a '>' and the next '<'. Adjacent tags add an
                    ' empty string, which appends nothing.
                    HtmCol.Add(HtmTxt.Substring(BegPos + 1, (EndPos - BegPos) - 1))
                    BegPos = EndPos
                Else
                    ' Trailing text after the last tag is kept only when it is not blank.
                    Dim Temp As String = HtmTxt.Substring(BegPos + 1)

                    If SupExtStrings.IsValid(Temp.Trim()) Then
                        HtmCol.Add(Temp)
                    End If

                    ForcedExit = True
                End If
            Loop Until ForcedExit = True

            If HtmCol.Count > 0 Then
                'Reconstruct Flash Control-Friendly string of delimited characters
                Dim HtmDlm As String = ""
                Dim BegBld As Integer
                Dim BegItl As Integer
                Dim BegPar As New List(Of Integer)
                Dim BldPrm As New List(Of String)

                ' Collect BegBld and BegPar and BldPrm
                For Each HtmElm As String In HtmCol
                    ' A standalone <br> becomes a carriage return and is then kept as text
                    ' below. Other capitalisations such as <Br> are not matched.
                    HtmElm = HtmElm.Replace("<br>", Chr(13))
                    HtmElm = HtmElm.Replace("<BR>", Chr(13))

                    If HtmElm.StartsWith("<") AndAlso HtmElm.EndsWith(">") Then
                        Select Case HtmElm.ToUpper()
                            Case "<P>", "</P>"
                                Dim SrcPos As Integer = HtmDlm.Length

                                ' Offsets are positions in the tag-free text. Offset 0 is
                                ' skipped, and a repeated offset (as for "</p><p>") is
                                ' recorded once.
                                If SrcPos > 0 Then If Not BegPar.Contains(SrcPos) Then BegPar.Add(SrcPos)
                            Case "<B>"
                                ' <b> and <i> keep separate start offsets, so a closing tag
                                ' measures from its own opening tag: in "<b>ab<i>c</i>d</b>"
                                ' bold is recorded as start 0, length 4.
                                BegBld = HtmDlm.Length
                            Case "</B>"
                                ' Each entry is "Kind,start,length". The third value is a
                                ' length, not an end position.
                                Dim EndBld As Integer = HtmDlm.Length - BegBld

                                BldPrm.Add("Bold," & BegBld.ToString & "," & EndBld.ToString)
                            Case "<I>"
                                BegItl = HtmDlm.Length
                            Case "</I>"
                                Dim EndBld As Integer = HtmDlm.Length - BegItl
                                BldPrm.Add("Italic," & BegItl.ToString & "," & EndBld.ToString)
                        End Select
                    Else
                        HtmDlm &= HtmElm
                    End If
                Next HtmElm

                SetContents(RtfBox, HtmDlm, True)

                ' Resume with bold, italic
                RtfBox.SuspendLayout()

                For Each BldVal As String In BldPrm
                    Dim PrmAry As New List(Of String)(BldVal.Split(","c))

                    RtfBox.SelectionStart = SupExtStrings.ToInteger(PrmAry(1))
                    RtfBox.SelectionLength = SupExtStrings.ToInteger(PrmAry(2))

                    Select Case PrmAry(0)
                        Case "Bold"
                            ' A Font built from the control font carries one style only, so
                            ' bold and italic on the same text do not combine, and the later
                            ' entry wins where ranges overlap.
                            RtfBox.SelectionFont = New Font(RtfBox.Font, FontStyle.Bold)
                        Case "Italic"
                            RtfBox.SelectionFont = New Font(RtfBox.Font, FontStyle.Italic)
                        Case Else
                            Continue For
                    End Select
                Next BldVal

                ' Add Paragraphs (note: start with end of list and work back to beginning)
                For BegIdx As Integer = BegPar.Count - 1 To 0 Step -1
                    RtfBox.SelectionStart = BegPar(BegIdx)
                    RtfBox.SelectionLength = 0
                    ' Each paragraph tag becomes two line breaks.
                    RtfBox.SelectedText = vbNewLine & vbNewLine
                Next BegIdx

                RtfBox.ResumeLayout()
                RetVal = True
            End If
        Else
            SetContents(RtfBox, HtmTxt, True)
            RetVal = True
        End If

        Return RetVal
    End Function

    ''' <summary>
    '''     Returns a Formatted Rtf of a Flash Control Compatible String
    ''' </summary>
    ''' <param name="HtmTxt">Html Formatted String</param>
    ''' <param name="FntNam">Font Family Name (Optional)</param>
    ''' <param name="FntSiz">Font Size (Optional)</param>
    ''' <returns>Rtf Formatted String</returns>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function Htm2Rtf(ByVal HtmTxt As String,
                            Optional ByVal FntNam As String = "Times New Roman",
                            Optional ByVal FntSiz As Single = 11.0F) As String
        Dim RtfStr As String = ""
        Dim ElmStr As String = ""
        Dim SngStr As String = ""
        Dim BegPos As Integer = 0
        Dim EndPos As Integer = 0
        Dim ChrPos As Integer = -1
        Dim ExtFlg As Boolean = False
        Dim HtmCol As New Collection

        Do
            BegPos = HtmTxt.IndexOf("<", EndPos)

            If BegPos > -1 Then
                EndPos = HtmTxt.IndexOf(">", BegPos)
            End If

            If BegPos > -1 AndAlso EndPos > -1 Then
                ElmStr = HtmTxt.Substring(BegPos, (EndPos - BegPos) + 1)
            Else
                ExtFlg = True
                If ChrPos + 1 < HtmTxt.Length Then HtmCol.Add(HtmTxt.Substring(ChrPos + 1))
                Exit Do
            End If

            ' ChrPos is the index of the previous '>', or -1 before the first tag, so this is
            ' true only when at least one character lies before this tag: ChrPos + tag length
            ' < EndPos is the same as ChrPos < BegPos - 1.
            If ChrPos + ElmStr.Length < EndPos Then
                SngStr = HtmTxt.Substring(ChrPos + 1, (BegPos - ChrPos) - 1)
                HtmCol.Add(SngStr)
            End If
            HtmCol.Add(ElmStr)
            ChrPos = EndPos
        Loop Until ExtFlg

        If HtmCol.Count > 0 Then
            'Reconstruct Flash Control-Friendly string of delimited characters
            Dim HtmDlm As String = ""
            Dim BegBld As Integer
            Dim BegItl As Integer
            Dim BldPrm As New Collection
            Dim BegPar As New Collection

            ' Collect BegBld and BegPar and BldPrm
            For Each SngStr In HtmCol
                SngStr = SngStr.Replace("<br>", Chr(13))
                SngStr = SngStr.Replace("<BR>", Chr(13))

                If SngStr.StartsWith("<") AndAlso SngStr.EndsWith(">") Then
                    Select Case SngStr.ToUpper
                        Case "<P>", "</P>"
                            Dim SrcPos As Integer = HtmDlm.Length

                            ' Collection keys must be unique, so checking the key first keeps
                            ' Add from throwing on a repeated position.
                            If SrcPos > 0 Then _
                                If Not BegPar.Contains(CStr(SrcPos)) Then _
                                    BegPar.Add(SrcPos, CStr(SrcPos))
                        Case "<B>"
                            BegBld = HtmDlm.Length
                        Case "</B>"
                            Dim EndBld As Integer = HtmDlm.Length - BegBld

                            BldPrm.Add("Bold," & BegBld.ToString & "," & EndBld.ToString)
                        Case "<I>"
                            BegItl = HtmDlm.Length
                        Case "</I>"
                            Dim EndBld As Integer = HtmDlm.Length - BegItl
                            BldPrm.Add("Italic," & BegItl.ToString & "," & EndBld.ToString)
                    End Select
                Else
                    HtmDlm &= SngStr
                End If
            Next
            'Create parsed RichTextBox
            Dim NewBox As New RichTextBox

            ' The base font is set before the text, so all of it starts regular in FntNam at
            ' FntSiz.
            NewBox.Font = New Font(FntNam, FntSiz, FontStyle.Regular)
            NewBox.SuspendLayout()
            NewBox.Text = HtmDlm

            ' Resume with bold, italic
            For Each BldVal As String In BldPrm
                Dim AryPrm() As String = BldVal.Split(","c)

                NewBox.SelectionStart = AryPrm(1)
                NewBox.SelectionLength = AryPrm(2)
                SngStr = HtmDlm.Substring(NewBox.SelectionStart, NewBox.SelectionLength)

                Select Case AryPrm(0)
                    Case "Bold"
                        Dim setFont As Font = New Font(NewBox.Font, FontStyle.Bold)

                        NewBox.SelectionFont = setFont
                    Case "Italic"
                        Dim setFont As Font = New Font(NewBox.Font, FontStyle.Italic)

                        NewBox.SelectionFont = setFont
                    Case Else
                        Continue For
                End Select
            Next BldVal

            ' A VB Collection is 1-based. Walking back from the last offset keeps earlier
            ' offsets valid while breaks are inserted, and the offsets were added in ascending
            ' order because HtmDlm only grows.
            For BegIdx As Integer = BegPar.Count To 1 Step -1
                NewBox.SelectionStart = BegPar(BegIdx)
                NewBox.SelectionLength = 0
                NewBox.SelectedText = vbNewLine & vbNewLine
            Next BegIdx

            NewBox.ResumeLayout()

            ' Finally return the Rtf of the RichTextBox
            RtfStr = NewBox.Rtf
            NewBox.Dispose()
        End If

        Return RtfStr
    End Function

    ''' <summary>
    '''     Returns an Html font size from an AutoCAD RichTextBox copying.
    ''' </summary>
    ''' <param name="FntSiz">Integer Font Size</param>
    ''' <returns>Integer HTML Font Size</returns>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function HtmlFontSize(ByVal FntSiz As Integer) As Integer
        Dim HtmVal As Integer

        ' Maps point sizes to HTML sizes 1 to 7, so 11 gives 2 and 24 gives 6. Sizes below 0
        ' or above 144 match no case and return 0.
        Select Case FntSiz
            Case 0 To 9
                HtmVal = 1
            Case 10 To 11
                HtmVal = 2
            Case 12 To 13
                HtmVal = 3
            Case 14 To 17
                HtmVal = 4
            Case 18 To 23
                HtmVal = 5
            Case 24 To 35
                HtmVal = 6
            Case 36 To 144
                HtmVal = 7
        End Select

        Return HtmVal
    End Function

    ''' <summary>The text with &amp;, &lt; and &gt; written as HTML entities.</summary>
    Private Function HtmlEscape(ByVal TxtStr As String) As String
        Return TxtStr.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;")
    End Function

    ''' <summary>
    '''     Converts a Rtf Control-Compatibel string to Html
    ''' </summary>
    ''' <param name="RtfTxt">Rtf Formatted String</param>
    ''' <returns>Html Formatted String</returns>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function Rtf2Htm(ByVal RtfTxt As String) As String
        Dim strHTML As String = ""
        ' Empty input, or RTF with no text, returns an empty string.
        If RtfTxt.Length > 0 Then
            Dim rtb As RichTextBox = New RichTextBox
            Dim i As Integer
            ' The Rtf setter throws ArgumentException when RtfTxt is not valid RTF.
            rtb.Rtf = RtfTxt
            If rtb.Text.Length > 0 Then
                rtb.Select(0, 1)
                'HTML prefix
                strHTML = "<html>"
                Dim bold As Boolean = rtb.SelectionFont.Bold
                Dim italic As Boolean = rtb.SelectionFont.Italic
                Dim fontFamily As String = rtb.SelectionFont.FontFamily.Name
                ' Size is kept as Single so fractional sizes compare exactly. HtmlFontSize
                ' rounds it with banker's rounding: 10.5 becomes 10 and 11.5 becomes 12.
                Dim fontsize As Single = rtb.SelectionFont.Size
                strHTML += "<font face=""" & fontFamily & """ size=""" & HtmlFontSize(fontsize) & """>"

                'put bold and italic on if they start on character 1
                If bold Then strHTML += "<b>"
                If italic Then strHTML += "<i>"

                'walk through the RTB, one char at a time, adding HTML
                strHTML += HtmlEscape(rtb.Text.Substring(0, 1)) ' the first char - already positioned on
                For i = 2 To rtb.Text.Length '2nd char onward.....
                    rtb.Select((i - 1), 1) ' select one char at a time to check the formatting
                    ' Go to next line in HTML if RTB has a line break
                    If rtb.Text.Substring(i - 1, 1) = Convert.ToChar(10) Then
                        strHTML += "<br>"
                    End If
                    'font family/size
                    If rtb.SelectionFont.FontFamily.Name <> fontFamily Or rtb.SelectionFont.Size <> fontsize Then
                        ' Each change closes the open font tag before opening the next, so the
                        ' single </font> at the end closes the last one.
                        strHTML += "</font><font face=""" & rtb.SelectionFont.FontFamily.Name & """ size=""" & HtmlFontSize(rtb.SelectionFont.Size) & """>"
                    End If
                    'bold 
                    If rtb.SelectionFont.Bold <> bold Then
                        If rtb.SelectionFont.Bold = False Then
                            strHTML += "</b>"
                        Else
                            strHTML += "<b>"
                        End If
                    End If
                    'italic
                    If rtb.SelectionFont.Italic <> italic Then
                        If rtb.SelectionFont.Italic = False Then
                            strHTML += "</i>"
                        Else
                            strHTML += "<i>"
                        End If
                    End If
                    ' finally add the character to the string
                    strHTML += HtmlEscape(Mid(rtb.Text, i, 1))

                    ' reset the variables
                    bold = rtb.SelectionFont.Bold
                    italic = rtb.SelectionFont.Italic
                    fontFamily = rtb.SelectionFont.FontFamily.Name
                    fontsize = rtb.SelectionFont.Size
                Next

                'final bits/pieces
                If bold Then strHTML += "</b>"
                If italic Then strHTML += "</i>"
                strHTML += "</font></html>" 'always end with </font> to close the first <font> tag
            End If
            rtb.Dispose()
        End If
        Return strHTML
    End Function

    ''' <summary>
    '''     Returns the input string sans Html formatting.
    ''' </summary>
    ''' <param name="PrcStr">String to be Processed</param>
    ''' <returns>Formatted String</returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function StripHtml(ByVal PrcStr As String) As String
        ' (.|\n) lets a tag span line breaks, since '.' excludes '\n', and the lazy +? stops
        ' at the first '>': "a<b>c</b>" gives "ac". A '<' with no later '>' stays.
        Dim HtmCod As Text.RegularExpressions.Regex = New Text.RegularExpressions.Regex("<(.|\n)+?>")
        Return HtmCod.Replace(PrcStr, "")
    End Function

    ''' <summary>
    '''     Returns the input string sans mText formatting.
    ''' </summary>
    ''' <param name="PrcStr">String to be Processed</param>
    ''' <param name="PrcOpt">Integer Field of Processed Fields (Optional)</param>
    ''' <returns>Formatted String</returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function StripMtext(ByVal PrcStr As String,
                               Optional ByVal PrcOpt As Integer = 16383) As String
        ' Strings are immutable, so reassigning TxtStr never changes the caller's value.
        Dim TxtStr As String = CType(PrcStr.Clone(), String)

        If SupExtStrings.IsValid(TxtStr) Then
            ' An opening brace without a closing one gets one appended, so the bracket removal
            ' below can apply.
            If TxtStr.StartsWith("{") AndAlso (Not TxtStr.EndsWith("}")) Then _
                TxtStr &= "}"

            ' Remove leading and trailing brackets if valid.
            If TxtStr.StartsWith("{") AndAlso TxtStr.EndsWith("}") Then
                Dim MidStr As String = Mid(TxtStr, 2, Len(TxtStr) - 2)
                If (Not MidStr.Contains("{")) AndAlso (Not MidStr.Contains("}")) Then _
                    TxtStr = Mid(TxtStr, 2, Len(TxtStr) - 2)
            End If

            ' PrcOpt is a bit mask. The default 16383 is 2^14 - 1 and sets every flag from 1
            ' to 8192. Bit 1 removes codes from \pi- or \pxi- to the next ';'.
            If (PrcOpt And 1) <> 0 Then
                TxtStr = SupExtStrings.Remove(TxtStr, "\pi-", ";", False)
                TxtStr = SupExtStrings.Remove(TxtStr, "\pxi-", ";", False)
            End If

            ' Remove Heights.
            If (PrcOpt And 2) <> 0 Then _
                TxtStr = SupExtStrings.Remove(TxtStr, "\H", ";", False)

            ' Remove Colors
            If (PrcOpt And 4) <> 0 Then
                ' The braced form runs first, and the bare-code passes after it catch codes
                ' outside braces.
                TxtStr = SupExtStrings.Remove(TxtStr, "{\C", ";", "}")
                TxtStr = SupExtStrings.Remove(TxtStr, "\C", ";", False)
                TxtStr = SupExtStrings.Remove(TxtStr, "\c", ";", False)
            End If

            ' Remove Fonts
            If (PrcOpt And 8) <> 0 Then
                TxtStr = SupExtStrings.Remove(TxtStr, "{\f", ";", "}")
                TxtStr = SupExtStrings.Remove(TxtStr, "\F", ";", False)
                TxtStr = SupExtStrings.Remove(TxtStr, "\f", ";", False)
            End If

            If (PrcOpt And 16) <> 0 Then
                TxtStr = SupExtStrings.Remove(TxtStr, "{\L", "", "}")
                TxtStr = TxtStr.Replace("\L", "")
                TxtStr = TxtStr.Replace("\l", "")
            End If

            If (PrcOpt And 32) <> 0 Then
                TxtStr = SupExtStrings.Remove(TxtStr, "{\O", "", "}")
                TxtStr = TxtStr.Replace("\O", "")
                TxtStr = TxtStr.Replace("\o", "")
            End If

            ' For bits 64, 128 and 256 only the braced forms are removed, so a bare \Q, \T or
            ' \W stays.
            If (PrcOpt And 64) <> 0 Then _
                TxtStr = SupExtStrings.Remove(TxtStr, "{\Q", ";", "}")

            If (PrcOpt And 128) <> 0 Then _
                TxtStr = SupExtStrings.Remove(TxtStr, "{\T", ";", "}")

            If (PrcOpt And 256) <> 0 Then _
                TxtStr = SupExtStrings.Remove(TxtStr, "{\W", ";", "}")

            ' Replace Paragraph Breaks
            If (PrcOpt And 512) <> 0 Then _
                TxtStr = TxtStr.Replace("\P", vbCrLf)

            ' Remove NonBreakingSpace
            If (PrcOpt And 1024) <> 0 Then _
                TxtStr = TxtStr.Replace("\~", " ")

            ' Replace New Lines
            If (PrcOpt And 2048) <> 0 Then _
                TxtStr = TxtStr.Replace("\n", vbCrLf)

            ' Remove Aligment
            If (PrcOpt And 4096) <> 0 Then
                TxtStr = SupExtStrings.Remove(TxtStr, "\A", ";", False)
            End If

            ' Remove Fraction
            If (PrcOpt And 8192) <> 0 Then
                For Each FrcMat As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(TxtStr, "\\S([^;]*);")
                    Dim Frc1 As String = FrcMat.Groups(1).Value
                    Dim Frc2 As String = Frc1.Replace("^", " ")

                    ' The replacement applies only where '\S', Frc1 and ';' appear together
                    ' verbatim in TxtStr.
                    If Frc2.Length > 0 Then _
                        TxtStr = TxtStr.Replace("\S" & Frc1 & ";", Frc2)
                Next FrcMat
            End If
        End If

        Return TxtStr
    End Function
End Module
