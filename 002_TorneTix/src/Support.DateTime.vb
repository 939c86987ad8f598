#Region "Imported Namespaces"

Imports System.IO
Imports System.Net

#End Region

''' <summary>
''' Date and time helpers. Keys built with DatFmt are fixed width, so sorting them as text also
''' sorts them in time order.
''' </summary>
Public Module SupExtDateTime

    ''' <summary>
    ''' A four-digit year, then month, day, 24-hour hour, minute and second at two digits each: 14
    ''' characters in all. DateTimeFromWeb reads the page text in the same layout.
    ''' </summary>
    Public Const DatFmt As String = "yyyyMMddHHmmss"

    '-------------------------------------------------------------------------------
    'Name: DateTimeFromWeb
    '
    'OBJECTIVE: TO GET THE DATE TIME FROM A SPECIFIED WEB SITE. THE SITE OUTPUTS
    '           THE CURRENT DATE TIME IN THE HTML BODY
    'PARAMETERS: DATE TIME OBJECT BEING USED
    'RETURNS: TRUE FOR SUCCESS, FALSE IF NOT. DATE TIME SET ON SUCCESS
    '-------------------------------------------------------------------------------
    Public Function DateTimeFromWeb(ByRef CurDat As DateTime) As Boolean
        'set return value
        DateTimeFromWeb = False
        '*************************************************************************
        'OBTAIN TIME FROM THE WEB
        '*************************************************************************
        'create a web request to the site
        Try
            'init the needed variables
            Dim Url As String = "http://www.timeservice.example/datetime.aspx"
            'init with an extended timeout
            Dim WebReq As HttpWebRequest = WebRequest.Create(Url)
            ' HttpWebRequest starts with a 100000 ms timeout, so this waits up to 500000 ms, about
            ' eight minutes.
            WebReq.Timeout = WebReq.Timeout * 5
            'get a response from the web request
            Dim RespStr As String
            Using HttpRes As HttpWebResponse = WebReq.GetResponse
                Dim HttpStr As Stream = HttpRes.GetResponseStream
                'get a stream reader to read in from the stream
                Using StrRdr As New StreamReader(HttpStr, System.Text.Encoding.ASCII)
                    'get the string value from the stream. The date time value is from the body tags
                    RespStr = StrRdr.ReadToEnd
                End Using
            End Using
            'get the server date start and end points
            Dim TmpStrtInt As Integer = RespStr.IndexOf("<body>")
            ' The tags must appear in lowercase, exactly as written. If either is missing, IndexOf
            ' gives -1 and Substring throws, which the Catch turns into False. The 6 skipped is
            ' the length of "<body>".
            Dim TmpStopInt As Integer = RespStr.IndexOf("</body>")
            'get just the data between the two values and get rid of extra chars
            Dim TmpStr As String = RespStr.Substring(TmpStrtInt + 6, TmpStopInt - TmpStrtInt - 6)
            ' Once line breaks and tabs are removed, the text must start with 14 digits laid out
            ' as DatFmt. Anything after the 14th character is ignored.
            TmpStr = TmpStr.Replace(vbCrLf, "").Replace(vbTab, "").Trim
            'separate out the values
            Dim TmpYrStr As String = TmpStr.Substring(0, 4)
            ' Offsets 0, 4, 6, 8, 10 and 12 take the year (4 characters), then month, day, hour,
            ' minute and second (2 each).
            Dim TmpMthStr As String = TmpStr.Substring(4, 2)
            Dim TmpDayStr As String = TmpStr.Substring(6, 2)
            Dim TmpHrsStr As String = TmpStr.Substring(8, 2)
            Dim TmpMinStr As String = TmpStr.Substring(10, 2)
            ' The DateTime constructor below converts these strings implicitly. Non-digit text or
            ' an impossible date throws and ends in the Catch.
            Dim TmpSecStr As String = TmpStr.Substring(12, 2)
            'get the date time value
            CurDat = New DateTime(TmpYrStr, TmpMthStr, TmpDayStr, TmpHrsStr, TmpMinStr, TmpSecStr)
            'set return value
            Return True
        Catch Exp As Exception
            ' Any failure (network, timeout, missing tags, short text or a bad date) returns
            ' False, and CurDat keeps whatever the caller passed in.
            Return False
        End Try

    End Function

    '-------------------------------------------------------------------------------
    'Name: DateTimeKey
    '
    'Returns A Unique Date Time Key Value Based On Current System Date Time
    'Value. For Example "20060909221700" Would Be 2006 September 09, 10:17PM.
    'Code Adds Random Value If No Suffix Is Specified To Try To Ensure Uniqueness
    '-------------------------------------------------------------------------------
    Public Function DateTimeKey(Optional ByVal Suffix As String = Nothing) As String
        'set the time value
        DateTimeKey = DateTime.Now.ToString(DatFmt)
        'if a suffix exists add it to the date time key
        If Suffix IsNot Nothing Then
            ' The suffix is appended as given. An empty string is not Nothing, so it also
            ' suppresses the random digits.
            DateTimeKey &= Suffix
        Else
            'else add two random numbers
            Randomize(DateTime.Now.Ticks)
            ' Rnd() is below 1, so Rnd() * 9 runs from 0 to just under 9. The "0" format rounds it
            ' to one digit from 0 to 9, with 0 and 9 coming up half as often as the rest. Two keys
            ' made in the same second can still match, since the random tail has only 100
            ' combinations.
            DateTimeKey &= Format(Rnd() * 9, "0")
            Randomize(DateTime.Now.Ticks)
            DateTimeKey &= Format(Rnd() * 9, "0")
        End If

    End Function

    '-------------------------------------------------------------------------------
    'Name: DateDiffWords
    '
    'Returns The Date Difference Between Two Dates In Words Format Is:
    'nd nh nm
    'Where n Means Number Of Whatever Comes After It. d = Day(s)
    'h = Hours(s) m = Minutes(s). For Example: "0d 0h 58m"
    '-------------------------------------------------------------------------------
    Public Function DateDiffWords(ByVal DatOne As Date,
                                  ByVal DatTwo As Date,
                                  Optional ByVal ShtFmt As Boolean = False) As String

        'minutes are returned for the datediff
        'There are 1440 minutes in a day
        Dim Days As String, Hours As String, Minutes As String
        ' Holds the minutes between the dates. Math.Abs makes the order of DatOne and DatTwo
        ' irrelevant.
        Dim Tmr As Long

        'set strings depending on format
        If Not ShtFmt Then
            ' For 1500 minutes this gives "1 Day(s), 1 Hours(s), 0 Minute(s).", and the short form
            ' gives "1d 1h 0m".
            Days = " Day(s), "
            Hours = " Hours(s), "
            Minutes = " Minute(s)."
        Else
            Days = "d "
            Hours = "h "
            Minutes = "m"
        End If
        Dim RetStr As String
        'Difference in minutes with no decimal
        Tmr = Math.Abs(DateDiff("n", DatOne, DatTwo, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1))
        'build the words
        If Tmr <= 0 Then
            ' Zero minutes gives only the minutes part, "0m" or "0 Minute(s).".
            RetStr = "0" & Minutes
        Else
            RetStr = ""
            ' Days and hours appear only when nonzero after the earlier division, while minutes
            ' are always written. For example, 58 gives "58m" and 1441 gives "1d 1m".
            If Tmr >= 1440 Then RetStr = RetStr & CStr(Tmr \ 1440) & Days
            Tmr = Tmr Mod 1440
            If Tmr >= 60 Then RetStr = RetStr & CStr(Tmr \ 60) & Hours
            Tmr = Tmr Mod 60
            RetStr = RetStr & CStr(Tmr) & Minutes
        End If
        Return RetStr

    End Function

    '-------------------------------------------------------------------------------
    'Name: JulianToDateTime
    '
    'Converts JulianDataType To Date Time. Valid For Dates Above 1900
    '-------------------------------------------------------------------------------
    Public Function JulianToDateTime(ByVal JulDbl As Double) As Date

        'calculate the days base from a known date
        Dim BasDat As Date = New Date(1900, 1, 1, 0, 0, 0)
        ' An input of 2415021 returns the base date, 1900-01-01 at midnight. Each whole unit adds
        ' a day and fractions add part of a day, so smaller inputs give dates before 1900. Results
        ' outside the DateTime range make AddDays throw.
        Return BasDat.AddDays(JulDbl - 2415020 - 1)

    End Function

    '-------------------------------------------------------------------------------
    'Name: Hours2HMS
    '
    'OBJECTIVE: TO BREAK A # OF HOURS INTO HOURS, MINUTES, AND SECONDS AS A STRING
    'PARAMETERS: NUMBER AS DOUBLE
    'RETURNS: HOURS, MINUTES AND SECONDS AS A STRING
    '-------------------------------------------------------------------------------
    Public Function Hours2HMS(ByVal NumHrs As Double) As String

        ' TotalHours is truncated rather than using Hours, so spans over a day stay in hours: 25.5
        ' gives "25 Hours, 30 Minutes, 0 Seconds". Minutes and seconds are truncated, and negative
        ' input gives negative parts.
        Dim SpnTim As TimeSpan
        'build the time span object
        SpnTim = TimeSpan.FromHours(NumHrs)
        'LOGIC
        Return Math.Truncate(SpnTim.TotalHours).ToString & " Hours, " & SpnTim.Minutes.ToString & " Minutes, " & SpnTim.Seconds.ToString & " Seconds"

    End Function

    '-------------------------------------------------------------------------------
    'Name: Seconds2HMS
    '
    'OBJECTIVE: TO BREAK A # OF SECONDS INTO HOURS, MINUTES, AND SECONDS
    'PARAMETERS: NUMBER AS DOUBLE
    'RETURNS: HOURS, MINUTES AND SECONDS AS A STRING
    '-------------------------------------------------------------------------------
    Public Function Seconds2HMS(ByVal NumSec As Double) As String

        ' Same layout as Hours2HMS: 90061 seconds gives "25 Hours, 1 Minutes, 1 Seconds".
        Dim SpnTim As TimeSpan
        'build the time span object
        SpnTim = TimeSpan.FromSeconds(NumSec)
        'LOGIC
        Return Math.Truncate(SpnTim.TotalHours).ToString & " Hours, " & SpnTim.Minutes.ToString & " Minutes, " & SpnTim.Seconds.ToString & " Seconds"

    End Function

    '-------------------------------------------------------------------------------
    'Name: StringDate
    '
    'Converts A YYYYMMDD Formatted Date String Into Date Value.
    'A Default Date Is Returned If The String Is Not Eight Characters Long.
    '-------------------------------------------------------------------------------
    Public Function StringDate(ByVal CnvStr As String) As DateTime

        ' Only the length is checked. Any other length returns Nothing, which for DateTime is
        ' DateTime.MinValue, not an empty value. Eight characters that are not digits, or not a
        ' real date, make CInt or the Date constructor throw.
        Dim CnvYear As String
        Dim CnvMonth As String
        Dim CnvDate As String
        'make sure we have a string of the correct length
        If CnvStr.Length.Equals(8) Then
            'get the year, month and date
            CnvYear = CnvStr.Substring(0, 4)
            CnvMonth = CnvStr.Substring(4, 2)
            CnvDate = CnvStr.Substring(6, 2)
            'return the converted value
            Return New Date(CInt(CnvYear), CInt(CnvMonth), CInt(CnvDate))
        Else
            'return nothing for an empty date
            Return Nothing
        End If

    End Function

End Module
