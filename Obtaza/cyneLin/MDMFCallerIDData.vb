Namespace cyneLin

    ''' <summary>
    ''' Multiple-data-message caller ID: a type byte, a body length byte, a run of type/length/data
    ''' parameters, then one checksum byte. The parameter list and the byte buffer describe the same
    ''' message and are kept in step by RegenerateBytePattern and Reparse.
    ''' </summary>
    Public Class MDMFCallerIDData
        Inherits FSKCallerIDData

#Region "Data integrity code"

        Public Sub New(ByVal MessageType As Byte, ByVal CheckSum As ChecksumCalculator, ByVal MessageParameters() As MDMFParameter)
            MyBase.New(CheckSum)
            ' Held True while the bytes are assembled in pieces, and cleared only after the
            ' pattern is complete and checked.
            InhibitChanges = True
            'Make MessageType (can't reval messagelength)
            Me.MessageType = MessageType

            'Define parameters (can't reval messagelength)
            If MessageParameters IsNot Nothing AndAlso MessageParameters.Length > 0 Then
                ' Nothing or an empty array leaves no parameters. The result then has too few
                ' bytes for ParseData and is marked invalid.
                _Parameters.AddRange(MessageParameters)
            End If

            'Revalc the message length and do it again
            RecalcualteMessageLength()
            ' The length and checksum depend on every parameter, so the bytes are built only once
            ' the full list is in place.
            RegenerateBytePattern()

            'Double check the data format is OK
            _IsFormatValid = ParseData(GetBytes, _Problems)
            InhibitChanges = False
        End Sub

        ''' <summary>Use default checksum calculator</summary>
        Public Sub New(ByVal MessageType As Byte, ByVal ParamArray MessageParameters() As MDMFParameter)
            Me.New(MessageType, New InvertedModulusChecksumCalculator, MessageParameters)
        End Sub

        'Parse MDMF data
        Private Sub New(ByVal Data() As Byte)
            'Default checksum calculator
            MyBase.New(New InvertedModulusChecksumCalculator)
            InhibitChanges = True
            'Store the raw data
            Add(Data)

            'Double check the data format is OK
            _IsFormatValid = ParseData(Data, _Problems, 0, _Parameters)
            InhibitChanges = False
        End Sub

#End Region

        Private _IsFormatValid As Boolean = False
        Public Overrides ReadOnly Property IsFormatValid() As Boolean
            Get
                Return _IsFormatValid
            End Get
        End Property

        Private ReadOnly _Parameters As New List(Of MDMFParameter)

        ''' <summary>Gets a string that names this type of caller ID data.</summary>
        Public Overrides ReadOnly Property Name() As String
            Get
                For Each Type As ETSI.MessageType In System.Enum.GetValues(GetType(ETSI.MessageType))
                    If Me.MessageType = Type Then
                        ' ETSI names are tried before TIA ones, so a value in both lists takes the
                        ' ETSI name. Underscores become spaces, e.g. Call_Setup shows as "Call
                        ' Setup".
                        Return [Enum].GetName(GetType(ETSI.MessageType), Type).Replace("_"c, " "c)
                    End If
                Next
                For Each Type As TIA.MessageType In System.Enum.GetValues(GetType(TIA.MessageType))
                    If Me.MessageType = Type Then
                        Return [Enum].GetName(GetType(TIA.MessageType), Type).Replace("_"c, " "c)
                    End If
                Next
                ' Unknown types still get a name that shows the raw type value.
                Return "CallerID (Type " & MessageType & ")"
            End Get
        End Property

        ''' <summary>Provides the MDMF'ness to the ToString method once moved into the base class.</summary>
        Protected Overrides Function GetExtraDisplayInfo() As String
            ' Always non-empty, so the base ToString always adds brackets for MDMF messages.
            Return "MDMF " & MyBase.GetExtraDisplayInfo
        End Function

        Public Overrides ReadOnly Property ContainsCallingNumber() As Boolean
            Get
                For Each P As MDMFParameter In _Parameters
                    Select Case P.ParameterType
                        Case CByte(ETSI.ParameterType.Calling_Line_Identity)
                            Return True
                    End Select
                Next
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property CallingNumber() As String
            Get
                ' The first Calling_Line_Identity parameter is used and later ones are ignored.
                ' Returns an empty string, not Nothing, when none is present.
                For Each P As MDMFParameter In _Parameters
                    Select Case P.ParameterType
                        Case CByte(ETSI.ParameterType.Calling_Line_Identity)
                            Return P.GetString
                    End Select
                Next
                Return ""
            End Get
        End Property

        Public Overrides ReadOnly Property ContainsDateTime() As Boolean
            Get
                For Each P As MDMFParameter In _Parameters
                    Select Case P.ParameterType
                        Case CByte(ETSI.ParameterType.Date_Time)
                            Return True
                    End Select
                Next
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property DateTime() As CallerIDDateTime
            Get
                For Each P As MDMFParameter In _Parameters
                    Select Case P.ParameterType
                        Case CByte(ETSI.ParameterType.Date_Time)
                            ' Only the first Date_Time parameter is used, read as MMDDHHmm.
                            ' Nothing is returned when none is present.
                            Return CallerIDDateTime.Parse(P.GetString, CallerIDDateTime.Formats.MMDDHHmm)
                    End Select
                Next
                Return Nothing
            End Get
        End Property

        Public Overrides ReadOnly Property ContainsCallingName() As Boolean
            Get
                For Each P As MDMFParameter In _Parameters
                    Select Case P.ParameterType
                        Case CByte(ETSI.ParameterType.Calling_Party_Name)
                            Return True
                    End Select
                Next
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property CallingName() As String
            Get
                For Each P As MDMFParameter In _Parameters
                    Select Case P.ParameterType
                        Case CByte(ETSI.ParameterType.Calling_Party_Name)
                            Return P.GetString
                    End Select
                Next
                Return ""
            End Get
        End Property

        Protected Overrides Sub RegenerateBytePattern()
            InhibitChanges = True
            ' Byte 0 is saved first because Clear empties the buffer that the MessageType getter
            ' reads.
            Dim TempMessageType As Byte = MessageType
            Clear()

            Add(TempMessageType)
            ' The length is recomputed from the parameter list, not taken from the old byte 1.
            Add(RecalcualteMessageLength())
            If _Parameters IsNot Nothing Then
                For I As Integer = 0 To _Parameters.Count - 1
                    _Parameters(I).AppendBytePattern(Me)
                Next
            End If
            ' The checksum goes last, after all parameter bytes, which is where ParseData looks
            ' for it.
            If Checksum IsNot Nothing Then Add(Checksum.Value)
            InhibitChanges = False
        End Sub

        Protected Overrides Function RecalcualteMessageLength() As Byte
            'Recalculate length
            Dim TempLength As Integer = 0
            If _Parameters IsNot Nothing Then
                For I As Integer = 0 To _Parameters.Count - 1
                    TempLength += _Parameters(I).EncodedLength
                Next
            End If
            ' The length field is one byte, so the total is capped. Three parameters of 100 data
            ' bytes each encode to 306 and report 255.
            If TempLength > 255 Then TempLength = 255
            Return Convert.ToByte(TempLength)
        End Function

