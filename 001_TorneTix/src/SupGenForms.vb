''' <summary>
'''     General helpers for forms and their controls.
''' </summary>
Public Module SupGenForms

    ''' <summary>
    '''     The centre of a rectangle, e.g. of the host's window, to place a dialog.
    ''' </summary>
    ''' <param name="WinRec">Rectangle in screen coordinates</param>
    Public Function Center(ByVal WinRec As Rectangle) As Point
        Return New Point(WinRec.Left + WinRec.Width \ 2, WinRec.Top + WinRec.Height \ 2)
    End Function

    ''' <summary>
    '''     Sets a progress bar, kept within its range, and repaints it at once.
    ''' </summary>
    ''' <param name="PrgBar">Progress bar</param>
    ''' <param name="PrgVal">Value (usually a percentage)</param>
    Public Sub SetValue(ByVal PrgBar As ProgressBar, ByVal PrgVal As Integer)
        PrgBar.Value = Math.Max(PrgBar.Minimum, Math.Min(PrgBar.Maximum, PrgVal))
        PrgBar.Refresh()
    End Sub

    ''' <summary>
    '''     True when a combo box lists the text (case ignored).
    ''' </summary>
    ''' <param name="CmbBox">Combo box</param>
    ''' <param name="ItmStr">Text looked for</param>
    Public Function Includes(ByVal CmbBox As ComboBox, ByVal ItmStr As String) As Boolean
        For Each ItmObj As Object In CmbBox.Items
            If String.Equals(CmbBox.GetItemText(ItmObj), ItmStr, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

End Module
