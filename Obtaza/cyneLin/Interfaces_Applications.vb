' Capability interfaces, one for each device application feature: custom waveshapes, FSK,
' multi-frequency, noise, pulse dialing, ringing and signal patterns. Most start and stop calls
' take a TimeStamp that says when to act.
Namespace cyneLin

    Friend Interface ICustomWaveshapeCapableApplication

        Sub LoadCustomWaveshape(ByVal Shape As CustomWaveShape)

        Function GetLoadedCustomWaveshape() As CustomWaveShape

    End Interface

    Friend Interface IFSKGeneratorCapableApplication

        Sub Configure(ByVal Pattern As BitPattern, ByVal Settings As FSKPhysicalSettings)

        Sub Start(ByVal AtTime As TimeStamp)

    End Interface

    Friend Interface IMFGeneratorCapableApplication

        ''' <summary>
        ''' OffTime may be omitted, in which case implementations receive Nothing.
        ''' </summary>
        Sub LoadSymbol(ByVal SymbolIndex As Integer, ByVal Symbol As MultiToneSignal, ByVal OnTime As TimeInterval, Optional ByVal OffTime As TimeInterval = Nothing)

        Sub StartMFGenerator(ByVal Symbols As String, ByVal AtTime As TimeStamp)

    End Interface

    Friend Interface INoiseGeneratorCapableApplication

        Sub StartNoise(ByVal Level As SignalLevel, ByVal AtTime As TimeStamp)

        Sub StopNoise(ByVal AtTime As TimeStamp)

    End Interface

    Friend Interface IPulseDialingCapableApplication

        Sub StartPulseDialing(ByVal Make As TimeInterval, ByVal Break As TimeInterval, ByVal PulseCount As Integer, ByVal AtTime As TimeStamp)

        ''' <summary>
        ''' IRingingCapableApplication also declares IsOffHook; a single VB method can implement
        ''' both through one Implements clause.
        ''' </summary>
        Function IsOffHook() As Boolean

    End Interface

    Friend Interface IRingingCapableApplication

        Sub StartRingingPattern(ByVal StartingPhase As Double, ByVal Pattern As ISignalPattern, ByVal AtTime As TimeStamp)

        Sub StopRingingPattern()

        Sub DisableThatWhichConflictsWithRinging()

        Function IsOffHook() As Boolean

    End Interface

    Friend Interface ISignalPatternCapableApplication

        ''' <summary>
        ''' SignalMask members are powers of two (ToneA 1 up to Ring 32), so sources can be combined
        ''' with Or.
        ''' </summary>
        Sub StartPattern(ByVal Mask As SignalMask, ByVal Pattern As ISignalPattern, ByVal AtTime As TimeStamp)

        Sub StopPattern(ByVal LeaveActive As Boolean)

    End Interface

End Namespace
