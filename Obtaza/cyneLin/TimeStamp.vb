' Represents a point in time as seconds on a device clock plus the host DateTime that device time
' zero corresponds to. HostTime combines the two, and comparisons and subtraction between stamps
' go through HostTime, so stamps with different epochs still order and subtract correctly. Adding
' or subtracting an interval moves only the device time and keeps the left operand's epoch.
' ToString shows only the device time.
Option Strict On

Namespace cyneLin

Public Class TimeStamp
    Implements IComparable

    ''' <summary>
    ''' Seconds since the epoch on the device clock; this can be negative after subtracting an
    ''' interval.
    ''' </summary>
    Private ReadOnly _DeviceTime As Double = 0
    ''' <summary>
    ''' The host moment matching device time zero, fixed for the stamp's life and carried into
    ''' stamps derived by + and -.
    ''' </summary>
    Private ReadOnly _Epoch As DateTime

    Friend Sub New(ByVal DeviceTime As Double, ByVal Epoch As DateTime)
        _DeviceTime = DeviceTime
        _Epoch = Epoch
    End Sub

    ReadOnly Property DeviceTime() As Double
        Get
            Return _DeviceTime
        End Get
    End Property

    ReadOnly Property HostTime() As DateTime
        Get
            ' Device time is converted to ticks, so HostTime and everything built on it keep
            ' device time to the nearest 100 ns. 0.0004 s and 0 s give different HostTimes.
            Return _Epoch.Add(TimeSpan.FromTicks(CLng(_DeviceTime * TimeSpan.TicksPerSecond)))
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' Formats device seconds, not host time, so two stamps with different epochs can print the
        ' same.
        Return Obtaza.aiLibrary.UnitsFormatter.SecondsToFriendlyTimeString(_DeviceTime, 3, False, True, 1)
    End Function

    Public Shared Widening Operator CType(ByVal X As TimeStamp) As String
        Return X.ToString
    End Operator

    Public Shared Widening Operator CType(ByVal X As TimeStamp) As Double
        Return X.DeviceTime
    End Operator

    Public Shared Operator &(ByVal X As String, ByVal X2 As TimeStamp) As String
        Return X & X2.ToString
    End Operator

    Public Shared Operator &(ByVal X As TimeStamp, ByVal X2 As String) As String
        Return X.ToString & X2
    End Operator

    Public Shared Operator -(ByVal X As TimeStamp, ByVal Y As TimeStamp) As TimeInterval
        ' Subtracts host times, so epochs count: two stamps at device time 0 with epochs one
        ' minute apart differ by 60 s.
        Return TimeInterval.InSeconds((X.HostTime - Y.HostTime).TotalSeconds)
    End Operator

    Public Shared Operator +(ByVal X As TimeStamp, ByVal Y As TimeInterval) As TimeStamp
        ' Only the device time changes; the epoch stays that of X.
        Return New TimeStamp(X.DeviceTime + Y.Value, X._Epoch)
    End Operator

    Public Shared Operator +(ByVal Y As TimeInterval, ByVal X As TimeStamp) As TimeStamp
        Return X + Y
    End Operator

    Public Shared Operator -(ByVal X As TimeStamp, ByVal Y As TimeInterval) As TimeStamp
        Return New TimeStamp(X.DeviceTime - Y.Value, X._Epoch)
    End Operator

    Public Shared Operator =(ByVal Time1 As TimeStamp, ByVal Time2 As TimeStamp) As Boolean
        If Time1 Is Nothing AndAlso Time2 Is Nothing Then Return True
        If (Time1 Is Nothing) Xor (Time2 Is Nothing) Then Return False
        ' Equality means the same host moment, so different pairs of epoch and device time can be
        ' equal.
        Return Time1.HostTime = Time2.HostTime
    End Operator

    Public Shared Operator <>(ByVal Time1 As TimeStamp, ByVal Time2 As TimeStamp) As Boolean
        Return Not (Time1 = Time2)
    End Operator

    Public Shared Operator <(ByVal Time1 As TimeStamp, ByVal Time2 As TimeStamp) As Boolean
        ' Unlike =, these operators read HostTime directly and need both operands set.
        Return Time1.HostTime < Time2.HostTime
    End Operator

    Public Shared Operator >(ByVal Time1 As TimeStamp, ByVal Time2 As TimeStamp) As Boolean
        Return Time1.HostTime > Time2.HostTime
    End Operator

    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        ' Both a Nothing argument and a non-TimeStamp argument raise NullReferenceException,
        ' unlike the ArgumentException that Frequency.CompareTo uses.
        If obj Is Nothing Then Throw New NullReferenceException
        Dim R As TimeStamp = TryCast(obj, TimeStamp)
        If R Is Nothing Then Throw New NullReferenceException
        With HostTime
            Dim Result As Integer = .CompareTo(R.HostTime)
            If Result <> 0 Then Return Result
            Return .Millisecond.CompareTo(R.HostTime.Millisecond)
        End With
    End Function

    <Obtaza.aiLibrary.UnitTest.UnitTestMethod()> Private Shared Sub UnitTest()
        Dim Epoch1 As New DateTime(2009, 12, 15, 12, 0, 0)
        Dim Epoch2 As New DateTime(2009, 12, 15, 12, 1, 0)
        ' One millisecond of device time on a shared epoch must subtract to exactly 1 ms.
        Dim X As New TimeStamp(0.001, Epoch1)
        Dim X2 As New TimeStamp(0, Epoch1)
        If (X - X2).ValueInMilliseconds <> 1 Then Throw New Exception("Timestamp difference failed")

        X = New TimeStamp(0, Epoch2)
        X2 = New TimeStamp(0, Epoch1)
        If (X - X2).Value <> 60 Then Throw New Exception("Timestamp difference with different epochs failed")
    End Sub
End Class

End Namespace
