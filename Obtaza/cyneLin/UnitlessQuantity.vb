Namespace cyneLin
  Public Enum UnitlessRepresentation
    AbsoluteNumber
    dB
  End Enum

  ''' <summary>
  ''' A dimensionless number (a ratio or a gain) held either as an absolute number or in dB.
  ''' </summary>
  Public Class UnitlessQuantity
    Protected _Value As Double
    Protected _Representation As UnitlessRepresentation = UnitlessRepresentation.AbsoluteNumber

    Protected Sub New()
    End Sub

    Friend Sub New(ByVal Value As Double, ByVal Representation As UnitlessRepresentation)
      _Value = Value
      _Representation = Representation
    End Sub

    Public Shared Function InAbsolute(ByVal Value As Double) As UnitlessQuantity
      Return New UnitlessQuantity(Value, UnitlessRepresentation.AbsoluteNumber)
    End Function

    Public Shared Function IndB(ByVal Value As Double) As UnitlessQuantity
      Return New UnitlessQuantity(Value, UnitlessRepresentation.dB)
    End Function

    Public ReadOnly Property Value() As Double
      Get
        Return _Value
      End Get
    End Property

    ''' <summary>
    ''' The number of significant figures shown by ToString.
    ''' </summary>
    Protected ReadOnly Property SigFigs() As Integer
      Get
        Return 3
      End Get
    End Property

    ''' <summary>
    ''' Uses the amplitude form, 20·log10, as UnitQuantity does.
    ''' </summary>
    Public Function ToAbsolute() As UnitlessQuantity
      If _Representation = UnitlessRepresentation.AbsoluteNumber Then Return Me
      Return InAbsolute(Math.Pow(10, _Value / 20))
    End Function

    Protected Overridable Function ValueAsString() As String
      Return Obtaza.aiLibrary.UnitsFormatter.FormatSigFigs(_Value, System.Globalization.CultureInfo.CurrentCulture, SigFigs, 3, False)
    End Function

    Friend Overridable ReadOnly Property Suffix() As String
      Get
        If _Representation = UnitlessRepresentation.dB Then Return " dB"
        Return ""
      End Get
    End Property

    Public Overrides Function ToString() As String
      Return ValueAsString() & Suffix
    End Function
  End Class
End Namespace
