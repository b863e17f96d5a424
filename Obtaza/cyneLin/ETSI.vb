Namespace cyneLin

    ''' <summary>
    ''' Shared builder helpers only. Every builder returns a new object and keeps no state between
    ''' calls.
    ''' </summary>
    Public Class ETSI

        ''' <summary>Define the different message types. The ETSI standard defines three types of caller ID message.</summary>
        Public Enum MessageType As Byte
            ''' <summary>
            ''' Each value is written as byte 0 of a built message. MDMFCallerIDData.Name also looks
            ''' names up in this list.
            ''' </summary>
            Call_Setup = &H80
            Message_Waiting_Indicator = &H82
            Advice_Of_Charge = &H86
        End Enum

        ''' <summary>Define the different caller ID parameter types. The ETSI standard defines many types of parameter.</summary>
        Public Enum ParameterType As Byte
            ''' <summary>
            ''' These values are the one-byte type field written before each parameter's length and
            ''' data. MDMFParameter.Name looks them up here before trying the TIA list.
            ''' </summary>
            Date_Time = 1
            Calling_Line_Identity = 2
            Called_Line_Identity = 3
            Reason_For_Calling_Line_Absence = 4
            Calling_Party_Name = 7
            Reason_For_Calling_Name_Absence = 8
            Visual_Indicator = 11
            Message_Ident = 13
            LastMsg_CLI = 14
            Complementary_Date_Time = 15
            Complementary_Calling_Line = 16
            Call_Type = &H11
            First_Called_Line = &H12
            Number_Messages = &H13
            Type_Of_Forward = &H15
            Type_Of_User = &H16
            Redirecting_Number = &H1A
            Charge = &H20
            Additional_Charge = &H21
            Call_Duration = &H23
            Provider_Ident = &H30
            Carrier_Ident = &H31
            Terminal_Func = &H40
            Display_Info = &H50
            Service_Info = &H55
            Ext_Network = &HE0
        End Enum

        ''' <summary>Defines different types of call. Not used as a parameter, but in aparameter's data.</summary>
        Public Enum CallType As Byte
            ''' <summary>
            ''' The chosen value is sent as the single data byte of a Call_Type parameter, so
            ''' MessageWaitingCall goes out as &amp;H81.
            ''' </summary>
            VoiceCall = 1
            RingBackWhenFree = 2
            CallingNameDelivery = 3
            MessageWaitingCall = &H81
        End Enum

        ''' <summary>Defines reasons why a name or number value is not present int he parameter value.</summary>
        Public Enum ReasonForAbsence
            ''' <summary>
            ''' These are not the values sent on the line. The absence builders map them to the
            ''' ASCII letters "O" and "P".
            ''' </summary>
            Private_Number
            Out_Of_Area
        End Enum


#Region "Parameter builders"

        ''' <summary>
        ''' The text is encoded as ASCII by MDMFParameter. The length limits given in the public
        ''' summaries are not checked anywhere here.
        ''' </summary>
        Private Shared Function CreateStringParameter(ByVal Type As ParameterType, ByVal value As String) As MDMFParameter
            Return New MDMFParameter(Convert.ToByte(Type), value)
        End Function

        Private Shared Function CreateBinaryParameter(ByVal Type As ParameterType, ByVal value() As Byte) As MDMFParameter
            Return New MDMFParameter(Type, value)
        End Function

