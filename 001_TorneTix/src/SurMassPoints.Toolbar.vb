Imports System.IO

''' <summary>The source-list toolbar of the form: new list, add files, coordinate system of the picked files, help.</summary>
Partial Public Class SurMassPoints

    Private Sub TbrNew_Click(sender As Object, e As EventArgs) Handles TbrNew.Click
        PrcGrd.Rows.Clear()
    End Sub

    ''' <summary>Adds the picked cloud, grid and TIN files that are not listed yet, in the drawing's coordinate system.</summary>
    Private Sub TbrOpn_Click(sender As Object, e As EventArgs) Handles TbrOpn.Click
        Dim AllFilters As New List(Of String)
        AllFilters.AddRange(CloudSupport.CldImportFilters)
        AllFilters.AddRange(GridSupport.GrdImportFilters)
        AllFilters.AddRange(TinSupport.TinImportFilters)
        AllFilters.Sort()
        Using Dia As New OpenFileDialog With {.Filter = SupGenSystem.ExtFilters(AllFilters), .Title = "Select Source Files", .Multiselect = True}
            If Dia.ShowDialog <> DialogResult.OK Then Return
            For Each FulNam As String In Dia.FileNames
                Dim PthNam As String = Path.GetDirectoryName(FulNam), FilNam As String = Path.GetFileName(FulNam)
                Dim IsDup As Boolean = PrcGrd.Rows.Cast(Of DataGridViewRow).Any(Function(GrdRow) (GrdRow.Cells("PthNam").Value & "\" & GrdRow.Cells("FilNam").Value).ToString.ToUpper = (PthNam & "\" & FilNam).ToUpper)
                If Not IsDup Then PrcGrd.Rows.Add(FilNam, PthNam, DwgCod, "")
            Next
        End Using
    End Sub

    ''' <summary>Sets the coordinate system of the selected files (all files when none is selected).</summary>
    Private Sub TbrSys_Click(sender As Object, e As EventArgs) Handles TbrSys.Click
        Dim SysCod As String = Project.SelectSystem(DwgCod)
        If SysCod = "" Then Return
        For Each GrdRow As DataGridViewRow In PrcGrd.Rows
            If GrdRow.Selected OrElse PrcGrd.SelectedRows.Count = 0 Then GrdRow.Cells("CrdSys").Value = SysCod
        Next
    End Sub

    ''' <summary>
    ''' The plug-in's folder, where TinPostProc.exe sits: what My.Application.Info.DirectoryPath gives inside the CAD
    ''' host, which has no managed entry assembly (under a managed host it would give the host's folder).
    ''' </summary>
    Private Shared Function AppDir() As String
        Return Path.GetDirectoryName(GetType(SurMassPoints).Assembly.Location)
    End Function

    Private Sub TbrHlp_Click(sender As Object, e As EventArgs) Handles TbrHlp.Click
        SupExtEditor.ShowHelp(SupExtEditor.ActEdt, ObjKey)
    End Sub

End Class
