Namespace cyneLin

Public Enum SignalType As Integer
    Tone = 0
    [AMTone] = 1
    [MultiTone] = 2
    [DTMF] = 3
    [CAS] = 4
    [FSK] = 5
    [LineFlash] = 6
    [LineReversal] = 7
    [LineStateChange] = 8
    [MeteringPulse] = 9
    [OSI] = 10
    [Ringing] = 11
    [PulseDialing] = 12
    [MultiToneSequence] = 13
End Enum

''' <summary>
''' Each tone, noise and ring bit is a distinct power of two, so masks combine with Or. For example,
''' ToneA Or Noise is 17.
''' </summary>
Friend Enum SignalMask As Integer
    None = 0
    ToneA = 1
    ToneB = 2
    ToneC = 4
    ToneD = 8
    Noise = 16
    Ring = 32
End Enum

Public Enum CallerIDStandardBody As Integer

    ' ETSI Standards Document 300 778, released August 1995

    TIA_Telecordia = 1 
    ''' <summary>
    ''' No member is 0, so a default-initialised value matches neither body.
    ''' </summary>
    ETSI = 2    'Europe
End Enum

''' <summary>
''' Butterworth is 0, and so is the default.
''' </summary>
Public Enum FilterClassification As Integer
    Butterworth
    Bessel
    Custom
End Enum

''' <summary>
''' Protective Action
''' </summary>
''' <remarks></remarks>
Public Enum ProtectiveAction

    ''' <summary>
    ''' Telephone Interface Disconnected
    ''' </summary>
    ''' <remarks></remarks>
    Telephone_Interface_Disconnected = &H1

    ''' <summary>
    ''' AC Terminations Disconnected
    ''' </summary>
    ''' <remarks></remarks>
    AC_Terminations_Disconnected = &H2

    ''' <summary>
    ''' Ringing Loads Disconnected
    ''' </summary>
    ''' <remarks></remarks>
    Ringing_Loads_Disconnected = &H4

    ''' <summary>
    ''' Fixed and AC Terminations Disconnected
    ''' </summary>
    ''' <remarks></remarks>
    Fixed_And_AC_Terminations_Disconnected = &H8

End Enum

''' <summary>
''' ProtectionPersistence
''' </summary>
''' <remarks></remarks>
Public Enum ProtectionPersistence
    ''' <summary>
    ''' Temporary is 0, and so is the default.
    ''' </summary>
    Temporary
    Fixed
    Conditional
End Enum

End Namespace
