Imports Obtaza.cyneLin
Imports System.Linq
Imports System.Collections.Generic

Namespace cyneLin
    ''' <summary>
    ''' Represents an MF Digit Generator
    ''' </summary>
    Public Class MFGenerator
        Inherits SchedulableSignalGenerator
        Implements INotificationRecipient, IAppSupportObject

        ''' <summary>
        ''' Symbols to send for each message
        ''' </summary>
        Private Shared ReadOnly ValidSymbols() As Char = _
            New Char() {"1"c, "2"c, "3"c, "4"c, "5"c, "6"c, "7"c, "8"c, "9"c, "0"c, "*"c, "#"c, "A"c, "B"c, "C"c, "D"c, "E"c, "F"c, "G"c, "H"c}

        Private _App As HALFirmwareDevice
        Private _MFAPP As IMFGeneratorCapableApplication = Nothing

        Friend Sub New(ByVal App As HALFirmwareDevice)
            MyBase.New("MF Generator")
            _App = App
            _MFAPP = TryCast(App, IMFGeneratorCapableApplication)
            ' Construction fails outright for applications without MF support, so _MFAPP is never
            ' Nothing afterwards.
            If _MFAPP Is Nothing Then Throw New NotSupportedException("The application " & App.ToString & " does not support MF generation")
        End Sub

        Private Sub StartConfigurationSetting() Implements IAppSupportObject.QueueStatusCommands
            'Nothing to do.
        End Sub

        Private Sub ResetSignalGeneratorSettings() Implements IAppSupportObject.ResetToDefaults
            'Nothing to do.
        End Sub

        Private Sub Shutdown() Implements IAppSupportObject.Shutdown
            'Nothing to do
        End Sub

        Private Sub CheckConfiguration() Implements IAppSupportObject.Synchronize
            ' Resynchronises from the firmware flag. A pending transmission is reported as Active
            ' or Inactive depending on what is read.
            If _App.HopGet("MFGen.ACtive", 0.0) <> 0 Then
                _State = SignalGeneratorState.Active
            Else
                _State = SignalGeneratorState.Inactive
            End If
        End Sub

        Friend Sub NotificationDelivery(ByVal Notification As Notification) Implements INotificationRecipient.NotificationDelivery
            Dim ANotification As ActionNotification = TryCast(Notification, ActionNotification)
            If ANotification Is Nothing Then Return
            Select Case ANotification.Action
                Case ActionType.MF_Generator_Started : _State = SignalGeneratorState.Active
                Case ActionType.MF_Generator_Completed : _State = SignalGeneratorState.Inactive
            End Select
        End Sub

        ''' <summary>
        ''' Stops generation of all digits
        ''' </summary>
        Public Sub StopGenerator()
            If Not IsActive Then Return
            ' _State is not changed here; it follows the Completed notification.
            _App.HopSet("MFGen.Active") = 0
        End Sub

        ''' <summary>
        ''' Generates the specified MF signal(s)
        ''' </summary>
        Public Sub Generate(ByVal Signal As ISignal)
            Generate(Signal, Nothing)
        End Sub

        ''' <summary>
        ''' Schedules the generation of the specified MF signal(s)
        ''' </summary>
        Public Sub Generate(ByVal Signal As ISignal, ByVal AtTime As TimeStamp)
            Dim TS As MultiToneSignal = TryCast(Signal, MultiToneSignal)
            If TS IsNot Nothing Then
                Generate(TS, AtTime)
                Return
            End If
            Dim Seq As MultiToneSequence = TryCast(Signal, MultiToneSequence)
            If Seq IsNot Nothing Then
                Generate(Seq, AtTime)
                Return
            End If
            ' Any signal other than a MultiToneSignal or a MultiToneSequence is rejected.
            Throw New NotSupportedException("The MF Generator does not support " & Signal.Name)

        End Sub

        ''' <summary>
        ''' Schedules the generation of a sequence of MF Tones.
        ''' </summary>
        ''' <param name="Sequence">MF Tone sequence to transmit.</param>
        ''' <param name="AtTime">Time to begin transmission.</param>
        ''' <remarks>If the sequence is an infinite or memberless sequence, or if
        ''' it contains an infinite duration tone (e.g. burst mode MF), or if 
        ''' there exist too many unique tones or gaps between unique tones, 
        ''' the method will throw an exception.</remarks>
        Public Sub Generate(ByVal Sequence As MultiToneSequence, ByVal AtTime As TimeStamp)
            CheckIfWeCanStartTransmission()
            'Determine the signals and gaps to send
            With Sequence
                ' Each distinct tone and gap pair gets one firmware symbol slot, and the string of
                ' slot symbols then plays the sequence. Example: tones A, B, A, where both A
                ' entries share the same gap object, load slots 0 and 1 and send "121".
                Dim Signals As New List(Of MultiToneSignal)
                Dim Gaps As New List(Of OnOffPattern)
                Dim GeneratorLeg As String = ""
                For CurSignal As Integer = 0 To .Tones.Count - 1
                    Dim Tone As MultiToneSignal = .Tones(CurSignal)
                    Dim Included As Boolean = False
                    For Idx As Integer = 0 To Signals.Count - 1
                        ' Gaps are compared by reference with Is, so equal gaps held in different
                        ' OnOffPattern objects use separate slots.
                        If Tone = Signals(Idx) AndAlso .Cadence.GetInterval(CurSignal) Is Gaps(Idx) Then
                            'This is a signal/gap pair that has already been specified.
                            'Simply append the symbol for this tone to the end of the generator string,
                            'then deal with the next tone
                            GeneratorLeg &= ValidSymbols(Idx)
                            Included = True
                            Exit For
                        End If
                    Next
                    If Not Included Then
                        'This is a new signal/gap pair. Need to save it.
                        Dim Index As Integer = Signals.Count
                        Signals.Add(Tone)
                        Gaps.Add(.Cadence.GetInterval(CurSignal))
                        _MFAPP.LoadSymbol(Index, Tone, .Cadence.OnTime(CurSignal), .Cadence.OffTime(CurSignal))
                        GeneratorLeg &= ValidSymbols(Index)
                    End If
                Next
                ' The whole string goes out in one start command. State stays Pending until the
                ' Started notification; it is set first, as that can arrive before the call returns.
                _State = SignalGeneratorState.Pending_Transmission
                _MFAPP.StartMFGenerator(GeneratorLeg, AtTime)
            End With
        End Sub

        ''' <summary>
        ''' Schedules the generation of the specified multi-tone signal.
        ''' </summary>
        ''' <param name="Signal">A generic multi-tone signal to be generated.</param>
        ''' <param name="AtTime">TimeStamp at which to start generation.</param>
        ''' <remarks>For most MF Generaors, no concept of an off-time cadence exists for
        ''' the MF generator. For instance, this generator should run indefinitely, even beyond
        ''' the sending of the single tone sequence.</remarks>
        Public Sub Generate(ByVal Signal As MultiToneSignal, ByVal AtTime As TimeStamp)
            CheckIfWeCanStartTransmission()
            'Determine duration to send tone
            Dim Duration As TimeInterval = TimeInterval.InMilliseconds(100)
            Dim Temp As IFiniteSignal = TryCast(Signal, IFiniteSignal)
            If Temp IsNot Nothing Then Duration = Temp.Duration
            ' Always uses slot 0 and symbol "1", overwriting whatever a previous sequence loaded
            ' there.
            _MFAPP.LoadSymbol(0, Signal, Duration, Nothing)
            _State = SignalGeneratorState.Pending_Transmission
            _MFAPP.StartMFGenerator(ValidSymbols(0), AtTime)
        End Sub

        ''' <summary>
        ''' Schedules the generation of the specified multi-tone signal.
        ''' </summary>
        ''' <param name="Signal">A generic multi-tone signal to be generated.</param>
        ''' <remarks>For most MF Generaors, no concept of an off-time cadence exists for
        ''' the MF generator. For instance, this generator should run indefinitely, even beyond
        ''' the sending of the single tone sequence.</remarks>
        Public Sub Generate(ByVal Signal As MultiToneSignal)
            Generate(Signal, Nothing)
        End Sub
    End Class
End Namespace
