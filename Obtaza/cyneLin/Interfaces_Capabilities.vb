Namespace cyneLin

    ''' <summary>
    ''' Every member is a read-only property, so callers can read echo limits through this interface
    ''' but never set them.
    ''' </summary>
    Friend Interface IEchoCapabilities

        ''' <summary>
        ''' Each capability interface exposes only upper or lower bounds, as the device reports
        ''' them.
        ''' </summary>
        ReadOnly Property EchoDelayMaximum() As TimeInterval

        ''' <summary>
        ''' The gain bounds are plain Doubles, unlike the delay bound, which uses the TimeInterval
        ''' type.
        ''' </summary>
        ReadOnly Property EchoGainMaximum() As Double

        ReadOnly Property EchoGainMinimum() As Double

        ReadOnly Property EchoTapsMaximum() As Integer

    End Interface

    ''' <summary>
    ''' This holds a single limit, the most FSK transmitter bits, and does not inherit
    ''' ICapabilities.
    ''' </summary>
    Friend Interface IFSKCapabilities

        ReadOnly Property FSKTransmitterBitsMaximum() As Integer

    End Interface

    Friend Interface IMeterPulseDetectorCapabilities

        ''' <summary>
        ''' The tolerance is a plain Double, while the two frequency bounds below use the Frequency
        ''' type.
        ''' </summary>
        ReadOnly Property MeteringPulseFrequencyToleranceMaximum() As Double

        ReadOnly Property MeteringPulseFrequencyMinimum() As Frequency

        ReadOnly Property MeteringPulseFrequencyMaximum() As Frequency

        ReadOnly Property MeteringPulseTemplatesMaximum() As Integer

    End Interface

    Friend Interface INoiseGeneratorCapabilities

        ReadOnly Property NoiseLevelMaximum() As SignalLevel

    End Interface

    ''' <summary>
    ''' Only the ring and tone capabilities inherit ICapabilities.
    ''' </summary>
    Friend Interface IRingGeneratorCapabilities
        Inherits ICapabilities

        ''' <summary>
        ''' Ring limits cover a level, a frequency range and a DC voltage range, each as its own
        ''' type.
        ''' </summary>
        ReadOnly Property RingLevelMaximum() As SignalLevel

        ReadOnly Property RingFrequencyMinimum() As Frequency

        ReadOnly Property RingFrequencyMaximum() As Frequency

        ReadOnly Property RingDCMinimum() As DCVoltage

        ReadOnly Property RingDCMaximum() As DCVoltage

    End Interface

    ''' <summary>
    ''' These follow the ring capabilities' pattern, but have no DC bounds.
    ''' </summary>
    Friend Interface IToneGeneratorCapabilities
        Inherits ICapabilities

        ReadOnly Property ToneLevelMaximum() As SignalLevel

        ReadOnly Property ToneFrequencyMinimum() As Frequency

        ReadOnly Property ToneFrequencyMaximum() As Frequency

    End Interface

End Namespace
