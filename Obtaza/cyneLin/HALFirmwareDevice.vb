' Manages a firmware device's connection life cycle on top of HalDevice. Shared Connect probes a
' medium, matches the reported model, application number and software version to a subclass by its
' attributes, and hands the medium to that subclass or to the bootloader. Initialize then reads
' identification, loads the HOP property table, raises the baud rate, reads flash and builds
' capabilities and scripting. After Initialize, typed HopGet/HopSet calls resolve names through
' the HOP table into command strings. A background heartbeat thread walks the object's own fields
' by reflection to drive support objects, poll status and deliver queued notifications.
Imports System.Threading
Imports Obtaza.aiLibrary.Threading
Imports Obtaza.aiLibrary.Serialization
Imports Obtaza.aiLibrary.Collections
Imports Obtaza.cyneLin.HAL
Imports Obtaza.cyneLin.FileSystems
Imports Obtaza.cyneLin.Scripting

Imports Obtaza.cyneLin.Channels
Imports Obtaza.cyneLin.Channels.Communication
Imports Obtaza.cyneLin.Channels.Communication.Memory

Namespace cyneLin
    ''' <summary>
    ''' Implements a strongly typed HAL Application
    ''' </summary>
    ''' <remarks></remarks>
    Public MustInherit Class HALFirmwareDevice
        Inherits HalDevice
        ''' <summary>
        ''' Created by CreateCapabilities near the end of Initialize and returned by
        ''' GetCapabilities; stays Nothing until Initialize has got that far.
        ''' </summary>
        Private _Capabilities As ICapabilities

        ''' <summary>
        ''' Called by Initialize after the HOP table is loaded and the baud rate is raised, so the
        ''' subclass can already use HopGet/HopSet here.
        ''' </summary>
        Protected MustOverride Sub CheckSystemErrors()
        ''' <summary>
        ''' Called once by Initialize after the flash has been read and the corruption check has
        ''' run, so Info already holds serial, hardware version and options when this runs.
        ''' </summary>
        Protected MustOverride Function CreateCapabilities(ByVal Device As HALFirmwareDevice, ByVal Info As HALFirmwareDescriptor) As ICapabilities

        ''' <summary>
        ''' Because this constructor is Friend, only types in this assembly can derive from the
        ''' class, and Connect must create them with CreateInstance set to allow non-public
        ''' constructors.
        ''' </summary>
        Friend Sub New()
        End Sub

#Region "HOP                   - Access to HOP properties (typed data access)"
        ''' <summary>
        ''' Property table for the running application, loaded by Initialize from the device
        ''' descriptor; every HopGet/HopSet lookup goes through it, so they cannot be used before
        ''' Initialize sets it.
        ''' </summary>
        Private _HOP As HopApplicationMetaData = Nothing
        ''' <summary>
        ''' Enumerates the different HAL data systems
        ''' </summary>
        ''' <remarks></remarks>
        Protected Friend Enum HALReferenceType
            ''' <summary>
            ''' Each member's value is the character code of its letter, and GetValueCmd/SetValueCmd
            ''' turn it back into that character as the second character of a command, so HOP
            ''' commands begin "?H" or "&gt;H".
            ''' </summary>
            HOP = Asc("H"c)
            VTP = Asc("V"c)
            DataPool = Asc("G"c)
        End Enum
#End Region

#Region "Flash                 - Access to device filesystem (FileSystem data access)"
        ''' <summary>
        ''' Created in Initialize from the filesystem version the device reported; the FileSystem
        ''' property exposes it, and ReadBasicInfoFromFlash and the firmware and corruption checks
        ''' read files from it.
        ''' </summary>
        Friend _Flash As FileSystems.FlashFileSystem
#End Region

        ''' <summary>
        ''' Filled in step by step: Initialize writes model, versions, application number, UnitID
        ''' and options, and ReadBasicInfoFromFlash writes serial and hardware version.
        ''' </summary>
        Protected _Info As New HALFirmwareDescriptor

#Region "Scripting             - Access to device (HAL) scripting system"
        ''' <summary>
        ''' Created at the end of Initialize after capabilities, so it is Nothing while Initialize
        ''' is still running.
        ''' </summary>
        Friend _Scripting As ScriptingManager = Nothing
#End Region

#Region "Heartbeat             - Application support: periodic thread timer"
        ''' <summary>
        ''' Milliseconds slept between beats; StartHeartBeat overwrites it, and the heartbeat thread
        ''' raises it to at least 5.
        ''' </summary>
        Private _HeartBeatInterval As Integer = 50
        ''' <summary>
        ''' Number of beats per status frame: with 5, beats 0, 5, 10 and so on are status frames.
        ''' </summary>
        Private _StatusFrameRate As Integer = 5
        ''' <summary>
        ''' Read by HeartBeat on each status frame; when False, support objects are not asked to
        ''' queue status commands, but already queued commands are still released.
        ''' </summary>
        Private _PollingEnable As Boolean = True
        ''' <summary>
        ''' Heartbeat thread, or Nothing when none has been started or after StopHeartBeat.
        ''' </summary>
        Private _Heart As Thread = Nothing
        ''' <summary>
        ''' Stop flag polled by HeartThread once per beat, so a stop takes effect within about one
        ''' interval plus the time of the beat in progress.
        ''' </summary>
        Private _StopHeart As Boolean = False
#End Region

#Region "Firmware version      - Derived from applicationsn support obects and file system + hal + software version."
        ''' <summary>
        ''' Starts False, is set True by Initialize before the UnitID check, and goes back to False
        ''' only when that check passes.
        ''' </summary>
        Private _IsCorrupted As Boolean = False
        ''' <summary>
        ''' True if this object has not been able to regisiter its firmware version. 
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property IsCorrupted() As Boolean
            Get
                Return _IsCorrupted
            End Get
        End Property

        ''' <summary>
        ''' Built by Initialize from the flash version file; stays Nothing when the flash is
        ''' corrupt, the file is absent or its values fail to parse.
        ''' </summary>
        Private _FirmwareVersion As FirmwareVersionDescriptor

#End Region

#Region "Notifications         - Application support: Triggered in response to error conditions"
        ''' <summary>
        ''' Notifications waiting for the external recipient. Created with size 100 and the
        ''' DropNewest overflow behaviour, filled by OnException and NotificationDelivery, and
        ''' drained by DeliverExternalNotifications on the heartbeat thread.
        ''' </summary>
        Private _Notifications As FIFO(Of Notification) = New FIFO(Of Notification)(100, FIFO(Of Notification).OverflowBehaviour.DropNewest)
        Public Delegate Sub NotificationDeliveryDelegate(ByVal Notification As Notification)
        ''' <summary>
        ''' External recipient that DeliverExternalNotifications invokes; when Nothing, the queue is
        ''' cleared on the next beat instead of delivered.
        ''' </summary>
        Protected _DeliverNotificationsTo As NotificationDeliveryDelegate = Nothing
        ''' <summary>
        ''' Guards both the recipient assignment and the whole delivery loop, so a recipient cannot
        ''' be swapped while a delivery is running.
        ''' </summary>
        Private _DeliverNotificationsToLock As New Object


        ''' <summary>
        ''' Every non-null exception is passed to the base handler and also queued as an
        ''' ExceptionNotification, whether or not a recipient is set; without a recipient the next
        ''' beat discards it.
        ''' </summary>
        Protected Friend Overrides Sub OnException(ByVal Ex As System.Exception)
            If Ex Is Nothing Then Return
            MyBase.OnException(Ex)
            _Notifications.Enqueue(New ExceptionNotification(Me, Ex))
        End Sub

        ''' <summary>
        ''' Fans a notification out to every field holding an INotificationRecipient, then records
        ''' it in the trace and queues it for the external recipient. SystemNotification stops after
        ''' the fan-out, and a missing recipient stops after the trace.
        ''' </summary>
        Friend Overridable Sub NotificationDelivery(ByVal Notification As Notification)
            If Notification Is Nothing Then Return
            ' Fields are read from the runtime type, so support objects held in fields declared by
            ' the subclass are found without being registered anywhere.
            Dim Fields() As System.Reflection.FieldInfo = Me.GetType.GetFields(Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)

            For Each F As Reflection.FieldInfo In Fields
                Dim o As Object = F.GetValue(Me)
                Dim iNote As INotificationRecipient = TryCast(o, INotificationRecipient)

                If iNote Is Nothing Then Continue For
                iNote.NotificationDelivery(Notification)
            Next

            ' SystemNotification reaches support objects only: it is not traced and never sent to
            ' the external recipient.
            If TypeOf Notification Is SystemNotification Then Return
            Me.Trace.Add(Notification)

            ' Queuing only when a recipient exists keeps the FIFO from filling with entries that
            ' DeliverExternalNotifications would clear anyway.
            If NotificationRecipient Is Nothing Then Return
            _Notifications.Enqueue(Notification)
        End Sub


        Public Property NotificationRecipient() As NotificationDeliveryDelegate
            Get
                Return _DeliverNotificationsTo
            End Get
            Set(ByVal value As NotificationDeliveryDelegate)
                ' Taking the same lock as DeliverExternalNotifications makes the setter wait for
                ' any delivery in progress to finish first.
                SyncLock _DeliverNotificationsToLock
                    _DeliverNotificationsTo = value
                End SyncLock
            End Set
        End Property


        ''' <summary>
        ''' Delivers at most four queued notifications per call, so one beat cannot be held up by a
        ''' long backlog; the rest wait for later beats. Example: with ten queued, beats deliver 4,
        ''' 4 and then 2.
        ''' </summary>
        Protected Overridable Sub DeliverExternalNotifications()
            Dim loops As Integer = 0

            SyncLock _DeliverNotificationsToLock
                Do
                    ' Checked inside the loop and the lock, so clearing the recipient empties the
                    ' pending queue instead of keeping it for a later recipient.
                    If _DeliverNotificationsTo Is Nothing Then
                        _Notifications.Clear()
                        Exit Do
                    End If

                    If _Notifications.Length <= 0 Then Exit Do
                    Dim N As Notification = _Notifications.DeQueue

                    ' A Nothing entry ends this round of delivery; entries behind it wait for the
                    ' next beat.
                    If N Is Nothing Then Exit Do
                    Try
                        ' An exception thrown by the recipient ends this call at once; the
                        ' notification already dequeued is not requeued, and the remaining ones
                        ' wait for the next beat.
                        _DeliverNotificationsTo.Invoke(N)
                    Catch ex As Exception
                        'Lets not do anything here
                        Exit Sub
                    End Try

                    ' The counter reaches 4 after the fourth delivery, which is the first value
                    ' where loops > 3 holds.
                    loops = loops + 1
                Loop Until loops > 3
            End SyncLock
        End Sub
