' Defines the communication-error exceptions, all built on aiDeviceException. Each subclass builds
' a fixed or formatted message and passes it up the constructor chain. CommunicationException
' keeps its own copy of that text so it can report it under a "Communication Error:" prefix.
' Severity is Critical unless a caller passes another value.
Namespace cyneLin

    Public Class CommunicationException
        Inherits aiDeviceException
        ''' <summary>
        ''' The raw text is kept here because the Message override below reads this field instead of
        ''' the base message, so the severity prefix added by aiDeviceException does not appear.
        ''' </summary>
        Private _Message As String = ""
        Friend Sub New(Optional ByVal Message As String = "", Optional ByVal InnerException As Exception = Nothing, Optional ByVal Severity As ExceptionSeverity = ExceptionSeverity.Critical)
            MyBase.New(Message, InnerException, Severity)
            Me._Message = Message
        End Sub
        ''' <summary>
        ''' New TimeoutException("no reply") reports "Communication Error:no reply", with no
        ''' severity prefix and no space after the colon.
        ''' </summary>
        Public Overrides ReadOnly Property Message() As String
            Get
                Return "Communication Error:" & Me._Message
            End Get
        End Property
    End Class

    Public Class ChannelClosedException
        Inherits CommunicationException
        Friend Sub New()
            ' The empty second argument leaves InnerException at Nothing.
            MyBase.New("Cannot perform requested action: Communications channel is closed", , ExceptionSeverity.Critical)
        End Sub
    End Class

    Public Class TimeoutException
        Inherits CommunicationException
        Friend Sub New(ByVal Msg As String)
            MyBase.New(Msg)
        End Sub
    End Class

    Friend Class UnsolicitedResponseException
        Inherits CommunicationException
        Friend Sub New(ByVal RX As String)
            MyBase.New("Unsolicited response:" & RX)
        End Sub
    End Class

    Friend Class IncorrectResponseException
        Inherits CommunicationException
        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub
        Public Sub New(ByVal Command As String, ByVal Expected As String, ByVal Received As String)
            ' ("GET", "OK", "ERR") gives "Incorrect response from GET: expected OK but got [ERR]".
            ' The brackets make an empty or blank reply visible.
            MyBase.New("Incorrect response from " & Command & ": expected " & Expected & " but got [" & Received & "]")
        End Sub
    End Class
End Namespace
