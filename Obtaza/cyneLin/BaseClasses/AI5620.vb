' Describes the AI-5620 terminal equipment simulator with a model descriptor, an abstract device
' base class and the primary application's attribute and info classes. The model descriptor holds
' serial number rules, USB-only media and a mapping from hardware version to bootloader ID code.
' The device base class is bound to that model through its model attribute. The device reports no
' selectable baud rates, and it accepts baud change requests without acting on them.
Imports Obtaza.cyneLin.Channels
Namespace cyneLin.BaseClasses
  Friend Class AI5620Model
    Inherits aiModel
    ''' <summary>
    ''' Created once for each model instance and returned by BaseSerialNumber, so repeated calls
    ''' return the same object.
    ''' </summary>
    Private _BaseSerialNumber As SerialNumber = SerialNumber.Create(140000)

    Friend Sub New()

    End Sub

    Public Overrides ReadOnly Property Name() As String
      Get
        Return "AI-5620"
      End Get
    End Property

    Public Overrides Function Description(Optional ByVal Type As aiModel.DescriptionType = DescriptionType.Complete) As String
      ' Concise gets the short name; Complete and every other description type fall through to the
      ' full name.
      Select Case Type
        Case DescriptionType.Concise : Return "TE Simulator"
        Case Else : Return "Terminal Equipment Simulator"
      End Select
    End Function

    Public Overrides Function BaseSerialNumber() As SerialNumber
      Return _BaseSerialNumber
    End Function

    Public Overrides Function IsSerialNumberValid(ByVal SerialNumber As String) As Boolean
      If Not Obtaza.cyneLin.SerialNumber.IsValidFormat(SerialNumber) Then Return False
      Return (SerialNumber.StartsWith("SN14"))
    End Function
    Public Overrides Function BootLoaderMediums() As CommunicationMediumType()
      Return New CommunicationMediumType() {CommunicationMediumType.USB}
    End Function
    Public Overrides Function SupportedCommunicationMediums() As Obtaza.cyneLin.CommunicationMediumType()
      Return New CommunicationMediumType() {CommunicationMediumType.USB}
    End Function

    ''' <summary>
    ''' Only a Version whose text is exactly "1.0" maps to "0001"; New Version(1, 0, 0) prints
    ''' "1.0.0" and, like Nothing, yields the empty string.
    ''' </summary>
    Public Overrides Function HardwareVersionToBootloaderIDCode(ByVal HWVersion As Version) As String
      If HWVersion Is Nothing Then Return ""
      Dim V As String = HWVersion.ToString
      If V = "1.0" Then Return "0001"
      Return ""
    End Function
  End Class

  Friend Class AI5620ModelAttribute
    Inherits DeviceModelAttribute

    Public Sub New()
      MyBase.New(New AI5620Model)
    End Sub
  End Class

  <AI5620ModelAttribute()> _
  Public MustInherit Class AI5620
    Inherits HALFirmwareDevice

    Public Shared Function Model() As aiModel
      Return aiModel.GetModel("AI-5620")
    End Function

    Friend Sub New()

    End Sub

    Public Overrides ReadOnly Property DeviceModel() As cyneLin.aiModel
      Get
        Return Model()
      End Get
    End Property

    Public Shared ReadOnly Property AvailableCommunicationMediums() As System.Collections.Generic.List(Of Obtaza.cyneLin.CommunicationMediumDescriptor)
      Get
        Return aiDevice.AvailableCommunicationMediums(Model)
      End Get
    End Property


    Friend Overloads Function ResetToBootloader() As Bootloader5620
      Return CType(MyBase.ResetToBootloader(), Bootloader5620)
    End Function

    ''' <summary>
    ''' Returns an empty array rather than Nothing, so callers can enumerate it without a null check
    ''' and simply find no rates.
    ''' </summary>
    Public Overrides ReadOnly Property SupportedBaudRates() As Integer()
      Get
        Return New Integer() {}
      End Get
    End Property
    Public Overrides Sub ChangeBaudRate(ByVal NewBaud As Integer)
      'nop
    End Sub
  End Class

  Friend Class AI5620_PrimaryApplicationInfo
    Inherits HalApplicationInfo

    Friend Sub New()
      MyBase.New(1, "AI-5620 Primary Application")
    End Sub
  End Class
  ''' <summary>
  ''' Applied by the name AI5620_Primary_App, without an Attribute suffix; both software version
  ''' bounds default to Nothing.
  ''' </summary>
  Friend Class AI5620_Primary_App
    Inherits HalApplicationAttribute

    Public Sub New(Optional ByVal MinimumSoftwareVersion As String = Nothing, Optional ByVal MaximumSoftwareVersion As String = Nothing)
      MyBase.New(New AI5620_PrimaryApplicationInfo, MinimumSoftwareVersion, MaximumSoftwareVersion)
    End Sub
  End Class
End Namespace