#Region "Manipulating parameters"

        ''' <summary>The number of parameters in the message. Zero if none.</summary>
        Public ReadOnly Property ParameterCount() As Integer
            Get
                Return _Parameters.Count
            End Get
        End Property

        ''' <summary>Replaces the parameter at the given index.</summary>
        Public Sub SetParameter(ByVal Index As Integer, ByVal Value As MDMFParameter)
            ' Every change goes through RegenerateBytePattern, which rewrites type, length,
            ' parameters and checksum together.
            _Parameters(Index) = Value
            RecalcualteMessageLength()
            RegenerateBytePattern()
        End Sub

        ''' <summary>Gets a specific parameter from the message. Throws if there is no parameter at the index.</summary>
        Public Function GetParameter(ByVal index As Integer) As MDMFParameter
            Return _Parameters(index)
        End Function

        ''' <summary>Allows individual parameters in the message to be removed completely. Throws if index is out of range</summary>
        Public Function RemoveParameter(ByVal Index As Integer) As MDMFParameter
            With _Parameters
                ' This throws IndexOutOfRangeException itself rather than relying on the list's
                ' own exception.
                If Index < 0 Or Index >= .Count Then Throw New IndexOutOfRangeException
                'Get the parameter to be removed to return to caller
                Dim Result As MDMFParameter = .Item(Index)
                .RemoveAt(Index)
                RecalcualteMessageLength()
                RegenerateBytePattern()
                Return Result
            End With
        End Function

        Public Sub InsertParameter(ByVal Index As Integer, ByVal Parameter As MDMFParameter)
            ' Index may equal ParameterCount, which appends the parameter.
            _Parameters.Insert(Index, Parameter)
            RecalcualteMessageLength()
            RegenerateBytePattern()
        End Sub

