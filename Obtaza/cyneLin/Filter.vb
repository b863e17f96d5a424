Namespace cyneLin
    ''' <summary>
    ''' Interface to Filters that can be used to detect signals
    ''' </summary>
    Public MustInherit Class Filter
        Implements IFilter

#Region "Filter Factory Methods"

        ''' <summary>
        ''' Returns a Butterworth Low-Pass Filter.
        ''' </summary>
        ''' <param name="CornerFrequency">The Corner Frequency of the Filter</param>
        ''' <returns>An instance of the filter</returns>
        Public Shared Function ButterworthLowPass(CornerFrequency As Frequency) As IFilter
            ' Corner-frequency filters from these factories are always fourth order Butterworth.
            ' The caller chooses only the frequency, not the order.
            Return New LowPassFilter(4, FilterClassification.Butterworth, CornerFrequency)
        End Function

        Public Shared Function ButterworthHighPass(CornerFrequency As Frequency) As IFilter
            Return New HighPassFilter(4, FilterClassification.Butterworth, CornerFrequency)
        End Function

        ''' <summary>
        ''' Returns the filter as a Butterworth Band-Pass filter.
        ''' </summary>
        ''' <param name="HPFCorner">The corner frequency of the High-Pass portion of the band pass filter</param>
        ''' <param name="LPFCorner">The corner frequency of the Low-Pass portion of the band pass filter</param>
        ''' <returns>A Butterworth High/Low Pass filter bank</returns>
        Public Shared Function ButterworthHighAndLowPass(HPFCorner As Frequency, LPFCorner As Frequency) As IFilter
            ' The high-pass filter comes first, then the low-pass. The bank's Name lists them in
            ' this order, and its Order adds up to 8.
            Return New FilterBank(ButterworthHighPass(HPFCorner), ButterworthLowPass(LPFCorner))
        End Function

        ''' <summary>
        ''' Returns the filter as a Notch Filter.
        ''' </summary>
        ''' <param name="CenterFrequency">The center frequency that the notch is to center on</param>
        Public Shared Function Notch(CenterFrequency As Frequency) As IFilter
            ' Notches are second order, so DualNotch gives a bank of total order 4.
            Return New NotchFilter(2, FilterClassification.Butterworth, CenterFrequency)
        End Function

        ''' <summary>
        ''' Returns the filter as a Dual Notch Filter
        ''' </summary>
        ''' <param name="Center1">The first filter's center frequency</param>
        ''' <param name="Center2">The second filter's center frequency</param>
        Public Shared Function DualNotch(Center1 As Frequency, Center2 As Frequency) As IFilter
            Return New FilterBank(Notch(Center1), Notch(Center2))
        End Function

        ''' <summary>
        ''' This is a single fourth order band-pass object on one center frequency, not a bank like
        ''' ButterworthHighAndLowPass.
        ''' </summary>
        Public Shared Function BandPass(CenterFrequency As Frequency) As IFilter
            Return New BandPassFilter(4, FilterClassification.Butterworth, CenterFrequency)
        End Function

        Public Shared Function DTMFRow() As IFilter
            Return New DTMFRowFilter()
        End Function

        Public Shared Function DTMFColumn() As IFilter
            Return New DTMFColumnFilter()
        End Function

        Public Shared Function AWeighting() As IFilter
            Return New AWeightingFilter()
        End Function

        Public Shared Function CMessage() As IFilter
            Return New CMessageFilter()
        End Function

        Public Shared Function O41Psophometric() As IFilter
            Return New O41PsosphometricFilter()
        End Function

#End Region

        Private _Order As Integer

        ''' <summary>
        ''' Returns the name of the filter
        ''' </summary>
        Public MustOverride ReadOnly Property Name As String Implements IFilter.Name

        Protected Sub New(Order As Integer)
            _Order = Order
        End Sub

        ''' <summary>
        ''' This is Overridable so FilterBank can report the sum of its members in place of the
        ''' value stored here.
        ''' </summary>
        Public Overridable ReadOnly Property Order As Integer Implements IFilter.Order
            Get
                Return _Order
            End Get
        End Property

        ''' <summary>
        ''' List controls display items through ToString, so a filter shows by its name.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

End Namespace
