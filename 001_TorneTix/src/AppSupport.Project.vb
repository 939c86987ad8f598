''' <summary>
''' What the coordinate-system screens read from the start.
''' </summary>
Partial Public Module AppSupport

    ''' <summary>The alternate system PrjAltGrid starts with when none was saved.</summary>
    Public AppAltSys As String = "LL84"

End Module
