Option Strict On

Imports System.Math

Namespace aiLibrary

    ''' <summary>
    ''' This represents the base type for various counters
    ''' </summary>
    Public MustInherit Class Counter

        ''' <summary>
        ''' Is this counter an Up-Counter or Down Counter (telling if it counts up or down as it changes
        ''' </summary>
        Public MustOverride ReadOnly Property IsUpCounter() As Boolean


        ''' <summary>
        ''' Create a copy of the current counter. This method killed the CLS compliance of the base class
        ''' </summary>
        ''' <returns>A counter object that has a copy of the state of the current object</returns>
        Public MustOverride Function Copy() As Counter

        ''' <summary>
        ''' Int64.MinValue and Int64.MaxValue are the saturation points checked by IsSaturated.
        ''' </summary>
        Protected _Value As Int64 = 0
        ''' <summary>
        ''' The long value of the current state of the counter
        ''' </summary>
        Public ReadOnly Property Value() As Int64
            Get
                Return _Value
            End Get
        End Property


        ''' <summary>
        ''' The display units of the counter
        ''' </summary>
        Public ReadOnly Property Units() As String
            Get
                Return _Units
            End Get
        End Property


        ''' <summary>
        ''' For Copy implementations; value and units are copied, so later changes to either counter
        ''' do not affect the other.
        ''' </summary>
        Protected Sub New(ByVal CopyFrom As Counter)
            Me._Value = CopyFrom.Value
            Me._Units = CopyFrom._Units
        End Sub

        ''' <summary>
        ''' Creates a new counter object with the state set to 0
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Empty by default; RateMonitor adds "/sec" only when this is not empty.
        ''' </summary>
        Protected _Units As String = ""

        ''' <summary>
        ''' Checks to see if the current counter is saturated at either end. For a counter to be saturated it must be constant at one of the MIN or MAX values
        ''' </summary>
        ''' <returns>True if the current counter is saturated, false if it isn't</returns>
        Public ReadOnly Property IsSaturated() As Boolean
            Get
                ' True only at the exact extremes; one below MaxValue is not saturated.
                Return _Value = Int64.MaxValue Or _Value = Int64.MinValue
            End Get
        End Property


        ''' <summary>
        ''' Returns the long value of the counter (to allow for easier comparisons)
        ''' </summary>
        Public Shared Widening Operator CType(ByVal X As Counter) As Int64
            ' Lets a counter be used wherever an Int64 is expected. Converting Nothing throws
            ' NullReferenceException when reading X.Value.
            Return X.Value
        End Operator


        Public Overrides Function ToString() As String
            Return UnitsFormatter.FormatEngineering(_Value, _Units, 3, 7, True)
        End Function

    End Class
End Namespace
