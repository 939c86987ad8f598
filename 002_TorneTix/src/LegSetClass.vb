Imports System.ComponentModel

''' <summary>
''' Settings object for a PropertyGrid. The Category, DisplayName and Description attributes set
''' each entry's group, label and help text; most property names match VarDic keys.
''' </summary>
Friend Class LegSetClass

#Region "Class Properties - Bearing"

    ''' <summary>
    ''' These bearing strings, like every String property in this class, stay Nothing until a caller
    ''' assigns them, because there is no initializer or constructor. The grid then shows an empty
    ''' value rather than any VarDic default.
    ''' </summary>
    <CategoryAttribute("Bearings"), DisplayName("North"), DescriptionAttribute("Text string to use for the north indicator.")>
    Public Property BrgNor As String

    <CategoryAttribute("Bearings"), DisplayName("South"), DescriptionAttribute("Text string to use for the south indicator.")>
    Public Property BrgSou As String

    ''' <summary>
    ''' East and West here share their labels with the Cardinals entries. The Category attribute is
    ''' the only thing that keeps them apart in the grid's categorized view.
    ''' </summary>
    <CategoryAttribute("Bearings"), DisplayName("East"), DescriptionAttribute("Text string to use for the east indicator.")>
    Public Property BrgEas As String

    <CategoryAttribute("Bearings"), DisplayName("West"), DescriptionAttribute("Text string to use for the west indicator.")>
    Public Property BrgWes As String

    ''' <summary>
    ''' CrdOvr appears under Bearings even though its prefix matches the Cardinals entries, because
    ''' placement follows the Category attribute and not the name. As a Boolean, it gets a
    ''' True/False dropdown from the grid's default converter.
    ''' </summary>
    <CategoryAttribute("Bearings"), DisplayName("Override"), DescriptionAttribute("Override primary quadrants with words.")>
    Public Property CrdOvr As Boolean

#End Region

#Region "Class Properties - Breaks"

    ''' <summary>
    ''' The VarDic default is 0.
    ''' </summary>
    <CategoryAttribute("Breaks"), DisplayName("Line Breaks"), DescriptionAttribute("The number of line breaks after each output call.")>
    Public Property LinBrk As Integer

#End Region

#Region "Class Properties - Cardinals"

    ''' <summary>
    ''' In the alphabetical view the grid shows two North, two East, two South and two West entries
    ''' side by side. Only the categorized view shows which group each one belongs to.
    ''' </summary>
    <CategoryAttribute("Cardinals"), DisplayName("North"), DescriptionAttribute("Text string to use for cardinal north.")>
    Public Property CrdNor As String

    <CategoryAttribute("Cardinals"), DisplayName("NorthEast"), DescriptionAttribute("Text string to use for cardinal north east.")>
    Public Property CrdNoe As String

    <CategoryAttribute("Cardinals"), DisplayName("East"), DescriptionAttribute("Text string to use for cardinal east.")>
    Public Property CrdEas As String

    <CategoryAttribute("Cardinals"), DisplayName("SouthEast"), DescriptionAttribute("Text string to use for cardinal south east.")>
    Public Property CrdSoe As String

    <CategoryAttribute("Cardinals"), DisplayName("South"), DescriptionAttribute("Text string to use for cardinal south.")>
    Public Property CrdSou As String

    <CategoryAttribute("Cardinals"), DisplayName("SouthWest"), DescriptionAttribute("Text string to use for cardinal south west.")>
    Public Property CrdSow As String

    <CategoryAttribute("Cardinals"), DisplayName("West"), DescriptionAttribute("Text string to use for cardinal west.")>
    Public Property CrdWes As String

    ''' <summary>
    ''' NorthWest is the last cardinal label. Each of the eight takes free text with no converter,
    ''' so any string, including an empty one, is accepted.
    ''' </summary>
    <CategoryAttribute("Cardinals"), DisplayName("NorthWest"), DescriptionAttribute("Text string to use for cardinal north west.")>
    Public Property CrdNow As String
#End Region

#Region "Class Properties - Characters"

    ''' <summary>
    ''' The Characters group holds Brg-prefixed names separate from the Bearings group, again
    ''' because grouping comes from the attribute alone.
    ''' </summary>
    <CategoryAttribute("Characters"), DisplayName("Degree"), DescriptionAttribute("The word or character for degrees.")>
    Public Property BrgDeg As String

    <CategoryAttribute("Characters"), DisplayName("Minutes"), DescriptionAttribute("The word or character for minutes.")>
    Public Property BrgMin As String

    <CategoryAttribute("Characters"), DisplayName("Seconds"), DescriptionAttribute("The word or character for seconds.")>
    Public Property BrgSec As String

#End Region

#Region "Class Properties - Description"

    ''' <summary>
    ''' VarDic has DesCas and RawOpt instead of CasStr and RawStr, both as integers, and DesSrc
    ''' there is an integer while here it is text.
    ''' </summary>
    <TypeConverter(GetType(DesCasCls)),
    CategoryAttribute("Description"),
    DisplayName("Case"),
    DescriptionAttribute("Apply case change to entire description text.")>
    Public Property CasStr As String

    ''' <summary>
    ''' Single here, while the VarDic default 5.0 is a Double.
    ''' </summary>
    <CategoryAttribute("Description"), DisplayName("Find Radius"), DescriptionAttribute("The radius to search for descriptions at boundary end points.")>
    Public Property DesRad As Single

    ''' <summary>
    ''' DesSrc gets its dropdown or conversion from DesSrcCls through the TypeConverter attribute.
    ''' This class does no mapping between the stored text and VarDic's integer form.
    ''' </summary>
    <TypeConverter(GetType(DesSrcCls)),
    CategoryAttribute("Description"),
    DisplayName("Source"),
    DescriptionAttribute("Description source field (raw/full).")>
    Public Property DesSrc As String

