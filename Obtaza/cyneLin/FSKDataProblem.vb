Namespace cyneLin
''' <summary>
''' Describes problems with the frame as a whole, discovered as a result of parsing errors
''' </summary>
Public Class FSKDataProblem
    ''' <summary>
    ''' The severity of a problem
    ''' </summary>
    Public Enum ErrorSeverity
        ''' <summary>
        ''' Describes a problem that meant that the frame could not be completely parsed
        ''' </summary>
        Serious = 0
        ''' <summary>
        ''' Describes a minor problem, but parsing was nevertheless possible
        ''' </summary>
        Minor = 1
    End Enum
    ''' <summary>
    ''' The message describing this problem
    ''' </summary>
    Private _Message As String = ""
    ''' <summary>
    ''' The severity of this problem
    ''' </summary>
    Private _Severity As ErrorSeverity
    ''' <summary>
    ''' Creates a new problem
    ''' </summary>
    ''' <param name="Msg">The message to show</param>
    ''' <param name="Severity">The serverity</param>
    ''' <remarks></remarks>
    Friend Sub New(ByVal Msg As String, ByVal Severity As ErrorSeverity)
        ' The constructor is Friend, so only this library creates problems, normally through the
        ' two subclasses that fix the severity.
        _Message = Msg
        _Severity = Severity
    End Sub
    ''' <summary>
    ''' Gets the error message
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable ReadOnly Property Message() As String
        Get
            Return _Message
        End Get
    End Property
    ''' <summary>
    ''' The severity of this problem (minor/serious)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable ReadOnly Property Severity() As ErrorSeverity
        Get
            ' Serious is 0, the default value of the enum.
            Return _Severity
        End Get
    End Property
    ''' <summary>
    ''' Gets a string representing this problem
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ToString() As String
        ' Only the message is returned; the severity is not included.
        Return Message
    End Function
End Class
''' <summary>
''' Encapsulates a minor, non-important, problem
''' </summary>
Public Class FSKDataMinorProblem : Inherits FSKDataProblem
    ''' <summary>
    ''' Creates a new proble
    ''' </summary>
    ''' <param name="Msg">The problem message</param>
    ''' <remarks></remarks>
    Friend Sub New(ByVal Msg As String)
        ' Minor means parsing could still complete.
        MyBase.New(Msg, ErrorSeverity.Minor)
    End Sub
End Class
''' <summary>
''' Encapsulates a serious problem during datagram parsing
''' </summary>
Public Class FSKDataInvalidFormat : Inherits FSKDataProblem
    ''' <summary>
    ''' Creates a new proble
    ''' </summary>
    ''' <param name="Msg">The problem message</param>
    ''' <remarks></remarks>
    Friend Sub New(ByVal Msg As String)
        ' Serious means the frame could not be parsed completely.
        MyBase.New(Msg, ErrorSeverity.Serious)
    End Sub
End Class
End Namespace
