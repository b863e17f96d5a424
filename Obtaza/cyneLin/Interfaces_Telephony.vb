' Detected signals add a TimeStamp to ISignal; numeric and string responses each expose Response;
' filters report their order and name.
Namespace cyneLin

    Public Interface IDetectedSignal
        Inherits ISignal

        ReadOnly Property Time() As TimeStamp

    End Interface

    Public Interface INumericResponse

        Function Response() As Double

    End Interface

    Public Interface IStringResponse

        Function Response() As String

    End Interface

    Public Interface IFilter

        ReadOnly Property Order() As Integer

        ReadOnly Property Name() As String

    End Interface

End Namespace
