''' <summary>
''' Options of the figure-label overrule (_-TORRERO_FIGLABINF): figure types to label, what to draw, minimum
''' segment length and the slope colour steps (WrkGrd rows: slope, red, green, blue).
''' </summary>
Public Class FigLabelOpt
    Inherits Form

    ''' <summary>
    ''' These are Friend fields, so other code in the assembly can set and read every option
    ''' directly.
    ''' </summary>
    Friend LabArc As New CheckBox With {.Name = "LabArc", .Text = "Arcs"}
    Friend LabLin As New CheckBox With {.Name = "LabLin", .Text = "Lines"}
    Friend LabFac As New CheckBox With {.Name = "LabFac", .Text = "3D Faces"}
    Friend LabFea As New CheckBox With {.Name = "LabFea", .Text = "Feature Lines"}
    Friend LabPln As New CheckBox With {.Name = "LabPln", .Text = "Polylines"}
    Friend LabPl3 As New CheckBox With {.Name = "LabPl3", .Text = "3D Polylines"}
    Friend RefObj As New CheckBox With {.Name = "RefObj", .Text = "Referenced Objects"}
    Friend DrwCol As New CheckBox With {.Name = "DrwCol", .Text = "Colour by Slope"}
    Friend DrwSeg As New CheckBox With {.Name = "DrwSeg", .Text = "Segment Labels"}
    Friend SegArr As New CheckBox With {.Name = "SegArr", .Text = "Arrow"}
    Friend SegGrd As New CheckBox With {.Name = "SegGrd", .Text = "Grade"}
    Friend SegDis As New CheckBox With {.Name = "SegDis", .Text = "Distance"}
    Friend DrwVtx As New CheckBox With {.Name = "DrwVtx", .Text = "Vertex Labels"}
    Friend VtxTic As New CheckBox With {.Name = "VtxTic", .Text = "Tick"}
    Friend VtxSta As New CheckBox With {.Name = "VtxSta", .Text = "Station"}
    Friend VtxElv As New CheckBox With {.Name = "VtxElv", .Text = "Elevation"}
    Friend VtxLhl As New CheckBox With {.Name = "VtxLhl", .Text = "Local High/Low"}
    Friend VtxOhl As New CheckBox With {.Name = "VtxOhl", .Text = "Overall High/Low"}
    ''' <summary>
    ''' The box takes two decimals, from 0 (the default minimum) up to 1,000,000.
    ''' </summary>
    Friend MinLen As New NumericUpDown With {.Name = "MinLen", .DecimalPlaces = 2, .Maximum = 1000000}
    ''' <summary>
    ''' The range boxes are read with Val, so text not starting with a number counts as 0 and the
    ''' decimal mark is always a dot.
    ''' </summary>
    Friend MinVal As New TextBox With {.Name = "MinVal"}
    Friend MaxVal As New TextBox With {.Name = "MaxVal"}
    Friend IntVal As New TextBox With {.Name = "IntVal"}
    Friend WithEvents RngMin As New Button With {.Name = "RngMin", .Text = "Min Colour"}
    Friend WithEvents RngMax As New Button With {.Name = "RngMax", .Text = "Max Colour"}
    Friend WithEvents RngBld As New Button With {.Name = "RngBld", .Text = "Build Range"}
    Friend WithEvents GenSmp As New Button With {.Name = "GenSmp", .Text = "Sample"}
    ''' <summary>
    ''' The constructor adds the columns as Slope, Red, Green, Blue, and RngBld and GenSmp address
    ''' them by index 0 to 3.
    ''' </summary>
    Friend WrkGrd As New DataGridView With {.Name = "WrkGrd", .Width = 420, .Height = 160}
    ''' <summary>
    ''' Each button closes the dialog with its DialogResult, and AcceptButton and CancelButton tie
    ''' them to Enter and Esc.
    ''' </summary>
    Friend AccBtn As New Button With {.Name = "AccBtn", .Text = "OK", .DialogResult = DialogResult.OK}
    Friend CanBtn As New Button With {.Name = "CanBtn", .Text = "Cancel", .DialogResult = DialogResult.Cancel}

    Public Sub New()
        Text = "Figure Labels"
        Size = New Size(480, 640)
        For Each CurCol As String In {"Slope", "Red", "Green", "Blue"}
            WrkGrd.Columns.Add(CurCol, CurCol)
        Next
        Dim CurPnl As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .AutoScroll = True}
        CurPnl.Controls.AddRange(New Control() {LabArc, LabLin, LabFac, LabFea, LabPln, LabPl3, RefObj, DrwCol, DrwSeg, SegArr,
            SegGrd, SegDis, DrwVtx, VtxTic, VtxSta, VtxElv, VtxLhl, VtxOhl, MinLen, MinVal, MaxVal, IntVal, RngMin, RngMax,
            RngBld, GenSmp, WrkGrd, AccBtn, CanBtn})
        Controls.Add(CurPnl)
        AcceptButton = AccBtn
        CancelButton = CanBtn
    End Sub

    'a click made before the dialog shows does not reach a hidden button: build the steps on load instead
    Private Sub FigLabelOpt_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' A RowCount of 1 or less means only the new-row placeholder. An empty grid is then filled
        ' from the range boxes, while stored steps are copied back into the boxes and swatches.
        If WrkGrd.RowCount <= 1 Then RngBld_Click(RngBld, e) Else GenSmp_Click(GenSmp, e)
    End Sub

    'pick a swatch colour
    Private Sub RngClr_Click(sender As Object, e As EventArgs) Handles RngMin.Click, RngMax.Click
        ' The dialog opens on the button's current colour. The chosen colour stays as the button's
        ' BackColor, which RngBld blends from.
        Using CurDlg As New ColorDialog With {.Color = CType(sender, Button).BackColor}
            If CurDlg.ShowDialog = DialogResult.OK Then CType(sender, Button).BackColor = CurDlg.Color
        End Using
    End Sub

    'fill the slope steps from minimum to maximum, colours blended between the two swatches
    Private Sub RngBld_Click(sender As Object, e As EventArgs) Handles RngBld.Click
        Dim CurMin As Double = Val(MinVal.Text), CurMax As Double = Val(MaxVal.Text), CurInt As Double = Val(IntVal.Text)
        ' A zero or negative interval, or a maximum below the minimum, leaves the grid unchanged.
        If CurInt <= 0 OrElse CurMax < CurMin Then Exit Sub
        WrkGrd.Rows.Clear()
        ' The 0.000001 keeps float error from dropping the last step. 0.3 / 0.1 is
        ' 2.9999999999999996, which floors to 3 only with it, giving four rows: 0, 0.1, 0.2, 0.3.
        Dim CurCnt As Integer = CInt(Math.Floor((CurMax - CurMin) / CurInt + 0.000001))
        For i As Integer = 0 To CurCnt
            ' CurFac runs from 0 to 1 across the rows, and a single row gets 0, the minimum
            ' colour.
            Dim CurFac As Double = If(CurCnt = 0, 0, i / CurCnt)
            ' Rounding to six places turns 3×0.1 = 0.30000000000000004 into 0.3. Each channel
            ' difference is taken as Integer so it can be negative: red 255 to 0 with CurCnt 3
            ' gives 170 on row 1.
            WrkGrd.Rows.Add(Math.Round(CurMin + i * CurInt, 6),
                            CInt(RngMin.BackColor.R + (CInt(RngMax.BackColor.R) - RngMin.BackColor.R) * CurFac),
                            CInt(RngMin.BackColor.G + (CInt(RngMax.BackColor.G) - RngMin.BackColor.G) * CurFac),
                            CInt(RngMin.BackColor.B + (CInt(RngMax.BackColor.B) - RngMin.BackColor.B) * CurFac))
        Next
    End Sub

    'show the stored steps in the range boxes and swatches
    Private Sub GenSmp_Click(sender As Object, e As EventArgs) Handles GenSmp.Click
        ' The count leaves out the new-row placeholder when users may add rows.
        Dim CurCnt As Integer = WrkGrd.RowCount - If(WrkGrd.AllowUserToAddRows, 1, 0)
        If CurCnt < 1 Then Exit Sub
        MinVal.Text = CStr(WrkGrd.Item(0, 0).Value)
        MaxVal.Text = CStr(WrkGrd.Item(0, CurCnt - 1).Value)
        ' The interval is the gap between the first two slopes, and a single row gives 0.
        IntVal.Text = If(CurCnt > 1, CStr(Val(WrkGrd.Item(0, 1).Value) - Val(WrkGrd.Item(0, 0).Value)), "0")
        ' The swatches take the colours of the first and last rows.
        RngMin.BackColor = Color.FromArgb(CInt(WrkGrd.Item(1, 0).Value), CInt(WrkGrd.Item(2, 0).Value), CInt(WrkGrd.Item(3, 0).Value))
        RngMax.BackColor = Color.FromArgb(CInt(WrkGrd.Item(1, CurCnt - 1).Value), CInt(WrkGrd.Item(2, CurCnt - 1).Value), CInt(WrkGrd.Item(3, CurCnt - 1).Value))
    End Sub
End Class
