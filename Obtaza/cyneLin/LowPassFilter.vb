Namespace cyneLin
''' <summary>
''' Describes a low pass filter
''' </summary>
''' <remarks></remarks>
Public Class LowPassFilter : Inherits Filter
    ''' <summary>
    ''' The corner frequency for the filter, in HZ
    ''' </summary>
    ''' <remarks></remarks>
    Private _Corner As Frequency
    ''' <summary>
    ''' The classification of the filter
    ''' </summary>
    ''' <remarks></remarks>
    Private _Classification As FilterClassification
    ''' <summary>
    ''' Creates a new low-pass filter
    ''' </summary>
    ''' <param name="Order">The order of the filter</param>
    ''' <param name="Classification">The classification</param>
    ''' <param name="Corner">The corner frequency</param>
    ''' <remarks></remarks>
    Friend Sub New(ByVal Order As Integer, ByVal Classification As FilterClassification, ByVal Corner As Frequency)
        ' The order is passed to the Filter base class. The constructor is Friend, so only this
        ' library creates low pass filters.
        MyBase.New(Order)
        _Corner = Corner
        _Classification = Classification
    End Sub
    ''' <summary>
    ''' The classification of the filter (eg Butterworth)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Classification() As FilterClassification
        Get
            Return _Classification
        End Get
    End Property
    ''' <summary>
    ''' The corner frequency for the filter
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CornerFrequency() As Frequency
        Get
            Return _Corner
        End Get
    End Property
    ''' <summary>
    ''' Gets the name of the filter
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Name() As String
        Get
            ' GetName returns Nothing for a value that is not a defined FilterClassification
            ' member. The name then starts directly with " Low Pass Filter".
            Return [Enum].GetName(GetType(FilterClassification), _Classification) & " Low Pass Filter Fc=" & CornerFrequency
        End Get
    End Property
End Class

End Namespace
