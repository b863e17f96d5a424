' Declares meter and signal interfaces. The bridged-and-series meter combines signal level, DC
' voltage and DC current readings. Signals have a name and a type, and finite signals add a
' duration.
Imports System.Runtime.InteropServices

Namespace cyneLin
Public Interface IBridgedAndSeriesMeter
    Inherits ISignalMeter
    Inherits IVoltageMeter
    Inherits ICurrentMeter

    ''' <summary>
    ''' Out marks both ByRef values as outputs, so callers need not initialise them.
    ''' </summary>
    Sub GetDCMeasurements(<Out()> ByRef LineVoltage As DCVoltage, <Out()> ByRef LoopCurrent As DCCurrent)

End Interface

Public Interface ICurrentMeter

    ReadOnly Property Current() As DCCurrent

End Interface

Public Interface ISignalMeter

    ReadOnly Property Level() As SignalLevel

    Sub GetMeasurements(<Out()> ByRef Level As SignalLevel, <Out()> ByRef Freq As Frequency)

End Interface

Public Interface ISignalPattern

    ReadOnly Property Name() As String

End Interface

Public Interface ISignal

    ReadOnly Property Name() As String

    ReadOnly Property SignalType() As SignalType

End Interface

Public Interface IVoltageMeter

    ReadOnly Property Voltage() As DCVoltage

End Interface

Public Interface IFiniteSignal
    Inherits ISignal

    ReadOnly Property Duration() As TimeInterval

End Interface
End Namespace
