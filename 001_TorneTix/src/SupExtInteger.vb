Imports System.Runtime.CompilerServices

Public Module SupExtInteger
    ''' <summary>Two integers (e.g. row and column).</summary>
    Public Structure IntegerPair
        Public Item1 As Integer
        Public Item2 As Integer
    End Structure

    <Extension()>
    Public Function ToDouble(ByVal IntVal As Integer) As Double
        Return CDbl(IntVal)
    End Function

    ''' <summary>Whether the value lies between the two limits, limits included.</summary>
    Public Function Between(ByVal IntVal As Integer, ByVal MinVal As Integer, ByVal MaxVal As Integer) As Boolean
        Return IntVal >= MinVal And IntVal <= MaxVal
    End Function

    Public Function Add(ByVal IntVal As Integer, ByVal AddVal As Integer) As Integer
        Return IntVal + AddVal
    End Function
End Module
