''' <summary>
''' Caller-ID messages as the FSK generator sends them and as the FSK detector's bytes are parsed
''' back: TIA and ETSI, SDMF and MDMF, checksums and the problems a parse reports.
''' </summary>
Public Class CallerIDTests

    ''' <summary>
    ''' Shared date for most messages: month 12, day 15, 09:00. The SDMF contents set later begin
    ''' with the same eight digits, 12150900.
    ''' </summary>
    Private Shared ReadOnly Dec15 As New CallerIDDateTime(12, 15, 9, 0)

    ''' <summary>
    ''' Sums the bytes modulo 256. A message with a right checksum sums to 0, because its checksum
    ''' byte brings the total of all the other bytes up to a multiple of 256.
    ''' </summary>
    Private Shared Function ByteSum(ByVal Data() As Byte) As Integer
        Return Data.Sum(Function(B) CInt(B)) Mod 256
    End Function

    <Fact>
    Public Sub SDMFMessagesCarryTypeLengthContentsAndChecksum()
        ' Worked sum: 6 + 3 + 3 × 0x42 = 207, and 207 + 0x31 = 256, so the last byte makes the sum
        ' 0 modulo 256.
        Assert.Equal(New Byte() {6, 3, &H42, &H42, &H42, &H31}, TIA.SDMF_VMWI_Message(True).GetBytes())
        Dim CND = TIA.CallingNumberDeliveryMessage(Dec15, "5551234")
        ' 18 bytes are the type, the length, 15 contents bytes and the checksum. The 15 are 8 date
        ' digits plus 7 number digits.
        Assert.Equal(18, CND.ByteCount)
        Assert.Equal(15, CND.MessageLength)
        Assert.Equal(0, ByteSum(CND.GetBytes()))
        Assert.Equal("5551234", CND.CallingNumber)
        Assert.Equal(9, CND.DateTime.Hour)
        ' Raw contents are parsed again: the number is the digits after the first eight, and the
        ' checksum follows the new bytes.
        CND.Contents = "121509005550000"
        Assert.Equal("5550000", CND.CallingNumber)
        Assert.Equal(0, ByteSum(CND.GetBytes()))
        ' With a reason for absence in place of a number, the message holds no calling number and
        ' still reports no problems.
        Dim Withheld = TIA.CallingNumberDeliveryMessage(Dec15, TIA.ReasonForAbsence.Private_Number)
        Assert.False(Withheld.ContainsCallingNumber)
        Assert.Empty(Withheld.Problems)
    End Sub

    <Fact>
    Public Sub SDMFContentsThatBreakTheRulesAreReportedNotRefused()
        ' A dash is not a digit, yet the message is built and counts as format-valid; the break is
        ' reported as one minor problem.
        Dim Dashed = TIA.CallingNumberDeliveryMessage(Dec15, "555-1234")
        Assert.True(Dashed.IsFormatValid)
        Assert.Equal(FSKDataProblem.ErrorSeverity.Minor, Assert.Single(Dashed.Problems).Severity)
        ' A four-character first argument, shorter than the eight date digits, and a one-character
        ' value give exactly one serious problem.
        Assert.Single(TIA.CallingNumberDeliveryMessage("1215", "5"c).Problems.Where(Function(P) P.Severity = FSKDataProblem.ErrorSeverity.Serious))
    End Sub

    <Fact>
    Public Sub MDMFCallSetupCarriesDateNameAndNumber()
        Dim Setup = TIA.CallSetupMessage(Dec15, "Example Caller", "5550100123")
        Assert.True(Setup.IsFormatValid)
        Assert.Empty(Setup.Problems)
        Assert.Equal(128, Setup.MessageType)
        ' Each MDMF parameter adds a type byte and a length byte to its value: 8 date digits, 14
        ' name characters and 10 number digits give 10 + 16 + 12 = 38.
        Assert.Equal((8 + 2) + (14 + 2) + (10 + 2), Setup.MessageLength)
        Assert.Equal("Example Caller", Setup.CallingName)
        Assert.Equal("5550100123", Setup.CallingNumber)
        Assert.Equal(15, Setup.DateTime.Day)
        Assert.Equal(0, ByteSum(Setup.GetBytes()))
        Dim MWI = ETSI.MessageWaitingIndicatorMessage(True)
        ' Checksum worked through: 0x82 + 3 + 0x0B + 1 + 0xFF = 400, 400 mod 256 = 144, and 256 −
        ' 144 = 112 = 0x70.
        Assert.Equal(New Byte() {&H82, 3, &HB, 1, &HFF, &H70}, MWI.GetBytes())
        Assert.Equal("Message Waiting Indicator", MWI.Name)
        ' Index 2 is the third parameter, after the date and the name; with no number given it
        ' carries the reason for absence, here "O".
        Assert.Equal("O", ETSI.CallSetupMessage(Dec15, "Name", ETSI.ReasonForAbsence.Out_Of_Area).GetParameter(2).GetString)
    End Sub

    <Fact>
    Public Sub MDMFParametersCanBeInsertedReplacedAndRemoved()
        Dim Setup = TIA.CallSetupMessage(Dec15, "Example Caller", "5550100123")
        ' Inserting at 0 shifts the date, name and number to indexes 1 to 3.
        Setup.InsertParameter(0, ETSI.CallTypeParameter(ETSI.CallType.VoiceCall))
        Assert.Equal(4, Setup.ParameterCount)
        ' The call type value is one byte, so its parameter adds 1 + 2 = 3 to the 38. ByteCount 44
        ' is the 2 header bytes, 41 contents bytes and 1 checksum byte.
        Assert.Equal(38 + 3, Setup.MessageLength)
        Assert.Equal(44, Setup.ByteCount)
        Assert.Equal(0, ByteSum(Setup.GetBytes()))
        ' Index 3 now holds the number; the 10 digits are replaced by 7.
        Setup.SetParameter(3, TIA.CallingNumberParameter("5551234"))
        Assert.Equal("5551234", Setup.CallingNumber)
        Assert.Equal(CByte(ETSI.ParameterType.Call_Type), Setup.RemoveParameter(0).ParameterType)
        ' 41 − 3 for the removed call type, then − 3 for 10 digits becoming 7, gives 35.
        Assert.Equal(35, Setup.MessageLength)
        Assert.Equal(0, ByteSum(Setup.GetBytes()))
        ' Three parameters remain, at indexes 0 to 2, so index 3 throws rather than being ignored.
        Assert.Throws(Of IndexOutOfRangeException)(Function() Setup.RemoveParameter(3))
    End Sub

    <Fact>
    Public Sub ParsedBytesComeBackAsTheMessageTheyEncode()
        Dim MDMF = TryCast(FSKData.Parse(Nothing, TIA.CallSetupMessage(Dec15, "Example Caller", "5550100123").GetBytes()), MDMFCallerIDData)
        Assert.NotNull(MDMF)
        Assert.Equal("Example Caller", MDMF.CallingName)
        Assert.Empty(MDMF.Problems)
        Dim SDMF = TryCast(FSKData.Parse(Nothing, TIA.CallingNumberDeliveryMessage(Dec15, "5551234").GetBytes()), SDMFCallerIDData)
        Assert.NotNull(SDMF)
        Assert.Equal("5551234", SDMF.CallingNumber)
        ' Two bytes that hold no recognised caller-ID message fall back to plain FSKData, named by
        ' its byte count.
        Dim Plain = FSKData.Parse(Nothing, New Byte() {1, 2})
        Assert.IsType(Of FSKData)(Plain)
        Assert.Equal("FSK Data (2 bytes)", Plain.Name)
    End Sub

    <Fact>
    Public Sub ParsingReportsABadChecksumAndATruncatedMessage()
        Dim Bytes = TIA.CallSetupMessage(Dec15, "Example Caller", "5550100123").GetBytes()
        ' Xor with 0xFF flips every bit of the checksum byte, so the sum is no longer 0.
        Bytes(Bytes.Length - 1) = CByte(Bytes(Bytes.Length - 1) Xor &HFF)
        Dim Bad = FSKData.Parse(Nothing, Bytes)
        Dim Problem = Assert.Single(Bad.Problems)
        Assert.Equal(FSKDataProblem.ErrorSeverity.Serious, Problem.Severity)
        Assert.Contains("checksum", Problem.Message)
        ' Only 20 of the 41 bytes are kept, fewer than the length byte promises.
        Dim Truncated = FSKData.Parse(Nothing, Bytes.Take(20).ToArray())
        Assert.Contains(Truncated.Problems, Function(P) P.Message.StartsWith("Truncated"))
        Dim Good = TIA.CallSetupMessage(Dec15, "Example Caller", "5550100123").GetBytes()
        ' Two copies back to back parse as one message of three parameters. The second copy is
        ' reported as a single minor problem and is not read as extra parameters.
        Dim Repeated = DirectCast(FSKData.Parse(Nothing, Good.Concat(Good).ToArray()), MDMFCallerIDData)
        Assert.Equal(3, Repeated.ParameterCount)
        Assert.Equal(FSKDataProblem.ErrorSeverity.Minor, Assert.Single(Repeated.Problems).Severity)
    End Sub

    <Fact>
    Public Sub ChecksumAndParityFollowTheirRules()
        ' After adding 71, Value is 256 − 71 = 185. Adding 185 brings the total to 256, which maps
        ' to 0.
        Dim Sum = New InvertedModulusChecksumCalculator()
        Sum.Add(71)
        Assert.Equal(185, Sum.Value(0))
        Sum.Add(185)
        Assert.Equal(0, Sum.Value(0))
        ' 'A' is 0x41 with two set bits, so odd parity sets bit 7 (0xC1) and even parity leaves it
        ' (0x41). 'C' is 0x43 with three set bits, so even parity sets bit 7 (0xC3).
        Assert.Equal(&HC1, BytePattern.CalculateParity("A"c, BytePattern.CharacterParity.Odd))
        Assert.Equal(&H41, BytePattern.CalculateParity("A"c, BytePattern.CharacterParity.Even))
        Assert.Equal(&HC3, BytePattern.CalculateParity("C"c, BytePattern.CharacterParity.Even))
        Dim Odd = TIA.SDMF_VMWI_Message(True)
        ' Parity changes the content bytes. Byte 2, the first 'B' (0x42, two set bits), becomes
        ' 0xC2, and the checksum is taken over the new bytes.
        Odd.Parity = BytePattern.CharacterParity.Odd
        Assert.Equal(&HC2, Odd.GetByte(2))
        Assert.Equal(0, ByteSum(Odd.GetBytes()))
    End Sub

End Class
