Namespace cyneLin

    ''' <summary>
    ''' File-system error type whose only change to the base is the Message prefix. A
    ''' FileSystemException nested inside another is marked while the outer one still reads as the
    ''' base text.
    ''' </summary>
    Public Class FileSystemException
        Inherits aiDeviceException
        ''' <summary>
        ''' Severity defaults to Critical and InnerException to Nothing, and both are handed
        ''' unchanged to the base constructor.
        ''' </summary>
        Public Sub New(ByVal Message As String, Optional ByVal InnerException As Exception = Nothing, Optional ByVal Severity As ExceptionSeverity = ExceptionSeverity.Critical)
            MyBase.New(Message, InnerException, Severity)
        End Sub
        Public Overrides ReadOnly Property Message() As String
            Get
                ' "Flash Error:" is added only when wrapping another FileSystemException. The base
                ' message still carries the severity prefix.
                If Me.InnerException IsNot Nothing Then
                    If (TypeOf Me.InnerException Is FileSystemException) Then
                        Return "Flash Error:" & MyBase.Message
                    End If
                End If
                Return MyBase.Message
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Raised when there is no room left. It wraps nothing, so its Message never gets the Flash
    ''' Error: prefix.
    ''' </summary>
    Public Class FileSystemFullException
        Inherits FileSystemException
        Public Sub New()
            ' The skipped argument leaves InnerException at its default of Nothing.
            MyBase.New("File System is full", , ExceptionSeverity.Critical)
        End Sub
    End Class
End Namespace
