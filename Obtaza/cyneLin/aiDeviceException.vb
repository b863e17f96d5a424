' Provides the base device exception, which records a severity and the local time of creation and
' prefixes its message with the severity. Also defines argument range exceptions and a
' resource-conflict exception, each building its message text from the values it is given.
Namespace cyneLin

    Public Class aiDeviceException
        Inherits System.ApplicationException
        Public ReadOnly Severity As ExceptionSeverity = ExceptionSeverity.Critical
        ''' <summary>
        ''' Initialized with Now when the instance is constructed.
        ''' </summary>
        Public ReadOnly Occured As Date = Now
        Friend Sub New(ByVal Message As String, ByVal Severity As ExceptionSeverity)
            MyBase.New(Message)
            Me.Severity = Severity
        End Sub
        Friend Sub New(ByVal Message As String, ByVal InnerException As Exception, Optional ByVal Severity As ExceptionSeverity = ExceptionSeverity.Critical)
            MyBase.New(Message, InnerException)
            Me.Severity = Severity
        End Sub
        Public Overrides ReadOnly Property Message() As String
            Get
                If True Then
                    Dim Msg = MyBase.Message
                    ' Any severity other than Critical or Minor returns the message unprefixed.
                    ' Subclasses that override Message, such as CommunicationException, bypass
                    ' this prefix entirely.
                    Select Case Severity
                        Case ExceptionSeverity.Critical : Return "Critical error: " & Msg
                        Case ExceptionSeverity.Minor : Return "Minor error: " & Msg
                    End Select
                    Return Msg
                End If
            End Get
        End Property
    End Class

    Public Class ArgumentToHighException
        Inherits System.ArgumentException
        Friend Sub New(ByVal ParameterName As String, ByVal ParameterValue As Object, ByVal Limit As Object)
            ' ("Speed", 300, 255) gives "Speed 300 exceeds the maximum supported value (255)". A
            ' Nothing value or limit throws while the message is being built.
            MyBase.New(ParameterName & " " & ParameterValue.ToString & " exceeds the maximum supported value (" & Limit.ToString & ")")
        End Sub
    End Class

    Public Class ArgumentToLowException
        Inherits System.ArgumentException
        Friend Sub New(ByVal ParameterName As String, ByVal ParameterValue As Object, ByVal Limit As Object)
            ' ("Speed", -5, 0) gives "Speed -5 is below the minimum supported value (0)".
            MyBase.New(ParameterName & " " & ParameterValue.ToString & " is below the minimum supported value (" & Limit.ToString & ")")
        End Sub
    End Class

    Friend Class ResourceConflictException
        Inherits System.ApplicationException
        Friend Sub New(ByVal Message As String)
            ' No space follows the colon, so "busy" gives "Resource conflict:busy".
            MyBase.New("Resource conflict:" & Message)
        End Sub
    End Class

End Namespace