#End Region

#Region "Interface             - Support objects are child classes to this application that are derived from appSupportObject"
        ''' <summary>
        ''' Asks each IAppSupportObject field to queue its status commands; HeartBeat calls this
        ''' only on status frames while active with polling enabled, and then releases what was
        ''' queued.
        ''' </summary>
        Protected Overridable Sub QueueStatusCommands()
            Dim Fields() As System.Reflection.FieldInfo = Me.GetType.GetFields(Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)

            For Each F As Reflection.FieldInfo In Fields
                Dim o As Object = F.GetValue(Me)
                Dim iAppSupport As IAppSupportObject = TryCast(o, IAppSupportObject)

                If iAppSupport Is Nothing Then Continue For
                iAppSupport.QueueStatusCommands()
            Next
        End Sub

        ''' <summary>
        ''' Returns Nothing before Initialize has created the capabilities.
        ''' </summary>
        Friend Overridable Function GetCapabilities() As ICapabilities
            Return _Capabilities
        End Function

        ''' <summary>
        ''' A second call while the thread is alive does nothing, so neither the interval nor the
        ''' frame rate changes until the heart is stopped.
        ''' </summary>
        Protected Sub StartHeartBeat(ByVal HeartBeatRateMs As Integer, ByVal StatusFrameRate As Integer)
            If (Not _Heart Is Nothing) AndAlso _Heart.IsAlive Then Return
            _Heart = New Thread(AddressOf HeartThread)
            _StatusFrameRate = StatusFrameRate

            ' The stop flag and interval are set before Start, so the new thread's first check of
            ' _StopHeart sees False even if an earlier StopHeartBeat left it True.
            SyncLock (_Heart)
                With _Heart
                    .Name = "Application heartbeat thread " & TypeName(Me)
                    .IsBackground = True
                End With

                _StopHeart = False
                _HeartBeatInterval = HeartBeatRateMs
                _Heart.Start()
            End SyncLock
        End Sub

        ''' <summary>
        ''' Restarts with the last interval and frame rate, which lets ChangeBaudRate resume the
        ''' heartbeat as it was.
        ''' </summary>
        Protected Sub StartHeartBeat()
            Me.StartHeartBeat(_HeartBeatInterval, _StatusFrameRate)
        End Sub

        ''' <summary>
        ''' True only while a thread exists and is still running; after StopHeartBeat clears the
        ''' field this is False.
        ''' </summary>
        Protected ReadOnly Property IsHeartBeating() As Boolean
            Get
                If _Heart Is Nothing Then Return False
                If _Heart.IsAlive = False Then Return False
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Asks the thread to stop, polls every 250 ms for up to 5 s for it to end by itself, and
        ''' aborts it only if it is still running after that; the field is cleared in every case.
        ''' </summary>
        Protected Sub StopHeartBeat()
            If Not IsHeartBeating Then Return
            If (Me.Trace IsNot Nothing) Then Me.Trace.Add("Stopping application heartbeat")
            ' The thread sees this flag only between beats, so a beat in progress finishes before
            ' the thread exits.
            _StopHeart = True
            Dim WD As New Stopwatch()
            WD.Start()
            While IsHeartBeating And WD.ElapsedMilliseconds < 5000
                Thread.Sleep(250)
            End While
            If _Heart IsNot Nothing And _Heart.IsAlive Then _Heart.Abort()
            _Heart = Nothing
        End Sub

        ''' <summary>
        ''' Thread body. SC counts beats modulo _StatusFrameRate, and a beat is a status frame when
        ''' SC is 0. Any exception ends the thread after being passed to OnException, so
        ''' IsHeartBeating then turns False.
        ''' </summary>
        Private Sub HeartThread()
            Try
                Dim SC As Integer = 0
                While Not _StopHeart
                    ' The first beat is always a status frame because SC starts at 0.
                    HeartBeat(_HeartBeatInterval, SC <= 0)
                    SC = SC + 1
                    ' With a frame rate of 0 or 1, SC goes back to 0 after every beat, so every
                    ' beat becomes a status frame.
                    If (SC >= _StatusFrameRate) Then SC = 0
                    ' The lower bound is applied after the beat, so the first beat may carry a
                    ' smaller interval, but the thread never sleeps less than 5 ms.
                    If _HeartBeatInterval < 5 Then _HeartBeatInterval = 5
                    Thread.Sleep(_HeartBeatInterval)
                End While
            Catch ex As Exception
                OnException(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Runs on the heartbeat thread: each IHeartbeatRecipient field gets the beat first, then
        ''' queued notifications are delivered, and on status frames status commands are queued and
        ''' released.
        ''' </summary>
        Protected Overridable Sub HeartBeat(ByVal Interval As Integer, ByVal StatusFrame As Boolean)
            Dim Fields() As System.Reflection.FieldInfo = Me.GetType.GetFields(Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)

            For Each F As Reflection.FieldInfo In Fields
                Dim o As Object = F.GetValue(Me)
                Dim iHB As IHeartbeatRecipient = TryCast(o, IHeartbeatRecipient)

                If iHB Is Nothing Then Continue For
                iHB.HeartBeat(Interval, StatusFrame)
            Next

            DeliverExternalNotifications()
            ' Both sides are always evaluated because And does not short-circuit; status work is
            ' done only on status frames while IsActive holds.
            If StatusFrame And IsActive Then
                If _PollingEnable Then QueueStatusCommands()
                ' Queued commands are released with the Polling attribute only when some are
                ' waiting, so a status frame with nothing queued sends nothing.
                If QueuedCommandCount() > 0 Then Release(False, AttributeFlags.Polling)
            End If
        End Sub
#End Region

