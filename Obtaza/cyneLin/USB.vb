' Drives a USB device through the native FTD2XX library: it lists attached devices by serial
' number and description, opens one by serial number, and moves bytes through the native read and
' write calls. The device handle field holds the open or closed state; it is -1 when closed, and
' the read and write paths check it before calling native code. Connect builds an instance and
' runs Open, which sets the transfer sizes and purges both queues before the channel is used.
' Nonzero native result codes become a USBException whose message depends on the code.
#Region " Option Statements "

Option Strict On
Option Explicit On

#End Region

#Region " Imports "


#End Region

Namespace cyneLin

    Friend Class USB : Inherits CommunicationMedium

#Region " Channel Management "

        ''' <summary>
        ''' The ByRef Index form receives the device count when called with the number-only flag.
        ''' The ByVal alias below passes an index for per-device queries.
        ''' </summary>
        Private Declare Function FT_ListDevices Lib "FTD2XX.DLL" (ByRef Index As Integer, ByVal Info As String, ByVal Flags As Integer) As Integer

        Private Declare Function FT_ListDevices2 Lib "FTD2XX.DLL" Alias "FT_ListDevices" (ByVal Index As Integer, ByVal Info As String, ByVal Flags As Integer) As Integer

        Protected Sub New()
        End Sub

        ''' <summary>
        ''' Reads the device count first, then asks for each device's serial and description by
        ''' index. N is reduced by one so the loop runs from 0 to count-1: two devices give i = 0
        ''' and 1, and no devices give N = -1, so the loop is skipped. A device is listed only if
        ''' both queries return 0 and its serial is non-empty. An exception for one device is
        ''' swallowed so the rest are still listed, but a failing count query throws through
        ''' CheckFTDIError.
        ''' </summary>
        Public Shared ReadOnly Property AvailableMediums() As List(Of USBDescriptor)
            Get
                Dim List As New List(Of USBDescriptor)
                Dim N As Integer
                Dim S As String = New String(" "c, 200)

                CheckFTDIError(FT_ListDevices(N, S, FT_LIST_NUMBER_ONLY)) : N -= 1

                For i As Integer = 0 To N
                    Try
                        ' The buffer is pre-filled with spaces so the native call has room to
                        ' write a null-terminated string, which CleanString then cuts back.
                        Dim Serial As String = New String(" "c, 256)
                        Dim ECode As Integer = FT_ListDevices2(i, Serial, FT_LIST_BY_INDEX Or FT_OPEN_BY_SERIAL_NUMBER)
                        If ECode = 0 Then
                            Serial = CleanString(Serial)

                            Dim Desc As String = New String(" "c, 256)
                            ECode = FT_ListDevices2(i, Desc, FT_LIST_BY_INDEX Or FT_OPEN_BY_DESCRIPTION)
                            If ECode = 0 Then
                                Desc = CleanString(Desc)

                                If Serial.Length > 0 Then List.Add(New USBDescriptor(Serial, Desc))
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                Next i

                Return List
            End Get
        End Property

        ''' <summary>
        ''' Cuts at the first null character, so "AB12" followed by a null and padding becomes
        ''' "AB12". With no null, the full string is returned, padding included.
        ''' </summary>
        Private Shared Function CleanString(ByVal InString As String) As String
            Dim I As Integer = InString.IndexOf(vbNullChar)
            If I >= 0 Then Return InString.Substring(0, I)
            Return InString
        End Function

        Private Enum FTDI_Error_Code

            [No_Error] = 0
            Invalid_Handle = 1
            Device_Not_Found = 2
            Device_Not_Open = 3
            IO_Error = 4
            Insufficient_Resources = 5
            [Invalid_Parameter] = 6

        End Enum

        Private Shared Sub CheckFTDIError(ByVal ECode As Integer)
            If ECode <> FTDI_Error_Code.No_Error Then Throw New USBException(ECode)
        End Sub

        Private Declare Function FT_Open Lib "FTD2XX.DLL" (ByVal intDeviceNumber As Int32, ByRef lngHandle As Int32) As Integer
        Private Declare Function FT_OpenEx Lib "FTD2XX.DLL" (ByVal Serial As String, ByVal dwFlags As Integer, ByRef lngHandle As Integer) As Integer
        Private Declare Function FT_Close Lib "FTD2XX.DLL" (ByVal lngHandle As Int32) As Integer

        Private Const FT_OPEN_BY_SERIAL_NUMBER As Integer = &H1
        Private Const FT_OPEN_BY_DESCRIPTION As Integer = &H2
        Private Const FT_LIST_NUMBER_ONLY As Integer = &H80000000
        Private Const FT_LIST_BY_INDEX As Integer = &H40000000
        Private Const FT_LIST_ALL As Integer = &H20000000

        ''' <summary>
        ''' -1 means closed. IsOpen and CheckForOpenChannel treat any value of zero or below as not
        ''' open.
        ''' </summary>
        Private _DeviceHandle As Integer = -1

        Private Sub CheckForOpenChannel()
            If _DeviceHandle <= 0 Then Throw New USBException(FTDI_Error_Code.Device_Not_Open)
        End Sub

        Private _Descriptor As USBDescriptor = Nothing

        Public Overrides ReadOnly Property IsOpen() As Boolean
            Get
                Return _DeviceHandle > 0
            End Get
        End Property

        ''' <summary>
        ''' Open closes and rethrows on failure, so Connect either returns an open channel or
        ''' throws.
        ''' </summary>
        Public Shared Function Connect(ByVal Medium As USBDescriptor) As USB
            Dim D As New USB

            D.Open(Medium)

            Return D
        End Function

        ''' <summary>
        ''' Any failure, including the already-open check, runs Close before rethrowing, so an
        ''' exception here leaves the instance closed. The descriptor is stored last, only after the
        ''' open, the transfer-size setting and the purge have gone through.
        ''' </summary>
        Protected Overrides Sub Open(ByVal Medium As CommunicationMediumDescriptor)
            Try
                MyBase.Open(Medium)

                Dim M As USBDescriptor = TryCast(Medium, USBDescriptor)
                If M Is Nothing Then Throw New ArgumentException("You must specify a USB ComSourceDescriptor")

                If Me.IsOpen Then Throw New ResourceConflictException("Cannot open USB channel. Channel already open")

                Dim Serial As String = M.SerialNumber
                CheckFTDIError(FT_OpenEx(Serial, FT_OPEN_BY_SERIAL_NUMBER, _DeviceHandle))
                ' A zero result code with a non-positive handle is still treated as a failure.
                If _DeviceHandle <= 0 Then Throw New USBException(FTDI_Error_Code.[Invalid_Parameter])
                ' Sets the in and out transfer sizes to 16384 bytes each.
                FT_SetUSBParameters(_DeviceHandle, 16384, 16384)

                ' Purges both queues so bytes left over from before the open are neither read nor
                ' sent.
                Flush(True, True)

                _Descriptor = M

            Catch ex As Exception
                Me.Close()
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' Does nothing when not open and swallows native errors, so Open's failure path or
        ''' repeated calls can use it. Resetting the handle makes IsOpen return False.
        ''' </summary>
        Public Overrides Sub Close()
            Try
                If Not Me.IsOpen Then Exit Sub

                FT_Close(_DeviceHandle)
                _DeviceHandle = -1
            Catch
            End Try
        End Sub

#End Region

#Region " Send / Receive Data Bytes "

        Private Declare Function FT_Write Lib "FTD2XX.DLL" (ByVal lngHandle As Int32, ByVal lpszBuffer As String, ByVal lngBufferSize As Int32, ByRef lngBytesWritten As Int32) As Integer
        Private Declare Function FT_Write2 Lib "FTD2XX.DLL" Alias "FT_Write" (ByVal lngHandle As Int32, ByRef lpszBuffer As Byte, ByVal lngBufferSize As Int32, ByRef lngBytesWritten As Int32) As Integer

        ''' <summary>
        ''' Clamps Count to the bytes left after Index. With a 10-byte array, Index 8 and Count 5,
        ''' 8+5-1 = 12 reaches past the end, so Count becomes 10-8 = 2. Returns the count the driver
        ''' reports as written, which can be less than requested.
        ''' </summary>
        Protected Overrides Function _Write(ByVal Data() As Byte, ByVal Index As Integer, ByVal Count As Integer) As Integer
            CheckForOpenChannel()

            If Count = 0 Then Return 0
            If Count > 0 AndAlso Index < 0 Then Throw New IndexOutOfRangeException("Index cannot be negative if Count is specified!") 'handle case were count is specified and index is not
            If Index >= Data.Length Then Throw New IndexOutOfRangeException("Index out of bounds")
            If Index + Count - 1 >= Data.Length Then Count = Data.Length - Index

            Dim BytesSent As Integer = 0
            ' The element at Index is passed ByRef as the start of the buffer from which the
            ' native write takes Count bytes.
            CheckFTDIError(FT_Write2(_DeviceHandle, Data(Index), Count, BytesSent))
            Return BytesSent
        End Function

        Private Declare Function FT_Read Lib "FTD2XX.DLL" (ByVal lngHandle As Int32, ByVal lpszBuffer As String, ByVal lngBufferSize As Int32, ByRef lngBytesReturned As Int32) As Integer
        Private Declare Function FT_Read2 Lib "FTD2XX.DLL" Alias "FT_Read" (ByVal lngHandle As Int32, ByRef lpszBuffer As Byte, ByVal lngBufferSize As Int32, ByRef lngBytesReturned As Int32) As Integer

        Public Overrides ReadOnly Property BytesAvailableToRead() As Integer
            Get
                ' Returns 0 for a closed channel instead of throwing.
                If Not Me.IsOpen Then Return 0
                Dim BytesHere As Integer
                CheckFTDIError(FT_GetQueueStatus(_DeviceHandle, BytesHere))
                Return BytesHere
            End Get
        End Property

        ''' <summary>
        ''' Replaces Data with a new array of Count bytes and, when bytes arrive, trims it to their
        ''' number: Count 64 with 10 returned leaves a 10-byte array. When nothing is returned it
        ''' stays Count bytes of zeros, so callers must go by the return value.
        ''' </summary>
        Protected Overrides Function _Read(ByRef Data() As Byte, ByVal Count As Integer) As Integer
            CheckForOpenChannel()
            If Count <= 0 Then Return 0

            ReDim Data(Count - 1)
            Dim BytesReturned As Integer
            CheckFTDIError(FT_Read2(_DeviceHandle, Data(0), Count, BytesReturned))
            If BytesReturned > 0 Then ReDim Preserve Data(BytesReturned - 1)

            Return BytesReturned
        End Function

#End Region

#Region " Control Functions "

        ''' <summary>
        ''' Nothing until an Open succeeds.
        ''' </summary>
        Public Overrides ReadOnly Property Descriptor() As CommunicationMediumDescriptor
            Get
                Return _Descriptor
            End Get
        End Property

        ''' <summary>
        ''' Combines the purge flags into one mask, so TX and RX together give 1 Or 2 = 3. With
        ''' neither flag set, no native call is made.
        ''' </summary>
        Public Overrides Sub Flush(ByVal TX As Boolean, ByVal RX As Boolean)
            If Not RX And Not TX Then Exit Sub

            Dim Mask As Integer = 0
            If RX Then Mask = Mask Or FT_PURGE_RX
            If TX Then Mask = Mask Or FT_PURGE_TX

            FT_Purge(_DeviceHandle, Mask)
        End Sub

        Private Const FT_PURGE_RX As Integer = &H1
        Private Const FT_PURGE_TX As Integer = &H2

