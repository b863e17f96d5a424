Imports Obtaza.cyneLin.Scripting

Namespace cyneLin
    ''' <summary>
    ''' An abstract class for deriving a time base manager that keeps track of the relative amount of time that has
    ''' elapsed and the <see cref="TimeStamp">time stamps</see> associated with the event is detects/occurs during test execution.
    ''' </summary>
    Public MustInherit Class DeviceTimeBaseManager
        ''' <summary>
        ''' Internal variable storing the current time value.
        ''' </summary>
        Protected _Time As Double = 0.0
        ''' <summary>
        ''' This is the device this time base serves; Start checks it for timer support.
        ''' </summary>
        Protected _App As HALFirmwareDevice
        ''' <summary>
        ''' This is set only by Start. Now needs it, so Start must have succeeded before Now is
        ''' called.
        ''' </summary>
        Private _TimeApp As ITimebaseCapableDevice = Nothing


        ''' <summary>
        ''' An abstract method, needing to be implemented by derived classes, that based on the value of the Timer, returns the current time value.
        ''' </summary>
        ''' <param name="TimerValue">The timer obtained from the base VTP (i.e.: time line VTP of the specific device)
        ''' notifying it of an event's time association.</param>
        ''' <returns>A double typev value representing the time associated with an event.</returns>
        ''' <remarks>The time provided by derived classes should have unit of seconds. Also, the provided values must be monotonic.  That is,
        ''' if TimerToDeviceTime(x) is less than TimerToDeviceTime(y) then the value x occured before the value y in time and this land forth with
        ''' all possible values of x and y.  Note, that this precludes the possibility that TimerToDeviceTime(x) = TimerToDeviceTime(y), which might occur
        ''' if the device is faster than the reference source and two separate events are assigned the same time stamp.  This situation is dealt with internally
        ''' and does not need to be considered in a derived class.</remarks>
        Protected MustOverride Function TimerToDeviceTime(ByVal TimerValue As Double) As Double

        ''' <summary>
        ''' At the VTP level, time is kept by having the VTP start a repeating timer on a base timeline followed by reporting notifications back to
        ''' the DLL windows function whenever the value of the time timer reaches a pre-defined interval.  A alue is maintained by the DLL that
        ''' holds the intial value of at which time the timer last reached a multiple of the rollover value.  Also, a value is held that indicates
        ''' the last time the timer rolled over.  So, the only value required to compute the current time value of an event is the timer value at which
        ''' the timer's last reached a multiple of the rollover value and the total rollover time of the timer.  So, if the accumulated rollover time
        ''' is 40, 000 and the timer's current value is 230, then the current time is 40230 assuming time equals 0 at x = 0.
        ''' </summary>
        ''' <param name="TimerValue">The current rounded timer value of the VTP's base timer used in computing the current time</param>
        ''' <remarks>This method needs to monitor if the timer remainder is less than the last value.  If it is, the timer has rolled over since
        ''' the last value was obtained.  If this has happened, then the value of the previous timer interval should be accumulated with the current 
        ''' integrated time value.  The time value should be set to equal to the integrated time value plus the timer value.  This will keep the 
        ''' time at a monotonic series, nvr revisiting the same value nor skipping a value.
        ''' </remarks>
        Friend MustOverride Sub TimerUpdate(ByVal TimerValue As Double)


        ''' <summary>
        ''' Starts the time base: resets the epoch and the current time and binds to the device's timer.
        ''' </summary>
        ''' <remarks>Throws a NotSupportedException if the device does not support time base calculations.</remarks>
        Friend Overridable Sub Start()
            ' Every Start sets a new epoch, so timestamps taken before a restart are relative to a
            ' different datum than those taken after it.
            _Epoch = DateAndTime.Now
            _Time = 0.0
            ' The epoch and time are already reset by the time this check throws.
            _TimeApp = TryCast(_App, ITimebaseCapableDevice)
            If _TimeApp Is Nothing Then Throw New NotSupportedException("This application does not support time base calcualtions!")
        End Sub

        ''' <summary>
        ''' Returns the equivalent time stamp value based on the value of the timer and the current state of the time.
        ''' </summary>
        ''' <param name="TimerValue">The almost current rounded timer value of the VTP's base timer used in computing the current time</param>
        ''' <returns>The time nicely formatted in an accessibly TimeStamp object</returns>
        ''' <remarks>Call this method anytime the time stamp value of an event prior to declaring its time (i.e.: call this when an event 
        ''' is detected and the time has be stored away for declaration until the buffers become flush).
        ''' </remarks>
        Friend Overridable Function DeviceTimerToTimeStamp(ByVal TimerValue As Double) As TimeStamp
            ' The conversion depends on the state left by the latest TimerUpdate, so convert a
            ' timer value before later updates move time on.
            Return New TimeStamp(TimerToDeviceTime(TimerValue), _Epoch)
        End Function


        ''' <summary>
        ''' The time at this instance the property is accessed
        ''' </summary>
        ''' <returns>A TimeStamp object that represents the time at this instance this property is accessed</returns>
        ''' <remarks>Since this property retreives its value as it is being accessed, there will be a slight time lag between the call
        ''' between when the owning service requests the value of the property and when the property actually gets the 
        ''' time as it executes the code to retrieve this information.</remarks>
        Public Function Now() As TimeStamp
            ' This reads the device timer directly; it does not update _Time or send a
            ' notification.
            Return DeviceTimerToTimeStamp(_TimeApp.GetCurrentTimer())
        End Function

        ''' <summary>
        ''' Creates a new time base management instance for the device interfacing object
        ''' </summary>
        ''' <param name="App">The parent device object (i.e.: App)</param>
        ''' <remarks>Since this class manages timing associated with events that occur on the associated device
        ''' it is appropriate that the device object that creates this object is passed to ite.
        ''' </remarks>
        Friend Sub New(ByVal App As HALFirmwareDevice)
            Me._App = App
        End Sub

        ''' <summary>
        ''' Holds the absolute beginning of time.  Used to ensure that any two time stamp instances have the same
        ''' reference datum.
        ''' </summary>
        ''' <remarks>This value is critical to ensure time stamp information is relatively coherent in time.</remarks>
        Protected _Epoch As Date = DateAndTime.Now

        ''' <summary>
        ''' Returns the time at the beginning of time.
        ''' </summary>
        ''' <returns>A timestamp equaling 0 at the calling Device line object's epoch</returns>
        ''' <remarks>Use the this property to find the epoch for the device object prior to converting time to
        ''' a time date format outside the scope of the software that uses this API</remarks>
        Public ReadOnly Property Epoch() As TimeStamp
            Get
                ' This is zero device time at the epoch, the datum every other timestamp from this
                ' manager shares.
                Return New TimeStamp(0, _Epoch)
            End Get
        End Property

        ''' <summary>
        ''' Returns the most recent time.
        ''' </summary>
        ''' <returns>the most recent timer value as obtained from the companion line timing VTP object.</returns>
        ''' <remarks>The start of time for all devices is assumed as 0; time is relative and the beginning of time (typically when the application object is created)
        ''' is considered to be at time 0.  0 is important as it a similar beginning datum point for all time bases on all devices on all systems using this API</remarks>
        Public Function MostRecent() As TimeStamp
            ' This is the time as of the last TimerUpdate, not the device timer right now; Now
            ' gives a fresh reading.
            Return New TimeStamp(_Time, _Epoch)
        End Function

    End Class

    ''' <summary>
    ''' The algorithms in Time based that rollover at 100 or 100,000,000 usec are based on deriving classes of 
    ''' this class.  Time is proper maintained by accumulating the amount of time that has elapsed between rollover times by the time base's timing VTP
    ''' </summary>
    Public Class FixedDeviceTimebaseManager : Inherits DeviceTimeBaseManager
        ''' <summary>
        ''' Holds the amount of time elapsed between rollover times
        ''' </summary>
        ''' <remarks>This value is a multiple of the rollover time stored in _Interval</remarks>
        Protected _TimeBase As Double = 0.0

        ''' <summary>
        ''' Holds the last value of the timer going into the timer.  If the timer base device's VTP detects
        ''' that the most recent timer value is less than the _LastTimerValue, then the time clock has rolled over.
        ''' </summary>
        ''' <remarks>This value is used to determine whether or not the timer has rolled over.</remarks>
        Protected _LastTimerValue As Double = 0

        ''' <summary>
        ''' Holds the constant rollover time of the timer
        ''' </summary>
        ''' <remarks>So, so far, this value has either been 1e8 or 1e5 but there might be instances where this value is increased
        ''' (i.e.: a battery operated device might rollover every hour to minimize the number of bytes being transferred to the test system)
        ''' You should be careful in increasing this value to a point where a 32bit signed integer is the counter passed to the test system.
        ''' This would roll over when the time base exceeds 2^31 = 2147483648 *  rollover time.
        ''' </remarks>
        Protected _Interval As Double = 100

        ''' <summary>
        ''' Create the fixed device time base manager implementation
        ''' </summary>
        ''' <param name="App">The API object this instance is serving</param>
        ''' <remarks>Pass App as HALFirmwareDevice.  This object will manage the timimg implemented by and global timer on the line object.</remarks>
        Friend Sub New(ByVal App As HALFirmwareDevice)
            MyBase.New(App)
        End Sub


        ''' <summary>
        ''' See <see cref="DeviceTimeBaseManager.Start">Start</see>.  Inherited.
        ''' </summary>
        ''' <remarks></remarks>
        Friend Overrides Sub Start()
            ' The base resets the epoch and _Time first, and the rollover state is cleared after
            ' it. If the base throws, these two fields keep their old values.
            MyBase.Start()
            _TimeBase = 0.0
            ' Starting from 0 means the first timer value can never look like a rollover.
            _LastTimerValue = 0.0
        End Sub

        ''' <summary>
        ''' Holds the rollover time of the device time line's timing VTP
        ''' </summary>
        ''' <value>Default value is 100 [us]</value>
        ''' <returns>Returns the current value.</returns>
        ''' <remarks>Each device handles timing a little differently.  On some devices, the timer wraps after 100 usec
        ''' where as on others, it might be 10, 1 or 0.1 usec.  The device interface section needs to tell this class
        ''' what this value is so the time to the nearest usec can be computed.  Note, this value cannot be set/modified 
        ''' once time has started.</remarks>
        Friend Property RolloverInterval() As Double
            Get
                Return _Interval
            End Get
            Set(ByVal Value As Double)
                ' A zero or negative value would stall or reverse the rollover accumulation and
                ' divide by zero in TimeStampToRollCountAndTimerValue.
                If Value <= 0 Then Throw New ArgumentException("Invalid timebase rollover interval " & Value)
                ' Until the first update after Start, _Time is 0 and the interval may still
                ' change. After that, a change would rescale the time already accumulated.
                If _Time > 0 Then Throw New NotSupportedException("Timebase cannot be modified once started")
                _Interval = Value
            End Set
        End Property

        ''' <summary>
        ''' Called by a derived device interface object,, typically when a tone's leading or trailing edge is detected by a tone detector.
        ''' </summary>
        ''' <param name="TimerValue">The value of the device's timer calculated when the detection event occurs</param>
        ''' <remarks>This is the main function that manages a time's state and determines when a tone is detected</remarks>
        Friend Overrides Sub TimerUpdate(ByVal TimerValue As Double)
            ' Any drop in the timer counts as exactly one rollover, so updates must arrive at
            ' least once per interval. With an interval of 100, a last value of 95 followed by 3
            ' adds 100 to the base.
            If TimerValue < _LastTimerValue Then _TimeBase += _Interval
            ' With a base of 400 and a timer value of 3, the time becomes 403.
            _Time = _TimeBase + TimerValue
            _LastTimerValue = TimerValue
            ' The notification is sent after the state is updated, so the MostRecent value it
            ' carries includes this update.
            _App.NotificationDelivery(New DeviceTimeNotification(_App, Me.MostRecent))
        End Sub

        ''' <summary>
        ''' See: <see cref="DeviceTimeBaseManager.TimerToDeviceTime">TimerToDeviceTime</see>.  Inherited.
        ''' </summary>
        ''' <param name="TimerValue">The current rounded timer value of the VTP's base timer used in computing the current time</param>
        ''' <returns>The estimate current time</returns>
        ''' <remarks></remarks>
        Protected Overrides Function TimerToDeviceTime(ByVal TimerValue As Double) As Double
            Dim RetVal As Double = TimerValue + _TimeBase
            ' The timer value is placed in whichever interval puts it within half an interval of
            ' the latest time. This covers events read just before or just after a rollover that
            ' TimerUpdate has not yet seen. With an interval of 100, a base of 400 and a time of
            ' 498, timer value 2 gives 402, more than 50 below, so the result is 502. With a base
            ' of 500 and a time of 503, timer value 97 gives 597, more than 50 above, so the
            ' result is 497.
            If RetVal > _Time + _Interval / 2 Then
                Return RetVal - _Interval
            ElseIf RetVal < _Time - _Interval / 2 Then
                Return RetVal + _Interval
            End If
            Return RetVal
        End Function

        ''' <summary>
        ''' Converts the time to the number of rollovers plus the remainder time.  The number of rollover times is the quotient of the 
        ''' time and the _Interval values.  The remainder tiem is the amount of time remaining
        ''' after the largest multiple of the interval time (less than the time) has been removed.
        ''' </summary>
        ''' <param name="Time">The time to convert to a roll count and a timer value</param>
        ''' <param name="Rollovers">The number of rollover times into the time line including the initial</param>
        ''' <param name="Remainder">Time - rollover in usec <![CDATA[<=]]> _interval in the code calling TimeStampToRollCountAndTimerValue</param>
        ''' <remarks>This code is useful in determining where we are in a waveform that is being set to repeat.</remarks>
        Friend Sub TimeStampToRollCountAndTimerValue(ByVal Time As TimeStamp, ByRef Rollovers As Integer, ByRef Remainder As Double)
            ' Floor is applied before conversion because Convert.ToInt32 rounds to the nearest
            ' value rather than truncating. Floor also puts negative times in the interval below.
            ' A quotient beyond the Int32 range throws an OverflowException. For example, 250 with
            ' an interval of 100 gives 2 rollovers and a remainder of 50.
            Rollovers = Convert.ToInt32(Math.Floor(Time.DeviceTime / _Interval))
            ' The remainder runs from 0 up to, but not including, the interval.
            Remainder = (Time.DeviceTime - (Rollovers * _Interval))
        End Sub

    End Class
End Namespace
