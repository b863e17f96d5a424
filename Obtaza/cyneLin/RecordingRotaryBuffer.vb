' Tracks a write position moving around a circular range of slots from Bottom to Top inclusive. It
' counts wraps to work out how many slots have been written since Start and which of them still
' hold valid data.
Namespace cyneLin
Friend Class RecordingRotaryBuffer

    Public ReadOnly Bottom As Integer
    Public ReadOnly Top As Integer

    Private _Position As Integer
    Private _Rollovers As Integer = 0

    Private _StartTime As Date = Now
    Private _StartPosition As Integer = 0

    Public Sub New(ByVal Bottom As Integer, ByVal Top As Integer)
        Me.Bottom = Bottom
        Me.Top = Top
    End Sub

    Public ReadOnly Property Length() As Integer
        Get
            Return Top - Bottom + 1
        End Get
    End Property

    Public Sub Start(ByVal Position As Integer)
        _Position = Position
        _Rollovers = 0
        _StartTime = Now
        _StartPosition = Position
    End Sub

    Public ReadOnly Property Position() As Integer
        Get
            Return _Position
        End Get
    End Property

    Public ReadOnly Property Ellapsed() As Integer
        Get
            ' Example with Bottom 0 and Top 99 (Length 100): starting at 90 and then seeing
            ' position 10 counts one wrap, giving 1 * 100 + 10 - 90 = 20.
            Return (_Rollovers * Length) + _Position - _StartPosition
        End Get
    End Property

    Public Sub UpdatePosition(ByVal Position As Integer)
        ' Any drop in position counts as exactly one wrap, so positions must be reported before
        ' the writer passes its previous position again.
        If Position < _Position Then _Rollovers += 1

        _Position = Position
    End Sub


    Public ReadOnly Property MostRecent() As Integer
        Get
            Return _Position
        End Get
    End Property

    Public ReadOnly Property LeastRecent() As Integer
        Get
            ' Continuing the example: 10 - 20 = -10 is below Bottom, so Length is added and the
            ' oldest valid slot is 90.
            Dim lr As Integer = MostRecent - ValidLength
            If lr < Bottom Then lr += Length
            Return lr
        End Get
    End Property

    Public ReadOnly Property ValidLength() As Integer
        Get
            Dim val As Integer = Ellapsed
            ' Capped at Length because after a full lap the older slots have been written over.
            If val > Length Then
                Return Length
            Else
                Return val
            End If
        End Get
    End Property
End Class
End Namespace
