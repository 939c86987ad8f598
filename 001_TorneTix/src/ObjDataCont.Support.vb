''' <summary>Binds the names this form calls that stand in several helper modules (BC30562) or as extensions on Me.</summary>
Partial Public Class ObjDataCont

    Private Shared Function IsValid(ChkStr As String) As Boolean
        Return SupExtStrings.IsValid(ChkStr)
    End Function

    Private Shared Sub SetDark(ByVal Ctl As Control)
        SupExtControls.SetDark(Ctl)
    End Sub

End Class
