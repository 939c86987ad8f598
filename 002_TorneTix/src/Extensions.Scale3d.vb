Imports Autodesk.AutoCAD.Geometry

Public Module SupExtScale3d
    ''' <summary>
    '''     Indicates that SclFac values are all equal.
    ''' </summary>
    ''' <param name="SclFac">Scale3d Object</param>
    ''' <returns>Boolean Indicating All Values Are Equal.</returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function AllEqual(ByVal SclFac As Scale3d) As Boolean
        ' This is an exact comparison with no tolerance. Use Equal with a decimal count for
        ' near-equal values.
        Return SclFac.X.Equals(SclFac.Y) AndAlso SclFac.Y.Equals(SclFac.Z)
    End Function

    ''' <summary>
    '''     Returns the average(s) of the Scale3d object.
    ''' </summary>
    ''' <param name="SclFac">Scale3d Object</param>
    ''' <returns>Average Double Value</returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function Average(ByVal SclFac As Scale3d) As Double
        ' A Z of exactly 0 counts as a 2D scale, so (2, 4, 0) averages to 3 rather than 2.
        If SclFac.Z.Equals(0.0) Then Return (SclFac.X + SclFac.Y) * 0.5
        ' This multiplies by 0.33333333 instead of dividing by 3, so (3, 3, 3) returns
        ' 2.99999997, not 3. Compare results with a tolerance.
        Return (SclFac.X + SclFac.Y + SclFac.Z) * 0.33333333
    End Function

    ''' <summary>
    '''     Returns the average(s) of the Scale3d object.
    ''' </summary>
    ''' <param name="SclFac">Scale3d Object</param>
    ''' <returns>Average Double Value</returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function Average2d(ByVal SclFac As Scale3d) As Double
        Return (SclFac.X + SclFac.Y) * 0.5
    End Function

    ''' <summary>
    '''     Returns if SclFac values are equal when rounded to the given decimals.
    ''' </summary>
    ''' <param name="SclFac">Scale3d Object</param>
    ''' <param name="NumDec">Number of Decimals</param>
    ''' <returns>Boolean Indicating All Values Are Equal to NumDec Decimals.</returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function Equal(ByVal SclFac As Scale3d, ByVal NumDec As Integer) As Boolean
        Dim ValRet As Boolean = False
        ' X is compared to Y and Y to Z, each after rounding to NumDec decimals.
        If SupGenDouble.RoundTo(SclFac.X, NumDec).Equals(SupGenDouble.RoundTo(SclFac.Y, NumDec)) Then
            If SupGenDouble.RoundTo(SclFac.Y, NumDec).Equals(SupGenDouble.RoundTo(SclFac.Z, NumDec)) Then _
                ValRet = True
        End If
        Return ValRet
    End Function
End Module
