' Describes the AI-7280 model: its name, short and long descriptions, serial number base and
' validation, and which mediums the bootloader and application support. The attribute below
' attaches an instance of it to device classes.
Imports Obtaza.cyneLin.BaseClasses

Namespace cyneLin.BaseClasses
Friend Class AI7280Model
    Inherits aiModel

    Friend Sub New()
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "AI-7280"
        End Get
    End Property

    Public Overrides Function Description(Optional ByVal Type As aiModel.DescriptionType = aiModel.DescriptionType.Complete) As String
        Select Case Type
            Case aiModel.DescriptionType.Concise
                Return "CO Simulator"
            Case Else
                Return "Central Office Simulator"
        End Select
    End Function

    Public Overrides Function BaseSerialNumber() As SerialNumber
        Return SerialNumber.Create(120000)
    End Function

    ''' <summary>
    ''' Two checks apply in order. The general serial format is tested first, then the "SN12"
    ''' prefix, so a correctly formatted number with another prefix returns False.
    ''' </summary>
    Public Overrides Function IsSerialNumberValid(ByVal SerialNumber As String) As Boolean
        If Not Obtaza.cyneLin.SerialNumber.IsValidFormat(SerialNumber) Then Return False

        Return SerialNumber.StartsWith("SN12")
    End Function

    Public Overrides Function BootLoaderMediums() As CommunicationMediumType()
        Return New CommunicationMediumType() {CommunicationMediumType.COM}
    End Function
    Public Overrides Function SupportedCommunicationMediums() As Obtaza.cyneLin.CommunicationMediumType()
        Return New CommunicationMediumType() {CommunicationMediumType.COM, CommunicationMediumType.USB}
    End Function

    ''' <summary>
    ''' Matching uses Version.ToString. A Version(1, 0) yields "1.0" and maps to "0001", while
    ''' Version(1, 0, 0) yields "1.0.0" and returns an empty string, as do null and every other
    ''' version.
    ''' </summary>
    Public Overrides Function HardwareVersionToBootloaderIDCode(ByVal HWVersion As Version) As String
        If HWVersion Is Nothing Then Return ""

        Select Case HWVersion.ToString
            Case "1.0", "2.0"
                Return "0001"
            Case Else
                Return ""
        End Select
    End Function

End Class 'AI7280Model


Friend Class AI7280ModelAttribute
    Inherits DeviceModelAttribute

    Sub New()
        MyBase.New(New AI7280Model)
    End Sub
End Class
End Namespace 'Obtaza.cyneLin.BaseClasses
