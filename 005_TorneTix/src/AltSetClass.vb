' Holds drawing options as plain properties. The Description, DisplayName and Category attributes
' are display metadata that a property grid reads, so each option shows under "Settings" with a
' readable name and help text.
Imports System.ComponentModel
Imports System.Drawing.Design
''' <summary>
''' Auto-properties start at type defaults until a caller sets them: Booleans False, DrwCol 0,
''' TicSiz and TxtSiz 0.0, LayNam Nothing.
''' </summary>
Class AltSetClass
    ''' <summary>
    ''' Backing store for CrdRot, which is the only property written with an explicit field.
    ''' </summary>
    Private _CorRot As Boolean

    <Description("Label Coordinates on Left Side.")> _
    <DisplayName("Coordinates Left")> _
    <CategoryAttribute("Settings")> _
    Public Property CrdLft As Boolean

    <CategoryAttribute("Settings")> _
    <DisplayName("Coordinates Right")> _
    <Description("Label Coordinates on Right Side.")> _
    Public Property CrdRgt As Boolean

    <CategoryAttribute("Settings")> _
    <DisplayName("Coordinates Top")> _
    <Description("Label Coordinates on Top Side.")> _
    Public Property CrdTop As Boolean

    <Description("Label Coordinates on Bottom Side.")> _
    <CategoryAttribute("Settings")> _
    <DisplayName("Coordinates Bottom")> _
    Public Property CrdBot As Boolean

    ''' <summary>
    ''' Get and Set pass straight through to _CorRot with no checks, so it acts like the
    ''' auto-properties.
    ''' </summary>
    <CategoryAttribute("Settings")> _
    <DisplayName("Coordinates Rotate")> _
    <Description("Rotate Labels on Top/Bottom.")> _
    Public Property CrdRot As Boolean
        Get
            Return _CorRot
        End Get
        Set(value As Boolean)
            _CorRot = value
        End Set
    End Property

    <Description("Draw Color Number (0=ByBlock, 256=ByLayer).")> _
    <CategoryAttribute("Settings")> _
    <DisplayName("Draw Geometry Color")> _
    Public Property DrwCol As Integer

    <CategoryAttribute("Settings")> _
    <DisplayName("Draw Tic Marks")> _
    <Description("Draw Tic Marks (Instead of Lines).")> _
    Public Property DrwTic As Boolean

    ''' <summary>
    ''' Any Double is accepted, including zero or negative sizes.
    ''' </summary>
    <CategoryAttribute("Settings")> _
    <DisplayName("Draw Tic Size")> _
    <Description("Tic Leg Size.")> _
    Public Property TicSiz As Double

    <CategoryAttribute("Settings")> _
    <Description("Label Text Size.")> _
    <DisplayName("Label Text Size")> _
    Public Property TxtSiz As Double

    ''' <summary>
    ''' Starts as Nothing rather than an empty string.
    ''' </summary>
    <CategoryAttribute("Settings")> _
    <DisplayName("Draw Layer Name")> _
    <Description("Layer for Geometry.")> _
    Public Property LayNam As String

    <Description("Lock Layer to Protect.")> _
    <DisplayName("Draw Layer Lock")> _
    <CategoryAttribute("Settings")> _
    Public Property LayLok As Boolean

End Class
