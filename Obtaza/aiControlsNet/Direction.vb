' Represents a direction as an angle in degrees, kept within 0 to under 360. Named standard
' directions sit at 45-degree steps starting from Left at 0, and DirectionConverter is attached
' for the designer. Every constructor and every derived value, such as Rotate and Opposite, goes
' through the Angle setter, so the normalisation rule holds for all instances. A
' default-initialised Direction has angle 0, which is Left.
Imports System.ComponentModel

Namespace aiControlsNet
<TypeConverter(GetType(DirectionConverter))> _
Public Structure Direction
    ''' <summary>
    ''' Each enum value is its angle in degrees: Left 0, Up 90, Right 180, Down 270, with the
    ''' diagonals in between.
    ''' </summary>
    Enum StandardDirections
        Left = 0
        UpLeft = 45
        Up = 90
        UpRight = 135
        Right = 180
        DownRight = 225
        Down = 270
        DownLeft = 315
    End Enum
    Private _Angle As Double
    Property Angle() As Double
        Get
            Return _Angle
        End Get
        Set(ByVal value As Double)
            ' Wraps the value into [0, 360): -90 gives -90 - (-1)*360 = 270, and 450 gives 90.
            ' CInt throws OverflowException when the floor of the quotient is outside Integer
            ' range.
            value = value - CInt(Math.Floor(value / 360)) * 360
            _Angle = value
        End Set
    End Property
    ''' <summary>
    ''' Adds Degrees and normalises through the constructor, so Left rotated by -45 gives 315, which
    ''' is DownLeft.
    ''' </summary>
    Function Rotate(ByVal Degrees As Double) As Direction
        Return New Direction(Me._Angle + Degrees)
    End Function

    ReadOnly Property NearestStandardValue() As StandardDirections
        Get
            ' Enum.GetValues returns the values in ascending order, so an angle exactly halfway,
            ' such as 22.5, resolves to the lower value, Left.
            Return Me.ClosestTo(System.Enum.GetValues(GetType(StandardDirections)))
        End Get
    End Property

    ''' <summary>
    ''' Returns the entry of L with the smallest circular distance to the angle. Distances over 180
    ''' are measured the other way round, so 350 is 10 from Left and 35 from DownLeft, giving Left.
    ''' Ties keep the earlier entry, and an empty list returns Left.
    ''' </summary>
    Default ReadOnly Property [ClosestTo](ByVal L() As StandardDirections) As StandardDirections
        Get
            Dim Result As StandardDirections = StandardDirections.Left
            Dim ResultD As Double = -1
            For Each SV As StandardDirections In L
                Dim D As Double = Math.Abs(CInt(SV) - Me._Angle)
                If D > 180 Then D = 360 - D
                If ResultD < 0 OrElse D < ResultD Then Result = SV : ResultD = D
            Next
            Return Result
        End Get
    End Property

    ''' <summary>
    ''' Adds a half turn: 300 becomes 480, which normalises to 120.
    ''' </summary>
    Function Opposite() As Direction
        Return New Direction(Me._Angle + 180)
    End Function

    Sub New(ByVal AngleInDegrees As Double)
        Me.Angle = AngleInDegrees
    End Sub
    Sub New(ByVal StandardDirection As StandardDirections)
        ' The enum value is taken directly as degrees.
        Me.Angle = StandardDirection
    End Sub

    Shared ReadOnly Property Up() As Direction
        Get
            Return New Direction(StandardDirections.Up)
        End Get
    End Property
    Shared ReadOnly Property UpRight() As Direction
        Get
            Return New Direction(StandardDirections.UpRight)
        End Get
    End Property
    Shared ReadOnly Property Right() As Direction
        Get
            Return New Direction(StandardDirections.Right)
        End Get
    End Property
    Shared ReadOnly Property DownRight() As Direction
        Get
            Return New Direction(StandardDirections.DownRight)
        End Get
    End Property
    Shared ReadOnly Property Down() As Direction
        Get
            Return New Direction(StandardDirections.Down)
        End Get
    End Property
    Shared ReadOnly Property DownLeft() As Direction
        Get
            Return New Direction(StandardDirections.DownLeft)
        End Get
    End Property
    Shared ReadOnly Property Left() As Direction
        Get
            Return New Direction(StandardDirections.Left)
        End Get
    End Property
    Shared ReadOnly Property UpLeft() As Direction
        Get
            Return New Direction(StandardDirections.UpLeft)
        End Get
    End Property
    ''' <summary>
    ''' Converts the Double angle to Single, which can lose precision.
    ''' </summary>
    Shared Widening Operator CType(ByVal X As Direction) As Single
        Return X.Angle
    End Operator

    Shared Widening Operator CType(ByVal X As Direction) As Double
        Return X.Angle
    End Operator


End Structure
End Namespace
