Namespace cyneLin

    ''' <summary>
    ''' Subclasses keep parsed values alongside the bytes held by FSKData and reparse them whenever
    ''' those bytes change.
    ''' </summary>
    Public MustInherit Class FSKCallerIDData
        Inherits FSKData

        ''' <summary>Specifies whether the caller ID data is semantically valid.</summary>
        Public MustOverride ReadOnly Property IsFormatValid() As Boolean

        ''' <summary>Specifies whether the type of caller ID data supports a calling number.</summary>
        Public MustOverride ReadOnly Property ContainsCallingNumber() As Boolean

        ''' <summary>For caller ID formats that support a calling number, this holds the number.</summary>
        Public MustOverride ReadOnly Property CallingNumber() As String

        ''' <summary>Specifies whether the type of caller ID data supports a calling name.</summary>
        Public MustOverride ReadOnly Property ContainsCallingName() As Boolean

        ''' <summary>For caller ID formats that support a calling name, this holds the name.</summary>
        Public MustOverride ReadOnly Property CallingName() As String

        ''' <summary>Specifies whether the type of caller ID data supports a calling date and time.</summary>
        Public MustOverride ReadOnly Property ContainsDateTime() As Boolean

        ''' <summary>For caller ID formats that support a calling date and time, this synthesizes the date and time from the underlying data representation.</summary>
        Public MustOverride ReadOnly Property DateTime() As CallerIDDateTime

        ''' <summary>Recalculates the length of the message body.</summary>
        Protected MustOverride Function RecalcualteMessageLength() As Byte

        Protected MustOverride Sub RegenerateBytePattern()
        Protected MustOverride Sub Reparse()

        ''' <summary>Provides the parity details for each byte of the encoded caller ID data (i.e. the encoded form of the caller data, including the checksum byte)</summary>
        Protected _Parity As CharacterParity = CharacterParity.None

        Protected Sub New(ByVal Checksum As ChecksumCalculator)
            MyBase.New(Checksum)
        End Sub

        ''' <summary>When no checksum calculator is specified, use invertedmodulus256</summary>
        Protected Sub New()
            ' MDMF parsing verifies the checksum byte with this same calculator type.
            Me.New(New InvertedModulusChecksumCalculator)
        End Sub

        ''' <summary>Gets a string that names this type of caller ID data.</summary>
        Public Overrides ReadOnly Property Name() As String
            Get
                Return "Caller ID"
            End Get
        End Property

        ''' <summary>Length of the underlying message body data (0 if empty).</summary>
        Public Overridable Property MessageLength() As Byte
            Get
                'Subclasses may only implement this for specific message formats
                If ByteCount < 2 Then Return Nothing
                ' Byte 1 is the body length, which excludes the type, length and checksum bytes.
                ' With fewer than 2 bytes the getter gives 0.
                Return GetByte(1)
            End Get
            Set(ByVal value As Byte)
                'Subclasses may only implement this for specific message formats
                'Implementation avoids checksum recalculation unless necessary
                If ByteCount < 2 Then Exit Property
                ' With fewer than 2 bytes the new value is dropped without error.
                SetByte(1, value)
            End Set
        End Property

        ''' <summary>Type of caller ID message bytes 0 if empty.</summary>
        Public Overridable Property MessageType() As Byte
            Get
                'Subclasses may only implement this for specific message formats
                If ByteCount <= 0 Then Return Nothing
                Return GetByte(0)
            End Get
            Set(ByVal value As Byte)
                'Subclasses may only implement this for specific message formats
                'Implementation avoids checksum recalculation unless necessary
                If ByteCount <= 0 Then
                    ' An empty buffer gets the type appended as its first byte. The MDMF
                    ' constructor relies on this before any parameters exist.
                    Add(value)
                Else
                    SetByte(0, value)
                End If
            End Set
        End Property

        ''' <summary>Specifies the parity to use when generating the bytepattern that encodes this data.</summary>
        Public Property Parity() As CharacterParity
            Get
                Return _Parity
            End Get
            Set(ByVal value As CharacterParity)
                _Parity = value
                ' Parity affects the encoded bytes, so the whole pattern is rebuilt straight away.
                RegenerateBytePattern()
            End Set
        End Property

#Region "Display information"

        ''' <summary>Provides a description of the data.</summary>
        Public Overrides Function ToString() As String
            Dim Result As String = Name
            Dim ExtraInfo As String = GetExtraDisplayInfo()
            ' Brackets are added only when a subclass supplies extra text.
            If ExtraInfo.Length > 0 Then Result = Result & " [" & ExtraInfo & "]"
            Return Result
        End Function

        ''' <summary>Allows derived classes to cause additional information to be shown in the ToString method for their class. </summary>
        Protected Overridable Function GetExtraDisplayInfo() As String
            Dim Result As String = ""
            ' Each part ends with a space, so the text has a trailing space whenever any part is
            ' present.
            If ContainsDateTime Then Result &= "Time='" & DateTime.ToString & "' "
            If ContainsCallingName Then Result &= "Name='" & CallingName & "' "
            If ContainsCallingNumber Then Result &= "Number='" & CallingNumber & "' "
            Return Result
        End Function

#End Region

#Region "Parsing"

        ''' <summary>Reparse whenever the byte array changes, if we can.</summary>
        Protected Overrides Sub OnBytesChanged()
            ' Problems are cleared first so they describe only the current bytes.
            _Problems.Clear()
            Reparse()
        End Sub

        ''' <summary>Parses the data as SDMF and as MDMF and returns the valid result with the fewest problems.</summary>
        Friend Shared Function Parse(ByVal Data As Byte()) As FSKCallerIDData
            Dim SDMFData As SDMFCallerIDData = SDMFCallerIDData.Parse(Data)
            Dim MDMFData As MDMFCallerIDData = MDMFCallerIDData.Parse(Data)
            ' Both formats are tried on the same bytes, and a result is returned only if it
            ' reports IsFormatValid. If both do, MDMF wins ties on problem count. If neither does,
            ' Nothing is returned.
            If SDMFData IsNot Nothing AndAlso SDMFData.IsFormatValid Then
                If MDMFData IsNot Nothing AndAlso MDMFData.IsFormatValid Then
                    If MDMFData.Problems.Count <= SDMFData.Problems.Count Then
                        Return MDMFData
                    Else
                        Return SDMFData
                    End If
                Else
                    Return SDMFData
                End If
            ElseIf MDMFData IsNot Nothing AndAlso MDMFData.IsFormatValid Then
                Return MDMFData
            Else
                Return Nothing
            End If
        End Function

#End Region

    End Class
End Namespace
