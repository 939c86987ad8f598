''' <summary>
''' SwapWith exchanges two variables, or only clears the first when the second is Nothing; Add
''' appends an item by growing the array one slot.
''' </summary>
Public Module SupGenShared

    Public Sub SwapWith(Of T)(ByRef PriObj As T, ByRef SecObj As T)
        If SecObj Is Nothing Then PriObj = Nothing Else : Dim TmpObj As T = PriObj : PriObj = SecObj : SecObj = TmpObj
    End Sub

    Public Sub Add(Of T)(ByRef ArrObj() As T, ByVal AppItm As T)
        ReDim Preserve ArrObj(ArrObj.Length) : ArrObj(ArrObj.Length - 1) = AppItm
    End Sub

End Module
