' Serves as the common base for AI-7280 device classes. It ties each instance to the "AI-7280"
' model, lists the communication mediums available for that model, and narrows ResetToBootloader
' to return a Bootloader7280.
Imports Obtaza.cyneLin.BaseClasses

Namespace cyneLin.BaseClasses
<AI7280ModelAttribute()>
Public MustInherit Class AI7280
    Inherits HALFirmwareDevice

    Public Shared Function Model() As aiModel
        Return aiModel.GetModel("AI-7280")
    End Function

    Friend Sub New() 'Prevent public creation
    End Sub

    Public Shared ReadOnly Property AvailableCommunicationMediums() As System.Collections.Generic.List(Of Obtaza.cyneLin.CommunicationMediumDescriptor)
        Get
            Return aiDevice.AvailableCommunicationMediums(Model())
        End Get
    End Property

    Public Overrides ReadOnly Property DeviceModel() As Obtaza.cyneLin.aiModel
        Get
            Return Model()
        End Get
    End Property

    ''' <summary>
    ''' The base result is converted implicitly to Bootloader7280. An object of another type would
    ''' raise InvalidCastException here.
    ''' </summary>
    Friend Shadows Function ResetToBootloader() As Bootloader7280
        Return MyBase.ResetToBootloader
    End Function

End Class 'AI7280
End Namespace
