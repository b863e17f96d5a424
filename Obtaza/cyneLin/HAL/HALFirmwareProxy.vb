Imports Obtaza.aiLibrary

Namespace cyneLin.HAL
    ''' <summary>
    ''' Thin wrapper over a HALFirmwareDevice. Every member forwards its arguments unchanged, so
    ''' defaults, queuing and failure handling are all decided by the device.
    ''' </summary>
    Public Class HalFirmwareProxy
        Inherits HalDeviceProxy

#Region "New and IDisposable Support"

        ''' <summary>
        ''' Instantiates a new Device proxify
        ''' </summary>
        ''' <param name="D">The device to proxify</param>
        Public Sub New(ByVal D As HALFirmwareDevice)
            MyBase.New(D)
            ' Keeps a typed reference to the same device handed to the base class, so
            ' firmware-only members can be called without a cast. Dispose sets it to Nothing, so
            ' any forwarding member called after that throws a NullReferenceException.
            _FirmwareDevice = D
        End Sub

#Region " IDisposable Support "
        ''' <summary>
        ''' Drops only the typed device reference, and only on an explicit dispose. disposedValue is
        ''' read here but never set.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    _FirmwareDevice = Nothing
                End If
            End If
        End Sub
#End Region

#End Region
#Region "Exposed device functions"

        Private _FirmwareDevice As HALFirmwareDevice

        ''' <summary>
        ''' Retrieve a property value - Note the latest active Filesystem value is always returned
        ''' Call FilesystemCommitChanges() (or PropertySet("Run", "FilesystemCommitChanges")) first
        ''' It the Filesystem is not active - it needs to be loaded or update - this is handled by default
        ''' </summary>
        ''' <param name="PropertyName">The Name of the property</param>
        ''' <param name="DefaultValue">The fallback value (if the value isn't available (or doesn't exist)</param>
        ''' <returns></returns>
        Public Function HopGet(ByVal PropertyName As String, ByVal DefaultValue As String) As String
            ' Blocking form: the device returns DefaultValue when the property has no value.
            Return _FirmwareDevice.HopGet(PropertyName, DefaultValue)
        End Function

        ''' <summary>
        ''' Retrieve a property value - Note the latest active Filesystem value is always returned
        ''' Call FilesystemCommitChanges() (or PropertySet("Run", "FilesystemCommitChanges")) first
        ''' It the Filesystem is not active - it needs to be loaded or update - this is handled by default
        ''' </summary>
        ''' <param name="PropertyName">The Name of the property</param>
        ''' <param name="DefaultValue">The fallback value (if the value isn't available (or doesn't exist)</param>
        ''' <param name="Queue">Whether to block until the call is complete (default = true)</param>
        ''' <returns></returns>
        Public Function HopGet(ByVal PropertyName As String, ByVal DefaultValue As String, ByVal Queue As Boolean) As String
            ' Queue is passed straight through; what False does is decided by the device.
            Return _FirmwareDevice.HopGet(PropertyName, DefaultValue, Queue)
        End Function

        ''' <summary>
        ''' Retrieve a property value as a number
        ''' </summary>
        ''' <param name="PropertyName">The Name of the property</param>
        ''' <param name="DefaultValue">The fallback value</param>
        ''' <param name="OnResponse">Callback for the response</param>
        ''' <returns></returns>
        Public Function Queue_HopGet(ByVal PropertyName As String, ByVal DefaultValue As Double, Optional OnResponse As ResponseCallback = Nothing) As INumericResponse
            ' The overload is chosen by the type of DefaultValue. A Double gives an
            ' INumericResponse and a String gives an IStringResponse. An integer literal such as 0
            ' widens to Double, so it picks this overload.
            Return _FirmwareDevice.Queue_HopGet(PropertyName, DefaultValue, OnResponse)
        End Function

        ''' <summary>
        ''' Retrieve a property value as a string
        ''' </summary>
        ''' <param name="PropertyName">The Name of the property</param>
        ''' <param name="DefaultValue">The fallback value</param>
        ''' <param name="OnResponse">Callback for the response</param>
        ''' <returns></returns>
        Public Function Queue_HopGet(ByVal PropertyName As String, ByVal DefaultValue As String, Optional OnResponse As ResponseCallback = Nothing) As IStringResponse
            ' String counterpart of the numeric queued get. OnResponse may stay Nothing when the
            ' caller polls the returned response instead.
            Return _FirmwareDevice.Queue_HopGet(PropertyName, DefaultValue, OnResponse)
        End Function

        ''' <summary>
        ''' Retrieve a property value - Note the latest active Filesystem value is always returned
        ''' Call FilesystemCommitChanges() (or PropertySet("Run", "FilesystemCommitChanges")) first
        ''' It the Filesystem is not active - it needs to be loaded or update - this is handled by default
        ''' </summary>
        ''' <param name="PropertyName">The Name of the property</param>
        ''' <param name="DefaultValue">The fallback value (if the value isn't available (or doesn't exist)</param>
        ''' <returns></returns>
        Public Function HopGet(ByVal PropertyName As String, ByVal DefaultValue As Double) As Double
            ' Double overload of the blocking get. DefaultValue is returned when the property is
            ' unavailable.
            Return _FirmwareDevice.HopGet(PropertyName, DefaultValue)
        End Function

        ''' <summary>
        ''' Retrieve a property value - Note the latest active Filesystem value is always returned
        ''' Call FilesystemCommitChanges() (or PropertySet("Run", "FilesystemCommitChanges")) first
        ''' It the Filesystem is not active - it needs to be loaded or update - this is handled by default
        ''' </summary>
        ''' <param name="PropertyName">The Name of the property</param>
        ''' <param name="DefaultValue">The fallback value (if the value isn't available (or doesn't exist)</param>
        ''' <param name="Queue">Whether to block until the call is complete (default = true)</param>
        ''' <returns></returns>
        Public Function HopGet(ByVal PropertyName As String, ByVal DefaultValue As Double, ByVal Queue As Boolean) As Double
            Return _FirmwareDevice.HopGet(PropertyName, DefaultValue, Queue)
        End Function

        ''' <summary>
        ''' Set a property on the device (uses a nice HOP method)
        ''' </summary>
        ''' <param name="PropertyName">The Name of the property</param>
        ''' <param name="Value">The Value you wish to set</param>
        ''' <remarks></remarks>
        Public WriteOnly Property HopSet(ByVal PropertyName As String) As Object
            Set(ByVal Value As Object)
                ' Write-only indexed property. The value is passed as Object and its type is not
                ' checked here.
                _FirmwareDevice.HopSet(PropertyName) = Value
            End Set
        End Property

        ''' <summary>
        ''' Set a property on the device (uses a nice HOP method)
        ''' </summary>
        ''' <param name="PropertyName">The Name of the property</param>
        ''' <param name="Queue">Whether to block until the call is complete</param>
        ''' <param name="Value">The Value you wish to set</param>
        ''' <remarks></remarks>
        Public WriteOnly Property HopSet(ByVal PropertyName As String, ByVal Queue As Boolean) As Object
            Set(ByVal Value As Object)
                ' Same as the single-argument set, with the blocking choice left to the caller.
                _FirmwareDevice.HopSet(PropertyName, Queue) = Value
            End Set
        End Property

        ''' <summary>
        ''' Set a property on the device (uses a nice HOP method)
        ''' </summary>
        ''' <param name="PropertyName">The Name of the property</param>
        ''' <param name="Queue">Whether to block until the call is complete</param>
        ''' <param name="ExpectResponse">Whether a result is expected (default = false)</param>
        ''' <param name="Value">The Value you wish to set</param>
        ''' <remarks>If the peripheral doesn't respond</remarks>
        Public WriteOnly Property HopSet(ByVal PropertyName As String, ByVal Queue As Boolean, ByVal ExpectResponse As Boolean) As Object
            Set(ByVal Value As Object)
                ' Both flags are forwarded. Whether a missing peripheral reply blocks or fails
                ' depends on the device.
                _FirmwareDevice.HopSet(PropertyName, Queue, ExpectResponse) = Value
            End Set
        End Property

#End Region
    End Class

End Namespace
