' Models a telephone line state transition as a signal, with a detected variant that also carries
' the time it was seen. Both constructors are Friend, so instances are created only from within
' the same assembly, and the detected name builds on the base name.
Namespace cyneLin
    ''' <summary>Defines a transition from one line state to another</summary>
    ''' <remarks>Line State changes define the line status</remarks>
    Public Class LineStateChange
        Implements ISignal
        Private _State As Telephone_Line_State

        ''' <summary>
        ''' The new state is fixed at construction and cannot be changed later.
        ''' </summary>
        Friend Sub New(ByVal NewState As Telephone_Line_State)
            _State = NewState
        End Sub

        Public ReadOnly Property State() As Telephone_Line_State
            Get
                Return _State
            End Get
        End Property

        Public Overridable ReadOnly Property Name() As String Implements ISignal.Name
            Get
                ' The enum member's identifier is used with underscores turned into spaces, so a
                ' member named Off_Hook would read "Off Hook". A value with no matching member
                ' makes GetName return Nothing, and the Replace call then throws.
                Return System.Enum.GetName(GetType(Telephone_Line_State), _State).Replace("_", " ")
            End Get
        End Property

        Public ReadOnly Property SignalType() As SignalType Implements ISignal.SignalType
            Get
                Return SignalType.LineStateChange
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    Public Class DetectedLineStateChange
        Inherits LineStateChange
        Implements IDetectedSignal
        Private _Time As TimeStamp

        Friend Sub New(ByVal Time As TimeStamp, ByVal NewState As Telephone_Line_State)
            MyBase.New(NewState)
            _Time = Time
        End Sub

        Public ReadOnly Property Time() As TimeStamp Implements IDetectedSignal.Time
            Get
                Return _Time
            End Get
        End Property

        Public Overrides ReadOnly Property Name() As String
            Get
                ' Appends the detection time to the state text; ToString returns Name, so it shows
                ' the time too.
                Return MyBase.Name & " @ " & Time
            End Get
        End Property
    End Class
End Namespace
