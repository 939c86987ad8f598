Imports System.Runtime.CompilerServices

''' <summary>
'''     Helpers for Windows Forms controls.
''' </summary>
Public Module SupExtControls

    ''' <summary>
    '''     Gives a control and all its children the colours of the host's dark theme.
    ''' </summary>
    ''' <param name="Ctl">Form or control</param>
    <Extension()>
    Public Sub SetDark(ByVal Ctl As Control)
        Dim BckClr As Color = Color.FromArgb(59, 68, 83)
        Dim TxtClr As Color = Color.FromArgb(245, 245, 245)
        ' Edit fields and grids take a darker back colour than panels and labels.
        If TypeOf Ctl Is TextBoxBase OrElse TypeOf Ctl Is ListControl OrElse TypeOf Ctl Is TreeView OrElse TypeOf Ctl Is ListView Then
            BckClr = Color.FromArgb(42, 49, 60)
        End If
        Ctl.BackColor = BckClr
        Ctl.ForeColor = TxtClr
        If TypeOf Ctl Is DataGridView Then
            Dim Grd As DataGridView = Ctl
            Grd.BackgroundColor = BckClr
            Grd.GridColor = Color.FromArgb(90, 100, 115)
            Grd.EnableHeadersVisualStyles = False
            For Each CelSty As DataGridViewCellStyle In {Grd.DefaultCellStyle, Grd.ColumnHeadersDefaultCellStyle, Grd.RowHeadersDefaultCellStyle}
                CelSty.BackColor = Color.FromArgb(42, 49, 60)
                CelSty.ForeColor = TxtClr
            Next
        ElseIf TypeOf Ctl Is ToolStrip Then
            Dim Tsp As ToolStrip = Ctl
            Tsp.RenderMode = ToolStripRenderMode.System
            For Each TsItm As ToolStripItem In Tsp.Items
                TsItm.BackColor = BckClr
                TsItm.ForeColor = TxtClr
            Next
        End If
        For Each ChlCtl As Control In Ctl.Controls
            SetDark(ChlCtl)
        Next
    End Sub

End Module
