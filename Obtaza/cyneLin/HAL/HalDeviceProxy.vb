' Passes each queue, send, response and release call straight to one wrapped HalDevice, so callers
' work through this object instead of the device. The Send overloads always add False as the final
' argument to the device's Send, which callers of the proxy cannot change. Dispose only clears the
' reference to the device and does not call Release, so releasing the device is a separate step
' that has to happen first; any call after Dispose dereferences a D that is Nothing.
Namespace cyneLin.HAL
''' <summary>A HAL device proxy class - passes its calls on to the HAL device
''' that it wraps
''' </summary>
Public Class HalDeviceProxy
    Implements IDisposable

    ''' <summary>
    ''' The proxy's only link to the device: set once by the constructor, cleared by Dispose, and
    ''' used by every forwarding method.
    ''' </summary>
    Private D As HalDevice

    Public Sub New(ByVal D As HalDevice)
        Me.D = D
    End Sub

    Public Sub Queue(ByVal Command As String, Optional ByVal TraceName As String = "")
        D.Queue(Command, TraceName)
    End Sub

    Public Function Queue(ByVal Command As String, ByVal DefaultValue As Double, Optional ByVal TraceName As String = "", _
            Optional ByVal OnResponse As ResponseCallback = Nothing) As INumericResponse
        Return D.Queue(Command, DefaultValue, TraceName, OnResponse)
    End Function

    Public Function Queue(ByVal Command As String, ByVal DefaultValue As String, ByVal Verbatim As Boolean, _
            Optional ByVal TraceName As String = "", Optional ByVal OnResponse As ResponseCallback = Nothing) As IStringResponse
        Return D.Queue(Command, DefaultValue, Verbatim, TraceName, OnResponse)
    End Function

    ''' <summary>
    ''' Queue defaults to False and ExpectResponse to True, so a plain Send(cmd) sends at once and
    ''' waits for a reply.
    ''' </summary>
    Public Function Send(ByVal Command As String, Optional ByVal Queue As Boolean = False, _
                      Optional ByVal ExpectResponse As Boolean = True, Optional ByVal TraceName As String = "") As Boolean
        Return D.Send(Command, Queue, ExpectResponse, TraceName, False)
    End Function

    Public Function Send(ByVal Command As String, ByVal DefaultValue As Double, _
                      Optional ByVal Queue As Boolean = False, Optional ByVal TraceName As String = "", _
                      Optional ByVal OnResponse As ResponseCallback = Nothing) As Double
        Return D.Send(Command, DefaultValue, Queue, TraceName, OnResponse, False)
    End Function

    ''' <summary>
    ''' Verbatim and OnReponse follow Queue and TraceName here, while the string Queue overload
    ''' takes Verbatim third, so positional callers must match each overload's order.
    ''' </summary>
    Public Function Send(ByVal Command As String, ByVal DefaultValue As String, _
                      Optional ByVal Queue As Boolean = False, Optional ByVal TraceName As String = "", _
                      Optional ByVal Verbatim As Boolean = False, Optional ByVal OnReponse As ResponseCallback = Nothing) As String
        Return D.Send(Command, DefaultValue, Queue, TraceName, Verbatim, OnReponse, False)
    End Function

    Public Function GetResponse(ByVal Index As Integer, ByVal DefaultValue As String) As String
        Return D.GetResponse(Index, DefaultValue)
    End Function
    Public Function GetResponse(ByVal Index As Integer, ByVal DefaultValue As Double) As Double
        Return D.GetResponse(Index, DefaultValue)
    End Function

    ''' <summary>Releases the device - passing parameter to rethrow the exception</summary>
    Public Sub Release(ByVal ThrowExceptions As Boolean)
        D.Release(ThrowExceptions)
    End Sub

    ''' <summary>Releases the device</summary>
    Public Sub Release()
        D.Release()
    End Sub

#Region "IDisposable Support"
    Protected disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Makes repeated Dispose calls harmless; the flag is set even when disposing is False,
        ' though D is only cleared when disposing is True.
        If Not disposedValue Then
            If disposing Then
                D = Nothing
            End If

        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
End Namespace
