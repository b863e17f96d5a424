' Drives the script processors of a firmware device by sending short text commands and reading or
' writing values through the HALFirmwareDevice it was built with. At construction it asks the
' device for scripting capabilities and creates one ScriptProcessor per processor, numbered from
' 1. Without capabilities the list stays empty and every command method throws
' NotSupportedException through CheckCapabilities. RunScript picks a processor, either by number
' or the first one found stopped or in exception, and hands it the source. Source text is
' flattened, loaded into program memory with PC and PL commands and started with PS; an integer
' source runs a flash file. Local and shared script variables map to data pool references computed
' from processor and variable numbers.
Namespace cyneLin.Scripting
Friend Class ScriptingManager : Implements IAppSupportObject
    Protected _App As HALFirmwareDevice
    ''' <summary>
    ''' Stays Nothing when the device reports no IScriptingCapabilities; CheckCapabilities relies on
    ''' that to reject commands.
    ''' </summary>
    Protected _Capabilities As IScriptingCapabilities = Nothing

    Private _Processors As New List(Of ScriptProcessor)

#Region "Construction and setup"
    Friend Sub New(ByVal App As HALFirmwareDevice)
        _App = App
        ' TryCast yields Nothing rather than throwing when the capabilities object lacks
        ' IScriptingCapabilities; the constructor then returns with no processors.
        _Capabilities = TryCast(_App.GetCapabilities, IScriptingCapabilities)
        If _Capabilities Is Nothing Then Exit Sub
        For I As Integer = 1 To _Capabilities.ScriptProcessorCount
            ' CreateProcessor is overridable and called from this constructor, so an override in a
            ' derived class runs before that class's own constructor body has set its fields.
            _Processors.Add(CreateProcessor(I))
        Next
    End Sub
    Private Sub CheckCapabilities()
        If _Capabilities Is Nothing Then Throw New NotSupportedException("This application does not support scripting")
    End Sub
#End Region

#Region "Public interface"
    Public ReadOnly Property Processors() As ObjectModel.ReadOnlyCollection(Of ScriptProcessor)
        Get
            ' A fresh read-only wrapper over the live list on each call; callers can see the
            ' processors but not add or remove them.
            Return New ObjectModel.ReadOnlyCollection(Of ScriptProcessor)(_Processors)
        End Get
    End Property
    ''' <summary>
    ''' Returns Nothing for an unknown number, unlike GetProcessorByNumber, which throws. It skips
    ''' the capability check; with scripting unsupported the list is empty, so it just returns
    ''' Nothing.
    ''' </summary>
    Default Public ReadOnly Property Processor(ByVal Number As Integer) As ScriptProcessor
        Get
            For Each P As ScriptProcessor In _Processors
                If P.Number = Number Then Return P
            Next
            Return Nothing
        End Get
    End Property

    Friend Overridable Function CreateProcessor(ByVal Number As Integer) As ScriptProcessor
        Return New ScriptProcessor(Me, Number)
    End Function
#End Region

#Region "Global processor commands"
    Friend Sub StopAllScripts(Optional ByVal Queue As Boolean = False)
        CheckCapabilities()
        ' Uses PX with processor number 0, where StopScript sends PX with a specific processor
        ' number.
        _App.Send("PX0", Queue, True, "Stop all scripts", False)
    End Sub
#End Region

#Region "Individual processor commands"
    Private Function GetProcessorByNumber(ByVal ProcessorNumber As Integer) As ScriptProcessor
        CheckCapabilities()
        For Each Processor As ScriptProcessor In _Processors
            If Processor.Number = ProcessorNumber Then Return Processor
        Next
        Throw New ArgumentException("Processor number " & ProcessorNumber & " doesn't exist")
    End Function

    ''' <summary>
    ''' Scans in list order, which is processor number order from 1, and takes the first processor
    ''' whose status is Stopped or Exception; any other state is skipped, and Nothing means none
    ''' qualified.
    ''' </summary>
    Private Function GetBestProcessorForExecution() As ScriptProcessor
        CheckCapabilities()
        For Each Processor As ScriptProcessor In _Processors
            Select Case Processor.GetProcessorStatus()
                Case ProcessorStatus.Stopped, ProcessorStatus.Exception : Return Processor ' If we find one stopped or in exception, use it, regardless
            End Select
        Next
        Return Nothing '' unsuccessful in finding one
    End Function
#End Region

