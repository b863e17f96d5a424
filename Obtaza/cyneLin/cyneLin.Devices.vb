Imports Obtaza.aiLibrary.UnitsFormatter
Imports System.Runtime.InteropServices

Namespace cyneLin
#Region "Abstract Impedance class: Impedance"
''' <summary>
''' Describes an impedance
''' </summary>
''' <remarks></remarks>
Public MustInherit Class Impedance : Implements IImpedance
    ''' <summary>
    ''' Describes this impedance
    ''' </summary>
    ''' <remarks></remarks>
    Private _Name As String = ""
    ''' <summary>
    ''' Gets a name for this impedance
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public MustOverride ReadOnly Property Name() As String Implements IImpedance.Name
    ''' <summary>
    ''' Returns the impedance at the given frequency
    ''' </summary>
    ''' <param name="Freq">The frequency</param>
    ''' <returns>The impedance</returns>
    ''' <remarks></remarks>
    Public MustOverride Function GetImpedance(ByVal Freq As Frequency) As ComplexNumber Implements IImpedance.GetImpedance
    ''' <summary>
    ''' A purely resistive impedance of 600 Ohms
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly Resistive_600 As Impedance = ResistiveImpedance.InOhms(600.0)
    ''' <summary>
    ''' A purely resistive impedance of 900 Ohms
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly Resistive_900 As Impedance = ResistiveImpedance.InOhms(900.0)
    ''' <summary>
    ''' The TBR-21 complex impedance
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly TBR_21 As Impedance = New ComplexImpedance("TBR-21", Resistance.InOhms(270.0), Resistance.InOhms(750.0), Capacitance.InNanoFarads(150.0))
    ''' <summary>
    ''' The German ZR complex impedance
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly German_ZR As Impedance = New ComplexImpedance("German-ZR", Resistance.InOhms(220.0), Resistance.InOhms(820.0), Capacitance.InNanoFarads(115.0))
    ''' <summary>
    ''' Creates a new impedance
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub New()
    End Sub
    ''' <summary>
    ''' Converts the impedance into a string
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ToString() As String
        ' Name is abstract, so this text comes from the subclass. Both & operators below also go
        ' through here, so changing it changes every concatenation.
        Return Name
    End Function
    ''' <summary>
    ''' Compares two impedances
    ''' </summary>
    ''' <param name="Z1">Impedance one</param>
    ''' <param name="Z2">Impedance two</param>
    ''' <returns>True if they differ, else false</returns>
    ''' <remarks></remarks>
    Public Shared Operator <>(ByVal Z1 As Impedance, ByVal Z2 As Impedance) As Boolean
        ' Not binds more loosely than =, so this is Not (Z1 = Z2). It shares every rule and
        ' exception of the equality operator below.
        Return Not Z1 = Z2
    End Operator
    ''' <summary>
    ''' Compares two impedances
    ''' </summary>
    ''' <param name="Z1">Impedance one</param>
    ''' <param name="Z2">Impedance two</param>
    ''' <returns>True if they are equal, else false</returns>
    ''' <remarks></remarks>
    Public Shared Operator =(ByVal Z1 As Impedance, ByVal Z2 As Impedance) As Boolean
        ' Two Nothing values are equal and one Nothing is unequal. These tests must run before
        ' GetType, which needs a non-null reference.
        If Z1 Is Nothing AndAlso Z2 Is Nothing Then Return True
        If (Z1 Is Nothing) Xor (Z2 Is Nothing) Then Return False
        ' Impedances of different concrete types are never equal, even if they give the same value
        ' at every frequency. A resistive impedance never equals a complex one.
        If Not Z1.GetType().Equals(Z2.GetType()) Then Return False
        ' The casts make overload resolution pick the ResistiveImpedance operator. Comparing the
        ' Impedance-typed values would call this same operator again and recurse.
        If TypeOf Z1 Is ResistiveImpedance Then Return DirectCast(Z1, ResistiveImpedance) = DirectCast(Z2, ResistiveImpedance)
        If TypeOf Z1 Is ComplexImpedance Then Return DirectCast(Z1, ComplexImpedance) = DirectCast(Z2, ComplexImpedance)
        ' Only resistive and complex impedances can be compared. Two series or two parallel
        ' impedances of the same type reach this line and throw rather than returning false.
        Throw New NotImplementedException("Comparisons between " & TypeName(Z1) & " and " & TypeName(Z2) & " are not yet supported")
    End Operator
    ''' <summary>
    ''' Concatenates an impedance and a string
    ''' </summary>
    ''' <param name="Z">The impedance</param>
    ''' <param name="S">The string</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Operator &(ByVal Z As Impedance, ByVal S As String) As String
        ' Z must not be Nothing, because its ToString is called directly.
        Return Z.ToString() & S
    End Operator
    ''' <summary>
    ''' Concatenates a string and an impedance
    ''' </summary>
    ''' <param name="S">The string</param>
    ''' <param name="Z">The impedance</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Operator &(ByVal S As String, ByVal Z As Impedance) As String
        ' Z must not be Nothing, because its ToString is called directly.
        Return S & Z.ToString()
    End Operator
    ''' <summary>
    ''' Calculates the combination of the given impedances in parallel
    ''' </summary>
    ''' <param name="Freq">The frequency at which the impedance must be calculated</param>
    ''' <param name="ParallelZ">The impedances or complex numbers in parallel</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function ParallelCombination(ByVal Freq As Frequency, ByVal ParamArray ParallelZ() As Object) As ComplexNumber
        ' Each element may already be a ComplexNumber, or any IImpedance evaluated at Freq;
        ' anything else throws NotSupportedException. Result accumulates admittances (1/Z), not
        ' impedances.
        Dim Result As ComplexNumber = ComplexNumber.Zero
        For Each Z As Object In ParallelZ
            Dim Value As ComplexNumber = TryCast(Z, ComplexNumber)
            If Value Is Nothing Then
                Dim Component As IImpedance = TryCast(Z, IImpedance)
                If Component IsNot Nothing Then
                    Value = Component.GetImpedance(Freq)
                Else
                    Throw New NotSupportedException("Impedance cannot be calculated on object of type " & TypeName(Z))
                End If
            End If
            ' A zero impedance in parallel shorts the whole network, so the result is zero.
            ' Returning here also avoids dividing by a zero magnitude, and later elements are
            ' neither evaluated nor type checked.
            If Value.Magnitude = 0.0 Then Return ComplexNumber.Zero
            ' Example: real values 600 and 900 give 1/600 + 1/900 = 1/360, so the final inversion
            ' returns 360.
            Result += 1.0 / Value
        Next
        Return 1.0 / Result
    End Function
    ''' <summary>
    ''' Calculates the combination of the given impedances in series
    ''' </summary>
    ''' <param name="Freq">The frequency at which the impedance must be calculated</param>
    ''' <param name="SeriesZ">The impedances or complex numbers in series</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function SeriesCombination(ByVal Freq As Frequency, ByVal ParamArray SeriesZ() As Object) As ComplexNumber
        ' Series impedances add directly, so zero-magnitude elements need no special case. The
        ' accepted element types are the same as for ParallelCombination.
        Dim Result As ComplexNumber = ComplexNumber.Zero
        For Each Z As Object In SeriesZ
            Dim Value As ComplexNumber = TryCast(Z, ComplexNumber)
            If Value Is Nothing Then
                Dim Component As IImpedance = TryCast(Z, IImpedance)
                If Component IsNot Nothing Then
                    Value = Component.GetImpedance(Freq)
                Else
                    Throw New NotSupportedException("Impedance cannot be calculated on object of type " & TypeName(Z))
                End If
            End If
            Result += Value
        Next
        Return Result
    End Function
