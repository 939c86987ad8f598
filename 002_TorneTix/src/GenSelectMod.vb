' Shows a modal list picker centred on the rectangle WindowsRect returns for ActEdt, and returns
' the chosen text. Both overloads return an empty string unless the dialog closes with OK. In
' single-selection mode they return the selected item's text, and in multi-selection mode they
' return the selected items joined with '¦'.
Imports System.Windows.Forms
Public Module GenSelectMod

    Public Function SelectItem(ByVal Title As String, ByVal StrLst As List(Of String), ByVal RetMul As Boolean) As String
        Dim ResStr As String = "" : Dim Deskt As Drawing.Rectangle = WindowsRect(ActEdt())
        Dim SelFrm As GenSelectCls = New GenSelectCls
        With SelFrm
            ' The description controls are hidden here, unlike in the dictionary overload, which
            ' leaves them shown and fills TagLst.
            .DesLbl.Visible = False : .DesTxt.Visible = False
            ' Centres the form: with a rectangle 1000 pixels high starting at top 100 and a form
            ' 400 pixels high, Top becomes 100 + 300 = 400.
            .Top = Deskt.Top + (Deskt.Height - .Height) / 2
            .Left = Deskt.Left + (Deskt.Width - .Width) / 2
            .Text = Title
            For Each Str As String In StrLst : .LstBox.Items.Add(Str) : .DesTxt.Text = "" : Next
            If RetMul Then .LstBox.SelectionMode = SelectionMode.MultiExtended Else .LstBox.SelectionMode = SelectionMode.One
            Autodesk.AutoCAD.ApplicationServices.Application.ShowModalDialog(SelFrm)
            If .DialogResult = DialogResult.OK Then
                ' In multi mode a '¦' goes before each item once IsValid accepts the text built so
                ' far, so the items come back as one '¦'-separated string.
                If Not RetMul Then ResStr = .LstBox.Text Else For Each Str As String In .LstBox.SelectedItems : _
                    ResStr &= IIf(SupExtStrings.IsValid(ResStr), "¦", "") : ResStr &= Str : Next
                SelFrm = Nothing
            End If
        End With : Return ResStr
    End Function

    Public Function SelectItem(ByVal Title As String, ByVal StrDic As Dictionary(Of String, String), ByVal RetMul As Boolean) As String
        Dim ResStr As String = "" : Dim Deskt As Drawing.Rectangle = WindowsRect(ActEdt())
        Dim SelFrm As GenSelectCls = New GenSelectCls
        With SelFrm
            .Top = Deskt.Top + (Deskt.Height - .Height) / 2
            .Left = Deskt.Left + (Deskt.Width - .Width) / 2
            .Text = Title
            ' Each value is stored in the form's list as the description of the key just added.
            For Each KeyVal As KeyValuePair(Of String, String) In StrDic : .LstBox.Items.Add(KeyVal.Key) : .TagLst.Add(KeyVal.Value) : Next
            If RetMul Then .LstBox.SelectionMode = SelectionMode.MultiExtended Else .LstBox.SelectionMode = SelectionMode.One
            Autodesk.AutoCAD.ApplicationServices.Application.ShowModalDialog(SelFrm)
            If .DialogResult = DialogResult.OK Then
                ' Only the keys are returned; the matching values stored in TagLst are never part
                ' of the result.
                If Not RetMul Then ResStr = .LstBox.Text Else For Each Str As String In .LstBox.SelectedItems : _
                    ResStr &= IIf(SupExtStrings.IsValid(ResStr), "¦", "") : ResStr &= Str : Next
                SelFrm = Nothing
            End If
        End With : Return ResStr
    End Function

End Module
