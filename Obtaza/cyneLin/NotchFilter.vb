Namespace cyneLin
''' <summary>
''' A filter described by its classification and the centre frequency it acts around.
''' </summary>
Public Class NotchFilter : Inherits Filter
    ''' <summary>
    ''' The centre frequency for the filter
    ''' </summary>
    ''' <remarks></remarks>
    Private _CenterFreq As Frequency
    ''' <summary>
    ''' The classification of the filter
    ''' </summary>
    ''' <remarks></remarks>
    Private _Classification As FilterClassification
    ''' <summary>
    ''' Creates a new notch filter
    ''' </summary>
    ''' <param name="Order">The order of the filter</param>
    ''' <param name="Classification">The classification</param>
    ''' <param name="Center">The centre frequency</param>
    ''' <remarks></remarks>
    Friend Sub New(ByVal Order As Integer, ByVal Classification As FilterClassification, ByVal Center As Frequency)
        ' The constructor is Friend, so only this library creates notch filters; the order goes to
        ' the Filter base class.
        MyBase.New(Order)
        _CenterFreq = Center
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
    ''' The centre frequency for the filter
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CenterFrequency() As Frequency
        Get
            Return _CenterFreq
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
            ' An undefined FilterClassification value makes GetName return Nothing, so the name
            ' starts with " Notch Filter @ ".
            Return [Enum].GetName(GetType(FilterClassification), _Classification) & " Notch Filter @ " & _CenterFreq
        End Get
    End Property
End Class
End Namespace
