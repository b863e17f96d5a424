' Builds the bit sequence for an FSK caller-ID transmission and holds the month, day and time
' value used in caller-ID messages. FSKCallerIDTransmission keeps a message and its framing
' counts. The constructor and every framing setter call RegenerateBitPattern, which runs either a
' supplied encoder delegate or GenerateDefaultBitPattern to rebuild the inherited BitPattern from
' scratch. CallerIDDateTime stores five integer fields and formats them in three layouts. Its
' Parse turns a digit string back into an instance and records format problems on the result
' instead of throwing; callers read them through GetProblems.
Imports System.Globalization
Imports Obtaza.aiLibrary

Namespace cyneLin
    Public Class FSKCallerIDTransmission
        Inherits FSKTransmission

        ''' <summary>
        ''' Message bytes, assigned once in the constructor after the null check, so the getter
        ''' never returns Nothing.
        ''' </summary>
        Private _Data As BytePattern
        Private _CSBits As Integer = 0
        ''' <summary>
        ''' These initial values are replaced in the constructor, because both constructors end in
        ''' the one that assigns every counter from its arguments.
        ''' </summary>
        Private _MarkBits As Integer = 180
        Private _MarkOutBits As Integer = 2
        Private _Stopbits As Integer = 1
        ''' <summary>
        ''' Replaced by the constructor argument. When that argument is Nothing,
        ''' RegenerateBitPattern calls GenerateDefaultBitPattern directly, so the result is the same
        ''' as this initializer.
        ''' </summary>
        Private _BitPatternEncoder As BitPatternEncoderDelegate = AddressOf GenerateDefaultBitPattern

        ''' <summary>
        ''' Convenience overload that passes Nothing as the encoder, which selects the default bit
        ''' layout.
        ''' </summary>
        Public Sub New(Message As BytePattern, _
                       ChannelSeizureBits As Integer, _
                       MarkBits As Integer, _
                       Stopbits As Integer, _
                       MarkOutBits As Integer, _
                       PhysicalSettings As FSKPhysicalSettings)

            Me.New(Message, ChannelSeizureBits, MarkBits, Stopbits, MarkOutBits, _
                   PhysicalSettings, Nothing)

        End Sub
        Public Sub New(Message As BytePattern, _
                       ChannelSeizureBits As Integer, _
                       MarkBits As Integer, _
                       Stopbits As Integer, _
                       MarkOutBits As Integer, _
                       PhysicalSettings As FSKPhysicalSettings, _
                       PatternEncoder As BitPatternEncoderDelegate)

            ' The base is built first so that BitPattern exists before RegenerateBitPattern writes
            ' into it.
            MyBase.New(PhysicalSettings)

            ' A missing message is rejected before any field is set or any pattern is built.
            If Message Is Nothing Then Throw New NullReferenceException
            _Data = Message
            _CSBits = ChannelSeizureBits
            _Stopbits = Stopbits
            _MarkBits = MarkBits
            _Stopbits = Stopbits
            _MarkOutBits = MarkOutBits

            _BitPatternEncoder = PatternEncoder
            ' Runs only after every field is assigned, because the encoder reads the values back
            ' through the public properties.
            RegenerateBitPattern()

        End Sub

        Public ReadOnly Property Message As BytePattern
            Get
                Return _Data
            End Get
        End Property
        ''' <summary>
        ''' Each setter rebuilds the whole pattern, so setting four properties in a row rebuilds it
        ''' four times.
        ''' </summary>
        Public Property StopBits As Integer
            Get
                Return _Stopbits
            End Get
            Set(value As Integer)
                _Stopbits = value
                RegenerateBitPattern()
            End Set
        End Property
        Public Property ChannelSeizureBits As Integer
            Get
                Return _CSBits
            End Get
            Set(value As Integer)
                _CSBits = value
                RegenerateBitPattern()
            End Set
        End Property
        Public Property MarkBits As Integer
            Get
                Return _MarkBits
            End Get
            Set(value As Integer)
                _MarkBits = value
                RegenerateBitPattern()
            End Set
        End Property
        Public Property MarkOutBits As Integer
            Get
                Return _MarkOutBits
            End Get
            Set(value As Integer)
                _MarkOutBits = value
                RegenerateBitPattern()
            End Set
        End Property

        ''' <summary>
        ''' The encoder receives the instance itself, so it can read the framing properties and
        ''' write into BitPattern. Overridable lets a subclass change how the encoder is chosen.
        ''' </summary>
        Public Overridable Sub RegenerateBitPattern()

            If _BitPatternEncoder IsNot Nothing Then
                _BitPatternEncoder(Me)
            Else
                GenerateDefaultBitPattern(Me)
            End If

        End Sub

        ''' <summary>
        ''' Layout: ChannelSeizureBits alternating bits, then MarkBits set bits, then each message
        ''' byte framed as one cleared start bit, eight data bits least significant first and
        ''' StopBits set bits, then MarkOutBits set bits. Example: a 2-byte message with 300
        ''' seizure, 180 mark, 1 stop and 2 mark-out bits gives 300 + 180 + 2×(1+8+1) + 2 = 502
        ''' bits.
        ''' </summary>
        Public Shared Sub GenerateDefaultBitPattern(ByVal Transmission As FSKCallerIDTransmission)


            Dim Pattern = Transmission.BitPattern
            ' Clearing first keeps each regeneration from appending to the previous pattern.
            Pattern.Clear()

            Pattern.AddAlternatingBits(Transmission.ChannelSeizureBits, True)
            Pattern.AddSetBits(Transmission.MarkBits)

            ' With an empty message this loop does not run, and the pattern holds only the
            ' seizure, mark and mark-out bits.
            For b = 0 To Transmission.Message.ByteCount - 1

                'Start bit
                Pattern.AddClearedBits(1)

                'Byte
                Pattern.AddByte_LSBFirst(Transmission.Message.GetByte(b))

                'Stop bit
                Pattern.AddSetBits(Transmission.StopBits)

            Next

            ' Trailing set bits follow the last byte's stop bits.
            Pattern.AddSetBits(Transmission.MarkOutBits)

        End Sub

        ''' <summary>
        ''' A custom encoder replaces the default entirely. RegenerateBitPattern does nothing else,
        ''' so the encoder must clear and fill BitPattern itself.
        ''' </summary>
        Public Delegate Sub BitPatternEncoderDelegate(ByVal Transmission As FSKCallerIDTransmission)

    End Class


    ''' <summary>
    ''' Holds a date and time with no year. Values are not range-checked when stored, so Parse can
    ''' yield, for example, month 0.
    ''' </summary>
    Public Class CallerIDDateTime

        Sub New(Month As Integer, Day As Integer, Hour As Integer, Minute As Integer, Second As Integer)
            _Month = Month : _Day = Day : _Hour = Hour : _Minute = Minute : _Second = Second
        End Sub
        Sub New(Month As Integer, Day As Integer, Hour As Integer, Minute As Integer)
            Me.New(Month, Day, Hour, Minute, 0)
        End Sub

        Private _Month As Integer = 0
        Private _Day As Integer = 0
        Private _Hour As Integer = 0
        Private _Minute As Integer = 0
        Private _Second As Integer = 0
        ''' <summary>
        ''' Empty for instances built directly. Parse replaces it with the list of problems it
        ''' found.
        ''' </summary>
        Private _ParseErrors As New List(Of FSKDataProblem)

        Public ReadOnly Property Month As Integer
            Get
                Return _Month
            End Get
        End Property
        Public ReadOnly Property Day As Integer
            Get
                Return _Day
            End Get
        End Property
        Public ReadOnly Property Hour As Integer
            Get
                Return _Hour
            End Get
        End Property
        Public ReadOnly Property Minute As Integer
            Get
                Return _Minute
            End Get
        End Property
        Public ReadOnly Property Second As Integer
            Get
                Return _Second
            End Get
        End Property

        Overrides Function ToString() As String

            Return ToString(Formats.Month_Day_Time)

        End Function
        Overloads Function ToString(Format As Formats) As String

            Select Case Format

                Case Formats.Month_Day_Time
                    'MMM dd h:mm tt
                    Dim dt As New DateTime(DateAndTime.Now.Year, _Month, _Day, _Hour, _Minute, _Second)
                    ' Uses the current culture, since none is passed. Example: month 3, day 5,
                    ' 14:07 gives "Mar 05 2:07 PM" under an English culture.
                    Return dt.ToString("MMM dd h:mm tt")

                Case Formats.MMDDHHmm
                    ' Example: 3, 5, 14, 7 gives "03051407". A value above 99 produces more than
                    ' two digits and shifts the later fields.
                    Return _Month.ToString("00") & _Day.ToString("00") & _
                           _Hour.ToString("00") & _Minute.ToString("00")

                Case Formats.MMDDHHmmss
                    ' Appends two-digit seconds, so 9 seconds turns "03051407" into "0305140709".
                    Return ToString(Formats.MMDDHHmm) & _Second.ToString("00")

                ' Any enum value not listed falls back to the Month_Day_Time layout through the
                ' parameterless overload.
                Case Else
                    Return ToString()

            End Select

        End Function

        Function GetProblems() As List(Of FSKDataProblem)
            Return _ParseErrors
        End Function

        Public Enum Formats
            Month_Day_Time = 0
            MMDDHHmm = 1
            MMDDHHmmss = 2
        End Enum

        ''' <summary>
        ''' Takes a snapshot of the local clock and keeps month through second; the year is dropped.
        ''' </summary>
        Public Shared Function [Now]() As CallerIDDateTime

            With DateTime.Now
                Return New CallerIDDateTime(.Month, .Day, .Hour, .Minute, .Second)
            End With

        End Function
        ''' <summary>
        ''' Reads fixed two-digit fields at offsets 0, 2, 4 and 6, plus 8 for seconds. A field is
        ''' parsed only when the string reaches its end, so missing fields stay 0. A field that
        ''' fails to parse records a problem and also stays 0. For Month_Day_Time nothing is parsed,
        ''' all fields are 0 and no problem is recorded.
        ''' </summary>
        Friend Shared Function Parse(Value As String, ExpectedFormat As Formats) As CallerIDDateTime

            If Value Is Nothing Then Throw New NullReferenceException
            Dim Month As Integer = 0
            Dim Day As Integer = 0
            Dim Hour As Integer = 0
            Dim Minute As Integer = 0
            Dim Second As Integer = 0
            Dim Problems As New List(Of FSKDataProblem)

            Select Case ExpectedFormat
                Case Formats.MMDDHHmm, Formats.MMDDHHmmss

                    Try
                        ' With the invariant culture and default Integer style, a leading sign or
                        ' surrounding spaces are accepted, so "-1" parses as month -1.
                        If Value.Length >= 2 Then Month = Integer.Parse(Value.Substring(0, 2), CultureInfo.InvariantCulture)
                    Catch ex As Exception
                        Problems.Add(New FSKDataInvalidFormat("Date/Time month field '" & Value.Substring(0, 2) & "' is invalid."))
                    End Try
                    Try
                        If Value.Length >= 4 Then Day = Integer.Parse(Value.Substring(2, 2), CultureInfo.InvariantCulture)
                    Catch ex As Exception
                        Problems.Add(New FSKDataInvalidFormat("Date/Time day field '" & Value.Substring(2, 2) & "' is invalid."))
                    End Try
                    Try
                        If Value.Length >= 6 Then Hour = Integer.Parse(Value.Substring(4, 2), CultureInfo.InvariantCulture)
                    Catch ex As Exception
                        Problems.Add(New FSKDataInvalidFormat("Date/Time hour field '" & Value.Substring(4, 2) & "' is invalid."))
                    End Try
                    Try
                        If Value.Length >= 8 Then Minute = Integer.Parse(Value.Substring(6, 2), CultureInfo.InvariantCulture)
                    Catch ex As Exception
                        Problems.Add(New FSKDataInvalidFormat("Date/Time minute field '" & Value.Substring(6, 2) & "' is invalid."))
                    End Try

            End Select
            ' Seconds are handled outside the first Select, so only MMDDHHmmss reads offset 8.
            If ExpectedFormat = Formats.MMDDHHmmss Then
                Try
                    If Value.Length >= 10 Then Second = Integer.Parse(Value.Substring(8, 2), CultureInfo.InvariantCulture)
                Catch ex As Exception
                    Problems.Add(New FSKDataInvalidFormat("Date/Time second field '" & Value.Substring(8, 2) & "' is invalid."))
                End Try
            End If

            ' Truncation is reported as its own problem. Example: "030514" as MMDDHHmm gives month
            ' 3, day 5, hour 14, minute 0, plus one problem saying 6 characters.
            Select Case ExpectedFormat
                Case Formats.MMDDHHmm
                    If Value.Length < 8 Then
                        Problems.Add(New FSKDataInvalidFormat("Date/Time field is truncated to " & Value.Length & " characters. A minimum of 8 characters are required for this format"))
                    End If
                Case Formats.MMDDHHmmss
                    If Value.Length < 10 Then
                        Problems.Add(New FSKDataInvalidFormat("Date/Time field is truncated to " & Value.Length & " characters. A minimum of 10 characters are required for this format"))
                    End If
            End Select


            'Create the return and return it
            Dim Result As New CallerIDDateTime(Month, Day, Hour, Minute, Second)
            ' Callers check GetProblems to tell a zero that was parsed from a zero that was
            ' missing or invalid.
            Result._ParseErrors = Problems
            Return Result

        End Function



    End Class

End Namespace
