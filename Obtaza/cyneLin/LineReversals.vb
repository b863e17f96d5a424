Namespace cyneLin
    ''' <summary>Defines an intentional ring ground polarity reversal</summary>
    ''' <remarks>Line reversals are intentional telephone ring ground line voltage reversal signals.  
    '''  Line reversals are used in conjunction with Call Progress and DTMF Digits on Analog Telephone Lines.  
    '''  Line Reversals are also used in conjunction with certain earlier generation PBXs.  For example, to force a 408 
    '''  out of service unless monitoring is being performed by a 400H via a line reversal to reverse polarity</remarks>
    Public Class LineReversal
        Implements ISignal
        Private _Polarity As Telephone_Line_Polarity
        Public Overridable ReadOnly Property Name() As String Implements ISignal.Name
            Get
                ' Enum.GetName returns Nothing for an undefined polarity value, which concatenates
                ' as empty text.
                Return "Line Reversal to " & System.Enum.GetName(GetType(Telephone_Line_Polarity), _Polarity) & " Polarity "
            End Get
        End Property

        Public ReadOnly Property SignalType() As SignalType Implements ISignal.SignalType
            Get
                Return SignalType.LineReversal
            End Get
        End Property

        ''' <summary>
        ''' Protected, so only subclasses such as DetectedLineReversal can create instances.
        ''' </summary>
        Protected Sub New(ByVal Polarity As Telephone_Line_Polarity)
            _Polarity = Polarity
        End Sub

        Public ReadOnly Property Polarity() As Telephone_Line_Polarity
            Get
                Return _Polarity
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return Name
        End Function

    End Class

    ''' <summary>Defines a detected ring ground polarity reversals</summary>
    ''' <remarks>See <see cref="LineReversal">Line Reversal definition</see></remarks>
    Public Class DetectedLineReversal
        Inherits LineReversal
        Implements IDetectedSignal
        Private _Time As TimeStamp = Nothing

        Friend Sub New(ByVal Time As TimeStamp, ByVal Polarity As Telephone_Line_Polarity)
            MyBase.New(Polarity)
            _Time = Time
        End Sub

        Public ReadOnly Property Time() As TimeStamp Implements IDetectedSignal.Time
            Get
                Return _Time
            End Get
        End Property

        Public Overrides ReadOnly Property Name() As String
            Get
                ' The detection time is appended to the polarity text.
                Return MyBase.Name & " @ " & Time
            End Get
        End Property
    End Class

End Namespace