#Region "Properties            - Device properties - baud rates, version info, uniqueid, etc"
        ''' <summary>
        ''' Overridden to match the lowest common baud rate for all aiModels that support this application
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides ReadOnly Property SupportedBaudRates() As Integer()
            Get
                ' A new array is built on every call, so callers may change the result without
                ' affecting later calls. The order matches the selection index ChangeBaudRate
                ' sends to the device.
                Dim D(0 To 4) As Integer
                D(0) = 9600
                D(1) = 19200
                D(2) = 38400
                D(3) = 57600
                D(4) = 115200
                Return D
            End Get
        End Property

        ''' <summary>
        ''' Scans for the largest supported rate rather than taking the last entry, so an override
        ''' may list rates in any order; with the base list the result is 115200.
        ''' </summary>
        Public Overrides Sub ChangeToMaximumBaudRate()
            Dim BR() As Integer = SupportedBaudRates()
            ' An override that returns no rates leaves the current baud rate unchanged.
            If BR.Count <= 0 Then Exit Sub
            Dim Max As Integer = BR(0)
            For i As Integer = 1 To BR.Count - 1
                If BR(i) > Max Then Max = BR(i)
            Next

            ChangeBaudRate(Max)
        End Sub

        ''' <summary>
        ''' Overridden to allow the firmware to configure the connected device to negotiate the correct baudrate
        ''' </summary>
        ''' <param name="NewBaud"></param>
        ''' <remarks></remarks>
        Public Overrides Sub ChangeBaudRate(ByVal NewBaud As Integer)
            ' Returns without error when not connected or not active, so Initialize and
            ' ResetToBootloader can call it unconditionally.
            If Not Me.IsConnected Then Exit Sub
            If Not Me.IsActive Then Exit Sub

            Me.Trace.Add("Changing baud rate to " & CStr(NewBaud))

            Dim Selection As Integer = 0

            ' The rate is mapped to the index the device expects in Comm.Baud, for example 57600
            ' gives 3. An unlisted rate throws before the medium is checked, even on non-serial
            ' links.
            Select Case NewBaud
                Case 9600 : Selection = 0
                Case 19200 : Selection = 1
                Case 38400 : Selection = 2
                Case 57600 : Selection = 3
                Case 115200 : Selection = 4
                Case Else
                    Throw New NotSupportedException("Baud rate " & NewBaud & " is not supported by this application")
            End Select

            ' On non-serial media the rate is validated but nothing is sent and the medium is not
            ' changed.
            If ConnectedVia.MediumType <> CommunicationMediumType.COM Then Exit Sub ' only for the serial port
            Dim Hb As Boolean = IsHeartBeating

            ' Records whether the heartbeat ran and stops it, so no polling goes out while the two
            ' ends change rate; it is restarted only if it was running before.
            If Hb Then StopHeartBeat()
            ' Sent without queuing and without waiting for a reply, since the device may switch
            ' rate before a reply could be read at the old speed.
            Me.HopSet("Comm.Baud", False, False) = Selection
            Dim WD As New Stopwatch
            WD.Start()

            ' Waits in 100 ms steps, up to about one second, for the command to leave the port at
            ' the old rate before the local port is changed.
            Do
                Thread.Sleep(100)
            Loop While Me.IsDataPendingToTransmit And WD.ElapsedMilliseconds < 1000
            ' Only now is the local port switched to the new rate, after the device has been told
            ' to switch.
            MyBase.ChangeBaudRate(NewBaud)
            ' A query sent at the new rate to confirm the device answers there.
            Me.Send("?HS1", "", False, "Query Device after baud change", False, Nothing, False)
            If Hb Then StartHeartBeat()
        End Sub

        ''' <summary>
        ''' Gets the firmware image information for this object.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property FirmwareVersion() As FirmwareVersionDescriptor
            Get
                Return _FirmwareVersion
            End Get
        End Property

        ''' <summary>
        ''' Returns all information about this generic device.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Info() As HALFirmwareDescriptor
            Get
                Return _Info
            End Get
        End Property

        ''' <summary>
        ''' Exposes the unique identifier unique to this specific device
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides ReadOnly Property UnitID() As UnitID
            Get
                ' Read from Info, which Initialize fills from the device reply; before that it is
                ' whatever the new descriptor holds.
                Return Info.UnitID
            End Get
        End Property

        Public Overrides ReadOnly Property SerialNumber() As SerialNumber
            Get
                ' Set by ReadBasicInfoFromFlash; holds the value made by SerialNumber.Create(-1)
                ' when parsing failed.
                Return _Info.Serial
            End Get
        End Property

        ''' <summary>
        ''' Returns the application from the first HalApplicationAttribute on the runtime type,
        ''' including inherited ones, or Nothing when the type has none.
        ''' </summary>
        Friend Overridable ReadOnly Property Application() As HalApplicationInfo
            Get
                Dim Attributes() As Object = Me.GetType.GetCustomAttributes(True)
                Dim appatt As HalApplicationAttribute
                For Each o As Object In Attributes
                    appatt = TryCast(o, HalApplicationAttribute)
                    If appatt IsNot Nothing Then Return appatt.Application
                Next
                Return Nothing
            End Get
        End Property
        ''' <summary>
        ''' Returns a reference to the FlahFileSystem object.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend ReadOnly Property FileSystem() As IFilesystem
            Get
                ' Nothing until Initialize creates the flash filesystem.
                Return _Flash
            End Get
        End Property


        ''' <summary>
        ''' Nothing until the end of Initialize.
        ''' </summary>
        Friend ReadOnly Property Scripting() As ScriptingManager
            Get
                Return _Scripting
            End Get
        End Property


#End Region