#Region "Execute a new script"
    Public Function RunScript(ByVal ProcessorNumber As Integer, ByVal Source As Object) As ScriptProcessor
        CheckCapabilities()
        Dim Processor As ScriptProcessor = GetProcessorByNumber(ProcessorNumber)
        Processor.RunScript(Source)
        Return Processor
    End Function
    ''' <summary>
    ''' Throws ResourceConflictException when no processor is stopped or in exception, so a caller
    ''' must stop one first.
    ''' </summary>
    Public Function RunScript(ByVal Source As Object) As ScriptProcessor
        CheckCapabilities()
        Dim Processor As ScriptProcessor = GetBestProcessorForExecution()
        If Processor Is Nothing Then
            Throw New ResourceConflictException("No script processor are currently available to execute this script. Try stopping a script and trying again")
        Else
            Processor.RunScript(Source)
            Return Processor
        End If
    End Function

    ''' <summary>
    ''' Chooses the path by runtime type: a String is program text loaded into memory, while Short,
    ''' Integer, Byte or Long is a flash file number. Long values outside the Int32 range make
    ''' Convert.ToInt32 throw OverflowException, and any other type, including Nothing, throws
    ''' NotSupportedException.
    ''' </summary>
    Friend Sub ExecuteScript(ByVal Processor As ScriptProcessor, ByVal Source As Object)
        Select Case VarType(Source)
            Case VariantType.String
                ExecuteScriptFromCompiledSource(Processor.Number, CStr(Source))
            Case VariantType.Short, VariantType.Integer, VariantType.Byte, VariantType.Long
                ExecuteScriptFromFlash(Processor.Number, Convert.ToInt32(Source))
            Case Else
                Throw New NotSupportedException("Unable to execute script source of type " & TypeName(Source))
        End Select
    End Sub
    Friend Sub ExecuteScriptFromFlash(ByVal ProcessorNumber As Integer, ByVal FileNumber As Integer)
        CheckCapabilities()
        ' Command text is PS, processor number, F, file number, e.g. processor 2 and file 5 give
        ' PS2F5.
        _App.Send("PS" & ProcessorNumber & "F" & FileNumber, False, True, "Run Flash Script " & FileNumber & " on processor " & ProcessorNumber, True)
    End Sub

    Friend Sub ExecuteScriptFromCompiledSource(ByVal ProcessorNumber As Integer, ByVal Script As String)
        CheckCapabilities()
        ' Loading must finish before the PS<n>M command is sent, since that command executes the
        ' program held in memory.
        LoadScriptIntoMemory(Script)    '' Load program
        _App.Send("PS" & ProcessorNumber & "M", False, True, "Execute script on " & ProcessorNumber & " from memory", True)
    End Sub
#End Region

#Region "Processor Status"
    ''' <summary>
    ''' Matches the raw number against each defined ProcessorStatus value. Any number with no
    ''' matching member maps to Exception, so unexpected device values are reported as that state.
    ''' </summary>
    Friend Shared Function TranslateProcessorStatus(ByVal Status As Integer) As ProcessorStatus
        For Each State As ProcessorStatus In [Enum].GetValues(GetType(ProcessorStatus))
            If State = Status Then Return State
        Next
        Return ProcessorStatus.Exception
    End Function
#End Region

#Region "Get processor status"
    ''' <summary>
    ''' Register address is processor times 100 plus register, e.g. register 3 of processor 2 is
    ''' 203.
    ''' </summary>
    Private Function CalculateProcessorRegister(ByVal Processor As Integer, ByVal Register As Integer) As Integer
        Return (Processor * 100) + Register
    End Function
    ''' <summary>
    ''' Reads register 3 of the processor's block from the VTP reference space. -2.0 is the default
    ''' value handed to GetValue, and Queue and Callback are passed straight through.
    ''' </summary>
    Friend Function GetProcessorStatus(ByVal ProcessorNumber As Integer, Optional ByVal Queue As Boolean = False, _
                            Optional ByVal Callback As ResponseCallback = Nothing) As Double
        Return _App.GetValue(HALFirmwareDevice.HALReferenceType.VTP, _
                                CalculateProcessorRegister(ProcessorNumber, 3), _
                                -2.0, _
                                Queue, "Get Processor " & ProcessorNumber & " Status", _
                                Callback)
    End Function
#End Region

