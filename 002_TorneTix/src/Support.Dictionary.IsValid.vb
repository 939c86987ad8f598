Partial Public Module SupExtDictionary
    ''' <summary>IsValid stands in several modules: the unqualified call of this module means the text one.</summary>
    Private Function IsValid(ByVal PrcStr As String) As Boolean
        Return SupExtStrings.IsValid(PrcStr)
    End Function
End Module