#End Region

#Region " FTDI Specializations "

        Private Declare Function FT_ResetDevice Lib "FTD2XX.DLL" (ByVal lngHandle As Int32) As Integer
        Private Declare Function FT_Purge Lib "FTD2XX.DLL" (ByVal lngHandle As Int32, ByVal lngMask As Int32) As Integer
        Private Declare Function FT_GetStatus Lib "FTD2XX.DLL" (ByVal lngHandle As Int32, ByRef lngRxBytes As Int32, ByRef lngTxBytes As Int32, ByRef lngEventsDWord As Int32) As Integer
        Private Declare Function FT_GetQueueStatus Lib "FTD2XX.DLL" (ByVal lngHandle As Int32, ByRef lngRxBytes As Int32) As Integer
        Private Declare Function FT_GetEventStatus Lib "FTD2XX.DLL" (ByVal lngHandle As Int32, ByRef lngEventsDWord As Int32) As Integer
        Private Declare Function FT_SetTimeouts Lib "FTD2XX.DLL" (ByVal lngHandle As Int32, ByVal lngReadTimeout As Int32, ByVal lngWriteTimeout As Int32) As Integer
        Private Declare Function FT_SetUSBParameters Lib "FTD2XX.DLL" (ByVal lngHandle As Int32, ByVal lngInTransferSize As Int32, ByVal lngOutTransferSize As Int32) As Integer

