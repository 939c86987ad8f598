''' <summary>
''' Helpers the form calls unqualified whose names stand in more than one module: each forwards to its one home.
''' </summary>
Partial Class EpaSwmmSurface

    Private Shared Function IsValid(ByVal StrVal As String) As Boolean
        Return SupExtStrings.IsValid(StrVal)
    End Function

    Private Shared Sub SendToBrowser(ByVal Grd As DataGridView)
        SupExtDataGrid.SendToBrowser(Grd)
    End Sub

    Private Shared Function ToDouble(ByVal StrVal As String) As Double
        Return SupExtStrings.ToDouble(StrVal)
    End Function

    Private Shared Function ToInteger(ByVal StrVal As String) As Integer
        Return SupExtStrings.ToInteger(StrVal)
    End Function

    Private Shared Sub SetDark(ByVal FrmObj As Form)
        SupExtControls.SetDark(FrmObj)
    End Sub

End Class
