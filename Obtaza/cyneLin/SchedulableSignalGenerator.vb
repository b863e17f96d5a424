' Serves as the base for generators that track a three-state life cycle in _State, which
' subclasses set directly as a transmission is requested, starts and ends.
Option Strict On
Option Explicit On
Namespace cyneLin

    Public MustInherit Class SchedulableSignalGenerator
        Protected Friend Enum SignalGeneratorState
            Inactive = 0
            Pending_Transmission = 1
            Active = 2
        End Enum
        '
        Protected _State As SignalGeneratorState = SignalGeneratorState.Inactive
        '
        Protected _Name As String = ""

        '
        Protected Sub New(ByVal Name As String)
            _Name = Name
            _State = SignalGeneratorState.Inactive
        End Sub
        '
        Protected Sub CheckIfWeCanStartTransmission()
            ' Starting is allowed only from Inactive; a pending or active generator throws
            ' ResourceConflictException with _Name in the message.
            Select Case _State
                Case SignalGeneratorState.Active
                    Throw New ResourceConflictException("Cannot start " & _Name & ": generator is already active.")
                Case SignalGeneratorState.Pending_Transmission
                    Throw New ResourceConflictException("Cannot start " & _Name & ": transmission is already pending.")
            End Select
        End Sub
        '
        Public ReadOnly Property IsActive() As Boolean
            Get
                Return _State = SignalGeneratorState.Active
            End Get
        End Property
        '
        Public ReadOnly Property IsBusy() As Boolean
            Get
                ' IsBusy is true for both Pending_Transmission and Active, while IsActive is true
                ' only for Active.
                Return Not (_State = SignalGeneratorState.Inactive)
            End Get
        End Property
    End Class
End Namespace