#Region "Parameter"

        ''' <summary>Creates a CallType parameter</summary>
        ''' <param name="Type">The type of call. For normal incoming calls, specify VoiceCall.</param>
        Public Shared Function CallTypeParameter(ByVal Type As CallType) As MDMFParameter
            ' Always exactly one data byte, so the encoded parameter is 3 bytes: type, length 1,
            ' value.
            Return CreateBinaryParameter(ParameterType.Call_Type, New Byte() {CByte(Type)})
        End Function

        ''' <summary>Creates a DateTime parameter with the given date and time.</summary>
        ''' <param name="DateTime">An eight-digit string (MMDDHHmm) containing the call date and time. Underlying software doesnt check the validity of the date.</param>
        Public Shared Function DateTimeParameter(ByVal [DateTime] As String) As MDMFParameter
            ' The string is sent as is, with no check of its digits. Eight characters give a
            ' parameter of 10 encoded bytes.
            Return CreateStringParameter(ParameterType.Date_Time, [DateTime])
        End Function

        ''' <summary>Creates a DateTime parameter with the given date and time.</summary>
        ''' <param name="DateTime">The date and time of the call</param>
        Public Shared Function DateTimeParameter(ByVal [DateTime] As CallerIDDateTime) As MDMFParameter
            ' Uses the same MMDDHHmm format that the DateTime property of a parsed message reads
            ' back.
            Return DateTimeParameter([DateTime].ToString(CallerIDDateTime.Formats.MMDDHHmm))
        End Function

        ''' <summary>Creates a CallingLineIdentity parameter</summary>
        ''' <param name="Number">A maximum of 20 ASCII characters.</param>
        Public Shared Function CallingLineIdentityParameter(ByVal Number As String) As MDMFParameter
            Return CreateStringParameter(ParameterType.Calling_Line_Identity, Number)
        End Function

        ''' <summary>Creates a CalledLineIdentity parameter</summary>
        ''' <param name="Number">A maximum of 20 ASCII characters.</param>
        Public Shared Function CalledLineIdentityParameter(ByVal Number As String) As MDMFParameter
            Return CreateStringParameter(ParameterType.Called_Line_Identity, Number)
        End Function

        ''' <summary>Creates a ReasonForAbsenceOfCallingLine parameter</summary>
        ''' <param name="Reason">Specifies whether the call originated out of area or from a private number.</param>
        Public Shared Function ReasonForAbsenceOfCallingLine(ByVal Reason As ReasonForAbsence) As MDMFParameter
            ' Any value other than the two listed throws NotSupportedException, so no parameter
            ' with an empty reason is ever built.
            Select Case Reason
                Case ReasonForAbsence.Out_Of_Area
                    Return CreateStringParameter(ParameterType.Reason_For_Calling_Line_Absence, "O") '= out of area.
                Case ReasonForAbsence.Private_Number
                    Return CreateStringParameter(ParameterType.Reason_For_Calling_Line_Absence, "P") '= private (withheld).
                Case Else
                    Throw New System.NotSupportedException("Unsupported reason parameter " & Reason)
            End Select
        End Function

        ''' <summary>Creates a CallingPartyName parameter</summary>
        ''' <param name="Name">A maximum of 50 ASCII characters.</param>
        Public Shared Function CallingPartyNameParameter(ByVal Name As String) As MDMFParameter
            Return CreateStringParameter(ParameterType.Calling_Party_Name, Name)
        End Function
        ''' <summary>Creates a ReasonForAbsenceOfCallingName parameter</summary>
        ''' <param name="Reason">Specifies whether the call originated out of area or from a private number.</param>
        Public Shared Function ReasonForAbsenceOfCallingName(ByVal Reason As ReasonForAbsence) As MDMFParameter
            ' Same letter codes as the calling line version; only the parameter type differs.
            Select Case Reason
                Case ReasonForAbsence.Out_Of_Area
                    Return CreateStringParameter(ParameterType.Reason_For_Calling_Name_Absence, "O") '= out of area.
                Case ReasonForAbsence.Private_Number
                    Return CreateStringParameter(ParameterType.Reason_For_Calling_Name_Absence, "P") '= private (withheld).
                Case Else
                    Throw New System.NotSupportedException("Unsupported reason parameter " & Reason)
            End Select
        End Function

        ''' <summary>Creates a VisualIndicator parameter</summary>
        ''' <param name="IndicatorOn">Specifies whether to turn the indicator on or off</param>
        Public Shared Function VisualIndicatorParameter(ByVal IndicatorOn As Boolean) As MDMFParameter
            If IndicatorOn Then
                ' On is sent as &HFF and off as 0, one data byte either way.
                Return CreateBinaryParameter(ParameterType.Visual_Indicator, New Byte() {&HFF})
            Else
                Return CreateBinaryParameter(ParameterType.Visual_Indicator, New Byte() {0})
            End If
        End Function

        ''' <summary>Creates a LastMessageCLI parameter (used in Message Waiting Indication messages)</summary>
        ''' <param name="Number">Specifies the phone number whose message caused the message waiting indication</param>
        Public Shared Function LastMessageCLIParameter(ByVal Number As String) As MDMFParameter
            Return CreateStringParameter(ParameterType.LastMsg_CLI, Number)
        End Function

        ''' <summary>Creates a Complementary DateTime parameter (used in Message Waiting Indication messages)</summary>
        ''' <param name="DateTime">Complementary date and time in MMDDHHmmss format</param>
        Public Shared Function ComplementaryDateTimeParameter(ByVal [DateTime] As String) As MDMFParameter
            ' Ten characters are expected (MMDDHHmmss), giving 12 encoded bytes. Unlike the plain
            ' date parameter, seconds are included.
            Return CreateStringParameter(ParameterType.Complementary_Date_Time, [DateTime])
        End Function
        ''' <summary>Creates a Complementary DateTime parameter (used in Message Waiting Indication messages)</summary>
        ''' <param name="DateTime">Complementary date/time</param>
        Public Shared Function ComplementaryDateTimeParameter(ByVal [DateTime] As CallerIDDateTime) As MDMFParameter
            Return ComplementaryDateTimeParameter([DateTime].ToString(CallerIDDateTime.Formats.MMDDHHmmss))
        End Function

