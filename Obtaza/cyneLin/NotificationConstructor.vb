' Turns raw detector events from the device into timestamped notifications and hands each one to
' the device's NotificationDelivery, converting device timer values through the
' DeviceTimeBaseManager. DTMF, ring and metering events come in two calls. A call without a stop
' time raises a started notification and remembers its start, and a later call with a stop time
' raises a detected notification whose duration runs from that start. FSK messages are announced
' by FSKMessage and then filled by FSKMessageData chunks, with one pending entry per reference
' number until its bytes are in.
Namespace cyneLin
Friend Class NotificationConstructor

    Private _App As HALFirmwareDevice
    Private _Time As DeviceTimeBaseManager

    ''' <summary>
    ''' Start of the tone still in progress, or Nothing between tones; ring and metering keep their
    ''' own start fields, so the three kinds can overlap.
    ''' </summary>
    Private _LastDTMFStart As TimeStamp = Nothing
    Private _LastRingStart As TimeStamp = Nothing
    Private _LastMeterStart As TimeStamp = Nothing

    ''' <summary>
    ''' Announced FSK messages still waiting for data, keyed by the device's reference number.
    ''' </summary>
    Private _FSKPending As New SortedList(Of Integer, PendingFSKMessage)

    Friend Sub New(ByVal App As HALFirmwareDevice, ByVal TimeBase As DeviceTimeBaseManager)
        _App = App
        _Time = TimeBase
        ' Only the time base is checked, since every handler converts times through it.
        If _Time Is Nothing Then Throw New System.NullReferenceException
    End Sub

    Public Sub DTMF(ByVal StartTime As Double, ByVal StopTime As Double?, ByVal HighFreq As Frequency, ByVal LowFreq As Frequency, ByVal HighLevel As SignalLevel, ByVal LowLevel As SignalLevel)
        ' No stop time means the tone has just begun.
        If Not StopTime.HasValue Then
            _LastDTMFStart = _Time.DeviceTimerToTimeStamp(StartTime)
            _App.NotificationDelivery(New SignalStartedNotification(_App, _LastDTMFStart, New cyneLin.DTMF(LowFreq, LowLevel, HighFreq, HighLevel)))
        Else
            Dim stopStamp As TimeStamp = _Time.DeviceTimerToTimeStamp(Convert.ToDouble(StopTime))
            ' If a start call came first, its remembered timestamp is used and the StartTime given
            ' here is ignored; otherwise this call's StartTime is converted and used.
            If _LastDTMFStart Is Nothing Then _LastDTMFStart = _Time.DeviceTimerToTimeStamp(StartTime)
            _App.NotificationDelivery(New SignalDetectedNotification(_App, _LastDTMFStart, New DetectedDTMFDigit(_LastDTMFStart, LowFreq, LowLevel, HighFreq, HighLevel, stopStamp - _LastDTMFStart)))
            ' Clearing the start makes a later stop without a preceding start fall back on its own
            ' StartTime.
            _LastDTMFStart = Nothing
        End If
    End Sub

    Public Sub Ring(ByVal StartTime As Double, ByVal StopTime As Double?, ByVal Freq As Frequency, ByVal Level As SignalLevel, ByVal DC As DCVoltage)
        If Not StopTime.HasValue Then
            _LastRingStart = _Time.DeviceTimerToTimeStamp(StartTime)
            _App.NotificationDelivery(New SignalStartedNotification(_App, _LastRingStart, New Ringing(Level, Freq, DC)))
        Else
            Dim stopStamp As TimeStamp = _Time.DeviceTimerToTimeStamp(Convert.ToDouble(StopTime))
            If _LastRingStart Is Nothing Then _LastRingStart = _Time.DeviceTimerToTimeStamp(StartTime)
            _App.NotificationDelivery(New SignalDetectedNotification(_App, _LastRingStart, New DetectedRingingBurst(_LastRingStart, Level, Freq, DC, stopStamp - _LastRingStart)))
            _LastRingStart = Nothing
        End If
    End Sub

    ''' <summary>
    ''' CAS tones are reported once, complete with start and stop, so there is no started
    ''' notification and no remembered start.
    ''' </summary>
    Public Sub CAS(ByVal Starttime As Double, ByVal StopTime As Double, ByVal LowFrequency As Frequency, ByVal Lowlevel As SignalLevel, ByVal HighFrequency As Frequency, ByVal Highlevel As SignalLevel)
        Dim startStamp As TimeStamp = _Time.DeviceTimerToTimeStamp(Starttime)
        Dim stopStamp As TimeStamp = _Time.DeviceTimerToTimeStamp(StopTime)
        _App.NotificationDelivery(New SignalDetectedNotification(_App, startStamp, New DetectedCAS(startStamp, LowFrequency, Lowlevel, HighFrequency, Highlevel, stopStamp - startStamp)))
    End Sub

    Public Sub MeteringPulse(ByVal StartTime As Double, ByVal StopTime As Double?, ByVal Freq As Frequency, ByVal Level As SignalLevel)
        If Not StopTime.HasValue Then
            _LastMeterStart = _Time.DeviceTimerToTimeStamp(StartTime)
            _App.NotificationDelivery(New SignalStartedNotification(_App, _LastMeterStart, New MeteringPulseSignal(Level, Freq)))
        Else
            Dim stopStamp As TimeStamp = _Time.DeviceTimerToTimeStamp(Convert.ToDouble(StopTime))
            If _LastMeterStart Is Nothing Then _LastMeterStart = _Time.DeviceTimerToTimeStamp(StartTime)
            _App.NotificationDelivery(New SignalDetectedNotification(_App, _LastMeterStart, New DetectedMeteringPulse(_LastMeterStart, Level, Freq, stopStamp - _LastMeterStart)))
            _LastMeterStart = Nothing
        End If
    End Sub

    Public Sub FSKMessage(ByVal RefNum As Integer, ByVal StartTime As Double, ByVal StopTime As Double, ByVal MarkIndex As Integer, ByVal ByteCount As Integer)
        Dim stopStamp As TimeStamp = _Time.DeviceTimerToTimeStamp(StopTime)
        Dim startStamp As TimeStamp = _Time.DeviceTimerToTimeStamp(StartTime)
        ' SortedList.Add throws ArgumentException if a message with the same reference number is
        ' still pending.
        _FSKPending.Add(RefNum, New PendingFSKMessage(RefNum, startStamp, stopStamp, MarkIndex, ByteCount))
    End Sub

    Friend Sub FSKMessageData(ByVal ReferenceNumber As Integer, ByVal DataIndex As Integer, ByVal Data() As Byte)
        Dim pending As PendingFSKMessage = Nothing
        If _FSKPending.TryGetValue(ReferenceNumber, pending) Then
            If pending Is Nothing Then Return
            With pending
                .AppendData(DataIndex, Data)
                ' BytesCopied sums the lengths of all appended chunks, so the message counts as
                ' complete once that sum reaches the size announced in FSKMessage.
                If .BytesCopied >= .Bytes.Length Then
                    ' Fewer than three bytes after the mark are not parsed, and a Nothing result
                    ' from FSKData.Parse is dropped; in both cases the entry is still removed and
                    ' no notification is raised.
                    If .Contents().Length >= 3 Then
                        Dim fsk As FSKData = FSKData.Parse(.Preamble(), .Contents())
                        If fsk IsNot Nothing Then
                            _App.NotificationDelivery(New SignalDetectedNotification(_App, .StartTime, New DetectedFSKTransmission(.StartTime, fsk, .StopTime - .StartTime)))
                        End If
                    End If
                    _FSKPending.Remove(ReferenceNumber)
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' One FSK message being reassembled: a buffer sized from the announced byte count, filled by
    ''' index and split at MarkIndex into a preamble and the contents.
    ''' </summary>
    Private Class PendingFSKMessage

        Public ReadOnly RefNum As Integer
        Public ReadOnly StartTime As TimeStamp
        Public ReadOnly StopTime As TimeStamp
        Public ReadOnly MarkIndex As Integer
        Public ReadOnly ByteCount As Integer
        Public Bytes() As Byte = {}
        Public BytesCopied As Integer = 0
        Public ReadOnly Created As Date = Now

        Public Sub New(ByVal RefNum As Integer, ByVal StartTime As TimeStamp, ByVal StopTime As TimeStamp, ByVal MarkIndex As Integer, ByVal ByteCount As Integer)
            Me.RefNum = RefNum
            Me.StartTime = StartTime
            Me.StopTime = StopTime
            Me.MarkIndex = MarkIndex
            Me.ByteCount = ByteCount
            ' With a count of zero or less the buffer stays empty, so any nonempty chunk is
            ' rejected by AppendData and a chunk with no data completes the message at once.
            If ByteCount > 0 Then ReDim Bytes(ByteCount - 1)
        End Sub

        Public Sub AppendData(ByVal Index As Integer, ByVal Data() As Byte)
            If Index < 0 Then Throw New IndexOutOfRangeException
            ' Chunks may arrive in any order, but each must fit inside the buffer at its own
            ' index.
            If Index + Data.Length > Bytes.Length Then Throw New IndexOutOfRangeException
            Array.Copy(Data, 0, Bytes, Index, Data.Length)
            BytesCopied += Data.Length
        End Sub

        Public Function Contents() As Byte()
            ' Example with 10 bytes and MarkIndex 4: Contents returns bytes 4 to 9 and Preamble
            ' returns bytes 0 to 3. A MarkIndex of zero or less gives the whole buffer here, and
            ' one at or past the end gives an empty array.
            If MarkIndex >= Bytes.Length Then Return New Byte() {}
            If MarkIndex <= 0 Then Return Bytes
            Dim len As Integer = Bytes.Length - MarkIndex
            Dim result(len - 1) As Byte
            Array.Copy(Bytes, MarkIndex, result, 0, len)
            Return result
        End Function

        Public Function Preamble() As Byte()
            ' A negative MarkIndex gives an empty preamble, one beyond the end gives the whole
            ' buffer, and zero gives an empty array through the copy below.
            If MarkIndex < 0 Then Return New Byte() {}
            If MarkIndex > Bytes.Length Then Return Bytes
            Dim result(MarkIndex - 1) As Byte
            Array.Copy(Bytes, 0, result, 0, MarkIndex)
            Return result
        End Function

    End Class

End Class
End Namespace
