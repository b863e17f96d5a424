Imports Obtaza.cyneLin.HAL
Imports Obtaza.cyneLin.Scripting
Imports Obtaza.aiLibrary.Units

Namespace cyneLin
    ''' <summary>
    ''' Fixed limits of the unit. Every value is a constant set at construction, and none is taken
    ''' from the firmware descriptor.
    ''' </summary>
    Public Class AI5620Capabilities
        Inherits Capabilities
        Implements IToneGeneratorCapabilities
        Implements IFSKCapabilities
        Implements INoiseGeneratorCapabilities
        Implements IEchoCapabilities
        Implements IMeterPulseDetectorCapabilities
        Implements IScriptingCapabilities

        ''' <summary>
        ''' Tones are bounded to 20 Hz to 17 kHz, at up to 4 Vrms.
        ''' </summary>
        Private ReadOnly _ToneFrequencyMinimum As Frequency = Frequency.InHz(20)
        ''' <summary>
        ''' The tone frequency bounds span 17000 - 20 = 16980 Hz, and both are built through
        ''' Frequency.InHz, so they share one unit with the metering-pulse bounds below.
        ''' </summary>
        Private ReadOnly _ToneFrequencyMaximum As Frequency = Frequency.InHz(17000)
        ''' <summary>
        ''' The cap is in Vrms, so a sine wave at this 4.0 Vrms limit peaks at about 4.0 × 1.414 ≈
        ''' 5.66 V.
        ''' </summary>
        Private ReadOnly _ToneLevelMaximum As SignalLevel = SignalLevel.InVrms(4.0)
        ''' <summary>
        ''' This is a count of bits, not bytes; 8192 bits is 1024 bytes.
        ''' </summary>
        Private ReadOnly _FSKTransmitterBitsMaximum As Integer = 8192

        ''' <summary>
        ''' The properties for the AC, off-hook and on-hook resistance limits carry no Implements
        ''' clause, so they can be reached only through a reference typed as this class, not through
        ''' any of the listed interfaces.
        ''' </summary>
        Private ReadOnly _ACResistanceMinimum As Resistance = Resistance.InOhms(200)
        Private ReadOnly _ACResistanceMaximum As Resistance = Resistance.InOhms(1000)
        ''' <summary>
        ''' The off-hook DC window shares its 1000 Ω upper bound with the AC window but starts
        ''' lower, at 50 Ω instead of 200 Ω.
        ''' </summary>
        Private ReadOnly _OffHookDCResistanceMinimum As Resistance = Resistance.InOhms(50)
        Private ReadOnly _OffHookDCResistanceMaximum As Resistance = Resistance.InOhms(1000)
        ''' <summary>
        ''' 5000 kΩ is 5 MΩ. The programmable on-hook range below is narrower, 1 to 20 kΩ.
        ''' </summary>
        Private ReadOnly _OnHookDCResistanceMaximum As Resistance = Resistance.InKilohms(5000)
        ''' <summary>
        ''' This limit is built with InKilohms, while the off-hook limits use InOhms; 20 kΩ is 20000
        ''' Ω, twenty times the 1 kΩ minimum below.
        ''' </summary>
        Private ReadOnly _OnHookProgrammableDCResistanceMaximum As Resistance = Resistance.InKilohms(20)
        ''' <summary>
        ''' This pair is declared maximum first, unlike the others, but each property returns its
        ''' own field by name, so the order of declaration has no effect.
        ''' </summary>
        Private ReadOnly _OnHookProgrammableDCResistanceMinimum As Resistance = Resistance.InKilohms(1)

        ''' <summary>
        ''' The property returns this array itself, so a caller that writes to it changes what every
        ''' later caller sees.
        ''' </summary>
        Private ReadOnly _AvailableRingingLoads() As Double = New Double() {1, 2, 3, 4, 5, 6}

        ''' <summary>
        ''' Echo allows up to 25 ms delay, gain from -100 to 100, and at most 3 taps.
        ''' </summary>
        Private ReadOnly _EchoDelayMaximum As TimeInterval = TimeInterval.InMilliseconds(25)
        ''' <summary>
        ''' Echo gain is a bare Double with no unit type, and its range is symmetric about zero, a
        ''' full span of 200.
        ''' </summary>
        Private ReadOnly _EchoGainMaximum As Double = 100
        Private ReadOnly _EchoGainMinimum As Double = -100
        ''' <summary>
        ''' The tap limit is a plain count and is separate from the 25 ms delay bound, so either can
        ''' change without touching the other.
        ''' </summary>
        Private ReadOnly _EchoTapsMaximum As Integer = 3

        ''' <summary>
        ''' The noise cap of 2.0 Vrms is half the 4.0 Vrms tone cap. Unlike its neighbours, this
        ''' field is not ReadOnly, but no code in this class assigns it after the initialiser.
        ''' </summary>
        Private _NoiseLevelMaximum As SignalLevel = SignalLevel.InVrms(2.0)

        ''' <summary>
        ''' The tolerance is a bare Double, unlike the Frequency-typed bounds that follow.
        ''' </summary>
        Private ReadOnly _MeteringPulseFrequencyToleranceMaximum As Double = 2.0
        ''' <summary>
        ''' Metering-pulse detection covers 10 to 16.5 kHz, with at most 3 templates.
        ''' </summary>
        Private ReadOnly _MeteringPulseFrequencyMinimum As Frequency = Frequency.InHz(10000)
        ''' <summary>
        ''' The 10000 to 16500 Hz window spans 6500 Hz and ends below the 17 kHz tone maximum.
        ''' </summary>
        Private ReadOnly _MeteringPulseFrequencyMaximum As Frequency = Frequency.InHz(16500)
        ''' <summary>
        ''' This limit has the same value, 3, as the echo tap limit, but it is kept in its own
        ''' field.
        ''' </summary>
        Private ReadOnly _MeteringPulseTemplatesMaximum As Integer = 3

