Partial Public Module SupGenDouble

    '-------------------------------------------------------------------------------
    'Name: AddRange
    '
    'Adds A Range Of Values To A List(OF Double)
    '-------------------------------------------------------------------------------
    Public Sub AddRange(ByRef ChkLst As List(Of Double),
                        ByVal BegVal As Double,
                        ByVal EndVal As Double,
                        ByVal IncVal As Double)

        'LOOP THROUGH THE RANGE BY THE INCREMENT
        Dim StpRat As Double = RoundTo((EndVal - BegVal) / IncVal, 8)
        Dim StpCnt As Long = CLng(Math.Floor(StpRat))
        For K As Long = 0 To StpCnt
            'ADD EACH VALUE IN THE RANGE
            ChkLst.Add(If(K = StpRat, EndVal, BegVal + K * IncVal))
        Next

    End Sub

    '-------------------------------------------------------------------------------
    'Name: AddValues
    '
    'OBJECTIVE: TO ADD A SPECIFIED COUNT OF THE SAME VALUE TO A GENERIC LIST(OF DOUBLE)
    'PARAMETERS: LIST(OF DOUBLE) TO PROCESS, COUNT TO ADD, VALUE TO ADD
    'RETURNS: LIST OF DOUBLE WITH ADDED ITEMS
    '-------------------------------------------------------------------------------
    Public Sub AddValues(ByRef PrcLst As List(Of Double),
                         ByVal AddCnt As Integer,
                         Optional ByVal AddVal As Double = 0)

        'ADD SPECIFIED COUNT OF THE SAME ITEM
        For I As Integer = 0 To AddCnt - 1
            ' Appends to whatever PrcLst already holds; SetValues replaces the list instead. An
            ' AddCnt of zero or less adds nothing.
            PrcLst.Add(AddVal)
        Next

    End Sub

    '-------------------------------------------------------------------------------
    'Name: Average
    '
    'Computes The Average Of A Double List
    '-------------------------------------------------------------------------------
    Public Function Average(ByVal ChkLst As List(Of Double)) As Double

        'DECLARE THE SUM AND COUNT TO VARIABLE
        Dim Sum As Double = 0.0
        ' Only non-NaN items are counted, so NaN entries affect neither the sum nor the divisor.
        Dim Cnt As Integer = 0
        'ADD THE ITEMS TOGETHER
        For Each Num As Double In ChkLst
            'ignore NaN values
            If Not Num.Equals(Double.NaN) Then
                ' Double.Equals, unlike =, treats NaN as equal to NaN, which is why the test above
                ' can spot NaN.
                Sum += Num
                Cnt += 1
            End If
        Next
        'RETURN THE VALUE
        Return Sum / SupExtInteger.ToDouble(Cnt)

    End Function

    '-------------------------------------------------------------------------------
    'Name: Average
    '
    'Computes The Weighted Average Of Values Based On Weighting Lists
    '-------------------------------------------------------------------------------
    Public Function Average(ByVal ChkLst As List(Of Double),
                            ByVal ChkWgt As List(Of Double)) As Double

        'avoid a divide by 0
        Average = 0.0
        ' Values and weights are paired by index, so ChkWgt needs at least as many items as
        ' ChkLst. Values 10 and 20 with weights 1 and 3 give (10 + 60) / 4 = 17.5. A NaN value
        ' skips its weight too, and a total weight of zero or less returns 0.
        Dim TotWgt, WgtVal As Double
        For I As Integer = 0 To ChkLst.Count - 1
            'ignore NaN values
            If Not ChkLst(I).Equals(Double.NaN) Then
                'get the weighted value
                WgtVal += ChkLst.Item(I) * ChkWgt.Item(I)
                'add the weight to the total to later divide by
                TotWgt += ChkWgt(I)
            End If
        Next
        'if there is a weight get the return value
        If TotWgt > 0 Then Average = WgtVal / TotWgt

    End Function

    '-------------------------------------------------------------------------------
    'Name: CheckAdd
    '
    'Checks If A List(OF Double) Contains An Element Before Adding To Generic List
    '-------------------------------------------------------------------------------
    Public Sub CheckAdd(ByRef WrkLst As List(Of Double), ByVal ChkVal As Double)

        'ADD THE ELEMENT IF NOT A DUPLICATE
        If WrkLst.IndexOf(ChkVal) = -1 Then WrkLst.Add(ChkVal)

    End Sub

    '-------------------------------------------------------------------------------
    'Name: Closest
    '
    'OBJECTIVE: TO GET THE CLOSEST NEIGHBORING VALUE WITHIN A LIST BASED ON A NEAR VALUE
    'PARAMETERS: LIST AND NEAR VALUE TO CHECK AS DOUBLES
    'RETURNS: VALUE FROM LIST AS DOUBLE ON SUCCESS, ZERO ON FAILURE
    '-------------------------------------------------------------------------------
    Public Function Closest(ByVal ChkLst As List(Of Double),
                            ByVal NeaVal As Double,
                            Optional ByVal AziCmp As Boolean = False) As Double

        'DECLARE TO HOLD VALUES
        Dim RetVal As Double = 0.0
        ' An empty list, or one holding only NaN, returns 0.0, which cannot be told apart from a
        ' real 0.0 entry.
        Dim ChkVal As Double = 0.0
        Dim LasDif As Double = Double.MaxValue

        'LOGIC
        If Not AziCmp Then
            For Each TmpVal As Double In ChkLst
                'IDENTIFY THE DIFFERENCE BETWEEN EACH NEIGHBOR AND THE TARGET
                ChkVal = Math.Abs(NeaVal - TmpVal)
                ' The strict test keeps the first of equally close values: 4 and 6 near 5 give 4.
                ' A NaN entry fails the test and is skipped.
                If ChkVal < LasDif Then
                    'IF THE CHECK VALUE IS LESS THAT THE LAST DIFFERENCE SET THE VALUE
                    'THEN STORE THE NEW LOWER CHECK VALUE
                    LasDif = ChkVal
                    RetVal = TmpVal
                End If
            Next
        Else
            'COMPARE AZIMUTH VALUES
            Dim Cnt1X As Double = 1 * Math.Cos(NeaVal * (Math.PI / 180))
            ' Azimuth mode treats values as degrees and places them on a unit circle, so 359 and 1
            ' are 2 degrees apart, not 358.
            Dim Cnt1Y As Double = 1 * Math.Sin(NeaVal * (Math.PI / 180))
            Dim Cnt2X As Double
            Dim Cnt2Y As Double
            'PERFORM COMPARISON
            For Each TmpVal As Double In ChkLst
                If Not TmpVal.Equals(Double.NaN) Then
                    Cnt2X = 1 * Math.Cos(TmpVal * (Math.PI / 180))
                    Cnt2Y = 1 * Math.Sin(TmpVal * (Math.PI / 180))
                    Dim DeltaX As Double = Cnt1X - Cnt2X
                    Dim DeltaY As Double = Cnt1Y - Cnt2Y
                    ' This is the chord length between the two points. It grows steadily with the
                    ' angle from 0 to 180 degrees, so the shortest chord means the smallest angle.
                    ' Near 359, 350 (9 degrees off) beats 10 (11 degrees off).
                    ChkVal = Math.Sqrt((DeltaX * DeltaX) + (DeltaY * DeltaY))
                    If ChkVal < LasDif Then
                        'IF THE CHECK VALUE IS LESS THAT THE LAST DIFFERENCE SET THE VALUE
                        'THEN STORE THE NEW LOWER CHECK VALUE
                        LasDif = ChkVal
                        'RETURN THE CLOSEST VALUE
                        RetVal = TmpVal
                    End If
                End If
            Next
        End If

        'RETURN VALUE
        Return RetVal

    End Function

    '-------------------------------------------------------------------------------
    'Name: IsFlat
    '
    'Checks List Of Double For Flatness
    '-------------------------------------------------------------------------------
    Public Function IsFlat(ByVal ChkLst As List(Of Double)) As Boolean

        'STORE THE ORIGINAL VALUE
        IsFlat = True
        ' An empty or one-item list counts as flat.
        Dim OrgVal As Double
        'LOOP THROUGH THE LIST
        If ChkLst.Count > 1 Then
            ' The first item is the reference, and every value is rounded to 8 places before an
            ' exact match. So 1.000000004 and 1.000000006 count as different though only
            ' 0.000000002 apart, while 1.0000000041 and 1.0000000044 count as equal.
            OrgVal = RoundTo(ChkLst.Item(0), 8)
            For Each CurDbl As Double In ChkLst
                'ignore NaN values
                If Not CurDbl.Equals(Double.NaN) Then
                    'ROUND THE VALUE TO 8 PLACES
                    If Not RoundTo(CurDbl, 8).Equals(OrgVal) Then
                        IsFlat = False
                        Exit For
                    End If
                End If
            Next
        End If

    End Function

    '-------------------------------------------------------------------------------
    'Name: IsEqual
    '
    'Checks List Of Double (Single List) For Equality Versus First List Value
    '-------------------------------------------------------------------------------
    Public Function IsEqual(ByVal ChkLst As List(Of Double)) As Boolean

        'STORE THE ORIGINAL VALUE
        IsEqual = True
        Dim OrgVal As Double
        'LOOP THROUGH THE LIST
        If ChkLst.Count > 1 Then
            ' Unlike IsFlat there is no rounding or tolerance: any difference from the first item,
            ' however small, makes the list unequal. An empty or one-item list counts as equal.
            OrgVal = ChkLst.Item(0)
            For Each CurDbl As Double In ChkLst
                'ignore NaN values
                If Not CurDbl.Equals(Double.NaN) Then
                    If Math.Abs(CurDbl - OrgVal) > 0 Then
                        IsEqual = False
                        Exit For
                    End If
                End If
            Next
        End If

    End Function

    '-------------------------------------------------------------------------------
    'Name: Maximum
    '
    'OBJECTIVE: TO GET THE MAXIMUM VALUE FROM A LIST(OF DOUBLE) VALUES
    'PARAMETERS: LIST (OF DOUBLE)
    'RETURNS: MAXIMUM VALUE AS DOUBLE
    '-------------------------------------------------------------------------------
    Public Function Maximum(ByVal ChkLst As List(Of Double)) As Double

        'DECLARE TO HOLD RETURN VALUE
        Dim RetVal As Double = Double.MinValue
        'LOOP THROUGH THE LIST
        For Each NumDbl As Double In ChkLst
            'IGNORE NaN VALUES
            If Not NumDbl.Equals(Double.NaN) Then
                'GET THE MAXIMUM VALUE
                RetVal = Math.Max(RetVal, NumDbl)
            End If
        Next
        'RETURN THE VALUE
        Return RetVal

    End Function

    '-------------------------------------------------------------------------------
    'Name: Median
    '
    'Computes The Median Of A Double List
    '-------------------------------------------------------------------------------
    Public Function Median(ByVal ChkLst As List(Of Double)) As Double

        'SET THE DEFAULT VALUE
        Dim RetVal As Double = 0

        'LOGIC
        If ChkLst.Count = 1 Then
            ' An empty list returns 0.
            RetVal = ChkLst.Item(0)
        ElseIf ChkLst.Count > 1 Then
            'IF AN ODD NUMBER OF ITEMS, GET THE MIDDLE VALUE, IF EVEN, GET AVE OF 2 MIDDLE VALUES
            ChkLst.Sort()
            ' ByVal passes the list reference, so Sort reorders the caller's own list.
            If ChkLst.Count Mod 2 = 1 Then
                ' For an odd count, 5 items give index Fix(2.5) = 2, the middle one.
                RetVal = ChkLst.Item(Fix(ChkLst.Count * 0.5))
            Else
                ' For an even count, 4 items give indices 1 and 2, which are averaged.
                Dim RegVal As Integer = Fix(ChkLst.Count * 0.5) - 1
                Dim NewVal As Double = ChkLst(RegVal) + ChkLst(RegVal + 1)
                RetVal = NewVal * 0.5
            End If
        End If

        'RETURN VALUE
        Return RetVal

    End Function

    '-------------------------------------------------------------------------------
    'Name: Minimum
    '
    'OBJECTIVE: TO GET THE SMALLEST NON ZERO VALUE FROM A LIST(OF DOUBLE) VALUES
    'PARAMETERS: LIST (OF DOUBLE)
    'RETURNS: MINIMUM VALUE AS DOUBLE
    '-------------------------------------------------------------------------------
    Public Function Minimum(ByVal ChkLst As List(Of Double)) As Double

        'DECLARE TO HOLD RETURN VALUE
        Dim RetVal As Double = Double.MaxValue
        'LOOP THROUGH THE LIST
        For Each NumDbl As Double In ChkLst
            'IGNORE NaN VALUES
            If Not NumDbl.Equals(Double.NaN) Then
                'MAKE SURE 0.0 VALUES ARE NOT CONSIDERED THE SMALLEST
                If Not NumDbl.Equals(0.0) Then
                    'GET THE MINIMUM VALUE
                    RetVal = Math.Min(RetVal, NumDbl)
                End If
            End If
        Next
        'RETURN THE VALUE
        Return RetVal

    End Function

    '-------------------------------------------------------------------------------
    'Name: RemoveDups
    '
    'OBJECTIVE: TO REMOVE DUPLICATE ITEMS FROM A LIST(OF DOUBLE) VALUES
    'PARAMETERS: LIST (OF DOUBLE)
    'RETURNS: LIST(OF DOUBLE VALUES) WITHOUT DUPLICATES
    '-------------------------------------------------------------------------------
    Public Function RemoveDups(ByRef PrcLst As List(Of Double)) As List(Of Double)

        'DECLARE TO HOLD RETURN VALUE
        Dim RetVal As New List(Of Double)
        'LOOP THROUGH THE LIST
        For Each NumDbl As Double In PrcLst
            ' First occurrences are kept in their original order, and PrcLst is left unchanged.
            ' Matching is exact, and a single NaN is kept, since Double.Equals treats NaN as equal
            ' to itself.
            If Not RetVal.Contains(NumDbl) Then CheckAdd(RetVal, NumDbl)
        Next
        'RETURN THE VALUE
        Return RetVal

    End Function

    '-------------------------------------------------------------------------------
    'Name: SetValues
    'OBJECTIVE: TO SET A GENERIC LIST(OF DOUBLE) TO A SPECIFIED COUNT OF THE SAME VALUE
    'PARAMETERS: LIST(OF DOUBLE) TO PROCESS, COUNT TO ADD, VALUE TO ADD
    'RETURNS: LIST OF DOUBLE WITH ADDED ITEMS
    '-------------------------------------------------------------------------------
    Public Sub SetValues(ByRef PrcLst As List(Of Double),
                         ByVal AddCnt As Integer,
                         Optional ByVal AddVal As Double = 0)

        'SET THE COUNT
        PrcLst = New List(Of Double)(AddCnt)
        'ADD SPECIFIED COUNT OF THE SAME ITEM
        For I As Integer = 0 To AddCnt - 1
            ' PrcLst is ByRef and receives a new list, so other references to the old list keep
            ' their old items. A negative AddCnt makes the List constructor throw
            ' ArgumentOutOfRangeException.
            PrcLst.Add(AddVal)
        Next

    End Sub

    '-------------------------------------------------------------------------------
    'Name: Total
    '
    'Computes The Total Of A Double List
    '-------------------------------------------------------------------------------
    Public Function Total(ByVal ChkLst As List(Of Double)) As Double

        'DECLARE THE SUM AND COUNT TO VARIABLE
        Dim Sum As Double = 0.0
        'ADD THE ITEMS TOGETHER
        For Each Num As Double In ChkLst
            'ignore NaN values
            If Not Num.Equals(Double.NaN) Then
                ' NaN entries are skipped, an empty list gives 0, and infinities pass through into
                ' the sum.
                Sum += Num
            End If
        Next
        'RETURN THE VALUE
        Return Sum

    End Function

End Module
