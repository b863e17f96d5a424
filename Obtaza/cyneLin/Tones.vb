' Defines tone signals: an AM tone, a two-tone base class, and CAS and DTMF signals built on it,
' each with finite-duration or detected variants. DualToneSignal stores two tones, and LowTone and
' HighTone simply read positions 0 and 1. Its twist constructors split one total level into two
' tone levels through CalculateTwist. DTMF maps keys to row and column frequencies through a
' static table, and recomputes Key from the stored tone frequencies by tolerance matching.
' CreateDTMFDialing chains DTMFDigit objects into a MultiToneSequence.
Namespace cyneLin

    ''' <summary>Defines an AM tone signal</summary>
    ''' <remarks>The modulating signal carrier level is constant</remarks>
    Public Class AMTone
        Inherits Tone
        ''' <summary>
        ''' Nothing here makes Name fall back to "AM Tone".
        ''' </summary>
        Private _Name As String = Nothing
        ''' <summary>
        ''' Held as a percentage; the constructor accepts only 0 to 100 inclusive.
        ''' </summary>
        Private _ModulationDepth As Double
        Private _ModulationFrequency As Frequency
        Private _ModulationShape As Waveshape

        Public Sub New(ByVal Name As String, ByVal CarrierLevel As SignalLevel, ByVal CarrierFrequency As Frequency, ByVal CarrierShape As Waveshape, ByVal ModulationDepth As Double, ByVal ModulationFrequency As Frequency, ByVal ModulationShape As Waveshape)
            MyBase.New(CarrierLevel, CarrierFrequency, CarrierShape)
            ' The check runs after the base constructor, so the base is built before a bad depth
            ' such as 100.5 throws. Both ends, 0 and 100, are accepted.
            If ModulationDepth < 0 Or ModulationDepth > 100 Then Throw New ArgumentException("Modulation depth must be between 0 and 100")
            _Name = Name
            _ModulationDepth = ModulationDepth
            _ModulationFrequency = ModulationFrequency
            _ModulationShape = ModulationShape
        End Sub

        Public Sub New(ByVal CarrierLevel As SignalLevel, ByVal CarrierFrequency As Frequency, ByVal CarrierShape As Waveshape, ByVal ModulationDepth As Double, ByVal ModulationFrequency As Frequency, ByVal ModulationShape As Waveshape)
            Me.New(Nothing, CarrierLevel, CarrierFrequency, CarrierShape, ModulationDepth, ModulationFrequency, ModulationShape)
        End Sub

        Public Sub New(ByVal Name As String, ByVal CarrierLevel As SignalLevel, ByVal CarrierFrequency As Frequency, ByVal ModulationDepth As Double, ByVal ModulationFrequency As Frequency)
            ' Both carrier and modulation default to Waveshape.Sinusoiodal.
            Me.New(Name, CarrierLevel, CarrierFrequency, Waveshape.Sinusoiodal, ModulationDepth, ModulationFrequency, Waveshape.Sinusoiodal)
        End Sub

        Public Sub New(ByVal CarrierLevel As SignalLevel, ByVal CarrierFrequency As Frequency, ByVal ModulationDepth As Double, ByVal ModulationFrequency As Frequency)
            Me.New(Nothing, CarrierLevel, CarrierFrequency, ModulationDepth, ModulationFrequency)
        End Sub

        Public ReadOnly Property ModulationDepth() As Double
            Get
                Return _ModulationDepth
            End Get
        End Property
        Public ReadOnly Property ModulationFrequency() As Frequency
            Get
                Return _ModulationFrequency
            End Get
        End Property

        Public ReadOnly Property ModulationShape() As Waveshape
            Get
                Return _ModulationShape
            End Get
        End Property

        Public Overrides ReadOnly Property Name() As String
            Get
                ' Only Nothing triggers the default; an empty string is returned as it is.
                If _Name Is Nothing Then Return "AM Tone"
                Return _Name
            End Get
        End Property

        Public Overrides ReadOnly Property SignalType() As SignalType
            Get
                Return SignalType.AMTone
            End Get
        End Property
    End Class

    ''' <summary>Defines a consistent CAS or DTAS signal or a detected signal containing the same information except for timing</summary>
    ''' <remarks>A CAS/DTAS signal consists of two tones, specified by frequency and level and a duration.  The name given to these
    '''  the low and high frequency tones is traditional even though in any instance the high frequency tone may have a lower level
    '''  than the low frequency tone.
    ''' </remarks>
    Public Class CAS
        Inherits DualToneSignal
        Implements IFiniteSignal

        ''' <summary>
        ''' Kept apart from the tones, which carry no timing; this field is what makes CAS an
        ''' IFiniteSignal.
        ''' </summary>
        Private _Duration As TimeInterval

        ''' <summary>
        ''' These nominal frequencies are used only by the constructors that take a level without
        ''' frequencies.
        ''' </summary>
        Public Shared ReadOnly NominalHighCASFrequency As Frequency = Frequency.InHz(2750)
        Public Shared ReadOnly NominalLowCASFrequency As Frequency = Frequency.InHz(2130)

        Public Sub New(ByVal LowFrequency As Frequency, ByVal LowLevel As SignalLevel, _
                          ByVal HighFrequency As Frequency, ByVal Highlevel As SignalLevel, ByVal Duration As TimeInterval)
            MyBase.New(LowFrequency, LowLevel, HighFrequency, Highlevel)
            _Duration = Duration
        End Sub

        ''' <summary>
        ''' LowFreq becomes the twist denominator and HighFreq the numerator, so the twist is the
        ''' high tone's level relative to the low tone's.
        ''' </summary>
        Public Sub New(ByVal LowFreq As Frequency, ByVal HighFreq As Frequency, _
                        ByVal TotalLevel As SignalLevel, ByVal Twist As UnitlessQuantity, ByVal Duration As TimeInterval)
            MyBase.New(LowFreq, HighFreq, TotalLevel, Twist)
            _Duration = Duration
        End Sub

        Public Sub New(ByVal TotalLevel As SignalLevel, ByVal Duration As TimeInterval)
            ' A 0 dB twist gives two equal tones, each equal to the total Vrms divided by sqrt(2).
            ' For a total of 1 Vrms, that is about 0.7071 Vrms per tone.
            Me.New(NominalLowCASFrequency, NominalHighCASFrequency, TotalLevel, UnitlessQuantity.IndB(0), Duration)
        End Sub

        Public Sub New(ByVal TotalLevel As SignalLevel, ByVal Twist As UnitlessQuantity, ByVal Duration As TimeInterval)
            Me.New(NominalLowCASFrequency, NominalHighCASFrequency, TotalLevel, Twist, Duration)
        End Sub

        Public ReadOnly Property Duration() As TimeInterval Implements IFiniteSignal.Duration
            Get
                Return _Duration
            End Get
        End Property

        Public Overrides ReadOnly Property Name() As String
            Get
                ' A fixed text with a trailing space; it includes neither the frequencies nor the
                ' levels.
                Return "CAS/DTAS "
            End Get
        End Property

        Public Overrides ReadOnly Property SignalType() As SignalType
            Get
                Return SignalType.CAS
            End Get
        End Property

    End Class

    ''' <summary>Defines a detected CAS tone instance and implements <see cref="IDetectedSignal">detected signal<see></summary>
    Public Class DetectedCAS
        Inherits CAS
        Implements IDetectedSignal
        Private _Time As TimeStamp
        ''' <summary>
        ''' Takes measured per-tone levels, not a twist. Name is not overridden here, so unlike the
        ''' other detected types it does not show the time.
        ''' </summary>
        Friend Sub New(ByVal Time As TimeStamp, ByVal LowFrequency As Frequency, ByVal LowLevel As SignalLevel, _
                      ByVal HighFrequency As Frequency, ByVal Highlevel As SignalLevel, ByVal Duration As TimeInterval)
            MyBase.New(LowFrequency, LowLevel, HighFrequency, Highlevel, Duration)
            _Time = Time
        End Sub

        Public ReadOnly Property Time() As TimeStamp Implements IDetectedSignal.Time
            Get
                Return _Time
            End Get
        End Property

    End Class

    ''' <summary>Defines a dual tone signal which consists of two single " superimposed tone signals</summary>
    ''' <remarks>Definitions are be found in EIA RS-152-C</remarks>
    Public Class DTMF
        Inherits DualToneSignal

        ''' <summary>
        ''' The same 16 characters as the keys in DigitDefinitions; IsDTMFKey uses this list.
        ''' </summary>
        Public Shared ReadOnly Keys() As Char = {"0", "1", "2", "3", "4", "5", "6", "7", "8", "9", "*", "#", "A", "B", "C", "D"}
        ''' <summary>
        ''' Nominal row (low group) frequencies in Hz.
        ''' </summary>
        Private Const Row1 As Double = 697, Row2 As Double = 770, Row3 As Double = 852, Row4 As Double = 941
        ''' <summary>
        ''' Nominal column (high group) frequencies in Hz.
        ''' </summary>
        Private Const Col1 As Double = 1209, Col2 As Double = 1336, Col3 As Double = 1477, Col4 As Double = 1633
        ''' <summary>
        ''' Pairs a key character with its nominal row and column frequencies.
        ''' </summary>
        Private Class StdDigit
            Public ReadOnly Key As Char
            Public ReadOnly RowFreq As Frequency, ColumnFreq As Frequency
            Friend Sub New(ByVal Key As Char, ByVal Row As Double, ByVal Col As Double)
                Me.Key = Key
                Me.RowFreq = Frequency.InHz(Row)
                Me.ColumnFreq = Frequency.InHz(Col)
            End Sub
        End Class
        ''' <summary>
        ''' Ordered row by row as on a keypad; every lookup walks it in this order and takes the
        ''' first match.
        ''' </summary>
        Private Shared DigitDefinitions() As StdDigit = { _
                    New StdDigit("1", Row1, Col1), _
                    New StdDigit("2", Row1, Col2), _
                    New StdDigit("3", Row1, Col3), _
                    New StdDigit("A", Row1, Col4), _
                    New StdDigit("4", Row2, Col1), _
                    New StdDigit("5", Row2, Col2), _
                    New StdDigit("6", Row2, Col3), _
                    New StdDigit("B", Row2, Col4), _
                    New StdDigit("7", Row3, Col1), _
                    New StdDigit("8", Row3, Col2), _
                    New StdDigit("9", Row3, Col3), _
                    New StdDigit("C", Row3, Col4), _
                    New StdDigit("*", Row4, Col1), _
                    New StdDigit("0", Row4, Col2), _
                    New StdDigit("#", Row4, Col3), _
                    New StdDigit("D", Row4, Col4)}

        ''' <summary>Returns true if the key is a DTMF Tone</summary>
        Public Shared Function IsDTMFKey(ByVal Key As Char) As Boolean
            ' The match is exact and case-sensitive, so "a" is not accepted while "A" is.
            Return Keys.Contains(Key)
        End Function

        ''' <summary>Returns the canonical DTMF key for provided row and column frequencies (in hz) and percent tolerance</summary>
        ''' <remarks>The row and columns do not have specific assigned frequencies but relative mapping.</remarks>
        Public Shared Function GetKey(ByVal Row As Frequency, ByVal Column As Frequency, ByVal PercentTollerance As Double) As Char
            ' Swaps the inputs so the lower frequency is always treated as the row, which lets
            ' callers pass the two tones in either order.
            If Row > Column Then
                Dim y As Frequency = Row
                Row = Column
                Column = y
            End If
            For Each S In DigitDefinitions
                ' The tolerance is relative to the nominal frequency. At 1.5% for row 697 Hz, the
                ' limit is 10.455 Hz: 705 Hz passes (800 ≤ 1045.5), but 710 Hz fails (1300 >
                ' 1045.5).
                If 100 * Math.Abs(S.RowFreq.Value - Row.Value) > PercentTollerance * S.RowFreq.Value Then Continue For
                If 100 * Math.Abs(S.ColumnFreq.Value - Column.Value) > PercentTollerance * S.ColumnFreq.Value Then Continue For
                ' Returns the first table entry whose row and column both fall within tolerance.
                Return S.Key
            Next
            ' No match returns "?" instead of throwing. A negative tolerance can never match, so
            ' it always ends here.
            Return "?"
        End Function

        ''' <summary>Returns the canonical DTMF key for provided row and column frequencies (in hz)</summary>
        ''' <remarks>The row and columns do not have specific assigned frequencies but relative mapping.</remarks>
        Public Shared Function GetKey(ByVal Row As Frequency, ByVal Column As Frequency) As Char
            ' Any DTMF is +/- 0.5%.  The receive may be define a wider tolerance to allow for frequency shifts due to loss 
            ' or transmission/reception conversion. EIA-152 specifies an margin of 1.5%.
            Return GetKey(Row, Column, 1.5)
        End Function

        Public Shared Function GetRowFrequency(ByVal Key As Char) As Frequency
            Return GetRowFrequency(Key, 0)
        End Function

        ''' <summary>
        ''' Scales the nominal row frequency by the percent error. For key "5" at 2%, 770 × 1.02 =
        ''' 785.4 Hz; a negative error lowers it. A key not in the table throws ArgumentException.
        ''' </summary>
        Public Shared Function GetRowFrequency(ByVal Key As Char, ByVal PercentFrequencyError As Double) As Frequency
            For Each S In DigitDefinitions
                If S.Key = Key Then Return (S.RowFreq * (1 + 0.01 * PercentFrequencyError))
            Next
            Throw New ArgumentException(Key & " is not a valid DTMF key")
        End Function

        Public Shared Function GetColumnFrequency(ByVal Key As Char) As Frequency
            Return GetColumnFrequency(Key, 0)
        End Function

        ''' <summary>
        ''' The same scaling for the column. For key "5" at 2%, 1336 × 1.02 = 1362.72 Hz.
        ''' </summary>
        Public Shared Function GetColumnFrequency(ByVal Key As Char, ByVal PercentFrequencyError As Double) As Frequency
            For Each S In DigitDefinitions
                If S.Key = Key Then Return (S.ColumnFreq * (1 + 0.01 * PercentFrequencyError))
            Next
            Throw New ArgumentException(Key & " is not a valid DTMF key")
        End Function

        Public Sub New(ByVal Digit As Char, ByVal TotalLevel As SignalLevel)
            Me.New(Digit, TotalLevel, UnitlessQuantity.IndB(0))
        End Sub

        Public Sub New(ByVal Digit As Char, ByVal TotalLevel As SignalLevel, ByVal Twist As UnitlessQuantity)
            ' The arguments are worked out before the base constructor runs, so an invalid digit
            ' throws before any tones are built. The row tone becomes the twist denominator and
            ' the column tone the numerator.
            MyBase.New(GetRowFrequency(Digit), GetColumnFrequency(Digit), TotalLevel, Twist)
        End Sub

        Public Sub New(ByVal Digit As Char, ByVal PercentFrequencyError As Double, ByVal TotalLevel As SignalLevel, ByVal Twist As UnitlessQuantity)
            MyBase.New(GetRowFrequency(Digit, PercentFrequencyError), GetColumnFrequency(Digit, PercentFrequencyError), TotalLevel, Twist)
        End Sub

        ''' <summary>
        ''' The frequencies are not checked against the table, so Key may later give "?".
        ''' </summary>
        Public Sub New(ByVal RowFrequency As Frequency, ByVal RowLevel As SignalLevel, _
                       ByVal ColumnFrequency As Frequency, ByVal ColumnLevel As SignalLevel)
            MyBase.New(RowFrequency, RowLevel, ColumnFrequency, ColumnLevel)
        End Sub

        Public Sub New(ByVal RowFrequency As Frequency, ByVal ColumnFrequency As Frequency, ByVal TotalLevel As SignalLevel, ByVal Twist As UnitlessQuantity)
            MyBase.New(RowFrequency, ColumnFrequency, TotalLevel, Twist)
        End Sub

        Public ReadOnly Property Key() As Char
            Get
                ' Recomputed on each access at the 1.5% default. A digit built with a larger
                ' frequency error reads back as "?": key "5" at 2% has a row of 785.4 Hz, and 1540
                ' exceeds 1155.
                Return GetKey(LowTone.Frequency, HighTone.Frequency)
            End Get
        End Property

        Public ReadOnly Property RowTone() As Tone
            Get
                ' Row and column are just the low and high tone positions.
                Return LowTone
            End Get
        End Property

        Public ReadOnly Property ColumnTone() As Tone
            Get
                Return HighTone
            End Get
        End Property

        Public Overrides ReadOnly Property Name() As String
            Get
                Return "DTMF " & Key
            End Get
        End Property

        Public Overrides ReadOnly Property SignalType() As SignalType
            Get
                Return SignalType.DTMF
            End Get
        End Property


        Public Overrides Function ToString() As String
            Return Name
        End Function

        Public Shared Function CreateDTMFDialing(ByVal Digits As String, ByVal TotalLevel As SignalLevel, _
                                          ByVal Durations As TimeInterval, ByVal InterDigit As TimeInterval) As MultiToneSequence
            ' Defaults to zero twist and no frequency error, with one gap length between all
            ' digits.
            Return CreateDTMFDialing(Digits, TotalLevel, UnitlessQuantity.IndB(0), 0, Durations, InterDigit)
        End Function

        Public Shared Function CreateDTMFDialing(ByVal Digits As String, ByVal TotalLevel As SignalLevel, _
                                                ByVal Twist As UnitlessQuantity, ByVal PercentFrequencyError As Double, _
                                                 ByVal Durations As TimeInterval, ByVal InterDigit As TimeInterval) As MultiToneSequence
            ' The array is sized to the string length, so an empty string gives an empty array.
            ' Any character that is not a DTMF key makes DTMFDigit throw before the sequence is
            ' created.
            Dim S(Digits.Length - 1) As IFiniteSignal
            For I = 0 To Digits.Length - 1
                S(I) = New DTMFDigit(Digits.Chars(I), PercentFrequencyError, TotalLevel, Twist, Durations)
            Next
            ' Passes one inter-digit interval. Its sequence name differs from the array overload's
            ' "DTMF '...' " form.
            Return MultiToneSequence.Create("DTMF Dialing '" & Digits & "'", S, InterDigit)
        End Function

        Public Shared Function CreateDTMFDialing(ByVal Digits As String, ByVal TotalLevel As SignalLevel, _
                                                ByVal Twist As UnitlessQuantity, ByVal PercentFrequencyError As Double, _
                                                ByVal Durations As TimeInterval, ByVal InterDigit() As TimeInterval) As MultiToneSequence
            ' Same construction, but with an array of intervals that MultiToneSequence.Create
            ' applies between digits.
            Dim S(Digits.Length - 1) As IFiniteSignal
            For I = 0 To Digits.Length - 1
                S(I) = New DTMFDigit(Digits.Chars(I), PercentFrequencyError, TotalLevel, Twist, Durations)
            Next
            Return MultiToneSequence.Create("DTMF '" & Digits & "' ", S, InterDigit)
        End Function


    End Class

    ''' <summary>Defines a dual tone signal which consists of two single " superimposed tone signals and a duration</summary>
    ''' <remarks>Definitions are be found in EIA RS-152-C</remarks>
    Public Class DTMFDigit
        Inherits DTMF
        Implements IFiniteSignal

        ''' <summary>
        ''' The on-time of this digit, separate from the tones.
        ''' </summary>
        Private _Duration As TimeInterval = Nothing
        Public Sub New(ByVal Digit As Char, ByVal PercentFrequencyError As Double, ByVal TotalLevel As SignalLevel, ByVal Twist As UnitlessQuantity, ByVal Duration As TimeInterval)
            MyBase.New(Digit, PercentFrequencyError, TotalLevel, Twist)
            _Duration = Duration
        End Sub

        Public Sub New(ByVal Digit As Char, ByVal TotalLevel As SignalLevel, ByVal Twist As UnitlessQuantity, ByVal Duration As TimeInterval)
            MyBase.New(Digit, TotalLevel, Twist)
            _Duration = Duration
        End Sub

        ''' <summary>
        ''' Uses 0 dB twist, which gives equal row and column levels.
        ''' </summary>
        Public Sub New(ByVal Digit As Char, ByVal TotalLevel As SignalLevel, ByVal Duration As TimeInterval)
            MyBase.New(Digit, TotalLevel, UnitlessQuantity.IndB(0))
            _Duration = Duration
        End Sub

        ''' <summary>
        ''' Explicit per-tone levels; DetectedDTMFDigit builds through this overload with measured
        ''' values.
        ''' </summary>
        Public Sub New(ByVal RowFrequency As Frequency, ByVal RowLevel As SignalLevel, _
                       ByVal ColumnFrequency As Frequency, ByVal ColumnLevel As SignalLevel, ByVal Duration As TimeInterval)
            MyBase.New(RowFrequency, RowLevel, ColumnFrequency, ColumnLevel)
            _Duration = Duration
        End Sub

        Public ReadOnly Property Duration() As TimeInterval Implements IFiniteSignal.Duration
            Get
                Return _Duration
            End Get
        End Property

        Public Overrides ReadOnly Property Name() As String
            Get
                ' Calls Key, so each read runs the tolerance lookup again.
                Return "DTMF Digit " & Key & " Duration= " & Duration
            End Get
        End Property
    End Class

    ''' <summary>Defines a detected DTMF digit tone finite duration instance and implements <see cref="IDetectedSignal">detected signal<see></summary>
    Public Class DetectedDTMFDigit
        Inherits DTMFDigit
        Implements IDetectedSignal

        Private _Time As TimeStamp
        ''' <summary>
        ''' Built from measured frequencies, so Key depends on the tolerance match and may be "?".
        ''' </summary>
        Friend Sub New(ByVal Time As TimeStamp, ByVal RowFrequency As Frequency, ByVal RowLevel As SignalLevel, _
                       ByVal ColumnFrequency As Frequency, ByVal ColumnLevel As SignalLevel, ByVal Duration As TimeInterval)
            MyBase.New(RowFrequency, RowLevel, ColumnFrequency, ColumnLevel, Duration)
            _Time = Time
        End Sub

        Public ReadOnly Property Time() As TimeStamp Implements IDetectedSignal.Time
            Get
                Return _Time
            End Get
        End Property

        Public Overrides ReadOnly Property Name() As String
            Get
                ' Appends the detection time to the digit name.
                Return MyBase.Name & " @ " & Time
            End Get
        End Property

    End Class

    ''' <summary>A generic Dual Tone Multi-Frequency Tone Signal</summary>
    ''' <remarks>Such signals are used by DTMF and CAS/DTAS sets</remarks>
    Public Class DualToneSignal
        Inherits MultiToneSignal

        Public Sub New(ByVal Name As String, ByVal Tone1 As Tone, ByVal Tone2 As Tone)
            ' The tones are stored in the given order and are not sorted, so Tone1 becomes LowTone
            ' whatever its frequency.
            MyBase.New(Name, New Tone() {Tone1, Tone2})
        End Sub

        Public Sub New(ByVal Tone1 As Tone, ByVal Tone2 As Tone)
            Me.New(Nothing, Tone1, Tone2)
        End Sub

        Public Sub New(ByVal Name As String, ByVal LowFreq As Frequency, ByVal LowLevel As SignalLevel, _
                       ByVal HighFreq As Frequency, ByVal HighLevel As SignalLevel)
            ' Each Tone is built with its level first and then its frequency; the low tone goes to
            ' position 0.
            MyBase.New(Name, New Tone() {New Tone(LowLevel, LowFreq), New Tone(HighLevel, HighFreq)})
        End Sub

        Public Sub New(ByVal LowFreq As Frequency, ByVal LowLevel As SignalLevel, _
                       ByVal HighFreq As Frequency, ByVal HighLevel As SignalLevel)
            Me.New(Nothing, LowFreq, LowLevel, HighFreq, HighLevel)
        End Sub

        Public Sub New(ByVal Name As String, ByVal LowFreq As Frequency, ByVal HighFreq As Frequency, ByVal TotalLevel As SignalLevel, ByVal Twist As UnitlessQuantity)
            ' The total level is split by twist, and the tone array comes back low tone first.
            MyBase.New(Name, CalculateTwist(LowFreq, HighFreq, TotalLevel, Twist))
        End Sub

        Public Sub New(ByVal LowFreq As Frequency, ByVal HighFreq As Frequency, ByVal TotalLevel As SignalLevel, ByVal Twist As UnitlessQuantity)
            MyBase.New(CalculateTwist(LowFreq, HighFreq, TotalLevel, Twist))
        End Sub

        Public Sub New(ByVal Name As String, ByVal LowFreq As Frequency, ByVal HighFreq As Frequency, ByVal TotalLevel As SignalLevel)
            MyBase.New(Name, CalculateTwist(LowFreq, HighFreq, TotalLevel, UnitlessQuantity.IndB(0)))
        End Sub

        Public Sub New(ByVal LowFreq As Frequency, ByVal HighFreq As Frequency, ByVal TotalLevel As SignalLevel)
            Me.New(Nothing, LowFreq, HighFreq, TotalLevel)
        End Sub

        ''' <summary>Calculates the levels for twist</summary>
        ''' <param name="TotalLevel">Average Level for both tones</param>
        ''' <param name="Twist">Result should be positive twist i.e. Numerator greater than denominator level.  Negative twist is 
        ''' realized by reversing numerator and denominator</param>
        ''' <param name="NumeratorLevel">Absolute level for the numerator tone</param>
        ''' <param name="DenominatorLevel">Absolute level for the denominator tone</param>
        ''' <remarks><para>The  numerator is the full level measurement, the denominator is the reference for the relative level.
        ''' For CAS twist of 2dB, since numerator to denominator are lower to higher frequencies, numerator is  high frequency tone, denominator low frequency tone</para>
        ''' <para>Thus for twist of 2dB is defined by 1.5849 = VTone2/VTone1  (VTone2 is the high frequency tone)
        '''            The operating levels of the two tones are  VTone2 = 1.7025 Vrms   VTone1 = 1.0741 Vrms</para>
        ''' <para>The average level is POU =1W = (1.7025^2 + 1.0741^2)/2.5 Vrms</para></remarks>
        Public Shared Sub CalculateTwist(ByVal TotalLevel As SignalLevel, ByVal Twist As UnitlessQuantity, ByRef NumeratorLevel As SignalLevel, ByRef DenominatorLevel As SignalLevel)

            ' Works in Vrms; after squaring below, the values behave as powers.
            Dim POU As Double = CType(TotalLevel.ToVrms, PhysicalMeasure)
            Dim RelativeLevel As Double = Twist.ToAbsolute.Value
            ' Zero or negative ratios are rejected, because the divisions below need a positive
            ' ratio.
            If RelativeLevel <= 0 Then Throw New ArgumentException("Twist specification must result in an absolute number which is greater than zero")
            POU = POU * POU : RelativeLevel *= RelativeLevel
            ' With P = V² and r = R², numerator² = P·r/(1+r) and denominator² = P/(1+r). They sum
            ' to P, and their ratio is R. For 1 Vrms and R = 2, this gives 0.8944 and 0.4472 Vrms.
            ' FSKPhysicalSettings.CalculateTwist instead keeps the mean Vrms.
            NumeratorLevel = SignalLevel.InVrms(Math.Sqrt(POU / (1 + 1 / RelativeLevel)))
            DenominatorLevel = SignalLevel.InVrms(Math.Sqrt(POU / (1 + RelativeLevel)))

        End Sub

        ''' <summary>
        ''' The first parameter is the denominator; callers pass the low frequency first, so the low
        ''' tone gets the denominator level.
        ''' </summary>
        Private Shared Function CalculateTwist(ByVal Denominator As Frequency, ByVal Numerator As Frequency, ByVal TotalLevel As SignalLevel, ByVal Twist As UnitlessQuantity) As Tone()
            Dim DenominatorLevel As SignalLevel = Nothing
            Dim NumeratorLevel As SignalLevel = Nothing
            CalculateTwist(TotalLevel, Twist, NumeratorLevel, DenominatorLevel)
            ' Low (denominator) tone first, matching what LowTone and HighTone read.
            Return {New Tone(DenominatorLevel, Denominator), New Tone(NumeratorLevel, Numerator)}
        End Function

        Public ReadOnly Property LowTone() As Tone
            Get
                Return Me.Tones(0)
            End Get
        End Property

        Public ReadOnly Property HighTone() As Tone
            Get
                Return Me.Tones(1)
            End Get
        End Property

        Public ReadOnly Property Twist() As UnitlessQuantity
            Get
                ' Divides the tone at position 1 by the tone at position 0, the same
                ' numerator-over-denominator order that the twist constructors use.
                Return Me.HighTone.Level / Me.LowTone.Level
            End Get
        End Property

    End Class

End Namespace
