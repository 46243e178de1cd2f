' Shared helpers that turn loosely typed values, such as database fields, text and nullable
' numbers, into display strings, typed numbers, dates and time spans, and back into values ready
' for a database. Most converters first call IsNull, so Nothing, DBNull, empty nullable numbers
' and anything whose text is empty are handled alike. They then check IsNumeric or IsDate and fall
' back to a neutral result: 0, "", Nothing, DBNull.Value or a string the caller supplies. Dive
' times are read as minutes held in a Double, and some text forms depend on the current culture or
' on the user's registry short-time pattern. The class holds no state.
Imports Microsoft.Win32

Namespace Alrevo.Converter
Public Class Format


    ''' <summary>
    ''' Central emptiness test used by the other converters. An empty nullable of Integer, Long,
    ''' Double, Single or Decimal counts as null, and so does any value whose ToString is "", which
    ''' means an empty string is treated exactly like Nothing or DBNull.
    ''' </summary>
    Public Shared Function IsNull(ByVal value As Object) As Boolean
        If value Is Nothing Then Return True
        If IsDBNull(value) Then Return True
        If TypeOf value Is Integer? Then Return Not DirectCast(value, Integer?).HasValue
        If TypeOf value Is Long? Then Return Not DirectCast(value, Long?).HasValue
        If TypeOf value Is Double? Then Return Not DirectCast(value, Double?).HasValue
        If TypeOf value Is Single? Then Return Not DirectCast(value, Single?).HasValue
        If TypeOf value Is Decimal? Then Return Not DirectCast(value, Decimal?).HasValue
        ' Catches empty strings and any other object that prints as nothing; a whitespace string
        ' such as " " is not null here.
        If value.ToString = "" Then Return True
        Return False
    End Function
    Public Shared Function ToNormalString(Value As Object) As String
        If IsNull(Value) Then Return ""
        Return Value.ToString
    End Function
    ''' <summary>
    ''' CInt rounds halves to even, so "2.5" gives 2 and "3.5" gives 4; missing or non-numeric input
    ''' selects index 0.
    ''' </summary>
    Public Shared Function ToListIndex(Value As Object) As Integer
        If IsNull(Value) Or Not IsNumeric(Value) Then Return 0
        Return CInt(Value)
    End Function
    Public Shared Function ToNumericString(ByVal Value As Object) As String
        If IsNull(Value) Or Not IsNumeric(Value) Then Return ""
        ' Math.Round rounds halves to even by default, so 2.5 becomes "2" and 3.5 becomes "4"; the
        ' text uses the current culture's decimal separator.
        Return Math.Round(CDbl(Value), 0).ToString()
    End Function
    Public Shared Function ToNumericString(ByVal Value As Object, Digits As Integer) As String
        If IsNull(Value) Or Not IsNumeric(Value) Then Return ""
        Return Math.Round(CDbl(Value), Digits).ToString()
    End Function
    Public Shared Function ToNumericString(ByVal Value As Object, NullString As String) As String
        If IsNull(Value) Or Not IsNumeric(Value) Then Return NullString
        ' Unlike the other overloads, this one returns the value's own text without rounding, so
        ' 2.567 stays "2.567".
        Return Value.ToString
    End Function
    Public Shared Function ToNumericString(ByVal Value As Object, Digits As Integer, NullString As String) As String
        If IsNull(Value) Or Not IsNumeric(Value) Then Return NullString
        Return Math.Round(CDbl(Value), Digits).ToString()
    End Function
    Public Shared Function ToNumericString(ByVal Value As Object, Digits As Integer, NullString As String, Unit As String) As String
        If IsNull(Value) Or Not IsNumeric(Value) Then Return NullString
        ' Example: 12.345 with Digits 1 and Unit "m" gives "12.3 m"; a missing value gives
        ' NullString with no unit appended.
        Return Math.Round(CDbl(Value), Digits).ToString() & " " & Unit
    End Function
    Public Shared Function ToNonExponentialString(ByVal Value As Object) As String
        If IsNull(Value) Or Not IsNumeric(Value) Then Return ""
        ' Going through CLng gives whole-number text without an exponent: 1E+15 as a Double would
        ' print as "1E+15", but here it becomes "1000000000000000". Fractions round half to even.
        Return CLng(Value).ToString()
    End Function

    ''' <summary>
    ''' Convert numeric string or Nothing to integer.
    ''' Null value or empty string returns 0.
    ''' Non-numeric value returns 0.
    ''' </summary>
    Public Shared Function ToNumericInt(ByVal Value As Object) As Integer
        ' CInt rounds rather than truncates, so "7.5" gives 8 and "6.5" gives 6.
        If IsNull(Value) Or Not IsNumeric(Value) Then Return 0
        Return CInt(Value)
    End Function
    Public Shared Function ToNumericSng(ByVal Value As Object) As Single
        If IsNull(Value) Or Not IsNumeric(Value) Then Return 0
        Return CSng(Value)
    End Function
    Public Shared Function ToNumericDbl(ByVal Value As Object) As Double
        If IsNull(Value) Or Not IsNumeric(Value) Then Return 0
        Return CDbl(Value)
    End Function
    Public Shared Function ToNumericLng(ByVal Value As Object) As Long
        If IsNull(Value) Or Not IsNumeric(Value) Then Return 0
        Return CLng(Value)
    End Function
    ''' <summary>
    ''' Treats Value as minutes. Short times under 5 minutes, or any time when ShowSeconds is set,
    ''' are shown with seconds: 3.5 gives "03:30", and 75 with ShowSeconds gives "1:15:00". Longer
    ''' times are rounded whole minutes: 45.4 gives "45". Zero or negative gives "0".
    ''' </summary>
    Public Shared Function ToDiveTimeString(Value As Object, Optional ShowSeconds As Boolean = False) As String
        If IsNull(Value) Or Not IsNumeric(Value) Then Return ""
        Dim MinDouble As Double = CDbl(Value)
        Dim tspMinutes As TimeSpan = TimeSpan.FromMinutes(MinDouble)
        If MinDouble <= 0 Then Return "0"
        If ((MinDouble > 0) AndAlso (MinDouble < 5)) OrElse ShowSeconds Then
            If MinDouble < 60 Then Return tspMinutes.ToString("mm\:ss")
            Return tspMinutes.ToString("h\:mm\:ss")
        End If
        Return Math.Round(CDbl(Value), 0).ToString()
    End Function
    ''' <summary>
    ''' Same rules as the overload above, but a missing, non-numeric, zero or negative value returns
    ''' NullString, and Unit is appended after a space to every other result, for example "03:30
    ''' min".
    ''' </summary>
    Public Shared Function ToDiveTimeString(Value As Object, NullString As String, Unit As String, Optional ShowSeconds As Boolean = False) As String
        If IsNull(Value) Or Not IsNumeric(Value) Then Return NullString
        Dim MinDouble As Double = CDbl(Value)
        Dim tspMinutes As TimeSpan = TimeSpan.FromMinutes(MinDouble)
        If MinDouble <= 0 Then Return NullString
        If ((MinDouble > 0) AndAlso (MinDouble < 5)) OrElse ShowSeconds Then
            If MinDouble < 60 Then Return tspMinutes.ToString("mm\:ss") + " " + Unit
            Return tspMinutes.ToString("h\:mm\:ss") + " " + Unit
        End If
        Return Math.Round(CDbl(Value), 0).ToString() + " " + Unit
    End Function
    Public Shared Function ToDateString(Value As Object) As String
        If IsNull(Value) OrElse Not IsDate(Value) Then Return ""
        ' The default Date (midnight, 1 January of year 1) is treated as no date and returns "".
        If Value = New Date() Then Return ""
        Return CDate(Value).ToShortDateString
    End Function
    Public Shared Function ToTimeString(ByVal Value As Object) As String
        'convert value "2000-01-01 20:00:00" to time string then
        '20:00
        If IsNull(Value) Or Not IsDate(Value) Then Return ""
        Return ToShortTimeString(CDate(Value))
    End Function
    ''' <summary>
    ''' Formats with the user's short-time pattern read from the registry, falling back to the
    ''' current culture's pattern, so the result follows the Windows regional settings even when the
    ''' app culture differs.
    ''' </summary>
    Public Shared Function ToShortTimeString(ByVal Value As Date) As String
        'convert value "2000-01-01 20:00:00" to time string then
        '20:00
        Dim s As String = Registry.GetValue("HKEY_CURRENT_USER\Control Panel\International", "sShortTime", System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern)
        Return Value.ToString(s)
    End Function
    Public Shared Function ToEntrytime(Value As Object) As Date?
        If IsNull(Value) Or Not IsDate(Value) Then Return Nothing
        ' Formatting to HH:mm and parsing back keeps only hours and minutes: seconds are dropped
        ' and the original date part is discarded.
        Return CDate(CDate(Value).ToString("HH:mm"))
    End Function
    Public Shared Function ToDateTimeString(Value As Object) As String
        If IsNull(Value) Or Not IsDate(Value) Then Return ""
        Return CDate(Value).ToString()
    End Function
    Public Shared Function ToBoolean(ByVal Value As Object) As Boolean
        If IsNull(Value) Then Return False
        If TypeOf Value Is Boolean Then Return CBool(Value)
        ' Accepts "1" or the exact text "True"; the comparison is case-sensitive, so "true" or
        ' "yes" give False. An Integer 1 passes through its text "1".
        If (Value.ToString = "1") OrElse (Value.ToString = Boolean.TrueString) Then Return True
        Return False
    End Function
    Public Shared Function ToBoolean(ByVal Value As String, ByVal TruePart As String) As Boolean
        If Value = TruePart Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Only a real Boolean True produces TruePart; the string "True" or the number 1 give "".
    ''' </summary>
    Public Shared Function ToBooleanString(ByVal Value As Object, ByVal TruePart As String) As String
        If IsNull(Value) Then Return ""
        If (TypeOf Value Is Boolean) Then
            If CBool(Value) Then Return TruePart
        End If
        Return ""
    End Function
    Public Shared Function ToBooleanString(ByVal Value As Object, ByVal TruePart As String, ByVal FalsePart As String) As String
        If IsNull(Value) Then Return FalsePart
        If (TypeOf Value Is Boolean) Then
            If CBool(Value) Then Return TruePart
        End If
        Return FalsePart
    End Function
    Public Shared Function ToBooleanInt(ByVal Value As Object) As Integer
        If IsNull(Value) Then Return False
        ' True gives 1 and False gives 0; any non-Boolean value gives 0.
        If TypeOf Value Is Boolean Then Return Convert.ToInt32(CBool(Value))
        Return 0
    End Function
    Public Shared Function ToBooleanInt(ByVal Value As Object, ByVal TruePart As Integer, ByVal FalsePart As Integer) As Integer
        If IsNull(Value) Then Return FalsePart
        If (TypeOf Value Is Boolean) Then
            If CBool(Value) Then Return TruePart
        End If
        Return FalsePart
    End Function
    Public Shared Function ToNothing(Value As Object) As Object
        If IsNull(Value) Then Return Nothing
        Return Value
    End Function
    Public Shared Function ToNothingOrDate(Value As Object) As Object
        If IsNull(Value) Or Not IsDate(Value) Then Return Nothing
        ' Drops the time of day, so 2000-01-01 20:00 becomes 2000-01-01 00:00.
        Return New Date(CDate(Value).Year, CDate(Value).Month, CDate(Value).Day)
    End Function
    Public Shared Function ToNothingOrTime(ByVal Value As Object) As Object
        If IsNull(Value) Or Not IsDate(Value) Then Return Nothing
        ' Round trip through the user's short-time text keeps only the time at that pattern's
        ' precision; seconds are lost if the pattern has none.
        Return CDate(ToShortTimeString(CDate(Value)))
    End Function
    Public Shared Function ToNothingOrInteger(Value As Object) As Object
        If IsNull(Value) Or Not IsNumeric(Value) Then Return Nothing
        Return CInt(Value)
    End Function
    Public Shared Function ToNothingOrSingle(Value As Object) As Object
        If IsNull(Value) Or Not IsNumeric(Value) Then Return Nothing
        Return CSng(Value)
    End Function
    Public Shared Function ToNothingOrDouble(Value As Object) As Object
        If IsNull(Value) Or Not IsNumeric(Value) Then Return Nothing
        Return CDbl(Value)
    End Function
    Public Shared Function ToDBNull(ByVal Value As Object) As Object
        ' Because IsNull treats "" as null, empty text is stored as DBNull rather than an empty
        ' string.
        If IsNull(Value) Then Return DBNull.Value
        Return Value
    End Function
    Public Shared Function ToDBNullOrDate(ByVal Value As Object) As Object
        If IsNull(Value) Or Not IsDate(Value) Then Return DBNull.Value
        Return New Date(CDate(Value).Year, CDate(Value).Month, CDate(Value).Day)
    End Function
    Public Shared Function ToDBNullOrTime(ByVal Value As Object) As Object
        If IsNull(Value) Or Not IsDate(Value) Then Return DBNull.Value
        ' Same short-time round trip as ToNothingOrTime, but failure yields DBNull.Value for a
        ' database parameter.
        Return CDate(ToShortTimeString(CDate(Value)))
    End Function
    Public Shared Function ToDBNullOrInteger(ByVal Value As Object) As Object
        If IsNull(Value) Or Not IsNumeric(Value) Then Return DBNull.Value
        Return CInt(Value)
    End Function
    Public Shared Function ToDBNullOrSingle(ByVal Value As Object) As Object
        If IsNull(Value) Or Not IsNumeric(Value) Then Return DBNull.Value
        Return CSng(Value)
    End Function
    Public Shared Function ToDBNullOrDouble(ByVal Value As Object) As Object
        If IsNull(Value) Or Not IsNumeric(Value) Then Return DBNull.Value
        Return CDbl(Value)
    End Function
    ''' <summary>
    ''' Convert Value to Database Null if Value is "" or Nothing.
    ''' Convert numeric string to Double value.
    ''' Convert time value e.g. "02:30" to Double (minutes).
    ''' </summary>
    Public Shared Function ToDBNullOrDiveTime(ByVal Value As Object) As Object
        If IsNull(Value) Then
            Return DBNull.Value
        ElseIf Value.ToString.Contains(":") Then
            ' Two parts are read as minutes:seconds and three as hours:minutes:seconds. "02:30"
            ' gives 2.5 minutes, and "1:02:30" gives 62.5. Any other count of parts leaves ts at
            ' zero, so the result is 0.
            Dim a() As String = Value.ToString.Split(":"c)
            Dim ts As TimeSpan
            If a.Length = 2 Then
                ts = New TimeSpan(0, ToNumericInt(a(0)), ToNumericInt(a(1)))
            ElseIf a.Length = 3 Then
                ts = New TimeSpan(ToNumericInt(a(0)), ToNumericInt(a(1)), ToNumericInt(a(2)))
            End If
            Return ts.TotalMinutes
        ElseIf IsNumeric(Value) Then
            Return CDbl(Value)
        End If
        Return DBNull.Value
    End Function
    Public Shared Function ToDBNullOrDoubleNoZero(ByVal Value As Object) As Object
        ' Zero also maps to DBNull. The late-bound comparison converts numeric text, so "0" and
        ' "0.0" both give DBNull.Value.
        If IsNull(Value) OrElse Not IsNumeric(Value) OrElse Value = 0.0 Then Return DBNull.Value
        Return CDbl(Value)
    End Function
    Public Shared Function ToNULLStringOrValue(ByVal Value As Object, ToPeriod As Boolean) As String
        ' Produces literal text: missing values become the word NULL. With ToPeriod the number is
        ' rounded to 4 decimals and forced to a period separator, so 1.234567 gives "1.2346" under
        ' any culture.
        If IsNull(Value) Or Not IsNumeric(Value) Then Return "NULL"
        If ToPeriod Then Return CommaToPeriod(Math.Round(CDbl(Value), 4))
        Return Value.ToString
    End Function

    Public Shared Function ToSurfaceInterval(TimeSp As TimeSpan) As String
        If TimeSp.Ticks <= 0 Then Return ""
        ' Uses the floor of TotalHours so intervals beyond a day keep counting hours: 26 h 5 min
        ' gives "26:05". Zero or negative gives "".
        Return Math.Floor(TimeSp.TotalHours).ToString("00") + ":" + TimeSp.Minutes.ToString("00")
    End Function
    Public Shared Function ToSurfaceInterval(d As Date) As String
        ' Only the hour and minute are used. The default Date counts as no interval and gives "".
        If d = Nothing Then Return ""
        Return d.Hour.ToString("00") + ":" + d.Minute.ToString("00")
    End Function
    Public Shared Function ToSurfaceInterval(SurfInt As String) As TimeSpan
        Dim ts As TimeSpan
        If TimeSpan.TryParse(SurfInt, ts) Then
            Return ts
        Else
            ' Returning Nothing from a TimeSpan function yields TimeSpan.Zero, so unparseable text
            ' reads as a zero interval.
            Return Nothing
        End If
    End Function
    Public Shared Function ToTimeSpan(Value As Object) As TimeSpan
        Dim strValue As String = ToNormalString(Value)
        If strValue <> "" Then
            If strValue.Contains(":") Then
                Dim a() As String = strValue.Split(":"c)
                ' Colon text is read as hours:minutes and any further parts are ignored: "1:30"
                ' gives 1 h 30 min, and "5:" gives 5 h because an empty part converts to 0.
                Return New TimeSpan(ToNumericInt(a(0)), ToNumericInt(a(1)), 0)
            ElseIf IsNumeric(strValue) Then
                ' Plain numbers are minutes: "90" gives 1 h 30 min.
                Return TimeSpan.FromMinutes(CDbl(strValue))
            Else
                Dim m As TimeSpan
                If TimeSpan.TryParse(strValue, m) Then Return m
            End If
        End If
        ' Empty or unparseable input ends here as TimeSpan.Zero.
        Return Nothing

    End Function
    '-------------Comma / Dot -----------------

    'Comma is not alwayss local comma.
    'E.g.: German user with English Windows has
    'comma (default) and dot (alternative).
    Public Shared Function ToComma(Value As Object) As Double
        Return ToComma(Value, 0)
    End Function
    ''' <summary>
    ''' Both ',' and '.' are replaced by the current culture's decimal separator before parsing, so
    ''' "2.5" and "2,5" both give 2.5 whichever separator the user typed. Empty or unparseable input
    ''' gives ErrorValue.
    ''' </summary>
    Public Shared Function ToComma(Value As Object, ErrorValue As Double) As Double
        Dim nfi As Globalization.NumberFormatInfo = Globalization.NumberFormatInfo.CurrentInfo
        If Format.IsNull(Value) Then
            Return ErrorValue
        Else
            Dim s As String = Value.ToString.Replace(",", nfi.NumberDecimalSeparator)
            s = s.ToString.Replace(".", nfi.NumberDecimalSeparator) ' A little crude, but who uses more than 2 separators?
            If IsNumeric(s) Then Return CDbl(s)
        End If
        Return ErrorValue
    End Function
    ''' <summary>
    ''' Same separator normalisation as ToComma but returns the text without checking that it is
    ''' numeric; missing input gives "".
    ''' </summary>
    Public Shared Function ToCommaString(Value As Object) As String
        Dim nfi As Globalization.NumberFormatInfo = Globalization.NumberFormatInfo.CurrentInfo
        If Format.IsNull(Value) Then
            Return ""
        Else
            Dim s As String = Value.ToString.Replace(",", nfi.NumberDecimalSeparator)
            s = s.ToString.Replace(".", nfi.NumberDecimalSeparator) ' A little crude, but who uses more than 2 separators?
            Return s
        End If

    End Function
    Public Shared Function CommaToPeriod(Value As Double) As String
        Dim nfi As Globalization.NumberFormatInfo = Globalization.NumberFormatInfo.CurrentInfo
        ' Double.ToString uses the current culture, so a German system prints "2,5", and this
        ' replaces the separator to give "2.5".
        Return Value.ToString.Replace(nfi.NumberDecimalSeparator, ".")
    End Function
    Public Shared Function CommaToPeriod(Value As String) As String
        Dim nfi As Globalization.NumberFormatInfo = Globalization.NumberFormatInfo.CurrentInfo
        Return Value.Replace(nfi.NumberDecimalSeparator, ".")
    End Function
    ''' <summary>
    ''' Lowercases the text, then capitalises the first character and every character after a space:
    ''' "hello WORLD" gives "Hello World". An empty or null string throws inside the Try and returns
    ''' "".
    ''' </summary>
    Public Shared Function FormatText(TextStr As String) As String
        Try
            TextStr = TextStr.ToLower
            TextStr = TextStr.Substring(0, 1).ToUpper + TextStr.Substring(1)
            For i As Integer = 1 To TextStr.Length - 1
                If TextStr.Substring(i - 1, 1) = " " Then
                    TextStr = TextStr.Substring(0, i) + TextStr.Substring(i, 1).ToUpper + TextStr.Substring(i + 1)
                End If
            Next
            Return TextStr
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Capitalises the first letter and puts a space before every upper-case letter: "diveSite"
    ''' gives "Dive Site". Null is returned unchanged, and a single character is upper-cased.
    ''' </summary>
    Public Shared Function CamelCaseToProperCase(ByVal the_string As String) As String
        If the_string Is Nothing _
        Then Return the_string

        If the_string.Length < 2 _
        Then Return the_string.ToUpper()

        ' Place a space before each capital letter.
        Dim result As String = the_string.Substring(0, 1).ToUpper()
        For i As Integer = 1 To the_string.Length - 1
            If Char.IsUpper(the_string(i)) Then result &= " "
            result &= the_string(i)
        Next i

        Return result
    End Function
    Public Shared Function ToDateWithoutTime(Value As Date) As Date
        Return New Date(Value.Year, Value.Month, Value.Day)
    End Function
    ''' <summary>
    ''' Keeps the date of Divedate and replaces its time of day with Entrytime's. A missing or
    ''' non-date Entrytime returns Divedate unchanged, including its own time.
    ''' </summary>
    Public Shared Function CombineDateTime(Divedate As Date, Entrytime As Object) As Date
        Dim ts As TimeSpan
        If IsNull(Entrytime) OrElse Not IsDate(Entrytime) Then Return Divedate
        ' In a custom format string ':' becomes the culture's time separator, so on systems using
        ' '.' this text may not parse; the next two attempts cover that case.
        If TimeSpan.TryParse(CDate(Entrytime).ToString("HH:mm"), ts) Then Return Divedate.Date.Add(ts)
        If TimeSpan.TryParse(Format.ToShortTimeString(CDate(Entrytime)), ts) Then Return Divedate.Date.Add(ts)
        ' Last attempt: converts text such as "20.15" into "20:15" before parsing.
        If TimeSpan.TryParse(Format.ToNormalString(Entrytime).Replace(".", ":"), ts) Then Return Divedate.Date.Add(ts)
        Return Divedate
    End Function
    Public Shared Function CombineDateTime(Divedate As Object, Entrytime As Object) As Date
        Return CombineDateTime(Format.ToNormalString(Divedate), Entrytime)
    End Function
    Public Shared Function CombineDateTime(Divedate As String, Entrytime As Object) As Date
        Dim dt As Date
        ' An unparseable dive date falls back to today's date combined with the entry time.
        If Not Date.TryParse(Divedate, dt) Then Return CombineDateTime(Now, Entrytime)
        Return CombineDateTime(dt, Entrytime)
    End Function
    Public Shared Function CombineNames(ByVal Firstname As Object, ByVal Lastname As Object) As String
        ' Each part is first normalised, so Nothing or DBNull reaches BuddyToString as "".
        Return Alrevo.Logbook.Buddy.BuddyToString(Format.ToNormalString(Firstname), Format.ToNormalString(Lastname))
    End Function
    ''' <summary>
    ''' Appends sUnit only when s1 has text: ("5", "m") gives "5m", while ("", "m") gives "".
    ''' </summary>
    Public Shared Function CombineStrings(ByVal s1 As String, ByVal sUnit As String) As String
        CombineStrings = s1
        If Not String.IsNullOrEmpty(s1) Then
            CombineStrings = CombineStrings & sUnit
        End If
    End Function
    Public Shared Function CombineStrings(ByVal s1 As String, ByVal sep1 As String, ByVal s2 As String) As String
        Return CombineStrings(s1, sep1, s2, "")
    End Function
    ''' <summary>
    ''' sep1 goes between the two strings and sep2 after them, but only when both are non-empty:
    ''' ("a", ", ", "b", ";") gives "a, b;", and ("", ", ", "b", ";") gives "b".
    ''' </summary>
    Public Shared Function CombineStrings(ByVal s1 As String, ByVal sep1 As String, ByVal s2 As String, ByVal sep2 As String) As String
        CombineStrings = s1
        If Not String.IsNullOrEmpty(s1) AndAlso Not String.IsNullOrEmpty(s2) Then
            CombineStrings = CombineStrings & sep1
        End If
        CombineStrings = CombineStrings & s2
        If Not String.IsNullOrEmpty(s1) AndAlso Not String.IsNullOrEmpty(s2) Then
            CombineStrings = CombineStrings & sep2
        End If
    End Function


    ''' <summary>
    ''' The sign is inverted on output: an offset of minus 5 h 30 min gives "UTC+05:30", and plus 2
    ''' h gives "UTC-02:00". Only the Hours and Minutes components are printed.
    ''' </summary>
    Public Shared Function ToTimeZoneString(TimeSp As TimeSpan) As String
        If TimeSp.Ticks = 0 Then Return "UTC"
        Dim s As String = "UTC"
        If TimeSp.Ticks < 0 Then
            TimeSp = TimeSp.Negate
            s = s + "+" + TimeSp.Hours.ToString("00") + ":" + TimeSp.Minutes.ToString("00")
        ElseIf TimeSp.Ticks > 0 Then
            s = s + "-" + TimeSp.Hours.ToString("00") + ":" + TimeSp.Minutes.ToString("00")
        End If
        Return s
    End Function
    Public Shared Function ToTimeZoneString(Value As Object) As String
        If IsNull(Value) Then Return ""
        If Value.ToString = "UTC" OrElse Value.ToString = "GMT" Then Return Value.ToString
        If Value.ToString.StartsWith("UTC") Then
            ' TrimStart removes any leading 'U', 'T', 'C' or '+' characters. "UTC+2" becomes "2",
            ' which is padded to "2:00", parsed as 2 h, negated, and printed as "UTC+02:00".
            ' "UTC-3" keeps its minus sign and ends as "UTC-03:00".
            Dim s As String = Value.ToString.TrimStart("UTC+".ToCharArray)
            If Not s.Contains(":") Then s = s & ":00"
            Try
                s = Format.ToTimeZoneString(TimeSpan.Parse(s).Negate)
            Catch ex As Exception
                s = ""
            End Try
            Return s
        ElseIf Value.ToString.StartsWith("GMT") Then
            ' Same handling as the UTC branch, trimming leading 'G', 'M', 'T' or '+' characters.
            Dim s As String = Value.ToString.TrimStart("GMT+".ToCharArray)
            If Not s.Contains(":") Then s = s & ":00"
            Try
                s = Format.ToTimeZoneString(TimeSpan.Parse(s).Negate)
            Catch ex As Exception
                s = ""
            End Try
            Return s
        ElseIf IsNumeric(Value) Then
            Try
                Dim i As Double = CDbl(Value)
                ' Numbers with a magnitude above 15 are taken as seconds and smaller ones as
                ' hours: 7200 and 2 both become 2 h, negated, giving "UTC-02:00".
                If Math.Abs(i) > 15 Then Return ToTimeZoneString(TimeSpan.FromSeconds(i).Negate) ' Old Format was Secs
                Return Format.ToTimeZoneString(TimeSpan.FromHours(i).Negate)
            Catch ex As Exception
                Return ""
            End Try
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Converts "UTC…" or "GMT…" text to an offset in seconds: "UTC+2" gives 7200, "UTC-1:30" gives
    ''' -5400, and "UTC" or "GMT" alone gives 0. Plain numbers or unparseable text give
    ''' DBNull.Value.
    ''' </summary>
    Public Shared Function ToDBNullOrTimeZone(Value As Object) As Object
        Dim o As String = Format.ToNormalString(Value)
        If o = "UTC" OrElse o = "GMT" Then
            Return 0
        ElseIf o.StartsWith("UTC") Then
            o = o.TrimStart("UTC+".ToCharArray)
            If Not o.Contains(":") Then o = o & ":00"
            Try
                Return TimeSpan.Parse(o).TotalSeconds
            Catch ex As Exception
                Return DBNull.Value
            End Try
        ElseIf o.StartsWith("GMT") Then
            o = o.TrimStart("GMT+".ToCharArray)
            If Not o.Contains(":") Then o = o & ":00"
            Try
                Return TimeSpan.Parse(o).TotalSeconds
            Catch ex As Exception
                Return DBNull.Value
            End Try
        Else
            Return DBNull.Value
        End If
    End Function

    Public Shared Function ToDateOrNow(Value As Object) As DateTime
        If IsNull(Value) Or Not IsDate(Value) Then Return DateTime.Now
        Return CDate(Value)
    End Function
    Public Shared Function ToDateOrUtcNow(Value As Object) As DateTime
        If IsNull(Value) Or Not IsDate(Value) Then Return DateTime.UtcNow
        Return CDate(Value)
    End Function
    Public Shared Function ToDateOrEmptyDate(Value As Object) As DateTime
        ' Missing or invalid input gives the default Date, which ToDateString in turn shows as "".
        If IsNull(Value) Or Not IsDate(Value) Then Return New Date()
        Return CDate(Value)
    End Function
    Public Shared Function ToValueOrDefault(Value As Object, DefaultValue As Object) As Object
        If IsNull(Value) Then Return DefaultValue
        Return Value
    End Function
    Public Shared Function AddUnitString(ByVal Label As String, ByVal UnitString As String) As String
        If UnitString = "" Then Return Label
        ' Places the unit before the last colon, so "Depth:" with "m" gives "Depth [m]:"; without
        ' a colon it is appended: "Depth [m]". An empty unit leaves the label unchanged.
        If Label.Contains(":") Then Return Label.Insert(Label.LastIndexOf(":"), " [" + UnitString + "]")
        Return Label + " [" + UnitString + "]"
    End Function
    Public Shared Function BooleanToVisibility(Value As Boolean) As System.Windows.Visibility
        If Value Then Return System.Windows.Visibility.Visible
        ' False maps to Collapsed rather than Hidden, so the element takes no layout space.
        Return System.Windows.Visibility.Collapsed
    End Function
    Public Shared Function VisibilityToBoolean(Value As System.Windows.Visibility) As Boolean
        ' Both Hidden and Collapsed map to False.
        If Value = System.Windows.Visibility.Visible Then Return True
        Return False
    End Function
End Class
End Namespace
