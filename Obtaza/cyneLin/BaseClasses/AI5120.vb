' Defines the AI-5120 telephone line monitor through a model descriptor, a device base class, a
' bootloader and a primary application. The model descriptor checks serial numbers, lists the COM
' and USB media it supports and maps hardware versions to bootloader ID codes. Attributes bind
' that descriptor to the device and bootloader classes, and give the application an application
' number, a name and optional software version bounds. The device opens every medium through its
' own channel and can reset itself into the bootloader. The primary application reports nonzero
' "System.GetError" codes through OnException, both from queued status polls and from a
' synchronous loop.
Imports Obtaza.cyneLin.Channels
Namespace cyneLin.BaseClasses
  Friend Class AI5120Model
    Inherits aiModel
    Friend Sub New()

    End Sub

    Public Overrides ReadOnly Property Name() As String
      Get
        Return "AI-5120"
      End Get
    End Property

    Public Overrides Function Description(Optional ByVal Type As aiModel.DescriptionType = DescriptionType.Complete) As String
      Return "Telephone Line Monitor"
    End Function

    Public Overrides Function BaseSerialNumber() As SerialNumber
      Return SerialNumber.Create(110000)
    End Function

    ''' <summary>
    ''' Both checks must pass, in order: the general serial number format test first, then the
    ''' "SN11" prefix, so a string with the right prefix but the wrong format is rejected before the
    ''' prefix is looked at.
    ''' </summary>
    Public Overrides Function IsSerialNumberValid(ByVal SerialNumber As String) As Boolean
      If Not Obtaza.cyneLin.SerialNumber.IsValidFormat(SerialNumber) Then Return False
      Return (SerialNumber.StartsWith("SN11"))
    End Function
    Public Overrides Function BootLoaderMediums() As CommunicationMediumType()
      Return New CommunicationMediumType() {CommunicationMediumType.COM}
    End Function
    Public Overrides Function SupportedCommunicationMediums() As Obtaza.cyneLin.CommunicationMediumType()
      Return New CommunicationMediumType() {CommunicationMediumType.COM, CommunicationMediumType.USB}
    End Function

    ''' <summary>
    ''' Matching is on Version.ToString text, so only a two-part version can match: New Version(2,
    ''' 1) prints "2.1" and yields "0001", while New Version(2, 1, 0) prints "2.1.0" and yields the
    ''' empty string, as do Nothing and every other version.
    ''' </summary>
    Public Overrides Function HardwareVersionToBootloaderIDCode(ByVal HWVersion As Version) As String
      If HWVersion Is Nothing Then Return ""
      Dim V As String = HWVersion.ToString
      If V = "1.0" OrElse V = "2.1" Then Return "0001"
      Return ""
    End Function
  End Class

  Friend Class AI5120ModelAttribute
    Inherits DeviceModelAttribute

    Public Sub New()
      MyBase.New(New AI5120Model)
    End Sub
  End Class

  <AI5120ModelAttribute()> _
 Public MustInherit Class AI5120
    Inherits HALFirmwareDevice

    ''' <summary>
    ''' Looks the model up by the text "AI-5120", the same text AI5120Model.Name returns;
    ''' DeviceModel and AvailableCommunicationMediums both go through this call.
    ''' </summary>
    Public Shared Function Model() As aiModel
      Return aiModel.GetModel("AI-5120")
    End Function

    Friend Sub New()

    End Sub

    ''' <summary>
    ''' The channel the caller passes is ignored: the base open always receives a new ChannelMarkI
    ''' wired to this device's OnException, so channel failures reach the same handler as firmware
    ''' error codes.
    ''' </summary>
    Friend Overrides Sub Open(ByVal Medium As CommunicationMedium, Optional ByVal CommunicationChannel As Channel = Nothing)
      MyBase.Open(Medium, New ChannelMarkI(AddressOf OnException))
    End Sub


    Public Shared ReadOnly Property AvailableCommunicationMediums() As System.Collections.Generic.List(Of Obtaza.cyneLin.CommunicationMediumDescriptor)
      Get
        Return aiDevice.AvailableCommunicationMediums(Model)
      End Get
    End Property

    Public Overrides ReadOnly Property DeviceModel() As cyneLin.aiModel
      Get
        Return Model()
      End Get
    End Property

    ''' <summary>
    ''' Narrows the base reset result to Bootloader5120; CType throws InvalidCastException if the
    ''' base returns a bootloader of any other type.
    ''' </summary>
    Friend Overloads Function ResetToBootloader() As Bootloader5120
      Return CType(MyBase.ResetToBootloader(), Bootloader5120)
    End Function
  End Class

End Namespace

Namespace cyneLin
  Friend Class AI5120BootloaderInfo
    Inherits HALBootloaderInfo
    Public Sub New()
      ' The 5120 passed here is the model number that Bootloader5120.Initialize later requires
      ' from the connected bootloader.
      MyBase.New(5120, 1)
    End Sub

  End Class

  Friend Class AI5120BootloaderAttribute
    Inherits Obtaza.cyneLin.HALBootloaderAttribute
    Public Sub New()
      MyBase.New(New AI5120BootloaderInfo)
    End Sub
  End Class

  <Obtaza.cyneLin.AI5120BootloaderAttribute(), Obtaza.cyneLin.BaseClasses.AI5120ModelAttribute()> _
  Friend Class Bootloader5120
    Inherits HALBootloader
    ''' <summary>
    ''' A separate AI5120Model instance created once for the class, not the registered model that
    ''' AI5120.Model() looks up by name.
    ''' </summary>
    Public Shared ReadOnly Model As aiModel = New BaseClasses.AI5120Model
    Friend Sub New()

    End Sub

    ''' <summary>
    ''' Only COM is accepted, in line with AI5120Model.BootLoaderMediums; the optional channel is
    ''' not forwarded, so the base open runs with its own default.
    ''' </summary>
    Friend Overrides Sub Open(ByVal Medium As CommunicationMedium, Optional ByVal CommunicationChannel As Channel = Nothing)
      If Medium.Descriptor.MediumType <> CommunicationMediumType.COM Then Throw New NotSupportedException("The AI-5120 bootloader only works on a COM port")
      MyBase.Open(Medium)
    End Sub

    Protected Overrides Sub Initialize()
      ' The model check runs only after the base initialization has finished; a bootloader whose
      ' ModelNumber is anything but 5120 aborts with a Critical CommunicationException.
      MyBase.Initialize()
      If Me.ModelNumber <> 5120 Then Throw New CommunicationException("Incorrect bootloader model " & Me.ModelNumber, Nothing, ExceptionSeverity.Critical)
    End Sub


    Public Overrides ReadOnly Property DeviceModel() As aiModel
      Get
        Return Model
      End Get
    End Property
    ''' <summary>
    ''' Rejects non-COM media before delegating, then passes the caller's timeout (6500 ms by
    ''' default) and a fixed third argument of 150 to the base Intercept, casting its result to
    ''' Bootloader5120.
    ''' </summary>
    Friend Shadows Shared Function Intercept(ByVal Medium As CommunicationMedium, Optional ByVal TimeoutMs As Integer = 6500) As Bootloader5120
      If Medium.Descriptor.MediumType <> CommunicationMediumType.COM Then Throw New ArgumentException("AI-5120 bootloader can only be intercepted on COM")
      Return CType(HALBootloader.Intercept(Medium, TimeoutMs, 150), Bootloader5120)
    End Function

    ''' <summary>
    ''' Failure is passed ByRef, so text the base RAM test writes into it reaches the caller's
    ''' variable.
    ''' </summary>
    Public Shadows Function RamTest(Optional ByRef Failure As String = "") As Boolean
      Return MyBase._RamTest(Failure)
    End Function

  End Class
