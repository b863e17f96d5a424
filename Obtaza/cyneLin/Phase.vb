' Represents a phase angle stored in degrees after whole turns are removed. Stored values
' therefore lie strictly between -360 and 360 and keep the sign of the input. Radian input is
' converted to degrees and normalised the same way, and ValueInRadians converts back on read.
Option Strict On

Namespace cyneLin

Public Class Phase
    Inherits PhysicalMeasure

    Friend Sub New(ByVal Value As UnitQuantity)
        MyBase.New(Value)
    End Sub

    Public Shared Function InDegrees(ByVal Degrees As Double) As Phase
        Return New Phase(New UnitQuantity(BaseAngleDegrees(Degrees), UnitQuantity.UnitSystem.Degrees))
    End Function

    Public Shared Function InRadians(ByVal Radians As Double) As Phase
        ' 3π radians becomes 540 degrees, and normalisation then makes it 180.
        Return InDegrees(RadiansToDegrees(Radians))
    End Function

    Private Shared Function DegreesToRadians(ByVal Degrees As Double) As Double
        Return BaseAngleDegrees(Degrees) * Math.PI / 180
    End Function

    ''' <summary>
    ''' Removes whole turns toward zero while keeping the sign: 370 gives 10, -370 gives -10 and 720
    ''' gives 0, while 359 comes back unchanged because nTurns is 0.
    ''' </summary>
    Private Shared Function BaseAngleDegrees(ByVal Degrees As Double) As Double
        Dim nTurns As Double = Math.Floor(Math.Abs(Degrees) / 360)
        If nTurns <= 0 Then Return Degrees

        If Degrees > 0 Then
            Return Degrees - nTurns * 360
        End If

        Return Degrees + nTurns * 360
    End Function

    Private Shared Function RadiansToDegrees(ByVal Radians As Double) As Double
        Return BaseAngleDegrees(Radians * 180 / Math.PI)
    End Function

    Public ReadOnly Property ValueInDegrees() As Double
        Get
            Return _Value.Value
        End Get
    End Property

    Public ReadOnly Property ValueInRadians() As Double
        Get
            Return DegreesToRadians(_Value.Value)
        End Get
    End Property
End Class

End Namespace
