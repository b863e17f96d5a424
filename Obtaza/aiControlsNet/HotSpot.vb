' Immutable record tying a screen rectangle to its owning object, a HitHandler callback, a
' selectable flag and an extra parameter; all fields are set once in the constructor.
Imports System.Drawing

Namespace aiControlsNet
Public Class HotSpot
    Public Delegate Sub HitHandler(ByVal HitType As HitType, ByVal Spot As HotSpot)

    Public Enum HitType
        ''' <summary>
        ''' The values are distinct bits, so they can be combined with Or.
        ''' </summary>
        HotTrack = 1
        [Click] = 2
        MouseUp = 4
        MouseDown = 8
    End Enum

    Public ReadOnly Location As Rectangle
    Public ReadOnly AssociatedWith As Object
    Public ReadOnly Action As HitHandler
    Public ReadOnly Parameter As Object = Nothing
    Public ReadOnly Selectable As Boolean = False

    Public Sub New(ByVal Location As Rectangle, ByVal AssociatedWith As Object, ByVal Action As HitHandler, ByVal Selectable As Boolean, ByVal Parameter As Object)
        Me.Location = Location
        Me.AssociatedWith = AssociatedWith
        Me.Action = Action
        Me.Selectable = Selectable
        Me.Parameter = Parameter
    End Sub

End Class
End Namespace
