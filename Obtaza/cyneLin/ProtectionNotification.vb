' Timestamped notification of a protective event. It stores the action taken, its persistence and
' a text message, all fixed at construction and exposed read-only.
Namespace cyneLin
Public Class ProtectionNotification
    Inherits NotificationWithTime

    Private _Message As String
    Private _Persistance As ProtectionPersistence
    Private _Action As ProtectiveAction

    Friend Sub New(ByVal Sender As aiDevice, ByVal Time As TimeStamp, ByVal Action As ProtectiveAction, ByVal Persistance As ProtectionPersistence, ByVal Message As String)
        MyBase.New(Sender, Time)
        _Message = Message
        _Persistance = Persistance
        _Action = Action
    End Sub

    Public ReadOnly Property Message() As String
        Get
            Return _Message
        End Get
    End Property

    Public ReadOnly Property Persistence() As ProtectionPersistence
        Get
            Return _Persistance
        End Get
    End Property

    Public ReadOnly Property Action() As ProtectiveAction
        Get
            Return _Action
        End Get
    End Property

    ''' <summary>
    ''' The message alone is the string form, with no prefix, unlike the signal and system
    ''' notifications; a Nothing message gives Nothing.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Message
    End Function
End Class
End Namespace
