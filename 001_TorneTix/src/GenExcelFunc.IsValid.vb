''' <summary>Binds the names this module calls that stand in several helper modules (BC30562).</summary>
Partial Public Module GenExcelFunc

    Private Function IsValid(ChkStr As String) As Boolean
        Return SupExtStrings.IsValid(ChkStr)
    End Function

End Module
