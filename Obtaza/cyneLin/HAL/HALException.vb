Namespace cyneLin.HAL
    ''' <summary>
    ''' Passes an empty message. Each subclass supplies its text by overriding Message.
    ''' </summary>
    Friend MustInherit Class HALException
        Inherits CommunicationException
        ''' <summary>
        ''' Every HAL error is built with Critical severity and no inner exception. Subclass
        ''' constructors take neither, so neither can be changed per instance.
        ''' </summary>
        Public Sub New()
            MyBase.New("", Nothing, ExceptionSeverity.Critical)
        End Sub
    End Class


#Region " Response Processing Errors "


    ''' <summary>
    ''' Reports a HUH? reply from the bootloader. Unlike the ErrException family, it carries no
    ''' number and is never produced by ErrException.Create.
    ''' </summary>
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

    ''' <summary>
    ''' Base for errors that arrive as a numeric Err code. The number is the only state, and each
    ''' subclass's Message turns it into text.
    ''' </summary>
    Friend Class ErrException
        Inherits HALException
        ''' <summary>
        ''' Set once by the constructor, so the initializer's 0 is always replaced before any
        ''' Message read.
        ''' </summary>
        Public ReadOnly Number As Integer = Nothing
        ''' <summary>
        ''' Public, so a caller can build one directly and skip Create's range mapping: New
        ''' ErrException(105) reports "Err=105" rather than the command-error text.
        ''' </summary>
        Public Sub New(ByVal ErrNumber As Integer)
            MyBase.New()
            Me.Number = ErrNumber
        End Sub
        Public Overrides ReadOnly Property Message() As String
            Get
                ' The generic text for numbers outside every range in Create. For example, 250
                ' gives "Err=250".
                Return "Err=" & Number
            End Get
        End Property
        ''' <summary>
        ''' Maps a device Err number to a subclass by range. For example, 1005 gives VTPException
        ''' and 130042 gives HOPException. Numbers outside the ranges stay a plain ErrException.
        ''' </summary>
        Public Shared Function Create(ByVal Number As Integer) As ErrException
            ' Ranges are inclusive and checked in order. Gaps such as 200 to 499 or 2000 to 99999
            ' fall to Case Else.
            Select Case Number
                Case 100 To 199 : Return New HalCommandException(Number)
                Case 500 To 599 : Return New HalReferenceException(Number)
                Case 1000 To 1999 : Return New VTPException(Number)
                ' This range keeps Int(Number / 10000) between 10 and 18, which is the category
                ' HOPException.Message switches on.
                Case 100000 To 189999 : Return New HOPException(Number)
                ' Negative numbers and anything from 190000 up also land here.
                Case Else : Return New ErrException(Number)
            End Select
        End Function
    End Class

    ''' <summary>
    ''' Err numbers from 100000 to 189999 pack a category into the leading digits and a property
    ''' number into the last four.
    ''' </summary>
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
                ' Mod gives the remainder after the category. For example, 170123 Mod 10000 = 123.
                Return Me.Number Mod 10000
            End Get
        End Property
        ''' <summary>
        ''' Builds the text from two parts of Number: the category picks the wording and
        ''' PropertyNumber fills in the property.
        ''' </summary>
        Public Overrides ReadOnly Property Message() As String
            Get
                ' The leading digits give the category, so 130042 / 10000 gives 13, a type
                ' mismatch on set. Categories with no case, such as 14, fall to the unknown
                ' message with the full number.
                Select Case Int(Me.Number / 10000)
                    ' For example, 100003 gives category 10 and the text "Invalid HOP number 3 in
                    ' set command".
                    Case ErrCode.SetInvalidHopNumber : Return "Invalid HOP number " & PropertyNumber & " in set command"
                    Case ErrCode.SetReadonly : Return "Cannot write to readonly HOP property " & PropertyNumber
                    Case ErrCode.SetDataMismatch : Return "Data type mismatch when setting HOP property " & PropertyNumber
                    Case ErrCode.GetInvalidHopNumber : Return "Invalid HOP number " & PropertyNumber & " in get command"
                    Case ErrCode.GetWriteonly : Return "Cannot read from writeonly HOP property " & PropertyNumber
                    Case ErrCode.GetDataMismatch : Return "Data type mismatch when getting HOP property " & PropertyNumber
                    ' Reports the whole number, not just the property part, so 160005 gives
                    ' "Unknown HOP property error 160005".
                    Case Else : Return "Unknown HOP property error " & Me.Number
                End Select
            End Get
        End Property
        ''' <summary>
        ''' These values are the category (Number / 10000), not the full error number.
        ''' </summary>
        Public Enum ErrCode As Integer
            ''' <summary>
            ''' Categories 11, 14 and 16 have no member here, so their numbers get the unknown-error
            ''' text.
            ''' </summary>
            SetInvalidHopNumber = 10
            SetReadonly = 12
            SetDataMismatch = 13
            GetInvalidHopNumber = 15
            GetWriteonly = 17
            GetDataMismatch = 18
        End Enum
    End Class

    ''' <summary>
    ''' Covers Err numbers from 1000 to 1999 as routed by Create. Only 1000 to 1012 have specific
    ''' text.
    ''' </summary>
    Friend Class VTPException
        Inherits ErrException
        Public Sub New(ByVal ErrNumber As Integer)
            MyBase.New(ErrNumber)
        End Sub
        Public Overrides ReadOnly Property Message() As String
            Get
                ' Unlisted codes still report their number so they can be traced.
                Select Case Me.Number
                    ' Each case compares the full Err number against the enum below, with no
                    ' division.
                    Case ErrCode.ProgramCounterOverrun : Return "Program counter exceed program length (no program end command detected)"
                    Case ErrCode.UknownProgramCommand : Return "Unknown program command or bad command syntax"
                    Case ErrCode.ReferenceDataTypeMismatch : Return "Reference data type mismatch.  Using string where numeric is needed, or using numeric where string is needed."
                    Case ErrCode.IllegalLabel : Return "Specified label is an illegal value"
                    Case ErrCode.LabelNotFound : Return "Can’t find the specified label in the program"
                    Case ErrCode.StackUnderflow : Return "VTP stack underflow (no data to pop)"
                    Case ErrCode.StackOverflow : Return "VTP stack overflow (no room to push)"
                    Case ErrCode.StackDataMismatch : Return "Data type mismatch with data popped from stack"
                    Case ErrCode.StackBadReturnAddress : Return "Bad return program address popped from the stack"
                    Case ErrCode.IllegalVTPNumberSpecified : Return "Illegal VTP number specified with task control commands"
                    Case ErrCode.InvalidInterruptMask : Return "Invalid interrupt mask defined with EW command."
                    Case ErrCode.InvalidReference : Return "Invalid reference specified"
                    Case ErrCode.BadOperandValue : Return "Bad operand value specified."
                    ' Catches the rest of the range Create sends here. For example, 1500 gives
                    ' "Uknown VTP error [1500]".
                    Case Else : Return "Uknown VTP error [" & Me.Number & "]"
                End Select
            End Get
        End Property
        ''' <summary>
        ''' Unlike HOPException.ErrCode, these values are the full error numbers.
        ''' </summary>
        Public Enum ErrCode As Integer
            ''' <summary>
            ''' The values run without gaps from 1000 to 1012. Adding a code needs both a member
            ''' here and a case in Message.
            ''' </summary>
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

    ''' <summary>
    ''' Covers Err numbers from 500 to 599. Only 501 to 505 are named, so 500 itself gets the
    ''' unknown text.
    ''' </summary>
    Friend Class HalReferenceException
        Inherits ErrException
        Public Sub New(ByVal ErrNumber As Integer)
            MyBase.New(ErrNumber)
        End Sub
        Public Overrides ReadOnly Property Message() As String
            Get
                ' The full number is matched. For example, 503 maps to the encoded-reference text.
                Select Case Me.Number
                    Case ErrCode.InvalidReferenceLocation : Return "Invalid reference location (must be either H,G,V, or I)"
                    Case ErrCode.InvalidReferenceDataType : Return "Invalid reference data type specified"
                    Case ErrCode.InvalidEncodedReference : Return "Invalid encoded reference (internal reference coding error)"
                    Case ErrCode.InvalidDataRegisterLocation : Return "Invalid global/local data register location specified"
                    Case ErrCode.InvalidVTPNumber : Return "Invalid VTP register number of data type mismatch"
                    ' For example, 520 gives "Unknown HAL reference exception 520".
                    Case Else : Return "Unknown HAL reference exception " & Me.Number
                End Select
            End Get
        End Property
        ''' <summary>
        ''' Values are full error numbers in the 500 range.
        ''' </summary>
        Public Enum ErrCode As Integer
            ''' <summary>
            ''' Numbering starts at 501, leaving 500 without a member.
            ''' </summary>
            InvalidReferenceLocation = 501
            InvalidReferenceDataType = 502
            InvalidEncodedReference = 503
            InvalidDataRegisterLocation = 504
            InvalidVTPNumber = 505
        End Enum
    End Class

    ''' <summary>
    ''' Covers Err numbers from 100 to 199 as routed by Create, grouped by the kind of command that
    ''' failed.
    ''' </summary>
    Friend Class HalCommandException
        Inherits ErrException
        Public Sub New(ByVal ErrNumber As Integer)
            MyBase.New(ErrNumber)
        End Sub
        Public Overrides ReadOnly Property Message() As String
            Get
                ' Codes between the named groups, such as 105 or 117, drop to Case Else.
                Select Case Me.Number
                    Case ErrCode.CommandUnknown : Return "Unknown command"
                    Case ErrCode.CommandSetNoEquals : Return "Can’t find the '=' with the '>' (set) command"
                    Case ErrCode.CommandSetNoValue : Return "No value specified with the '>' (set) command"
                    Case ErrCode.CommandFlashBadSector : Return "Invalid sector specified with the flash commands"
                    Case ErrCode.CommandFlashBadAddress : Return "Invalid address specified with the flash commands"
                    Case ErrCode.CommandFlashBadByteCount : Return "Invalid byte count specified with the flash commands"
                    Case ErrCode.CommandFlashNoPipe : Return "No '|' character found with the flash commands"
                    Case ErrCode.CommandFlashBadData : Return "Invalid data with the flash write command"
                    Case ErrCode.CommandFlashFailSave : Return "Flash device program fail with flash save command"
                    Case ErrCode.CommandFlashFailErase : Return "Flash device erase fail with flash erase command"
                    Case ErrCode.CommandVTPBadNumber : Return "Bad VTP number specified with program commands"
                    Case ErrCode.CommandVTPBadCommand : Return "Invalid VTP program start command format"
                    Case ErrCode.CommandVTPNoFile : Return "Can’t find file or invalid memory program run command"
                    ' Keeps the number in the text. For example, 150 gives "Unknown command error
                    ' [150]".
                    Case Else : Return "Unknown command error [" & Me.Number & "]"
                End Select
            End Get
        End Property
        ''' <summary>
        ''' Values are full error numbers in the 100 range.
        ''' </summary>
        Public Enum ErrCode As Integer
            ''' <summary>
            ''' There are three groups: 100 to 102 for general and set commands, 110 to 116 for
            ''' flash commands, and 120 to 122 for VTP program commands.
            ''' </summary>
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
