''' <summary>
''' FSK transmissions: how a caller-ID message is framed into bits, how long it lasts and the
''' physical settings it is sent with.
''' </summary>
Public Class FSKTests

    Private Shared Function NumberDelivery() As SDMFCallerIDData
        Return TIA.CallingNumberDeliveryMessage(New CallerIDDateTime(12, 15, 9, 0), "5551234")
    End Function

    <Fact>
    Public Sub CallerIDMessageIsFramedIntoATransmission()
        ' The README example: a Call Setup message sent with the TIA defaults.
        Dim Message = TIA.CallSetupMessage(New CallerIDDateTime(12, 15, 9, 0), "Example Caller", "5550100123")
        Assert.True(Message.IsFormatValid)
        ' The bit counts below show the arguments: 0 channel-seizure bits, 180 mark bits, 1 stop
        ' bit per byte and 2 trailing bits.
        Dim Transmission = New FSKCallerIDTransmission(Message, 0, 180, 1, 2, FSKPhysicalSettings.GetDefaults())
        ' 41 bytes are the type, the length, 38 contents bytes and the checksum. Each byte is
        ' framed into 10 bits (start, 8 data, stop): 180 + 410 + 2 = 592.
        Assert.Equal(180 + 41 * 10 + 2, Transmission.BitPattern.BitCount)
        ' At the default 1200 baud, 592 bits last 592 / 1200 ≈ 0.493 s.
        Assert.Equal(592 / 1200, Transmission.Duration.Value, 9)
        Assert.True(Enumerable.Range(0, 180).All(Function(I) Transmission.BitPattern.GetBit(I)))
        ' Start bit, then message type 80 least significant bit first, then the stop bit.
        Dim FirstByte = Enumerable.Range(180, 10).Select(Function(I) Transmission.BitPattern.GetBit(I)).ToArray()
        ' Ten bits for one byte: 1 start bit, 8 data bits, 1 stop bit.
        Assert.Equal(New Boolean() {False, False, False, False, False, False, False, False, True, True}, FirstByte)
    End Sub

    <Fact>
    Public Sub ChangingTheFramingRegeneratesTheBits()
        Dim TX = New FSKCallerIDTransmission(NumberDelivery(), 0, 180, 1, 2, FSKPhysicalSettings.GetDefaults())
        ' The 18-byte message gives 180 + 18 × 10 + 2 = 362 bits. A second stop bit adds one bit
        ' per byte, so 18 more, and setting the property regenerates the pattern at once.
        TX.StopBits = 2
        Assert.Equal(362 + 18, TX.BitPattern.BitCount)
        ' Seizure bits come first and alternate, starting with a set bit.
        TX.ChannelSeizureBits = 300
        Assert.Equal(362 + 18 + 300, TX.BitPattern.BitCount)
        Assert.True(TX.BitPattern.GetBit(0))
        Assert.False(TX.BitPattern.GetBit(1))
        ' The callback replaces the default generation: it calls the default and then appends 10
        ' set bits, 362 + 10 = 372.
        Dim Custom = New FSKCallerIDTransmission(NumberDelivery(), 0, 180, 1, 2, FSKPhysicalSettings.GetDefaults(),
            Sub(T)
                FSKCallerIDTransmission.GenerateDefaultBitPattern(T)
                T.BitPattern.AddSetBits(10)
            End Sub)
        Assert.Equal(372, Custom.BitPattern.BitCount)
        ' The custom callback runs again on the change: 372 − 180 = 192.
        Custom.MarkBits = 0
        Assert.Equal(192, Custom.BitPattern.BitCount)
    End Sub

    <Fact>
    Public Sub PhysicalSettingsFollowTheStandard()
        Dim ETSIDefaults = FSKPhysicalSettings.GetDefaults(CallerIDStandardBody.ETSI, SignalLevel.IndBm(-13))
        Assert.Equal(1300.0, ETSIDefaults.MarkFrequency.Value)
        Assert.Equal(2100.0, ETSIDefaults.SpaceFrequency.Value)
        Assert.Equal(1200.0, ETSIDefaults.Baud.Value, 6)
        Assert.Equal(2200.0, FSKPhysicalSettings.GetDefaults().SpaceFrequency.Value)
        ' A 1 ms mark bit and a 0.5 ms space bit mean two bits per 1.5 ms, a baud of about 1333.3.
        Dim Uneven = New FSKPhysicalSettings(SignalLevel.InVrms(1), SignalLevel.InVrms(1), Frequency.InHz(1200), Frequency.InHz(2200), TimeInterval.InMilliseconds(1), TimeInterval.InMilliseconds(0.5))
        Assert.Equal(2 / 0.0015, Uneven.Baud.Value, 6)
        ' 7 matches no defined standard body.
        Assert.Throws(Of NotSupportedException)(Function() FSKPhysicalSettings.GetMarkFrequency(CType(7, CallerIDStandardBody)))
        ' A baud of zero is refused.
        Assert.Throws(Of ArgumentException)(Function() New FSKPhysicalSettings(Frequency.InHz(1200), Frequency.InHz(2200), SignalLevel.InVrms(1), Frequency.InHz(0)))
        Dim NoTime = New FSKPhysicalSettings(SignalLevel.InVrms(1), SignalLevel.InVrms(1), Frequency.InHz(1200), Frequency.InHz(2200), TimeInterval.InSeconds(0), TimeInterval.InSeconds(0))
        ' With zero-length bits the whole transmission lasts zero.
        Assert.Equal(0.0, New FSKCallerIDTransmission(NumberDelivery(), 0, 180, 1, 2, NoTime).Duration.Value)
    End Sub

End Class
