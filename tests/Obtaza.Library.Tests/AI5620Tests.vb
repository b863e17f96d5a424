''' <summary>
''' The AI-5620's jobs, against the stand-in instrument.
''' </summary>
<Collection("Instrument")>
Public Class AI5620Tests

    <Fact>
    Public Sub ConnectBySerialShowsSerialAndFirmwareAndToneReachesTheOtherUnit()
        Dim TE = AI5620_TE_Simulator.Connect("SN140001")
        Dim CO = AI7280_CO_Simulator.Connect()
        Try
            Assert.Equal("SN140001", TE.SerialNumber.ToString)
            Assert.NotEqual("", CStr(TE.Info.FirmwareVersion))
            TE.ToneA.Generate(New Tone(SignalLevel.InVrms(0.5), Frequency.InHz(1000)))
            Threading.Thread.Sleep(1500)
            Assert.True(TE.ToneA.IsActive)
            Dim Level As SignalLevel = Nothing, Freq As Frequency = Nothing
            CO.Meter.GetMeasurements(Level, Freq)
            Assert.Equal(0.5, Level.ToVrms.Value, 2)
            Assert.Equal(1000.0, Freq.Value, 0)
        Finally
            TE.Close()
            CO.Close()
        End Try
    End Sub

End Class