#End Region

        Protected Overrides Sub Reparse()
            ' Rebuilds the parameter list from the current bytes. OnBytesChanged has already
            ' cleared Problems before this runs.
            _IsFormatValid = ParseData(GetBytes, _Problems, 0, _Parameters)
        End Sub

        ''' <summary>
        ''' Parse MDMF message data.
        ''' </summary>
        ''' <param name="Data"></param>
        ''' <param name="Problems"></param>
        ''' <param name="MsgType">The type of message</param>
        ''' <param name="Parameters">Receives the parsed parameters</param>
        ''' <returns>True for success</returns>
        Private Shared Function ParseData(ByVal Data() As Byte, ByRef Problems As List(Of FSKDataProblem), Optional ByRef MsgType As Byte = 0, Optional ByRef Parameters As List(Of MDMFParameter) = Nothing) As Boolean
            'Clear parameter outputs
            MsgType = 0
            If Parameters Is Nothing Then
                Parameters = New List(Of MDMFParameter)
            End If
            Parameters.Clear()

            ' More than 3 bytes are required, so type, length and checksum alone are rejected.
            If Data Is Nothing OrElse Data.Length <= 3 Then
                Problems.Add(New FSKDataInvalidFormat("Not enough bytes for MDMF message format"))
                Return False
            End If

            'Retrieve, check and remove the message header
            MsgType = Data(0)
            ' From here on the function returns True even when problems are recorded. Callers must
            ' read Problems to see checksum and length errors.
            Dim ExpectedLength As Byte = Data(1)

            'Ignore the 2 typebyte/lengthbyte fields and the single checksumbyte
            Dim ExpectedByteCount As Integer = ExpectedLength + 3
            Dim EndOfMessageBody As Integer = ExpectedLength 'The position in the array that would hold the checksum byte ("Data(EndOfMessageBody)"

            If Data.Length > ExpectedByteCount Then
                ' Extra bytes are only a minor problem, and the parameter loop below stops before
                ' them.
                Problems.Add(New FSKDataMinorProblem(Data.Length - ExpectedByteCount & " trailing bytes after message"))
            ElseIf Data.Length < ExpectedByteCount Then
                'When the byte data is less than expected, this usually means a repeat of that truncated message follows.
                Problems.Add(New FSKDataInvalidFormat("Truncated message detected." & ExpectedByteCount - Data.Length & " bytes are missing according to the SDMF message length"))
                EndOfMessageBody = Data.Length - 2
            End If

            ' The checksum is verified only when the whole declared message is present, so a
            ' truncated message gets no checksum problem.
            If Data.Length >= ExpectedByteCount Then
                'If we have enough data to check the checksum, do it now
                Dim ActualChecksum As New InvertedModulusChecksumCalculator
                ' Covers indices 0 to ExpectedByteCount-2: the type, length and body bytes, but
                ' not the checksum byte itself.
                For I As Integer = 0 To ExpectedByteCount - 2
                    ActualChecksum.Add(Data(I))
                Next
                Dim ComputedChecksum As Byte = ActualChecksum.Value(0)
                Dim ActualChecksumByte As Byte = Data(ExpectedByteCount - 1)
                If ComputedChecksum <> ActualChecksumByte Then
                    Problems.Add(New FSKDataInvalidFormat("Message checksum is incorrect. Expected " & Hex(ComputedChecksum) & " but message contains " & Hex(ActualChecksumByte)))
                End If
            End If

            'MDMF messages start with the MsgType at 0 and length at 1, so message data starts at Position=2
            'In MDMF messages, a parameter merely consists of a Type, Length, Data
            Dim PosInData As Integer = 2
            Dim BytesLeftInMessage As Integer

            ' The checksum byte (or the last byte of a truncated message) and anything after it
            ' are never read as parameter data.
            Dim ChecksumPos As Integer = Math.Min(Data.Length, ExpectedByteCount) - 1
            While PosInData < ChecksumPos
                'Retrieving the type and length will increment the Position counter
                BytesLeftInMessage = ChecksumPos - PosInData  'evaluate this on every loop, its value changes
                If Data.Length < 2 Then
                    Problems.Add(New FSKDataInvalidFormat("Not enough message data to decode type and length of parameter " & Parameters.Count + 1))
                    Exit While
                End If
                Dim ParameterType As Byte = Data(PosInData)
                Dim ParameterLength As Byte = Data(PosInData + 1)
                PosInData += 2
                ' The count of bytes left excludes that final checksum byte. Example: in 13 bytes,
                ' with a parameter header at 2 and 3, 13-4-1=8 bytes remain for its data.
                BytesLeftInMessage = ChecksumPos - PosInData 'evaluate this on every loop, its value changes

                ' A parameter longer than what remains ends parsing. Parameters already read are
                ' kept.
                If ParameterLength > BytesLeftInMessage Then
                    Problems.Add(New FSKDataInvalidFormat("Unexpected end of message truncated parameter " & Parameters.Count + 1))
                    Exit While
                End If

                ' The parameter data is copied out, so later changes to Data do not alter the
                ' parameter.
                Parameters.Add(MDMFParameter.Parse(ParameterType, Data, PosInData, ParameterLength))
                PosInData += ParameterLength
            End While

            'OK, we got to the end without running out of "functioning" data
            Return True
        End Function

        ''' <summary>Attempts to parse an MDMF formatted message from the given data.</summary>
        Friend Shared Overloads Function Parse(ByVal Data() As Byte) As MDMFCallerIDData
            ' Always returns an object. Whether the bytes were usable is given by IsFormatValid
            ' and Problems.
            Return New MDMFCallerIDData(Data)
        End Function

    End Class

End Namespace
