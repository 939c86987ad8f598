''' <summary>Binds the names this form calls that stand in several helper modules (BC30562, BC36582).</summary>
Partial Public Class PrjAltGrid

    Private Shared Function IsValid(ChkStr As String) As Boolean
        Return SupExtStrings.IsValid(ChkStr)
    End Function

    Private Shared Function ToDouble(ChkStr As String) As Double
        Return SupExtStrings.ToDouble(ChkStr)
    End Function

    Private Shared Sub SetDark(Ctl As Control)
        SupExtControls.SetDark(Ctl)
    End Sub

End Class