#End Region
    
#Region "Class Properties - Other Strings"

    ''' <summary>
    ''' EndStr and PasStr have no converter restricting them, so whatever the user types is stored
    ''' exactly as entered.
    ''' </summary>
    <CategoryAttribute("Other Strings"), DisplayName("Ending String"), DescriptionAttribute("The final string appended to the description.")>
    Public Property EndStr As String

    <CategoryAttribute("Other Strings"), DisplayName("Passthru String"), DescriptionAttribute("String template for  [].")>
    Public Property PasStr As String

#End Region

#Region "Class Properties - Raw File"

    ''' <summary>
    ''' RawStr receives its text through RawOptCls, which is set by the TypeConverter attribute.
    ''' Nothing in this class translates that text to or from VarDic's integer RawOpt.
    ''' </summary>
    <TypeConverter(GetType(RawOptCls)),
    CategoryAttribute("Raw File"),
    DisplayName("Output"),
    DescriptionAttribute("Output option as a raw data file.")>
    Public Property RawStr As String

#End Region

#Region "Class Properties - Tangency"

    ''' <summary>
    ''' This class only carries the PoiChk flag. The check it names in its description is not
    ''' performed here.
    ''' </summary>
    <CategoryAttribute("Tangency"), DisplayName("Point of Intersecton"), DescriptionAttribute("Check for 180.0 degree angle to PI to determine tangency.")>
    Public Property PoiChk As Boolean

    ''' <summary>
    ''' Measured in seconds of arc; the VarDic default is 2.5 seconds.
    ''' </summary>
    <CategoryAttribute("Tangency"), DisplayName("Tolerance Angle"), DescriptionAttribute("The tolerance angle (in seconds) for tangent determination.")>
    Public Property TanTol As Double

#End Region

#Region "Class Properties - Units"

    ''' <summary>
    ''' Decimal places. VarDic defaults are 0 for angles, 2 for distances and coordinates, and 2 and
    ''' 3 for primary and secondary areas.
    ''' </summary>
    <CategoryAttribute("Units"), DisplayName("Angular Values"), DescriptionAttribute("The decimal precision for angular values.")>
    Public Property PrcAng As Integer

    ''' <summary>
    ''' Each Prc property pairs with the Wrd property that follows it in the source. By default the
    ''' grid sorts a category by DisplayName, so the entries appear as Angular Values, Angular
    ''' Words, Coordinate Values, Coordinate Words and so on, not in source order.
    ''' </summary>
    <CategoryAttribute("Units"), DisplayName("Angular Words"), DescriptionAttribute("Use words for angular values.")>
    Public Property WrdBrg As Boolean

    ''' <summary>
    ''' Precision values are plain Integers with no range attribute. The default integer converter
    ''' refuses text that does not parse, and the grid keeps the previous value.
    ''' </summary>
    <CategoryAttribute("Units"), DisplayName("Distance Values"), DescriptionAttribute("The decimal precision for distance values.")>
    Public Property PrcDis As Integer

    <CategoryAttribute("Units"), DisplayName("Distance Words"), DescriptionAttribute("Use words for distance values.")>
    Public Property WrdDis As Boolean

    <CategoryAttribute("Units"), DisplayName("Coordinate Values"), DescriptionAttribute("The decimal precision for coordinate values.")>
    Public Property PrcCrd As Integer

    <CategoryAttribute("Units"), DisplayName("Coordinate Words"), DescriptionAttribute("Use words for coordinate values.")>
    Public Property WrdCrd As Boolean

    ''' <summary>
    ''' Primary and secondary areas each have their own precision, so the two outputs can carry
    ''' different decimal places, as the VarDic defaults of 2 and 3 do.
    ''' </summary>
    <CategoryAttribute("Units"), DisplayName("Primary Areas"), DescriptionAttribute("The decimal precision for primary area values.")>
    Public Property PrcAr1 As Integer

    <CategoryAttribute("Units"), DisplayName("Primary Words"), DescriptionAttribute("Use words for primary area values.")>
    Public Property WrdAr1 As Boolean

    <CategoryAttribute("Units"), DisplayName("Secondary Areas"), DescriptionAttribute("The decimal precision for secondary area values.")>
    Public Property PrcAr2 As Integer

    <CategoryAttribute("Units"), DisplayName("Secondary Words"), DescriptionAttribute("Use words for secondary area values.")>
    Public Property WrdAr2 As Boolean

    ''' <summary>
    ''' UseCom, HunWds and the other Booleans start as False, because nothing assigns them before a
    ''' caller does.
    ''' </summary>
    <CategoryAttribute("Units"), DisplayName("Use Commas"), DescriptionAttribute("Use commas for numbers over one thousand.")>
    Public Property UseCom As Boolean

    <CategoryAttribute("Units"), DisplayName("Hundreds Words"), DescriptionAttribute("Express decimal values as 'hundreths'.")>
    Public Property HunWds As Boolean

#End Region

End Class

#Region "Description Case Converter"

''' <summary>
''' Supplies the fixed choices for the Case dropdown. GetStandardValuesExclusive returns True, so
''' the grid accepts only one of these five strings and no typed value.
''' </summary>
Class DesCasCls : Inherits StringConverter
    ''' <summary>
    ''' These are the exact strings CasStr receives.
    ''' </summary>
    Dim _DesCasArr As String() =
    {"No Change", "Upper Case", "Lower Case", "Sentence Case", "Title Case"}
    ''' <summary>
    ''' The context argument is not consulted, so every property that uses this converter gets the
    ''' same five entries.
    ''' </summary>
    Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection
        ' Each call wraps the instance's array in a new collection. The dropdown lists the entries
        ' in the array's order, beginning with No Change.
        Return New StandardValuesCollection(_DesCasArr)
    End Function
    ''' <summary>
    ''' Returning True makes the grid call GetStandardValues and present a dropdown. With False, the
    ''' entry would be a plain text box taking any string.
    ''' </summary>
    Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' With exclusivity on, the value can only be picked from the list, and StringConverter passes
    ''' the chosen string through unchanged.
    ''' </summary>
    Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean
        Return True
    End Function
End Class

#End Region
