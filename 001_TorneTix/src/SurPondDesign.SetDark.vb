''' <summary>Binds the names this form calls that stand in several helper modules (BC30562).</summary>
Partial Public Class SurPondDesign

    Private Shared Sub SetDark(Ctl As Control)
        SupExtControls.SetDark(Ctl)
    End Sub

End Class
