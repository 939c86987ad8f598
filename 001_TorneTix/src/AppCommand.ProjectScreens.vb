Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Windows

''' <summary>
''' Commands of the alternate-grid and cursor-track screens.
''' </summary>
Partial Public Module AppCommand

    ''' <summary>The cursor-track palette; PrjCursorTrack follows the cursor only while it is visible.</summary>
    Friend CurTrk As PaletteSet

    <CommandMethod("C3DTools", "PrjAltGrd", CommandFlags.Modal)>
    Public Sub PrjAltGrd()
        Autodesk.AutoCAD.ApplicationServices.Application.ShowModalDialog(New PrjAltGrid)
    End Sub

    <CommandMethod("C3DTools", "PrjCurTrk", CommandFlags.Modal)>
    Public Sub PrjCurTrk()
        If CurTrk Is Nothing Then
            CurTrk = New PaletteSet("Cursor Track")
            CurTrk.Add("Cursor Track", New PrjCursorTrack)
        End If
        CurTrk.Visible = True
    End Sub

End Module
