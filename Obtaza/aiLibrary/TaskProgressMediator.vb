Option Strict On
Namespace aiLibrary
''' <summary>
''' Allows a long running task to express progress against a parent task.
''' The parent just supplies this object a reporting task and the number
''' of subtasks it has to perform. 
''' </summary>
Public Class TaskProgressMediator
    ''' <summary>
    ''' THe number of tasks that need to be completed to finalise the superTask
    ''' </summary>
    Public TaskCount As Int32 = 0
    ''' <summary>
    ''' The number of tasks completed so far
    ''' </summary>
    Public TasksComplete As Int32 = -1
    ''' <summary>
    ''' The key string from which the supertask reports
    ''' </summary>
    Public TaskDescription As String = ""
    Private SuperTask As TaskProgressCallback = Nothing

    Public Sub New(ByVal SuperTask As TaskProgressCallback)
        Me.SuperTask = SuperTask
    End Sub

    ''' <summary>
    ''' Starts the first of a number of subtasks.
    ''' </summary>
    Public Sub FirstTask(ByVal OfHowMany As Int32, ByVal Description As String)
        TasksComplete = 0
        TaskCount = OfHowMany
        TaskDescription = Description
        ' Before FirstTask runs, TaskCount is 0 and TasksComplete is -1. FirstTask must run first
        ' for the percentage to mean anything.
        TaskProgress(0, New String() {})
    End Sub

    Public Sub NewTask(ByVal Description As String)
        ' Each call marks the previous subtask done.
        TasksComplete += 1
        TaskDescription = Description
        TaskProgress(0, New String() {})
    End Sub

    Public Sub TaskProgress(ByVal PercentComplete As Double, ByVal Message As String())
        If SuperTask Is Nothing Then Return

        If PercentComplete < 0 Then PercentComplete = 0
        If PercentComplete > 100 Then PercentComplete = 100

        ' Finished subtasks fill whole shares and the current one fills part of its share. With 4
        ' subtasks, 1 done and 50%, this gives 25 + 12.5 = 37.5.
        Dim Percent As Double = (100 * TasksComplete / TaskCount) + (PercentComplete / TaskCount)
        If Percent < 0 Then Percent = 0
        If Percent > 100 Then Percent = 100

        ' Message must not be Nothing. ReDim builds a new array one element longer with the
        ' description last, so the caller's array is unchanged.
        ReDim Preserve Message(Message.Count)
        Message(Message.Count - 1) = TaskDescription
        SuperTask.Invoke(Percent, Message)
    End Sub
End Class

End Namespace
