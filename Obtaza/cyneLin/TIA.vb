Namespace cyneLin
    ''' <summary>
    ''' Creates Caller ID parameters based on the specifications defined in the TIA-822-B Calling Number Identification Specification
    ''' </summary>
    Public Class TIA
        ''' <summary>
        ''' This class holds only shared factory methods and enums, and no instances are created.
        ''' </summary>
        Private Sub New()

        End Sub

#Region "Single Data Message Format Factory"

        ''' <summary>
        ''' Generates a Single Data Message Format message (SDMF)
        ''' </summary>
        ''' <param name="Type">The type of message to generate</param>
        ''' <param name="Contents">The contents to insert into the message. This content may be the content of the message or combined date and calling number</param>
        ''' <remarks>
        ''' In the case of calling number delivery, the contents should be in the form:
        '''     MMDDHHmm999999...
        '''     Where MMDDHHmm is the month, date, hour and minutes
        '''     and 999999... Is the calling number
        ''' Alternatively, the Reason for Absence can be specified in place of the calling number:
        '''     MMDDHHmmP for reason for absence = "Private Number" or
        '''     MMDDHHmmO for absence of number = "Out of Area"
        ''' </remarks>
        Private Shared Function CreateSDMFMessage(Type As MessageType, Contents As String) As SDMFCallerIDData
            ' Contents are not checked here. The SDMF constructor parses them and records any
            ' problems on the message.
            Return New SDMFCallerIDData(Type, Contents)
        End Function

        ''' <summary>
        ''' Generates a Single Data Message Format message (SDMF)
        ''' </summary>
        ''' <param name="Type">The type of message to generate</param>
        ''' <param name="DateTime">The date and time to send to the caller ID device</param>
        ''' <param name="CallingNumberOrAbsence">Either the calling number or the reason for the absence of calling number</param>
        ''' <remarks>In place of calling number, "P" may be used for "Private number" absence and "O" may be used for "Out of Area" absence</remarks>
        Private Shared Function CreateSDMFMessage(Type As MessageType, DateTime As CallerIDDateTime, CallingNumberOrAbsence As String) As SDMFCallerIDData
            Return New SDMFCallerIDData(Type, DateTime, CallingNumberOrAbsence)
        End Function

        ''' <summary>
        ''' Generates an SDMF message to send the specified calling number.
        ''' </summary>
        ''' <param name="DateTime">The date and time to display for the call</param>
        ''' <param name="Number">The number to display</param>
        Public Shared Function CallingNumberDeliveryMessage(DateTime As CallerIDDateTime, Number As String) As SDMFCallerIDData
            Return CreateSDMFMessage(MessageType.Calling_Number_Delivery, DateTime, Number)
        End Function

        ''' <summary>
        ''' Generates an SDMF message to send a specified reason for an absent calling number.
        ''' </summary>
        ''' <param name="DateTime">The date and time to display for the call</param>
        ''' <param name="Reason">The reason for the absence of a number</param>
        Public Shared Function CallingNumberDeliveryMessage(DateTime As CallerIDDateTime, Reason As ReasonForAbsence) As SDMFCallerIDData
            ' Only the two defined reasons map to a character. Any other value cast into the enum
            ' throws.
            Select Case Reason
                Case ReasonForAbsence.Out_Of_Area
                    Return CallingNumberDeliveryMessage(DateTime, "O")
                Case ReasonForAbsence.Private_Number
                    Return CallingNumberDeliveryMessage(DateTime, "P")
                Case Else
                    Throw New NotSupportedException("Unsupported Reason parameter " & CInt(Reason))
            End Select
        End Function

        ''' <summary>
        ''' The format string gives month, day, 24-hour hour and minute, two digits each, for eight
        ''' characters in all.
        ''' </summary>
        Public Shared Function CallingNumberDeliveryMessage(DateTime As Date, Reason As Char) As SDMFCallerIDData
            Return CallingNumberDeliveryMessage(DateTime.ToString("MMddHHmm"), Reason)
        End Function

        ''' <summary>
        ''' Generates an SDMF message object that contains a calling number delivery message that includes a non-standardly formatted
        '''  time/date stamp.
        ''' </summary>
        ''' <param name="DateTime">The date and time to display for the call. Should follow the format MMDDHHmm or must contain a subset of this format</param>
        ''' <param name="Reason">The reason for the absence of a number</param>
        Public Shared Function CallingNumberDeliveryMessage(DateTime As String, Reason As Char) As SDMFCallerIDData
            ' Any Reason other than 'O' or 'P' is read as a one-character calling number and
            ' flagged as extremely short.
            Return CreateSDMFMessage(MessageType.Calling_Number_Delivery, DateTime & Reason)
        End Function

        ''' <summary>
        ''' Generates an SDMF message object that contains a Message Waiting Indicator that can activate or deactivate the MWI light.
        ''' </summary>
        ''' <param name="Activate">The state to set the MWI light to.</param>
        Public Shared Function SDMF_VMWI_Message(Activate As Boolean) As SDMFCallerIDData
            ' These strings must match what ParseContents checks for, or the message reports a
            ' problem.
            If Activate Then
                Return CreateSDMFMessage(MessageType.SDMF_Visual_Message_Waiting_Indicator, "BBB")
            End If

            Return CreateSDMFMessage(MessageType.SDMF_Visual_Message_Waiting_Indicator, "ooo")
        End Function

#End Region

#Region "Multiple Data Message Format"

        ''' <summary>
        ''' Creates a string parameter
        ''' </summary>
        ''' <param name="Type">The type of string to generate</param>
        ''' <param name="value">The value of the parameter</param>
        Private Shared Function CreateStringParameter(Type As ParameterType, value As String) As MDMFParameter
            ' ParameterType is a Byte enum, so this conversion always fits.
            Return New MDMFParameter(Convert.ToByte(Type), value)
        End Function

        ''' <summary>
        ''' Creates a binary parameter
        ''' </summary>
        ''' <param name="Type">The type of parameter to create</param>
        ''' <param name="value">The value of the parameter as raw bytes</param>
        Private Shared Function CreateBinaryParameter(Type As ParameterType, value As Byte()) As MDMFParameter
            Return New MDMFParameter(Type, value)
        End Function

        'String-Based Parameters
        ''' <summary>
        ''' Generates a Type 1: Date and Time parameter. Contents should follow the form "MMDDHHmm"
        ''' </summary>
        ''' <param name="DateTime">The contents to generate this string with</param>
        Public Overloads Shared Function DateTimeParameter(DateTime As String) As MDMFParameter
            Return CreateStringParameter(ParameterType.Date_And_Time, DateTime)
        End Function

        ''' <summary>
        ''' Creates a Type 1: Date and Time parameter
        ''' </summary>
        ''' <param name="DateTime">The date and time object to output to the file</param>
        Public Overloads Shared Function DateTimeParameter(DateTime As CallerIDDateTime) As MDMFParameter
            ' This uses the same eight-character MMDDHHmm layout as the SDMF date and time.
            Return DateTimeParameter(DateTime.ToString(CallerIDDateTime.Formats.MMDDHHmm))
        End Function

        ''' <summary>
        ''' Creates a Type 2 calling number parameter
        ''' </summary>
        ''' <param name="CallingNumber">The number to send</param>
        Public Shared Function CallingNumberParameter(CallingNumber As String) As MDMFParameter
            Return CreateStringParameter(ParameterType.Calling_Number, CallingNumber)
        End Function

        ''' <summary>
        ''' Creates a Type 3 Dialable Directory Number Parameter
        ''' </summary>
        ''' <param name="Number">The number to output</param>
        Public Shared Function DialableDirectoryNumberParameter(Number As String) As MDMFParameter
            Return CreateStringParameter(ParameterType.Dialable_Directory_Number, Number)
        End Function

        ''' <summary>
        ''' Cretes a Type 4: Reason for Absence of Number parameter
        ''' </summary>
        ''' <param name="Reason">The reason for the absence of a number parameter</param>
        Public Shared Function ReasonForAbsenceOfNumberParameter(Reason As ReasonForAbsence) As MDMFParameter
            ' The reason characters match those used in SDMF messages: O for out of area, P for
            ' private.
            Select Case Reason
                Case ReasonForAbsence.Out_Of_Area
                    Return CreateStringParameter(ParameterType.Reason_For_Number_Absence, "O")
                Case ReasonForAbsence.Private_Number
                    Return CreateStringParameter(ParameterType.Reason_For_Number_Absence, "P")
                Case Else
                    Throw New NotSupportedException("Unsupported reason parameter " & CInt(Reason))
            End Select
        End Function

        ''' <summary>
        ''' Creates a Type 7: Calling Name parameter
        ''' </summary>
        ''' <param name="CallingName">The calling name to send to the calling device</param>
        Public Shared Function CallingNameParameter(CallingName As String) As MDMFParameter
            Return CreateStringParameter(ParameterType.Calling_Name, CallingName)
        End Function

        ''' <summary>
        ''' Creates a Type 8: Reason for Absence of Name parameter
        ''' </summary>
        ''' <param name="Reason">The reason for absence</param>
        Public Shared Function ReasonForAbsenceOfNameParameter(Reason As ReasonForAbsence) As MDMFParameter
            ' The name reason uses the same characters as the number reason; only the parameter
            ' type differs.
            Select Case Reason
                Case ReasonForAbsence.Out_Of_Area
                    Return CreateStringParameter(ParameterType.Reason_For_Name_Absence, "O")
                Case ReasonForAbsence.Private_Number
                    Return CreateStringParameter(ParameterType.Reason_For_Name_Absence, "P")
                Case Else
                    Throw New NotSupportedException("Unsupported reason parameter " & CInt(Reason))
            End Select
        End Function

        ''' <summary>
        ''' Creates a Type 6 call qualifier parameter
        ''' </summary>
        Public Shared Function CallQualifierParameter() As MDMFParameter
            ' The qualifier value is fixed, and this method takes no input.
            Return CreateStringParameter(ParameterType.Call_Qualifier, "L")
        End Function

        ''' <summary>
        ''' Generates a Type 11: Visual Message Waiting Indicator parameter
        ''' </summary>
        ''' <param name="Activate">The activation state of the MWI light</param>
        Public Shared Function VMWI_Parameter(Activate As Boolean) As MDMFParameter
            Dim BinaryContents() As Byte
            ' The parameter is one binary byte: 0xFF for active and 0x00 for inactive.
            If Activate Then
                ReDim BinaryContents(0)
                BinaryContents(0) = &HFF
                Return CreateBinaryParameter(ParameterType.Visual_Message_Waiting_Indicator, BinaryContents)
            End If

            ReDim BinaryContents(0)
            BinaryContents(0) = &H0
            Return CreateBinaryParameter(ParameterType.Visual_Message_Waiting_Indicator, BinaryContents)
        End Function

        Private Shared Function CreateMDMFMessage(Type As MessageType, ParamArray Parameters() As MDMFParameter) As MDMFCallerIDData
            Return New MDMFCallerIDData(Type, Parameters)
        End Function

        ''' <summary>
        ''' Creates a Type 0x80 Call Setup message with a calling name and calling number
        ''' </summary>
        ''' <param name="DateTime">The date ad time to display on the time and date stamp</param>
        ''' <param name="CallingName">The calling name</param>
        ''' <param name="CallingNumber">The calling number</param>
        Public Shared Function CallSetupMessage(DateTime As CallerIDDateTime, CallingName As String, CallingNumber As String) As MDMFCallerIDData
            ' Parameters go in this order: date and time, then name or its absence reason, then
            ' number or its absence reason. Every Call Setup overload keeps this order.
            Dim Params(2) As MDMFParameter
            Params(0) = DateTimeParameter(DateTime)
            Params(1) = CallingNameParameter(CallingName)
            Params(2) = CallingNumberParameter(CallingNumber)

            Return CreateMDMFMessage(MessageType.Call_Setup, Params)
        End Function

        ''' <summary>
        ''' Creates a Type 0x80 Call Setup message with a calling name and calling number
        ''' </summary>
        ''' <param name="DateTime">The date ad time to display on the time and date stamp</param>
        ''' <param name="CallingName">The calling name</param>
        ''' <param name="ResonForNumberAbsence">The reason for the absence of the calling number</param>
        Public Shared Function CallSetupMessage(DateTime As CallerIDDateTime, CallingName As String, ResonForNumberAbsence As ReasonForAbsence) As MDMFCallerIDData
            ' Same order as above, with a number-absence reason in the third position.
            Dim Params(2) As MDMFParameter
            Params(0) = DateTimeParameter(DateTime)
            Params(1) = CallingNameParameter(CallingName)
            Params(2) = ReasonForAbsenceOfNumberParameter(ResonForNumberAbsence)

            Return CreateMDMFMessage(MessageType.Call_Setup, Params)
        End Function

        ''' <summary>
        ''' Creates a Type 0x80 Call Setup message with a calling name and calling number
        ''' </summary>
        ''' <param name="DateTime">The date ad time to display on the time and date stamp</param>
        ''' <param name="ResonForNameAbsence">The reason for the absence of the calling name</param>
        ''' <param name="ResonForNumberAbsence">The reason for the absence of the calling number</param>
        Public Shared Function CallSetupMessage(DateTime As CallerIDDateTime, ResonForNameAbsence As ReasonForAbsence, ResonForNumberAbsence As ReasonForAbsence) As MDMFCallerIDData
            ' Same order as above, with absence reasons in both the second and third positions.
            Dim Params(2) As MDMFParameter
            Params(0) = DateTimeParameter(DateTime)
            Params(1) = ReasonForAbsenceOfNameParameter(ResonForNameAbsence)
            Params(2) = ReasonForAbsenceOfNumberParameter(ResonForNumberAbsence)

            Return CreateMDMFMessage(MessageType.Call_Setup, Params)
        End Function

        ''' <summary>
        ''' Creates a Type 0x80 Call Setup message with a calling name and calling number
        ''' </summary>
        ''' <param name="DateTime">The date ad time to display on the time and date stamp</param>
        ''' <param name="ResonForNameAbsence">The reason for the absence of the calling name</param>
        ''' <param name="CallingNumber">The calling number</param>
        Public Shared Function CallSetupMessage(DateTime As CallerIDDateTime, ResonForNameAbsence As ReasonForAbsence, CallingNumber As String) As MDMFCallerIDData
            ' Same order as above, with a name-absence reason second and a calling number third.
            Dim Params(2) As MDMFParameter
            Params(0) = DateTimeParameter(DateTime)
            Params(1) = ReasonForAbsenceOfNameParameter(ResonForNameAbsence)
            Params(2) = CallingNumberParameter(CallingNumber)

            Return CreateMDMFMessage(MessageType.Call_Setup, Params)
        End Function

        ''' <summary>
        ''' Creates a Type 0x82 Message Waiting Indicator Message
        ''' </summary>
        ''' <param name="Activate">The status of the message waiting indicator light</param>
        Public Shared Function MDMF_VMWI_Message(Activate As Boolean) As MDMFCallerIDData
            ' This message carries only the single VMWI parameter, with no date or time.
            Dim Params(0) As MDMFParameter
            Params(0) = VMWI_Parameter(Activate)

            Return CreateMDMFMessage(MessageType.MDMF_Message_Waiting_Indicator, Params)
        End Function

#End Region

        ''' <summary>
        ''' The values are the message type bytes themselves: 128 and 130 are 0x80 and 0x82. SDMF
        ''' parsing accepts only 4 and 6.
        ''' </summary>
        Public Enum MessageType As Byte
            Calling_Number_Delivery = 4
            SDMF_Visual_Message_Waiting_Indicator = 6
            Call_Setup = 128
            MDMF_Message_Waiting_Indicator = 130
        End Enum

        ''' <summary>
        ''' The values are parameter type codes, not positions, so Call_Qualifier is 6 even though
        ''' it is listed after 8.
        ''' </summary>
        Public Enum ParameterType As Byte
            Date_And_Time = 1
            Calling_Number = 2
            Dialable_Directory_Number = 3
            Reason_For_Number_Absence = 4
            Calling_Name = 7
            Reason_For_Name_Absence = 8
            Call_Qualifier = 6
            Visual_Message_Waiting_Indicator = 11
        End Enum

        ''' <summary>
        ''' Only these two reasons exist, and the factories throw on any other value.
        ''' </summary>
        Public Enum ReasonForAbsence As Integer
            Private_Number = 0
            Out_Of_Area = 1
        End Enum
    End Class
End Namespace
