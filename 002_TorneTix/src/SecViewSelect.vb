' Lists the section views returned by ComSections.ViewGetSelection by name. Picking a name zooms
' the active editor to that view and fills the description, elevation and offset boxes. Load hooks
' document-manager events, so each document that becomes current rebuilds the list through
' CollectInfo. The handle-destroyed handler unhooks those events and each open document's
' CommandEnded handler. IsInit keeps list selection changes from acting until Load finishes.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Acdb = Autodesk.AutoCAD.ApplicationServices.Core

Public Class SecViewSelect

    ''' <summary>
    ''' Stays True until the end of Load, so selection changes raised while the list is first filled
    ''' are ignored.
    ''' </summary>
    Dim IsInit As Boolean = True
    ''' <summary>
    ''' Holds the view data behind the names in SecLst and is replaced as a whole on every
    ''' CollectInfo call.
    ''' </summary>
    Dim DatLst As New List(Of ComSections.SectViewData)
    Dim ObjKey As String = "SelVueSel"

#Region " Control Events "

    Private Sub MainForm_HandleDestroyed(sender As Object, e As EventArgs) Handles Me.HandleDestroyed
        RemoveHandler Acdb.Application.DocumentManager.DocumentCreated, AddressOf DocCreated
        RemoveHandler Acdb.Application.DocumentManager.DocumentBecameCurrent, AddressOf DocActivated
        RemoveHandler Acdb.Application.DocumentManager.DocumentToBeDestroyed, AddressOf DocToBeDestroyed
        For Each D As Document In Acdb.Application.DocumentManager
            RemoveHandler D.CommandEnded, AddressOf DocCommandEnded
        Next
    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load

        If SupExtEditor.DarkTheme(SupExtEditor.ActEdt) Then
            SupExtControls.SetDark(Me)
        End If

        AddHandler Acdb.Application.DocumentManager.DocumentCreated, AddressOf DocCreated
        AddHandler Acdb.Application.DocumentManager.DocumentBecameCurrent, AddressOf DocActivated
        AddHandler Acdb.Application.DocumentManager.DocumentToBeDestroyed, AddressOf DocToBeDestroyed

        ' Called directly with Nothing so the already open active document gets its CommandEnded
        ' handler and the list is filled once before IsInit is cleared.
        DocCreated(Nothing, Nothing)
        DocActivated(Nothing, Nothing)

        IsInit = False

    End Sub

    Private Sub MainForm_Resize(sender As Object, e As EventArgs) Handles Me.Resize

    End Sub

    Private Sub ShoHlp_Click(sender As Object, e As EventArgs) Handles ShoHlp.Click
        SupExtEditor.ShowHelp(SupExtEditor.ActEdt, ObjKey)
    End Sub

    Private Sub LstUpd_Click(sender As Object, e As EventArgs) Handles LstUpd.Click

        CollectInfo()

    End Sub

    Private Sub BakFst_Click(sender As Object, e As EventArgs) Handles BakFst.Click
        If SecLst.Items.Count > 0 Then SecLst.SelectedIndex = 0
    End Sub

    Private Sub BakOne_Click(sender As Object, e As EventArgs) Handles BakOne.Click
        If SecLst.SelectedIndex > 0 Then SecLst.SelectedIndex -= 1
    End Sub

    Private Sub ForOne_Click(sender As Object, e As EventArgs) Handles ForOne.Click
        If SecLst.SelectedIndex < SecLst.Items.Count - 1 Then SecLst.SelectedIndex += 1
    End Sub

    Private Sub ForLst_Click(sender As Object, e As EventArgs) Handles ForLst.Click
        SecLst.SelectedIndex = SecLst.Items.Count - 1
    End Sub

    Private Sub SecLst_SelectedIndexChanged(sender As Object, e As EventArgs) Handles SecLst.SelectedIndexChanged

        If IsInit Then Exit Sub

        Dim Sel As ComSections.SectViewData = Nothing

        ' Matches on the list text, so when several views share a name the first one in DatLst is
        ' used.
        For Each M As ComSections.SectViewData In DatLst
            If M.NamStr.Equals(SecLst.Text) Then
                Sel = M
                Exit For
            End If
        Next

        SupExtEditor.ZoomWindow(SupExtEditor.ActEdt, Sel.GeoMin, Sel.GeoMax, 0.15)

        ' Back buttons are off at the first entry and forward buttons at the last; for example,
        ' with three names, index 0 leaves only the forward pair enabled.
        BakOne.Enabled = SecLst.SelectedIndex <> 0
        BakFst.Enabled = BakOne.Enabled
        ForOne.Enabled = SecLst.SelectedIndex <> SecLst.Items.Count - 1
        ForLst.Enabled = ForOne.Enabled

        DesTxt.Text = Sel.DesStr
        ElvMin.Text = Sel.ElvMin.ToString("0.00")
        ElvMax.Text = Sel.ElvMax.ToString("0.00")
        OfsMin.Text = Sel.OfsLft.ToString("0.00")
        OfsMax.Text = Sel.OfsRgt.ToString("0.00")

    End Sub

    Private Sub CollectInfo()

        DatLst = New List(Of ComSections.SectViewData)(ComSections.ViewGetSelection(True))

        SecLst.Items.Clear()
        For Each Sel As ComSections.SectViewData In DatLst
            ' Skips names already listed, so each name appears once even if DatLst holds
            ' duplicates.
            If Not SecLst.Items.Contains(Sel.NamStr) Then
                SecLst.Items.Add(Sel.NamStr)
            End If
        Next
    End Sub

#End Region

#Region " Document Event "

    Private Sub DocActivated(sender As Object, e As DocumentCollectionEventArgs)

        CollectInfo()

    End Sub

    Private Sub DocCreated(sender As Object, e As DocumentCollectionEventArgs)
        ' Without event args, as in the call from Load, falls back to the active document.
        Dim Doc As Document = If(e IsNot Nothing, e.Document, Acdb.Application.DocumentManager.MdiActiveDocument)
        If Doc IsNot Nothing Then
            AddHandler Doc.CommandEnded, AddressOf DocCommandEnded
        End If
        Me.Enabled = True
    End Sub

    Private Sub DocCommandEnded(sender As Object, e As CommandEventArgs)

    End Sub

    Private Sub DocToBeDestroyed(sender As Object, e As DocumentCollectionEventArgs)
        ' Detaches from a closing document so that document no longer holds this form's
        ' CommandEnded handler.
        RemoveHandler e.Document.CommandEnded, AddressOf DocCommandEnded
    End Sub

#End Region

End Class
