Option Strict On
Option Explicit On
Option Infer Off

Imports System.Globalization
Imports System.Math

Namespace aiLibrary
''' <summary>
''' Scientific Unit Formatting.
''' </summary>
Public Class UnitsFormatter
    'Constants
    'The constants OneMinute, OneHour, OneDay, etc. are used to divide SI values 
    'to get units of those respective quantities.
    'Note that OneMinute refers to a minute quantity, not minutes per second.

    Public Enum SI_Prefix
        ''' <summary>
        ''' Each value is the code point of the prefix character, so GetMetricPrefix can turn it
        ''' back with ChrW. None is 0 and has no character.
        ''' </summary>
        Tera = AscW("T"c)
        Giga = AscW("G"c)
        Mega = AscW("M"c)
        Kilo = AscW("k"c)
        None = 0
        Milli = AscW("m"c)
        Micro = AscW("µ"c)
        Nano = AscW("n"c)
        Pico = AscW("p"c)
        Femto = AscW("f"c)
    End Enum

    'Time constants
    Public Const OneSecond As Double = 1
    Public Const OneMinute As Double = 60
    ''' <summary>
    ''' All constants are in seconds. OneMonth is a flat 30 days.
    ''' </summary>
    Public Const OneHour As Double = 60 * 60
    Public Const OneDay As Double = 24 * 60 * 60
    Public Const OneWeek As Double = 7 * 24 * 60 * 60
    Public Const OneMonth As Double = 30 * 24 * 60 * 60
    ''' <summary>
    ''' Uses the Gregorian average year of 365.2425 days, which is 31,556,952 s.
    ''' </summary>
    Public Const OneYear As Double = 365.2425 * 24 * 60 * 60

 
    ''' <summary>
    ''' Converts a value to dB
    ''' </summary>
    ''' <param name="X">Input value</param>
    ''' <returns>X expressed in dB</returns>
    ''' <remarks></remarks>
    Shared Function ToDB(ByVal X As Double) As Double
        ' Zero and negative inputs return -1000 instead of the -Infinity or NaN that Log10 would
        ' give.
        If X <= 0 Then Return -1000

        ' This is an amplitude ratio, so 10 gives 20 dB and 2 gives about 6.02 dB.
        Return 20 * Log10(X)
    End Function

    Sub test()

    End Sub

    ''' <summary>
    ''' Formats a value as a string in the given culture, to the given number of significant figures.
    ''' </summary>
    ''' <param name="Number">Value to format, f/x 0.000325</param>
    ''' <param name="SigFigs">Number of significant figures to format to, f/x 3.</param>
    ''' <param name="MaxDigits">Maximum number of decimal places, default 7.</param>
    ''' <param name="TrimTrailingZeros">When true removes trailing 0's.</param>
    ''' <returns>A string representation of the number to the given number of significant figures.</returns>
    ''' <remarks>Examples:
    ''' 0.12, SigFigs=2 returns "0.12"
    ''' 1.2, SigFigs=2 returns "1.2"
    ''' 0.000325, SigFigs=3 returns "0.000325"
    ''' 0.1234 with SigFigs=4 and MaxDigits=2, returns "0.12" (MaxDigits overrides SigFigs)
    ''' 1.10000,SigFigs=4, MaxDigits=5, TrimTrailingZeros=true returns "1.1"
    ''' 1.10000,SigFigs=3, MaxDigits=2, DoNotTrimTrailingZeros returns "1.10"
    ''' 0.0     returns "0"
    ''' </remarks>
    Public Shared Function FormatSigFigs(ByVal Number As Double, ByVal Culture As CultureInfo, Optional ByVal SigFigs As Integer = 3, Optional ByVal MaxDigits As Integer = 7, Optional ByVal TrimTrailingZeros As Boolean = True) As String
        ' Returned before Log10 is reached, since Log10(0) is -Infinity. Trim options do not apply
        ' here.
        If Number = 0 Then Return "0"

        ' The number of digits to the left of the decimal
        Dim IntegerPart As Double = Round(Abs(Number))
        Dim IntegerPartText As String = IntegerPart.ToString("0", Culture)
        ' N counts the integer-part digits, for example 123.4 gives N = 3 and 0.5 gives N = 1.
        Dim N As Integer = IntegerPartText.Length

        'Number has at least sig figs, suppress fraction
        If N >= SigFigs Then Return Number.ToString("0", Culture)


        ' This computes how many places the decimal point has to be after the
        ' first significant digit
        Dim Exponent As Integer = CInt(Math.Floor(Math.Log10(Math.Abs(Number))))
        ' For values of 1 or more, the decimals fill the sig figs left after the integer part:
        ' 1.234 with SigFigs 3 gives 2 decimals, "1.23".
        Dim digits As Long = SigFigs - N
        ' Below 1, leading zeros count as decimals. 0.000325 with SigFigs 3 gives 4 - 1 + 3 = 6
        ' decimals, "0.000325".
        If Exponent < 0 Then
            ' Special case for 0.00123456789; had an extra digit
            digits = -Exponent - 1 + SigFigs
        End If

        ' The MaxDigits cap beats SigFigs. 0.1234 with SigFigs 4 would need 4 decimals, is capped
        ' to 2, and gives "0.12".
        If digits > MaxDigits Then
            digits = MaxDigits
        End If

        Dim Result As String = Number.ToString("0." & StrDup(CInt(digits), "0"c), Culture)

        ' Without trimming, the zero padding from the format string stays, so 1.1 with 2 decimals
        ' gives "1.10".
        If Not TrimTrailingZeros Then Return Result

        ' Trim any trailing zeros
        Dim i As Integer = Result.IndexOf(".")
        ' No decimal part and no trailing zeros
        If i < 0 Then Return Result
        ' Reached only when the text contains a period, so a whole number such as "120" keeps its
        ' zeros. "1.100" becomes "1.1" and "2.000" becomes "2".
        Result = Result.TrimEnd("0"c).TrimEnd("."c)

        Return Result
    End Function

    ''' <summary>
    ''' Formats as a number in Invariant Culture (with , . conventions)
    ''' </summary>
    ''' <param name="Number">Value to format, f/x 0.000325</param>
    ''' <param name="SigFigs">Number of significant figures to format to, f/x 3.</param>
    ''' <param name="MaxDigits">Maximum number of decimal places, default 7.</param>
    ''' <param name="TrimTrailingZeros">When true removes trailing 0's.</param>
    ''' <returns>A string representation of the number to the given number of significant figures.</returns>
    ''' <remarks></remarks>
    Public Shared Function FormatSigFigs(ByVal Number As Double, Optional ByVal SigFigs As Integer = 3, Optional ByVal MaxDigits As Integer = 7, Optional ByVal TrimTrailingZeros As Boolean = True) As String
        Return FormatSigFigs(Number, System.Globalization.CultureInfo.InvariantCulture, SigFigs, MaxDigits, TrimTrailingZeros)
    End Function

    ''' <summary>
    ''' Returns a one-character representation of the given prefix, or "" for no prefix or invalid prefix.
    ''' </summary>
    ''' <param name="Prefix">Prefix to return character for. f/ex "M" for Mega</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetMetricPrefix(ByVal Prefix As SI_Prefix) As String
        ' None is 0, which is not a prefix character, so it maps to "".
        If Prefix = SI_Prefix.None Then Return ""
        Return ChrW(Prefix)
    End Function

    ''' <summary>
    ''' Given a raw value in units, converts to a metric representation, scaling if appropriate, choosing the SI prefix best suited to representing the value.  
    ''' 1500   returns value of 1.5 and prefix of SI_Prefix.Kilo
    ''' 0.5 returns value of 500 and prefix of SI_Prefix.Milli
    ''' </summary>
    ''' <param name="Value">Value to scale.</param>
    ''' <param name="Prefix">The chosen SI Prefix</param>
    ''' <returns>Scaled value</returns>
    ''' <remarks></remarks>
    Public Shared Function ScaleToMetric(ByVal Value As Double, ByRef Prefix As SI_Prefix) As Double
        Dim IsNegative As Boolean = Value < 0
        Dim AbsValue As Double = Abs(Value)
        ' The exponent is taken from the magnitude, so negative values pick the same prefix as
        ' positive ones. Scaling Value itself keeps the sign.
        Dim Exponent As Double = Floor(Log10(AbsValue))

        ' Prefix is assigned only when a branch matches. For exponents below -12, or for zero or
        ' NaN, Value is returned unscaled and Prefix keeps its incoming value. Only Giga through
        ' Pico are ever chosen, so 5e12 gives 5000 with Giga.
        If Exponent >= 9 Then
            Value /= 1000000000
            Prefix = SI_Prefix.Giga
        ElseIf Exponent >= 6 Then
            Value /= 1000000
            Prefix = SI_Prefix.Mega
        ElseIf Exponent >= 3 Then
            ' For example, 1500 has exponent 3 and gives 1.5 with Kilo.
            Value /= 1000
            Prefix = SI_Prefix.Kilo
        ElseIf Exponent >= 0 Then
            Prefix = SI_Prefix.None
        ElseIf Exponent >= -3 Then
            ' For example, 0.5 has exponent -1 and gives 500 with Milli.
            Value *= 1000
            Prefix = SI_Prefix.Milli
        ElseIf Exponent >= -6 Then

            Value *= 1000000
            Prefix = SI_Prefix.Micro
        ElseIf Exponent >= -9 Then
            Value *= 1000000000
            Prefix = SI_Prefix.Nano
        ElseIf Exponent >= -12 Then
            Value *= 1000000000000
            Prefix = SI_Prefix.Pico
        End If

        Return Value

    End Function

    ''' <summary>
    ''' Formats a number to the given number of sig figs, assuming Units such as "Hz".
    ''' </summary>
    ''' <param name="Value">Value to format</param>
    ''' <param name="Units">Units to use.</param>
    ''' <param name="SigFigs">Number of sig figs to use, 3 for 1.23, 4 for 1.234. </param>
    ''' <param name="MaxDigits">Maximum number of digits after decimal point, also restricts sig figs.</param>
    ''' <param name="TrimTrailingZeros">When TRUE, removes trailing zeros, false leaves them in.  default=TRUE</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Examples:
    ''' FormatEngineering(1240,"W") returns 1.24 kW.
    ''' Negative values are represented with an "-"
    ''' Binary MegaByte and KiloByte are big traps for the unaware engineer. Mega means 1,000,000.  Binary Megabytes are actually 1,048,576 bytes.  Take care you don't use Binary Megabytes SI Mega.
    ''' FormatEngineering(3,"s") returns "3 s", NOT "3.00 s"
    ''' </remarks>
    Public Shared Function FormatEngineering(ByVal Value As Double, ByVal Units As String, ByVal Culture As CultureInfo, Optional ByVal SigFigs As Integer = 3, Optional ByVal MaxDigits As Integer = 7, Optional ByVal TrimTrailingZeros As Boolean = True) As String

        If Value = 0 Then
            ' Zero skips scaling, because its exponent would be -Infinity, and is printed without
            ' a prefix.
            Return FormatSigFigs(Value, Culture, SigFigs, MaxDigits, TrimTrailingZeros) & " " & Units
        End If

        ' Starting at None means values that match no scaling branch print with no prefix.
        Dim Prefix As SI_Prefix = SI_Prefix.None
        Dim ScaledValue As Double = ScaleToMetric(Value, Prefix)
        ' For example, 1240 with "W" scales to 1.24 with Kilo and gives "1.24 kW".
        Return FormatSigFigs(ScaledValue, Culture, SigFigs, MaxDigits, TrimTrailingZeros) & " " & GetMetricPrefix(Prefix) & Units
    End Function

    ''' <summary>
    ''' Formats a number to the given number of sig figs, assuming Units such as "Hz".
    ''' Examples:
    ''' FormatEngineering(1240,"W") returns 1.24 kW.
    ''' Negative values are represented with an "-"
    ''' Binary MegaByte and KiloByte are big traps for the unaware engineer. Mega means 1,000,000.  Binary Megabytes are actually 1,048,576 bytes.  Take care you don't use Binary Megabytes SI Mega.
    ''' FormatEngineering(3,"s") returns "3 s", NOT "3.00 s"
    ''' </summary>
    ''' <param name="Value">Value to format</param>
    ''' <param name="Units">Units to use.</param>
    ''' <param name="SigFigs">Number of sig figs to use, 3 for 1.23, 4 for 1.234. </param>
    ''' <param name="MaxDigits">Maximum number of digits after decimal point, also restricts sig figs.</param>
    ''' <param name="TrimTrailingZeros">When TRUE, removes trailing zeros, false leaves them in.  default=TRUE</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function FormatEngineering(ByVal Value As Double, ByVal Units As String, Optional ByVal SigFigs As Integer = 3, Optional ByVal MaxDigits As Integer = 7, Optional ByVal TrimTrailingZeros As Boolean = True) As String
        Return FormatEngineering(Value, Units, CultureInfo.InvariantCulture, SigFigs, MaxDigits, TrimTrailingZeros)
    End Function

    ''' <summary>
    ''' Formats TimeInSeconds as Stopwatchtype alignment, such as for 2.5 hours, "2:30:00"
    ''' </summary>
    ''' <param name="TimeInSeconds">Time to format</param>
    ''' <param name="DontSuppressLeadingZeros">When true always displays leading terms, when false starts from first nonzero term.</param>
    ''' <param name="NumSubSecondDigits">For subsecond measurements.  On the stopwatch.  00 places two zeros after the decimal.</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Examples:
    ''' SecondsToTimeString(90.234,False,2) returns 1:30.23
    ''' SecondsToTimeString(3600, False) returns 1:00:00
    ''' SecondsToTimeString(65,FALSE, 4) returns 1:05.0000
    ''' SecondsToTimeString(0) returns 0
    ''' SecondsToTimeString(86400) returns 1:00:00:00  (One day)
    ''' </remarks>
    Public Shared Function SecondsToTimeString(ByVal TimeInSeconds As Double, Optional ByVal DontSuppressLeadingZeros As Boolean = False, Optional ByVal NumSubSecondDigits As Integer = 0) As String
        ' Terms hold days, hours and minutes. There is no larger term, so 100 days gives
        ' "100:00:00:00".
        Dim Result As String = "", Terms(2) As Integer
        Dim IsNegative As Boolean = TimeInSeconds < 0
        ' Terms are built from the magnitude, and the sign is added back only at the end. It is
        ' rounded to the digits shown first, so 119.7 with no sub-second digits gives "2:00".
        Dim Time As Double = Round(Abs(TimeInSeconds), NumSubSecondDigits, MidpointRounding.AwayFromZero)

        'Get largest terms first
        Terms(0) = CInt(Floor(Time / OneDay))
        ' Each subtraction leaves the remainder below the next unit, so after minutes Time holds
        ' the seconds below 60, including the fraction.
        Time -= Terms(0) * OneDay
        Terms(1) = CInt(Floor(Time / OneHour))
        Time -= Terms(1) * OneHour
        Terms(2) = CInt(Floor(Time / OneMinute))
        Time -= Terms(2) * OneMinute

        Dim Significance As Boolean = False

        For Digit As Integer = 0 To 2
            ' Once any term prints, every later term prints even if zero. 3600 gives terms 0, 1, 0
            ' and prints "1:00:" followed by the seconds.
            If Significance Or Terms(Digit) > 0 Or DontSuppressLeadingZeros Then
                If Significance Then
                    ' Terms after the first are padded to two digits, while the leading term is
                    ' not.
                    Result &= Right("00" & Terms(Digit).ToString("00"), 2) & ":"
                Else
                    Result &= Terms(Digit).ToString("0") & ":"
                End If
                Significance = True
            End If
        Next

        Dim FormatString As String = ""
        ' Seconds are padded to two digits only after a leading term. 65 gives "1:05", but 5 alone
        ' gives "5".
        If DontSuppressLeadingZeros Or Significance Then
            If NumSubSecondDigits > 0 Then
                FormatString = "00." & StrDup(NumSubSecondDigits, "0"c)
            Else
                FormatString = "00"
            End If
        Else
            If NumSubSecondDigits > 0 Then FormatString = "0." & StrDup(NumSubSecondDigits, "0"c) Else FormatString = "0"
        End If

        Result &= Time.ToString(FormatString)

        If IsNegative Then Return "-" & Result
        Return Result
    End Function


    ''' <summary>
    ''' Formats a number of seconds as a friendly string
    ''' </summary>
    ''' <param name="TimeInSeconds">Time to display.</param>
    ''' <param name="NumSubSecondDigits">Number of subsecond digits.</param>
    ''' <param name="OmitZeroTerms">When TRUE, zero terms are omitted, when FALSE included.</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Examples:
    ''' SecondsToFriendlyTimeString(0) returns "0s"
    ''' </remarks>
    Public Shared Function SecondsToFriendlyTimeString(ByVal TimeInSeconds As Double, Optional ByVal NumSubSecondDigits As Integer = 0, Optional ByVal UseFullNames As Boolean = False, Optional ByVal OmitZeroTerms As Boolean = True, Optional ByVal Spaces As Integer = 1) As String
        ' Terms hold years, days, hours, minutes, seconds, milliseconds and microseconds. Years
        ' use OneYear, and there are no weeks or months.
        Dim Result As String = "", Terms(6) As Long
        Dim Significance As Boolean

        If TimeInSeconds = 0 Then Return "0s"

        Dim IsNegative As Boolean = TimeInSeconds < 0

        Dim Time As Double = Abs(TimeInSeconds)

        'Get largest terms first
        Terms(0) = CInt(Floor(Time / OneYear))
        Time -= Terms(0) * OneYear
        Terms(1) = CInt(Floor(Time / OneDay))
        Time -= Terms(1) * OneDay
        Terms(2) = CInt(Floor(Time / OneHour))
        Time -= Terms(2) * OneHour
        Terms(3) = CInt(Floor(Time / OneMinute))
        Time -= Terms(3) * OneMinute

        Terms(4) = CInt(Floor(Time))
        ' The fractional second splits into whole milliseconds and the remaining microseconds.
        ' 0.0012346 gives 1 ms and 235 µs.
        Terms(5) = CInt((Time - Floor(Time)) * 1000) 'Milliseconds
        Terms(6) = CInt((Time - Floor(Time) - (Terms(5) / 1000)) * 1000 * 1000) ' Microseconds

        For Digit As Integer = 0 To 6
            ' Not binds before And, and And before Or. A term prints when it is nonzero, or when
            ' OmitZeroTerms is False and a larger term has already printed.
            If Terms(Digit) <> 0 Or Not OmitZeroTerms And Significance Then

                Select Case Digit
                    ' Full names become plural only when the count exceeds 1.
                    Case 0 : Result &= Terms(Digit).ToString() & CStr(IIf(UseFullNames, CStr(IIf(Terms(Digit) > 1, " years", " year")), "y"))
                    Case 1 : Result &= Terms(Digit).ToString() & CStr(IIf(UseFullNames, CStr(IIf(Terms(Digit) > 1, " days", " day")), "d"))
                    Case 2 : Result &= Terms(Digit).ToString() & CStr(IIf(UseFullNames, CStr(IIf(Terms(Digit) > 1, " hours", " hour")), "h"))
                    Case 3 : Result &= Terms(Digit).ToString() & CStr(IIf(UseFullNames, CStr(IIf(Terms(Digit) > 1, " minutes", " minute")), "m"))
                    Case (4)
                        ' With 1 or 2 sub-second digits, the seconds are printed as a decimal and
                        ' the loop ends, so no ms or µs term follows. 90.234 with 2 digits gives
                        ' "1m 30.23s".
                        If NumSubSecondDigits > 0 And NumSubSecondDigits < 3 Then
                            Result &= Time.ToString("0." & StrDup(NumSubSecondDigits, "0"c)) & CStr(IIf(UseFullNames, " seconds", "s"))
                            Exit For
                        End If
                        Result &= Terms(Digit).ToString() & CStr(IIf(UseFullNames, CStr(IIf(Terms(Digit) > 1, " seconds", " second")), "s"))
                        ' With no sub-second digits, seconds are the last term printed.
                        If NumSubSecondDigits <= 0 Then Exit For
                    Case 5   '1E-3  ms milli
                        ' After a larger term has printed, milliseconds appear only when
                        ' sub-second digits are requested.
                        If Significance And NumSubSecondDigits <= 0 Then Exit For
                        ' Below 6 digits, the microseconds become a fraction of the milliseconds
                        ' with NumSubSecondDigits - 3 decimals. With 4 digits, 1 ms and 235 µs
                        ' print as "1.2 ms".
                        If NumSubSecondDigits < 6 Then
                            Dim ShortTime As Double = Terms(Digit) + (Terms(Digit + 1) / 1000)
                            Result &= ShortTime.ToString("0." & StrDup(Max(NumSubSecondDigits - 3, 0), "0"c)) & CStr(IIf(UseFullNames, " milliseconds", " ms"))
                        Else
                            Result &= Terms(Digit).ToString() & CStr(IIf(UseFullNames, CStr(IIf(Terms(Digit) > 1, " milliseconds", " millisecond")), " ms"))
                        End If
                    Case 6  '1E-6 um   Micro
                        ' Microseconds get their own term only for 6 or more digits, or when
                        ' nothing larger has printed.
                        If Significance And NumSubSecondDigits < 6 Then Exit For
                        Result &= Terms(Digit).ToString() & CStr(IIf(UseFullNames, " microseconds", " µs"))
                End Select

                ' The separator follows every printed term. The Exit For paths leave before this
                ' step.
                If Spaces > 0 Then Result &= StrDup(Spaces, " "c)
                Significance = True
            End If
        Next

        If IsNegative Then Return "-" & Result
        Return Result
    End Function

End Class
End Namespace
