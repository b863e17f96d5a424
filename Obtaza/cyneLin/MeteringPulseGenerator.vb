Namespace cyneLin
    ''' <summary>
    ''' Drives the metering pulse generator directly through firmware parameters. Unlike the other
    ''' generators it keeps no state or reservation of its own, and activity is read back from the
    ''' hardware each time.
    ''' </summary>
    Public Class MeteringPulseGenerator
        Implements IAppSupportObject

        Private _App As HALFirmwareDevice

        Friend Sub New(ByVal App As HALFirmwareDevice)
            _App = App
        End Sub

        ''' <summary>
        ''' Returns the repeat count of the Metering Pulse generator
        ''' </summary>
        Public ReadOnly Property Count() As Integer
            Get
                ' Read from the firmware on every access, so IsActive and IsGeneratingIndefinitely
                ' each cost a query. 0 means stopped and a negative value means repeat until
                ' stopped.
                Return Convert.ToInt32(_App.HopGet("MeterPulse.Count", 0))
            End Get
        End Property

        ''' <summary>
        ''' Indicates if the generator is currently active
        ''' </summary>
        Public ReadOnly Property IsActive() As Boolean
            Get
                ' Any nonzero count counts as active, including the -1 used for indefinite
                ' repetition.
                Return (Count <> 0)
            End Get
        End Property

        ''' <summary>
        ''' Indicates if the generator is configured to generate
        ''' the signal indefinitely
        ''' </summary>
        Public ReadOnly Property IsGeneratingIndefinitely() As Boolean
            Get
                Return (Count < 0)
            End Get
        End Property

        ''' <overloads>
        ''' Starts generating the Metering Pulse
        ''' </overloads>
        ''' <summary>
        ''' Starts generating the Metering Pulse waveform
        ''' </summary>
        ''' <param name="Pulse">Metering Pulse to generate</param>
        ''' <param name="Interval">Interval between pulses.</param>
        ''' <param name="Count">The number of pulses to generate</param>
        Public Sub Generate(ByVal Pulse As MeteringPulse, ByVal Interval As TimeInterval, ByVal Count As Integer)
            With _App
                ' Shape, interval and count are queued as one batch that Release sends, with the
                ' count written last. Frequency is in Hz, level in Vrms, and duration and repeat
                ' in milliseconds.
                .HopSet("MeterPulse.Freq", True) = Pulse.Frequency.Value
                .HopSet("MeterPulse.Level", True) = Pulse.Level.ToVrms.Value
                .HopSet("MeterPulse.Duration", True) = Pulse.Duration.ValueInMilliseconds
                .HopSet("MeterPulse.Repeat", True) = Interval.ValueInMilliseconds
                .HopSet("MeterPulse.Count", True) = Count
                .Release()
            End With
        End Sub

        ''' <summary>
        ''' Repetitively generates a metering pulse at the specified interval.
        ''' </summary>
        ''' <param name="Pulse">Metering pulse to generate</param>
        ''' <param name="Interval">Interval between pulses.</param>
        ''' <remarks>The pulse will be generated until <see cref="StopGenerator"/> is
        ''' called.</remarks>
        Public Sub Generate(ByVal Pulse As MeteringPulse, ByVal Interval As TimeInterval)
            ' -1 makes Count negative, which IsGeneratingIndefinitely reports as endless
            ' repetition.
            Generate(Pulse, Interval, -1)
        End Sub

        ''' <summary>
        ''' Stops generation of repetitive metering pulses
        ''' </summary>
        ''' <remarks>If a pulse is currently being generated,
        ''' the current pulse is allowed to complete</remarks>
        Public Sub StopGenerator()
            ' Only the count is cleared. Frequency, level, duration and interval are kept for the
            ' next Generate.
            _App.HopSet("MeterPulse.Count") = 0
        End Sub

        ''' <summary>
        ''' Gets or sets how often the repetitive metering pulses are generated
        ''' </summary>
        Public Property Interval() As TimeInterval
            Get
                Return TimeInterval.InMilliseconds(_App.HopGet("MeterPulse.Repeat", 0))
            End Get
            Set(ByVal value As TimeInterval)
                _App.HopSet("MeterPulse.Repeat") = value.ValueInMilliseconds
            End Set
        End Property

        Public Property Signal() As MeteringPulse
            Get
                With _App
                    ' All three reads are queued and sent together by Release, and their Responses
                    ' are read only after it. 1000 Hz, 0 Vrms and 100 ms are passed as the
                    ' defaults.
                    Dim FCF As INumericResponse = .Queue_HopGet("MeterPulse.Freq", 1000.0, Nothing)
                    Dim RCVrms As INumericResponse = .Queue_HopGet("MeterPulse.Level", 0.0, Nothing)
                    Dim RCDur As INumericResponse = .Queue_HopGet("MeterPulse.Duration", 100.0, Nothing)
                    .Release()
                    Return New MeteringPulse(SignalLevel.InVrms(RCVrms.Response), Frequency.InHz(FCF.Response), _
                        TimeInterval.InMilliseconds(RCDur.Response))
                End With
            End Get
            Set(ByVal value As MeteringPulse)
                With _App
                    .HopSet("MeterPulse.Freq", True) = value.Frequency.Value
                    .HopSet("MeterPulse.Level", True) = value.Level.ToVrms.Value
                    .HopSet("MeterPulse.Duration", True) = value.Duration.ValueInMilliseconds
                    .Release()
                End With
            End Set
        End Property

        Private Sub StartConfigurationSetting() Implements IAppSupportObject.QueueStatusCommands
        End Sub

        ''' <summary>
        ''' Stops metering pulse generation, and sets all defaults
        ''' </summary>
        Public Sub ResetToDefaults() Implements IAppSupportObject.ResetToDefaults
            With _App
                ' The defaults are stopped, 12000 Hz, 0.5 Vrms and a 100 ms pulse. The repeat
                ' interval is left unchanged.
                .HopSet("MeterPulse.Count", True) = 0
                .HopSet("MeterPulse.Freq", True) = 12000
                .HopSet("MeterPulse.Level", True) = 0.5
                .HopSet("MeterPulse.Duration", True) = 100
                .Release()
            End With
        End Sub
        Private Sub Shutdown() Implements IAppSupportObject.Shutdown
        End Sub

        Private Sub CheckConfiguration() Implements IAppSupportObject.Synchronize
        End Sub
    End Class
End Namespace