End Class
#End Region
#Region "Standard vendor implementations: complex impedances"
#Region "ComplexImpedance class"
''' <summary>
''' Describes the complex impedance of a circuit composed of resistors and capacitors only
''' </summary>
''' <remarks>An instance of this class represents <code>Zo = Rs + (Rp||Cp)</code> Where Rp is the
''' parallel resistor, Cp is the parallel capacitance and Rs is the series resistor (or source impedance)</remarks>
Public Class ComplexImpedance : Inherits Impedance
    ''' <summary>
    ''' The composite impedance (static) of the circuit
    ''' </summary>
    Private _Z As IImpedance
    ''' <summary>
    ''' The parallel capacitance in the circuit, if any
    ''' </summary>
    Private ReadOnly _Cp As Capacitance
    ''' <summary>
    ''' The parallel resistance in the circuit, if any
    ''' </summary>
    Private ReadOnly _Rp As Resistance
    ''' <summary>
    ''' The source impedance (series resistance) in the circuit, if any
    ''' </summary>
    Private ReadOnly _Rs As Resistance
    ''' <summary>
    ''' Describes this impedance
    ''' </summary>
    Private _Name As String = ""
    ''' <summary>
    ''' Gets a name for this complex impedance
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Return _Name
        End Get
    End Property
    ''' <summary>
    ''' Creates a new complex impedance with the given components and optional name
    ''' </summary>
    ''' <param name="Name">An optional name for the complex impedance</param>
    ''' <param name="SeriesR">The resistance in series from the source</param>
    ''' <param name="ParallelR">The resistance in parallel with the complex</param>
    ''' <param name="ParallelC">The capacitance in parallel with the complex</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal Name As String, ByVal SeriesR As Resistance, ByVal ParallelR As Resistance, ByVal ParallelC As Capacitance)
        ' All three components are required. Nothing for any of them throws before any field is
        ' set.
        If ParallelR Is Nothing OrElse SeriesR Is Nothing OrElse ParallelC Is Nothing Then Throw New NullReferenceException
        ' Because of AndAlso, this only throws when all three values are zero or negative. A
        ' single positive component is enough to pass.
        If ParallelR.Value <= 0.0 AndAlso ParallelC.Value <= 0.0 AndAlso SeriesR.Value <= 0.0 Then Throw New ArgumentException("Circuit component values are non-sensical or zero")
        _Rs = SeriesR
        _Rp = ParallelR
        _Cp = ParallelC
        ' The network is Rs in series with (Cp in parallel with Rp). It is built once here; the
        ' components are read only, so GetImpedance never rebuilds it.
        _Z = New SeriesImpedance(SeriesR, New ParallelImpedance(ParallelC, ParallelR))
        ' Without a name, the built network's name is used: the component names joined with " + ",
        ' in the order Rs, Cp, Rp.
        If Name IsNot Nothing Then _Name = Name Else _Name = _Z.Name
    End Sub
    ''' <summary>
    ''' Creates a new complex impedance wit the given components
    ''' </summary>
    ''' <param name="SeriesR">The source impedance (resistance)</param>
    ''' <param name="ParallelR">The resistance in parallel with the complex network</param>
    ''' <param name="ParallelC">The capacitance in parallel with the complex network</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal SeriesR As Resistance, ByVal ParallelR As Resistance, ByVal ParallelC As Capacitance)
        Me.New(Nothing, SeriesR, ParallelR, ParallelC)
    End Sub
    ''' <summary>
    ''' Returns the impedance at the given frequency
    ''' </summary>
    ''' <param name="Freq">The frequency in Hertz</param>
    ''' <returns>The impedance</returns>
    ''' <remarks></remarks>
    Public Overrides Function GetImpedance(ByVal Freq As Frequency) As ComplexNumber
        Return _Z.GetImpedance(Freq)
    End Function
    ''' <summary>
    ''' Compares two impedances
    ''' </summary>
    ''' <param name="Z1">Impedance one</param>
    ''' <param name="Z2">Impedance two</param>
    ''' <returns>True if they describe different networks, else false</returns>
    ''' <remarks>Complex impedances are equal if their components are equal.</remarks>
    Public Shared Operator <>(ByVal Z1 As ComplexImpedance, ByVal Z2 As ComplexImpedance) As Boolean
        Return Not Z1 = Z2
    End Operator
    ''' <summary>
    ''' Compares two impedances
    ''' </summary>
    ''' <param name="Z1">Impedance one</param>
    ''' <param name="Z2">Impedance two</param>
    ''' <returns>True if they describe the same circuits, else false</returns>
    ''' <remarks></remarks>
    Public Shared Operator =(ByVal Z1 As ComplexImpedance, ByVal Z2 As ComplexImpedance) As Boolean
        ' Equality compares the three components only, never the name. A named standard such as
        ' TBR_21 therefore equals an unnamed impedance built from the same values.
        If Z1 Is Nothing AndAlso Z2 Is Nothing Then Return True
        If (Z1 Is Nothing) Xor (Z2 Is Nothing) Then Return False
        If Z1._Rp <> Z2._Rp Then Return False
        If Z1._Rs <> Z2._Rs Then Return False
        Return Z1._Cp = Z2._Cp
    End Operator
    ''' <summary>
    ''' Returns the resistance in series in this complex impedance
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Rs() As Resistance
        Get
            Return _Rs
        End Get
    End Property
    ''' <summary>
    ''' Returns the resistance in parallel in this complex impedance
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Rp() As Resistance
        Get
            Return _Rp
        End Get
    End Property
    ''' <summary>
    ''' Returns the capacitance in parallel in this complex impedance
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Cp() As Capacitance
        Get
            Return _Cp
        End Get
    End Property

End Class
#End Region
#Region "Collection of IImpedance instances"
''' <summary>
''' Describes a parallel impedance composed of other impedances
''' </summary>
''' <remarks></remarks>
Public Class ParallelImpedance : Inherits Impedance
    ''' <summary>
    ''' The list of impedances in parallel in this network
    ''' </summary>
    ''' <remarks></remarks>
    Private ReadOnly _Z() As IImpedance = {}
    ''' <summary>
    ''' Instantiate a new parallel impedance
    ''' </summary>
    ''' <param name="Z">The impedances in parallel</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal ParamArray Z() As IImpedance)
        ' At least one impedance is required. A ParamArray given an explicit array keeps that same
        ' array, so later changes to the caller's array change this network.
        If Z Is Nothing OrElse Z.Count <= 0 Then Throw New ArgumentException("Series components must be declared")
        _Z = Z
    End Sub
    ''' <summary>
    ''' Returns the impedance at the given frequency
    ''' </summary>
    ''' <param name="Freq">The frequency at which the impedance must be calculated</param>
    ''' <returns></returns>
    ''' <remarks>The parallel impedance is the inverse of the sum of the inverse of each impedance forming it</remarks>
    Public Overrides Function GetImpedance(ByVal Freq As Frequency) As ComplexNumber
        ' Array covariance lets the IImpedance array be passed as the Object ParamArray itself
        ' rather than wrapped as one element. Each component is therefore evaluated in turn.
        Return ParallelCombination(Freq, _Z)
    End Function
    ''' <summary>
    ''' Returns a name for this impedance
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Name() As String
        Get
            ' Names are joined with " + " in list order; a single component gives just its own
            ' name.
            Dim Result As String = ""
            For Each Z In _Z
                If Result.Length > 0 Then Result &= " + "
                Result &= Z.Name
            Next
            Return Result
        End Get
    End Property
End Class
#End Region
#Region "SeriesImpedance class"
''' <summary>
''' Describes a series impedance composed of other impedances
''' </summary>
''' <remarks></remarks>
Public Class SeriesImpedance : Inherits Impedance
    ''' <summary>
    ''' The list of impedances in series in this network
    ''' </summary>
    ''' <remarks></remarks>
    Private ReadOnly _Z() As IImpedance = {}
    ''' <summary>
    ''' Instantiate a new series impedance
    ''' </summary>
    ''' <param name="Z">The impedances in series</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal ParamArray Z() As IImpedance)
        ' At least one impedance is required. An explicitly passed array is kept, not copied.
        If Z Is Nothing OrElse Z.Count <= 0 Then Throw New ArgumentException("Series components must be declared")
        _Z = Z
    End Sub
    ''' <summary>
    ''' Returns the resistance at the given frequency
    ''' </summary>
    ''' <param name="Freq">The frequency at which the impedance must be calculated</param>
    ''' <returns></returns>
    ''' <remarks>The series impedance is the simple sum of the resistance of each impedance in series with this one</remarks>
    Public Overrides Function GetImpedance(ByVal Freq As Frequency) As ComplexNumber
        ' Array covariance passes the IImpedance array itself as the Object ParamArray, so each
        ' component is summed.
        Return SeriesCombination(Freq, _Z)
    End Function
    ''' <summary>
    ''' Returns a name for this impedance
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Name() As String
        Get
            Dim Result As String = ""
            For Each Z In _Z
                If Result.Length > 0 Then Result &= " + "
                Result &= Z.Name
            Next
            Return Result
        End Get
    End Property
End Class
#End Region
#End Region
#Region "Standard vendor implementations: Resistive impedances"
#Region "ResistiveImpedance class"
''' <summary>
''' Describes an impedance that is purely resistive in nature
''' </summary>
''' <remarks>Such impedances never change with frequency</remarks>
Public Class ResistiveImpedance : Inherits Impedance
    ''' <summary>
    ''' The resistance of this impedance
    ''' </summary>
    ''' <remarks></remarks>
    Private _R As Resistance = Nothing
    ''' <summary>
    ''' Creates an impedance instance with the given resistance in ohms
    ''' </summary>
    ''' <param name="R">The resistance in Ohms</param>
    ''' <remarks></remarks>
    Private Sub New(ByVal R As Resistance)
        ' Only InOhms calls this, so every instance wraps a Resistance made from a plain Ohm
        ' value.
        _R = R
    End Sub
    ''' <summary>
    ''' Creates a new resistive impedance
    ''' </summary>
    ''' <param name="Ohms">The magnitude of the resistive impedance, in ohms</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function InOhms(ByVal Ohms As Double) As ResistiveImpedance
        ' The full namespace is needed because this class's Resistance property hides the
        ' Resistance type inside the class.
        Return New ResistiveImpedance(Global.Obtaza.cyneLin.Resistance.InOhms(Ohms))
    End Function
    ''' <summary>
    ''' Tests two resistances for inequality
    ''' </summary>
    ''' <param name="Z1"></param>
    ''' <param name="Z2"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Operator <>(ByVal Z1 As ResistiveImpedance, ByVal Z2 As ResistiveImpedance) As Boolean
        Return Not Z1 = Z2
    End Operator
    ''' <summary>
    ''' Tests two resistances for equality
    ''' </summary>
    ''' <param name="Z1">impedance one</param>
    ''' <param name="Z2">impedance two</param>
    ''' <returns>True if equal, else false</returns>
    ''' <remarks></remarks>
    Public Shared Operator =(ByVal Z1 As ResistiveImpedance, ByVal Z2 As ResistiveImpedance) As Boolean
        If Z1 Is Nothing AndAlso Z2 Is Nothing Then Return True
        If (Z1 Is Nothing) Xor (Z2 Is Nothing) Then Return False
        ' Equality is decided by the Resistance values, not by whether the two instances are the
        ' same object.
        Return Z1._R = Z2._R
    End Operator
    ''' <summary>
    ''' Gets the name of this impedance
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Name() As String
        Get
            Return "Resistive " & _R.ToString()
        End Get
    End Property
    ''' <summary>
    ''' The resistance that constitutes this impedance
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Resistance() As Resistance
        Get
            Return _R
        End Get
    End Property
    ''' <summary>
    ''' Gets the impedance in ohms
    ''' </summary>
    ''' <param name="AtFrequency"></param>
    ''' <returns></returns>
    ''' <remarks>It is expected that this implementation would have the same signature as the interface 
    ''' implementation, but marked as override.  However, VB.NET doesn't yet allow overrides of interface implementations</remarks>
    Public Overrides Function GetImpedance(ByVal AtFrequency As Frequency) As ComplexNumber
        ' The resistance computes its own value, so frequency handling is left to the Resistance
        ' type.
        Return _R.GetImpedance(AtFrequency)
    End Function

End Class
#End Region
#End Region
#Region "Clock times"
#Region "Device times (not intended to be exposed daughters)"
''' <summary>
''' Only created inside the library. ToString reads Sender.DeviceModel, so it must never be built
''' with a Nothing sender, even though the base class allows one.
''' </summary>
Friend Class DeviceTimeNotification : Inherits SystemNotification
    Friend Sub New(ByVal Sender As aiDevice, ByVal Time As TimeStamp)
        MyBase.New(Sender, Time)
    End Sub
    Public Overrides Function ToString() As String
        Return MyBase.ToString() & " " & Sender.DeviceModel.Name & " time is " & MyBase.Time
    End Function
End Class
#End Region
#End Region
End Namespace