#Region " Scripting Capabilities "

        ''' <summary>
        ''' Script limits: 6 processors, and 300 for both global and local size.
        ''' </summary>
        Private ReadOnly _ScriptProcessors As Integer = 6
        ''' <summary>
        ''' The global and local sizes are equal here but held in separate fields, so each property
        ''' can change on its own.
        ''' </summary>
        Private ReadOnly _ScriptGlobalSize As Integer = 300
        Private ReadOnly _ScriptLocalSize As Integer = 300

#End Region

        ''' <summary>
        ''' Info is not read. Whether it is Nothing or not, the limits are the constants above.
        ''' </summary>
        Friend Sub New(ByVal Info As HALFirmwareDescriptor)
            ' The base constructor and all field initialisers have already run before this line,
            ' so every limit is set whichever way the check goes. The constructor is Friend, so
            ' only code in the same assembly can create an instance.
            If Info Is Nothing Then Return

        End Sub

        ''' <summary>
        ''' Each property returns its field directly, with no check or computation. Where an
        ''' Implements clause is present, it binds the property to the named interface member.
        ''' </summary>
        Public ReadOnly Property ToneFrequencyMaximum() As Frequency Implements IToneGeneratorCapabilities.ToneFrequencyMaximum
            Get
                Return _ToneFrequencyMaximum
            End Get
        End Property

        Public ReadOnly Property ToneLevelMaximum() As SignalLevel Implements IToneGeneratorCapabilities.ToneLevelMaximum
            Get
                Return _ToneLevelMaximum
            End Get
        End Property

        Public ReadOnly Property ToneFrequencyMinimum() As Frequency Implements IToneGeneratorCapabilities.ToneFrequencyMinimum
            Get
                Return _ToneFrequencyMinimum
            End Get
        End Property

        Public ReadOnly Property FSKTransmitterBitsMaximum() As Integer Implements IFSKCapabilities.FSKTransmitterBitsMaximum
            Get
                Return _FSKTransmitterBitsMaximum
            End Get
        End Property

        ''' <summary>
        ''' The AC minimum is 200 Ω, and it pairs with ACResistanceMaximum to bound the AC window.
        ''' </summary>
        Public ReadOnly Property ACResistanceMinimum() As Resistance
            Get
                Return _ACResistanceMinimum
            End Get
        End Property

        Public ReadOnly Property ACResistanceMaximum() As Resistance
            Get
                Return _ACResistanceMaximum
            End Get
        End Property

        Public ReadOnly Property OffHookDCResistanceMinimum() As Resistance
            Get
                Return _OffHookDCResistanceMinimum
            End Get
        End Property

        Public ReadOnly Property OffHookDCResistanceMaximum() As Resistance
            Get
                Return _OffHookDCResistanceMaximum
            End Get
        End Property

        ''' <summary>
        ''' This returns the 5000 kΩ limit, not the narrower 20 kΩ programmable maximum that the
        ''' next property returns.
        ''' </summary>
        Public ReadOnly Property OnHookDCResistanceMaximum() As Resistance
            Get
                Return _OnHookDCResistanceMaximum
            End Get
        End Property

        Public ReadOnly Property OnHookProgrammableDCResistanceMaximum() As Resistance
            Get
                Return _OnHookProgrammableDCResistanceMaximum
            End Get
        End Property

        Public ReadOnly Property OnHookProgrammableDCResistanceMinimum() As Resistance
            Get
                Return _OnHookProgrammableDCResistanceMinimum
            End Get
        End Property

        ''' <summary>
        ''' The loads are a plain Double() of the whole numbers 1 through 6, not a unit type like
        ''' the other limits.
        ''' </summary>
        Public ReadOnly Property AvailableRingingLoads() As Double()
            Get
                Return _AvailableRingingLoads
            End Get
        End Property

        ''' <summary>
        ''' The delay is a TimeInterval built from 25 milliseconds, the only time-typed limit in the
        ''' class.
        ''' </summary>
        Public ReadOnly Property EchoDelayMaximum() As TimeInterval Implements IEchoCapabilities.EchoDelayMaximum
            Get
                Return _EchoDelayMaximum
            End Get
        End Property

        Public ReadOnly Property EchoGainMaximum() As Double Implements IEchoCapabilities.EchoGainMaximum
            Get
                Return _EchoGainMaximum
            End Get
        End Property

        Public ReadOnly Property EchoGainMinimum() As Double Implements IEchoCapabilities.EchoGainMinimum
            Get
                Return _EchoGainMinimum
            End Get
        End Property

        Public ReadOnly Property EchoTapsMaximum() As Integer Implements IEchoCapabilities.EchoTapsMaximum
            Get
                Return _EchoTapsMaximum
            End Get
        End Property

        ''' <summary>
        ''' The noise maximum is served from the field that is not ReadOnly, and it returns whatever
        ''' value that field holds.
        ''' </summary>
        Public ReadOnly Property NoiseLevelMaximum() As SignalLevel Implements INoiseGeneratorCapabilities.NoiseLevelMaximum
            Get
                Return _NoiseLevelMaximum
            End Get
        End Property

        Public ReadOnly Property MeteringPulseFrequencyMaximum() As Frequency Implements IMeterPulseDetectorCapabilities.MeteringPulseFrequencyMaximum
            Get
                Return _MeteringPulseFrequencyMaximum
            End Get
        End Property

        ''' <summary>
        ''' The tolerance property returns the bare 2.0 with no unit conversion.
        ''' </summary>
        Public ReadOnly Property MeteringPulseFrequencyToleranceMaximum() As Double Implements IMeterPulseDetectorCapabilities.MeteringPulseFrequencyToleranceMaximum
            Get
                Return _MeteringPulseFrequencyToleranceMaximum
            End Get
        End Property

        Public ReadOnly Property MeteringPulseFrequencyMinimum() As Frequency Implements IMeterPulseDetectorCapabilities.MeteringPulseFrequencyMinimum
            Get
                Return _MeteringPulseFrequencyMinimum
            End Get
        End Property

        ''' <summary>
        ''' This template count comes from the interface for the metering-pulse detector, not from
        ''' the echo interface, even though both limits are 3.
        ''' </summary>
        Public ReadOnly Property MeteringPulseTemplatesMaximum() As Integer Implements IMeterPulseDetectorCapabilities.MeteringPulseTemplatesMaximum
            Get
                Return _MeteringPulseTemplatesMaximum
            End Get
        End Property

        ''' <summary>
        ''' ScriptGlobalSize and ScriptLocalSize both return 300 but read different fields.
        ''' </summary>
        Public ReadOnly Property ScriptGlobalSize() As Integer Implements IScriptingCapabilities.ScriptGlobalSize
            Get
                Return _ScriptGlobalSize
            End Get
        End Property

        Public ReadOnly Property ScriptLocalSize() As Integer Implements IScriptingCapabilities.ScriptLocalSize
            Get
                Return _ScriptLocalSize
            End Get
        End Property

        ''' <summary>
        ''' The property name differs from its backing field _ScriptProcessors; it returns 6.
        ''' </summary>
        Public ReadOnly Property ScriptProcessorCount() As Integer Implements IScriptingCapabilities.ScriptProcessorCount
            Get
                Return _ScriptProcessors
            End Get
        End Property


    End Class
End Namespace
