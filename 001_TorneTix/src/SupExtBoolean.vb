Imports System.Runtime.CompilerServices

Public Module SupExtBoolean
    ''' <summary>Two flags (e.g. import and export allowed).</summary>
    Public Structure BooleanPair
        Public Item1 As Boolean
        Public Item2 As Boolean

        Public Sub New(ByVal ValOne As Boolean, ByVal ValTwo As Boolean)
            Item1 = ValOne
            Item2 = ValTwo
        End Sub
    End Structure

    ''' <summary>1 for True, 0 for False (flags stored as integers).</summary>
    <Extension()>
    Public Function ToInteger(ByVal BolVal As Boolean) As Integer
        Return If(BolVal, 1, 0)
    End Function
End Module
