Namespace cyneLin.Scripting
    ''' <summary>
    ''' Processor Status
    ''' </summary>
    ''' <remarks></remarks>
    Friend Enum ProcessorStatus


        ''' <summary>
        ''' Exception
        ''' </summary>
        ''' <remarks></remarks>
        Exception = -1

        ''' <summary>
        ''' Unknown
        ''' </summary>
        ''' <remarks></remarks>
        Unknown = -2
        ''' <summary>
        ''' Stopped
        ''' </summary>
        ''' <remarks></remarks>
        Stopped = &H0

        ''' <summary>
        ''' Running
        ''' </summary>
        ''' <remarks></remarks>
        Running = &H1
        ''' <summary>
        ''' Paused
        ''' </summary>
        ''' <remarks></remarks>
        Paused = &H2

        ''' <summary>
        ''' SingleStep_Mode
        ''' </summary>
        ''' <remarks></remarks>
        Single_Step_Mode = &H3

        ''' <summary>
        ''' Halt Unit
        ''' </summary>
        ''' <remarks></remarks>
        HaltUnit = &H4




    End Enum
End Namespace
