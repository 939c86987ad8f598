Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime

Partial Public Module AppCommand

    Private ImgThmPal As Autodesk.AutoCAD.Windows.PaletteSet

    ''' <summary>The photo review palette (made on first use, shown again after).</summary>
    <CommandMethod("C3DTools", "ImgThmRev", CommandFlags.Modal)>
    Public Sub ImgThmRev()
        If ImgThmPal Is Nothing Then
            ImgThmPal = New Autodesk.AutoCAD.Windows.PaletteSet("Image Review")
            ImgThmPal.Add("Image Review", New ImgThumbReview)
        End If
        ImgThmPal.Visible = True
    End Sub

    ''' <summary>The options page, a tab of the host's Options dialog (registered by the start).</summary>
    Friend Sub CivOptionsTab(sender As Object, e As TabbedDialogEventArgs)
        Dim OptPag As New CivOptions
        OptPag.LoadOptions()
        e.AddTab("TorneTix", New TabbedDialogExtension(OptPag, AddressOf OptPag.SaveOptions))
    End Sub

    ''' <summary>WMS image import into the current view.</summary>
    <CommandMethod("C3DTools", "ImgWmsGet", CommandFlags.Modal)>
    Public Sub ImgWmsGet()
        Using CurFrm As New ImgWmsBuild
            Application.ShowModalDialog(CurFrm)
        End Using
    End Sub

    ''' <summary>Publishes layers or a selection as a web map (KML / KMZ, Leaflet or Google Maps page).</summary>
    <CommandMethod("C3DTools", "MapPub", CommandFlags.Modal)>
    Public Sub MapPub()
        Using CurFrm As New MapPublish
            Application.ShowModalDialog(CurFrm)
        End Using
    End Sub

End Module
