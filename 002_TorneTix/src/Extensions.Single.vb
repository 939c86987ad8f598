Public Module SupExtSingle
    ''' <summary>
    '''     Returns an Integer Equivalent of a Single Variable
    ''' </summary>
    ''' <param name="ChkVal">Single Variable</param>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToInteger(ChkVal As Single) As Integer
        ' Rounds to the nearest integer, ties to even (2.5 gives 2, 3.5 gives 4). NaN or
        ' out-of-range values throw OverflowException.
        Return Convert.ToInt32(ChkVal)
    End Function

    ''' <summary>
    '''     Returns an Double Equivalent of a Single Variable
    ''' </summary>
    ''' <param name="ChkVal">Single Variable</param>
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToDouble(ChkVal As Single) As Double
        Return Convert.ToDouble(ChkVal)
    End Function
End Module
