' Drives the AI-7280 bootloader. Opening and interception are limited to COM mediums, and
' Initialize rejects any bootloader that reports a model number other than 7280. The shared Model
' instance is what DeviceModel returns, and RamTest exposes the base RAM test along with its
' failure text.
Imports Obtaza.cyneLin.BaseClasses

Namespace cyneLin
<AI7280BootloaderAttribute(), AI7280ModelAttribute()>
Friend Class Bootloader7280
    Inherits HALBootloader

    Public Shared ReadOnly Model As aiModel = New BaseClasses.AI7280Model

    Friend Overrides Sub Open(Medium As CommunicationMedium, Optional CommunicationChannel As Channels.Channel = Nothing)
        If Medium.Descriptor.MediumType <> CommunicationMediumType.COM Then
            Throw New NotSupportedException("The AI-7280 bootloader only works on COM not " & Medium.ToString)
        End If
        MyBase.Open(Medium, CommunicationChannel)
    End Sub

    ''' <summary>
    ''' The base initialization runs first, so ModelNumber is read only after it completes. A
    ''' mismatch raises a critical CommunicationException.
    ''' </summary>
    Protected Overrides Sub Initialize()
        MyBase.Initialize()
        If ModelNumber() <> 7280 Then
            Throw New CommunicationException("Incorrect bootloader model " & CStr(ModelNumber()), Nothing, ExceptionSeverity.Critical)
        End If
    End Sub

    Public Overrides ReadOnly Property DeviceModel As aiModel
        Get
            Return Model
        End Get
    End Property

    ''' <summary>
    ''' The default timeout is 6500 ms. The base result is converted implicitly to Bootloader7280.
    ''' </summary>
    Friend Shared Shadows Function Intercept(
            Medium As CommunicationMedium, Optional TimeoutMs As Integer = 6500) As Bootloader7280
        If Medium.Descriptor.MediumType <> CommunicationMediumType.COM Then
            Throw New NotSupportedException("AI-7280 bootloader can only be intercepted on COM")
        End If

        Return HALBootloader.Intercept(Medium, TimeoutMs, 150)
    End Function
    ''' <summary>
    ''' Failure is passed ByRef to _RamTest, so it holds whatever text that call leaves in it.
    ''' </summary>
    Public Function RamTest(
            Optional ByRef Failure As String = "") As Boolean
        Return _RamTest(Failure)
    End Function

End Class
End Namespace