#Region "Typed data access     - Application support: Access to device parameters using Enums defined by the specific application"
        '************************************************************************************************************
        '******************************* START OF HOP FUNCTIONS *****************************************************
        '************************************************************************************************************

        '******************************* INTERNAL HOP FUNCTIONS ****************************************************
        ''' <summary>
        ''' Returns the value reference number for this property or throws an error if the property is not valid
        ''' </summary>
        ''' <param name="PropertyName"></param>
        ''' <remarks></remarks>
        Private Function GetHopReference(ByVal PropertyName As String, ByVal Value As Object, ByVal IsSet As Boolean, ByRef FullName As String) As Integer
            ' Resolves a property name to its number and full name, after checking that it exists,
            ' that the direction is allowed by the access mode, and that the value's type matches
            ' the property's data type. Value is used only for its type: in reads it is the
            ' default value.
            Dim P As HopProperty = _HOP.Table.GetProperty(PropertyName)
            If P Is Nothing Then
                Dim Ex As New NotSupportedException("Property " & PropertyName & " does not exist for this device application")
                OnException(Ex)
                Throw Ex
            End If

            ' Reads are rejected only for write-only properties and writes only for read-only
            ' ones, so any other access mode allows both.
            If IsSet Then
                If P.Access = HALAccessMode.ReadOnlyAccess Then
                    Dim Ex As New ArgumentException("Property " & PropertyName & " cannot be written since it is defined as readonly")
                    OnException(Ex)
                    Throw Ex
                End If
            Else
                If P.Access = HALAccessMode.WriteOnlyAccess Then
                    Dim Ex As New ArgumentException("Property " & PropertyName & " cannot be read since it is writeonly")
                    OnException(Ex)
                    Throw Ex
                End If
            End If

            'Now also make sure we are getting/seting the correct variable type
            Select Case VarType(Value)
                ' Boolean and the small integer types count as numeric here; values from HopSet
                ' are already Double or String because GetCompatibleHOPValue converts them first.
                Case VariantType.Integer, VariantType.Single, VariantType.Double, VariantType.Boolean, VariantType.Byte, VariantType.Short
                    If P.DataType <> HALDataType.NumericValue Then
                        Dim Ex As New ArgumentException("Type mismatch: Property " & PropertyName & " cannot be accessed as Numeric")
                        OnException(Ex)
                        Throw Ex
                    End If
                ' A String default or value requires a string property, so calling the Double
                ' overload of HopGet on a string property fails here rather than at the device.
                Case VariantType.String
                    If P.DataType <> HALDataType.StringValue Then
                        Dim Ex As New ArgumentException("Type mismatch: Property " & PropertyName & " cannot be accessed as String")
                        OnException(Ex)
                        Throw Ex
                    End If

                ' Other types, for example Long or Date, are rejected here without being passed to
                ' OnException; the caller's Catch passes the exception on.
                Case Else
                    Throw New ArgumentException("Type mismatch: Property " & PropertyName & " does not support " & TypeName(Value))
            End Select

            ' FullName is returned through the ByRef argument and used as the trace label, for
            ' example "?" & FullName for reads.
            FullName = P.FullName
            Return P.Number
        End Function

        ''' <summary>
        ''' Returns the converted value. Strings are returned as strings, all numeric types are converted
        ''' to double. Other types will return atleast as compatible type as String or throw a conversion
        ''' exception.
        ''' </summary>
        ''' <param name="Obj"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function GetCompatibleHOPValue(ByVal Obj As Object) As Object
            Select Case VarType(Obj)
                Case VariantType.Double, VariantType.String : Return Obj
                Case Else
                    Try
                        Return Convert.ToDouble(Obj)
                    Catch ex1 As Exception
                    End Try

                    Try
                        Return Convert.ToString(Obj)
                    Catch ex2 As Exception
                    End Try

                    ' Reached only when neither conversion succeeded.
                    Throw New ArgumentException("Unable to convert " & TypeName(Obj) & " to compatible HAL data type")
            End Select
        End Function

        ''' <summary>
        ''' Builds a read command: "?", the reference type character, the data type character, then
        ''' the number in decimal. For HOP property 12 this is "?H", the data type character and
        ''' "12".
        ''' </summary>
        Private Function GetValueCmd(ByVal ReferenceType As HALReferenceType, ByVal DataType As HALDataType, ByVal Number As Integer) As String
            Return "?" & Chr(ReferenceType) & Chr(DataType) & Number
        End Function

        ''' <summary>
        ''' Builds a write command "&gt;" + reference character + data type character + number + "="
        ''' + value text, and returns the value text through ValueString so callers can trace
        ''' "name=value".
        ''' </summary>
        Private Function SetValueCmd(ByVal ReferenceType As HALReferenceType, ByVal Number As Integer, ByVal Value As Object, Optional ByRef ValueString As String = "") As String
            Dim DataType As HALDataType = HALDataType.NumericValue

            Select Case VarType(Value)
                Case VariantType.Boolean
                    ' Booleans are written as numeric 1 or 0 and keep the NumericValue data type
                    ' set above.
                    If CBool(Value) Then ValueString = "1" Else ValueString = "0"
                Case VariantType.String
                    ' Strings are passed through ConvertToTransmitString before being placed after
                    ' "=", and the data type character becomes the string type.
                    ValueString = HalDevice.ConvertToTransmitString(CStr(Value))
                    DataType = HALDataType.StringValue
                Case VariantType.Integer, VariantType.Byte, VariantType.Double, VariantType.Long, VariantType.Short, VariantType.Single
                    ' All numeric types go through Double and are formatted with the invariant
                    ' culture, so a decimal point is sent whatever the local culture.
                    ValueString = aiLibrary.UnitsFormatter.FormatSigFigs(Convert.ToDouble(Value), System.Globalization.CultureInfo.InvariantCulture, 6, 7, True)
                    DataType = HALDataType.NumericValue
                Case Else
                    Throw New ArgumentException("Unable to assign a value of type " & TypeName(Value))
            End Select

            Return ">" & Chr(ReferenceType) & Chr(DataType) & Number & "=" & ValueString
        End Function

        ''' <summary>
        ''' Queues a numeric read and returns the response object at once; DefaultValue is passed
        ''' with it to Queue, and OnResponse, when given, is passed along too.
        ''' </summary>
        Protected Friend Overridable Function Queue_GetValue(ByVal ReferenceType As HALReferenceType, ByVal Number As Integer, ByVal DefaultValue As Double, Optional ByVal TraceName As String = "", Optional ByVal OnResponse As ResponseCallback = Nothing) As INumericResponse
            Return Me.Queue(Me.GetValueCmd(ReferenceType, HALDataType.NumericValue, Number), DefaultValue, TraceName, OnResponse)
        End Function


        ''' <summary>
        ''' String form of the queued read; the command carries the string data type character.
        ''' </summary>
        Protected Friend Overridable Function Queue_GetValue(ByVal ReferenceType As HALReferenceType, ByVal Number As Integer, ByVal DefaultValue As String, Optional ByVal TraceName As String = "", Optional ByVal OnResponse As ResponseCallback = Nothing) As IStringResponse
            Return Me.Queue(Me.GetValueCmd(ReferenceType, HALDataType.StringValue, Number), DefaultValue, False, TraceName, OnResponse)
        End Function

        ''' <summary>
        ''' Queues a write with the trace label "name=value"; the value text comes from SetValueCmd,
        ''' so its type rules apply here.
        ''' </summary>
        Protected Friend Overridable Sub Queue_SetValue(ByVal ReferenceType As HALReferenceType, ByVal Number As Integer, ByVal Value As Object, Optional ByVal ExpectResponse As Boolean = True, Optional ByVal ValueName As String = "")
            Dim ValS As String = ""
            Dim S As String = Me.SetValueCmd(ReferenceType, Number, Value, ValS)
            Me.Queue(S, ValueName & "=" & ValS)
        End Sub


        ''' <summary>
        ''' Sends a numeric read through Send and returns the Double result, passing DefaultValue
        ''' along; Queue selects whether Send queues the command.
        ''' </summary>
        Protected Friend Overridable Function GetValue(ByVal ReferenceType As HALReferenceType, ByVal Number As Integer, ByVal DefaultValue As Double, Optional ByVal Queue As Boolean = False, Optional ByVal TraceName As String = "", Optional ByVal Callback As ResponseCallback = Nothing) As Double
            Return Me.Send(Me.GetValueCmd(ReferenceType, HALDataType.NumericValue, Number), DefaultValue, Queue, TraceName, Callback, False)
        End Function


        ''' <summary>
        ''' String counterpart of the numeric read; this overload passes no callback.
        ''' </summary>
        Protected Friend Overridable Function GetValue(ByVal ReferenceType As HALReferenceType, ByVal Number As Integer, ByVal DefaultValue As String, Optional ByVal Queue As Boolean = False, Optional ByVal TraceName As String = "") As String
            Return Me.Send(Me.GetValueCmd(ReferenceType, HALDataType.StringValue, Number), DefaultValue, Queue, TraceName, False, Nothing, False)
        End Function

        ''' <summary>
        ''' Write-only indexed property: the assigned value becomes a "&gt;" command with
        ''' SetValueCmd and is sent with the given Queue and ExpectResponse flags, traced as
        ''' "name=value".
        ''' </summary>
        Protected Friend Overridable WriteOnly Property SetValue(ByVal ReferenceType As HALReferenceType, ByVal Number As Integer, Optional ByVal Queue As Boolean = False, Optional ByVal ExpectResponse As Boolean = True, Optional ByVal ValueName As String = "") As Object
            Set(ByVal Value As Object)
                Dim ValS As String = ""
                Dim S As String = Me.SetValueCmd(ReferenceType, Number, Value, ValS)
                Me.Send(S, Queue, ExpectResponse, ValueName & "=" & ValS, False)
            End Set
        End Property

        '******************************* HOP SPECIFIC FUNCTIONS ****************************************************
        Protected Friend Function HopGet(ByVal PropertyName As String, ByVal DefaultValue As String) As String
            ' Sends at once instead of queuing.
            Return HopGet(PropertyName, DefaultValue, False)
        End Function

        ''' <summary>
        ''' The string default both selects the string data type in GetHopReference and is passed on
        ''' to GetValue.
        ''' </summary>
        Protected Friend Function HopGet(ByVal PropertyName As String, ByVal DefaultValue As String, ByVal Queue As Boolean) As String
            Dim FullName As String = ""
            Dim Ref As Integer

            Try
                Ref = GetHopReference(PropertyName, DefaultValue, False, FullName)
            Catch ex As Exception
                OnException(ex)
                Throw ex
            End Try

            ' Failures from GetHopReference have already been thrown, so only a name that resolved
            ' reaches the device.
            Return Me.GetValue(HALReferenceType.HOP, Ref, DefaultValue, Queue, "?" & FullName)
        End Function

        ''' <summary>
        ''' Queued numeric read by name; the response object is returned before the device has
        ''' answered, and the full name is used as its trace label.
        ''' </summary>
        Protected Friend Function Queue_HopGet(ByVal PropertyName As String, Optional ByVal DefaultValue As Double = 0.0, Optional ByVal OnResponse As ResponseCallback = Nothing) As INumericResponse
            Dim FullName As String = ""
            Dim Ref As Integer

            Try
                Ref = GetHopReference(PropertyName, DefaultValue, False, FullName)
            Catch ex As Exception
                OnException(ex)
                Throw ex
            End Try

            Return Queue_GetValue(HALReferenceType.HOP, Ref, DefaultValue, FullName, OnResponse)
        End Function


        ''' <summary>
        ''' String counterpart of Queue_HopGet; passing a String default is what selects this
        ''' overload and the string type check.
        ''' </summary>
        Protected Friend Function Queue_HopGet(ByVal PropertyName As String, ByVal DefaultValue As String, Optional ByVal OnResponse As ResponseCallback = Nothing) As IStringResponse
            Dim FullName As String = ""
            Dim Ref As Integer

            Try
                Ref = GetHopReference(PropertyName, DefaultValue, False, FullName)
            Catch ex As Exception
                OnException(ex)
                Throw ex
            End Try

            Return Queue_GetValue(HALReferenceType.HOP, Ref, DefaultValue, FullName, OnResponse)
        End Function

        ''' <summary>
        ''' Sends at once instead of queuing.
        ''' </summary>
        Protected Friend Function HopGet(ByVal PropertyName As String, ByVal DefaultValue As Double) As Double
            Return HopGet(PropertyName, DefaultValue, False)
        End Function


        ''' <summary>
        ''' A Double default requires a numeric property; asking a string property this way throws
        ''' ArgumentException in GetHopReference.
        ''' </summary>
        Protected Friend Function HopGet(ByVal PropertyName As String, ByVal DefaultValue As Double, ByVal Queue As Boolean) As Double
            Dim FullName As String = ""
            Dim Ref As Integer

            Try
                Ref = GetHopReference(PropertyName, DefaultValue, False, FullName)
            Catch ex As Exception
                OnException(ex)
                Throw ex
            End Try

            Return Me.GetValue(HALReferenceType.HOP, Ref, DefaultValue, Queue, "?" & FullName, Nothing)
        End Function

        ''' <summary>
        ''' Shorthand for a write that is sent at once and waits for a response.
        ''' </summary>
        Protected Friend WriteOnly Property HopSet(ByVal PropertyName As String) As Object
            Set(ByVal value As Object)
                Me.HopSet(PropertyName, False, True) = value
            End Set
        End Property

        ''' <summary>
        ''' Like the single-argument form but lets the caller queue the write; a response is still
        ''' expected.
        ''' </summary>
        Protected Friend WriteOnly Property HopSet(ByVal PropertyName As String, ByVal Queue As Boolean) As Object
            Set(ByVal value As Object)
                Me.HopSet(PropertyName, Queue, True) = value
            End Set
        End Property

        ''' <summary>
        ''' The value is normalised before validation, so an Integer or Boolean assigned to a
        ''' numeric property passes the type check as Double.
        ''' </summary>
        Protected Friend WriteOnly Property HopSet(ByVal PropertyName As String, ByVal Queue As Boolean, ByVal ExpectResponse As Boolean) As Object
            Set(ByVal value As Object)
                Dim V As Object = GetCompatibleHOPValue(value)
                Dim FullName As String = ""
                Dim Ref As Integer
                Try
                    Ref = GetHopReference(PropertyName, V, True, FullName)
                Catch ex As Exception
                    OnException(ex)
                    Throw ex
                End Try

                ' The normalised value is written, so a Boolean goes out as formatted 1 or 0
                ' through the numeric branch of SetValueCmd.
                Me.SetValue(HALReferenceType.HOP, Ref, Queue, ExpectResponse, FullName) = V
            End Set
        End Property

        '************************************************************************************************************
        '********************************* END OF HOP FUNCTIONS *****************************************************
        '************************************************************************************************************
