Imports Obtaza.aiLibrary

Namespace cyneLin
#Region "Action notifications"
''' <summary>
''' Describes a completed action
''' </summary>
''' <remarks>An aiDevice may generate a notification when a particular action completes.
''' Specifically, the <see cref="aiDevice.ActionCompleted"/> event will have a handler attached, in which case
''' the handler should return the result from the <see cref="aiDevice.ActionCompleted"/>
''' event. Alternatively, the device may implement the 
''' <see cref="INotificationForAction"/> interface on the object supplied by the implementation
''' to the event handler, in which case the object may optionally return a reply</remarks>
Public Class ActionNotification : Inherits NotificationWithTime
    ''' <summary>
    ''' Describes the action that just finished
    ''' </summary>
    ''' <remarks></remarks>
    Private _Action As ActionType
    ''' <summary>
    ''' Describes whether the pattern is active or not after completion of the event
    ''' </summary>
    ''' <remarks></remarks>
    Friend IsPatternActiveAfter As Boolean = False
    ''' <summary>
    ''' Creates a new action completed notification
    ''' </summary>
    ''' <param name="Sender">The device performing the notification</param>
    ''' <param name="Time">The time of notification</param>
    ''' <param name="Completed">The action that completed</param>
    ''' <remarks></remarks>
    Friend Sub New(ByVal Sender As aiDevice, ByVal Time As TimeStamp, ByVal Completed As ActionType)
        ' Time is stored as given and is not checked for Nothing.
        MyBase.New(Sender, Time)
        ' IsPatternActiveAfter is not set here and stays False until library code sets it after
        ' construction.
        _Action = Completed
    End Sub
    ''' <summary>
    ''' The action that just completed
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Action() As ActionType
        Get
            Return _Action
        End Get
    End Property
    ''' <summary>
    ''' Returns a string representing this notification
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ToString() As String
        ' Underscores in the member name become spaces, so a member named A_B reads "A B". GetName
        ' returns Nothing for an undefined value, and Replace then throws.
        Return [Enum].GetName(GetType(ActionType), _Action).Replace("_"c, " "c) & " @ " & Time
    End Function
End Class
#End Region
#Region "Exception notifications"
''' <summary>
''' Describes an exception coming out of a device
''' </summary>
''' <remarks></remarks>
Public Class ExceptionNotification : Inherits Notification
    ''' <summary>
    ''' The exception passed to the device
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Exception As Exception
    ''' <summary>
    ''' Create a new exception notifiction
    ''' </summary>
    ''' <param name="Sender">The device generating the notification</param>
    ''' <param name="Ex">The exception object</param>
    ''' <remarks></remarks>
    Friend Sub New(ByVal Sender As aiDevice, ByVal Ex As Exception)
        MyBase.New(Sender)
        ' The field is read-only, so the exception is fixed at construction. ToString needs it to
        ' be non-Nothing.
        Me.Exception = Ex
    End Sub
    ''' <summary>
    ''' Returns a string describing this notification
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ToString() As String
        Return "Exception Notification: " & Exception.Message
    End Function
End Class
#End Region
#Region "Base classes"
''' <summary>
''' Describes a notification
''' </summary>
''' <remarks></remarks>
Public MustInherit Class Notification
    ''' <summary>
    ''' The device involved in the notification
    ''' </summary>
    ''' <remarks></remarks>
    Private _Sender As aiDevice = Nothing
    ''' <summary>
    ''' Creates a new notification with the given sender
    ''' </summary>
    ''' <param name="Sender">The sender of the notification</param>
    ''' <remarks></remarks>
    Protected Sub New(ByVal Sender As aiDevice)
        _Sender = Sender
    End Sub
    ''' <summary>
    ''' The device involved in the notification
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>In some circumstances, the sender may be null/nothing (for EG when a notification is sent
    ''' under the authority of the aiHardwareModel itself).  </remarks>
    Public ReadOnly Property Sender() As aiDevice
        Get
            Return _Sender
        End Get
    End Property
    ''' <summary>
    ''' Converts the notification into a string
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ToString() As String
        ' Subclasses can prefix their own text with this, as DeviceTimeNotification does.
        Return "Notification:"
    End Function
End Class
''' <summary>
''' Defines a notification at a given time
''' </summary>
''' <remarks></remarks>
Public MustInherit Class NotificationWithTime : Inherits Notification
    ''' <summary>
    ''' The time of the event
    ''' </summary>
    ''' <remarks></remarks>
    Private _Time As TimeStamp = Nothing
    ''' <summary>
    ''' Gets the time at which the event completed
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Time() As TimeStamp
        Get
            Return _Time
        End Get
    End Property
    ''' <summary>
    ''' Creates a new notification with the given time
    ''' </summary>
    ''' <param name="Sender"></param>
    ''' <param name="Time"></param>
    ''' <remarks></remarks>
    Protected Sub New(ByVal Sender As aiDevice, ByVal Time As TimeStamp)
        MyBase.New(Sender)
        ' Time is stored as given and may be Nothing.
        _Time = Time
    End Sub
End Class
#End Region
End Namespace
