' Defines the base for devices running the AI-7280 primary application. It holds the device's
' capability limits, serves them both as the ICapabilities interface and as the concrete
' AI7280Capabilities type, and opens the device with a ChannelMarkI channel when none is supplied.
' It also declares the index numbers of calibration and configuration values, and turns device
' system-error codes into typed exceptions. _Capabilities is Protected and is not assigned here,
' so both accessors return whatever a derived class stored, or Nothing.
Imports Obtaza.cyneLin.BaseClasses
Imports Obtaza.cyneLin.Channels

Namespace cyneLin.BaseClasses
<AI7280_PrimaryApp()>
Public MustInherit Class AI7280_PrimaryApplication
    Inherits AI7280

    ''' <summary>Describes the capabilities of this particular device</summary>
    Protected _Capabilities As AI7280Capabilities

    Friend Overrides Function GetCapabilities() As ICapabilities
        Return _Capabilities
    End Function

    ''' <summary>Describes the capabilities of this particular device</summary>
    Public ReadOnly Property Capabilities() As AI7280Capabilities
        Get
            Return _Capabilities
        End Get
    End Property

    ''' <summary>
    ''' Passing Nothing makes the channel report failures through OnException. A caller-supplied
    ''' channel is passed to the base class unchanged.
    ''' </summary>
    Friend Overrides Sub Open(Medium As CommunicationMedium, Optional CommunicationChannel As Channels.Channel = Nothing)
        If CommunicationChannel Is Nothing Then CommunicationChannel = New ChannelMarkI(AddressOf OnException)
        MyBase.Open(Medium, CommunicationChannel)
    End Sub

    ''' <summary>
    ''' Only RX_Gain has an explicit value; every later member counts up by one, ending at
    ''' Expanded_Output_Enable = 129 (for example, RX_Low_Gain is 104). Inserting or reordering a
    ''' member shifts all the numbers after it.
    ''' </summary>
    Protected Enum UPDIndex
        RX_Gain = 100
        BNC_Input_Gain
        TX_Gain
        BNC_Output_Gain

        RX_Low_Gain

        Line_Voltage_Control_Gain
        Line_Voltage_Control_Offset
        Loop_Current_Control_Gain
        Loop_Current_Control_Offset
        Off_Hook_IThreshold_Gain
        Off_Hook_IThreshold_Offset

        Line_Voltage_Measure_Gain
        Line_Voltage_Measure_Offset
        Loop_Current_Measure_Gain
        Loop_Current_Measure_Offset
        UnbalancedI_Measure_Gain
        UnbalancedI_Measure_Offset

        Ring_Generator_Gain
        Noise_Generator_Gain
        Num_Line_Impedances
        Optional_Impedance_C1
        Optional_Impedance_R1
        Optional_Impedance_R2

        BNC_Output_Offset

        TelInt_TX_DCOffset
        OnHook_Switcher_DAC
        OffHook_Switcher_DAC

        Crystal_Frequency_Error

        Voltage_Offset_Mode_Enable
        Expanded_Output_Enable
    End Enum

    ''' <summary>
    ''' The constructor is private, so instances are created only through FromErrorCode.
    ''' </summary>
    Friend Class SystemErrorException
        Inherits aiDeviceException

        Public ReadOnly ErrorCode As Integer

        Private Sub New(ByVal Code As Integer, ByVal Msg As String,
                Optional ByVal Severity As ExceptionSeverity = ExceptionSeverity.Critical)
            MyBase.New(Msg, Severity)
            ErrorCode = Code
        End Sub

        ''' <summary>
        ''' The base message is appended with no separating space after the colon.
        ''' </summary>
        Public Overrides ReadOnly Property Message() As String
            Get
                Return "AI-7280 reported a system error:" & MyBase.Message
            End Get
        End Property

        ''' <summary>
        ''' The five known codes are 1001 to 1004 and 1100. Any other value, for example 42,
        ''' produces "Unknown error code 42". Every result has Critical severity and keeps the
        ''' original code in ErrorCode.
        ''' </summary>
        Public Shared Function FromErrorCode(ByVal ErrorCode As Integer) As SystemErrorException

            Select Case ErrorCode
                Case &H3E9
                    Return New SystemErrorException(ErrorCode, "UnitID in flash does not match the value returned by the hardware.", ExceptionSeverity.Critical)
                Case &H3EA
                    Return New SystemErrorException(ErrorCode, "Calibration factors are corrupted or missing", ExceptionSeverity.Critical)
                Case &H3EB
                    Return New SystemErrorException(ErrorCode, "Missing startup script", ExceptionSeverity.Critical)
                Case &H3EC
                    Return New SystemErrorException(ErrorCode, "RAM test failed", ExceptionSeverity.Critical)
                Case &H44C
                    Return New SystemErrorException(ErrorCode, "Missing reset script", ExceptionSeverity.Critical)
                Case Else
                    Return New SystemErrorException(ErrorCode, "Unknown error code " & CStr(ErrorCode), ExceptionSeverity.Critical)
            End Select

        End Function
    End Class 'SystemErrorException 

End Class 'AI7280_PrimaryApplication


''' <summary>
''' Both version bounds are optional and default to Nothing. They are forwarded with a new
''' AI7280_PrimaryAppInfo.
''' </summary>
Friend Class AI7280_PrimaryAppAttribute : Inherits HalApplicationAttribute
    Public Sub New(Optional ByVal MinimumSoftwareVersion As String = Nothing,
                   Optional ByVal MaximumSoftwareVersion As String = Nothing)
        MyBase.New(New AI7280_PrimaryAppInfo, MinimumSoftwareVersion, MaximumSoftwareVersion)
    End Sub
End Class
End Namespace 'Obtaza.cyneLin.BaseClasses
