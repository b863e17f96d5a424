Namespace cyneLin
    ''' <summary>Defines an intentional line signal given by opening and closing an DTMF/Telephone line switch hook.</summary>
    ''' <remarks>Line flash signalling is used to provide special instruction to a line card.  Line flash 
    '''  signaling is used to either to confirm an instruction to the line or control a function (e.g. add a called party)</remarks>
    Public Class LineFlash
        Implements IFiniteSignal

        Protected _Duration As TimeInterval

        Public Sub New(ByVal Duration As TimeInterval)
            _Duration = Duration
        End Sub

        ''' <summary>
        ''' This constructor leaves _Duration Nothing so that a subclass can derive it, as
        ''' DetectedLineFlash does from its two edges.
        ''' </summary>
        Protected Sub New()

        End Sub

        Public Overridable ReadOnly Property Duration() As TimeInterval Implements IFiniteSignal.Duration
            Get
                Return _Duration
            End Get
        End Property

        Public Overridable ReadOnly Property Name() As String Implements ISignal.Name
            Get
                Return "Line Flash " & CType(Duration, PhysicalMeasure)
            End Get
        End Property
        Public ReadOnly Property SignalType() As SignalType Implements ISignal.SignalType
            Get
                Return SignalType.LineFlash
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    ''' <summary>Defines a detected line flash or simulated False ground signal</summary>
    ''' <remarks>See <see cref="LineFlash">Line Flash</see></remarks>
    Public Class DetectedLineFlash
        Inherits LineFlash
        Implements IDetectedSignal
        Private _LeadingEdge, _TrailingEdge As DetectedLineStateChange
        Friend Sub New(ByVal FirstEdge As DetectedLineStateChange, ByVal SecondEdge As DetectedLineStateChange)
            Me._LeadingEdge = FirstEdge
            Me._TrailingEdge = SecondEdge
            ' The duration is the time between the two edges, and Time reports the leading edge.
            ' Either edge being Nothing throws here.
            _Duration = _TrailingEdge.Time - _LeadingEdge.Time
        End Sub

        Public ReadOnly Property Time() As TimeStamp Implements IDetectedSignal.Time
            Get
                Return _LeadingEdge.Time
            End Get
        End Property

        Public ReadOnly Property LeadingEdge() As DetectedLineStateChange
            Get
                Return _LeadingEdge
            End Get
        End Property

        Public ReadOnly Property TrailingEdge() As DetectedLineStateChange
            Get
                Return _TrailingEdge
            End Get
        End Property

        Public Overrides ReadOnly Property Name() As String
            Get
                ' The flash duration and the leading edge time both appear in the name.
                Return MyBase.Name & " @ " & Time
            End Get

        End Property

    End Class

End Namespace
