Namespace cyneLin
    ''' <summary>Defines the signaling parameters for a transmission of FSK data</summary>
    Public Class FSKPhysicalSettings
        Private _MarkLevel As SignalLevel
        Private _MarkFrequency As Frequency
        Private _SpaceLevel As SignalLevel
        Private _SpaceFrequency As Frequency
        Private _MarkBitDuration As TimeInterval
        Private _SpaceBitDuration As TimeInterval

        ''' <summary>Defines the FSK Physical Signal settings given defined average, mark and space levels, mark and space frequencies 
        ''' and frequency and baud rate (bits per second)</summary>
        ''' <param name="MarkLevel">The Mark tone level</param>
        ''' <param name="Spacelevel">The Space tone level</param>
        ''' <param name="MarkFrequency">The Mark tone frequency</param>
        ''' <param name="SpaceFrequency">The Space tone frequency</param>
        ''' <param name="Baud">The rate of transimission in cycles or bits per second</param>
        Public Sub New(ByVal MarkLevel As SignalLevel, ByVal Spacelevel As SignalLevel, ByVal MarkFrequency As Frequency, ByVal SpaceFrequency As Frequency, ByVal Baud As Frequency)
            _MarkLevel = MarkLevel : _MarkFrequency = MarkFrequency : _SpaceLevel = Spacelevel : _SpaceFrequency = SpaceFrequency
            ' SetBaud sets both bit durations to 1 / Baud, so this overload always produces equal
            ' mark and space bits.
            SetBaud(Baud)
        End Sub

        ''' <summary>Defines the FSK physical timing settings given the mark and space levels, mark and space frequencies and mark and space bit durations</summary>
        Public Sub New(ByVal MarkLevel As SignalLevel, ByVal Spacelevel As SignalLevel, ByVal MarkFrequency As Frequency, ByVal SpaceFrequency As Frequency, ByVal MarkBitDuration As TimeInterval, ByVal SpaceBitDuration As TimeInterval)
            _MarkLevel = MarkLevel : _MarkFrequency = MarkFrequency : _SpaceLevel = Spacelevel : _SpaceFrequency = SpaceFrequency
            ' Unequal mark and space durations are accepted here without validation. Baud then
            ' reports the rate for the mean bit time.
            _MarkBitDuration = MarkBitDuration : _SpaceBitDuration = SpaceBitDuration
        End Sub

        ''' <summary>Defines the FSK physical timing settings given the average and twist levels, mark and space frequencies and baud</summary>
        Public Sub New(ByVal MarkFrequency As Frequency, ByVal SpaceFrequency As Frequency, ByVal AverageLevel As SignalLevel, ByVal Twist As UnitlessQuantity, ByVal Baud As Frequency)
            _MarkFrequency = MarkFrequency : _SpaceFrequency = SpaceFrequency
            ' Mark and space levels are derived only here. The split is not the one DualToneSignal
            ' uses; see CalculateTwist below.
            CalculateTwist(AverageLevel, Twist, _MarkLevel, _SpaceLevel)
            SetBaud(Baud)
        End Sub

        ''' <summary>Defines the no twist FSK physical timing settings given the average (and mark/space) levels, mark and space frequencies and baud</summary>
        Public Sub New(ByVal MarkFrequency As Frequency, ByVal SpaceFrequency As Frequency, ByVal CarrierLevel As SignalLevel, ByVal Baud As Frequency)
            Me.New(MarkFrequency, SpaceFrequency, CarrierLevel, UnitlessQuantity.IndB(0), Baud)
        End Sub

        ''' <summary>Sets the mark and space interval times given the baud rate of transmission</summary>
        Private Sub SetBaud(ByVal Baud As Frequency)
            ' A Nothing or non-positive baud is rejected before any division, so bit durations are
            ' never infinite or negative.
            If Baud Is Nothing OrElse Baud.Value <= 0 Then Throw New ArgumentException("Invalid baud rate " & CType(Baud, PhysicalMeasure))
            ' For example, 1200 baud gives 1 / 1200 s, about 833.3 microseconds per bit.
            Me._MarkBitDuration = TimeInterval.InSeconds(1 / Baud.Value)
            Me._SpaceBitDuration = TimeInterval.InSeconds(1 / Baud.Value)
        End Sub

        ''' <summary>Returns the Mark Level (lower frequency) tone level</summary>
        Public ReadOnly Property MarkLevel() As SignalLevel
            Get
                Return Me._MarkLevel
            End Get
        End Property

        ''' <summary>Returns the Mark (lower frequency) tone</summary>
        Public ReadOnly Property MarkFrequency() As Frequency
            Get
                Return Me._MarkFrequency
            End Get
        End Property

        ''' <summary>Returns the Space (Higher) Frequency level</summary>
        Public ReadOnly Property SpaceLevel() As SignalLevel
            Get
                Return Me._SpaceLevel
            End Get
        End Property
        ''' <summary>Returns the twist of the Frequency levels</summary>
        Public ReadOnly Property Twist() As UnitlessQuantity
            Get
                Return Me.SpaceLevel / Me.MarkLevel
            End Get
        End Property

        ''' <summary>Returns the Space (Higher) Frequency</summary>
        Public ReadOnly Property SpaceFrequency() As Frequency
            Get
                Return Me._SpaceFrequency
            End Get
        End Property
        ''' <summary>Returns the duration of a Mark bit</summary>
        Public ReadOnly Property MarkBitDuration() As TimeInterval
            Get
                Return Me._MarkBitDuration
            End Get
        End Property

        ''' <summary>Returns the duration of a Space bit</summary>
        Public ReadOnly Property SpaceBitDuration() As TimeInterval
            Get
                Return Me._SpaceBitDuration
            End Get
        End Property

        ''' <summary>Returns the baud (rate) of data transmission in cycles or bits per second</summary>
        Public ReadOnly Property Baud() As Frequency
            Get
                ' A zero total would divide by zero, so that case, and a negative total, throws
                ' instead.
                If Me._SpaceBitDuration.Value + Me._MarkBitDuration.Value <= 0 Then Throw New ArgumentException("Unable to calculate baud rate due to invalid mark and space bit time(s)")
                ' This is the inverse of the mean bit duration. Equal bits of 1/1200 s give 1200
                ' baud, and a 1 ms mark with a 0.5 ms space gives 2 / 0.0015, about 1333.3 baud.
                Return Frequency.InHz(2 / (Me._SpaceBitDuration.Value + Me._MarkBitDuration.Value))
            End Get
        End Property

        ''' <summary>Calculates the twist given the average level and twist required</summary>
        ''' <param name="AverageLevel">The average level </param>
        ''' <param name="Twist">The twist which sets the amounot of deviation between the mark and space levels from the average</param>
        ''' <param name="MarkLevel">Return Parameter the level of the mark tone</param>
        ''' <param name="SpaceLevel">Return Parameter Level of the space tone </param>
        Public Shared Sub CalculateTwist(ByVal AverageLevel As SignalLevel, ByVal Twist As UnitlessQuantity, _
                                            ByRef MarkLevel As SignalLevel, ByRef SpaceLevel As SignalLevel)
            ' This splits the level linearly in Vrms, not by power. The mean of mark and space
            ' equals AverageLevel and space / mark = r.
            Dim AverageVrms As Double = CType(AverageLevel.ToVrms, PhysicalMeasure)
            Dim RelativeLevel As Double = Twist.ToAbsolute.Value
            ' Zero or negative r would give a zero or negative level, so it is rejected.
            If RelativeLevel <= 0 Then Throw New ArgumentException("Twist specification must result in an absolute number which is greater than zero")
            ' For example, with a 1 Vrms average and r = 3, mark is 0.5 Vrms and space is 1.5
            ' Vrms. With r = 1 both equal the average.
            MarkLevel = SignalLevel.InVrms(2 * AverageVrms / (RelativeLevel + 1))
            SpaceLevel = SignalLevel.InVrms(2 * RelativeLevel * AverageVrms / (RelativeLevel + 1))
        End Sub

        ''' <summary>Returns the FSK Mark Frequency used for the specified Caller ID Standard FSK transmission.  The Mark Frequency refers to the lower of two frequencies that 
        ''' define a specific FSK signal</summary>
        ''' <param name="Standard">The standard whose mark frequency is returned</param>
        Public Shared Function GetMarkFrequency(ByVal Standard As CallerIDStandardBody) As Frequency
            Select Case Standard
                Case CallerIDStandardBody.ETSI : Return Frequency.InHz(1300)
                Case CallerIDStandardBody.TIA_Telecordia : Return Frequency.InHz(1200)
                ' Only ETSI and TIA_Telecordia are mapped. Any other standard throws rather than
                ' falling back to a default.
                Case Else : Throw New System.NotSupportedException("Standard " & Standard.ToString & " is not supported")
            End Select
        End Function

        ''' <summary>Returns the FSK Space Frequency used for the specified Caller ID Standard FSK transmission.  The Space Frequency refers to the higher of the two frequencies that define a specific FSK signal</summary>
        ''' <param name="Standard">The standard whose space frequency is returned</param>
        Public Shared Function GetSpaceFrequency(ByVal Standard As CallerIDStandardBody) As Frequency
            Select Case Standard
                Case CallerIDStandardBody.ETSI : Return Frequency.InHz(2100)
                Case CallerIDStandardBody.TIA_Telecordia : Return Frequency.InHz(2200)
                Case Else : Throw New System.NotSupportedException("Standard " & Standard.ToString & " is not supported")
            End Select
        End Function

        ''' <summary>Returns the baud rate used for the specified Caller ID Standard FSK transmission</summary>
        ''' <param name="Standard">The standard whose baud rate is returned</param>
        Public Shared Function GetBaud(ByVal Standard As CallerIDStandardBody) As Frequency
            Select Case Standard
                Case CallerIDStandardBody.TIA_Telecordia, CallerIDStandardBody.ETSI
                    ' Both supported standards use the same 1200 baud.
                    Return Frequency.InHz(1200)
                Case Else : Throw New System.NotSupportedException("Standard " & Standard.ToString & " is not supported")
            End Select
        End Function

        ''' <summary>Returns the default FSK Transmission parameters from Teleordia Standards</summary>
        Public Shared Function GetDefaults() As FSKPhysicalSettings
            ' The defaults are TIA_Telecordia frequencies of 1200 Hz mark and 2200 Hz space, 1200
            ' baud, -10 dBV and 0 dB twist.
            Return GetDefaults(CallerIDStandardBody.TIA_Telecordia, SignalLevel.IndBV(-10))
        End Function

        ''' <summary>Returns the default FSK Transmission parameters for a specific defined level</summary>
        ''' <param name="Standard">The standard</param>
        ''' <param name="AverageLevel">The average level of the transmission in dB with respect to 1 milliwatt measured over 600 Ohm</param>
        Public Shared Function GetDefaults(ByVal Standard As CallerIDStandardBody, ByVal AverageLevel As SignalLevel) As FSKPhysicalSettings
            Return GetDefaults(Standard, AverageLevel, UnitlessQuantity.IndB(0))
        End Function

        ''' <summary>Returns the default FSK Transmission parameters for a specific defined level and twist</summary>
        ''' <param name="Standard">The standard</param>
        ''' <param name="AverageLevel">The average level of the transmission in dB with respect to one Milliwatt measured over 600 Ohm</param>
        ''' <param name="Twist">The difference in levels between the lower and higher frequency tones</param>
        Public Shared Function GetDefaults(ByVal Standard As CallerIDStandardBody, ByVal AverageLevel As SignalLevel, ByVal Twist As UnitlessQuantity) As FSKPhysicalSettings
            ' An unsupported standard throws from the first lookup before any settings object is
            ' created.
            Return New FSKPhysicalSettings(GetMarkFrequency(Standard), GetSpaceFrequency(Standard), AverageLevel, Twist, GetBaud(Standard))
        End Function
    End Class

    ''' <summary>A signal which represents an Frequency Shift Data Transmission</summary>
    ''' <remarks>FSK is the primary means for moden data transmsission and formerly Caller ID parameter display.</remarks>
    Public Class FSKTransmission
        Implements ISignal
        Private ReadOnly _BitPattern As New BitPattern
        ''' <summary>
        ''' Both constructors overwrite this default with the settings they are passed.
        ''' </summary>
        Private ReadOnly _SignalSettings As FSKPhysicalSettings = FSKPhysicalSettings.GetDefaults
        ''' <summary>Constructs an empty bit pattern with the provided signal params</summary>
        ''' <remarks>The empty bit pattern must be filled before the parameters may be accessed</remarks>
        Public Sub New(ByVal PhysicalSettings As FSKPhysicalSettings)
            ' The bit pattern stays the empty one created by the field initializer.
            _SignalSettings = PhysicalSettings
        End Sub

        ''' <summary>Constructs a transmission signal which sends the provided bitpattern and using the signal parameters provided</summary>
        Public Sub New(ByVal BitPattern As BitPattern, ByVal PhysicalSettings As FSKPhysicalSettings)
            _BitPattern = BitPattern : _SignalSettings = PhysicalSettings
        End Sub

        ''' <summary>Returns the Bit Pattern of the Transmission</summary>
        Public ReadOnly Property BitPattern() As BitPattern
            Get
                Return _BitPattern
            End Get
        End Property

        ''' <summary>Returns the physical signaling parameters</summary>
        Public ReadOnly Property PhysicalSettings() As FSKPhysicalSettings
            Get
                Return Me._SignalSettings
            End Get
        End Property

        ''' <summary>Returns the duration of the transmission</summary>
        ''' <remarks>Returns zero duration if the transmission cannot be resolved with the transmission information provided</remarks>
        Public ReadOnly Property Duration() As TimeInterval
            Get
                Try
                    ' For example, 120 bits at 1200 baud gives 0.1 s. Any failure, such as missing
                    ' settings or an invalid baud, is caught and reported as zero duration.
                    Return TimeInterval.InSeconds(Me._BitPattern.BitCount / Me._SignalSettings.Baud.Value)
                Catch ex As Exception
                    Return TimeInterval.InSeconds(0)
                End Try
            End Get
        End Property


        Public ReadOnly Property Name() As String Implements ISignal.Name
            Get
                Return "FSK Transmission"
            End Get
        End Property
        Public ReadOnly Property SignalType() As SignalType Implements ISignal.SignalType
            Get
                Return SignalType.FSK
            End Get
        End Property

    End Class

    ''' <summary>Ddefines a detected FSK transmission and implements <see cref="IDetectedSignal">detected signal<see></summary>
    Public Class DetectedFSKTransmission
        Implements IFiniteSignal, IDetectedSignal
        Private _Time As TimeStamp, _Data As FSKData
        Private _Duration As TimeInterval
        Friend Sub New(ByVal Time As TimeStamp, ByVal Data As FSKData, ByVal Duration As TimeInterval)
            _Time = Time
            _Duration = Duration
            _Data = Data
        End Sub

        Public ReadOnly Property Data() As FSKData
            Get
                Return Me._Data
            End Get
        End Property

        Public Overridable ReadOnly Property Name() As String Implements ISignal.Name
            Get
                ' When decoded data is present, its text is used as the name. Otherwise the name
                ' falls back to the detection time.
                If Me._Data IsNot Nothing Then Return Me._Data.ToString
                Return "Detected FSK @ " & Me.Time
            End Get
        End Property

        Public ReadOnly Property Duration() As TimeInterval Implements IFiniteSignal.Duration
            Get
                Return Me._Duration
            End Get
        End Property

        Public ReadOnly Property Time() As TimeStamp Implements IDetectedSignal.Time
            Get
                Return _Time
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return Name
        End Function

        Public ReadOnly Property SignalType() As SignalType Implements ISignal.SignalType
            Get
                Return SignalType.FSK
            End Get
        End Property
    End Class

End Namespace
