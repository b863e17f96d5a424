Imports Obtaza.cyneLin.Scripting

Namespace cyneLin

    ''' <summary>
    ''' Represents a detected meetering pulse.  A metering pulse is basically a tone or a burst of tones of a short duration.
    ''' </summary>
    Public Class DetectedMeteringPulse : Inherits MeteringPulse : Implements IDetectedSignal

        ''' <summary>
        ''' Time of detection.
        ''' </summary>
        Private _Time As TimeStamp

        ''' <summary>
        ''' Creates a new instace of a metering pulse.
        ''' </summary>
        ''' <param name="Time">Time of detection.</param>
        ''' <param name="Level">Amplitude of pulse.</param>
        ''' <param name="Frequency">Frequency of the pulse.</param>
        ''' <param name="Duration">Duration of the pulse.</param>
        ''' <remarks></remarks>
        Friend Sub New(ByVal Time As TimeStamp, ByVal Level As SignalLevel, ByVal Frequency As Frequency, ByVal Duration As TimeInterval)
            MyBase.New(Level, Frequency, Duration)
            _Time = Time
        End Sub

        ''' <summary>
        ''' Returns the time of the pulse.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property Time() As TimeStamp Implements IDetectedSignal.Time
            Get
                Return _Time
            End Get
        End Property

        ''' <summary>
        ''' Gets a humanly friendly name for this signal.
        ''' </summary>
        Public Overrides ReadOnly Property Name() As String
            Get
                Return MyBase.Name & " @ " & _Time
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Represents a multiple frequency tone sequence.  This type of signal is encountered when interfacing 
    ''' with a telephone system when a telephone number has been entered on a multifrequency telephone.  A 
    ''' telephone number's digits are signaled by a short tone.  A telephone number (while it is being entered) 
    ''' is comprised of one or more tone sequences.  Seen as a whole, the telephone number entry is itself
    ''' a tone sequence.  So, generally speaking a tone sequence can be comprised of one or more tone sequences.
    ''' But, in the context of the Obtaza.cyneLin API, a tone sequence consists of one or more multitones and
    ''' the <see cref="MultiToneSequence">multi tone sequence</see> represents a single sequence of tones.  The 
    ''' context in which the term tone sequence is used should help with any confusion.
    ''' </summary>
    Public Class MultiToneSequence : Implements ISignal
        ''' <summary>
        ''' Holds the tones that comprise the multi-tone sequence.
        ''' </summary>
        Private ReadOnly _Tones As Collections.ObjectModel.ReadOnlyCollection(Of MultiToneSignal)

        ''' <summary>
        ''' Holds the cadence (i.e. the co-ordination of timing between each multi-tone) of this sequence.
        ''' </summary>
        Private ReadOnly _Cadence As Cadence

        ''' <summary>
        ''' Holds this sequence's name.
        ''' </summary>
        Private _Name As String = Nothing

        ''' <summary>
        ''' Creates a new instance of a tone sequence. This constructor allows the user create a custom cadence
        ''' to specify all the timing within the sequence.
        ''' </summary>
        ''' <param name="Name">The name of the multi-tone sequence.  Can be null/nothing, in which case a 
        ''' default name will be generated.</param>
        ''' <param name="Cadence">The timing of the sequence.</param>
        ''' <param name="Tones">The specific tone sequence.  There should be the same number of tones as the
        ''' specified cadence intervals.  As such, each tone will correspond to a cadence interval.</param>
        ''' <remarks>The cadence interval count and the number of specified tones must match.</remarks>
        Public Sub New(ByVal Name As String, ByVal Cadence As Cadence, ByVal ParamArray Tones() As MultiToneSignal)
            ' A null cadence or tone array is rejected before anything is stored, so after
            ' construction neither field is ever null.
            If Cadence Is Nothing OrElse Tones Is Nothing Then Throw New NullReferenceException()
            ' An empty ParamArray call lands here.
            If Tones.Count <= 0 Then Throw New ArgumentException("At least one tone must be specified in a tone sequence")
            ' Each tone pairs with exactly one cadence interval, so the counts must match; nothing
            ' is padded or truncated.
            If Cadence.IntervalCount <> Tones.Count Then _
                Throw New ArgumentException("Cadence timing must exactly match the number of tones specified!")

            ' The read-only wrapper does not copy. It exposes the array passed in, so a caller
            ' that keeps its own array and changes it changes this sequence's tones. Null elements
            ' are not checked here.
            Me._Tones = New Collections.ObjectModel.ReadOnlyCollection(Of MultiToneSignal)(Tones)
            Me._Cadence = Cadence
            Me._Name = Name
        End Sub

        ''' <summary>
        ''' Gets a humanly friendly name for this signal.
        ''' </summary>
        Public ReadOnly Property Name() As String Implements ISignal.Name
            Get
                ' Only Nothing selects the default name; an empty string is returned as given.
                If _Name IsNot Nothing Then Return _Name
                Return "Tone Sequence"
            End Get
        End Property

        ''' <summary>
        '''  Provides a string representation of this object.
        ''' </summary>
        ''' <returns>A string representation of this object.</returns>
        Public Overrides Function ToString() As String
            Return Name
        End Function

        ''' <summary>
        ''' Returns the cadence of this instance.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property Cadence() As Cadence
            Get
                Return _Cadence
            End Get
        End Property

        ''' <summary>
        ''' Returns the tones for each cadence intervals.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property Tones() As Collections.ObjectModel.ReadOnlyCollection(Of MultiToneSignal)
            Get
                Return _Tones
            End Get
        End Property

        ''' <summary>
        ''' Gets the signal type.  Will return SignalType.MultiToneSequence.
        ''' </summary>
        Public ReadOnly Property SignalType As SignalType Implements ISignal.SignalType
            Get
                Return SignalType.MultiToneSequence
            End Get
        End Property

        ''' <summary>
        ''' This is a helper method for creating a muti-tone sequence in which the inter-tone timing is equal for each tone.
        ''' </summary>
        ''' <param name="Name">The name of the signal.</param>
        ''' <param name="Tones">The tones that comprise the sequence.  For each element in the Tones array, there is a correspnoding
        ''' element in the InterDigitTiming() array (see below).  If the array is N elements long, the inter-digit timing array
        ''' is N-1 elements long.</param>
        ''' <param name="InterDigitTiming">The timing separation between tones.  This timing is equal for each tone to tone timing.</param>
        Public Overloads Shared Function Create(ByVal Name As String, ByVal Tones() As IFiniteSignal, ByVal InterDigitTiming As TimeInterval) As MultiToneSequence
            ' Null timing or a null tone array is rejected here. The tone count is checked by the
            ' array overload this call forwards to.
            If InterDigitTiming Is Nothing OrElse Tones Is Nothing Then Throw New NullReferenceException()
            ' There is one gap per adjacent pair, so N tones give N-1 slots (bounds 0 to N-2). A
            ' single tone gives an empty array.
            Dim IDT(0 To Tones.Count - 2) As TimeInterval
            For I As Integer = 0 To IDT.Count - 1
                ' Every slot holds the same TimeInterval instance.
                IDT(I) = InterDigitTiming
            Next
            Return Create(Name, Tones, IDT)
        End Function

        ''' <summary>
        ''' This is a helper method for creating a muti-tone sequence in which the inter-tone timing is unequal for each tone-to-tone timing.
        ''' </summary>
        ''' <param name="Name">The name of the signal.</param>
        ''' <param name="Tones">The tones that comprise the sequence.  For each tone in the Tone array, there is a corresponding element in the
        ''' InterDigitTiming array (see below).  In other words, for each Tone element there is a corresponding InterDigitTiming element.  The
        ''' InterDigitTiming array, thereofore, is one element less than the Tones array.</param>
        ''' <param name="InterDigitTiming">The timing separation between tones.</param>
        Public Overloads Shared Function Create(ByVal Name As String, ByVal Tones() As IFiniteSignal, ByVal InterDigitTiming() As TimeInterval) As MultiToneSequence
            If (InterDigitTiming Is Nothing OrElse Tones Is Nothing) Then Throw New NullReferenceException()
            ' For example, 4 tones need exactly 3 gaps.
            If (Tones.Count - 1 <> InterDigitTiming.Count) Then _
                Throw New ArgumentException("InterDigitTiming timing must have exactly one less value than the number of tones specified!")

            Dim MT(0 To Tones.Length - 1) As MultiToneSignal
            ' The cadence alternates between on and off. Even slots hold each tone's duration and
            ' odd slots the gap after it. With 3 tones the layout is d0, g0, d1, g1, d2, plus a
            ' sixth slot that stays Nothing.
            Dim TimingIntervals(0 To 2 * Tones.Length - 1) As TimeInterval

            For I As Integer = 0 To Tones.Length - 1
                ' This is checked before the cast, so a null element is reported as null rather
                ' than as an unsupported type.
                If Tones(I) Is Nothing Then Throw New NullReferenceException("All members of the Tones argument must be non-null")
                MT(I) = TryCast(Tones(I), MultiToneSignal)
                ' Each element must be both an IFiniteSignal, for its duration, and a
                ' MultiToneSignal, for the sequence. MultiToneDigit is one such type.
                If MT(I) Is Nothing Then Throw New NotSupportedException("All members to Tones() argument must derive from MultiToneSignal")
                TimingIntervals(2 * I) = Tones(I).Duration
                ' The last tone has no following gap, so the last odd slot is left unset.
                If I <> Tones.Length - 1 Then TimingIntervals(2 * I + 1) = InterDigitTiming(I)
            Next
            ' The constructor checks Cadence.IntervalCount against the tone count again and throws
            ' if they disagree.
            Return New MultiToneSequence(Name, New Cadence(Nothing, TimingIntervals), MT)
        End Function

        ''' <summary>
        ''' Creates a <see cref="MultiToneSequence">multi-tone sequence</see> from a sequence of single tones.
        ''' </summary>
        ''' <param name="Name">The name of the generated signal</param>
        ''' <param name="Cadence">The cadence of the sequence.  The number of elements in this cadence should exactly
        ''' match the number of tones being passed to the Tones argument.</param>
        ''' <param name="Tones">The series of tones being passed.</param>
        ''' <returns>A multi-tone sequence that represents a series of tones.</returns>
        ''' <remarks>Use this method to generate a multi-tone sequence when each tone in the sequence is a simple
        ''' tone (not a multi-tone).</remarks>
        Public Overloads Shared Function Create(ByVal Name As String, ByVal Cadence As Cadence, ByVal ParamArray Tones() As Tone) As MultiToneSequence
            ' These are the same checks as the constructor's. They run before any tone is wrapped,
            ' so a bad call builds nothing.
            If Cadence Is Nothing OrElse Tones Is Nothing Then Throw New NullReferenceException()
            If Tones.Count <= 0 Then Throw New ArgumentException("At least one tone must be specified in a tone sequence")
            If Cadence.IntervalCount <> Tones.Count Then _
                Throw New ArgumentException("Cadence timing must exactly match the number of tones specified!")

            Dim MT(0 To Tones.Count - 1) As MultiToneSignal
            For I As Integer = 0 To Tones.Count - 1
                ' Each simple tone becomes an unnamed single-component multi-tone, so its default
                ' name lists just its one frequency.
                MT(I) = New MultiToneSignal(Tones(I))
            Next
            Return New MultiToneSequence(Name, Cadence, MT)
        End Function

    End Class

    ''' <summary>
    ''' Represents a multi-frequency, complex tone.  This signal type occurs when a user presses one or multiple digits
    ''' on a multi-frequency telephone.
    ''' </summary>
    Public Class MultiToneSignal : Implements ISignal

        ''' <summary>
        '''Holds the individual tones that comprise the multi-tone signal.
        ''' </summary>
        Private _Tones As New List(Of Tone)

        ''' <summary>
        ''' Holds the name of the digit.
        ''' </summary>
        ''' <remarks></remarks>
        Protected _Name As String = Nothing

        ''' <summary>
        ''' Create a new instance of a <see cref="MultiToneSignal">multi-tone signal</see> that is comprised of one or more simple sinusoidal
        ''' tones.  The simple sinusoidal tones are passed to this constructor in a params array.
        ''' </summary>
        ''' <param name="Name">The name of the signal.</param>
        ''' <param name="Tones">A params array containing all of the simple tones comprising the multi-tone signal.</param>
        Public Sub New(ByVal Name As String, ByVal ParamArray Tones() As Tone)
            ' AddRange copies the elements, so later changes to the caller's array do not reach
            ' this list. A null array throws here.
            Me._Tones.AddRange(Tones)
            ' Sorting ascending by frequency (Tone.CompareTo) puts components in one canonical
            ' order. The equality operator compares position by position, so 100+200 and 200+100
            ' come out equal. List.Sort is not stable, so tones with equal frequency have no
            ' defined order.
            Me._Tones.Sort()
            Me._Name = Name
        End Sub

        ''' <summary>
        ''' See <see cref="MultiToneSignal.MultiToneSignal(String, Tone[])"/>.
        ''' </summary>
        ''' <param name="Tones"></param>
        ''' <remarks></remarks>
        Public Sub New(ByVal ParamArray Tones() As Tone)
            Me.New(Nothing, Tones)
        End Sub

        ''' <summary>
        ''' Creates a <see cref="MultiToneSignal">multi-tone signal</see> from a list of frequencies that all share an equal
        ''' level and comprise a single multi-tone signal.
        ''' </summary>
        ''' <param name="Name">The name of the signal.</param>
        ''' <param name="TotalLevel">The level of the signal.  This represents the net amplitude of all the individual sinusoidal
        ''' tones that make up the multi-tone.</param>
        ''' <param name="Frequencies">A params array of the individual frequency components of the multi-tone signal.</param>
        Public Sub New(ByVal Name As String, ByVal TotalLevel As SignalLevel, ByVal ParamArray Frequencies() As Frequency)
            Me._Name = Name

            ' A null or empty frequency list is rejected. The level below divides by the square
            ' root of the count, so zero components must not get past this point.
            If Frequencies Is Nothing OrElse Frequencies.Length <= 0 Then _
                Throw New ArgumentException("At least one frequency must be specified to create a multi tone signal")

            ' Uncorrelated sinusoids add in power, so each of N components gets total/sqrt(N) Vrms
            ' and the combined RMS comes back to the total. For example, 1 Vrms over 2 frequencies
            ' gives about 0.707 Vrms each; over 4 frequencies, 0.5 Vrms each.
            Dim ComponentLevel As SignalLevel = SignalLevel.InVrms(TotalLevel.ToVrms.Value / System.Math.Sqrt(Frequencies.Length))
            ' Components are kept in the order given, without the sort the other constructor
            ' applies. Because equality compares by position, the frequency order passed in
            ' matters here.
            For Each f As Frequency In Frequencies
                _Tones.Add(New Tone(ComponentLevel, f))
            Next
        End Sub

        ''' <summary>
        ''' See: <see cref="MultiToneSignal.MultiToneSignal(String, SignalLevel, Frequency[])"/>.
        ''' </summary>
        ''' <param name="TotalLevel"></param>
        ''' <param name="Frequencies"></param>
        ''' <remarks></remarks>
        Public Sub New(ByVal TotalLevel As SignalLevel, ByVal ParamArray Frequencies() As Frequency)
            Me.New(Nothing, TotalLevel, Frequencies)
        End Sub

        ''' <summary>
        ''' Gets the individual tones that comprise this multi-tone.
        ''' </summary>
        Public ReadOnly Property Tones() As Collections.ObjectModel.ReadOnlyCollection(Of Tone)
            Get
                ' Each call returns a new read-only wrapper over the live list; callers cannot
                ' modify the list through it.
                Return New Collections.ObjectModel.ReadOnlyCollection(Of Tone)(_Tones)
            End Get
        End Property

        ''' <summary>
        ''' Gets a humanly friendly name for this signal.
        ''' </summary>
        Public Overridable ReadOnly Property Name() As String Implements ISignal.Name
            Get
                ' An explicit name wins. Otherwise the name is built from the component
                ' frequencies in stored order, for example "Multi-Tone Signal (a + b)".
                If _Name IsNot Nothing Then Return _Name
                Dim x As String = ""
                Dim tl = _Tones
                ' With no components, the name ends in a trailing space and has no parentheses.
                If tl.Count > 0 Then
                    x &= ("(" & tl(0).Frequency)
                    For I As Integer = 1 To tl.Count - 1
                        x &= (" + " & tl(I).Frequency)
                    Next
                    x &= ")"
                End If
                Return "Multi-Tone Signal " & x
            End Get
        End Property

        ''' <summary>
        ''' Returns the type of this signal.  Will always return SignalType.MultiTone.
        ''' </summary>
        Public Overridable ReadOnly Property SignalType As SignalType Implements ISignal.SignalType
            Get
                Return cyneLin.SignalType.MultiTone
            End Get
        End Property

        ''' <summary>
        '''  Provides a string representation of this object.
        ''' </summary>
        ''' <returns>A string representation of this object.</returns>
        Public Overrides Function ToString() As String
            Return Name
        End Function

        ''' <summary>
        ''' Compares a <see cref="MultiToneSignal">multi-tone signal</see> to a second and determines whether or not they are equal to one another.
        ''' </summary>
        Public Overloads Shared Operator =(ByVal Tone1 As MultiToneSignal, ByVal Tone2 As MultiToneSignal) As Boolean
            ' Two Nothing values are equal; one Nothing and one instance are not.
            If Tone1 Is Nothing AndAlso Tone2 Is Nothing Then Return True
            If Tone1 Is Nothing Xor Tone2 Is Nothing Then Return False
            ' Only the tones take part in the comparison. Names are ignored, and in derived
            ' classes so is anything they add, such as a digit's duration.
            If Tone1.Tones.Count <> Tone2.Tones.Count Then Return False
            For I As Integer = 0 To Tone1.Tones.Count - 1
                ' This uses Tone's operator, which compares the frequency, level and shape of the
                ' components at the same index.
                If Tone1.Tones(I) <> Tone2.Tones(I) Then Return False
            Next
            Return True
        End Operator

        ''' <summary>
        ''' Compares a <see cref="MultiToneSignal">multi-tone signal</see> to a second and determines whether or not they are unequal.
        ''' </summary>
        ''' <param name="Tone1">The multi-tone signal to compare.</param>
        ''' <param name="Tone2">The second multi-tone signal to compare the first against.</param>
        Public Overloads Shared Operator <>(ByVal Tone1 As MultiToneSignal, ByVal Tone2 As MultiToneSignal) As Boolean
            Return Not (Tone1 = Tone2)
        End Operator

    End Class

    ''' <summary>
    ''' Represents a digit detected in a multi tone sequence.
    ''' </summary>
    Public Class MultiToneDigit : Inherits MultiToneSignal
        Implements IFiniteSignal

        ''' <summary>
        ''' Holds the duration of the digit.
        ''' </summary>
        Private _Duration As TimeInterval

        ''' <summary>
        ''' Creates an instance of a digit.
        ''' </summary>
        ''' <param name="Duration">The duration of the digit.</param>
        ''' <param name="Tones">The tones that comprise the digit.</param>
        ''' <remarks>Only in the North American PSTN do single tones represent digits.  In this case, one of the 
        ''' NANPDigit constants in the <see cref="NorthAmerican">NANP</see> can be used for this parameter.</remarks>
        Public Sub New(ByVal Duration As TimeInterval, ByVal ParamArray Tones() As Tone)
            MyClass.New(Nothing, Duration, Tones)
        End Sub

        ''' <summary>
        ''' Creates a new instance of the digit.
        ''' </summary>
        ''' <param name="Name">The name of the digit.</param>
        ''' <param name="Duration">The duration of the digit.</param>
        ''' <param name="Tones">The tones of the digit.</param>
        ''' <remarks>Only in the North American PSTN do single tones represent digits.  In this case, one of the 
        ''' NANPDigit constants in the <see cref="NorthAmerican">NANP</see> can be used for this parameter.</remarks>
        Public Sub New(ByVal Name As String, ByVal Duration As TimeInterval, ByVal ParamArray Tones() As Tone)
            MyBase.New(Name, Tones)
            _Duration = Duration
        End Sub

        ''' <summary>
        ''' Gets a humanly friendly name for this signal.
        ''' </summary>
        Public Overrides ReadOnly Property Name() As String
            Get
                ' _Duration.ToString is called directly, so a digit built with a null duration
                ' throws here.
                Return MyBase.Name & " " & _Duration.ToString
            End Get
        End Property

        ''' <summary>
        ''' The duration of the digit.
        ''' </summary>
        Public ReadOnly Property Duration() As TimeInterval Implements IFiniteSignal.Duration
            Get
                Return _Duration
            End Get
        End Property
    End Class


    ''' <summary>
    ''' Represents open switching intervals (OSIs) detected in a multi tone sequence.
    ''' </summary>
    Public Class OSI : Implements IFiniteSignal
        ''' <summary>
        ''' Holds the duration of the OSI.
        ''' </summary>
        Private _Duration As TimeInterval

        ''' <summary>
        ''' Create a new instance of the OSI.
        ''' </summary>
        ''' <param name="Duration">The duration of the OSI.</param>
        Public Sub New(ByVal Duration As TimeInterval)
            _Duration = Duration
        End Sub

        ''' <summary>
        ''' Gets a humanly friendly name for this signal.
        ''' </summary>
        Public Overridable ReadOnly Property Name() As String Implements ISignal.Name
            Get
                Return "Open Switching Interval"
            End Get
        End Property

        ''' <summary>
        ''' Returns the type of the signal (SignalType.OSI).
        ''' </summary>
        Public ReadOnly Property SignalType() As SignalType Implements ISignal.SignalType
            Get
                Return cyneLin.SignalType.OSI
            End Get
        End Property

        ''' <summary>
        ''' Duration of the signal.
        ''' </summary>
        Public ReadOnly Property Duration() As TimeInterval Implements IFiniteSignal.Duration
            Get
                Return _Duration
            End Get
        End Property

        ''' <summary>
        '''  Provides a string representation of this object.
        ''' </summary>
        ''' <returns>A string representation of this object.</returns>
        Public Overrides Function ToString() As String
            ' Name is overridable, so a derived class's name, such as DetectedOSI's "@ time" form,
            ' appears before the duration.
            Return Name & " " & Duration.ToString
        End Function

    End Class

    ''' <summary>
    ''' Represents a detected open switching interval.
    ''' </summary>
    Public Class DetectedOSI : Inherits OSI : Implements IDetectedSignal
        ''' <summary>
        ''' Holds the leading edge of the open switching insterval
        ''' </summary>
        Private _LeadingEdge As DetectedLineStateChange

        ''' <summary>
        ''' Holds the trailing edge of the open switching interval.
        ''' </summary>
        Private _TrailingEdge As DetectedLineStateChange

        ''' <summary>
        ''' Creates a new instance of a detected OSI.
        ''' </summary>
        ''' <param name="LeadingEdge">Leading edge of the open switching interval.</param>
        ''' <param name="TrailingEdge">Trailing edge of the open switching interval.</param>
        Public Sub New(ByVal LeadingEdge As DetectedLineStateChange, ByVal TrailingEdge As DetectedLineStateChange)
            ' Duration is the trailing edge's time minus the leading edge's time. Both edges must
            ' be non-null, and their order decides the sign.
            MyBase.New(TrailingEdge.Time - LeadingEdge.Time)
            _LeadingEdge = LeadingEdge
            _TrailingEdge = TrailingEdge
        End Sub

        ''' <summary>
        ''' The time instance of the OSI
        ''' </summary>
        Public ReadOnly Property Time() As TimeStamp Implements IDetectedSignal.Time
            Get
                ' An OSI is timed at its leading edge, the start of the open interval.
                Return _LeadingEdge.Time
            End Get
        End Property

        ''' <summary>
        ''' The leading edge of the OSI.
        ''' </summary>
        Public ReadOnly Property LeadingEdge() As DetectedLineStateChange
            Get
                Return _LeadingEdge
            End Get
        End Property

        ''' <summary>
        ''' The trailing edge of the OSI.
        ''' </summary>
        Public ReadOnly Property TrailingEdge() As DetectedLineStateChange
            Get
                Return _TrailingEdge
            End Get
        End Property

        ''' <summary>
        ''' Gets a humanly friendly name for this signal.
        ''' </summary>
        Public Overrides ReadOnly Property Name() As String
            Get
                Return MyBase.Name & " @ " & Time
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Represents a dialing digit used in pulse dialing applications.
    ''' </summary>
    Public Class PulseDialingDigit : Implements IFiniteSignal
        ''' <summary>
        ''' Holds the actual digit configured by the user.
        ''' </summary>
        Private _Pulses As Integer = 1

        ''' <summary>
        ''' Defines the average make interval interval.
        ''' </summary>
        ''' <remarks></remarks>
        Private _MakeInterval As TimeInterval = TimeInterval.InMilliseconds(35)

        ''' <summary>
        ''' Defines the average break interval.
        ''' </summary>
        ''' <remarks></remarks>
        Private _BreakInterval As TimeInterval = TimeInterval.InMilliseconds(65)

        ''' <summary>
        ''' Creates a new instance of a pulse dialing digit.
        ''' </summary>
        ''' <param name="Digit">The actual digit to signal.</param>
        ''' <param name="MakeInterval">The average make intervals.  Use TimeInterval.InMilliseconds(x) with x define as circa 35 (milliseconds).</param>
        ''' <param name="BreakInterval">The average break intervals. Use TimeInterval.InMilliseconds(y) with y define as circa 65, typically.</param>
        Public Sub New(ByVal Digit As Char, ByVal MakeInterval As TimeInterval, ByVal BreakInterval As TimeInterval)
            ' DigitToPulses returns 0 for anything other than '0' to '9', and the next check turns
            ' that into an ArgumentException.
            _Pulses = DigitToPulses(Digit)
            If _Pulses <= 0 Then Throw New ArgumentException(Digit & " is not a valid pulse dialing digit")
            If _MakeInterval Is Nothing OrElse _BreakInterval Is Nothing Then Throw New NullReferenceException()
            ' Every digit has at least one break, so the break interval must be above zero.
            If BreakInterval.Value <= 0 Then Throw New ArgumentException("Break interval must be positive and non-negative")
            ' Digit '1' is a single break with no make between pulses, so only that digit may have
            ' a non-positive make interval.
            If Digit <> "1"c AndAlso MakeInterval.Value <= 0 Then Throw New ArgumentException("Make interval must be postive and non-negative")
            _MakeInterval = MakeInterval
            _BreakInterval = BreakInterval
        End Sub

        ''' <summary>
        ''' Creates a new instance of a pulse dialing digit.
        ''' </summary>
        ''' <param name="Digit">The actual digit to signal.</param>
        Public Sub New(ByVal Digit As Char, ByVal PulsesPerSecond As Frequency, ByVal BreakPercentage As Double)
            MyClass.New(Digit, TimeInterval.InSeconds((100 - BreakPercentage) / PulsesPerSecond.Value / 100), TimeInterval.InSeconds(BreakPercentage / PulsesPerSecond.Value / 100))
        End Sub


        ''' <summary>
        ''' Creates a new instance of a pulse dialing digit.
        ''' </summary>
        ''' <param name="Digit">The actual digit to signal.</param>
        Public Sub New(ByVal Digit As Char)
            ' By default, a 35 ms make plus a 65 ms break gives a 100 ms pulse period: 10 pulses
            ' per second at 65% break.
            MyClass.New(Digit, TimeInterval.InMilliseconds(35), TimeInterval.InMilliseconds(65))
        End Sub

        ''' <summary>
        ''' Get the number of LineStateTransitions in this digit.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property LinestateTransitionCount() As Integer
            Get
                ' Each pulse is one break, with one transition into it and one out of it. Digit
                ' '3' has 6 transitions.
                Return PulseCount * 2
            End Get
        End Property

        ''' <summary>
        ''' Get the number of break intervals in this digit.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property BreakIntervalCount() As Integer
            Get
                ' There is one break per pulse, so 6 transitions give 3 breaks.
                Return LinestateTransitionCount \ 2
            End Get
        End Property

        ''' <summary>
        ''' Get the number of make intervals in this digit.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property MakeIntervalCount() As Integer
            Get
                ' Makes only separate breaks, so there is one fewer make than breaks. 3 breaks
                ' have 2 makes, and digit '1' has none.
                Return BreakIntervalCount - 1
            End Get
        End Property

        ''' <summary>
        ''' Creates a new instance of a pulse dialing digit.
        ''' </summary>
        ''' <remarks>This contructor will not work!  It is only here so a derived class overriding the properties in this base can call it!</remarks>
        Protected Sub New()
        End Sub

        ''' <summary>
        ''' Gets or sets the average make interval of the digit.  To set this parameter for a digit, use TimeInterval.InMilliseconds(35), as an example.
        ''' </summary>
        Public Overridable ReadOnly Property AverageMakeInterval() As TimeInterval
            Get
                Return _MakeInterval
            End Get
        End Property

        ''' <summary>
        ''' Gets or sets the average break interval of the digit.  To set this parameter for a digit, use TimeInterval.InMilliseconds(65), as an example.
        ''' </summary>
        Public Overridable ReadOnly Property AverageBreakInterval() As TimeInterval
            Get
                Return _BreakInterval
            End Get
        End Property

        ''' <summary>
        ''' Gets or sets the number of pulses per second for this digit.
        ''' </summary>
        Public Overridable ReadOnly Property PulsesPerSecond() As Frequency
            Get
                ' A single pulse has no repetition period, so the rate is reported as 0 Hz.
                If PulseCount <= 1 Then Return Frequency.InHz(0)
                ' The period is one break plus one make: 65 ms + 35 ms = 100 ms gives 10 pulses
                ' per second.
                Return 1 / (AverageBreakInterval + AverageMakeInterval)
            End Get
        End Property

        ''' <summary>
        ''' Gets or sets the break percentage of each pulse in this digit.
        ''' </summary>
        Public Overridable ReadOnly Property BreakPercentage() As Double
            Get
                ' For example, 65 / (35 + 65) gives 65%. If both averages are zero, the division
                ' is 0/0 and the result is NaN rather than an exception.
                Return 100 * AverageBreakInterval.Value / (AverageMakeInterval.Value + AverageBreakInterval.Value)
            End Get
        End Property

        ''' <summary>
        ''' These are the number of pulses in this digit.
        ''' </summary>
        Public Overridable ReadOnly Property PulseCount() As Integer
            Get
                Return _Pulses
            End Get
        End Property

        ''' <summary>
        ''' Given a number of pulses, returns the associated digit.
        ''' </summary>
        ''' <param name="Pulses">The number of pulses associated with the expected digit.</param>
        ''' <returns>Returns the pulse dialing digit associated with the number of pulses.</returns>
        Protected Function PulsesToDigit(ByVal Pulses As Integer) As Char
            ' This is the inverse of DigitToPulses. 10 pulses map to '0', and any count outside 1
            ' to 10 gives '?'.
            Select Case Pulses
                Case 1 : Return "1"c
                Case 2 : Return "2"c
                Case 3 : Return "3"c
                Case 4 : Return "4"c
                Case 5 : Return "5"c
                Case 6 : Return "6"c
                Case 7 : Return "7"c
                Case 8 : Return "8"c
                Case 9 : Return "9"c
                Case 10 : Return "0"c
            End Select
            Return "?"c
        End Function

        ''' <summary>
        ''' Given one digit, this method returns the associated number of pulses.
        ''' </summary>
        ''' <param name="Digit">The digit in question.</param>
        ''' <returns>The number of pulses associated with the digit.</returns>
        Protected Function DigitToPulses(ByVal Digit As Char) As Integer
            ' '0' is ten pulses. Any other character yields 0, which the constructor rejects.
            Select Case Digit
                Case "1"c : Return 1
                Case "2"c : Return 2
                Case "3"c : Return 3
                Case "4"c : Return 4
                Case "5"c : Return 5
                Case "6"c : Return 6
                Case "7"c : Return 7
                Case "8"c : Return 8
                Case "9"c : Return 9
                Case "0"c : Return 10
            End Select
            Return 0
        End Function

        ''' <summary>
        ''' Gets the digit represented by this object.
        ''' </summary>
        Public Overridable ReadOnly Property Digit() As Char
            Get
                ' The digit is derived from PulseCount rather than stored, so an override of
                ' PulseCount also changes the digit and the name.
                Return PulsesToDigit(PulseCount)
            End Get
        End Property

        ''' <summary>
        ''' Gets a humanly friendly name for this signal.
        ''' </summary>
        Public Overridable ReadOnly Property Name() As String Implements ISignal.Name
            Get
                Return "Pulse Dialing Digit " & Digit
            End Get
        End Property

        ''' <summary>
        ''' Gets the tyoe of this signal.  Will always return SignalType.PulseDialing.
        ''' </summary>
        Public ReadOnly Property SignalType As SignalType Implements ISignal.SignalType
            Get
                Return cyneLin.SignalType.PulseDialing
            End Get
        End Property

        ''' <summary>
        ''' Gets the total duration of the signal.
        ''' </summary>
        Public Overridable ReadOnly Property Duration() As TimeInterval Implements IFiniteSignal.Duration
            Get
                ' The total is break count times break interval plus make count times make
                ' interval; there is no trailing make. Digit '3' at the defaults gives 3 × 65 ms +
                ' 2 × 35 ms = 265 ms.
                Return TimeInterval.InSeconds((AverageBreakInterval.Value * Me.BreakIntervalCount) + (AverageMakeInterval.Value * Me.MakeIntervalCount))
            End Get
        End Property

        ''' <summary>
        '''  Provides a string representation of this object.
        ''' </summary>
        ''' <returns>A string representation of this object.</returns>
        Public Overrides Function ToString() As String
            Return Name
        End Function

    End Class

    ''' <summary>
    ''' Contains information associated with a detected pulse dialing digit.
    ''' </summary>
    Public Class DetectedPulseDialingDigit : Inherits PulseDialingDigit : Implements IDetectedSignal

        ''' <summary>
        ''' Holds the linestate edges in this detected pulse dialing digit.
        ''' </summary>
        ''' <remarks></remarks>
        Private _Edges As ObjectModel.ReadOnlyCollection(Of DetectedLineStateChange)

        ''' <summary>
        ''' Create the detected pulse dialing digit from a read only collection of edges.
        ''' </summary>
        Friend Sub New(ByVal Edges As Generic.List(Of DetectedLineStateChange))
            ' ToArray takes a snapshot, so later changes to the caller's list do not show here,
            ' and a null list throws. The implicit base constructor leaves the stored defaults,
            ' which the overrides below replace with values derived from these edges.
            _Edges = New ObjectModel.ReadOnlyCollection(Of DetectedLineStateChange)(Edges.ToArray)
        End Sub


        ''' <summary>
        ''' Returns the time of the detected edges in the digit.
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides ReadOnly Property AverageBreakInterval() As TimeInterval
            Get
                Dim avgBreak As TimeInterval = TimeInterval.InSeconds(0)
                Dim Count As Integer = 0
                ' Edges alternate, starting with the start of a break. The span from edge i to i+1
                ' is a break for even i and a make for odd i.
                For i As Integer = 0 To Edges.Count - 2
                    ' Only the first 20 edges count: at most 10 breaks, which is the pulse count
                    ' of digit '0'.
                    If i >= 20 Then Exit For
                    If i Mod 2 = 0 Then
                        ' Edges at 0, 65, 100, 165, 200 and 265 ms give three breaks of 65 ms,
                        ' averaging 65 ms.
                        avgBreak += Edges(i + 1).Time - Edges(i).Time
                        Count += 1
                    End If
                Next
                ' With fewer than two edges no interval is found, and zero is returned instead of
                ' dividing by zero.
                If Count > 0 Then avgBreak /= Count
                Return avgBreak
            End Get
        End Property

        ''' <summary>
        ''' Returns the time of the detected edges in the digit.
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides ReadOnly Property AverageMakeInterval() As TimeInterval
            Get
                Dim avgMake As TimeInterval = TimeInterval.InSeconds(0)
                Dim Count As Integer = 0
                For i As Integer = 0 To Edges.Count - 2
                    If i >= 20 Then Exit For
                    If i Mod 2 <> 0 Then
                        ' With the same edges, the makes are 35 ms and 35 ms, averaging 35 ms.
                        avgMake += Edges(i + 1).Time - Edges(i).Time
                        Count += 1
                    End If
                Next
                If Count > 0 Then avgMake /= Count
                Return avgMake
            End Get
        End Property

        ''' <summary>
        ''' Returns the pulse count in the digit.  This is simply a function of how many linestates were detected, if any.
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides ReadOnly Property PulseCount() As Integer
            Get
                ' There are two edges per pulse. An odd trailing edge is dropped by the integer
                ' division, so 7 edges count as 3 pulses.
                Return _Edges.Count \ 2
            End Get
        End Property

        ''' <summary>
        ''' How long puls ethe digit was in its detected passed state.
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides ReadOnly Property Duration() As TimeInterval
            Get
                With _Edges
                    ' The span runs from the first edge to the last; an empty edge collection
                    ' throws here.
                    Return .Item(.Count - 1).Time - .Item(0).Time
                End With
            End Get
        End Property

        ''' <summary>
        ''' Gets the detected line state changes associated with this object.
        ''' </summary>
        Public ReadOnly Property Edges() As ObjectModel.ReadOnlyCollection(Of DetectedLineStateChange)
            Get
                Return _Edges
            End Get
        End Property

        ''' <summary>
        ''' Gets the time of detection of the digit.
        ''' </summary>
        Public ReadOnly Property Time() As TimeStamp Implements IDetectedSignal.Time
            Get
                ' The digit is timed at its first edge, so at least one edge is required.
                Return _Edges(0).Time
            End Get
        End Property

        ''' <summary>
        ''' Gets a humanly friendly name for this signal.
        ''' </summary>
        Public Overrides ReadOnly Property Name() As String
            Get
                ' All three figures come from the edge-derived overrides, so this name shows
                ' measured timing, not the constructor defaults.
                Return MyBase.Name & "[Make=" & AverageMakeInterval & " Break = " & AverageBreakInterval & "  PPS=" & PulsesPerSecond & "]"
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Every phone bell releases a ringing signal.  A ringing signal is a tone with an associates DC value.  The best practice in using
    ''' device input lines is to only monitor the signals that are expected to be outside the sensitivity (if any) of the line state
    ''' thresholds.  The result being that a filter should be use to remove the DC value from the signal.
    ''' </summary>
    Public Class Ringing : Inherits Tone
        ''' <summary>
        ''' Holds the DC component of the ringing signal.
        ''' </summary>
        Private _DC As DCVoltage

        ''' <summary>
        ''' Creates a new instance of a ringing signal.
        ''' </summary>
        ''' <param name="Level">The amplitude of the sine wave component of the ringing signal.</param>
        ''' <param name="Freq">The frequency of the sine wave component.</param>
        ''' <param name="DC">The DC value associated with the ringing signal.</param>
        ''' <param name="Shape">The waveform of the signal.</param>
        Public Sub New(ByVal Level As SignalLevel, ByVal Freq As Frequency, ByVal DC As DCVoltage, ByVal Shape As Waveshape)
            MyBase.New(Level, Freq, Shape)
            Me._DC = DC
        End Sub

        ''' <summary>
        ''' Creates a new instance of a ringing signal.
        ''' </summary>
        ''' <param name="Level">The amplitude of the sine wave component of the ringing signal.</param>
        ''' <param name="Freq">The frequency of the sine wave component.</param>
        ''' <param name="DC">The DC value associated with the ringing signal.</param>
        Public Sub New(ByVal Level As SignalLevel, ByVal Freq As Frequency, ByVal DC As DCVoltage)
            MyBase.New(Level, Freq)
            Me._DC = DC
        End Sub

        ''' <summary>
        ''' Returns the name of this signal.
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides ReadOnly Property Name() As String
            Get
                ' The DC component is not part of the name.
                Return "Ringing (" & Level & "," & Frequency & ")"
            End Get
        End Property

        ''' <summary>
        ''' Returns the signal type.
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides ReadOnly Property SignalType() As SignalType
            Get
                Return cyneLin.SignalType.Ringing
            End Get
        End Property

        ''' <summary>
        ''' Returns the DC component of the ringing signal.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property DC() As DCVoltage
            Get
                ' Tone's equality operator compares frequency, level and shape only, so two
                ' ringing signals that differ only in DC compare as equal.
                Return _DC
            End Get
        End Property

        ''' <summary>
        '''  Provides a string representation of this object.
        ''' </summary>
        ''' <returns>A string representation of this object.</returns>
        Public Overrides Function ToString() As String
            Return Name
        End Function

    End Class

    ''' <summary>
    ''' Represents a ringing burst.  A ringing burst is a ringing signal that occurs for a finite time.  After some period of time,
    ''' signaling releases the ringing signal and the bell tone only lasts a set amount of time.  After a small interval of time,
    ''' the bell tone is interrupted again and a new bell tone is released.  The process repeats.  A ringing burst is the release
    ''' of bell tone for one of the periodically repeating bell tones.
    ''' </summary>
    Public Class RingingBurst : Inherits Ringing : Implements IFiniteSignal
        ''' <summary>
        ''' Holds the duration of the ringing burst.
        ''' </summary>
        Private _Duration As TimeInterval

        ''' <summary>
        ''' Creates a new instance of a ringing burst.
        ''' </summary>
        ''' <param name="Level">The amplitude of the sine wave component of the ringing signal.</param>
        ''' <param name="Freq">The frequency of the sine wave component.</param>
        ''' <param name="DC">The DC value associated with the ringing signal.</param>
        ''' <param name="Duration">The duration of the ringing burst.</param>
        Public Sub New(ByVal Level As SignalLevel, ByVal Freq As Frequency, ByVal DC As DCVoltage, ByVal Duration As TimeInterval)
            ' The three-argument base constructor is used, so a ringing burst is always
            ' sinusoidal.
            MyBase.New(Level, Freq, DC)
            Me._Duration = Duration
        End Sub

        ''' <summary>
        ''' Returns the duration of the ringing burst.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property Duration() As TimeInterval Implements IFiniteSignal.Duration
            Get
                Return _Duration
            End Get
        End Property

        ''' <summary>
        ''' Gets a humanly friendly name for this signal.
        ''' </summary>
        Public Overrides ReadOnly Property Name() As String
            Get
                Return MyBase.Name & " " & Duration
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Represents a detected ringing burst.
    ''' </summary>
    Public Class DetectedRingingBurst : Inherits RingingBurst : Implements IDetectedSignal
        ''' <summary>
        ''' Holds the time of detection.
        ''' </summary>
        Private _Time As TimeStamp

        ''' <summary>
        ''' Creates a new instance of a detected ringing burst.
        ''' </summary>
        ''' <param name="Time"></param>
        Friend Sub New(ByVal Time As TimeStamp, ByVal Level As SignalLevel, ByVal Freq As Frequency, ByVal DC As DCVoltage, ByVal Duration As TimeInterval)
            MyBase.New(Level, Freq, DC, Duration)
            _Time = Time
        End Sub

        ''' <summary>
        ''' Gets the time when the ringing burst was detected.
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property Time() As TimeStamp Implements IDetectedSignal.Time
            Get
                Return _Time
            End Get
        End Property

        ''' <summary>
        ''' Gets a humanly friendly name for this signal.
        ''' </summary>
        Public Overrides ReadOnly Property Name() As String
            Get
                Return MyBase.Name & " @ " & Time
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Represents a tone. A tone can be represented as either a sinusoidal tone or square wave, saw tooth or triangular tone.  In all cases,
    ''' a tone has a frequency, a level, and a waveform.
    ''' </summary>
    Public Class Tone : Implements ISignal, IComparable
        ''' <summary>
        ''' Defines the total net volage level of the tone.
        ''' </summary>
        Private _level As SignalLevel

        ''' <summary>
        ''' Defines the characteristic frequency of the tone.
        ''' </summary>
        Private _Freq As Frequency

        ''' <summary>
        ''' Defines the waveform shape of the tone.
        ''' </summary>
        Private _Shape As Waveshape = Waveshape.Sinusoiodal

        ''' <summary>
        ''' Creates a new instance of a tone.
        ''' </summary>
        ''' <param name="level">The amplitude of the tone.</param>
        ''' <param name="Freq">The frequency of the tone.</param>
        ''' <param name="Shape">The waveform of the tone.</param>
        Public Sub New(ByVal level As SignalLevel, ByVal Freq As Frequency, ByVal Shape As Waveshape)
            _level = level
            _Freq = Freq
            _Shape = Shape
        End Sub

        ''' <summary>
        ''' Creates a new instance of a sinusoidal tone.
        ''' </summary>
        ''' <param name="level">The amplitude of the tone.</param>
        ''' <param name="Freq">The frequency of the tone.</param>
        Public Sub New(ByVal level As SignalLevel, ByVal Freq As Frequency)
            ' Sinusoidal is the default shape.
            MyClass.New(level, Freq, Waveshape.Sinusoiodal)
        End Sub

        ''' <summary>
        '''  Provides a string representation of this object.
        ''' </summary>
        ''' <returns>A string representation of this object.</returns>
        Public Overrides Function ToString() As String
            Return Name
        End Function

        ''' <summary>
        ''' Gets or sets the net amplitude of the tone.  Note that for a tone, the amplitude level is associated with the net height
        ''' of the waveform.  For ringing tones, the ringing signal is comprised of two waveforms: a tone and a respective DC component.
        ''' For the ringing signal, the amplitude of the tone is what is being referred to.
        ''' </summary>
        Public ReadOnly Property Level() As SignalLevel
            Get
                Return _level
            End Get
        End Property

        ''' <summary>
        ''' Gets or sets the characteristic frequency for this tone.
        ''' </summary>
        Public ReadOnly Property Frequency() As Frequency
            Get
                Return _Freq
            End Get
        End Property

        ''' <summary>
        ''' Gets or sets the waveform shape of this tone.
        ''' </summary>
        Public ReadOnly Property Shape() As Waveshape
            Get
                Return _Shape
            End Get
        End Property

        ''' <summary>
        ''' Gets a humanly friendly name for this signal.
        ''' </summary>
        Public Overridable ReadOnly Property Name() As String Implements ISignal.Name
            Get
                Return "Tone " & Level & " @ " & Frequency
            End Get
        End Property

        ''' <summary>
        ''' The CompareTo method.
        ''' </summary>
        ''' <param name="obj">The object this object is being compared against.</param>
        ''' <returns>An integer indicating how this object, this.CompareTo(obj) compares with the obj object.  A negative number indicates 
        ''' this object has a lower frequency than obj.  A positive number indicates this object has a higher frequency than the obj object.
        ''' Zero indicates the objects are equal.</returns>
        Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
            ' Only a Tone or a subclass of Tone can be compared; any other type raises an
            ' ArgumentException.
            Dim t As Tone = TryCast(obj, Tone)
            If t Is Nothing Then Throw New ArgumentException("Cannot compare Tone to " & obj.ToString)
            ' Ordering uses frequency alone. Tones that differ only in level or shape compare as 0
            ' here, while the = operator calls them unequal.
            Return Frequency.CompareTo(t.Frequency)
        End Function

        ''' <summary>
        ''' Gets the signal type.  For the Tone class, this will always be cyneLin.SignalType.Tone.
        ''' </summary>
        Public Overridable ReadOnly Property SignalType() As SignalType Implements ISignal.SignalType
            Get
                Return cyneLin.SignalType.Tone
            End Get
        End Property

        ''' <summary>
        ''' Compares a tone to a second and determines whether or not they are equal to one another.
        ''' </summary>
        Public Overloads Shared Operator =(ByVal Tone1 As Tone, ByVal Tone2 As Tone) As Boolean
            If Tone1 Is Nothing AndAlso Tone2 Is Nothing Then Return True
            If Tone1 Is Nothing Xor Tone2 Is Nothing Then Return False
            ' The frequency and level comparisons use those types' own operators.
            If Tone1.Frequency <> Tone2.Frequency Then Return False
            If Tone1.Level <> Tone2.Level Then Return False
            ' Shapes are compared by reference. The shared Sinusoiodal, Triangular and Square
            ' instances each match only themselves, and two CustomWaveShape objects built from
            ' identical samples do not match.
            If Tone1.Shape IsNot Tone2.Shape Then Return False
            Return True
        End Operator

        ''' <summary>
        ''' Compares a tone to a second and determines whether or not they are unequal to one another.
        ''' </summary>
        ''' <param name="Tone1">The tone to compare.</param>
        ''' <param name="Tone2">The second tone to compare the first against.</param>
        Public Overloads Shared Operator <>(ByVal Tone1 As Tone, ByVal Tone2 As Tone) As Boolean
            Return Not (Tone1 = Tone2)
        End Operator
    End Class

    ''' <summary>
    ''' Waveshape is used to define the shape of a waveform.
    ''' </summary>
    Public Class Waveshape
        ''' <summary>
        ''' Defines the name of the shape.
        ''' </summary>
        Private _Name As String = ""

        ''' <summary>
        ''' Holds the crest factor of the shape.
        ''' </summary>
        Private _CrestFactor As Double = -1

        ''' <summary>
        ''' Defines a sinusoidal waveform.  The crest factor is intializes to the root of 2, the factor
        ''' that is squared to maniupaltes a root means squared (RMS) value into the equivalent voltage amplitude.
        ''' </summary>
        Public Shared ReadOnly Sinusoiodal As New Waveshape("Sinusoidal", Math.Sqrt(2))

        ''' <summary>
        ''' Defines a triangular waveform.  The crest factor is intializes to the root of 3, the factor
        ''' that is squared to maniupaltes a root means squared (RMS) value into the equivalent voltage amplitude.
        ''' </summary>
        Public Shared ReadOnly Triangular As New Waveshape("Triangular", Math.Sqrt(3))

        ''' <summary>
        ''' Defines a square waveform.  The crest factor is intializes to 1 as the total amplitude of the
        ''' signal is only 1 typical amplitude level.
        ''' </summary>
        Public Shared ReadOnly Square As New Waveshape("Square", 1)

        ''' <summary>
        ''' Returns the name of the shape.
        ''' </summary>
        Public Overridable ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        ''' <summary>
        ''' Returns a crest factor associated with the waveform shape.  The crest factor compared the means squared value to
        ''' the actual value of the signal.  The crest factor can be used to map between the two.
        ''' </summary>
        Public Overridable ReadOnly Property CrestFactor As Double
            Get
                ' The crest factor is peak divided by RMS. A 1 Vrms sine peaks at about 1.414 V, a
                ' triangle at about 1.732 V and a square at 1 V.
                Return _CrestFactor
            End Get
        End Property

        ''' <summary>
        ''' Creates a new instance of a waveshape.
        ''' </summary>
        ''' <param name="Name">The name of the waveform.</param>
        ''' <param name="CrestFactor">A crest factor can be used to map between the root means squared value and the actual light
        ''' voltage value for a particular wavefrom.</param>
        Protected Sub New(ByVal Name As String, ByVal CrestFactor As Double)
            _Name = Name
            _CrestFactor = CrestFactor
        End Sub

        ''' <summary>
        ''' Creates a new instance of a waveshape, defaulting the crest factor to 1.  Typically, this is reserved
        ''' for user defined waveforms with a non-unity crest factor.
        ''' </summary>
        ''' <param name="Name">The name of the waveform.</param>
        Protected Sub New(ByVal name As String)
            ' A crest factor of 1 means the peak equals the RMS, as for the square wave.
            Me.New(name, 1)
        End Sub

        ''' <summary>
        '''  Provides a string representation of this object.
        ''' </summary>
        ''' <returns>A string representation of this object.</returns>
        Public Overrides Function ToString() As String
            Return Name
        End Function

    End Class

    ''' <summary>
    ''' Represents a custom wave shape.
    ''' </summary>
    Public Class CustomWaveShape : Inherits Waveshape
        ''' <summary>
        ''' Holds the actual waveform sample of the custom shape.  The set of sample data points are normalized to orders of magnitude equal to 1.
        ''' </summary>
        Private _Samples() As Double

        ''' <summary>
        ''' Public read only property.
        ''' </summary>
        Public ReadOnly Property Samples As Double()
            Get
                ' This returns the stored array itself, not a copy, so writes through it change
                ' this shape.
                Return _Samples
            End Get
        End Property


        ''' <summary>
        ''' Creates a new instance of a custom waveform.
        ''' </summary>
        ''' <param name="ID">For internal use when creating new custom wave forms.</param>
        ''' <param name="Name">The name of the waveform.  This is not used internally.</param>
        ''' <param name="CrestFactor">A crest factor can be used to map between the root means squared value and the actual light
        ''' voltage value for a particular wavefrom.</param>
        ''' <param name="samples">The actual waveform sample.</param>
        ''' <remarks>The creator of this class should factor the crest scale in its normalization of the data reflected in the samples.</remarks>
        Protected Sub New(ByVal ID As Integer, ByVal Name As String, ByVal CrestFactor As Double, ByVal samples As Double())
            MyBase.New(Name, CrestFactor)
            _Samples = samples
            ' ID defaults to 0, and Create hands out IDs from 1 upward, so an ID of 0 never comes
            ' from Create.
            Me.ID = ID
        End Sub

        ''' <summary>
        ''' A shared variable for giving each custom waveshape a respective ID
        ''' </summary>
        Private Shared NextID As Integer = 1

        ''' <summary>
        ''' Shared reference used to syncronize access to the variable NextID.
        ''' </summary>
        Private Shared _lock As New Object

        ''' <summary>
        ''' A named shape that the device reports but that is not loaded here: it has no samples
        ''' and the ID 0.
        ''' </summary>
        Public Shared Function Create(ByVal Name As String) As CustomWaveShape
            Return New CustomWaveShape(0, Name, -1, {})
        End Function

        ''' <summary>
        ''' The ID object used for tracking a custom waveform object by scripting processors.
        ''' </summary>
        Friend ReadOnly ID As Integer = Nothing

        ''' <summary>
        ''' Creates a custom wave shape.
        ''' </summary>
        ''' <param name="Name">The name of the waveform.</param>
        ''' <param name="Samples">The actual waveform being sampled at a lower resolution.</param>
        ''' <returns>A custom wave shape.</returns>
        ''' <remarks>The data in {Samples} defines the waveform.  The first member of the array represents how
        ''' the waveform changes over the first interval.  The waveform begins its rise to its peak amplitude.
        ''' If the waveform has reached the peak ampitude after 1/4 of the waveform duration, the first {Samples/4}
        ''' members of the array will represent this period of the waveform.  The next {Samples/4} members 
        ''' will represent the fall/rise of the waveform to the first ensuing null state.  The next {Samples/4} members
        ''' represent the waveform cycling to its peak amplitude again.  The last {Samples/4} points represent the waveform 
        ''' transitioning again to its null state.</remarks>
        Public Shared Function Create(ByVal Name As String, ByVal Samples() As Double) As CustomWaveShape
            ' A null or empty array is rejected before the statistics divide by the sample count.
            If Samples Is Nothing OrElse Samples.Count <= 0 Then _
                Throw New ArgumentException("Cannot create custom waveshape with no samples specified")
            Dim Peak As Double = 0
            Dim Sum As Double = 0
            Dim Sum2 As Double = 0
            For Each x As Double In Samples
                ' Peak is the largest absolute sample, so negative excursions count as much as
                ' positive ones.
                If Math.Abs(x) > Peak Then Peak = Math.Abs(x)
                Sum += x
                Sum2 += (x * x)
            Next
            Dim PTs As Integer = Samples.Length
            ' This is the population variance, taken as the mean of squares minus the square of
            ' the mean, on the raw samples before scaling. Rounding can make it slightly negative,
            ' hence the clamp below. StdDev holds the variance until the square root below.
            Dim StdDev As Double = (Sum2 / PTs) - ((Sum * Sum) / (PTs * PTs))
            If StdDev > 0 Then
                StdDev = Math.Sqrt(StdDev)
            Else : StdDev = 0
            End If
            ' All-zero samples would make the scale below divide by zero.
            If Peak <= 0 Then Throw New ArgumentException("Cannot create a custom waveshape with all zero samples")
            Dim CF As Double = -1
            ' The crest factor is the peak over the standard deviation of the samples, which does
            ' not depend on their scale. For 0, 2, 0, -2 the sum is 0 and the sum of squares is 8,
            ' so the variance is 8/4 = 2, the deviation about 1.414 and the crest factor 2 / 1.414,
            ' about 1.414. A constant non-zero input has zero deviation and keeps -1.
            If StdDev > 0 Then CF = Peak / StdDev
            ' Scaling by 1/peak makes the largest magnitude exactly 1, so 0, 2, 0, -2 becomes 0,
            ' 1, 0, -1.
            Dim scale As Double = 1.0 / Peak
            Dim normalized(0 To Samples.Length - 1) As Double
            For I As Integer = 0 To Samples.Length - 1
                normalized(I) = Samples(I) * scale
            Next
            Dim NewID As Integer = Nothing
            ' The lock makes the read and the increment one step, so concurrent Create calls never
            ' get the same ID.
            SyncLock _lock
                NewID = NextID
                NextID += 1
            End SyncLock
            ' Construction happens outside the lock; only the ID reservation needs it.
            Return New CustomWaveShape(NewID, Name, CF, normalized)
        End Function

    End Class

End Namespace
