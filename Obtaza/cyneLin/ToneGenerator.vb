Option Strict On
Option Explicit On

Namespace cyneLin

    ''' <summary>
    ''' Represents a tone generator
    ''' </summary>
    Public Class ToneGenerator
        Implements IAppSupportObject, IReservableResource

#Region "Private/internal declarations"
        '
        ''' <summary>
        ''' The application instance this tone generator belongs to
        ''' </summary>
        Private _App As HALFirmwareDevice
        '
        ''' <summary>
        ''' The application's capabilities
        ''' </summary>
        Private _Capabilities As IToneGeneratorCapabilities = Nothing
        '
        ''' <summary>
        ''' The underlying C/C++ HAL's iterator value
        ''' </summary>
        Friend ReadOnly Mask As SignalMask
        '
        Friend ReadOnly SpecialPurpose As SpecialFunction = SpecialFunction.None
        '
        Friend Enum SpecialFunction
            ''' <summary>
            ''' Each role is a single bit, so a generator can carry several roles, each tested with
            ''' And; DTMF_Gen_Unused is two of them together.
            ''' </summary>
            None = 0
            AM_Carrier = 1
            AM_Modulator = 2
            FSK_Generator = 4
            MF_Generator = 8
            ''' <summary>
            ''' Tone A of a unit that makes DTMF elsewhere: it carries both AM and FSK.
            ''' </summary>
            DTMF_Gen_Unused = AM_Carrier Or FSK_Generator
        End Enum
        '
        Private _Name As String = ""
        '
        Friend Mode As ToneMode = ToneMode.Disabled
        '
        Friend Enum ToneMode
            Disabled = 0
            OnIndefinitely = 1
            UsedByPatternGenerator = 2
        End Enum
        '
        Private Enum ModulationSetting
            Normal_Tone = 0
            FSK_Moduation = 1
            AM_Modulation = 2
        End Enum

        Private _Resource As ReservableResource
        '
        ''' <summary>
        ''' Constructs a new instance of this class
        ''' </summary>
        ''' <param name="Identifier">The HAL hop object mask for this tone</param>
        ''' <param name="SpecialPurpose">Designate the tone as having a special purpose</param>
        ''' <param name="App">The application instance this tone belongs to</param>
        Friend Sub New(ByVal Identifier As SignalMask, ByVal SpecialPurpose As SpecialFunction, ByVal App As HALFirmwareDevice)
            Mask = Identifier
            Me.SpecialPurpose = SpecialPurpose
            ' The hop value prefix is the SignalMask member name, as in "<name>.Enable".
            ' Enum.GetName returns Nothing for a value that is not a defined member, so Identifier
            ' must be one.
            _Name = GetHopObjectNameForTone(Identifier)
            _App = App
            _Resource = New ReservableResource(_Name, AddressOf OnRevokation)
        End Sub

        Private Function GetHopObjectNameForTone(ByVal Tone As SignalMask) As String
            Return System.Enum.GetName(GetType(SignalMask), Tone)
        End Function
#End Region

        '
        ''' <summary>
        ''' Generates the most recently programmed tone
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub Generate()
            Generate(CType(Nothing, Phase))
        End Sub
        '
        ''' <summary>
        ''' Generates the most recently programmed tone starting at the designated phase
        ''' </summary>
        ''' <param name="StartingPhase">the initial phase at which to start the tone</param>
        ''' <remarks></remarks>
        Public Sub Generate(ByVal StartingPhase As Phase)
            ' Every public member returns silently while the tone is reserved, even when called by
            ' the holder. The holder must use the Friend overloads that take a requestor.
            If IsReserved Then
                Exit Sub
            End If
            With _App
                ' Disabling first, in the same batch as the later Enable = 1, switches a running
                ' tone off and on again.
                .HopSet(ResourceName & ".Enable", True) = 0
                '
                'just in case the tone was being used as an FSK generator before, set tone to
                'normal
                '
                If (SpecialPurpose And SpecialFunction.AM_Carrier) <> 0 OrElse (SpecialPurpose And SpecialFunction.FSK_Generator) <> 0 Then
                    .HopSet(ResourceName & ".Modulation", True) = ModulationSetting.Normal_Tone
                End If
            End With
            ' Queues the phase and Enable; the Release below sends the whole batch.
            Generate(Me, StartingPhase, True)
            _App.Release()
        End Sub
        '
        ''' <summary>
        ''' Generates the designated tone
        ''' </summary>
        ''' <param name="Signal">The tone to be generated</param>
        Public Sub Generate(ByVal Signal As Tone)
            If IsReserved Then
                Exit Sub
            End If
            ' The settings are queued here and sent by the Release inside Generate, so they reach
            ' the device together with Enable. The phase is Nothing, so the current phase is kept.
            Update(Me, Signal, True)
            Generate(Me, Nothing, False)
        End Sub
        '
        ''' <summary>
        ''' Programs and generates the designated tone starting at the designated phase
        ''' </summary>
        ''' <param name="Signal">the tone to be programmed and generated</param>
        ''' <param name="StartingPhase">the initial phase at which to start the tone</param>
        Public Sub Generate(ByVal Signal As Tone, ByVal StartingPhase As Phase)
            If IsReserved Then
                Exit Sub
            End If
            Update(Me, Signal, True)
            Generate(Me, StartingPhase, True)
            _App.Release()
        End Sub
        '
        ''' <summary>
        ''' Queries the device if this tone is being actively generated
        ''' </summary>
        ''' <value>set to True if the tone is active; False if not active</value>
        ''' <remarks></remarks>
        Public ReadOnly Property IsActive() As Boolean
            Get
                ' Reads the Enable value from the device rather than Mode.
                Return _App.HopGet(ResourceName & ".Enable", 0.0) <> 0
            End Get
        End Property
        '
        ''' <summary>
        ''' Stops generating this tone
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub StopGenerator()
            If IsReserved Then
                Exit Sub
            End If
            StopGenerator(Me, False)
        End Sub
        '
        ''' <summary>
        ''' Programs the generator with the designated level and frequency and waveshape
        ''' </summary>
        ''' <param name="Level">the designated level</param>
        ''' <param name="Freq">the designated frequency</param>
        ''' <param name="Shape">the designated waveshape</param>
        ''' <remarks></remarks>
        Public Sub Update(ByVal Level As SignalLevel, ByVal Freq As Frequency, ByVal Shape As Waveshape)
            If IsReserved Then
                Exit Sub
            End If
            Update(Level, Freq, Shape, False)
        End Sub
        '
        ''' <summary>
        ''' Programs the generator with the designated level and frequency
        ''' </summary>
        ''' <param name="Level">the designated level</param>
        ''' <param name="Freq">the designated frequency</param>
        ''' <remarks></remarks>
        Public Sub Update(ByVal Level As SignalLevel, ByVal Freq As Frequency)
            If IsReserved Then
                Exit Sub
            End If
            ' Nothing leaves the waveshape unchanged.
            Update(Level, Freq, Nothing, False)
        End Sub
        '
        ''' <summary>
        ''' Programs the generator with the designated signal
        ''' </summary>
        ''' <param name="Signal">the signal</param>
        ''' <remarks></remarks>
        Public Sub Update(ByVal Signal As Tone)
            If IsReserved Then
                Exit Sub
            End If
            With Signal
                Update(.Level, .Frequency, .Shape)
            End With
        End Sub
        '
        ''' <summary>
        ''' Held or sets the frequency of the tone
        ''' </summary>
        ''' <value>the frequency of the tone</value>
        ''' <returns>the frequency of the tone</returns>
        ''' <remarks></remarks>
        Public Property Frequency() As Frequency
            Get
                Return Frequency.InHz(_App.HopGet(ResourceName & ".Freq", 0.0))
            End Get
            Set(ByVal value As Frequency)
                If IsReserved Then
                    Exit Property
                End If
                '
                Update(Nothing, value, Nothing, False)
            End Set
        End Property
        '
        ''' <summary>
        ''' Holds or sets the level the tone
        ''' </summary>
        ''' <value>the level of the tone</value>
        ''' <returns>the level of the tone</returns>
        ''' <remarks></remarks>
        Public Property Level() As SignalLevel
            Get
                Return SignalLevel.InVrms(_App.HopGet(ResourceName & ".Level", 0.0))
            End Get
            Set(ByVal value As SignalLevel)
                If IsReserved Then
                    Exit Property
                End If
                ' Nothing for frequency and shape leaves them unchanged; only the level is checked
                ' and written.
                Update(value, Nothing, Nothing, False)
            End Set
        End Property
        '
        ''' <summary>
        ''' Phase
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Phase() As Phase
            Get
                Return Phase.InDegrees(_App.HopGet(ResourceName & ".Phase", 0.0))
            End Get
            Set(ByVal value As Phase)
                If IsReserved Then
                    Exit Property
                End If
                ' Written directly, without a range check.
                _App.HopSet(ResourceName & ".Phase") = value.ValueInDegrees
            End Set
        End Property
        '
        ''' <summary>
        ''' Waveshape
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Shape() As Waveshape
            Get
                ' Uses the same code mapping as the ringing generator: 0 to 2 are built in, and
                ' anything else is the loaded custom shape or a placeholder.
                Select Case CType(_App.HopGet(ResourceName & ".WaveShape", 0.0), Integer)
                    Case 0
                        Return Waveshape.Sinusoiodal
                    Case 1
                        Return Waveshape.Triangular
                    Case 2
                        Return Waveshape.Square
                    Case Else
                        Dim WaveshapeApp = TryCast(_App, ICustomWaveshapeCapableApplication)
                        If Not WaveshapeApp Is Nothing Then
                            Dim LoadedWaveshape = WaveshapeApp.GetLoadedCustomWaveshape()
                            If LoadedWaveshape IsNot Nothing Then
                                Return LoadedWaveshape
                            End If
                        End If
                        Return CustomWaveShape.Create("Unknown custom waveshape")
                End Select
            End Get
            Set(ByVal value As Waveshape)
                If IsReserved Then
                    Exit Property
                End If
                ' Nothing for level and frequency leaves them unchanged.
                Update(Nothing, Nothing, value, False)
            End Set
        End Property
        '
        ''' <summary>
        ''' Updates all the parameters of this generator
        ''' </summary>
        ''' <param name="Level">Signal strength on the line</param>
        ''' <param name="Freq">Signal frequency</param>
        ''' <param name="Shape">Waveshape of the signal</param>
        ''' <param name="Queue">Set to true to queue the command instead of waiting for the service call to return</param>
        ''' <remarks></remarks>
        Private Sub Update(ByVal Level As SignalLevel, ByVal Freq As Frequency, ByVal Shape As Waveshape, ByVal Queue As Boolean)
            ' A Nothing argument leaves that setting untouched. The shape is written before level
            ' and frequency are checked, so a range failure on either comes after the shape write.
            ' With Queue False, everything is sent by the Release at the end.
            If Not Shape Is Nothing Then
                If Shape Is Waveshape.Sinusoiodal Then
                    _App.HopSet(ResourceName & ".WaveShape", Queue) = 0
                ElseIf Shape Is Waveshape.Triangular Then
                    _App.HopSet(ResourceName & ".WaveShape", Queue) = 1
                ElseIf Shape Is Waveshape.Square Then
                    _App.HopSet(ResourceName & ".WaveShape", Queue) = 2
                Else
                    Dim Custom = TryCast(Shape, CustomWaveShape)
                    If Custom Is Nothing Then
                        Throw New System.NotSupportedException("Cannot load unsupported waveshape " & Shape.ToString)
                    End If
                    Dim CustomWaveshapeCapableApp = TryCast(_App, ICustomWaveshapeCapableApplication)
                    If CustomWaveshapeCapableApp Is Nothing Then
                        Throw New System.NotSupportedException("This device does not presently support custom waveshapes")
                    End If
                    ' The custom shape is loaded before code 3 is selected.
                    CustomWaveshapeCapableApp.LoadCustomWaveshape(Custom)
                    _App.HopSet(ResourceName & ".WaveShape", Queue) = 3
                End If
            End If
            If Not Level Is Nothing Then
                CheckLevel(Level)
                _App.HopSet(ResourceName & ".Level", Queue) = Level.ToVrms.Value
            End If
            If Not Freq Is Nothing Then
                CheckFrequency(Freq)
                _App.HopSet(ResourceName & ".Freq", Queue) = Freq.Value
            End If
            If Not Queue Then
                _App.Release()
            End If
        End Sub
        '
        Private Sub CheckReservation(ByVal Requestor As Object)
            ' A reserved tone accepts calls only from its holder. An unreserved tone accepts calls
            ' only from itself, which is what the public members pass.
            If Requestor Is Nothing Then
                Throw New System.NullReferenceException
            End If
            If IsReserved Then
                If Not _Resource.IsReservedBy(Requestor) Then
                    Throw New ResourceConflictException(Requestor.ToString & " cannot modify " & ResourceName & " because it is reserved by " & _Resource.ReservedBy)
                End If
            Else
                If Not Requestor Is Me Then
                    Throw New ResourceConflictException(ResourceName & " cannot be manipulated by " & Requestor.ToString)
                End If
            End If
        End Sub
        '
        Friend Sub Update(ByVal Requestor As Object, ByVal Tone As Tone, Optional ByVal Queue As Boolean = False)
            CheckReservation(Requestor)
            With Tone
                ' A generator with the FSK role is returned to normal modulation before the plain
                ' tone is programmed.
                If (SpecialPurpose And SpecialFunction.FSK_Generator) <> 0 Then
                    _App.HopSet(ResourceName & ".Modulation", Queue) = ModulationSetting.Normal_Tone
                End If
                Update(.Level, .Frequency, .Shape, Queue)
            End With
        End Sub
        '
        ''' <summary>
        ''' Programs the tone generator to use AM parameters
        ''' </summary>
        ''' <param name="Tone">contains AM parameters</param>
        ''' <remarks>
        ''' </remarks>
        ''' <exception cref="ArgumentToLowException">Thrown if any parameter of an AM tone is lower than the generator limits</exception>
        ''' <exception cref="ArgumentToHighException">Thrown if any parameter of an AM tone is higher than the generator limits</exception>
        Friend Sub Update(ByVal Requestor As Object, ByVal Tone As AMTone, ByVal Queue As Boolean)
            CheckReservation(Requestor)
            With Tone
                ' Every parameter is checked before anything is written, so a range failure leaves
                ' the generator unchanged.
                CheckFrequency(.ModulationFrequency)
                CheckFrequency(.Frequency)
                CheckLevel(.Level)
            End With
            ' A modulator tone is programmed with zero level plus the modulating frequency and
            ' shape. The modulator branch is tested first, so a generator flagged as both gets
            ' only that setup, and one flagged as neither writes nothing.
            If (SpecialPurpose And SpecialFunction.AM_Modulator) <> 0 Then
                With Tone
                    Update(SignalLevel.InVrms(0), .ModulationFrequency, .ModulationShape, Queue)
                End With
            ElseIf (SpecialPurpose And SpecialFunction.AM_Carrier) <> 0 Then
                With Tone
                    ' Carrier settings, modulation mode and depth are queued together, and
                    ' released only when Queue is False.
                    Update(.Level, .Frequency, .Shape, True)
                End With
                With _App
                    .HopSet(ResourceName & ".Modulation", True) = ModulationSetting.AM_Modulation
                    .HopSet(ResourceName & ".AMDepth", True) = Tone.ModulationDepth
                    If Not Queue Then
                        .Release()
                    End If
                End With
            End If
        End Sub
        '
        ''' <summary>
        ''' Device APIs typically call this method to program the device to use FSK parameters.
        ''' </summary>
        ''' <param name="FSK">FSK parameters of this generator.</param>
        ''' <remarks>
        ''' FSK parameters are specified in the <see cref="FSKPhysicalSettings">FSKPhysicalSettings</see> 
        ''' computer dataspace.</remarks>
        ''' <exception cref="ArgumentToHighException">Thrown if any FSK parameter is too high.</exception>
        ''' <exception cref="ArgumentToLowException">Thrown if any FSK parameter is too low.</exception>
        Friend Sub Update(ByVal Requestor As Object, ByVal FSK As FSKPhysicalSettings, ByVal Queue As Boolean)
            CheckReservation(Requestor)
            With FSK
                ' All four mark and space values are checked before any write.
                CheckFrequency(.MarkFrequency)
                CheckFrequency(.SpaceFrequency)
                CheckLevel(.MarkLevel)
                CheckLevel(.SpaceLevel)
            End With
            ' A generator without the FSK role accepts the call and writes nothing.
            If (SpecialPurpose And SpecialFunction.FSK_Generator) <> 0 Then
                With FSK
                    ' Space values go to the ordinary Freq and Level with a sine shape. Mark
                    ' values and both bit times have their own hop values. Modulation is switched
                    ' to FSK last, after all parameters are queued.
                    Update(.SpaceLevel, .SpaceFrequency, Waveshape.Sinusoiodal, True)
                    _App.HopSet(ResourceName & ".FreqMark", True) = .MarkFrequency.Value
                    _App.HopSet(ResourceName & ".LevelMark", True) = .MarkLevel.ToVrms.Value
                    _App.HopSet(ResourceName & ".BitTimeSpace", True) = .SpaceBitDuration.Value
                    _App.HopSet(ResourceName & ".BitTimeMark", True) = .MarkBitDuration.Value
                    _App.HopSet(ResourceName & ".Modulation", True) = ModulationSetting.FSK_Moduation
                    If Not Queue Then
                        _App.Release()
                    End If
                End With
            End If
        End Sub

        Friend Sub Generate(ByVal Requestor As Object, ByVal StartingPhase As Phase, ByVal Queue As Boolean)
            CheckReservation(Requestor)
            With _App
                ' A Nothing phase keeps the device's current phase.
                If Not StartingPhase Is Nothing Then
                    .HopSet(ResourceName & ".Phase", True) = StartingPhase.ValueInDegrees
                End If
                .HopSet(ResourceName & ".Enable", True) = 1
                If Not Queue Then
                    .Release()
                End If
            End With
        End Sub

        Friend Sub StopGenerator(ByVal Requestor As Object, ByVal Queue As Boolean)
            CheckReservation(Requestor)
            _App.HopSet(ResourceName & ".Enable", Queue) = 0
        End Sub
        '
        Private Sub CheckFrequency(ByVal value As Frequency)
            With _App
                ' Requires Synchronize to have run; before that, _Capabilities is Nothing.
                If value > _Capabilities.ToneFrequencyMaximum Then
                    Throw New ArgumentToHighException("Tone generator frequency ", value, _Capabilities.ToneFrequencyMaximum)
                End If
                If value < _Capabilities.ToneFrequencyMinimum Then
                    Throw New ArgumentToLowException("Tone generator frequency", value, _Capabilities.ToneFrequencyMinimum)
                End If
            End With
        End Sub
        '
        Private Sub CheckLevel(ByVal value As SignalLevel)
            With _App
                ' Only the upper limit comes from the capabilities; the lower bound is zero Vrms.
                If value > _Capabilities.ToneLevelMaximum Then
                    Throw New ArgumentToHighException("Tone generator level ", value, _Capabilities.ToneLevelMaximum)
                End If
                If value.ToVrms.Value < 0 Then
                    Throw New System.ArgumentException("Tone generator level must be non-negative")
                End If
            End With
        End Sub

        Friend Sub QueueStatusCommands() Implements IAppSupportObject.QueueStatusCommands
        End Sub
        '
        Friend Sub Synchronize() Implements IAppSupportObject.Synchronize
            With _App
                _Capabilities = TryCast(_App.GetCapabilities(), IToneGeneratorCapabilities)
                If _Capabilities Is Nothing Then
                    Throw New System.NotSupportedException("Application " & _App.ToString & " does not list tone generator capabilities")
                End If
                Dim IsOn = .Queue_HopGet(ResourceName & ".Enable", 0.0, Nothing)
                .Release()
                ' Mode is set from Enable alone, so this never yields UsedByPatternGenerator.
                If IsOn.Response = 0 Then
                    Mode = ToneMode.Disabled
                Else
                    Mode = ToneMode.OnIndefinitely
                End If
            End With
        End Sub

        '''<summary>
        ''' Resets the application's transmitter to default settings
        ''' </summary>
        ''' <exception cref="ArgumentToHighException">Thrown if any of the arguments exceeds the 
        ''' default transmission requirements</exception>
        ''' <remarks>The generator will be set to the following parameters:
        ''' <list>
        ''' <item>Inactive</item>
        ''' <item>An arbitrary frequency of 1000Hz</item>
        ''' <item>Signal strength of 0dBm0</item>
        ''' <item>Waveshape is sinusoidal</item></list>
        ''' </remarks>        
        Public Sub ResetToDefaults() Implements IAppSupportObject.ResetToDefaults
            ' Like the other public members, this does nothing while the tone is reserved.
            If IsReserved Then
                Exit Sub
            End If
            _ResetToDefaults()
        End Sub

        Private Sub _ResetToDefaults()
            ' The defaults are written raw, bypassing the capability checks, so this works before
            ' Synchronize: disabled, 1000 Hz, level 0 Vrms, waveshape code 0 (sinusoidal). All are
            ' queued and sent by one Release.
            With _App
                .HopSet(ResourceName & ".Enable", True) = 0
                .HopSet(ResourceName & ".Freq", True) = 1000
                .HopSet(ResourceName & ".Level", True) = 0
                .HopSet(ResourceName & ".WaveShape", True) = 0
                If (SpecialPurpose And SpecialFunction.AM_Carrier) <> 0 OrElse (SpecialPurpose And SpecialFunction.FSK_Generator) <> 0 Then
                    .HopSet(ResourceName & ".Modulation", True) = ModulationSetting.Normal_Tone
                End If
                .Release()
            End With
        End Sub
        Friend Sub Shutdown() Implements Obtaza.cyneLin.IAppSupportObject.Shutdown

        End Sub
        '
        Public Overrides Function ToString() As String
            Return ResourceName
        End Function

        Public ReadOnly Property IsReserved() As Boolean Implements IReservableResource.IsReserved
            Get
                Return _Resource.IsReserved
            End Get
        End Property

        Friend Function Reserve(ByVal OnBehalfOf As Object) As IReservationTicket Implements IReservableResource.Reserve
            Return _Resource.Reserve(OnBehalfOf)
        End Function

        Friend Function TryReserve(ByVal OnBehalfOf As Object) As IReservationTicket Implements IReservableResource.TryReserve
            Return _Resource.TryReserve(OnBehalfOf)
        End Function

        Friend Function IsReservedBy(ByVal Obj As Object) As Boolean Implements IReservableResource.IsReservedBy
            Return _Resource.IsReservedBy(Obj)
        End Function

        Public ReadOnly Property ReservedBy() As String Implements IReservableResource.ReservedBy
            Get
                Return _Resource.ReservedBy
            End Get
        End Property

        Public ReadOnly Property ResourceName() As String
            Get
                Return _Name
            End Get
        End Property

        Private Sub OnRevokation()

        End Sub
    End Class
End Namespace
