Imports System.IO
Imports Autodesk.AutoCAD.ApplicationServices.Core.Application

''' <summary>
''' The palette's refresh button and the end of its document events; the names it calls that stand in several
''' helper modules (BC30562).
''' </summary>
Partial Public Class ImgThumbReview

    Private Sub LstRef_Click(sender As Object, e As EventArgs) Handles LstRef.Click
        If Directory.Exists(LstFol) Then FillGrid()
    End Sub

    ''' <summary>Stops the document events that Load added, so they no longer reach a destroyed palette.</summary>
    Private Sub DocEventsRemove(sender As Object, e As EventArgs) Handles Me.HandleDestroyed
        RemoveHandler DocumentManager.DocumentCreated, AddressOf DocCreated
        RemoveHandler DocumentManager.DocumentBecameCurrent, AddressOf DocActivated
        RemoveHandler DocumentManager.DocumentToBeDestroyed, AddressOf DocToBeDestroyed
    End Sub

    Private Shared Function IsValid(ChkStr As String) As Boolean
        Return SupExtStrings.IsValid(ChkStr)
    End Function

    ''' <summary>Brings the host's window (its caption given) to the front through the host, as Mono finds no process by title.</summary>
    Private Shared Sub AppActivate(WinTxt As String)
        Autodesk.AutoCAD.ApplicationServices.Application.MainWindow.Focus()
    End Sub

    Private Shared Sub SetDark(Ctl As Control)
        SupExtControls.SetDark(Ctl)
    End Sub

End Class
