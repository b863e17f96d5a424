Option Strict On
Option Explicit On

Namespace cyneLin

    ''' <summary>
    ''' Represents a ringing cadence
    ''' </summary>
    ''' <remarks>
    ''' The cadence represents the starting and stopping of ringing.
    ''' </remarks>
    Public Class Cadence
        Implements ISignalPattern

#Region "Private/internal declarations"
        '
        Private ReadOnly _Name As String = Nothing
        '
        ''' <summary>
        ''' A collection of On/Off timing patterns
        ''' </summary>
        ''' <remarks>If the ringing pattern changes at a rate lower than the interval
        ''' timing, multiple intervals are needed to represent the change</remarks>
        Private ReadOnly OnOffTiming As System.Collections.ObjectModel.ReadOnlyCollection(Of OnOffPattern)
        '
        ''' <summary>
        ''' Construct a pre-validated cadence
        ''' </summary>
        ''' <param name="Name">name of the cadence</param>
        ''' <param name="OnOffTiming">specific ringing on/off intervals</param>
        Friend Sub New(ByVal Name As String, ByVal OnOffTiming() As OnOffPattern)
            ' ReadOnlyCollection wraps the caller's array without copying it, so later changes to
            ' that array show through. The intervals are not validated here.
            Me.OnOffTiming = New System.Collections.ObjectModel.ReadOnlyCollection(Of OnOffPattern)(OnOffTiming)
            _Name = Name
        End Sub
        '
        ''' <summary>
        ''' Construct a pre-validated nameless cadence
        ''' </summary>
        ''' <param name="OnOffTiming">specific ringing on/off intervals</param>
        Friend Sub New(ByVal OnOffTiming() As OnOffPattern)
            Me.New(Nothing, OnOffTiming)
        End Sub
#End Region
        '
        ''' <summary>
        ''' Constructs a validated cadence
        ''' </summary>
        ''' <param name="Name">The name of the cadence</param>
        ''' <param name="OnOffTiming">On/Off interval timing</param>
        ''' <remarks>
        ''' <para>The first sampled element represents a ringing on time. 
        ''' Successive time points alternate between ringing off and
        ''' ringing on.</para>
        ''' </remarks>
        ''' <exception cref="System.NullReferenceException">
        ''' Thrown if the OnOffTiming parameter contains a null reference to an instance 
        ''' of a TimeInterval.</exception>
        ''' <exception cref="System.ArgumentException">
        ''' Thrown if the OnOffTiming cannot set up into at least one On/Off interval.</exception>
        Public Sub New(ByVal Name As String, ByVal ParamArray OnOffTiming() As TimeInterval)
            '
            _Name = Name
            '
            If OnOffTiming Is Nothing Then
                Throw New System.NullReferenceException
            End If
            ' An empty list is rejected, but a single value is allowed.
            If OnOffTiming.Count <= 0 Then
                Throw New System.ArgumentException("At least one time interval must be specified for this cadence")
            End If
            '
            Dim Pairs As New List(Of OnOffPattern)
            ' Values are paired as on, off. For example, five values a, b, c, d, e give 5 \ 2 = 2
            ' pairs, (a, b) and (c, d); the leftover e becomes (e, 0) below.
            For I = 0 To (OnOffTiming.Count \ 2) - 1 'this yields (n div 2)-1
                Pairs.Add(New OnOffPattern(OnOffTiming(2 * I), OnOffTiming(2 * I + 1)))
            Next
            If OnOffTiming.Count Mod 2 <> 0 Then
                ' An odd count ends with an on time and a zero off time.
                Pairs.Add(New OnOffPattern(OnOffTiming(OnOffTiming.Count - 1), TimeInterval.InMilliseconds(0)))
            End If
            '
            Me.OnOffTiming = New System.Collections.ObjectModel.ReadOnlyCollection(Of OnOffPattern)(Pairs.ToArray)
            '
        End Sub
        '
        Public Sub New(ByVal ParamArray OnOffTiming() As TimeInterval)
            Me.New(Nothing, OnOffTiming)
        End Sub
        '
        ''' <summary>
        ''' Applies to ISignalPattern
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property Name() As String Implements ISignalPattern.Name
            Get
                If _Name IsNot Nothing Then
                    Return _Name
                End If
                ' An unnamed cadence of three pairs is reported as "Cadence (3)".
                Return "Cadence (" & OnOffTiming.Count & ")"
            End Get
        End Property
        '
        ''' <summary>
        ''' Returns the name of this pattern
        ''' </summary>
        ''' <returns>The name of this pattern</returns>
        ''' <remarks></remarks>
        Public Overrides Function ToString() As String
            Return Name
        End Function

        '
        ''' <summary>
        ''' Returns the numbers of intervals that make up this cadence
        ''' </summary>
        ''' <value>the number of intervals that make up this cadence</value>
        ''' <returns>the number of intervals that make up this cadence</returns>
        ''' <remarks>
        ''' </remarks>
        Public ReadOnly Property IntervalCount() As Integer
            Get
                Return OnOffTiming.Count
            End Get
        End Property
        '
        ''' <summary>
        ''' </summary>
        ''' <param name="Interval"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        ''' <exception cref="IndexOutOfRangeException">The specified interval(s) are not active pattern intervals in this cadence instance.</exception>
        Friend Function GetInterval(ByVal Interval As Integer) As OnOffPattern
            With OnOffTiming
                ' Valid indexes run from 0 to IntervalCount - 1, and each index is one on/off
                ' pair.
                If Interval < 0 OrElse Interval >= .Count Then
                    Throw New IndexOutOfRangeException("The specified interval is out of range. Must be between zero and  " & (.Count - 1))
                End If
                Return .Item(Interval)
            End With
        End Function

        ''' <summary>
        ''' Throws IndexOutOfRangeException for an index outside 0 to IntervalCount - 1.
        ''' </summary>
        Public Function OnTime(ByVal Interval As Integer) As TimeInterval
            Return GetInterval(Interval).OnTime
        End Function

        Public Function OffTime(ByVal Interval As Integer) As TimeInterval
            Return GetInterval(Interval).OffTime
        End Function
        '
        ''' <summary>
        ''' Creates a new cadence in which one 
        ''' </summary>
        ''' <param name="OnTimes"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function AdjacentTiming(ByVal ParamArray OnTimes() As TimeInterval) As Cadence
            Return AdjacentTiming(Nothing, OnTimes)
        End Function
        '
        Public Shared Function AdjacentTiming(ByVal Name As String, ByVal ParamArray OnTimes() As TimeInterval) As Cadence
            ' Builds a cadence where each on time is followed by a zero off time. For example, on
            ' times of 1 s and 2 s give the sequence 1 s, 0, 2 s, 0, which is two pairs.
            If OnTimes Is Nothing Then
                Throw New System.NullReferenceException
            End If
            Dim DefaultOffTime As TimeInterval = TimeInterval.InSeconds(0)
            '
            Dim Pattern(OnTimes.Count * 2 - 1) As TimeInterval

            ' With no on times the array is empty, and the constructor then throws
            ' ArgumentException.
            For I As Integer = 0 To OnTimes.Count - 1
                Pattern(2 * I) = OnTimes(I)
            Next I

            For I As Integer = 0 To OnTimes.Count - 1
                Pattern(2 * I + 1) = DefaultOffTime
            Next I
            '
            Return New Cadence(Name, Pattern)
        End Function
    End Class

End Namespace
