Imports System.Text

Namespace cyneLin

    ''' <summary>
    ''' One type/length/data item of an MDMF message.
    ''' </summary>
    Public Class MDMFParameter

        Private _ParameterType As Byte
        Protected _Parameter() As Byte  'The byte pattern to be transmitted, inc. padding and checksum if appropriate. Can be nothing.

        Public Sub New(ByVal ParameterType As Byte, ByVal Parameter() As Byte)
            _ParameterType = ParameterType
            ' The caller's array is kept by reference, so changing that array later changes this
            ' parameter.
            _Parameter = Parameter
        End Sub

        Public Sub New(ByVal ParameterType As Byte, ByVal Parameter As String)
            ' ASCII encoding replaces characters outside the ASCII range with "?", and a Nothing
            ' string throws.
            Me.New(ParameterType, Encoding.ASCII.GetBytes(Parameter))
        End Sub

        ''' <summary>Length of the underlying message body data </summary>
        Public Overridable ReadOnly Property EncodedLength() As Byte
            Get
                'Subclasses may only implement this for specific message formats
                Dim Result As Integer = _Parameter.Length + 2
                ' Two header bytes plus the data, capped to one byte's range. For example, 8 data
                ' bytes give 10.
                If Result > 255 Then Result = 255
                Return Convert.ToByte(Result)
            End Get
        End Property

        ''' <summary>Type of the parameter.</summary>
        Public ReadOnly Property ParameterType() As Byte
            Get
                Return _ParameterType
            End Get
        End Property

        ''' <summary>Returns the raw data of the parameter.</summary>
        Public Function GetBytes() As Byte()
            Return _Parameter
        End Function

        ''' <summary>Gets a string that names this type of caller ID parameter.</summary>
        Public Overridable ReadOnly Property Name() As String
            Get
                For Each Type As ETSI.ParameterType In System.Enum.GetValues(GetType(ETSI.ParameterType))
                    If Me.ParameterType = Type Then
                        ' The ETSI list is tried first, then TIA, with underscores shown as
                        ' spaces.
                        Return [Enum].GetName(GetType(ETSI.ParameterType), Type).Replace("_"c, " "c)
                    End If
                Next
                For Each Type As TIA.ParameterType In System.Enum.GetValues(GetType(TIA.ParameterType))
                    If Me.ParameterType = Type Then
                        Return [Enum].GetName(GetType(TIA.ParameterType), Type).Replace("_"c, " "c)
                    End If
                Next
                Return "MDMF Parameter (Type " & ParameterType & ")"
            End Get
        End Property

        ''' <summary>Returns the parameters length (0 if empty),</summary>
        Public ReadOnly Property Length() As Byte
            Get
                Dim TempLength As Integer = _Parameter.Length
                If TempLength > 255 Then TempLength = 255
                Return Convert.ToByte(TempLength)
            End Get
        End Property

        ''' <summary>Returns the ASCII string content of the parameter.</summary>
        Public ReadOnly Property GetString() As String
            Get
                Return Encoding.ASCII.GetString(_Parameter)
            End Get
        End Property

        ''' <summary>Adds the pattern bytes for this parameter to the data</summary>
        Friend Overridable Sub AppendBytePattern(ByVal Data As FSKCallerIDData)
            With Data
                .Add(ParameterType)
                ' Written as type, then length, then data, matching what ParseData reads back.
                .Add(Length)
                .Add(_Parameter)
            End With
        End Sub

        ''' <summary>Provides a description of the data.</summary>
        Public Overrides Function ToString() As String
            Return Me.Name
        End Function

        Friend Shared Function Parse(ByVal Type As Byte, ByVal Data() As Byte, ByVal Index As Integer, ByVal Length As Integer) As MDMFParameter
            Dim Result() As Byte = New Byte() {}
            If Length > 0 Then
                ' A zero length gives an empty array rather than Nothing, so GetString and Length
                ' still work on it.
                ReDim Result(Length - 1)
                Array.Copy(Data, Index, Result, 0, Length)
            End If
            Return New MDMFParameter(Type, Result)
        End Function
    End Class

End Namespace
