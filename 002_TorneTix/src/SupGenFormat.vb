''' <summary>
''' Surveyor-style text formatting for angles, bearings, latitude/longitude, plain numbers and road
''' stations.
''' </summary>
Public Module SupGenFormat


#Region "Formatting Angle DMS"
    ''' <summary>
    ''' Returns a Formatted Angle String as DDD°MM'SS.xx"
    ''' </summary>
    ''' <param name="AngDbl">The Double of the Angle</param>
    ''' <param name="UsePre">The decimal places of the Seconds</param>
    Public Function FmtDmsAng(ByVal AngDbl As Double, Optional ByVal UsePre As Integer = 0) As String

        Dim StrRes As String = ""

        'Degrees
        Dim AngNrm As Double = SupGenMath.AngleNormalize(Math.Abs(AngDbl))

        ' Fix truncates toward zero. The angle is non-negative here, and the sign is added back at
        ' the end.
        Dim Deg As Integer = Fix(AngNrm)
        Dim dMin As Double = (AngNrm - Deg) * 60.0#
        Dim Min As Integer = Fix(dMin)
        Dim dSec As Double = (dMin - Min) * 60.0#
        Dim Sec As Integer = Fix(dSec)

        ' Carries a whole 60 seconds into minutes. sMin is built from Min afterwards, so the carry
        ' must happen first.
        If Sec = 60 Then
            Sec = 0
            dSec = dSec - 60.0#
            Min = Min + 1
        End If

        If Min = 60 Then
            Min = 0
            dMin = dMin - 60.0#
            Deg = Deg + 1
        End If

        Dim sDeg, sMin, sSec As String

        sDeg = "" : sMin = "" : sSec = ""

        ' Two digits below 100 and three from 100 up, so 5 gives "05" and 125 gives "125".
        If Deg < 100 Then
            sDeg = Deg.ToString("00")
        ElseIf Deg >= 100 Then
            sDeg = Deg.ToString("000")
        End If

        sMin = Min.ToString("00")

        Dim PreStr As String = "00"
        If UsePre > 0 Then PreStr &= "." & StrDup(UsePre, "0")

        ' Seconds that show as 60 at the asked precision (59.6 with UsePre 0) carry into minutes
        ' and then degrees. For example, 359°59'59.7" becomes 000°00'00".
        sSec = dSec.ToString(PreStr)
        If sSec = Format(60, PreStr) Then
            sMin = Format(sMin.ToInteger + 1, "00")
            sSec = Format(0, PreStr)
            If sMin = "60" Then
                ' Degrees below 359 are incremented; 359 wraps to "000" instead of showing 360.
                If sDeg.ToInteger < 359 Then
                    Deg = sDeg.ToInteger + 1
                    If Deg < 100 Then
                        sDeg = Deg.ToString("00")
                    ElseIf Deg >= 100 Then
                        sDeg = Deg.ToString("000")
                    End If
                ElseIf sDeg = "359" Then
                    sDeg = "000"
                End If
                sMin = "00"
            End If

        End If

        StrRes = sDeg & "°" & sMin & "'" & sSec & """"
        ' The sign comes from the raw input, so -30.5 gives -30°30'00".
        If AngDbl < 0 Then StrRes = "-" & StrRes

        Return StrRes

    End Function
#End Region

#Region "FmtBearing"
    ''' <summary>
    ''' Format an Azimuth into a Bearing Distance Format
    ''' </summary>
    ''' <param name="inAzimuth">Bearing Angle to Format</param>
    ''' <param name="Precision">Decimal Points to Use in Seconds DDD°MM'SS.SS"</param>
    ''' <param name="Special">
    ''' 0-DEFAULT: (N 25° 15' 50.75" E),
    ''' 1-NOA Bearings (N25.1550E)
    ''' 2-Compact Bearings (N251550E)
    ''' </param>
    Public Function FmtBearing(ByVal inAzimuth As Double, Optional ByVal Precision As Integer = 0, Optional ByVal Special As Integer = 0) As String
        '0-DEFAULT: (N 25° 15' 50.75" E)
        '1-NOA Bearings (N25.1550E)
        '2-Compact Bearings (N251550E)
        Dim BrgStr As String = "" : Dim DeadChar As String = " "
        Dim BrgDecVal As Double : Dim BrgDir1 As String
        Dim BrgDir2 As String

        ' Case order matters. 135 gives S 45 E, 300 gives N 60 W and 200 gives S 20 W. Exactly 90
        ' gives N 90 E, and exactly 270 gives N 90 W.
        Select Case True
            Case inAzimuth <= 90.0#
                BrgDir1 = "N" : BrgDir2 = "E" : BrgDecVal = inAzimuth
            Case inAzimuth <= 180.0#
                BrgDir1 = "S" : BrgDir2 = "E" : BrgDecVal = 180.0# - inAzimuth
            Case inAzimuth >= 270.0#
                BrgDir1 = "N" : BrgDir2 = "W" : BrgDecVal = 360.0# - inAzimuth
            Case Else
                BrgDir1 = "S" : BrgDir2 = "W" : BrgDecVal = inAzimuth - 180.0#
        End Select

        Dim resDat As SupGenConvert.DmsData

        ' A Special value other than 0, 1 or 2 returns an empty string.
        Select Case Special
            Case 0
                'N 25° 15' 50.75" E Bearing Format as String
                resDat = SupGenConvert.Dd2DmsData(BrgDecVal, Precision)
                BrgStr = BrgDir1 & DeadChar & resDat.Degrees & "°" & _
                    resDat.Minutes & "'" & resDat.Seconds & """" & DeadChar & BrgDir2

            ' Formats 1 and 2 ignore Precision and always use whole seconds.
            Case 1
                'N25.1550E = Bearing Format Special 1
                resDat = SupGenConvert.Dd2DmsData(BrgDecVal, 0)
                BrgStr = BrgDir1 & resDat.Degrees & "." & resDat.Minutes & resDat.Seconds & BrgDir2

            Case 2
                'N251550E = Bearing Format Special 2
                resDat = SupGenConvert.Dd2DmsData(BrgDecVal, 0)
                BrgStr = BrgDir1 & resDat.Degrees & resDat.Minutes & resDat.Seconds & BrgDir2

        End Select

        Return BrgStr

    End Function
#End Region

#Region "Formatting Lat Long DMS"
    ''' <summary>
    ''' The sign is dropped and replaced by a hemisphere letter, so -33.5 gives 33°30'00" S.
    ''' </summary>
    Public Function FmtLatitude(ByVal FmtVal As Double, Optional ByVal UsePre As Integer = 0) As String

        Dim AngStr As String = FmtDmsAng(FmtVal, UsePre).Replace("-", "")
        AngStr &= IIf(FmtVal < 0, " S", " N")
        Return AngStr

    End Function

    ''' <summary>
    ''' Same as FmtLatitude, but negative values read W and others read E.
    ''' </summary>
    Public Function FmtLongitude(ByVal FmtVal As Double, Optional ByVal UsePre As Integer = 0) As String
        Dim AngStr As String = FmtDmsAng(FmtVal, UsePre).Replace("-", "")
        AngStr &= IIf(FmtVal < 0, " W", " E")
        Return AngStr

    End Function
#End Region

#Region "Formating Strings"
    ''' <summary>
    ''' Will return a string with out unnecesary zeros
    ''' </summary>
    ''' <param name="DblVal">Double to Format</param>
    ''' <param name="MaxPre">Maximum Precision (Will be forced to MaxPre)</param>
    ''' <returns>"1234.1234" - returns "1234.1234", "1234.0" - returns "1234.0"</returns>
    Public Function FormatSig(ByVal DblVal As Double, Optional ByVal MaxPre As Integer = 16) As String

        ' Formats to exactly MaxPre decimals, then trims trailing zeros. 1234.5 gives "1234.5" and
        ' 1234 gives "1234.0". The trim stops at the decimal point; with MaxPre 0 there is none and
        ' nothing is trimmed, so 1200 stays "1200".
        Dim TmpStr As String = DblVal.ToString("0." & New String("0", MaxPre))
        Dim rngCount As Integer

        For rngCount = TmpStr.Length - 1 To 0 Step -1
            If TmpStr.Substring(rngCount, 1) <> "0" OrElse MaxPre = 0 Then Exit For
        Next

        TmpStr = TmpStr.Substring(0, rngCount + 1)
        If TmpStr.EndsWith(".") Then TmpStr &= "0"

        Return TmpStr

    End Function
#End Region

#Region "Format"
    ''' <summary>
    ''' Formats a Station as ####+##.###
    ''' </summary>
    ''' <param name="StaVal">Station Value</param>
    ''' <param name="NumDec">Number of Decimals</param>
    Public Function FmtStation(ByVal StaVal As Double, Optional ByVal NumDec As Int16 = 2) As String

        Dim StrRes, FinStr As String
        ' The last two whole digits follow the "+". With NumDec 2, 12345.678 gives 123+45.68, 45
        ' gives 0+45.00 and 5.2 gives 0+05.20.
        StrRes = Format(StaVal, FormatStr(NumDec))

        Dim ResSpt() = StrRes.Split(".")

        Select Case ResSpt(0).Length
            Case 1
                ResSpt(0) = "0+0" + ResSpt(0)
            Case 2
                ResSpt(0) = "0+" + ResSpt(0)
            Case Else
                ResSpt(0) = ResSpt(0).Substring(0, ResSpt(0).Length - 2) & "+" & ResSpt(0).Substring(ResSpt(0).Length - 2, 2)
        End Select

        FinStr = Join(ResSpt, ".")
        Return FinStr

    End Function

    ''' <summary>
    ''' Creates a Format Text for number with Specified Decimals
    ''' </summary>
    ''' <param name="NumDec">Number of Decimal Places</param>
    ''' <param name="UseCom">Use a thousands separator</param>
    Public Function FormatStr(ByVal NumDec As Integer, Optional ByVal UseCom As Boolean = False)

        ' With NumDec 3 and UseCom True, the result is "#,##0.000".
        Dim FmtStr As String = IIf(UseCom, "#,##0", "0")
        If NumDec > 0 Then FmtStr &= "." & StrDup(NumDec, "0")

        Return FmtStr

    End Function
#End Region

End Module
