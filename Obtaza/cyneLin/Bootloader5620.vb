' Adapts the shared HAL bootloader to the AI-5620, which is reached only over USB. Open and
' Intercept reject any other medium before delegating to the base class, and Initialize checks the
' reported model number after base initialization. The supported baud-rate list is empty and
' ChangeBaudRate does nothing.
Imports Obtaza.cyneLin.BaseClasses
Namespace cyneLin
<AI5620ModelAttribute()> <AI5620Bootloader()> Friend Class Bootloader5620 : Inherits HALBootloader

    ''' <summary>
    ''' Shared, so every instance returns this same model object through DeviceModel.
    ''' </summary>
    Public Shared ReadOnly Model As aiModel = New AI5620Model
    Friend Sub New()
        MyBase.new()
    End Sub

#Region "Open"
    Public Overrides ReadOnly Property SupportedBaudRates As Integer()
        Get
            Return New Integer() {}
        End Get
    End Property
    Public Overrides Sub ChangeBaudRate(NewBaud As Integer)
    End Sub 'AI5620 supports only USB
    Friend Overrides Sub Open(Medium As CommunicationMedium, Optional CommunicationChannel As Channels.Channel = Nothing)
        If Medium.Descriptor.MediumType <> CommunicationMediumType.USB Then Throw New System.NotSupportedException("The AI-5620 bootloader only works on USB not " & Medium.ToString)
        MyBase.Open(Medium, CommunicationChannel)
    End Sub
    Protected Overrides Sub Initialize()
        MyBase.Initialize()
        ' The check comes after MyBase.Initialize. A model number other than 5620 aborts with a
        ' critical CommunicationException.
        If Me.ModelNumber <> 5620 Then Throw New CommunicationException("Incorrect bootloader model " & Me.ModelNumber, Nothing, ExceptionSeverity.Critical)
    End Sub

#End Region

    Public Overrides ReadOnly Property DeviceModel() As aiModel
        Get
            Return Model
        End Get
    End Property


    Private _Flash As Obtaza.cyneLin.FileSystems.FlashFileSystem

    Public Sub Reset()
        Me.Send("CRSS", False, False, "Reset bootloader", False)
    End Sub

    Friend Overloads Shared Function Intercept(Medium As CommunicationMedium, Optional TimeoutMs As Integer = 6500) As Bootloader5620
        If Medium.Descriptor.MediumType <> CommunicationMediumType.USB Then Throw New System.NotSupportedException("AI-5620 bootloader can only be intercepted on USB, not " & Medium.ToString)
        ' The base result is narrowed to Bootloader5620 on return, so a bootloader of another type
        ' raises InvalidCastException here.
        Return HALBootloader.Intercept(Medium, TimeoutMs, 150)
    End Function

End Class
End Namespace