#End Region

        ''' <summary>
        ''' Builds a critical CommunicationException whose message comes from the native result
        ''' code.
        ''' </summary>
        Private Class USBException : Inherits CommunicationException

            Friend Sub New(ByVal Code As Integer)
                MyBase.New(ErrorMessage(Code), Nothing, ExceptionSeverity.Critical)
            End Sub

            Private Shared Function ErrorMessage(ByVal Code As Integer) As String
                Select Case Code
                    Case FTDI_Error_Code.Invalid_Handle : Return "An unexecpted problem occured during USB communications: Invalid handle. Please contact technical support with this exception information"
                    Case FTDI_Error_Code.Device_Not_Found : Return "The USB device specified could not be found. The USB device may have been removed since the descriptor was created."
                    Case FTDI_Error_Code.Device_Not_Open : Return "The USB device is not open"
                    Case FTDI_Error_Code.IO_Error : Return "USB communications were unexpected halted. The USB connector may have been disconnected or the instrument power may have been turned off."
                    Case FTDI_Error_Code.Insufficient_Resources : Return "An unexecpted problem occured during USB communications:Insufficient resources"
                    Case FTDI_Error_Code.Invalid_Parameter : Return "An unexecpted problem occured during USB communications:Invalid parameter detected. Please contact technical support with this exception information"
                    ' Every nonzero code in the enumeration has its own case above, so the name
                    ' lookup here only matches 0, giving "No Error". Any other code, such as 18,
                    ' gets the generic text ending in that number.
                    Case Else
                        For Each FTC As FTDI_Error_Code In [Enum].GetValues(GetType(FTDI_Error_Code))
                            If CInt(FTC) = Code Then Return ([Enum].GetName(GetType(FTDI_Error_Code), FTC).Replace("_"c, " "c))
                        Next
                        Return "An unexecpted problem occured during USB communications:Unknown USB Error Code " & CStr(Code)
                End Select
            End Function
        End Class

    End Class

End Namespace