#Region "Program commands"
    ''' <summary>
    ''' Only CRLF pairs are removed, so lone CR or LF characters stay in the text. The loop sends
    ''' slices of at most 200 original characters; e.g. 450 characters go as 200, 200 and 50.
    ''' Because the loop runs up to and including Length, a length of zero or an exact multiple of
    ''' 200 ends with an empty PL command.
    ''' </summary>
    Private Sub LoadScriptIntoMemory(ByVal Script As String)
        CheckCapabilities()

        '' Flatten into a single line
        Script = Script.Replace(vbCrLf, "")

        ' Clear program memory
        With _App
            .Send("PC", False, True, "Clear program memory", True)

            ' Load new program one string at a time
            For I As Integer = 0 To Script.Length Step 200
                Dim Chunk As String = Script.Substring(I)
                If Chunk.Length > 200 Then Chunk = Chunk.Substring(0, 200)
                ' Quotes are doubled after slicing, so the 200-character limit applies to the
                ' original text and an escaped pair is never split across chunks; the sent chunk
                ' and the logged length can therefore exceed 200.
                Chunk = Chunk.Replace("""", """""")
                .Send("PL""" & Chunk & """", False, True, "Load program chunk " & I & " length " & Chunk.Length, True)
            Next
        End With
    End Sub

    Private Sub ProgramStart(ByVal ProcessorNumber As Integer, Optional ByVal Queue As Boolean = False)
        CheckCapabilities()
        _App.Send("PS" & ProcessorNumber & "M", Queue, True, "Run Script from RAM on processor " & ProcessorNumber, True)
    End Sub
    ''' <summary>
    ''' Per-processor commands send a two-letter code followed by the processor number, e.g. PH3 for
    ''' processor 3; Queue is passed straight to Send.
    ''' </summary>
    Friend Sub PauseScript(ByVal Processor As Integer, Optional ByVal Queue As Boolean = False)
        CheckCapabilities()
        _App.Send("PH" & Processor, Queue, True, "Halt processor " & Processor, False)
    End Sub
    Friend Sub ResumeScript(ByVal Processor As Integer, Optional ByVal Queue As Boolean = False)
        CheckCapabilities()
        _App.Send("PR" & Processor, Queue, True, "Resume processor " & Processor, False)
    End Sub
    Friend Sub ProgramSingleStep(ByVal Processor As Integer, Optional ByVal Queue As Boolean = False)
        CheckCapabilities()
        _App.Send("PT" & Processor, Queue, True, "Single-Step processor " & Processor, False)
    End Sub
    Friend Sub StopScript(ByVal Processor As Integer, Optional ByVal Queue As Boolean = False)
        CheckCapabilities()
        _App.Send("PX" & Processor, Queue, True, "Stop processor " & Processor, False)
    End Sub
#End Region

#Region "Data access"
    ''' <summary>
    ''' Variable numbers run from 0 to ScriptLocalSize inclusive and processors from 1 to
    ''' ScriptProcessorCount; anything outside throws ArgumentException before any request is made.
    ''' The type of DefaultValue selects the overload and so the type read back.
    ''' </summary>
    Friend Function Peek(ByVal Processor As Integer, ByVal VariableNumber As Integer, ByVal DefaultValue As String, Optional ByVal Queue As Boolean = False, Optional ByVal TraceVariableName As String = Nothing) As String
        CheckCapabilities()
        If VariableNumber < 0 Or VariableNumber > _Capabilities.ScriptLocalSize Then Throw New ArgumentException("Illegal variable number " & VariableNumber)
        If Processor <= 0 Or Processor > _Capabilities.ScriptProcessorCount Then Throw New ArgumentException("Illegal processor number " & Processor)
        If TraceVariableName Is Nothing Then TraceVariableName = "Local string # " & VariableNumber & " on " & Processor
        Return _App.GetValue(HALFirmwareDevice.HALReferenceType.DataPool, CalculateLocalVariableRef(Processor, VariableNumber), DefaultValue, Queue, TraceVariableName)
    End Function
    Friend Function Peek(ByVal Processor As Integer, ByVal VariableNumber As Integer, ByVal DefaultValue As Double, Optional ByVal Queue As Boolean = False, Optional ByVal TraceVariableName As String = Nothing) As Double
        CheckCapabilities()
        If VariableNumber < 0 Or VariableNumber > _Capabilities.ScriptLocalSize Then Throw New ArgumentException("Illegal variable number " & VariableNumber)
        If Processor <= 0 Or Processor > _Capabilities.ScriptProcessorCount Then Throw New ArgumentException("Illegal processor number " & Processor)
        If TraceVariableName Is Nothing Then TraceVariableName = "Local numeric # " & VariableNumber & " on " & Processor
        Return _App.GetValue(HALFirmwareDevice.HALReferenceType.DataPool, CalculateLocalVariableRef(Processor, VariableNumber), DefaultValue, Queue, TraceVariableName)
    End Function
    ''' <summary>
    ''' Write-only property with parameters: assigning to it, e.g. Poke(1, 4) = 3.5, validates like
    ''' Peek and forwards the value as an Object to the device's SetValue at the same data pool
    ''' reference.
    ''' </summary>
    Friend WriteOnly Property Poke(ByVal Processor As Integer, ByVal VariableNumber As Integer, Optional ByVal Queue As Boolean = False, Optional ByVal TraceVariableName As String = Nothing) As Object
        Set(ByVal value As Object)
            CheckCapabilities()
            If VariableNumber < 0 Or VariableNumber > _Capabilities.ScriptLocalSize Then Throw New ArgumentException("Illegal variable number " & VariableNumber)
            If Processor <= 0 Or Processor > _Capabilities.ScriptProcessorCount Then Throw New ArgumentException("Illegal processor number " & Processor)
            If TraceVariableName Is Nothing Then TraceVariableName = "Local # " & VariableNumber & " on " & Processor
            _App.SetValue(HALFirmwareDevice.HALReferenceType.DataPool, CalculateLocalVariableRef(Processor, VariableNumber), _
                          Queue, True, TraceVariableName) = value
        End Set
    End Property
    ''' <summary>
    ''' Local references are processor times 1000 plus variable, e.g. variable 15 on processor 2 is
    ''' 2015.
    ''' </summary>
    Private Function CalculateLocalVariableRef(ByVal Processor As Integer, ByVal VariableNumber As Integer) As Integer
        Return (Processor * 1000) + VariableNumber
    End Function
    ''' <summary>
    ''' Shared references start at 10000, e.g. shared variable 7 is 10007.
    ''' </summary>
    Private Function CalculateGlobalVariableRef(ByVal VariableNumber As Integer) As Integer
        Return 10000 + VariableNumber
    End Function

    ''' <summary>
    ''' Shared variables take numbers 0 to ScriptGlobalSize inclusive and need no processor number.
    ''' </summary>
    Public Function PeekShared(ByVal SharedVariableNumber As Integer, ByVal DefaultValue As String, Optional ByVal Queue As Boolean = False, Optional ByVal TraceVariableName As String = Nothing) As String
        CheckCapabilities()
        If SharedVariableNumber < 0 Or SharedVariableNumber > _Capabilities.ScriptGlobalSize Then Throw New ArgumentException("Illegal variable number " & SharedVariableNumber)
        If TraceVariableName Is Nothing Then TraceVariableName = "Shared # " & SharedVariableNumber
        Return _App.GetValue(HALFirmwareDevice.HALReferenceType.DataPool, CalculateGlobalVariableRef(SharedVariableNumber), DefaultValue, Queue, TraceVariableName)
    End Function
    Public Function PeekShared(ByVal SharedVariableNumber As Integer, ByVal DefaultValue As Double, Optional ByVal Queue As Boolean = False, Optional ByVal TraceVariableName As String = Nothing) As Double
        CheckCapabilities()
        If SharedVariableNumber < 0 Or SharedVariableNumber > _Capabilities.ScriptGlobalSize Then Throw New ArgumentException("Illegal variable number " & SharedVariableNumber)
        If TraceVariableName Is Nothing Then TraceVariableName = "Shared # " & SharedVariableNumber
        Return _App.GetValue(HALFirmwareDevice.HALReferenceType.DataPool, CalculateGlobalVariableRef(SharedVariableNumber), DefaultValue, Queue, TraceVariableName)
    End Function
    ''' <summary>
    ''' Assigning checks the number the same way and writes through SetValue at the shared
    ''' reference.
    ''' </summary>
    Friend WriteOnly Property PokeShared(ByVal SharedVariableNumber As Integer, Optional ByVal Queue As Boolean = False, Optional ByVal TraceVariableName As String = Nothing) As Object
        Set(ByVal value As Object)
            CheckCapabilities()
            If SharedVariableNumber < 0 Or SharedVariableNumber > _Capabilities.ScriptGlobalSize Then Throw New ArgumentException("Illegal variable number " & SharedVariableNumber)
            If TraceVariableName Is Nothing Then TraceVariableName = "Shared # " & SharedVariableNumber
            _App.SetValue(HALFirmwareDevice.HALReferenceType.DataPool, CalculateGlobalVariableRef(SharedVariableNumber), _
                          Queue, True, TraceVariableName) = value
        End Set
    End Property
#End Region

#Region "User interface events"
    ''' <summary>
    ''' Forwards the status refresh to every processor, in list order.
    ''' </summary>
    Private Sub QueueStatusCommands() Implements IAppSupportObject.QueueStatusCommands
        For Each P As ScriptProcessor In _Processors
            P.QueueStatusCommands()
        Next
    End Sub
#End Region

#Region "IAppSupportObject"
    Private Sub ResetToDefaults() Implements IAppSupportObject.ResetToDefaults
    End Sub
    Private Sub Shutdown() Implements IAppSupportObject.Shutdown
    End Sub
    Private Sub Synchronize() Implements IAppSupportObject.Synchronize
    End Sub
#End Region

End Class
End Namespace
