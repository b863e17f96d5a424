' Numbers device actions, such as generators starting or stopping and the telephone interface
' changing hook or connection state. Values run without gaps from &H0 to &HF. Within a pair the
' start is not always the lower code: FSK finished is &H0 and started is &H1.
Namespace cyneLin
Public Enum ActionType

    FSK_Generator_Finished                  = &H0
    FSK_Generator_Started                   = &H1
    MF_Generator_Started                    = &H2
    MF_Generator_Completed                  = &H3
    Noise_Generator_Started                 = &H4
    Noise_Generator_Stopped                 = &H5
    Pattern_Generator_Started               = &H6
    Pattern_Generator_Finished              = &H7
    Pulse_Dialing_Generator_Started         = &H8
    Pulse_Dialing_Generator_Stopped         = &H9
    Ringing_Pattern_Started                 = &HA
    Ringing_Pattern_Stopped                 = &HB
    Telephone_Interface_Disconnected        = &HC
    Telephone_Interface_Connected           = &HD
    Telephone_Interface_Went_OffHook        = &HE
    Telephone_Interface_Went_OnHook         = &HF

End Enum
End Namespace
