Partial Public Module SupGenDouble

    ''' <summary>
    ''' Value type: assigning or passing it copies both fields, so changes to a copy never reach the
    ''' original.
    ''' </summary>
    Public Structure DoublePair
        Dim Item1 As Double
        Dim Item2 As Double
        Sub New(ValOne As Double, ValTwo As Double)
            Item1 = ValOne
            Item2 = ValTwo
        End Sub
    End Structure

    ''' <summary>
    ''' Same copy behaviour as DoublePair, with three fields.
    ''' </summary>
    Public Structure DoubleTrio
        Dim Item1 As Double
        Dim Item2 As Double
        Dim Item3 As Double
        Sub New(ValOne As Double, ValTwo As Double, ValThr As Double)
            Item1 = ValOne
            Item2 = ValTwo
            Item3 = ValThr
        End Sub
    End Structure

    '-------------------------------------------------------------------------------
    'Name: Add
    '
    'Adds Two Double Values Together
    '-------------------------------------------------------------------------------
    Public Function Add(ChkVal As Double, AddVal As Double) As Double
        Return ChkVal + AddVal
    End Function

    '-------------------------------------------------------------------------------
    'Name: Between
    '
    'OBJECTIVE: TO EVALUATE IF A VALUE IS BETWEEN TWO DOUBLE VALUES
    'RETURNS: RETURNS TRUE IF THE VALUE GIVEN IS WITHIN VALUEONE AND VALUETWO, FALSE IF NOT
    '-------------------------------------------------------------------------------
    Function Between(ByVal ChkVal As Double, _
                     ByVal ValOne As Double, _
                     ByVal ValTwo As Double) As Boolean
        'return value
        Between = False
        'ensure values are different
        If ValTwo > ValOne Then
            'ensure the value is between the two specified
            If ChkVal >= ValOne AndAlso ChkVal <= ValTwo Then Between = True
        ElseIf ValTwo < ValOne Then
            ' Reversed bounds are handled, so Between(5, 10, 0) is True. Both ends are inclusive
            ' and compared exactly; tolerance applies only when the bounds are equal.
            If ChkVal >= ValTwo AndAlso ChkVal <= ValOne Then Between = True
        ElseIf ValTwo = ValOne Then
            ' Equal bounds fall back to FuzzEqual with its default 0.00000001 tolerance, so
            ' Between(5.000000005, 5, 5) is True.
            Between = FuzzEqual(ChkVal, ValOne)
        End If
    End Function

    '-------------------------------------------------------------------------------
    'Name: Compare
    '
    'OBJECTIVE: To Compare Two Double Values Together With Fuzzy Logic
    'PARAMETERS: Two Doubles To Compare
    'Returns: -1 If One < Two, 0 If One = Two, 1 If One > Two
    '-------------------------------------------------------------------------------
    Function Compare(ValOne As Double, ValTwo As Double) As Integer
        'they're equal
        If FuzzEqual(ValOne, ValTwo) Then
            ' Values up to 0.00000001 apart return 0 even when not identical. So Compare(a, b) = 0
            ' and Compare(b, c) = 0 do not imply Compare(a, c) = 0.
            Return 0
        ElseIf ValOne < ValTwo Then
            Return -1
        Else
            Return 1
        End If
    End Function

    '-------------------------------------------------------------------------------
    'Name: DivideBy
    '
    'Divides One Double Value By Another
    '-------------------------------------------------------------------------------
    Public Function DivideBy(ChkVal As Double, DivFac As Double) As Double
        ' Double division never throws. A zero DivFac gives positive or negative infinity, or NaN
        ' when ChkVal is also zero.
        Return ChkVal / DivFac
    End Function

    '-------------------------------------------------------------------------------
    'Name: FuzzEqual
    '
    'OBJECTIVE: THIS FUNCTION CAN BE USED TO COMPARE TWO VALUES IN ORDER TO TEST IF
    '           THEY ARE "FUZZY" OR APPROXIMATELY EQUAL. THIS IS ALMOST ALWAYS PREFERABLE
    '           TO JUST USING # = #
    'PARAMETER: ONE AS DOUBLE AND TWO AS DOUBLE AND FUZ
    'RETURNS: TRUE ON EQUAL, FALSE OTHERWISE
    '-------------------------------------------------------------------------------
    Public Function FuzzEqual(ByVal PriVal As Double, _
                              ByVal SecVal As Double, _
                              Optional ByVal FuzAmt As Double = 0.00000001) As Boolean

        'DECLARE TO HOLD THE ABSOLUTE VALUE
        Dim AbsVal As Double = 0
        'default to false
        FuzzEqual = False
        'ensure the values are different
        If PriVal < SecVal Then
            'they are different so get the absolute value
            AbsVal = Math.Abs(SecVal - PriVal)
        ElseIf PriVal > SecVal Then
            'get the absolute value
            AbsVal = Math.Abs(PriVal - SecVal)
        ElseIf PriVal <> SecVal Then
            'NaN is never equal to anything
            AbsVal = Double.NaN
        End If
        'now check for equality is the absolute value is small
        FuzzEqual = AbsVal <= FuzAmt

    End Function

    '-------------------------------------------------------------------------------
    'Name: Inverted
    '
    'OBJECTIVE: TO INVERT THE SIGN OF THE DOUBLE
    'PARAMETERS: VALUE AS DOUBLE
    'RETURNS: DOUBLE VALUE WITH THE SIGN INVERTED, ZERO IF ZERO
    '-------------------------------------------------------------------------------
    <System.Runtime.CompilerServices.Extension()>
    Public Function Inverted(ByVal ChkVal As Double) As Double

        'INVERT THE SIGN OF THE DOUBLE VALUE
        If ChkVal < 0 Then
            ' Nonzero input returns -ChkVal. Zero and NaN fail both tests and come back as they
            ' went in.
            Return Math.Abs(ChkVal)
        ElseIf ChkVal > 0 Then
            Return -ChkVal
        Else
            'DO NOTHING IF 0 OR BLANK
            Return ChkVal
        End If

    End Function

    '-------------------------------------------------------------------------------
    'Name: MultiplyBy
    '
    'Multiplies One Double Value By Another
    '-------------------------------------------------------------------------------
    Public Function MultiplyBy(ChkVal As Double, MulFac As Double) As Double
        Return ChkVal * MulFac
    End Function

    '-------------------------------------------------------------------------------
    'Name: Negative
    '
    'OBJECTIVE: TO ENSURE A VALUE IS ALWAYS NEGATIVE
    'PARAMETERS: A DOUBLE VALUE
    'RETURNS: NEGATIVE DOUBLE
    '-------------------------------------------------------------------------------
    Public Function Negative(ChkVal As Double) As Double
        ' Zero comes back as -0.0, which compares equal to 0.0. NaN stays NaN.
        Return -Math.Abs(ChkVal)
    End Function

    '-------------------------------------------------------------------------------
    'Name: Positive
    '
    'OBJECTIVE: TO ENSURE A VALUE IS ALWAYS POSITIVE
    'PARAMETERS: A DOUBLE VALUE
    'RETURNS: POSITIVE DOUBLE
    '-------------------------------------------------------------------------------
    Public Function Positive(ChkVal As Double) As Double
        Return Math.Abs(ChkVal)
    End Function

    '-------------------------------------------------------------------------------
    'Name: Remainder
    '
    'OBJECTIVE: TO GET THE REMAINDER DIVISION BETWEEN TWO VALUES
    'PARAMETERS: VALUE ONE AND TWO AS DOUBLES
    'RETURNS: DOUBLE ABSOLUTE VALUE OF REMAINDER
    '-------------------------------------------------------------------------------
    Public Function Remainder(ByVal PriVal As Double, ByVal SecVal As Double) As Double
        ' IEEERemainder computes x - y * (x / y rounded to the nearest integer), not truncated, so
        ' it can differ from Mod. For 7 and 4 it gives -1, made 1 here, where 7 Mod 4 is 3. A zero
        ' SecVal gives NaN.
        Return Math.Abs(Math.IEEERemainder(PriVal, SecVal))
    End Function

    '-------------------------------------------------------------------------------
    'Name: RoundBy
    '
    'Rounds Value By INTEGER Multiple For Negative And Positive Numbers.
    'The Sign Of The Rounding Factor Decides The Rounding Direction.
    'DblMax Or DblMin Return As Is
    ''STRATEGY:
    '1. ENSURE WHOLE NUMBER VALUES DO NOT HAVE DECIMAL ISSUES WITH A SMALL FUZZ
    '2. GET THE LOW POSITIVE/NEGATIVE AND HIGH POSITIVE/NEGATIVE NUMBERS IN THE
    '   POSITIVE REALM. ASSIGN THEM BASED ON THE SIGN OF THE ORIGINAL VALUE
    '-------------------------------------------------------------------------------
    Public Function RoundBy(ByVal OrgVal As Double,
                            ByVal RndFac As Double) As Double
        'IS THE VALUE IN RANGE
        If OrgVal > Double.MinValue AndAlso OrgVal < Double.MaxValue Then
            'BAIL IF THE VALUE IS 0
            If OrgVal = 0 OrElse RndFac = 0 Then Return OrgVal
            'THE LOW VALUE IS ALWAYS THE SMALLEST IN THE POSITIVE REALM
            Dim LowInt As Integer
            ' LowInt and HigInt count whole multiples of RndFac. The quotient OrgVal / RndFac must
            ' fit in an Integer, or the conversion throws OverflowException.
            Dim HigInt As Integer
            'DETERMINE THE LOW VALUE
            Dim LowVal As Double
            Dim HigVal As Double
            'ENSURE DECIMAL ROUNDING IS MINIMIZED
            If OrgVal > 0 Then
                'WHOLE NUMBER LOW BASED ON ROUNDING FACTOR
                LowInt = FixFuzz(OrgVal, RndFac)
                'HIGH IS ALWAYS ONE HIGHER
                HigInt = LowInt + 1
                'LOW AND HIGH DOUBLES IN ORIGINAL REALM BASED ON SIGN
                LowVal = LowInt * RndFac
                ' With OrgVal 7.3, RndFac 2 gives LowVal 6 and HigVal 8. RndFac -2 gives LowInt -3
                ' and HigInt -2, so LowVal is 6 and HigVal is 4.
                HigVal = HigInt * RndFac
            ElseIf OrgVal < 0 Then
                'WHOLE NUMBER LOW BASED ON ROUNDING FACTOR
                LowInt = -FixFuzz(Math.Abs(OrgVal), Math.Abs(RndFac))
                'HIGH IS ALWAYS ONE HIGHER
                HigInt = LowInt - 1
                'LOW AND HIGH DOUBLES IN ORIGINAL REALM BASED ON SIGN
                LowVal = -Math.Abs(LowInt * RndFac)
                ' With OrgVal -7.3, either sign of RndFac gives LowVal -6 and HigVal -8, since
                ' Math.Abs forces both negative.
                HigVal = -Math.Abs(HigInt * RndFac)
            End If
            'CONVERT THE VALUE TO A POSITIVE THEN SEE IF IT IS A WHOLE NUMBER
            Dim DecAmt As Double = OrgVal - LowVal
            'SEE IF THE ENTIRE VALUE IS A WHOLE NUMBER, IF NOT...
            If Math.Abs(DecAmt) > 0.00000001 Then
                ' A positive RndFac rounds up toward positive infinity and a negative one rounds
                ' down. With 2, 7.3 gives 8 and -7.3 gives -6; with -2, 7.3 gives 6 and -7.3 gives
                ' -8.
                If RndFac > 0 Then
                    Return IIf(OrgVal > 0, HigVal, LowVal)
                ElseIf RndFac < 0 Then
                    Return IIf(OrgVal > 0, LowVal, HigVal)
                End If
            Else
                ' A value within 0.00000001 of the multiple nearer zero is returned unchanged, not
                ' snapped to that multiple.
                Return OrgVal
            End If
        Else
            ' Double.MaxValue, Double.MinValue, the infinities and NaN all fail the range test and
            ' come back unchanged.
            Return OrgVal
        End If
        'LEAVE THE VALUE AS IS
        Return OrgVal
    End Function

    'Whole multiples of RndFac in OrgVal, taking the nearest one when OrgVal lies within the fuzz of it
    Private Function FixFuzz(ByVal OrgVal As Double, ByVal RndFac As Double) As Double
        Dim NeaQuo As Double = Math.Round(OrgVal / RndFac)
        If Math.Abs(OrgVal - NeaQuo * RndFac) <= 0.00000001 Then Return NeaQuo
        Return Fix(OrgVal / RndFac)
    End Function

    '-------------------------------------------------------------------------------
    'Name: RoundTo
    '
    'Rounds Double To Specified Decimal Place
    '-------------------------------------------------------------------------------
    <System.Runtime.CompilerServices.Extension()>
    Public Function RoundTo(ByVal RndVal As Double, ByVal DecPlc As Integer) As Double
        ' Math.Round rounds midpoints to even by default, so RoundTo(2.5, 0) is 2 and RoundTo(3.5,
        ' 0) is 4. DecPlc must be 0 to 15, or it throws ArgumentOutOfRangeException.
        Return Math.Round(RndVal, DecPlc)
    End Function

    '-------------------------------------------------------------------------------
    'Name: Subtract
    '
    'Subtracts One Double Value From Another
    '-------------------------------------------------------------------------------
    Public Function Subtract(ChkVal As Double, SubVal As Double) As Double
        Return ChkVal - SubVal
    End Function

    '-------------------------------------------------------------------------------
    'Name: ToDegrees
    '
    'Converts A Double That Is In Radians And Returns Decimal Degrees Value
    '-------------------------------------------------------------------------------
    Public Function ToDegrees(ByVal OrgVal As Double) As Double
        ' Math.PI / 2 gives 90. IIf always evaluates both branches, so the zero test only chooses
        ' which result is returned.
        Return IIf(OrgVal = 0.0, 0.0, (OrgVal / Math.PI) * 180.0)
    End Function

    '-------------------------------------------------------------------------------
    'Name: ToInteger
    '
    'Converts A Double To Integer
    '-------------------------------------------------------------------------------
    Public Function ToInteger(ByVal OrgVal As Double) As Integer
        ' Rounds to nearest with ties to even, so 2.5 gives 2 and 3.5 gives 4. Values outside the
        ' Integer range, and NaN, throw OverflowException.
        Return Convert.ToInt32(OrgVal)
    End Function

    '-------------------------------------------------------------------------------
    'Name: ToRadians
    '
    'OBJECTIVE: TO CONVERT A DOUBLE VALUE IN DEGREES TO RADIANS
    'PARAMETERS: DEGREES AS DOUBLE
    'RETURNS: RADIANS AS DOUBLE
    '-------------------------------------------------------------------------------
    Public Function ToRadians(ByVal OrgVal As Double) As Double
        ' 180 gives Math.PI.
        Return IIf(OrgVal = 0.0, 0.0, Math.PI * (OrgVal / 180.0))
    End Function

    '-------------------------------------------------------------------------------
    'Name: ToSingle
    '
    'Converts A Double To Single
    '-------------------------------------------------------------------------------
    Public Function ToSingle(ByVal OrgVal As Double) As Single
        ' Precision drops to about 7 significant digits, and magnitudes beyond the Single range
        ' become infinity.
        Return Convert.ToSingle(OrgVal)
    End Function

    '-------------------------------------------------------------------------------
    'Name: Variance
    '
    'OBJECTIVE: TO GET THE VARIANCE IN PERCENTAGE BETWEEN TWO DOUBLE VALUES
    'PARAMETERS: BASE AND COMPARE VALUES AS DOUBLES
    'RETURNS: ABSOLUTE VALUE OF DOUBLE
    '-------------------------------------------------------------------------------
    Public Function Variance(ByVal OrgVal As Double, ByVal CmpVal As Double) As Double
        ' Percent change relative to OrgVal, with the sign dropped: 200 against either 250 or 150
        ' gives 25. An OrgVal of zero gives infinity or NaN.
        Return Math.Abs(((CmpVal - OrgVal) / OrgVal) * 100.0)
    End Function

End Module