#End Region

#Region "Construction          - Construction methods and support for specific applications - Connect, ConnectWithinApp, ResetToBootloader"

        ''' <summary>
        ''' The heartbeat is stopped first so its thread cannot call into support objects while
        ''' ShutDown runs or after the base has closed the medium.
        ''' </summary>
        Public Overrides Sub Close()
            StopHeartBeat()
            ShutDown()
            MyBase.Close()
        End Sub

        ''' <summary>
        ''' When the device is not active only a plain Close is done; otherwise the device is sent
        ''' the hard reset command and the medium closed.
        ''' </summary>
        Public Overridable Sub CloseAndReset()
            If Not Me.IsActive Then
                Me.Close()
                Exit Sub
            End If

            StopHeartBeat()
            ShutDown()
            ' Errors are suppressed because the device is expected to drop the link once it
            ' resets.
            Me.SupressCommunicationErrors = True
            ' Sent without queuing and without expecting a reply.
            Send(">HN11=1", False, False, "Hard Reset Command", False)

            ' Waits up to about 10 s for the reset command to leave the port before the medium
            ' is closed.
            Dim Waited As Stopwatch = Stopwatch.StartNew
            Do While IsDataPendingToTransmit AndAlso Waited.ElapsedMilliseconds < 10000
                Thread.Sleep(10)
            Loop

            MyBase.Close()
        End Sub

        ''' <summary>
        ''' Causes shutdown to functional support objects
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overridable Sub ShutDown()
            ' Asks each IAppSupportObject field to shut down, in the order GetFields returns them.
            Dim Fields() As System.Reflection.FieldInfo = Me.GetType.GetFields(Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            For Each F As Reflection.FieldInfo In Fields
                Dim o As Object = F.GetValue(Me)
                Dim iAppSupport As IAppSupportObject = TryCast(o, IAppSupportObject)

                If iAppSupport Is Nothing Then Continue For
                iAppSupport.Shutdown()
            Next
        End Sub

        ''' <summary>
        ''' Called after initial connection is established by aiDevice, bootloader application or other HAL application
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overrides Sub Initialize()
            ' Every error that escapes becomes a critical CommunicationException, so a failure in
            ' any step aborts the connection. Failures reading UnitID and the HAL, filesystem and
            ' script versions are only reported, and those steps are skipped.
            Try
                Dim ModelString As String = ""

                With _Info
                    ' The reply is parsed into model, firmware version and application number; a
                    ' malformed reply throws InvalidDataException, which the outer Catch wraps.
                    Dim S As String = Send("?HS2", "", False, "Query device version", False, Nothing, False)
                    ParseSoftwareVersionString(S, ModelString, .FirmwareVersion, .ApplicationNumber)

                    'Validate the device model.
                    If Me.DeviceModel Is Nothing OrElse ModelString <> Me.DeviceModel.Name Then Throw New NotSupportedException("Cannot connect to device " & ModelString & " with class " & TypeName(Me))

                    Me.Trace.Add("Reading Device Identification")
                    ' Runs only after the model check above, which throws NotSupportedException
                    ' when the reported model is not this class's DeviceModel.
                    .Model = aiModel.GetModel(ModelString)

                    'Read the rest of the info from the device
                    Try
                        ' A failure here is reported as critical but does not stop Initialize;
                        ' UnitID is then left as it was, and the flash UnitID check below fails.
                        .UnitID = New UnitID(Send("?HS1", "", False, "Query UnitID", False, Nothing, True))
                    Catch ex As Exception
                        Me.OnException(New aiDeviceException("Error reading UnitID:" & ex.Message, ex, ExceptionSeverity.Critical))
                    End Try

                    Try
                        ' The reply is parsed with "[" and "]" as delimiters, like the other
                        ' version replies.
                        .HALVersion = Version.Parse(Send("?HS3", "", False, "Query HAL Version", False, Nothing, True), "["c, "]"c)
                    Catch ex As Exception
                        Me.OnException(New aiDeviceException("Error reading HAL ID:" & ex.Message, ex, ExceptionSeverity.Critical))
                    End Try

                    Try
                        ' This version is later passed to the FlashFileSystem constructor, so a
                        ' failure here still reaches that constructor.
                        .FileSytemVersion = Version.Parse(Send("?HS4", "", False, "Query Filesystem Version", False, Nothing, True), "["c, "]"c)
                    Catch ex As Exception
                        Me.OnException(New aiDeviceException("Error reading Filesystem version:" & ex.Message, ex, ExceptionSeverity.Critical))
                    End Try

                    Try
                        .ScriptProcessorVersion = Version.Parse(Send("?HS5", "", False, "Query VTP Version", False, Nothing, True), "["c, "]"c)
                    Catch ex As Exception
                        Me.OnException(New aiDeviceException("Error reading Filesystem version:" & ex.Message, ex, ExceptionSeverity.Critical))
                    End Try
                End With

                'Create the hop metadata table
                Try
                    ' Must succeed before ChangeToMaximumBaudRate, which writes Comm.Baud through
                    ' HopSet and so needs the property table.
                    _HOP = HopApplicationMetaData.GetApplicationDefinition(_Info)
                Catch ex As Exception
                    Throw New aiDeviceException("Unable to load application info :" & ex.Message, ex, ExceptionSeverity.Critical)
                End Try

                'Validate the local prop table
                If _HOP Is Nothing Then
                    ' A table that comes back as Nothing is treated like a load failure and aborts
                    ' Initialize.
                    Throw New aiDeviceException("Unable to load HOP property information: No properties returned.", ExceptionSeverity.Critical)
                End If

                ' Identification is done at the connection's starting rate; only after that is the
                ' link raised to the highest supported rate.
                ChangeToMaximumBaudRate()
                'Check for any System errors
                Me.Trace.Add("Checking for system errors")
                CheckSystemErrors()

                'Load the flash
                Me.Trace.Add("Reading flash contents")
                ' Flash is read after the rate increase, so the file transfer runs at the faster
                ' rate.
                _Flash = New FileSystems.FlashFileSystem(Me, Info.FileSytemVersion)
                ' Serial number and hardware version are read before the firmware version, and
                ' failures there are reported without aborting.
                ReadBasicInfoFromFlash()

                ' Cleared first so that any exit below leaves no earlier value behind.
                _FirmwareVersion = Nothing

                'Read the firmware image information from the flash
                Try
                    With _Flash
                        If Not .IsCorrupt Then
                            ' A missing version file is not an error: Exit Try leaves
                            ' FirmwareVersion as Nothing with nothing reported.
                            Dim Fv As File = .Item(FileID.FlashVersion)
                            If Fv Is Nothing Then Exit Try
                            If Fv.IsPartiallyLoaded Then .FullyLoad(Fv)

                            With Fv
                                ' Items 2 to 5 hold setup date, image number, initials and
                                ' comments; the defaults "" and -1 make a missing date or image
                                ' fail the checks below.
                                Dim ImageSetupString As String = .ItemValue(2, "")
                                Dim Image As Integer = .ItemValue(3, -1)
                                Dim ImageInitials As String = .ItemValue(4, "")
                                Dim ImageComments As String = .ItemValue(5, "")

                                Dim DT As Date

                                ' The date is parsed with the current culture; a date that does
                                ' not parse, or an image below 0, is reported as corrupted
                                ' firmware information and FirmwareVersion stays Nothing.
                                If Not Date.TryParse(ImageSetupString, DT) Then Throw New ArgumentException("Setup date '" & ImageSetupString & "' is invalid")
                                If Image < 0 Then Throw New ArgumentException("Image number is invalid or missing")

                                _FirmwareVersion = New FirmwareVersionDescriptor(DT, Image, ImageInitials, ImageComments)
                            End With

                        End If
                    End With

                Catch ex As Exception
                    ' Reported as critical but not thrown, so Initialize goes on to the corruption
                    ' check.
                    OnException(New aiDeviceException("Flash firmware version information is corrupted:" & ex.Message, ex, ExceptionSeverity.Critical))
                End Try

                ' Assumed corrupted until proven otherwise: every Exit Try and exception below
                ' leaves it True.
                _IsCorrupted = True
                Try
                    'The filesystem is only considered intact if the unit parameter data file holds
                    'a valid UnitID matching the one reported by the device.
                    With _Flash
                        If Not .IsCorrupt Then
                            Dim U As File = .Item(FileID.UnitParameterData)
                            If U Is Nothing Then Exit Try
                            If U.IsPartiallyLoaded Then .FullyLoad(U)

                            With U
                                Dim UnitIDText As String = .ItemValue(1, "")
                                Dim FlashUnitID As UnitID = New UnitID(UnitIDText)
                                If Not FlashUnitID.IsValid Then Exit Try
                                ' The flash UnitID must equal the one the device reported; if the
                                ' earlier UnitID read failed this comparison fails too.
                                If FlashUnitID <> _Info.UnitID Then Exit Try
                                ' Options default to "none" when item 5 is absent, and are set
                                ' only when the UnitID check passes.
                                _Info.Options = U.ItemValue(5, "none")
                                _IsCorrupted = False
                            End With
                        End If
                    End With
                Catch
                    'Darn it, leave Corrupted=True
                End Try


                ' Capabilities and scripting are still created when the flash is corrupted; the
                ' notification below tells the user instead of aborting.
                _Capabilities = CreateCapabilities(Me, _Info)
                _Scripting = New ScriptingManager(Me)

                If _IsCorrupted Then
                    Me.OnException(New aiDeviceException("Flash filesystem is corrupted. Application operation will be severly restricted. Please contact technical support immediately for assistance.", ExceptionSeverity.Critical))
                End If
            Catch ex As Exception
                'Shut the connection if we have errors setting up
                OnException(ex)
                ' The original error is reported first and then wrapped, so callers always get a
                ' CommunicationException from a failed Initialize.
                Throw New CommunicationException("Unable to establish communications: " & ex.Message, ex, ExceptionSeverity.Critical)
            End Try
        End Sub

        ''' <summary>
        ''' Shared so Connect can parse the reply before any subclass instance exists. Model is the
        ''' text before the first space, and the version comes from the "[...]" part.
        ''' </summary>
        Friend Shared Sub ParseSoftwareVersionString(ByVal HS2String As String, ByRef Model As String, ByRef SoftwareVersion As Version, ByRef ApplicationNumber As Integer)
            ' Both checks are evaluated because Or does not short-circuit; failing either one
            ' throws.
            If Not HS2String.Contains("Software Version") Or Not HS2String.StartsWith("AI-") Then Throw New System.IO.InvalidDataException("Malformed software version string: Does not contain 'Software Version' or does not start with 'AI-'")

            ' A reply starting with "AI-" but without a space has no model part and is rejected.
            Dim SC As Integer = HS2String.IndexOf(" "c)
            If SC < 0 Then Throw New System.IO.InvalidDataException("Cannot determine product type: Version string does not contain any spaces.")
            Model = HS2String.Substring(0, SC)
            Try
                SoftwareVersion = Version.Parse(HS2String, "["c, "]"c)
            Catch ex As Exception
                Throw New System.IO.InvalidDataException("Cannot read software version: " & ex.Message, ex)
            End Try

            ' Stays -1 when no application number is present; Connect and
            ' DoesObjectTypeSupportApplication then compare against -1.
            ApplicationNumber = -1
            SC = HS2String.IndexOf("("c)
            ' Index 0 cannot hold "(" because the reply must start with "AI-", so SC > 0 covers
            ' every case where "(" is present.
            If SC > 0 Then
                Dim E As Integer = HS2String.IndexOf(")")
                If E > SC Then
                    ' The number between the first "(" and the first ")" must be a plain integer,
                    ' for example "(12)" gives 12. If ")" does not come after "(", the number
                    ' stays -1; a non-integer throws.
                    If Not Integer.TryParse(HS2String.Substring(SC + 1, E - SC - 1), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, ApplicationNumber) Then Throw New System.IO.InvalidDataException("Illegal application number in software version string " & HS2String)
                End If
            End If
        End Sub


        ''' <summary>
        ''' Fills the serial number and hardware version in Info from the unit parameter data file.
        ''' When the flash is missing or corrupt nothing is read and the fields keep their values.
        ''' </summary>
        Protected Overridable Sub ReadBasicInfoFromFlash()
            If _Flash Is Nothing Then Exit Sub
            If _Flash.IsCorrupt Then Exit Sub
            ' Reloads the whole filesystem first so the values come from the device rather than
            ' from earlier contents.
            _Flash.ReLoad(True)

            ' A missing file is reported as critical but Initialize carries on; serial and
            ' hardware version are then left unset.
            Dim UnitData As File = _Flash.Item(FileID.UnitParameterData)
            If UnitData Is Nothing Then
                Me.OnException(New FileSystemException("Unit parameter data file is missing", Nothing, ExceptionSeverity.Critical))
            Else
                With UnitData
                    Try
                        ' Item 3 holds the serial; the default "-1" and any parse failure both
                        ' lead to a serial made from -1.
                        _Info.Serial = SerialNumber.Parse(.ItemValue(3, "-1"))
                    Catch ex As Exception
                        _Info.Serial = SerialNumber.Create(-1)
                        Me.OnException(New FileSystemException("Unable to read serial number from flash: " & ex.Message, ex, ExceptionSeverity.Critical))
                    End Try

                    Try
                        ' Item 4 holds the hardware version in "[...]" form; on failure it becomes
                        ' 0.0 and is reported.
                        _Info.HardwareVersion = Version.Parse(.ItemValue(4, ""), "["c, "]"c)
                    Catch ex As Exception
                        _Info.HardwareVersion = New Version(0, 0)
                        Me.OnException(New FileSystemException("Unable to read hardware version from flash: " & ex.Message, ex, ExceptionSeverity.Critical))
                    End Try
                End With
            End If
        End Sub

        ''' <summary>
        ''' Forces device into bootloader and returns connection to bootloader.
        ''' DeviceClass instances are changed to net null
        ''' </summary>
        ''' <remarks></remarks>
        Friend Function ResetToBootloader() As HALBootloader
            ' Stops the heartbeat first so no polling runs while the device is reset and the
            ' medium is handed over.
            StopHeartBeat()

            Dim HostBackChannel As CommunicationMedium = Nothing
            ' Over USB, the bootloader is reached through a COM port when the model lists COM as a
            ' bootloader medium, so the matching port has to be found before the reset.
            If Me.ConnectedVia.MediumType = CommunicationMediumType.USB And DeviceModel.BootLoaderMediums.Contains(CommunicationMediumType.COM) Then
                Dim Found As Boolean = False

                ' Each port is probed at 9600 baud, 8 data bits, no parity, one stop bit. A port
                ' that fails to open is closed and skipped.
                For Each D As ComPortDescriptor In ComPort.AvailableMediums
                    Dim PortDevice As New HalDevice
                    Dim s As ComPort

                    Try
                        s = ComPort.Connect(New ComPortDescriptor(D.PortName, 9600, System.IO.Ports.Parity.None, 8, System.IO.Ports.StopBits.One))
                        ' Holds a break condition for 250 ms before the device is opened on the
                        ' port.
                        s.Break = True
                        Thread.Sleep(250)
                        s.Break = False
                        PortDevice.Open(s, Nothing)
                    Catch ex As Exception
                        'Fine next
                        If PortDevice IsNot Nothing AndAlso PortDevice.IsConnected Then PortDevice.Close()
                        Continue For
                    End Try


                    Try
                        ' The first reply is discarded and the UnitID is taken from the second,
                        ' with quotes and carriage returns stripped.
                        Dim inf As String = PortDevice.Send("?HS1", "", False, "Locate device on COM port", False, Nothing, False)
                        inf = PortDevice.Send("?HS1", "", False, "", False, Nothing, True).Replace("""", "").Replace(vbCr, "")

                        Dim u As UnitID = New UnitID(inf)
                        ' Both sides of And are evaluated; only a valid UnitID equal to this
                        ' device's counts as a match.
                        If u.IsValid And u = Me.UnitID Then
                            ' The matching port is detached as a raw medium to serve as the
                            ' bootloader channel. Ports that do not match are closed before the
                            ' next port is tried.
                            HostBackChannel = PortDevice.CloseAndExtractMedium
                            Exit For
                        End If
                    Catch ex As Exception
                        PortDevice.Close()
                    End Try

                    ' Ports that do not match are closed before the next one is tried.
                    If PortDevice IsNot Nothing AndAlso PortDevice.IsConnected Then PortDevice.Close()
                    PortDevice = Nothing
                Next


                ' In the USB case, failing to find the device on any COM port aborts before the
                ' reset is sent.
                If HostBackChannel Is Nothing Then
                    Throw New CommunicationException("Unable to locate device on COM in order to intercept the bootloader", Nothing, ExceptionSeverity.Critical)
                End If
            End If

            ' On a serial link the device is first brought to 9600, the same rate the back channel
            ' is set to below.
            If Me.ConnectedVia.MediumType = CommunicationMediumType.COM Then
                Me.ChangeBaudRate(9600)
            End If

            Try
                ' Errors are suppressed because the reset is expected to break the link; any
                ' exception in this block is ignored.
                SupressCommunicationErrors = True
                Send(">HN11=1", False, False, "System reset (for bootloader intercept)", False)
                Dim c As Integer = 0

                ' Polls every 5 ms, up to 2000 times (about 10 s), for the reset command to leave
                ' the port.
                Do
                    Thread.Sleep(5)
                    c = c + 1
                Loop While IsDataPendingToTransmit AndAlso c < 2000
            Catch ex As Exception
            End Try


            ' Without a COM back channel found above, this object's own medium is detached and
            ' reused, and set to 9600 when it is a COM port.
            If HostBackChannel Is Nothing Then
                HostBackChannel = CloseAndExtractMedium()
                Dim BackChannelPort As ComPort = TryCast(HostBackChannel, ComPort)
                If BackChannelPort IsNot Nothing Then BackChannelPort.ChangeBaudRate(9600)
            End If

            ' The bootloader is intercepted on the back channel before this object is closed; the
            ' medium no longer belongs to this object at that point.
            Dim B As HALBootloader = HALBootloader.Intercept(HostBackChannel, 10000, 150)
            Me.Close()
            Return B
        End Function


#Region "Device based connect"
        ''' <summary>
        ''' Connects to the specified descriptor. This call will raise an exception if this object
        ''' is already connected. Only HalApplication derived classes support this method - IAD devices throw a not supported
        ''' exception.
        ''' </summary>
        ''' <param name="Medium">A descriptor for the medium to be connected to.</param>
        ''' <remarks>Generally called by the monitoring system </remarks>
        Friend Shared Function Connect(ByVal Medium As CommunicationMedium, Optional ByVal aiDeviceType As System.Type = Nothing) As aiDevice
            ' Shared entry point: a generic HalDevice probes the medium, and the medium is then
            ' moved to the matching subclass or to the bootloader.
            Dim D As HalDevice = Nothing

            Try
                'First, connect to establish firmware information.
                D = New HalDevice
                ' A short 500 ms command timeout keeps the probe from waiting long when the device
                ' is in the bootloader, where a timeout selects the bootloader path.
                D.CommandTimeoutMS = 500
                D.Open(Medium, Nothing)


                'Now identify the correct version.
                Dim S As String = D.Send("?HS2", "", False, "Query device model", False, Nothing, True)
                Dim DeviceModel As String = ""
                Dim SoftwareVersion As Version = Nothing
                Dim ApplicationNumber As Integer = -1

                ' A malformed reply throws InvalidDataException, which goes to the general Catch
                ' and closes the probe.
                ParseSoftwareVersionString(S, DeviceModel, SoftwareVersion, ApplicationNumber)

                'now find a class that supports this software version.
                Dim compatType As System.Type = Nothing
                Dim failReason As Exception = Nothing

                ' With a type given, only that type is tested and its failure reason is thrown;
                ' the assembly is not searched.
                If aiDeviceType IsNot Nothing Then
                    If DoesObjectTypeSupportApplication(aiDeviceType, DeviceModel, SoftwareVersion, ApplicationNumber, failReason) Then
                        compatType = aiDeviceType
                    Else
                        Dim versionMsg As String = DeviceModel & " [Application " & ApplicationNumber & ", Software Version " & SoftwareVersion & "]"

                        If failReason IsNot Nothing Then Throw failReason
                        Throw New NotSupportedException("Object type " & aiDeviceType.Name & " does not support " & versionMsg)
                    End If

                End If


                'If we are not given a strong object type then search all of them
                If compatType Is Nothing Then
                    ' first get all of the types that are in the base class
                    Dim ProgramAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
                    ' Without a type, every type in this assembly is tested in GetTypes order, and
                    ' the first match wins.
                    Dim AssemblyTypes() As System.Type = ProgramAssembly.GetTypes

                    ' now process each type within the executing assembly. Look for classes that inherit from the halbase
                    ' class and also have the halApplicationAttribute set.
                    For Each CandidateType As System.Type In AssemblyTypes
                        If DoesObjectTypeSupportApplication(CandidateType, DeviceModel, SoftwareVersion, ApplicationNumber, Nothing) Then compatType = CandidateType : Exit For
                    Next
                End If

                If compatType IsNot Nothing Then
                    ' The True argument allows the non-public constructor, since derived
                    ' constructors depend on the Friend constructor of this class.
                    Dim newU As aiDevice = CType(System.Activator.CreateInstance(compatType, True), aiDevice)
                    ' create and open the new object.
                    newU.Open(D.CloseAndExtractMedium(), Nothing)
                    D = Nothing
                    Return newU
                Else
                    Throw New NotSupportedException("Unable to locate handing class for Device=" & DeviceModel & " Version=" & SoftwareVersion & " App=" & ApplicationNumber)
                End If

            Catch ex As HuhException
                'Just means its in bootloader
                Return HALBootloader.Connect(D.CloseAndExtractMedium)
            Catch ex As TimeoutException
                'Bootloader formatting chracters.
                Return HALBootloader.Connect(D.CloseAndExtractMedium)
            Catch ex As Exception
                ' For any other error the probe device is closed before rethrowing, so its medium
                ' is released.
                If D IsNot Nothing Then D.Close()
                Throw ex
            End Try
        End Function


        ''' <summary>
        ''' Returns the value of ObjectType if it is an instanace of the application class that handles the specified
        ''' device model, software version and application.
        ''' FailureReason is assigned an exception if the test fails.
        ''' </summary>
        ''' <param name="ObjectType"></param>
        ''' <param name="Model"></param>
        ''' <param name="SoftVersion"></param>
        ''' <param name="AppNumber"></param>
        ''' <param name="FailureReason"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Shared Function DoesObjectTypeSupportApplication(ByVal ObjectType As Type, ByVal Model As String, SoftVersion As Version, AppNumber As Integer, Optional ByRef FailureReason As Exception = Nothing) As Boolean
            ' Tests, in order, that the type is a concrete subclass, that its first
            ' DeviceModelAttribute names the model, and that its first HalApplicationAttribute
            ' matches the application number and version range. FailureReason is set whenever
            ' False is returned.
            Dim versionMsg As String = Model & " [Application " & AppNumber & ", Software Version " & SoftVersion & "]"

            'Make sure it is a valid type.
            If (ObjectType.IsClass = False OrElse ObjectType.IsAbstract = True OrElse Not ObjectType.IsSubclassOf(GetType(HALFirmwareDevice))) Then
                FailureReason = New NotSupportedException("The class " & ObjectType.Name & " is not a valid subclass of HALApplication and cannot support device communcations")
                Return False
            End If


            'Make sure the type supports the correct device model
            Dim ModelFound As Boolean = False
            ' Only the first DeviceModelAttribute counts: a mismatch returns False at once, and a
            ' match stops the scan.
            For Each att As Object In ObjectType.GetCustomAttributes(True)
                Dim mo As DeviceModelAttribute = TryCast(att, DeviceModelAttribute)
                If Not mo Is Nothing Then
                    If mo.Model.Name <> Model Then FailureReason = New NotSupportedException(ObjectType.Name & " supports " & mo.Model.Name & " devices which is not the type of device found " & versionMsg) : Return False
                    ModelFound = True
                    Exit For
                End If
            Next
            ' A type without DeviceModelAttribute skips this block and fails with the
            ' lacking-attributes reason.
            If (ModelFound) Then

                'We have a supported model. Now find a class in the list of supported models that matches the correct typ.
                For Each att As Object In ObjectType.GetCustomAttributes(True)
                    Dim mo As HalApplicationAttribute = TryCast(att, HalApplicationAttribute)

                    If Not mo Is Nothing Then
                        With mo
                            ' Only the first HalApplicationAttribute is checked; the application
                            ' number must match exactly.
                            If .Application.Number <> AppNumber Then FailureReason = New NotSupportedException(ObjectType.Name & " does not support the executing application " & versionMsg) : Return False

                            'We have a matching application number
                            If Not .MinimumSoftwareVersion Is Nothing AndAlso SoftVersion < .MinimumSoftwareVersion Then FailureReason = New NotSupportedException("The " & Model & " device is executing an older firmware version (" & SoftVersion & ") than the minimum version required by " & ObjectType.Name & " in this version of cyneLin (" & .MinimumSoftwareVersion & ")." & vbCrLf & "Please upgrade the firmware using the update utility available at www.device-vendor.example and try again. If you continue to experience difficulties please contact technical support.") : Return False
                            ' Both bounds are optional and inclusive: with a minimum of 2.0,
                            ' version 2.0 passes and 1.9 fails, and the same holds for the
                            ' maximum.
                            If Not .MaximumSoftwareVersion Is Nothing AndAlso SoftVersion > .MaximumSoftwareVersion Then FailureReason = New NotSupportedException("The " & Model & " device is executing a newer firmware version (" & SoftVersion & ") than the maximum version supported by " & ObjectType.Name & " in this version of cyneLin (" & .MaximumSoftwareVersion & ")." & vbCrLf & "Please downgrade the firmware using the update utility available at www.device-vendor.example and try again. If you continue to experience difficulties please contact technical support.") : Return False

                            'We have a class that supports the software version.
                            FailureReason = Nothing
                            Return True
                        End With
                    End If
                Next
            End If

            ' Reached when either attribute is missing.
            FailureReason = New NotSupportedException(ObjectType.Name & " can not handle HAL application communications. It lacks the neccessary attributes.")
            Return False

        End Function

#End Region

#Region "Connection to subclass of halFirmwareDevice"
        ''' <summary>
        ''' Attempts to locate and connect to an instance of the specified HALFirmwareDevice subclass executing the specified application. Use this method
        ''' after finding a specific instance of a device thorugh the DeviceSearchThread class. It handles the situation where an incorrect
        ''' application may be executing (via the bootloader) or if more than one class can operate within the same application number (ie MIPS or PH)
        ''' </summary>
        ''' <param name="Medium"></param>
        ''' <param name="RequiredClass"></param>
        ''' <param name="ApplicationNumber"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Friend Shared Function ConnectToApplication(ByVal Medium As CommunicationMediumDescriptor, ByVal RequiredClass As Type, ByVal ApplicationNumber As Integer) As HALFirmwareDevice
            Dim D As aiDevice = Nothing

            Try
                ' Checks the class before connecting, so a wrong type fails without touching the
                ' medium.
                If Not RequiredClass.IsSubclassOf(GetType(HALFirmwareDevice)) Then Throw New NotSupportedException("This method can only be used to locate instances of HAL application classes!")

                ' A bootloader may come back instead of the requested class; it is handled below.
                D = aiDevice.Connect(Medium, RequiredClass)

                'If the device here is a bootloader we need to force it into the correct app
                If D Is Nothing Then Return Nothing
                ' An exact type match is required; a subclass of RequiredClass does not count.
                If D.GetType Is RequiredClass Then Return CType(D, HALFirmwareDevice)

                ' Any result that is neither the required class nor a bootloader is closed and
                ' rejected.
                Dim B As HALBootloader = TryCast(D, HALBootloader)
                If B Is Nothing Then D.Close() : Throw New NotSupportedException("Cannot connect to " & D.ToString & " with class " & RequiredClass.Name)

                Try
                    ' The bootloader is asked to start the given application number and returns
                    ' the resulting device object.
                    D = B.RunApplication(ApplicationNumber, True)
                Catch ex As Exception
                    Throw New CommunicationException("Bootloader was unable to execute application " & ApplicationNumber & ":" & ex.Message, ex, ExceptionSeverity.Critical)
                End Try

                ' Checks the started application against the required class in the same exact way
                ' as above.
                If D Is Nothing Then Throw New Exception("Bootloader was unable to execute any existing application!")
                If D.GetType Is RequiredClass Then Return CType(D, HALFirmwareDevice)
                D.Close()

                Throw New CommunicationException("Bootloader was unable to execute the correct application. Expected " & RequiredClass.Name & " but got " & D.GetType.Name, Nothing, ExceptionSeverity.Critical)
            Catch ex As Exception
                ' Any failure closes the device connected so far before the exception is rethrown.
                If D IsNot Nothing Then D.Close() : D = Nothing
                Throw ex
            End Try
        End Function

#End Region

#End Region

#Region "Utility support methods - Reset device, Intercept/Create a debug window"
        ''' <summary>
        ''' Asks each IAppSupportObject field to reset to defaults; device values are not read back
        ''' here.
        ''' </summary>
        Public Overridable Sub ResetToDefaultSettings()
            Me.Trace.Add("Resetting support objects to default settings")
            Dim Fields() As System.Reflection.FieldInfo = Me.GetType.GetFields(Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)

            For Each F As Reflection.FieldInfo In Fields
                Dim o As Object = F.GetValue(Me)
                Dim iAppSupport As IAppSupportObject = TryCast(o, IAppSupportObject)

                If iAppSupport Is Nothing Then Continue For
                iAppSupport.ResetToDefaults()
            Next
        End Sub

        ''' <summary>
        ''' Displays the debugging status window used to monitor communications and immediate commands for this device
        ''' </summary>
        ''' <remarks></remarks>
        Public Overridable Function CreateDebugForm() As System.Windows.Forms.Form
            ' The form is linked to this device and returned without being shown.
            Dim DbgForm As New HAL.HALFirmwareDebugForm
            DbgForm.Link(Me)
            Return DbgForm
        End Function

#End Region

#Region "Public Methods"
        ''' <summary>
        ''' Set or return whether or not automatic polling is enabled for the device.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks>This functions is part of the control for the adjustable rate control for data updates. This will allow us to 
        ''' manually control starting and stopping the automated polling for the HAL device</remarks>
        Private Property AutomaticPollingEnable() As Boolean
            Get
                ' Backs _PollingEnable, which HeartBeat reads on each status frame.
                Return _PollingEnable
            End Get
            Set(ByVal value As Boolean)
                _PollingEnable = value
            End Set
        End Property

#End Region


    End Class
End Namespace
