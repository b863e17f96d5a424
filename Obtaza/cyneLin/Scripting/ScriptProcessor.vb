' Represents one numbered script processor and forwards every script and variable operation to a
' shared ScriptingManager, tagging each call with its processor number. It caches the last raw
' status value and raises StatusChanged only when that value changes. The cache is updated either
' directly by a non-queued GetProcessorStatus or later by ProcessorStatusCallback when a queued
' request set up by QueueStatusCommands completes. Raw values become ProcessorStatus through
' ScriptingManager.TranslateProcessorStatus.
Namespace cyneLin.Scripting
    Friend Class ScriptProcessor
        Private _Manager As ScriptingManager = Nothing
        ''' <summary>
        ''' Set only in the constructor; this is the index passed with every per-processor manager
        ''' call.
        ''' </summary>
        Private ReadOnly _Number As Integer = Nothing
        Friend Sub New(ByVal Manager As ScriptingManager, ByVal ProcessorNumber As Integer)
            If True Then
                _Number = ProcessorNumber
                _Manager = Manager
            End If
        End Sub
        Public ReadOnly Property Number() As Integer
            Get
                Return _Number
            End Get
        End Property
        ''' <summary>
        ''' Raw status kept as a Double. Starting at -2 means the first reading that differs from
        ''' -2, including the -1 stored for a null response, raises StatusChanged.
        ''' </summary>
        Private _Status As Double = -2

        ''' <summary>
        ''' The prior value is captured before it is overwritten so the event can carry both values.
        ''' Equal values return early, so two successive readings of 1 raise only one event.
        ''' </summary>
        Private Sub SetStatus(ByVal NewStatus As Double)
            Dim PriorStatus = Me._Status
            If (Me._Status = NewStatus) Then Return
            Me._Status = NewStatus
            RaiseEvent StatusChanged(Me, New StatusChangedArgs(_Number, Me._Status, PriorStatus))
        End Sub
        Public ReadOnly Property Status As ProcessorStatus
            Get
                ' CInt rounds the stored Double half to even before translation, so 2.5 becomes 2
                ' and 3.5 becomes 4.
                Return ScriptingManager.TranslateProcessorStatus(CInt(_Status))
            End Get
        End Property
        ''' <summary>
        ''' Carries the raw Double values; NewStatus and PriorStatus translate them again on each
        ''' read.
        ''' </summary>
        Friend Class StatusChangedArgs
            Inherits EventArgs
            Public ReadOnly ProcessorNumber As Integer = Nothing
            Public ReadOnly NewStatusValue As Double = -2
            Public ReadOnly PriorStatusValue As Double = -2
            Public ReadOnly Property NewStatus As ProcessorStatus
                Get
                    Return ScriptingManager.TranslateProcessorStatus(CInt(Me.NewStatusValue))
                End Get
            End Property
            Public ReadOnly Property PriorStatus As ProcessorStatus
                Get
                    Return ScriptingManager.TranslateProcessorStatus(CInt(Me.PriorStatusValue))
                End Get
            End Property
            Friend Sub New(ByVal ProcessorNumber As Integer, ByVal NewStateValue As Double, ByVal PriorStateValue As Double)
                If True Then
                    Me.ProcessorNumber = ProcessorNumber
                    Me.NewStatusValue = NewStateValue
                    Me.PriorStatusValue = PriorStateValue
                End If
            End Sub
        End Class
        Public Event StatusChanged(ByVal Sender As Object, ByVal EventArgs As StatusChangedArgs)
        Friend Sub QueueStatusCommands()
            ' The result reaches the cache only through ProcessorStatusCallback, not through this
            ' call's return value.
            GetProcessorStatus(True, AddressOf Me.ProcessorStatusCallback)
        End Sub
        Friend Sub ProcessorStatusCallback(ByVal Response As Object, ByVal ToCommand As Object)
            ' A Nothing response is recorded as -1. Any other response goes through CDbl, which
            ' throws for a non-numeric value.
            If Response Is Nothing Then
                SetStatus(-1)
                Return
            End If
            SetStatus(CDbl(Response))
        End Sub


        Public Function GetProcessorStatus(Optional ByVal Queue As Boolean = False, Optional ByVal Callback As ResponseCallback = Nothing) As ProcessorStatus
            Dim state As Double = _Manager.GetProcessorStatus(Number, Queue, Callback)
            ' When Queue is True the returned state is not cached; the cache changes only when
            ' Callback runs, as with QueueStatusCommands.
            If (Not Queue) Then
                Me.SetStatus(state)
            End If
            Return ScriptingManager.TranslateProcessorStatus(CInt(state))
        End Function



        Sub RunScript(ByVal Source As Object)
            ' Passes the processor object itself rather than its number, unlike the pause, stop
            ' and resume calls.
            _Manager.ExecuteScript(Me, Source)
        End Sub
        Sub PauseScript(Optional ByVal Queue As Boolean = False)
            _Manager.PauseScript(Number, Queue)
        End Sub
        Sub StopScript(Optional ByVal Queue As Boolean = False)
            _Manager.StopScript(Number, Queue)
        End Sub
        Sub ResumeScript(Optional ByVal Queue As Boolean = False)
            _Manager.ResumeScript(Number, Queue)
        End Sub


        ''' <summary>
        ''' Being the default property, processor(5) reads local variable 5. Both accessors pass
        ''' Nothing as the trace name.
        ''' </summary>
        Default Public Property LocalVariable(ByVal VariableNumber As Integer, Optional ByVal DefaultValue As Double = 0, Optional ByVal Queue As Boolean = False) As Double
            Get
                Return _Manager.Peek(Number, VariableNumber, DefaultValue, Queue, Nothing)
            End Get
            Set(ByVal value As Double)
                _Manager.Poke(Number, VariableNumber, Queue, Nothing) = value
            End Set
        End Property
        ''' <summary>
        ''' The DefaultValue type selects the overload, so Peek(3, 0.0) returns a Double and Peek(3,
        ''' "") returns a String.
        ''' </summary>
        Public Function Peek(ByVal VariableNumber As Integer, ByVal DefaultValue As String, Optional ByVal Queue As Boolean = False, Optional ByVal TraceVariableName As String = Nothing) As String
            Return _Manager.Peek(_Number, VariableNumber, DefaultValue, Queue, TraceVariableName)
        End Function
        Public Function Peek(ByVal VariableNumber As Integer, ByVal DefaultValue As Double, Optional ByVal Queue As Boolean = False, Optional ByVal TraceVariableName As String = Nothing) As Double
            Return _Manager.Peek(_Number, VariableNumber, DefaultValue, Queue, TraceVariableName)
        End Function
        ''' <summary>
        ''' Used as Poke(7) = value. The value is typed Object and goes to the manager unconverted.
        ''' </summary>
        Public WriteOnly Property Poke(ByVal VariableNumber As Integer, Optional ByVal Queue As Boolean = False, Optional ByVal TraceVariableName As String = Nothing) As Object
            Set(ByVal value As Object)
                _Manager.Poke(Number, VariableNumber, Queue, TraceVariableName) = value
            End Set
        End Property


        ''' <summary>
        ''' No processor number is passed, so the result does not depend on which processor is used.
        ''' </summary>
        Public Function PeekShared(ByVal SharedVariableNumber As Integer, ByVal DefaultValue As String, Optional ByVal Queue As Boolean = False, Optional ByVal TraceVariableName As String = Nothing) As String
            Return _Manager.PeekShared(SharedVariableNumber, DefaultValue, Queue, TraceVariableName)
        End Function

        Public Function PeekShared(ByVal SharedVariableNumber As Integer, ByVal DefaultValue As Double, Optional ByVal Queue As Boolean = False, Optional ByVal TraceVariableName As String = Nothing) As Double
            Return _Manager.PeekShared(SharedVariableNumber, DefaultValue, Queue, TraceVariableName)
        End Function

        Public WriteOnly Property PokeShared(ByVal VariableNumber As Integer, Optional ByVal Queue As Boolean = False, Optional ByVal TraceVariableName As String = Nothing) As Object
            Set(ByVal value As Object)
                _Manager.PokeShared(VariableNumber, Queue, TraceVariableName) = value
            End Set
        End Property

    End Class
End Namespace
