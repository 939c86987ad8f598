Partial Public Module SupGenConvert
    ''' <summary>ToDouble stands in several modules: the unqualified calls of this module mean the text one.</summary>
    Private Function ToDouble(ByVal PrcStr As String) As Double
        Return SupExtStrings.ToDouble(PrcStr)
    End Function
End Module