#End Region

#Region "Complementary Calling Line Paramter"

        ''' <summary>Create a Complementary Calling Line parameter (used in Message Wating Indication messages)</summary>
        ''' <param name="Number">The complementary calling number (ASCII) e.g. LastMsg+1</param>
        Public Shared Function ComplementaryCallingLineIdentityParameter(ByVal Number As String) As MDMFParameter
            Return CreateStringParameter(ParameterType.Complementary_Calling_Line, Number)
        End Function

#End Region

#End Region

#Region "Message Builders"
        'Although complete message builders are one-liners, compound parameter builders that
        'incorporate many parameters have been added for completeness.

        ''' <summary>Creates a complete MDMFCallerIDData with the given parameters</summary>
        ''' <param name="Type">The type of message to create</param>
        ''' <param name="Parameters">An array containing data pattern objects for each of the parameters to add to the message</param>
        Private Shared Function CreateMDMFMessage(ByVal Type As MessageType, ParamArray Parameters() As MDMFParameter) As MDMFCallerIDData
            ' The constructor builds the bytes, length and checksum and then validates them, so
            ' the returned message already has Problems and IsFormatValid set.
            Return New MDMFCallerIDData(CByte(Type), Parameters)
        End Function

#Region "Compound message builders"

        ''' <summary>Creates a CallSetup message with the given parameters</summary>
        ''' <param name="DateTime">The date and time of the call</param>
        ''' <param name="CallingPartyName">A maximum of 50 ASCII characters.</param>
        ''' <param name="CallingLineIdentity">A maximum of 20 ASCII characters.</param>
        Public Shared Function CallSetupMessage(ByVal [DateTime] As CallerIDDateTime, ByVal CallingPartyName As String, ByVal CallingLineIdentity As String) As MDMFCallerIDData
            ' Parameters are encoded in argument order: date, name, number. Example: an
            ' 8-character date, a 10-character name and an 11-digit number give
            ' (8+2)+(10+2)+(11+2)=35 as the length byte, and 38 bytes once type, length and
            ' checksum are added.
            Return CreateMDMFMessage(MessageType.Call_Setup, DateTimeParameter([DateTime]), CallingPartyNameParameter(CallingPartyName), CallingLineIdentityParameter(CallingLineIdentity))
        End Function

        ''' <summary>Creates a CallSetup message with the given parameters</summary>
        ''' <param name="DateTime">The date and time of the call</param>
        ''' <param name="CallingPartyName">A maximum of 50 ASCII difgits.</param>
        ''' <param name="ResonForNumberAbsence">Reason why a Calling Line Identity was not present.</param>
        Public Shared Function CallSetupMessage(ByVal [DateTime] As CallerIDDateTime, ByVal CallingPartyName As String, ByVal ResonForNumberAbsence As ReasonForAbsence) As MDMFCallerIDData
            ' Same layout, but the number slot carries a one-letter reason, which always encodes
            ' to 3 bytes.
            Return CreateMDMFMessage(MessageType.Call_Setup, DateTimeParameter([DateTime]), CallingPartyNameParameter(CallingPartyName), ReasonForAbsenceOfCallingLine(ResonForNumberAbsence))
        End Function

        ''' <summary>Creates a CallSetup message with the given parameters</summary>
        ''' <param name="DateTime">The date and time of the call</param>
        ''' <param name="ResonForNameAbsence">Reason why a Calling Party Name was not present.</param>
        ''' <param name="CallingLineIdentity">A maximum of 20 ASCII characters.</param>
        Public Shared Function CallSetupMessage(ByVal [DateTime] As CallerIDDateTime, ByVal ResonForNameAbsence As ReasonForAbsence, ByVal CallingLineIdentity As String) As MDMFCallerIDData
            ' Here the name slot carries the one-letter reason instead.
            Return CreateMDMFMessage(MessageType.Call_Setup, DateTimeParameter([DateTime]), ReasonForAbsenceOfCallingName(ResonForNameAbsence), CallingLineIdentityParameter(CallingLineIdentity))
        End Function

        ''' <summary>Creates a MessageWaitingIndicator message with the given parameters</summary>
        ''' <param name="IndicatorOn">Specifies whether to turn the indicator on or off</param>
        Public Shared Function MessageWaitingIndicatorMessage(ByVal IndicatorOn As Boolean) As MDMFCallerIDData
            ' A single 3-byte parameter, so the length byte is 3 and ParseData expects 6 bytes in
            ' total.
            Return CreateMDMFMessage(MessageType.Message_Waiting_Indicator, VisualIndicatorParameter(IndicatorOn))
        End Function

#End Region

#End Region

    End Class

End Namespace
