Imports Obtaza.cyneLin.Channels
Imports System.Windows.Forms

Namespace cyneLin
    ''' <summary>GENERAL: Represents a general device of any supported model</summary>
    Public MustInherit Class aiDevice

        ''' <summary>GENERAL: Provides the abstract aiModel entry for this specific implementation. Ex. "AI-5120"</summary>
        Public MustOverride ReadOnly Property DeviceModel As aiModel

        ''' <summary>GENERAL: Provides the current device's serial number</summary>
        Public MustOverride ReadOnly Property SerialNumber As SerialNumber
        ''' <summary>GENERAL: Provides the UnitID based on the device model</summary>
        Public MustOverride ReadOnly Property UnitID As UnitID

        ''' <summary>GENERAL: Opens a communication channel to the device</summary>
        Friend MustOverride Sub Open(ByVal Medium As CommunicationMedium, Optional ByVal CommunicationChannel As Channels.Channel = Nothing)

        ''' <summary>Returns the current communication medium of this device</summary>
        Public MustOverride ReadOnly Property ConnectedVia As CommunicationMediumDescriptor
        Public MustOverride ReadOnly Property IsConnected As Boolean
        ''' <summary>GENERAL: Closes the device connection</summary>
        Public MustOverride Sub Close()

        Friend MustOverride Function CreateDebugControl() As Control

        Protected Sub New()
        End Sub

        ''' <summary>Returns a list of the communication medium descriptors between which the device can communicate</summary>
        Public Shared ReadOnly Property AvailableCommunicationMediums As List(Of CommunicationMediumDescriptor)
            Get
                Return Channels.Channel.GetAvailableSources()
            End Get
        End Property

        ''' <summary>Returns a list of the communication medium descriptors between which the device can communicate, filtered by model</summary>
        Friend Shared ReadOnly Property AvailableCommunicationMediums(ByVal ForModel As aiModel) As List(Of CommunicationMediumDescriptor)
            Get
                Dim L As New List(Of CommunicationMediumDescriptor)
                ' With no model given, the unfiltered list is returned.
                If ForModel Is Nothing Then Return aiDevice.AvailableCommunicationMediums
                For Each CMD As CommunicationMediumDescriptor In aiDevice.AvailableCommunicationMediums
                    ' Media that the model cannot use are dropped before any other check.
                    If Not ForModel.SupportedCommunicationMediums().Contains(CMD.MediumType) Then Continue For
                    Select Case CMD.MediumType
                        ' COM descriptors carry no serial number, so every COM port is kept.
                        Case CommunicationMediumType.COM
                            L.Add(CMD)
                        Case CommunicationMediumType.USB
                            ' A USB entry that is not a USBDescriptor has no serial number to
                            ' check and is skipped.
                            Dim USB As USBDescriptor = TryCast(CMD, USBDescriptor)
                            If USB Is Nothing Then Continue For
                            If ForModel.IsSerialNumberValid(USB.SerialNumber) Then L.Add(CMD)
                        Case Else
                            Continue For
                    End Select
                Next
                Return L
            End Get
        End Property

        ''' <summary>Returns when some lower-level exceptions occur</summary>
        Public ReadOnly Property Exceptions As New ExceptionList
        ''' <summary>Casts the device to string</summary>
        Public Overrides Function ToString() As String
            Dim S As String = "UNKNOWN"
            If DeviceModel IsNot Nothing Then S = DeviceModel.ToString
            ' ConnectedVia is read only while connected.
            If IsConnected Then S += " on " & ConnectedVia.Summary(CommunicationMediumDescriptor.SummaryType.Verbose)
            Return S
        End Function

        ''' <summary>GENERAL: Connects to an cyneLin reader based on a serial number</summary>
        Public Shared Function Connect(ByVal Serial_Number As String) As aiDevice
            Return Connect(Serial_Number, Nothing)
        End Function
        Public Shared Function Connect(ByVal Medium As CommunicationMediumDescriptor) As aiDevice
            Return Connect(Medium, Nothing)
        End Function
        Friend Shared Function Connect(ByVal Serial_Number As String, ByVal aiDeviceType As Type) As aiDevice
            ' Before any port is opened, the serial number must parse, be valid and map to a known
            ' model.
            Dim SN As SerialNumber = SerialNumber.Parse(Serial_Number)
            If SN Is Nothing OrElse Not SN.IsValid Then Throw New ArgumentException("Serial number " & Serial_Number & " is not valid")

            Dim DM As aiModel = aiModel.GetModel(SN)
            If DM Is Nothing Then Throw New NotSupportedException("Serial number " & Serial_Number & " does not correspond to a supported device model")

            Dim DV As aiDevice = Nothing
            Dim L As List(Of CommunicationMediumDescriptor) = AvailableCommunicationMediums()

            ' Try USB
            If DM.SupportedCommunicationMediums.Contains(CommunicationMediumType.USB) Then
                ' USB is tried before COM. USB entries are matched on their descriptor's serial
                ' number first, so unrelated USB devices are never opened.
                For i = 0 To L.Count - 1
                    Dim USB As USBDescriptor = TryCast(L(i), USBDescriptor)
                    If USB IsNot Nothing AndAlso USB.SerialNumber = Serial_Number Then
                        ' A failure on one entry does not stop the search. The exception is
                        ' dropped and the next entry is tried.
                        Try
                            DV = Connect(USB, aiDeviceType)
                        Catch ex As Exception
                            If DV IsNot Nothing Then DV.Close()
                        End Try
                        If DV Is Nothing Then Continue For
                        ' The serial number reported by the opened device must also match. If it
                        ' does not, the device is closed and the search goes on.
                        If DV.SerialNumber IsNot Nothing And DV.SerialNumber = Serial_Number Then Return DV
                        DV.Close()
                        DV = Nothing
                    End If
                Next
            End If

            ' Try COM
            If DM.SupportedCommunicationMediums.Contains(CommunicationMediumType.COM) Then
                For i = 0 To L.Count - 1
                    Dim COM As ComPortDescriptor = TryCast(L(i), ComPortDescriptor)
                    ' COM ports cannot be matched beforehand, so each one is opened and asked for
                    ' its serial number. Readers on other ports are opened and closed in the
                    ' process.
                    If COM IsNot Nothing Then
                        Try
                            DV = Connect(COM, aiDeviceType)
                        Catch ex As Exception
                            If DV IsNot Nothing Then DV.Close()
                        End Try
                        If DV Is Nothing Then Continue For
                        If DV.SerialNumber IsNot Nothing And DV.SerialNumber = Serial_Number Then Return DV
                        DV.Close()
                        DV = Nothing
                    End If
                Next
            End If
            L = Nothing
            ' Returns Nothing, not an exception, when no medium yields a device with this serial
            ' number.
            Return Nothing
        End Function
        ''' <summary>GENERAL: Connects to an cyneLin reader using the specified communication medium</summary>
        Friend Shared Function Connect(ByVal Medium As CommunicationMediumDescriptor, ByVal aiDeviceType As Type) As aiDevice
            ' The medium is closed on every failure path: when no firmware device answers, and
            ' when an exception occurs, which is then rethrown.
            Dim CM As CommunicationMedium = Nothing
            Dim RD As aiDevice = Nothing
            Try
                CM = CommunicationMedium.Connect(Medium)
                ' A medium that connects but is not open gives Nothing rather than an exception.
                If CM Is Nothing OrElse Not CM.IsOpen Then Return Nothing
                ' Connect the firmware device to this medium
                RD = HALFirmwareDevice.Connect(CM, aiDeviceType)
                If RD Is Nothing Then CM.Close()
                Return RD
            Catch ex As Exception
                If CM IsNot Nothing Then CM.Close()
                If RD IsNot Nothing Then RD.Close()
                Throw ex
            End Try
        End Function

        ''' <summary>Low-level connection to a reader</summary>
        Friend Shared Function Connect(ByVal Medium As CommunicationMedium) As aiDevice
            ' This overload does not close Medium when no device answers; the caller keeps
            ' ownership of it.
            Return HALFirmwareDevice.Connect(Medium, Nothing)
        End Function

        Protected Friend Overridable Sub OnException(ByVal Ex As Exception)
            If Ex Is Nothing Then Exit Sub
            ' Exceptions may be reported from several threads; the lock serialises additions to
            ' the list.
            SyncLock Exceptions
                Dim adx As aiDeviceException = TryCast(Ex, aiDeviceException)
                If adx IsNot Nothing Then
                    Exceptions.Add(adx)
                Else
                    ' Other exceptions are wrapped and recorded as Critical, with the original
                    ' passed along.
                    Exceptions.Add(New aiDeviceException(Ex.Message, Ex, ExceptionSeverity.Critical))
                End If
            End SyncLock
        End Sub

#Region " BAUD RATE (AI-5120 use only) "
        ''' <summary>Returns the list of baud rate this device supports</summary>
        Public Overridable ReadOnly Property SupportedBaudRates As Integer()
            Get
                ' By default no baud rates are supported, and the two change methods below do
                ' nothing unless overridden.
                Return {}
            End Get
        End Property
        ''' <summary>Changes the baud rate to the maximum supported one (for devices supporting baud rate change only)</summary>
        Public Overridable Sub ChangeToMaximumBaudRate()
        End Sub
        ''' <summary>Changes the baud router to a specific baud rate</summary>
        Public Overridable Sub ChangeBaudRate(ByVal NewBaud As Integer)
        End Sub
#End Region

    End Class

End Namespace
