' Action notification of type Pattern_Generator_Finished that also carries, unchanged, the
' IsActiveAfter flag given when it is created.
Namespace cyneLin
Friend Class PatternCompleteNotification
    Inherits ActionNotification

    Private ReadOnly _IsActiveAfter As Boolean
    Friend Sub New(ByVal Sender As aiDevice, ByVal Time As TimeStamp, ByVal IsActiveAfter As Boolean)
        MyBase.New(Sender, Time, ActionType.Pattern_Generator_Finished)
        _IsActiveAfter = IsActiveAfter
    End Sub

    Public ReadOnly Property IsActiveAfter() As Boolean
        Get
            Return _IsActiveAfter
        End Get
    End Property
End Class
End Namespace
