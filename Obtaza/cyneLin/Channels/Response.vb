' Wraps the outcome of a device command: either the received text or a failure exception tied to
' the command it answers. RefNum follows the linked command and falls back to -1 while none is
' linked; the link can be set later only from within the assembly.
Namespace cyneLin.Channels
    ''' <summary>GENERAL: Generic response for a command executed on a device</summary>
    Class Response
        Inherits Communication

        Private _InResponseToCommand As Command = Nothing
        Public ReadOnly ResponseText As String = ""
        Public ReadOnly Failure As Exception = Nothing

        Public Property InResponseToCommand As Command
            Get
                Return _InResponseToCommand
            End Get
            Friend Set(ByVal value As Command)
                _InResponseToCommand = value
            End Set
        End Property

        Public ReadOnly Property RefNum As Integer
            Get
                If InResponseToCommand IsNot Nothing Then
                    Return InResponseToCommand.RefNum
                Else
                    Return -1
                End If
            End Get
        End Property

        ''' <summary>
        ''' Text responses start with no linked command, so RefNum stays -1 until
        ''' InResponseToCommand is set.
        ''' </summary>
        Friend Sub New(ByVal RX As String)
            MyBase.New()
            ResponseText = RX
        End Sub
        ''' <summary>
        ''' Failure responses leave ResponseText empty, so ToString returns an empty string for
        ''' them.
        ''' </summary>
        Friend Sub New(ByVal ResponseFailure As Exception, ByVal InResponseTo As Command)
            MyBase.New()
            Failure = ResponseFailure
            _InResponseToCommand = InResponseTo
        End Sub

        ''' <summary>GENERAL: Returns the response text.</summary>
        Public Overrides Function ToString() As String
            Return ResponseText
        End Function
    End Class
End Namespace
