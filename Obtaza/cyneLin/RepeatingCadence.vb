Namespace cyneLin
    ''' <summary>Defines an signal event repetition pattern to define ringing signals and supervisory tones</summary>
    ''' <remarks>A supervisory tone such as dial tone is specified by a tone specifier and cadence specifier  which together define the 
    ''' tone.  For example 425 Hz Dial tone is defined by a 425 HZ signal <see cref="Tone">Tone Specifier</see>
    ''' that is presented continuously.  This continuous pattern is defined by a cadence specifier that only defines an on time 
    ''' with no off time.  Thus a cadence specifier only needs a duration on time from time coordinate 0 whereas as tone specifier
    ''' a tone specifier is defined by a waveform with a constant period of duration greater than 0.</remarks>
    Friend Class OnOffPattern
        Public ReadOnly OnTime As TimeInterval
        Public ReadOnly OffTime As TimeInterval

        Public Sub New(ByVal OnTime As TimeInterval, ByVal OffTime As TimeInterval)
            Me.OnTime = OnTime
            Me.OffTime = OffTime
        End Sub

        ''' <summary>
        ''' Two Nothing operands compare equal and exactly one Nothing compares unequal. Both checks
        ''' run before any member access, so a null operand never reaches the field comparison.
        ''' </summary>
        Public Overloads Shared Operator =(ByVal T1 As OnOffPattern, ByVal T2 As OnOffPattern) As Boolean
            If T1 Is Nothing AndAlso T2 Is Nothing Then Return True
            If (T1 Is Nothing) Xor (T2 Is Nothing) Then Return False
            Return (CType(T1.OnTime, PhysicalMeasure) = CType(T2.OnTime, PhysicalMeasure)) AndAlso (CType(T1.OffTime, PhysicalMeasure) = CType(T2.OffTime, PhysicalMeasure))
        End Operator

        Public Overloads Shared Operator <>(ByVal T1 As OnOffPattern, ByVal T2 As OnOffPattern) As Boolean
            ' Defined as the negation of =, so both operators always agree, including on Nothing
            ' operands.
            Return Not (T1 = T2)
        End Operator

    End Class

    ''' <summary> Captures a cadence sequence specification</summary>
    Public Class RepeatingCadence
        Inherits Cadence
        ''' <summary>
        ''' Every constructor replaces these initial values. A negative count marks endless
        ''' repetition.
        ''' </summary>
        Private ReadOnly _Count As Integer = 1
        Private ReadOnly _ActiveAfter As Boolean = False

        Friend Sub New(ByVal Name As String, ByVal RepeatCount As Integer, ByVal ActiveAfter As Boolean, ByVal ParamArray OnOffTiming As OnOffPattern())
            MyBase.New(Name, OnOffTiming)
            _Count = RepeatCount
            _ActiveAfter = ActiveAfter
        End Sub

        Friend Sub New(ByVal Name As String, ByVal ParamArray OnOffTiming As OnOffPattern())
            ' -1 selects endless repetition with IsActiveAfter False. The TimeInterval overload
            ' below uses the same defaults.
            Me.New(Name, -1, False, OnOffTiming)
        End Sub

        Public Sub New(ByVal Name As String, ByVal RepeatCount As Integer, ByVal ActiveAfter As Boolean, ByVal ParamArray Timing As TimeInterval())
            MyBase.New(Name, Timing)
            _Count = RepeatCount
            _ActiveAfter = ActiveAfter
        End Sub


        Public Sub New(ByVal Name As String, ByVal ParamArray Timing As TimeInterval())
            Me.New(Name, -1, False, Timing)
        End Sub

        Public ReadOnly Property RepeatCount() As Integer
            Get
                Return _Count
            End Get
        End Property

        Public ReadOnly Property RepeatForever() As Boolean
            Get
                ' Any negative count reads as forever, not only -1. Zero and positive counts are
                ' finite.
                Return _Count < 0
            End Get
        End Property

        Public ReadOnly Property IsActiveAfter() As Boolean
            Get
                Return _ActiveAfter
            End Get
        End Property

    End Class
End Namespace
