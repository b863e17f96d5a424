' ITelephoneInterface exposes balance and AC impedance plus hook and line state. The FXO form adds
' going off hook and on hook. The FXS form adds source voltage and current, reversal, connect and
' disconnect.
Namespace cyneLin
Public Interface IFXOTelephoneInterface
    Inherits ITelephoneInterface

    Sub GoOffHook()

    Sub GoOnHook()

End Interface

Public Interface IFXSTelephoneInterface
    Inherits ITelephoneInterface

    Property SourceVoltage() As DCVoltage

    Property SourceCurrent() As DCCurrent

    Sub Reverse()

    Sub Connect()

    Sub Disconnect()

    ReadOnly Property IsDisconnected() As Boolean

End Interface

Public Interface ITelephoneInterface

    Property Balance() As Impedance

    Property ACImpedance() As Impedance

    ReadOnly Property IsOffHook() As Boolean

    ReadOnly Property LineState() As Telephone_Line_State

End Interface
End Namespace