End Namespace
Namespace cyneLin
  Friend Class AI5120_LineMonitorInfo
    Inherits Obtaza.cyneLin.HalApplicationInfo

    Friend Sub New()
      MyBase.New(1, "AI-5120 Primary Application")

    End Sub

  End Class

  Friend Class AI5120_LineMonitorAttribute
    Inherits Obtaza.cyneLin.HalApplicationAttribute

    Public Sub New(Optional ByVal MinimumSoftwareVersion As String = Nothing, Optional ByVal MaximumSoftwareVersion As String = Nothing)
      MyBase.New(New AI5120_LineMonitorInfo, MinimumSoftwareVersion, MaximumSoftwareVersion)
    End Sub

  End Class
End Namespace


Namespace cyneLin.BaseClasses
  ''' <summary>
  ''' VB lets an attribute be written without its Attribute suffix, so this applies
  ''' AI5120_LineMonitorAttribute with both software version bounds left as Nothing.
  ''' </summary>
  <Obtaza.cyneLin.AI5120_LineMonitor()> _
 Public MustInherit Class AI5120_PrimaryApplication
    Inherits AI5120

    Friend Sub New()

    End Sub
    Protected Overrides Sub Initialize()
      MyBase.Initialize()
      ' The heartbeat is not started when the base initialization leaves the device marked
      ' corrupted.
      If IsCorrupted Then Exit Sub
      If TypeOf Me Is AI5120_PrimaryApplication Then
        StartHeartBeat(250, 1)
      End If
    End Sub

    Protected Overrides Sub QueueStatusCommands()
      MyBase.QueueStatusCommands()
      ' Each status cycle queues an asynchronous read of "System.GetError" with argument 0; the
      ' reply is handled later in OnErrorGetResponse.
      Queue_HopGet("System.GetError", 0, AddressOf OnErrorGetResponse)
    End Sub

    ''' <summary>
    ''' Only Double replies are decoded; any other reply type is dropped. Zero means no error.
    ''' Example: a reply of 1004.0 becomes code 1004 and raises a Critical "RAM test failed"
    ''' exception through OnException. Convert.ToInt32 rounds halves to even, and any exception
    ''' thrown while converting or reporting is caught here, so the callback itself never throws.
    ''' </summary>
    Private Sub OnErrorGetResponse(ByVal Response As Object, ByVal ToCommand As Object)
      If VarType(Response) <> VariantType.Double Then Exit Sub
      Try
        Dim ErrorCode As Integer = Convert.ToInt32(Response)
        If ErrorCode = 0 Then Exit Sub
        OnException(SystemErrorException.FromErrorCode(ErrorCode))
      Catch ex As Exception

      End Try

    End Sub

    ''' <summary>
    ''' Reads "System.GetError" synchronously until it returns 0, reporting each nonzero code, and
    ''' stops after at most 1000 reads. Example: replies 5, 7, 0 raise "BAD EEPROM Address" then "AC
    ''' Capture RAM underflow" and end after three reads. A reply of Nothing converts to 0 and ends
    ''' the loop.
    ''' </summary>
    Protected Overrides Sub CheckSystemErrors()
      Dim Index As Integer = 0
      Dim ErrorCode As Integer = 0
      Do
        ErrorCode = Convert.ToInt32(Me.HopGet("System.GetError", 0))
        If ErrorCode <> 0 Then OnException(SystemErrorException.FromErrorCode(ErrorCode))
        Index += 1
      Loop While ErrorCode <> 0 AndAlso Index < 1000
    End Sub

    ''' <summary>
    ''' Carries the firmware's numeric code with a readable message and severity; the constructor is
    ''' private, so FromErrorCode is the only place instances are built.
    ''' </summary>
    Friend Class SystemErrorException
      Inherits aiDeviceException
      Public ReadOnly ErrorCode As Integer
      Private Sub New(ByVal Code As Integer, ByVal Msg As String, ByVal Severity As ExceptionSeverity)
        MyBase.New(Msg, Severity)
        ErrorCode = Code
      End Sub

      Public Overloads Shared Function FromErrorCode(ByVal ErrorCode As Integer) As SystemErrorException
        ' Codes 1 to 10 and 1001 to 1003 map to Minor, while 1004 to 1010 and every unlisted code
        ' map to Critical. An unlisted code is appended to the message, so code 42 gives a
        ' Critical exception whose message ends in "42".
        Select Case ErrorCode
          Case 1 : Return New SystemErrorException(ErrorCode, "UART RX Underflow", ExceptionSeverity.Minor)
          Case 2 : Return New SystemErrorException(ErrorCode, "UART TX Underflow", ExceptionSeverity.Minor)
          Case 3 : Return New SystemErrorException(ErrorCode, "USB RX Underflow", ExceptionSeverity.Minor)
          Case 4 : Return New SystemErrorException(ErrorCode, "USB TX Underflow", ExceptionSeverity.Minor)
          Case 5 : Return New SystemErrorException(ErrorCode, "BAD EEPROM Address", ExceptionSeverity.Minor)
          Case 6 : Return New SystemErrorException(ErrorCode, "BAD EEPROM Data", ExceptionSeverity.Minor)
          Case 7 : Return New SystemErrorException(ErrorCode, "AC Capture RAM underflow", ExceptionSeverity.Minor)
          Case 8 : Return New SystemErrorException(ErrorCode, "DC Capture RAM underflow", ExceptionSeverity.Minor)
          Case 9 : Return New SystemErrorException(ErrorCode, "AC Capture record underflow", ExceptionSeverity.Minor)
          Case 10 : Return New SystemErrorException(ErrorCode, "DC Capture record underflow", ExceptionSeverity.Minor)
          Case 1001, 1002, 1003 : Return New SystemErrorException(ErrorCode, "User Error code", ExceptionSeverity.Minor)
          Case 1004 : Return New SystemErrorException(ErrorCode, "RAM test failed", ExceptionSeverity.Critical)
          Case 1005 : Return New SystemErrorException(ErrorCode, "Calibration missing or corrupted", ExceptionSeverity.Critical)
          Case 1006 : Return New SystemErrorException(ErrorCode, "UnitID in flash does not match the value returned by the hardware. The filesystem is most likely corrupted.", ExceptionSeverity.Critical)
          Case 1007 : Return New SystemErrorException(ErrorCode, "Unit parameter data file is missing", ExceptionSeverity.Critical)
          Case 1008 : Return New SystemErrorException(ErrorCode, "No startup script", ExceptionSeverity.Critical)
          Case 1009 : Return New SystemErrorException(ErrorCode, "VTP error detected", ExceptionSeverity.Critical)
          Case 1010 : Return New SystemErrorException(ErrorCode, "HOP error detected", ExceptionSeverity.Critical)
          Case Else : Return New SystemErrorException(ErrorCode, "Unkown error code detected " & ErrorCode, ExceptionSeverity.Critical)
        End Select
      End Function
    End Class

    Public Overrides Sub ResetToDefaultSettings()
      ' Does nothing unless the device is active. The settings are sent in three batches, each
      ' ended by Release: digital outputs and audio routing first, then DC thresholds, filter and
      ' smoothing values, then the ToneA generator, which is left disabled.
      If Not Me.IsActive Then Exit Sub
      Me.HopSet("DIO.OutA") = 1
      Me.HopSet("DIO.OutB") = 1
      Me.HopSet("DIO.OutC") = 1
      Me.HopSet("Monitor.Source") = 0
      Me.HopSet("Monitor.Gain") = 0
      Me.HopSet("Speaker.Source") = 0
      Me.HopSet("Speaker.Gain") = 0
      Me.Release()
      Me.HopSet("DC.NCThresh") = 1
      Me.HopSet("DC.OffThresh") = 18
      Me.HopSet("DC.OnThresh") = 20
      Me.HopSet("Filter.Type") = 0
      Me.HopSet("Filter.NumNotch") = 0
      Me.HopSet("AC.psfilter") = 0
      Me.HopSet("AC.Smooth") = 0.9997
      Me.HopSet("FSK.smooth") = 0.95
      Me.HopSet("DC.Smooth") = 0.97
      Me.HopSet("DC.LevelSmooth") = 0.97
      Me.Release() 'sends this to the hardware at once
      Me.HopSet("ToneA.Enable") = 0
      Me.HopSet("ToneA.Freq") = 1000
      Me.HopSet("ToneA.Level") = 1 'in volts
      Me.HopSet("ToneA.Phase") = 0
      Me.Release()
    End Sub

  End Class

End Namespace
