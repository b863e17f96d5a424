Namespace cyneLin
    ''' <summary>
    ''' Generator that generates data patterns using FSK modulation
    ''' or twisted pair line-code modulations (loop signalling)
    ''' </summary>
    ''' <remarks>The generator is configured using the <see cref="Configure"/> method.
    ''' Note that this does not guarantee that a generator method
    ''' can subsequently be called. For instance the resource may not be reserved
    ''' by this generator, and/or the generator may already be active. Configured status
    ''' can be determined by inspecting the <see cref="SchedulableSignalGenerator.IsActive"/> property.</remarks>
    Public Class FSKGenerator
        Inherits SchedulableSignalGenerator
        Implements INotificationRecipient, IAppSupportObject

        Private _App As HALFirmwareDevice
        Private _AppGen As IFSKGeneratorCapableApplication = Nothing
        Private _Tone As ToneGenerator
        Private _Ticket As IReservationTicket
        Private _IsConfigured As Boolean = False

        Friend Sub New(ByVal LinkedTo As HALFirmwareDevice)
            MyBase.New("FSK Generator")
            _App = LinkedTo
            _Tone = Nothing

            ' Left Nothing when the application cannot generate FSK. The Generate overloads that
            ' take a pattern check this before anything is reserved.
            _AppGen = TryCast(LinkedTo, IFSKGeneratorCapableApplication)

            ' Scans the application's fields by reflection for a tone generator flagged for FSK,
            ' and the first match found is used. If none is flagged, _Tone stays Nothing and
            ' ReserveResources throws NotSupportedException.
            For Each Field As Reflection.FieldInfo In _App.GetType.GetFields(Reflection.BindingFlags.Instance + _
                Reflection.BindingFlags.Public + _
                Reflection.BindingFlags.NonPublic)

                Dim Tone As ToneGenerator = TryCast(Field.GetValue(_App), ToneGenerator)
                If Tone Is Nothing Then Continue For
                ' SpecialPurpose is a set of flags, so the FSK bit is tested with And rather than
                ' with equality.
                If Tone.SpecialPurpose And ToneGenerator.SpecialFunction.FSK_Generator Then
                    _Tone = Tone
                    Exit For
                End If
            Next
        End Sub

        Private Sub StartConfigurationSetting() Implements IAppSupportObject.QueueStatusCommands
            'Do Nothing
        End Sub

        ''' <summary>
        ''' Stops the generator and releases resources.
        ''' </summary>
        ''' <remarks>This clears the FSK transmit buffer, and releases 
        ''' the HAL device</remarks>
        Public Sub ResetToDefaults() Implements IAppSupportObject.ResetToDefaults
            ' The stop is issued while this generator still holds its reservation. The ticket is
            ' revoked only afterwards.
            StopGenerator()
            RevokeResourceReservations()
            With _App
                ' Clears the FSK transmit buffer in the same batch that Release sends.
                .HopSet("Data.Clear", True) = 1
                .Release()
            End With
        End Sub

        Private Sub Shutdown() Implements IAppSupportObject.Shutdown
            'nothing to do
        End Sub

        Private Sub CheckConfiguration() Implements IAppSupportObject.Synchronize
            ' A synchronise forgets the configuration. Generate() without arguments then throws
            ' until Configure runs again, and the tone generator reservation is given up.
            _IsConfigured = False
            If _Ticket IsNot Nothing Then _Ticket.Revoke()
            _Ticket = Nothing
            Return
        End Sub

        Friend Sub NotificationDelivery(ByVal Notification As Notification) Implements INotificationRecipient.NotificationDelivery
            Dim ANotification As ActionNotification = TryCast(Notification, ActionNotification)
            If ANotification Is Nothing Then Return

            Select Case ANotification.Action
                ' Pending becomes Active only through this notification.
                Case ActionType.FSK_Generator_Started : _State = SignalGeneratorState.Active
                ' The reservation is released when transmission finishes, before the state returns
                ' to Inactive. _IsConfigured is left unchanged.
                Case ActionType.FSK_Generator_Finished : RevokeResourceReservations() : _State = SignalGeneratorState.Inactive
            End Select
        End Sub


        ''' <summary>
        ''' Stops FSK, Bell 103 or Bell 202 generation
        ''' </summary>
        Public Sub StopGenerator()
            ' A stop is sent only when IsActive is true. The reservation is not released here;
            ' that waits for the Finished notification or ResetToDefaults.
            If Not IsActive Then Return
            _Tone.StopGenerator(Me, False)
        End Sub

        ''' <summary>
        ''' Immediately starts generation of the specified FSK transmission.
        ''' </summary>
        ''' <param name="Transmission">FSK Transmission to be sent.</param>
        ''' <remarks>This is equivalent to calling the <see cref="Configure">Configure</see> and <see cref="Generate">Generate</see> methods with no delay parameter.</remarks>
        Public Sub Generate(ByVal Transmission As FSKTransmission)
            Generate(Transmission, Nothing)
        End Sub

        ''' <overloads>Configures the FSK or Twisted Pair generator.</overloads>
        ''' <summary>
        ''' Configures the generator with an FSK format data pattern and the specified signal load.
        ''' </summary>
        ''' <remarks>Any active transmission is terminated immediately. Configuration alone
        ''' does not start the generator - the <see cref="Generate()">Generate</see> method 
        ''' must be used.</remarks>
        Public Sub Configure(ByVal Transmission As FSKTransmission)
            Configure(Transmission.BitPattern, Transmission.PhysicalSettings)
        End Sub

        ''' <summary>
        ''' Configures the generator with an FSK format data pattern and the specified signal load.
        ''' </summary>
        ''' <param name="Pattern">Bit pattern to be FSK or twisted pair encoded for transmission.</param>
        ''' <param name="Settings">Type and physical characteristics of the transmisison</param>
        ''' <remarks>Any active transmission is terminated immediately. Configuration alone
        ''' does not start the generator - the <see cref="Generate()">Generate</see> method 
        ''' must be used.</remarks>
        Public Sub Configure(ByVal Pattern As BitPattern, ByVal Settings As FSKPhysicalSettings)
            'Reserve resources necessary to generate the FSK
            ReserveResources()

            _AppGen.Configure(Pattern, Settings)
            _IsConfigured = True
        End Sub

        ''' <overloads>Starts generation of the configured FSK transmission.</overloads>
        ''' <summary>
        ''' Starts generation of the currently configured FSK transmission.
        ''' </summary>
        ''' <remarks>The generation does not start until the next specified
        ''' <see cref="RCCore"/> engine time boundary. To start the generator
        ''' with no delay (i.e. as soon as the <see cref="RCCore"/> engine's 
        ''' HAL command queue is flushed, use the overloaded "Generate()" 
        ''' method with no parameters.</remarks>
        Public Sub Generate()
            ' The cast selects the TimeStamp overload. A bare Nothing would be ambiguous with the
            ' FSKTransmission overload.
            Generate(CType(Nothing, TimeStamp))
        End Sub

        ''' <summary>
        ''' Starts generating the previously specified pattern at the specified time.
        ''' </summary>
        ''' <param name="AtTime"> Time to begin generation, or <c>Nothing</c> to start as soon
        ''' as the <see cref="RCCore"/> engine's HAL command queue is flushed.</param>
        ''' <remarks>Does not start the generator until the next specified
        ''' <see cref="RCCore"/> engine time boundary</remarks>
        Public Sub Generate(ByVal AtTime As TimeStamp)
            ' Configure must have run since the last Synchronize, because Synchronize clears this
            ' flag.
            If Not _IsConfigured Then Throw New NotSupportedException("Cannot start FSK generator since it has not yet configured with an FSK transmission")
            ' State stays Pending until the Started notification arrives, which can be before
            ' Start returns.
            _State = SignalGeneratorState.Pending_Transmission
            _AppGen.Start(AtTime)
        End Sub

        ''' <summary>
        ''' Configures the generator with the specified FSK transmission,
        ''' then schedules the transmission at the specified time.
        ''' </summary>
        ''' <param name="Transmission">FSK Transmission to be sent.</param>
        ''' <param name="AtTime">Time to begin the transmission, or <c>Nothing</c> to start as soon
        ''' as the <see cref="RCCore"/> engine's HAL command queue is flushed.</param>
        Public Sub Generate(ByVal Transmission As FSKTransmission, ByVal AtTime As TimeStamp)
            Generate(Transmission.BitPattern, Transmission.PhysicalSettings, AtTime)
        End Sub

        ''' <summary>
        ''' Configures the generator with an FSK format data pattern and the specified signal load,
        ''' then schedules the transmission at the specified time.
        ''' </summary>
        ''' <param name="Pattern">Bit pattern to be FSK or twisted pair encoded for transmission.</param>
        ''' <param name="Settings">Type and physical characteristics of the transmisison</param>
        ''' <param name="AtTime">Time to begin the transmission, or <c>Nothing</c> to start as soon
        ''' as the <see cref="RCCore"/> engine's HAL command queue is flushed.</param>
        Public Sub Generate(ByVal Pattern As BitPattern, ByVal Settings As FSKPhysicalSettings, ByVal AtTime As TimeStamp)
            ' Checked before anything is reserved, since Configure passes the pattern straight to
            ' _AppGen.
            If _AppGen Is Nothing Then Throw New NotSupportedException("Unable to send FSK. Generation is not supported by this application.")
            ' Runs before Configure, so if it throws, no reservation is taken.
            CheckIfWeCanStartTransmission()

            Configure(Pattern, Settings)
            Generate(AtTime)
        End Sub

        ''' <summary>
        ''' Configures the generator with an FSK format data pattern and the specified signal load,
        ''' then schedules the transmission, as soon as the next sera engine command queue flush.
        ''' </summary>
        ''' <param name="Pattern">Bit pattern to be FSK or twisted pair encoded for transmission.</param>
        ''' <param name="Settings">Type and physical characteristics of the transmisison</param>
        Public Sub Generate(ByVal Pattern As BitPattern, ByVal Settings As FSKPhysicalSettings)
            Generate(Pattern, Settings, Nothing)
        End Sub

        ''' <summary>
        ''' Does nothing when no ticket is held, so every reset and failure path can call it.
        ''' </summary>
        Private Sub RevokeResourceReservations()
            If _Ticket Is Nothing Then Return
            _Ticket.Revoke()
            _Ticket = Nothing
        End Sub

        Private ReadOnly Property AreResourcesReserved() As Boolean
            Get
                Return (_Ticket IsNot Nothing)
            End Get
        End Property

        ''' <summary>
        ''' A ticket that is already held is kept. A tone generator held by another owner raises
        ''' ResourceConflictException. One that is free, or already reserved by this generator, is
        ''' reserved through Reserve.
        ''' </summary>
        Private Sub ReserveResources()
            Try
                'If Resources are already reserved, just return
                If _Ticket IsNot Nothing Then Return
                If _Tone Is Nothing Then Throw New NotSupportedException("The application " & _App.ToString & " is not capable of FSK generation")
                If _Tone.IsReserved AndAlso Not _Tone.IsReservedBy(Me) Then
                    Throw New ResourceConflictException("Cannot reserve FSK tone generator: Already reserved by " & _Tone.ReservedBy)
                End If
                _Ticket = _Tone.Reserve(Me)
            Catch e As Exception
                ' Any failure leaves _Ticket as Nothing before the exception is rethrown.
                RevokeResourceReservations()
                Throw e
            End Try
        End Sub

    End Class
End Namespace
