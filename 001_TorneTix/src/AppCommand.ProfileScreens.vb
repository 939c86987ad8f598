Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime

Partial Public Module AppCommand

    ''' <summary>Alignment, design and existing profiles and a profile view from a figure.</summary>
    <CommandMethod("C3DTools", "ProStaElv", CommandFlags.Modal)>
    Public Sub ProStaElv()
        Using CurFrm As New ProStaElevData
            Application.ShowModalDialog(CurFrm)
        End Using
    End Sub

    Private SecVuePal As Autodesk.AutoCAD.Windows.PaletteSet

    ''' <summary>The section view browser palette (made on first use, shown again after).</summary>
    <CommandMethod("C3DTools", "SelVueSel", CommandFlags.Modal)>
    Public Sub SelVueSel()
        If SecVuePal Is Nothing Then
            SecVuePal = New Autodesk.AutoCAD.Windows.PaletteSet("Section Views")
            SecVuePal.Add("Section Views", New SecViewSelect)
        End If
        SecVuePal.Visible = True
    End Sub

End Module
