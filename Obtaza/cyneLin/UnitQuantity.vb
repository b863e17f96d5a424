' Holds a measured value with physical units, either as an absolute number or as decibels relative
' to a stored reference, and formats it for display. Each constructor builds the display text
' once; ValueAsString returns it, and Suffix adds the unit, metric prefix or dB label that fits
' the representation. ToAbsolute and ToDb convert between the two forms. The division and
' comparison operators first check that both units match, then convert both sides to absolute
' values, so a dB quantity can be compared with an absolute one of the same unit.
Namespace cyneLin
  Friend Class UnitQuantity
    Inherits UnitlessQuantity
    Friend Enum UnitSystem
      Volts_RMS
      Volts
      Amps_RMS
      Amps
      Ohms
      Hz
      ppm
      Percent
      Seconds
      Farads
      Henries
      Degrees_Celcius
      Degrees
      Bytes
      Watts
    End Enum
    Private _Units As UnitSystem
    Private _ReferenceValue As Double
    ''' <summary>
    ''' Nothing makes the dB suffix fall back to UnitString; only the dB constructor sets it.
    ''' </summary>
    Private _ReferenceSuffix As String = Nothing
    Private _DisplayString As String = ""
    ''' <summary>
    ''' Metric prefix passed to the scaler in the absolute constructor; it stays None for seconds,
    ''' unscaled units and every dB quantity, and Suffix turns it into the prefix text.
    ''' </summary>
    Private _SI As Obtaza.aiLibrary.UnitsFormatter.SI_Prefix = Obtaza.aiLibrary.UnitsFormatter.SI_Prefix.None
    Friend Sub New(ByVal Value As Double, ByVal Units As UnitSystem)
      _Units = Units
      _Value = Value
      _Representation = UnitlessRepresentation.AbsoluteNumber
      Select Case _Units
        ' For these units the display text is formatted from the value returned by ScaleToMetric,
        ' and Suffix places GetMetricPrefix(_SI) in front of the unit string.
        Case UnitSystem.Volts_RMS, UnitSystem.Volts, UnitSystem.Amps_RMS, UnitSystem.Amps, UnitSystem.Ohms, UnitSystem.Hz, UnitSystem.Farads, UnitSystem.Henries, UnitSystem.Bytes, UnitSystem.Watts
          _DisplayString = FormattedDisplay(Obtaza.aiLibrary.UnitsFormatter.ScaleToMetric(Value, _SI))
        Case UnitSystem.Seconds
          ' Seconds become a friendly time string, and Suffix returns an empty string for them so
          ' no unit is added after that text.
          _DisplayString = Obtaza.aiLibrary.UnitsFormatter.SecondsToFriendlyTimeString(Value, 5, False, True, 1)
          _SI = Obtaza.aiLibrary.UnitsFormatter.SI_Prefix.None
        Case Else
          _DisplayString = FormattedDisplay(Value)
          _SI = Obtaza.aiLibrary.UnitsFormatter.SI_Prefix.None
      End Select

    End Sub

    ''' <summary>
    ''' dB form: Value is in decibels relative to Reference, and the display shows the dB number
    ''' without metric scaling. The unit is kept so that ToAbsolute can rebuild an absolute quantity
    ''' of the same unit.
    ''' </summary>
    Friend Sub New(ByVal Value As Double, ByVal Reference As Double, ByVal Units As UnitSystem, Optional ByVal ReferenceSuffix As String = Nothing)
      _Representation = UnitlessRepresentation.dB
      _Value = Value
      _DisplayString = FormattedDisplay(Value)
      _Units = Units
      _ReferenceValue = Reference
      _ReferenceSuffix = ReferenceSuffix
    End Sub

    Friend ReadOnly Property Units() As UnitSystem
      Get
        Return _Units
      End Get
    End Property

    Private Function FormattedDisplay(ByVal Value As Double) As String
      ' Uses the SigFigs value from the base class and the current culture, so the decimal
      ' separator follows the user's locale.
      Return Obtaza.aiLibrary.UnitsFormatter.FormatSigFigs(Value, System.Globalization.CultureInfo.CurrentCulture, SigFigs, 3, False)
    End Function

    Protected Overrides Function ValueAsString() As String
      Return _DisplayString
    End Function

    Friend Overrides ReadOnly Property Suffix() As String
      Get
        Select Case _Representation
          Case UnitlessRepresentation.dB
            ' Example: volts RMS with no reference suffix show " dBVrms", while a reference suffix
            ' of "u" shows " dBu" instead.
            If _ReferenceSuffix IsNot Nothing Then Return " dB" & _ReferenceSuffix
            Return " dB" & UnitString
          Case UnitlessRepresentation.AbsoluteNumber
            If _Units = UnitSystem.Seconds Then Return ""
            Return " " & Obtaza.aiLibrary.UnitsFormatter.GetMetricPrefix(_SI) & UnitString
          Case Else
            Return ""
        End Select
      End Get
    End Property

    ''' <summary>
    ''' Absolute quantities return the same instance. dB values become Reference × 10^(dB/20): 20 dB
    ''' over 0.5 gives 5, and 6 dB over 1 gives about 1.995. Positive infinity stays infinite,
    ''' negative infinity becomes exactly 0, and any other representation throws.
    ''' </summary>
    Public Function ToAbsolute() As UnitQuantity
      Select Case Me._Representation
        Case UnitlessRepresentation.AbsoluteNumber : Return Me
        Case UnitlessRepresentation.dB
          If Double.IsPositiveInfinity(_Value) Then Return New UnitQuantity(_Value, Units)
          If Double.IsNegativeInfinity(_Value) Then Return New UnitQuantity(0, Units)
          Return New UnitQuantity(_ReferenceValue * Math.Pow(10, _Value / 20), Units)
        Case Else : Throw New NotImplementedException
      End Select
    End Function

    Friend Overridable ReadOnly Property UnitString() As String
      Get
        Select Case Units
          Case UnitSystem.Amps : Return "A"
          Case UnitSystem.Amps_RMS : Return "Arms"
          Case UnitSystem.Hz : Return "Hz"
          Case UnitSystem.Ohms : Return "Ω"
          Case UnitSystem.Volts : Return "V"
          Case UnitSystem.Volts_RMS : Return "Vrms"
          Case UnitSystem.ppm : Return "ppm"
          Case UnitSystem.Percent : Return "%"
          Case UnitSystem.Seconds : Return "s"
          Case UnitSystem.Farads : Return "F"
          Case UnitSystem.Henries : Return "H"
          Case UnitSystem.Degrees_Celcius : Return "°C"
          Case UnitSystem.Degrees : Return "°"
          Case UnitSystem.Bytes : Return "B"
          Case UnitSystem.Watts : Return "W"
          Case Else : Return ""
        End Select
      End Get
    End Property

    ''' <summary>
    ''' A non-positive absolute value has no logarithm, so it maps to -1000 dB. Example: 10 V with
    ''' reference 1 gives 20 × log10(10) = 20 dB. Converting -1000 dB back gives Reference × 10^-50,
    ''' not 0.
    ''' </summary>
    Public Overridable Overloads Function ToDb(Optional ByVal Reference As Double = 1, Optional ByVal ReferenceSuffix As String = Nothing) As UnitQuantity
      Dim Absolute As Double = ToAbsolute.Value
      If Absolute <= 0 Then Return New UnitQuantity(-1000, Reference, Units, ReferenceSuffix)
      Return New UnitQuantity(20 * Math.Log10(Absolute / Reference), Reference, Units, ReferenceSuffix)
    End Function

    ''' <summary>
    ''' The units must match before the ratio is taken, and both sides go through ToAbsolute, so dB
    ''' inputs divide as plain values. A zero denominator gives positive infinity whatever the
    ''' numerator, so 0 / 0 and -3 / 0 both return +∞.
    ''' </summary>
    Public Overloads Shared Operator /(ByVal Numerator As UnitQuantity, ByVal Denominator As UnitQuantity) As UnitlessQuantity
      If Numerator.Units <> Denominator.Units Then Throw New ArgumentException("Cannot perform division on quantities with incompatible units " & Numerator.UnitString & " and " & Denominator.UnitString)
      Numerator = Numerator.ToAbsolute
      Denominator = Denominator.ToAbsolute
      If Denominator.Value <> 0 Then
        Return New UnitlessQuantity(Numerator.Value / Denominator.Value, UnitlessRepresentation.AbsoluteNumber)
      Else
        Return New UnitlessQuantity(Double.PositiveInfinity, UnitlessRepresentation.AbsoluteNumber)
      End If

    End Operator

    Public Overloads Shared Operator >(ByVal x1 As UnitQuantity, ByVal x2 As UnitQuantity) As Boolean
      CheckUnits(x1, x2)
      Return x1.ToAbsolute.Value > x2.ToAbsolute.Value
    End Operator

    ''' <summary>
    ''' Shared by the ordering and equality operators. It reads Units on both arguments, so among
    ''' the operators only = and &lt;&gt;, which check for Nothing first, accept a missing operand.
    ''' </summary>
    Private Shared Sub CheckUnits(ByVal X1 As UnitQuantity, ByVal X2 As UnitQuantity)
      If X1.Units <> X2.Units Then Throw New ArgumentException("Cannot compare " & X1.UnitString & " units  to " & X2.UnitString)
    End Sub

    Public Overloads Shared Operator >=(ByVal x1 As UnitQuantity, ByVal x2 As UnitQuantity) As Boolean
      CheckUnits(x1, x2)
      Return x1.ToAbsolute.Value >= x2.ToAbsolute.Value
    End Operator
    Public Overloads Shared Operator <(ByVal x1 As UnitQuantity, ByVal x2 As UnitQuantity) As Boolean
      CheckUnits(x1, x2)
      Return x1.ToAbsolute.Value < x2.ToAbsolute.Value
    End Operator
    Public Overloads Shared Operator <=(ByVal x1 As UnitQuantity, ByVal x2 As UnitQuantity) As Boolean
      CheckUnits(x1, x2)
      Return x1.ToAbsolute.Value <= x2.ToAbsolute.Value
    End Operator
    ''' <summary>
    ''' Two Nothing operands are equal, and exactly one Nothing makes them unequal. Otherwise the
    ''' absolute Double values are compared exactly, so a dB quantity equals an absolute one only
    ''' when its 10^(dB/20) result matches bit for bit.
    ''' </summary>
    Public Overloads Shared Operator =(ByVal X1 As UnitQuantity, ByVal X2 As UnitQuantity) As Boolean
      If X1 Is Nothing AndAlso X2 Is Nothing Then Return True
      If X1 Is Nothing Xor X2 Is Nothing Then Return False
      CheckUnits(X1, X2)

      Return X1.ToAbsolute.Value = X2.ToAbsolute.Value
    End Operator
    Public Overloads Shared Operator <>(ByVal X1 As UnitQuantity, ByVal X2 As UnitQuantity) As Boolean
      Return Not (X1 = X2)
    End Operator
  End Class
End Namespace
