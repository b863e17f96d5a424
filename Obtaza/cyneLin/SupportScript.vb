Imports Obtaza.cyneLin.Scripting

Namespace cyneLin
    ''' <summary>
    ''' The output data type required by a line object may not align with the output data type calculated by the script processor
    ''' as the support engine is reading data from the memory locations set aside to store events for that line.  This object is 
    ''' typically derived from for where a line's event data needs to change formats before it can be used by the line managed object.
    ''' </summary>
    Friend MustInherit Class SupportScript

        ''' <summary>
        ''' Holds the reference to the application that owns this object
        ''' </summary>
        Private _App As HALFirmwareDevice

        ''' <summary>
        ''' Creates a new instance of the object
        ''' </summary>
        ''' <param name="App">The parent application object; which most objects use to service their purpose</param>
        Friend Sub New(ByVal App As HALFirmwareDevice)
            ' This application receives the crash reports raised by OnVTPStatusChange.
            Me._App = App
        End Sub

        ''' <summary>
        ''' Provides the mechanism for the derived object to setup the processors to support its interactions with the processors
        ''' </summary>
        Friend MustOverride Sub Initialize()

        ''' <summary>
        ''' Provides the mechanism for the derived object to disconnect its interactions with the processors it setup in the Initialize method
        ''' </summary>
        Friend MustOverride Sub Shutdown()

        ''' <summary>
        ''' Holds a reference to the class dealing with a given VTP.  For example, the dialing digit client would derive a class from
        ''' this object, that interrogates a pulse detector VTP to retrieve the information needed to pass to the application during
        ''' a pulse dialing digit detection event.  The DialOut object would be derived from the SupportScript object to handle monitoring,
        ''' gathering data from the digit detect front end. This object gives the ability to monitor, say events for a single pulse detector
        ''' or set of pulse detectors, and then notify the primary application when something has happened... like a dialing digit.
        ''' </summary>
        Protected MustInherit Class SupportProcess
            ''' <summary>
            ''' Holds the reference to the primary object/procedure this procedure is supporting
            ''' </summary>
            Protected _Processor As Obtaza.cyneLin.Scripting.ScriptProcessor
            ''' <summary>
            ''' Creates a new class and launches this object's reaction to know when a processor is having to restart or has failed for some reason
            ''' </summary>
            ''' <param name="SupportingScript">The class deriving from the SupportScript class; typically this will be the same type.. i.e: PulseDetectionSupportScript would be calling: MyBase.New(Me, ...)</param>
            ''' <param name="ScriptingProcessor">The processor handling the incoming event channel tha tthis class uses to collect and synthesize event information and notify the application to</param>
            Public Sub New(ByVal SupportingScript As SupportScript, ByVal ScriptingProcessor As ScriptProcessor)
                Me._Processor = ScriptingProcessor
                ' The handler belongs to the owning script, not to this process object, so all
                ' processes of one script report through the same OnVTPStatusChange. Both
                ' arguments must be non-null. The processor's event keeps the script reachable for
                ' as long as the subscription lasts.
                AddHandler _Processor.StatusChanged, AddressOf SupportingScript.OnVTPStatusChange
            End Sub
        End Class

        ''' <summary>
        ''' A script processor is reporting a change in the state/status.  This information needs to be passed down to
        ''' all the support classes so they can start working to restore the script processor so it is longer crashing or hanging or doing any other misbehavior
        ''' This status change event is not used by the instrument DLL.  That is, if there is an issue due to a VTP going into a black hole due to a physical world
        ''' issue (i.e.: analog input setup is no compattable with the expected received signal), the script engine does its best to gut through it and reset itself
        ''' and the interfacing object automatically sends the appropriate (re)initalization and (re)trigger commands.
        ''' </summary>
        ''' <param name="Sender">The script processor deteracting the state change issue</param>
        ''' <param name="Args">The arguments associated with event notification</param>
        ''' <remarks>The argument list provides all the info needed for a user to determine detect flow or crashes which helps our firmware team solves the problem</remarks>
        Protected Overridable Sub OnVTPStatusChange(ByVal Sender As Object, ByVal Args As Obtaza.cyneLin.Scripting.ScriptProcessor.StatusChangedArgs)
            ' A status change without arguments is ignored.
            If Args Is Nothing Then Exit Sub
            With Args
                ' Only a change to the Exception status is reported; every other status passes
                ' silently. The report is raised as Critical and carries the processor number and
                ' its status value.
                If Args.NewStatus = Scripting.ProcessorStatus.Exception Then _
                    Me._App.OnException(New aiDeviceException("Script processor " & .ProcessorNumber & " has crashed unexpectedly and unfortunately the instrument may no longer operate as expected. Please contact technical support with the following information to assist in resolving this issue. VTP " & .ProcessorNumber & " code: " & .NewStatusValue, ExceptionSeverity.Critical))
            End With
        End Sub


    End Class

End Namespace
