' Declares the partial Windows Forms dialog class SurMassPoints, its controls and its private
' working state. The controls are declared WithEvents, so event handlers elsewhere in the class
' can attach to them with Handles clauses. The constructor calls InitializeComponent to build
' these controls. Dispose releases the components container before the base form cleans itself up.
' The private fields include a processing flag, an Extents3d with a list of Point3d values, and a
' list of ObjectIds, which the rest of the class shares.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class SurMassPoints
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Try/Finally makes sure the base form is disposed even if disposing the component
        ' container throws.
        Try
            ' The container is disposed only on an explicit Dispose call (disposing is True) and
            ' only when it was actually created.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' This is reached on every path, so the form's own handle and resources are released
            ' after the components.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Because of WithEvents, assigning a new control to one of these fields moves any
    ''' Handles-based handlers to the new instance.
    ''' </summary>
    Friend WithEvents FrmLyo As TableLayoutPanel
    Friend WithEvents SrcFrm As GroupBox
    Friend WithEvents PrcGrd As DataGridView
    Friend WithEvents PrcTog As Button
    Friend WithEvents StaFrm As GroupBox
    Friend WithEvents StaLyo As TableLayoutPanel
    Friend WithEvents CurLbl As Label
    Friend WithEvents OvrPro As ProgressBar
    Friend WithEvents OvrLbl As Label
    Friend WithEvents CurPro As ProgressBar
    Friend WithEvents PrmFrm As GroupBox
    Friend WithEvents PrmLyo As TableLayoutPanel
    Friend WithEvents IntApp As CheckBox
    Friend WithEvents FacApp As CheckBox
    Friend WithEvents BndApp As CheckBox
    Friend WithEvents ElvApp As CheckBox
    Friend WithEvents BndLbl As Label
    Friend WithEvents IntLb1 As Label
    Friend WithEvents BndSeg As NumericUpDown
    Friend WithEvents MinLbl As Label
    Friend WithEvents ElvMin As NumericUpDown
    Friend WithEvents MaxLbl As Label
    Friend WithEvents ElvMax As NumericUpDown
    Friend WithEvents AppLbl As Label
    Friend WithEvents FacOpt As ComboBox
    Friend WithEvents ValLbl As Label
    Friend WithEvents FacVal As NumericUpDown
    Friend WithEvents IntLb2 As Label
    Friend WithEvents IntVal As NumericUpDown
    Friend WithEvents TolLbl As Label
    Friend WithEvents IntTol As NumericUpDown
    Friend WithEvents BndSel As Button
    Friend WithEvents TopBar As ToolStrip
    Friend WithEvents TbrNew As ToolStripButton
    Friend WithEvents TbrOpn As ToolStripButton
    Friend WithEvents TbrHlp As ToolStripButton
    Friend WithEvents OutFrm As GroupBox
    Friend WithEvents OutLyo As TableLayoutPanel
    Friend WithEvents ExtFil As TextBox
    Friend WithEvents ExtSel As Button
    Friend WithEvents OutPts As RadioButton
    Friend WithEvents OutFil As RadioButton
    Friend WithEvents OutTin As RadioButton
    Friend WithEvents TinNam As TextBox
    Friend WithEvents ClaGrd As DataGridView
    Friend WithEvents TopOne As ToolStripSeparator
    Friend WithEvents TbrSys As ToolStripButton
    Friend WithEvents ClaBar As ToolStrip
    Friend WithEvents ClaAll As ToolStripButton
    Friend WithEvents ClaNon As ToolStripButton
    Friend WithEvents ClaInv As ToolStripButton
    Friend WithEvents OutPro As ProgressBar
    Friend WithEvents Label1 As Label
    Friend WithEvents PntLay As TextBox
    Friend WithEvents FilNam As DataGridViewTextBoxColumn
    Friend WithEvents PthNam As DataGridViewTextBoxColumn
    Friend WithEvents CrdSys As DataGridViewTextBoxColumn
    Friend WithEvents TotPts As DataGridViewTextBoxColumn
    Friend WithEvents ToolStripSeparator1 As ToolStripSeparator
    Friend WithEvents ClaRes As ToolStripButton
    Friend WithEvents ColUse As DataGridViewCheckBoxColumn
    Friend WithEvents ColCla As DataGridViewTextBoxColumn
    Friend WithEvents ColLay As DataGridViewTextBoxColumn
    Friend WithEvents ColCol As DataGridViewTextBoxColumn
    Friend WithEvents DisApp As CheckBox
    Friend WithEvents DisTol As NumericUpDown
    Friend WithEvents DisLb1 As Label
    Friend WithEvents DisLb2 As Label
    Friend WithEvents DisRel As ComboBox
    Friend WithEvents TooTip As ToolTip
    Friend WithEvents OutGrd As RadioButton
    Friend WithEvents GrdNam As TextBox
    Friend WithEvents OutPst As RadioButton
    Friend WithEvents PstFil As TextBox
    Friend WithEvents PstSel As Button
    Friend WithEvents GrdSiz As NumericUpDown
    Friend WithEvents StaStr As StatusStrip
    Friend WithEvents StaLab As ToolStripStatusLabel
    Friend WithEvents DisMod As ComboBox
    Friend WithEvents TinBrk As Button
    Friend WithEvents RgtLyo As TableLayoutPanel
    Friend WithEvents TopTwo As ToolStripSeparator
    Friend WithEvents TbrBro As ToolStripButton
    Friend WithEvents TbrExl As ToolStripButton
    Friend WithEvents TbrWrd As ToolStripButton
    Friend WithEvents TbrCpy As ToolStripButton

    ''' <summary>
    ''' FilOpt and LstPer are Short counters or options that start at 0, and DwgCod starts as an
    ''' empty string.
    ''' </summary>
    Private FilOpt As Short = 0
    Private LstPer As Short = 0
    Private DwgCod As String = ""
    Private IsInit As Boolean = True

    ''' <summary>
    ''' PrcAct starts False, so until some code sets it, no processing is flagged as active.
    ''' </summary>
    Private PrcAct As Boolean = False
    ''' <summary>
    ''' BndExt and BndPts are created at construction, so code using them never meets Nothing,
    ''' though both start empty.
    ''' </summary>
    Private BndExt As New Extents3d
    Private BndPts As New List(Of Point3d)

    ''' <summary>
    ''' ObjKey is a fixed string key, and OutFmt starts empty until some code assigns it.
    ''' </summary>
    Private ObjKey As String = "SurMasPts"
    Private OutFmt As String = ""

    ''' <summary>
    ''' BrkLst starts as an empty list of ObjectIds, ready to have IDs added without a null check.
    ''' </summary>
    Private BrkLst As New List(Of ObjectId)

    ''' <summary>
    ''' VB runs the field initializers above before this body, so BndPts, BrkLst and the other
    ''' fields already exist when InitializeComponent runs.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

End Class
