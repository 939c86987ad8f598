Imports System.ComponentModel

''' <summary>Choices for LegSetClass.DesSrc, in the order of VarDic's DesSrc (0 = raw, 1 = full description).</summary>
Class DesSrcCls : Inherits StringConverter
    Friend Shared ReadOnly Names As String() = {"Raw Description", "Full Description"}
    ''' <summary>
    ''' The property grid offers Names as the drop-down choices, in array order.
    ''' </summary>
    Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection
        Return New StandardValuesCollection(Names)
    End Function
    ''' <summary>
    ''' Returning True turns the drop-down on; otherwise the grid does not ask for the standard
    ''' values.
    ''' </summary>
    Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Returning True limits the property to these entries, so the grid shows a list with no free
    ''' text.
    ''' </summary>
    Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean
        Return True
    End Function
End Class

''' <summary>Choices for LegSetClass.RawStr, in the order of VarDic's RawOpt (0 = none, 1 = clipboard, 2 = RW5 file).</summary>
Class RawOptCls : Inherits StringConverter
    ''' <summary>
    ''' This follows the same three-method pattern as DesSrcCls, over the three raw source choices.
    ''' </summary>
    Friend Shared ReadOnly Names As String() = {"None", "Clipboard", "RW5 File"}
    Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection
        Return New StandardValuesCollection(Names)
    End Function
    Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
        Return True
    End Function
    Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean
        Return True
    End Function
End Class
