Namespace cyneLin.HAL
    ''' <summary>
    ''' Passes an empty message. Each subclass supplies its text by overriding Message.
    ''' </summary>
    Friend MustInherit Class HALException
        Inherits CommunicationException
        Public Sub New()
            MyBase.New("", Nothing, ExceptionSeverity.Critical)
        End Sub
    End Class


#Region " Response Processing Errors "


    Friend Class HuhException
        Inherits HALException
        Friend Sub New()
            MyBase.New()
        End Sub
        Public Overrides ReadOnly Property Message() As String
            Get
                ' Fixed text. No error number comes with this response.
                Return "HUH? response detected from bootloader"
            End Get
        End Property
    End Class

    Friend Class ErrException
        Inherits HALException
        Public ReadOnly Number As Integer = Nothing
        Public Sub New(ByVal ErrNumber As Integer)
            MyBase.New()
            Me.Number = ErrNumber
        End Sub
        Public Overrides ReadOnly Property Message() As String
            Get
                Return "Err=" & Number
            End Get
        End Property
        ''' <summary>
        ''' Maps a device Err number to a subclass by range. For example, 1005 gives VTPException
        ''' and 130042 gives HOPException. Numbers outside the ranges stay a plain ErrException.
        ''' </summary>
        Public Shared Function Create(ByVal Number As Integer) As ErrException
            Select Case Number
                Case 100 To 199 : Return New HalCommandException(Number)
                Case 500 To 599 : Return New HalReferenceException(Number)
                Case 1000 To 1999 : Return New VTPException(Number)
                Case 120000 To 189999 : Return New HOPException(Number)
                Case Else : Return New ErrException(Number)
            End Select
        End Function
    End Class

    Friend Class HOPException
        Inherits ErrException
        Public Sub New(ByVal ErrNumber As Integer)
            MyBase.New(ErrNumber)
        End Sub
        ''' <summary>
        ''' The last four digits name the property, so 130042 gives property 42.
        ''' </summary>
        Public ReadOnly Property PropertyNumber() As Integer
            Get
                Return Me.Number Mod 10000
            End Get
        End Property
        Public Overrides ReadOnly Property Message() As String
            Get
                ' The leading digits give the category, so 130042 / 10000 gives 13, a type
                ' mismatch on set. Categories with no case, such as 14, fall to the unknown
                ' message with the full number.
                Select Case Int(Me.Number / 10000)
                    Case 10 : Return "Invalid HOP number " & PropertyNumber & " in set command"
                    Case 12 : Return "Cannot write to readonly HOP property " & PropertyNumber
                    Case 13 : Return "Data type mismatch when setting HOP property " & PropertyNumber
                    Case 15 : Return "Invalid HOP number " & PropertyNumber & " in get command"
                    Case 17 : Return "Cannot read from writeonly HOP property " & PropertyNumber
                    Case 18 : Return "Data type mismatch when getting HOP property " & PropertyNumber
                    Case Else : Return "Unknown HOP property error " & Me.Number
                End Select
            End Get
        End Property
        ''' <summary>
        ''' These values are the category (Number / 10000), not the full error number.
        ''' </summary>
        Public Enum ErrCode As Integer
            SetInvalidHopNumber = 10
            SetReadonly = 12
            SetDataMismatch = 13
            GetInvalidHopNumber = 15
            GetWriteonly = 17
            GetDataMismatch = 18
        End Enum
    End Class

    Friend Class VTPException
        Inherits ErrException
        Public Sub New(ByVal ErrNumber As Integer)
            MyBase.New(ErrNumber)
        End Sub
        Public Overrides ReadOnly Property Message() As String
            Get
                ' Unlisted codes still report their number so they can be traced.
                Select Case Me.Number
                    Case 1000 : Return "Program counter exceed program length (no program end command detected)"
                    Case 1001 : Return "Unknown program command or bad command syntax"
                    Case 1002 : Return "Reference data type mismatch.  Using string where numeric is needed, or using numeric where string is needed."
                    Case 1003 : Return "Specified label is an illegal value"
                    Case 1004 : Return "Can’t find the specified label in the program"
                    Case 1005 : Return "VTP stack underflow (no data to pop)"
                    Case 1006 : Return "VTP stack overflow (no room to push)"
                    Case 1007 : Return "Data type mismatch with data popped from stack"
                    Case 1008 : Return "Bad return program address popped from the stack"
                    Case 1009 : Return "Illegal VTP number specified with task control commands"
                    Case 1010 : Return "Invalid interrupt mask defined with EW command."
                    Case 1011 : Return "Invalid reference specified"
                    Case 1012 : Return "Bad operand value specified."
                    Case Else : Return "Uknown VTP error [" & Me.Number & "]"
                End Select
            End Get
        End Property
        ''' <summary>
        ''' Unlike HOPException.ErrCode, these values are the full error numbers.
        ''' </summary>
        Public Enum ErrCode As Integer
            ProgramCounterOverrun = 1000
            UknownProgramCommand = 1001
            ReferenceDataTypeMismatch = 1002
            IllegalLabel = 1003
            LabelNotFound = 1004
            StackUnderflow = 1005
            StackOverflow = 1006
            StackDataMismatch = 1007
            StackBadReturnAddress = 1008
            IllegalVTPNumberSpecified = 1009
            InvalidInterruptMask = 1010
            InvalidReference = 1011
            BadOperandValue = 1012
        End Enum
    End Class

    Friend Class HalReferenceException
        Inherits ErrException
        Public Sub New(ByVal ErrNumber As Integer)
            MyBase.New(ErrNumber)
        End Sub
        Public Overrides ReadOnly Property Message() As String
            Get
                Select Case Me.Number
                    Case 501 : Return "Invalid reference location (must be either H,G,V, or I)"
                    Case 502 : Return "Invalid reference data type specified"
                    Case 503 : Return "Invalid encoded reference (internal reference coding error)"
                    Case 504 : Return "Invalid global/local data register location specified"
                    Case 505 : Return "Invalid VTP register number of data type mismatch"
                    Case Else : Return "Unknown HAL reference exception " & Me.Number
                End Select
            End Get
        End Property
        ''' <summary>
        ''' Values are full error numbers in the 500 range.
        ''' </summary>
        Public Enum ErrCode As Integer
            InvalidReferenceLocation = 501
            InvalidReferenceDataType = 502
            InvalidEncodedReference = 503
            InvalidDataRegisterLocation = 504
            InvalidVTPNumber = 505
        End Enum
    End Class

    Friend Class HalCommandException
        Inherits ErrException
        Public Sub New(ByVal ErrNumber As Integer)
            MyBase.New(ErrNumber)
        End Sub
        Public Overrides ReadOnly Property Message() As String
            Get
                Select Case Me.Number
                    Case 100 : Return "Unknown command"
                    Case 101 : Return "Can’t find the '=' with the '>' (set) command"
                    Case 102 : Return "No value specified with the '>' (set) command"
                    Case 110 : Return "Invalid sector specified with the flash commands"
                    Case 111 : Return "Invalid address specified with the flash commands"
                    Case 112 : Return "Invalid byte count specified with the flash commands"
                    Case 113 : Return "No '|' character found with the flash commands"
                    Case 114 : Return "Invalid data with the flash write command"
                    Case 115 : Return "Flash device program fail with flash save command"
                    Case 116 : Return "Flash device erase fail with flash erase command"
                    Case 120 : Return "Bad VTP number specified with program commands"
                    Case 121 : Return "Invalid VTP program start command format"
                    Case 122 : Return "Can’t find file or invalid memory program run command"
                    Case Else : Return "Unknown command error [" & Me.Number & "]"
                End Select
            End Get
        End Property
        ''' <summary>
        ''' Values are full error numbers in the 100 range.
        ''' </summary>
        Public Enum ErrCode As Integer
            CommandUnknown = 100
            CommandSetNoEquals = 101
            CommandSetNoValue = 102
            CommandFlashBadSector = 110
            CommandFlashBadAddress = 111
            CommandFlashBadByteCount = 112
            CommandFlashNoPipe = 113
            CommandFlashBadData = 114
            CommandFlashFailSave = 115
            CommandFlashFailErase = 116
            CommandVTPBadNumber = 120
            CommandVTPBadCommand = 121
            CommandVTPNoFile = 122
        End Enum
    End Class
#End Region


End Namespace
