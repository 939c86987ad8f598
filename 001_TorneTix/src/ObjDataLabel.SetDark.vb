''' <summary>
''' Forwarder: the form calls SetDark in function form, which inside a form binds to the extension on Me.
''' </summary>
Partial Class ObjDataLabel

    Private Shared Sub SetDark(ByVal Ctl As Control)
        SupExtControls.SetDark(Ctl)
    End Sub

End Class
