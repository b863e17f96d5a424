Namespace cyneLin
    ''' <summary>Defines a 12 kHz metering pulse signal </summary>
    ''' <remarks>A metering pulse signal is used for switched network resource usage charging information purposes.
    ''' </remarks>
    Public Class MeteringPulseSignal
        Inherits Tone
        Public Sub New(ByVal Level As SignalLevel, ByVal Frequency As Frequency)
            ' The frequency is taken as given. This class neither checks nor fixes it at 12 kHz.
            MyBase.New(Level, Frequency)
        End Sub

        Public Overrides ReadOnly Property Name() As String
            Get
                ' The level is listed before the frequency here, while MeteringPulse lists the
                ' frequency first.
                Return "Metering Pulse (" & CType(Level, PhysicalMeasure) & ", " & CType(Frequency, PhysicalMeasure) & ")"
            End Get
        End Property

        Public Overrides ReadOnly Property SignalType() As SignalType
            Get
                Return SignalType.MeteringPulse
            End Get
        End Property
    End Class

    ''' <summary>Defines a 12 kHz metering pulse signal of finite duration</summary>
    ''' <remarks>A metering pulse signal is used for switched network resource usage charging information purposes.
    ''' </remarks>
    Public Class MeteringPulse
        Inherits MeteringPulseSignal
        Implements IFiniteSignal

        Private _Duration As TimeInterval

        Public Sub New(ByVal Level As SignalLevel, ByVal Frequency As Frequency, ByVal Duration As TimeInterval)
            MyBase.New(Level, Frequency)
            _Duration = Duration
        End Sub

        Public ReadOnly Property Duration() As TimeInterval Implements IFiniteSignal.Duration
            Get
                Return _Duration
            End Get
        End Property
        Public Overrides ReadOnly Property Name() As String
            Get
                ' The duration is appended after the frequency and level.
                Return "Metering Pulse (" & CType(Frequency, PhysicalMeasure) & ", " & CType(Level, PhysicalMeasure) & ", " & CType(Duration, PhysicalMeasure) & ")"
            End Get
        End Property

    End Class
End Namespace
