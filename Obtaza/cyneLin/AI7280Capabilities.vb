' Holds the operating limits of an AI-7280 and exposes them through the tone, ring, noise, FSK,
' echo and scripting capability interfaces. Most limits come from field initializers and never
' change after construction. The constructor takes the firmware descriptor and a high-output
' option, and for newer firmware it widens the source voltage range and may raise the loop current
' ceiling. The source voltage, loop current and off-hook threshold properties are public but
' implement no interface member, so callers holding only an interface cannot read them.
Imports Obtaza.cyneLin.BaseClasses

Namespace cyneLin
Public Class AI7280Capabilities
    Inherits Capabilities
    Implements IToneGeneratorCapabilities, IRingGeneratorCapabilities, INoiseGeneratorCapabilities, IFSKCapabilities, IEchoCapabilities, Scripting.IScriptingCapabilities

    ''' <summary>
    ''' These firmware thresholds are shared by all instances and are compared against the
    ''' descriptor's FirmwareVersion in the constructor.
    ''' </summary>
    Private Shared _HighVoltageOutputVersion As New Version(3, 11)
    Private Shared _ExtendedoutputVersion As New Version(4, 14)

    ''' <summary>
    ''' Field initializers have already run when this body executes, so each assignment here
    ''' overwrites a default declared below. Because the fields are ReadOnly, a constructor is the
    ''' only place they can change. A null descriptor throws ArgumentNullException before any field
    ''' is touched.
    ''' </summary>
    Friend Sub New(ByVal HighOutputOption As Boolean, ByVal Info As HALFirmwareDescriptor)
        If Info Is Nothing Then Throw New ArgumentNullException
        With Info

            ' The firmware must be strictly newer than 3.11 for anything to change. At 3.11 or
            ' earlier, the 55 V maximum and 15 V minimum defaults remain.
            If .FirmwareVersion > _HighVoltageOutputVersion Then
                ' The 105 V / 105 mA range needs both conditions. For example, firmware 4.14 with
                ' HighOutputOption True gets it, while 4.14 with False, or 4.0 with True, falls to
                ' the 72 V branch.
                If .FirmwareVersion >= _ExtendedoutputVersion AndAlso HighOutputOption <> False Then
                    _SourceVoltageMaximum = DCVoltage.InVolts(105)
                    _SourceVoltageMinimum = DCVoltage.InVolts(0) 'Followed LabView V1.13b.
                    _LoopCurrentMaximum = DCCurrent.InMilliAmps(105)
                    _SourceVoltageMinimum = DCVoltage.InVolts(0) 'Followed LabView V1.13b.
                Else
                    ' The loop current limits keep their 15 to 55 mA defaults in this branch.
                    _SourceVoltageMaximum = DCVoltage.InVolts(72)
                    _SourceVoltageMinimum = DCVoltage.InVolts(0) 'Followed LabView V1.13b.
                End If
            End If

        End With
    End Sub

    ''' <summary>
    ''' These values are the defaults for firmware at or below the high-voltage threshold. The
    ''' constructor may replace only the source voltage limits and the loop current maximum.
    ''' </summary>
    Private ReadOnly _SourceVoltageMaximum As DCVoltage = DCVoltage.InVolts(55)
    Private ReadOnly _SourceVoltageMinimum As DCVoltage = DCVoltage.InVolts(15)
    Private ReadOnly _LoopCurrentMaximum As DCCurrent = DCCurrent.InMilliAmps(55)
    Private ReadOnly _LoopCurrentMinimum As DCCurrent = DCCurrent.InMilliAmps(15)
    Private ReadOnly _OffHookCurrentThresholdMinimum As DCCurrent = DCCurrent.InMilliAmps(5)
    Private ReadOnly _OffHookCurrentThresholdMaximum As DCCurrent = DCCurrent.InMilliAmps(25)
    Private ReadOnly _EchoDelayMaximum As TimeInterval = TimeInterval.InMilliseconds(25)
    Private ReadOnly _EchoGainMaximum As Double = 100 '% Is this accurate ?
    Private ReadOnly _EchoGainMinimum As Double = -100 '% Is this accurate ?
    Private ReadOnly _EchoTapsMaximum As Integer = 3
    ''' <summary>
    ''' Noise, ring and tone levels are given only as maxima. This class exposes no minimum level
    ''' for them.
    ''' </summary>
    Private ReadOnly _NoiseLevelMaximum As SignalLevel = SignalLevel.InVrms(2)
    Private ReadOnly _RingLevelMaximum As SignalLevel = SignalLevel.InVrms(80)
    Private ReadOnly _RingFrequencyMinimum As Frequency = Frequency.InHz(10)
    Private ReadOnly _RingFrequencyMaximum As Frequency = Frequency.InHz(100)
    Private ReadOnly _RingDCMinimum As DCVoltage = DCVoltage.InVolts(15)
    Private ReadOnly _RingDCMaximum As DCVoltage = DCVoltage.InVolts(55)
    Private ReadOnly _ToneFrequencyMinimum As Frequency = Frequency.InHz(20)
    Private ReadOnly _ToneFrequencyMaximum As Frequency = Frequency.InHz(18000)
    Private ReadOnly _ToneLevelMaximum As SignalLevel = SignalLevel.InVrms(4)
    Private ReadOnly _FSKTransmitterBitsMaximum As Integer = 8192

    Private ReadOnly _ScriptProcessors As Integer = 6

    Private ReadOnly _ScriptGlobalSize As Integer = 300
    Private ReadOnly _ScriptLocalSize As Integer = 300

    Public ReadOnly Property SourceVoltageMaximum As DCVoltage
        Get
            Return _SourceVoltageMaximum
        End Get
    End Property

    Public ReadOnly Property SourceVoltageMinimum As DCVoltage
        Get
            Return _SourceVoltageMinimum
        End Get
    End Property

    Public ReadOnly Property LoopCurrentMaximum As DCCurrent
        Get
            Return _LoopCurrentMaximum
        End Get
    End Property

    Public ReadOnly Property LoopCurrentMinimum As DCCurrent
        Get
            Return _LoopCurrentMinimum
        End Get
    End Property

    Public ReadOnly Property OffHookCurrentThresholdMinimum As DCCurrent
        Get
            Return _OffHookCurrentThresholdMinimum
        End Get
    End Property

    Public ReadOnly Property OffHookCurrentThresholdMaximum As DCCurrent
        Get
            Return _OffHookCurrentThresholdMaximum
        End Get
    End Property

    Public ReadOnly Property EchoDelayMaximum As TimeInterval Implements IEchoCapabilities.EchoDelayMaximum
        Get
            Return _EchoDelayMaximum
        End Get
    End Property

    Public ReadOnly Property EchoGainMaximum As Double Implements IEchoCapabilities.EchoGainMaximum
        Get
            Return _EchoGainMaximum
        End Get
    End Property

    Public ReadOnly Property EchoGainMinimum As Double Implements IEchoCapabilities.EchoGainMinimum
        Get
            Return _EchoGainMinimum
        End Get
    End Property

    Public ReadOnly Property EchoTapsMaximum As Integer Implements IEchoCapabilities.EchoTapsMaximum
        Get
            Return _EchoTapsMaximum
        End Get
    End Property

    Public ReadOnly Property NoiseLevelMaximum As SignalLevel Implements INoiseGeneratorCapabilities.NoiseLevelMaximum
        Get
            Return _NoiseLevelMaximum
        End Get
    End Property

    Public ReadOnly Property RingDCMaximum As DCVoltage Implements IRingGeneratorCapabilities.RingDCMaximum
        Get
            Return _RingDCMaximum
        End Get
    End Property

    Public ReadOnly Property RingDCMinimum As DCVoltage Implements IRingGeneratorCapabilities.RingDCMinimum
        Get
            Return _RingDCMinimum
        End Get
    End Property

    Public ReadOnly Property RingFrequencyMaximum As Frequency Implements IRingGeneratorCapabilities.RingFrequencyMaximum
        Get
            Return _RingFrequencyMaximum
        End Get
    End Property

    Public ReadOnly Property RingFrequencyMinimum As Frequency Implements IRingGeneratorCapabilities.RingFrequencyMinimum
        Get
            Return _RingFrequencyMinimum
        End Get
    End Property

    Public ReadOnly Property RingLevelMaximum As SignalLevel Implements IRingGeneratorCapabilities.RingLevelMaximum
        Get
            Return _RingLevelMaximum
        End Get
    End Property

    Public ReadOnly Property ToneFrequencyMaximum As Frequency Implements IToneGeneratorCapabilities.ToneFrequencyMaximum
        Get
            Return _ToneFrequencyMaximum
        End Get
    End Property

    Public ReadOnly Property ToneLevelMaximum As SignalLevel Implements IToneGeneratorCapabilities.ToneLevelMaximum
        Get
            Return _ToneLevelMaximum
        End Get
    End Property

    Public ReadOnly Property ToneFrequencyMinimum As Frequency Implements IToneGeneratorCapabilities.ToneFrequencyMinimum
        Get
            Return _ToneFrequencyMinimum
        End Get
    End Property

    Public ReadOnly Property FSKTransmitterBitsMaximum As Integer Implements IFSKCapabilities.FSKTransmitterBitsMaximum
        Get
            Return _FSKTransmitterBitsMaximum
        End Get
    End Property

    Public ReadOnly Property ScriptGlobalSize As Integer Implements Scripting.IScriptingCapabilities.ScriptGlobalSize
        Get
            Return _ScriptGlobalSize
        End Get
    End Property

    Public ReadOnly Property ScriptLocalSize As Integer Implements Scripting.IScriptingCapabilities.ScriptLocalSize
        Get
            Return _ScriptLocalSize
        End Get
    End Property

    Public ReadOnly Property ScriptProcessorCount As Integer Implements Scripting.IScriptingCapabilities.ScriptProcessorCount
        Get
            Return _ScriptProcessors
        End Get
    End Property
End Class
End Namespace
