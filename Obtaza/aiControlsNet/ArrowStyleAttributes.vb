' Stores the thickness and pointing direction that ScrollButtonArrowStyle passes to
' PaintChevronArrow; each setter stores the value and then calls the inherited Change().
Namespace aiControlsNet
Public Class ArrowStyleAttributes
    Inherits GraphicalEllementAttributes

    ''' <summary>
    ''' Thickness is the number of one-pixel passes the chevron draws.
    ''' </summary>
    Private _Thickness As Integer = 3
    Private _Orientation As Direction = Direction.Left

    Public Property Thickness() As Integer
        Get
            Return _Thickness
        End Get
        Set(ByVal value As Integer)
            _Thickness = value
            Change()
        End Set
    End Property

    Public Property Orientation() As Direction
        Get
            Return _Orientation
        End Get
        Set(ByVal value As Direction)
            _Orientation = value
            Change()
        End Set
    End Property

End Class
End Namespace
